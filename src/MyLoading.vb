''' <summary>
''' The loading text of a page, which shows the error when loading fails.
''' </summary>
Public Class MyLoading
    Inherits TextBlock

    Public Sub New()
        Margin = New Thickness(0, 25, 0, 25)
        TextWrapping = TextWrapping.Wrap
        Text = "加载中…"
    End Sub

End Class
