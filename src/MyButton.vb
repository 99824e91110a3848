Public Class MyButton
    Inherits Button

    Public Property Text As String
        Get
            Return Content?.ToString()
        End Get
        Set(Value As String)
            Content = Value
        End Set
    End Property

    ''' <summary>
    ''' Data that the XAML attaches to the button; its own Click handler does the work.
    ''' </summary>
    Public Property EventType As String
    Public Property EventData As String

End Class
