''' <summary>
''' Adds no members here; everything it does is inherited from MyPageRight.
''' </summary>
Public Class PageDownloadMod
    Inherits MyPageRight
End Class
