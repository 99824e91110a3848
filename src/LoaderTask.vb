Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' A named piece of work that runs its load delegate on a background thread. The delegate reads
''' Input and sets Output.
''' </summary>
Public Class LoaderTask(Of TIn, TOut)

    Public ReadOnly Property Name As String
    Public Property Input As TIn
    Public Property Output As TOut
    Private ReadOnly LoadDelegate As Action(Of LoaderTask(Of TIn, TOut))
    Private Worker As Thread
    Private LoadError As Exception

    Public Sub New(Name As String, LoadDelegate As Action(Of LoaderTask(Of TIn, TOut)))
        Me.Name = Name
        Me.LoadDelegate = LoadDelegate
    End Sub

    Public Sub Start(Optional Input As TIn = Nothing)
        Me.Input = Input
        LoadError = Nothing
        Worker = New Thread(
            Sub()
                Try
                    LoadDelegate(Me)
                Catch ex As Exception
                    LoadError = ex
                End Try
            End Sub) With {.IsBackground = True, .Name = Name}
        Worker.Start()
    End Sub

    ''' <summary>
    ''' Blocks until the work ends, and rethrows what it failed with.
    ''' </summary>
    Public Sub WaitForExit()
        Worker?.Join()
        If LoadError IsNot Nothing Then ExceptionDispatchInfo.Capture(LoadError).Throw()
    End Sub

End Class
