''' <summary>
''' A note box with blue text, a 3-unit blue left stripe and a pale background; Text reads and
''' writes the inner TextBlock that the constructor makes the Border's child.
''' </summary>
Public Class MyHint
    Inherits Border

    Public Enum Themes
        Blue
    End Enum

    Private ReadOnly LabText As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.RoyalBlue}

    Public Property Theme As Themes = Themes.Blue

    Public Sub New()
        Child = LabText
        Padding = New Thickness(10, 7, 10, 7)
        BorderThickness = New Thickness(3, 0, 0, 0)
        BorderBrush = Brushes.RoyalBlue
        Background = Brushes.AliceBlue
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(Value As String)
            LabText.Text = Value
        End Set
    End Property

End Class
