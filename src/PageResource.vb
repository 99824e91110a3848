''' <summary>
''' Stand-in: the resource browser that the five resource download pages host. Those pages give it
''' no source to browse with, so it only shows that there is nothing here to browse.
''' </summary>
Public Class PageResource
    Inherits MyCard

    Public Sub New()
        Margin = New Thickness(25, 20, 25, 30)
        VerticalAlignment = VerticalAlignment.Top
        Children.Add(New TextBlock With {.Text = "暂无可浏览的资源。", .Margin = New Thickness(20), .HorizontalAlignment = HorizontalAlignment.Center})
    End Sub

End Class
