''' <summary>
''' A ScrollViewer that shows its vertical scrollbar only when the content overflows.
''' </summary>
Public Class MyScrollViewer
    Inherits ScrollViewer

    Public Sub New()
        VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

End Class
