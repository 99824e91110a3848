' Stand-in for the maker's MeloongCore library, which no registry serves: only the members the project calls.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.ExceptionServices
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Extensions

    Public Module ExtensionMethods

        <Extension>
        Public Function DeserializeJson(Text As String) As JToken
            Return JToken.Parse(Text)
        End Function

        <Extension>
        Public Function StartsWithF(Text As String, Prefix As String, Optional IgnoreCase As Boolean = False) As Boolean
            Return Text.StartsWith(Prefix, If(IgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Reads the rest of a stream as text and closes it.
        ''' </summary>
        <Extension>
        Public Function ReadString(Stream As Stream, Optional Encoding As Encoding = Nothing) As String
            Using Reader As New StreamReader(Stream, If(Encoding, Encoding.UTF8))
                Return Reader.ReadToEnd()
            End Using
        End Function

        ''' <summary>
        ''' Rethrows a cancellation, so that a catch-all handler does not swallow it.
        ''' </summary>
        <Extension>
        Public Sub ThrowIfCanceled(Ex As Exception)
            If TypeOf Ex Is OperationCanceledException Then ExceptionDispatchInfo.Capture(Ex).Throw()
        End Sub

    End Module

End Namespace
