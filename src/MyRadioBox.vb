''' <summary>
''' A RadioButton whose IMyRadio Text maps onto its Content, so MyMsgBoxSelect can label and check
''' it.
''' </summary>
Public Class MyRadioBox
    Inherits RadioButton
    Implements IMyRadio

    Public Property Text As String Implements IMyRadio.Text
        Get
            Return Content?.ToString()
        End Get
        Set(Value As String)
            Content = Value
        End Set
    End Property

End Class
