''' <summary>
''' Declares this page's class but gives it no members or logic of its own.
''' </summary>
Public Class PageDownloadResourcePack
End Class
