' Stand-in for the maker's MeloongCore library, which no registry serves: only the members the project calls.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public NotInheritable Class FileUtils

    ''' <summary>
    ''' Deletes a file if it exists. With ThrowOnError = False a failed delete is ignored.
    ''' </summary>
    Public Shared Sub Delete(FilePath As String, Optional ThrowOnError As Boolean = True)
        Try
            If File.Exists(FilePath) Then File.Delete(FilePath)
        Catch When Not ThrowOnError
        End Try
    End Sub

    ''' <summary>
    ''' Opens a zip file for reading. A null encoding reads entry names as the zip itself declares.
    ''' </summary>
    Public Shared Function OpenZip(FilePath As String, EntryNameEncoding As Encoding) As ZipArchive
        Return ZipFile.Open(FilePath, ZipArchiveMode.Read, EntryNameEncoding)
    End Function

    Public Shared Sub Write(FilePath As String, Text As String, Encoding As Encoding)
        Dim Folder = Path.GetDirectoryName(FilePath)
        If Not String.IsNullOrEmpty(Folder) Then Directory.CreateDirectory(Folder)
        File.WriteAllText(FilePath, Text, If(Encoding, New UTF8Encoding(False)))
    End Sub

    ''' <summary>
    ''' Reads a whole text file. A null encoding detects it from the byte order mark, else UTF-8.
    ''' A missing file gives DefaultValue.
    ''' </summary>
    Public Shared Function ReadAsString(FilePath As String, Optional Encoding As Encoding = Nothing,
                                        Optional DefaultValue As String = Nothing) As String
        If Not File.Exists(FilePath) Then Return DefaultValue
        Return File.ReadAllText(FilePath, If(Encoding, Encoding.UTF8))
    End Function

End Class
