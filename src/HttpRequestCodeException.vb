''' <summary>
''' A request that the server answered with a failed status.
''' </summary>
Public Class HttpRequestCodeException
    Inherits Exception

    Public ReadOnly Property StatusCode As Net.HttpStatusCode

    Public Sub New(StatusCode As Net.HttpStatusCode, Message As String)
        MyBase.New(Message)
        Me.StatusCode = StatusCode
    End Sub

End Class
