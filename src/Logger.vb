Public Enum LogBehavior
    ''' <summary>Logs, and shows the error as a red hint.</summary>
    Toast
    ''' <summary>Logs, and shows the error as a red hint only in debug mode.</summary>
    ToastIfDebug
End Enum

Public Class Logger

    Private Shared ReadOnly LogLock As New Object

    ''' <summary>
    ''' Appends a line to the log file in PathTemp.
    ''' </summary>
    Public Shared Sub Log(Text As String)
        SyncLock LogLock
            IO.Directory.CreateDirectory(PathTemp)
            IO.File.AppendAllText(PathTemp & "Log.txt", $"[{Date.Now:yyyy-MM-dd HH:mm:ss}] {Text}{vbCrLf}")
        End SyncLock
    End Sub

    Public Shared Sub Warn(Ex As Exception, Text As String, Behavior As LogBehavior)
        Write("[Warn] ", Ex, Text, Behavior)
    End Sub

    Public Shared Sub [Error](Ex As Exception, Text As String, Behavior As LogBehavior)
        Write("[Error] ", Ex, Text, Behavior)
    End Sub

    Private Shared Sub Write(Level As String, Ex As Exception, Text As String, Behavior As LogBehavior)
        Log(Level & Text & "：" & Ex.ToString())
        If Behavior = LogBehavior.Toast OrElse ModeDebug Then Hint(Text & "：" & Ex.Message, HintType.Red, False)
    End Sub

End Class
