''' <summary>
''' A page that reloads its content when the main window asks it to (F5).
''' </summary>
Public Interface IRefreshable
    Sub Refresh()
End Interface
