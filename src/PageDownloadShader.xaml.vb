''' <summary>
''' Declares this page's class with an empty body, so it holds no state or methods.
''' </summary>
Public Class PageDownloadShader
End Class
