''' <summary>
''' A white card with rounded corners that holds several children.
''' </summary>
Public Class MyCard
    Inherits Grid

    Public Property CornerRadius As New CornerRadius(6)
    Public Property CanSwap As Boolean = True

    Protected Overrides Sub OnRender(Context As DrawingContext)
        Context.DrawRoundedRectangle(Brushes.White, New Pen(Brushes.Gainsboro, 1), New Rect(RenderSize), CornerRadius.TopLeft, CornerRadius.TopLeft)
    End Sub

End Class
