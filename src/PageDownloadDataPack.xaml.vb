''' <summary>
''' Declares this page's class with no members, so it adds no behaviour here.
''' </summary>
Public Class PageDownloadDataPack
End Class
