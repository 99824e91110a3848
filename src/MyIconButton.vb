Public Class MyIconButton
    Inherits Button

    Public Property Logo As String
    Public Property LogoScale As Double = 1
    ''' <summary>
    ''' Data that the XAML attaches to the button; no handler reads it.
    ''' </summary>
    Public Property EventType As String
    Public Property EventData As String

End Class
