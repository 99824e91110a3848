''' <summary>
''' The base of the pages shown in the main window.
''' </summary>
Public Class MyPageRight
    Inherits Grid

    ''' <summary>
    ''' Raised each time the page is shown, after its Loaded handlers.
    ''' </summary>
    Public Event PageEnter()

    Private LoaderRestart As Action

    Private Sub MyPageRight_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The derived page's Loaded handlers are added after this one, so PageEnter waits for them.
        Dispatcher.InvokeAsync(Sub() RaiseEvent PageEnter())
    End Sub

    ''' <summary>
    ''' Joins a loader to the page: PanLoad with its loading control while it runs, then the finish
    ''' callback and PanContent, or the error on the loading control. PanAlways stays shown throughout.
    ''' </summary>
    Public Sub PageLoaderInit(Of TIn, TOut)(LoadingControl As MyLoading, PanLoad As FrameworkElement, PanContent As FrameworkElement,
                                            PanAlways As FrameworkElement, Loader As LoaderTask(Of TIn, TOut),
                                            FinishedInvoke As Action(Of LoaderTask(Of TIn, TOut)),
                                            Optional InputInvoke As Func(Of TIn) = Nothing, Optional AutoRun As Boolean = True)
        LoaderRestart =
            Sub()
                LoadingControl.Text = "加载中…"
                PanLoad.Visibility = Visibility.Visible
                PanContent.Visibility = Visibility.Collapsed
                Loader.Start(If(InputInvoke Is Nothing, Nothing, InputInvoke()))
                RunInThread(
                    Sub()
                        Try
                            Loader.WaitForExit()
                            RunInUi(
                                Sub()
                                    FinishedInvoke(Loader)
                                    PanLoad.Visibility = Visibility.Collapsed
                                    PanContent.Visibility = Visibility.Visible
                                End Sub)
                        Catch ex As Exception
                            Logger.Warn(ex, $"{Loader.Name}加载失败", LogBehavior.ToastIfDebug)
                            RunInUi(Sub() LoadingControl.Text = $"{Loader.Name}加载失败：{ex.Message}")
                        End Try
                    End Sub)
            End Sub
        If AutoRun Then LoaderRestart()
    End Sub

    Public Sub PageLoaderRestart()
        LoaderRestart?.Invoke()
    End Sub

End Class
