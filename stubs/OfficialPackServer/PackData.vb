' Stand-in for the official modpack service that OfficialPackApi calls, which cannot be had here:
' the packs, versions and launcher entry of a data folder, and the zips and patches built from them.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class PackData

    Public Const PatchManifestName As String = ".mironor-patch.json"
    Private ReadOnly Folder As String
    Private ReadOnly Zips As New ConcurrentDictionary(Of String, Byte())
    Private ReadOnly Downloads As New ConcurrentDictionary(Of String, Long)

    Public Sub New(Folder As String)
        Me.Folder = Path.GetFullPath(Folder)
    End Sub

    ''' <summary>
    ''' Each folder's pack.json, with its slug (the folder name) added.
    ''' </summary>
    Public Function Packs() As List(Of JObject)
        Dim Result As New List(Of JObject)
        For Each PackFolder In Directory.GetDirectories(Folder).OrderBy(Function(F) F, StringComparer.Ordinal)
            Dim PackFile = Path.Combine(PackFolder, "pack.json")
            If Not File.Exists(PackFile) Then Continue For
            Dim Pack = JObject.Parse(File.ReadAllText(PackFile))
            Pack("slug") = Path.GetFileName(PackFolder)
            Result.Add(Pack)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' The pack with this slug, or Nothing.
    ''' </summary>
    Public Function Pack(Slug As String) As JObject
        Return Packs().FirstOrDefault(Function(P) P("slug").ToString() = Slug)
    End Function

    ''' <summary>
    ''' The pack's versions, oldest to newest.
    ''' </summary>
    Public Shared Function Versions(Pack As JObject) As List(Of String)
        Return Pack("versions").Select(Function(V) V.ToString()).ToList()
    End Function

    Public Function VersionCreatedAt(Slug As String, Version As String) As Long
        Return New DateTimeOffset(Directory.GetLastWriteTimeUtc(Path.Combine(Folder, Slug, Version))).ToUnixTimeSeconds()
    End Function

    Public Function DownloadCount(Slug As String) As Long
        Return Downloads.GetValueOrDefault(Slug)
    End Function

    Public Sub CountDownload(Slug As String)
        Downloads.AddOrUpdate(Slug, 1, Function(Key, Count) Count + 1)
    End Sub

    ''' <summary>
    ''' The zip of a version's folder, built once.
    ''' </summary>
    Public Function VersionZip(Slug As String, Version As String) As Byte()
        Return Zips.GetOrAdd(Slug & "/" & Version,
            Function(Key) BuildZip(Path.Combine(Folder, Slug, Version), FilesOf(Slug, Version).Keys, Nothing))
    End Function

    ''' <summary>
    ''' The files new or changed from one version to another, with a manifest that lists the files
    ''' deleted between them.
    ''' </summary>
    Public Function PatchZip(Slug As String, FromVersion As String, ToVersion As String) As Byte()
        Return Zips.GetOrAdd(Slug & "/" & FromVersion & "->" & ToVersion,
            Function(Key)
                Dim OldFiles = FilesOf(Slug, FromVersion)
                Dim NewFiles = FilesOf(Slug, ToVersion)
                Dim Changed = NewFiles.Keys.Where(Function(Name) Not OldFiles.ContainsKey(Name) OrElse
                                                      Not File.ReadAllBytes(OldFiles(Name)).AsSpan().SequenceEqual(File.ReadAllBytes(NewFiles(Name))))
                Dim Manifest As New JObject From {{"from", FromVersion}, {"to", ToVersion},
                                                  {"deleted", New JArray(OldFiles.Keys.Where(Function(Name) Not NewFiles.ContainsKey(Name)))}}
                Return BuildZip(Path.Combine(Folder, Slug, ToVersion), Changed, Manifest.ToString())
            End Function)
    End Function

    ''' <summary>
    ''' launcher.json, or Nothing when there is none.
    ''' </summary>
    Public Function Launcher() As JObject
        Dim LauncherFile = Path.Combine(Folder, "launcher.json")
        Return If(File.Exists(LauncherFile), JObject.Parse(File.ReadAllText(LauncherFile)), Nothing)
    End Function

    Public Function LauncherFileBytes() As Byte()
        Return File.ReadAllBytes(Path.Combine(Folder, Path.GetFileName(Launcher()("file").ToString())))
    End Function

    ''' <summary>
    ''' A version's files by their path in the zip ("/" separated), sorted.
    ''' </summary>
    Private Function FilesOf(Slug As String, Version As String) As SortedDictionary(Of String, String)
        Dim Root = Path.Combine(Folder, Slug, Version)
        Dim Result As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        For Each FilePath In Directory.GetFiles(Root, "*", SearchOption.AllDirectories)
            Result(Path.GetRelativePath(Root, FilePath).Replace("\"c, "/"c)) = FilePath
        Next
        Return Result
    End Function

    Private Shared Function BuildZip(Root As String, Names As IEnumerable(Of String), Manifest As String) As Byte()
        Using Stream As New MemoryStream
            Using Archive As New ZipArchive(Stream, ZipArchiveMode.Create, True)
                If Manifest IsNot Nothing Then
                    Using Writer As New StreamWriter(Archive.CreateEntry(PatchManifestName).Open(), New UTF8Encoding(False))
                        Writer.Write(Manifest)
                    End Using
                End If
                For Each Name In Names
                    Archive.CreateEntryFromFile(Path.Combine(Root, Name), Name)
                Next
            End Using
            Return Stream.ToArray()
        End Using
    End Function

End Class
