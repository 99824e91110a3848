''' <summary>
''' A choice with a text label; MyMsgBoxSelect casts each one to RadioButton.
''' </summary>
Public Interface IMyRadio
    Property Text As String
End Interface
