Imports System.Net
Imports System.Net.Http
Imports System.Text

Public Module ModNet

    ''' <summary>
    ''' Sends a request and returns the body as text. A failed status throws HttpRequestCodeException.
    ''' Method defaults to GET; Data, when given, is sent as the body with ContentType. With Retry,
    ''' a request that gets no answer is tried once more.
    ''' </summary>
    Public Function NetRequestByClient(Url As String, Method As String, Data As String, ContentType As String,
                                       Accept As String, Timeout As Integer, Headers As String(,), MakeLog As Boolean,
                                       ResponseEncoding As Encoding, Retry As Boolean, AcceptGzip As Boolean) As String
        If MakeLog Then Logger.Log($"[Net] {If(Method, "GET")} {Url}")
        Try
            Using Handler As New HttpClientHandler With {.AutomaticDecompression = If(AcceptGzip, DecompressionMethods.All, DecompressionMethods.None)},
                  Client As New HttpClient(Handler) With {.Timeout = TimeSpan.FromMilliseconds(Timeout)},
                  Request As New HttpRequestMessage(New HttpMethod(If(Method, "GET")), Url)
                If Data IsNot Nothing Then Request.Content = New StringContent(Data, Encoding.UTF8, If(ContentType, "application/json"))
                If Accept IsNot Nothing Then Request.Headers.TryAddWithoutValidation("Accept", Accept)
                For Index As Integer = 0 To If(Headers Is Nothing, -1, Headers.GetUpperBound(0))
                    Request.Headers.TryAddWithoutValidation(Headers(Index, 0), Headers(Index, 1))
                Next
                Using Response = Client.Send(Request)
                    Dim Body = If(ResponseEncoding, Encoding.UTF8).GetString(Response.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult())
                    If Not Response.IsSuccessStatusCode Then Throw New HttpRequestCodeException(Response.StatusCode, $"{Url} 返回了 {CInt(Response.StatusCode)}：{Body}")
                    Return Body
                End Using
            End Using
        Catch ex As HttpRequestException When Retry
            Return NetRequestByClient(Url, Method, Data, ContentType, Accept, Timeout, Headers, MakeLog, ResponseEncoding, False, AcceptGzip)
        End Try
    End Function

End Module
