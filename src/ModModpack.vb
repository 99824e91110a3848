Imports System.Text

Public Module ModModpack

    ''' <summary>
    ''' Installs a modpack zip as the instance McFolderSelected\versions\Name\: the files in the zip
    ''' are the instance's files. A null encoding reads entry names as the zip declares them.
    ''' </summary>
    Public Function ModpackInstall(FilePath As String, Name As String, EntryNameEncoding As Encoding) As LoaderTask(Of String, String)
        Dim Loader As New LoaderTask(Of String, String)("安装整合包：" & Name,
            Sub(Task)
                Dim InstanceDir = IO.Path.Combine(McFolderSelected, "versions", Name)
                ZipFile.ExtractToDirectory(Task.Input, InstanceDir, EntryNameEncoding, True)
                Task.Output = InstanceDir
            End Sub)
        Loader.Start(FilePath)
        Return Loader
    End Function

End Module
