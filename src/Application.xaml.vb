''' <summary>
''' The WPF application class; this part declares no members of its own.
''' </summary>
Class Application
End Class
