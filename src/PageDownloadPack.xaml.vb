''' <summary>
''' Declares this page's class with no members; it defines no fields, methods or handlers.
''' </summary>
Public Class PageDownloadPack
End Class
