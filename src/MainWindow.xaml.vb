Imports System.Windows.Threading

Class MainWindow

    ''' <summary>
    ''' Sets how long a hint stays shown after the latest ShowHint call.
    ''' </summary>
    Private WithEvents HintTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(5)}

    ''' <summary>
    ''' Shows a hint at the bottom of the window for a few seconds.
    ''' </summary>
    Public Sub ShowHint(Text As String, Type As HintType)
        LabHint.Text = Text
        ' Red and Green have their own colors; any other type gets RoyalBlue.
        LabHint.Background = If(Type = HintType.Red, Brushes.IndianRed, If(Type = HintType.Green, Brushes.SeaGreen, Brushes.RoyalBlue))
        LabHint.Visibility = Visibility.Visible
        ' Restarting gives each new hint the full five seconds, not what was left of the previous
        ' hint's time.
        HintTimer.Stop()
        HintTimer.Start()
    End Sub

    Private Sub HintTimer_Tick() Handles HintTimer.Tick
        HintTimer.Stop()
        LabHint.Visibility = Visibility.Collapsed
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' F5 reloads the selected tab only when its content implements IRefreshable; other pages
        ' ignore the key.
        If e.Key = Key.F5 AndAlso TypeOf PanPages.SelectedContent Is IRefreshable Then CType(PanPages.SelectedContent, IRefreshable).Refresh()
    End Sub

End Class
