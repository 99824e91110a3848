Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' The jobs that need no server: patches, markers, names and the pack install.
''' </summary>
Public Class LocalFilesTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID makes each test's folder unique, and xUnit builds a new instance of the class for
    ''' every test, so each test starts in an empty folder that the constructor creates and Dispose
    ''' deletes with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pcl-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Each dictionary pair becomes one entry whose name is the key, kept exactly as given with "/"
    ''' separators, and whose text is the value; the path is returned so a call can be passed
    ''' straight on.
    ''' </summary>
    Friend Shared Function MakeZip(ZipPath As String, Files As Dictionary(Of String, String)) As String
        Using Archive = ZipFile.Open(ZipPath, ZipArchiveMode.Create)
            For Each Pair In Files
                Using Writer As New StreamWriter(Archive.CreateEntry(Pair.Key).Open())
                    Writer.Write(Pair.Value)
                End Using
            Next
        End Using
        Return ZipPath
    End Function

    ''' <summary>
    ''' Where ApplyPatch puts a file: it joins the instance and "\" as Windows does, so this is the
    ''' same path on Windows and the one the code writes on Linux.
    ''' </summary>
    Friend Shared Function InPatchRoot(Instance As String, RelativePath As String) As String
        ' On Linux "\" is not a separator, so "/t/inst" with "config/old.txt" gives
        ' "/t/inst\/config\old.txt", a file inside a folder literally named "inst\"; on Windows it
        ' gives "C:\t\inst\config\old.txt"; with an empty RelativePath Path.Combine returns just
        ' the root.
        Return Path.Combine(Instance & "\", RelativePath.Replace("/"c, "\"c))
    End Function

    <Fact>
    Public Sub ApplyPatchWritesFilesAndRemovesDeleted()
        Dim Instance = Path.Combine(Folder, "inst")
        ' The root is created first so the old file can be written into it.
        Directory.CreateDirectory(InPatchRoot(Instance, ""))
        File.WriteAllText(InPatchRoot(Instance, "config/old.txt"), "old")
        ' The manifest lists config/old.txt as deleted and the patch adds mods/new.txt; the
        ' asserts after ApplyPatch check the new file, the deletion, and that the manifest is not
        ' copied into the instance.
        Dim Patch = MakeZip(Path.Combine(Folder, "patch.zip"), New Dictionary(Of String, String) From {
            {".mironor-patch.json", "{""deleted"":[""config/old.txt""]}"}, {"mods/new.txt", "new"}})
        OfficialPackApi.ApplyPatch(Patch, Instance)
        Assert.Equal("new", File.ReadAllText(InPatchRoot(Instance, "mods/new.txt")))
        Assert.False(File.Exists(InPatchRoot(Instance, "config/old.txt")))
        Assert.False(File.Exists(InPatchRoot(Instance, ".mironor-patch.json")))

        Dim NoManifest = MakeZip(Path.Combine(Folder, "bad.zip"), New Dictionary(Of String, String) From {{"a.txt", "a"}})
        ' Assert.Throws(Of Exception) passes only when the exact type Exception is thrown, not a
        ' subclass, and the message must match exactly.
        Assert.Equal("增量补丁缺少清单", Assert.Throws(Of Exception)(Sub() OfficialPackApi.ApplyPatch(NoManifest, Instance)).Message)
    End Sub

    <Fact>
    Public Sub MarkerRoundTrips()
        Dim Instance = Path.Combine(Folder, "inst")
        ' No marker has been written and the instance folder does not even exist yet, so
        ' ReadMarker must give Nothing.
        Assert.Null(OfficialPackApi.ReadMarker(Instance))
        OfficialPackApi.WriteMarker(New OfficialPackApi.Entry With {.Slug = "demo", .PackVersion = "1.2", .Name = "演示"}, Instance)
        Dim Marker = OfficialPackApi.ReadMarker(Instance)
        ' The instance path read back carries a trailing "\" after the folder that was passed in.
        Assert.Equal({"demo", "1.2", "演示", Instance & "\"}, {Marker.Slug, Marker.Version, Marker.Name, Marker.InstancePath})
    End Sub

    <Fact>
    Public Sub NameAndSizeRules()
        ' Characters such as "/", "!" and ";" become "_", outer spaces and dots are trimmed, a
        ' name that is only dots or Nothing falls back to "OfficialPack", and 80 characters are
        ' cut to 60.
        Assert.Equal("a_b_c_d", OfficialPackApi.SafeInstanceName("a/b!c;d"))
        Assert.Equal("pack", OfficialPackApi.SafeInstanceName("  pack.. "))
        Assert.Equal("OfficialPack", OfficialPackApi.SafeInstanceName(".."))
        Assert.Equal("OfficialPack", OfficialPackApi.SafeInstanceName(Nothing))
        Assert.Equal(60, OfficialPackApi.SafeInstanceName(New String("x"c, 80)).Length)
        ' 1536 bytes gives "1.5 KB"; the largest unit is TB, so 2^50 bytes shows as "1024 TB".
        Assert.Equal({"0 B", "1023 B", "1.5 KB", "1 MB", "1024 TB"},
                     {0L, 1023L, 1536L, 1048576L, 1125899906842624L}.Select(AddressOf OfficialPackApi.FormatSize))
        ' Matching ignores case, blank text gives 未知, and an unknown loader comes back unchanged.
        Assert.Equal({"Fabric", "原版", "未知", "mystery"},
                     {"FABRIC", "vanilla", " ", "mystery"}.Select(AddressOf OfficialPackApi.LoaderName))
    End Sub

    <Fact>
    Public Sub ModpackInstallPutsThePackInVersions()
        ' McFolderSelected is shared program state; pointing it at the temp folder makes the
        ' install land under versions/<name> there.
        McFolderSelected = Path.Combine(Folder, ".minecraft")
        Dim Pack = MakeZip(Path.Combine(Folder, "pack.zip"), New Dictionary(Of String, String) From {{"mods/a.txt", "a"}})
        ModModpack.ModpackInstall(Pack, "演示", Nothing).WaitForExit()
        Assert.Equal("a", File.ReadAllText(Path.Combine(McFolderSelected, "versions", "演示", "mods", "a.txt")))

        Dim Broken = Path.Combine(Folder, "broken.zip")
        File.WriteAllText(Broken, "not a zip")
        ' The InvalidDataException from the unreadable archive must surface through WaitForExit as
        ' that exact type.
        Assert.Throws(Of InvalidDataException)(Sub() ModModpack.ModpackInstall(Broken, "坏包", Nothing).WaitForExit())
    End Sub

End Class
