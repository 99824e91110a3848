Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' OfficialPackApi as the page calls it, against the stand-in service started on a free loopback port.
''' Each test points MIRONOR_SERVER at its own server, so the tests of this class run one at a time.
''' </summary>
Public Class OfficialPackApiTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "pcl-server-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Service As OfficialPackServer.Server

    ''' <summary>
    ''' Alpha 1.0.0 and 1.1.0 differ in three ways the patch test relies on: config/a.txt changes,
    ''' old.txt is dropped and mods/new.txt is added, while keep.txt is unchanged; beta has one
    ''' version and "node":true, so its download goes through a node link.
    ''' </summary>
    Public Sub New()
        WriteFile("alpha/pack.json", "{""id"":1,""name"":""Alpha"",""summary"":""两版"",""mc_version"":""1.20.1"",""loader"":""fabric"",""tags"":[""科技""],""versions"":[""1.0.0"",""1.1.0""]}")
        WriteFile("alpha/1.0.0/config/a.txt", "a1")
        WriteFile("alpha/1.0.0/mods/keep.txt", "k")
        WriteFile("alpha/1.0.0/old.txt", "gone")
        WriteFile("alpha/1.1.0/config/a.txt", "a2")
        WriteFile("alpha/1.1.0/mods/keep.txt", "k")
        WriteFile("alpha/1.1.0/mods/new.txt", "n")
        WriteFile("beta/pack.json", "{""id"":2,""name"":""Beta"",""loader"":""forge"",""versions"":[""2.0""],""node"":true}")
        WriteFile("beta/2.0/options.txt", "fov=70")
        WriteFile("launcher.json", "{""version"":""2.1.0"",""version_code"":210,""changelog"":""修复"",""force_update"":false,""direct_download"":true,""file"":""launcher.txt""}")
        WriteFile("launcher.txt", "LAUNCHER")
        Service = StartServer(OfficialPackServer.Server.DefaultSecret)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Dispose()
        ' Clearing the variable keeps a later test from reaching a server that has just been
        ' closed.
        Environment.SetEnvironmentVariable("MIRONOR_SERVER", Nothing)
        Directory.Delete(Folder, True)
    End Sub

    Private Sub WriteFile(RelativePath As String, Text As String)
        Dim FilePath = Path.Combine(Folder, "data", RelativePath)
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        File.WriteAllText(FilePath, Text)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the system choose a free loopback port, which is read back and released for
        ' the server to bind.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    Private Function StartServer(Secret As String) As OfficialPackServer.Server
        Dim Started As New OfficialPackServer.Server(Path.Combine(Folder, "data"), FreePort(), Secret)
        ' Each call repoints MIRONOR_SERVER, so the server started last is the one OfficialPackApi
        ' reaches.
        Environment.SetEnvironmentVariable("MIRONOR_SERVER", Started.BaseUrl)
        Return Started
    End Function

    Private Function Pack(Slug As String) As OfficialPackApi.Entry
        ' Every call fetches the list again and gives a new Entry, so a test can change its fields
        ' without touching other entries; Single throws if the slug is missing or appears twice.
        Return OfficialPackApi.FetchPacks().Single(Function(P) P.Slug = Slug)
    End Function

    <Fact>
    Public Sub FetchPacksAndTestConnection()
        Dim Packs = OfficialPackApi.FetchPacks()
        Assert.Equal({"alpha", "beta"}, Packs.Select(Function(P) P.Slug))
        Dim Alpha = Packs(0)
        ' PackVersion is 1.1.0 because the list shows each pack's last version.
        Assert.Equal({"Alpha", "两版", "1.20.1", "fabric", "1.1.0"}, {Alpha.Name, Alpha.Summary, Alpha.McVersion, Alpha.Loader, Alpha.PackVersion})
        Assert.Equal({"科技"}, Alpha.Tags)
        Assert.True(Alpha.HasUpload AndAlso Alpha.FileSize > 0 AndAlso Alpha.Sha256.Length = 64 AndAlso Alpha.UpdatedAt > 0)
        ' TestConnection gives the pack count, two here.
        Assert.Equal(2, OfficialPackApi.TestConnection())
    End Sub

    <Fact>
    Public Sub FetchPackVersionsListsEachVersion()
        Dim Versions = OfficialPackApi.FetchPackVersions(Pack("alpha"))
        Assert.Equal({"1.0.0", "1.1.0"}, Versions.Select(Function(V) V.Version))
        Assert.All(Versions, Sub(V) Assert.True(V.HasUpload AndAlso V.FileSize > 0 AndAlso V.CreatedAt > 0))
    End Sub

    <Fact>
    Public Sub DownloadPackDirectAndThroughNodeLink()
        Dim Target = Path.Combine(Folder, "down", "pack.zip")
        ' Alpha's latest version 1.1.0 is downloaded, so old.txt from 1.0.0 must not be in the
        ' archive.
        OfficialPackApi.DownloadPack(Pack("alpha"), Target)
        Using Archive = ZipFile.OpenRead(Target)
            Assert.Equal({"config/a.txt", "mods/keep.txt", "mods/new.txt"}, Archive.Entries.Select(Function(E) E.FullName).OrderBy(Function(N) N))
        End Using
        ' Beta is marked as a node pack, so the download goes through the returned node link,
        ' which is served without a signature.
        OfficialPackApi.DownloadPack(Pack("beta"), Target)
        Using Archive = ZipFile.OpenRead(Target)
            Assert.Equal("options.txt", Archive.Entries.Single().FullName)
        End Using
        ' Each download request counts once, so both packs show one download.
        Assert.Equal({1L, 1L}, OfficialPackApi.FetchPacks().Select(Function(P) P.Downloads))
    End Sub

    <Fact>
    Public Sub DownloadPackRefusesWhatFailsItsChecks()
        Dim Target = Path.Combine(Folder, "down", "pack.zip")
        Dim Alpha = Pack("alpha")
        ' A wrong hash must fail, and no file may be left at the target.
        Alpha.Sha256 = New String("0"c, 64)
        Assert.Contains("SHA-256 校验失败", Assert.Throws(Of Exception)(Sub() OfficialPackApi.DownloadPack(Alpha, Target)).Message)
        Assert.False(File.Exists(Target))
        Alpha = Pack("alpha")
        ' A size that is one byte off must fail in the same way.
        Alpha.FileSize += 1
        Assert.Contains("大小校验失败", Assert.Throws(Of Exception)(Sub() OfficialPackApi.DownloadPack(Alpha, Target)).Message)
        Assert.False(File.Exists(Target))

        Alpha = Pack("alpha")
        ' The second server checks signatures with a different secret, so a request to it signed
        ' with the default secret is refused; StartServer also points MIRONOR_SERVER at it.
        Using Other = StartServer("another secret")
            Alpha.DownloadUrl = Alpha.DownloadUrl.Replace(Service.BaseUrl, Other.BaseUrl)
            Dim Refused = Assert.Throws(Of Exception)(Sub() OfficialPackApi.DownloadPack(Alpha, Target))
            Assert.StartsWith("官方整合包客户端签名校验失败", Refused.Message)
        End Using
    End Sub

    <Fact>
    Public Sub PatchTurnsAnInstalledVersionIntoTheLatest()
        Dim Instance = Path.Combine(Folder, "inst")
        ' The instance is filled with the 1.0.0 files in the same layout ApplyPatch writes to.
        Directory.CreateDirectory(LocalFilesTests.InPatchRoot(Instance, ""))
        For Each Name In {"config/a.txt", "mods/keep.txt", "old.txt"}
            File.Copy(Path.Combine(Folder, "data", "alpha", "1.0.0", Name), LocalFilesTests.InPatchRoot(Instance, Name))
        Next
        Dim Alpha = Pack("alpha")
        Dim Info = OfficialPackApi.CheckUpdate(Alpha, "1.0.0")
        Assert.Equal("1.1.0", Info.LatestVersion)
        Dim PatchPath = Path.Combine(Folder, "patch.zip")
        OfficialPackApi.DownloadPatch(Info, PatchPath)
        OfficialPackApi.ApplyPatch(PatchPath, Instance)
        Assert.Equal({"a2", "k", "n"}, {"config/a.txt", "mods/keep.txt", "mods/new.txt"}.Select(Function(Name) File.ReadAllText(LocalFilesTests.InPatchRoot(Instance, Name))))
        Assert.False(File.Exists(LocalFilesTests.InPatchRoot(Instance, "old.txt")))

        Assert.Null(OfficialPackApi.CheckUpdate(Alpha, "1.1.0"))
        Assert.Null(OfficialPackApi.CheckUpdate(Alpha, "0.9"))
    End Sub

    <Fact>
    Public Sub LauncherUpdate()
        ' 2.0.0 is older than the listed 2.1.0, so an update is offered; the next assert checks
        ' that an equal version is not.
        Dim Info = OfficialPackApi.CheckLauncherUpdate("2.0.0")
        Assert.True(Info.UpdateAvailable)
        Assert.Equal({"2.1.0", "210", "修复", "True", "False"}, {Info.LatestVersion, Info.VersionCode.ToString(), Info.Changelog, Info.DirectDownload.ToString(), Info.ForceUpdate.ToString()})
        Assert.False(OfficialPackApi.CheckLauncherUpdate("2.1.0").UpdateAvailable)
        Dim Target = Path.Combine(Folder, "launcher", "launcher.txt")
        OfficialPackApi.DownloadLauncherUpdate(Info.DownloadUrl, Target)
        Assert.Equal("LAUNCHER", File.ReadAllText(Target))

        ' Nothing listens on a freshly freed port, so a failed connection must make
        ' CheckLauncherUpdate give Nothing instead of throwing.
        Environment.SetEnvironmentVariable("MIRONOR_SERVER", "http://127.0.0.1:" & FreePort())
        Assert.Null(OfficialPackApi.CheckLauncherUpdate("2.0.0"))
    End Sub

End Class
