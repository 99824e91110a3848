' Stand-in for the maker's MeloongCore library, which no registry serves: only the members the project calls.
Public NotInheritable Class StringUtils

    ''' <summary>
    ''' A time span as Chinese text in its largest whole unit, such as "3 天". With WithDirection, a
    ''' negative span (in the past) ends in "前" and a positive one in "后".
    ''' </summary>
    Public Shared Function FormatTimeSpan(Span As TimeSpan, Optional WithDirection As Boolean = True) As String
        Dim Length = Span.Duration()
        Dim Text As String
        If Length.TotalDays >= 365 Then
            Text = $"{Math.Floor(Length.TotalDays / 365)} 年"
        ElseIf Length.TotalDays >= 30 Then
            Text = $"{Math.Floor(Length.TotalDays / 30)} 个月"
        ElseIf Length.TotalDays >= 1 Then
            Text = $"{Math.Floor(Length.TotalDays)} 天"
        ElseIf Length.TotalHours >= 1 Then
            Text = $"{Math.Floor(Length.TotalHours)} 小时"
        ElseIf Length.TotalMinutes >= 1 Then
            Text = $"{Math.Floor(Length.TotalMinutes)} 分钟"
        Else
            Return If(WithDirection, "刚刚", "不到 1 分钟")
        End If
        If Not WithDirection Then Return Text
        Return Text & If(Span < TimeSpan.Zero, "前", "后")
    End Function

End Class
