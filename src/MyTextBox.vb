Public Class MyTextBox
    Inherits TextBox

    ''' <summary>
    ''' The text that tells what to type, shown as the tooltip.
    ''' </summary>
    Public Property Hint As String
        Get
            Return ToolTip?.ToString()
        End Get
        Set(Value As String)
            ToolTip = Value
        End Set
    End Property

End Class
