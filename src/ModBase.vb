Imports System.Threading

Public Module ModBase

    Public ReadOnly PathImage As String = AppContext.BaseDirectory & "Images\"
    Public ReadOnly PathTemp As String = IO.Path.GetTempPath() & "PCL\"
    ''' <summary>
    ''' The .minecraft folder that instances are installed into.
    ''' </summary>
    Public McFolderSelected As String = AppContext.BaseDirectory & ".minecraft\"
    ''' <summary>
    ''' In debug mode, LogBehavior.ToastIfDebug toasts too.
    ''' </summary>
    Public ModeDebug As Boolean = False

    Public Enum HintType
        Blue
        Green
        Red
    End Enum

    Public Function GetUnixTimestampUtc() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds()
    End Function

    ''' <summary>
    ''' Shows a hint in the main window.
    ''' </summary>
    Public Sub Hint(Text As String, Optional Type As HintType = HintType.Blue, Optional Log As Boolean = True)
        If Log Then Logger.Log("[Hint] " & Text)
        RunInUi(Sub() CType(Application.Current.MainWindow, MainWindow).ShowHint(Text, Type))
    End Sub

    ''' <summary>
    ''' Runs work on a background thread. What it throws is logged instead of ending the program.
    ''' </summary>
    Public Sub RunInThread(Work As Action)
        Dim Worker As New Thread(
            Sub()
                Try
                    Work()
                Catch ex As Exception
                    Logger.Warn(ex, "后台任务执行失败", LogBehavior.ToastIfDebug)
                End Try
            End Sub) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub RunInUi(Work As Action)
        Application.Current.Dispatcher.Invoke(Work)
    End Sub

    ''' <summary>
    ''' A modal dialog with two buttons. Returns 1 for the first button, 2 for the second.
    ''' </summary>
    Public Function MyMsgBox(Caption As String, Title As String, Button1 As String, Button2 As String) As Integer
        Return ShowMsgBox(New TextBlock With {.Text = Caption, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 480}, Title, Button1, Button2)
    End Function

    ''' <summary>
    ''' A modal dialog that chooses one of the radios. Returns the chosen index for the first button,
    ''' Nothing for the second.
    ''' </summary>
    Public Function MyMsgBoxSelect(Selections As List(Of IMyRadio), Title As String, Button1 As String, Button2 As String) As Integer?
        Dim Panel As New StackPanel With {.MinWidth = 300}
        For Each Radio As RadioButton In Selections
            Radio.Margin = New Thickness(0, 4, 0, 4)
            Panel.Children.Add(Radio)
        Next
        CType(Selections(0), RadioButton).IsChecked = True
        If ShowMsgBox(Panel, Title, Button1, Button2) <> 1 Then Return Nothing
        Return Selections.FindIndex(Function(Radio) CType(Radio, RadioButton).IsChecked)
    End Function

    Private Function ShowMsgBox(Body As UIElement, Title As String, Button1 As String, Button2 As String) As Integer
        Dim Result = 0
        Dim Box As New Window With {.Title = Title, .SizeToContent = SizeToContent.WidthAndHeight, .ResizeMode = ResizeMode.NoResize,
                                    .Owner = Application.Current.MainWindow, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
        Dim Buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 20, 0, 0)}
        For Each Pair In {(1, Button1), (2, Button2)}
            Dim Number = Pair.Item1
            Dim NewButton As New MyButton With {.Text = Pair.Item2, .MinWidth = 80, .Margin = New Thickness(10, 0, 0, 0), .Padding = New Thickness(10, 4, 10, 4)}
            AddHandler NewButton.Click,
                Sub()
                    Result = Number
                    Box.Close()
                End Sub
            Buttons.Children.Add(NewButton)
        Next
        Dim Layout As New StackPanel With {.Margin = New Thickness(25, 20, 25, 20)}
        Layout.Children.Add(Body)
        Layout.Children.Add(Buttons)
        Box.Content = Layout
        Box.ShowDialog()
        Return Result
    End Function

End Module
