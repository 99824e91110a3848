' Stand-in for the official modpack service that OfficialPackApi calls, which cannot be had here:
' its HTTP API on 127.0.0.1, served from a PackData folder, with the client's signatures checked.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class Server
    Implements IDisposable

    ''' <summary>
    ''' The client secret that OfficialPackApi signs with.
    ''' </summary>
    Public Const DefaultSecret As String = "CLIENT_SECRET_PLACEHOLDER"
    ''' <summary>
    ''' How long a node link stays valid.
    ''' </summary>
    Private Const NodeLinkSeconds As Integer = 600

    Public ReadOnly Property BaseUrl As String
    Private ReadOnly Data As PackData
    Private ReadOnly Secret As String
    Private ReadOnly Listener As New HttpListener

    Public Sub New(DataFolder As String, Port As Integer, Optional Secret As String = DefaultSecret)
        BaseUrl = $"http://127.0.0.1:{Port}"
        Data = New PackData(DataFolder)
        Me.Secret = Secret
        Listener.Prefixes.Add(BaseUrl & "/")
        Listener.Start()
        Dim Worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

    Private Sub Serve()
        While True
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch
                ' The listener was closed.
                Return
            End Try
            ThreadPool.QueueUserWorkItem(Sub() Handle(Context))
        End While
    End Sub

    Private Sub Handle(Context As HttpListenerContext)
        Try
            Route(Context.Request, Context.Response)
        Catch ex As Exception
            Try
                Reply(Context.Response, 500, New JObject From {{"error", ex.Message}})
            Catch
                ' The client has gone.
            End Try
        End Try
    End Sub

    Private Sub Route(Request As HttpListenerRequest, Response As HttpListenerResponse)
        Dim Parts = Request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(AddressOf Uri.UnescapeDataString).ToArray()
        Dim Query = Request.QueryString
        ' Node links and the launcher file are served without a signature.
        If Parts.Length = 3 AndAlso Parts(0) = "node" Then
            Dim Expires As Long
            If Not Long.TryParse(Query("expires"), Expires) OrElse Expires < DateTimeOffset.UtcNow.ToUnixTimeSeconds() Then
                Reply(Response, 401, New JObject From {{"error", "node link expired"}})
            ElseIf Not HasVersion(Data.Pack(Parts(1)), Parts(2)) Then
                Reply(Response, 404, New JObject From {{"error", "not found"}})
            Else
                Reply(Response, 200, "application/zip", Data.VersionZip(Parts(1), Parts(2)))
            End If
            Return
        End If
        If Parts.Length = 2 AndAlso Parts(0) = "launcher" AndAlso Data.Launcher() IsNot Nothing Then
            Reply(Response, 200, "application/octet-stream", Data.LauncherFileBytes())
            Return
        End If
        If Parts.Length < 3 OrElse Parts(0) <> "api" OrElse Parts(1) <> "v1" Then
            Reply(Response, 404, New JObject From {{"error", "not found"}})
            Return
        End If
        If Not IsSigned(Request) Then
            Reply(Response, 401, New JObject From {{"error", "bad signature"}})
            Return
        End If
        Dim Pack = If(Parts.Length > 3 AndAlso Parts(2) = "modpacks", Data.Pack(Parts(3)), Nothing)
        ' The slug and the version in a path match "*".
        Dim Route = String.Join("/", Parts.Skip(2).Select(Function(Part, Index) If(Parts(2) = "modpacks" AndAlso (Index = 1 OrElse Index = 3), "*", Part)))
        Select Case Route
            Case "meta"
                Reply(Response, 200, New JObject From {{"modpack_count", Data.Packs().Count}})
            Case "modpacks"
                Dim Limit As Integer
                If Not Integer.TryParse(Query("limit"), Limit) Then Limit = Integer.MaxValue
                Reply(Response, 200, New JObject From {{"data", New JArray(Data.Packs().Take(Limit).Select(AddressOf PackJson))}})
            Case "modpacks/*/versions"
                If Pack Is Nothing Then GoTo NotFound
                Reply(Response, 200, New JObject From {{"data", New JArray(PackData.Versions(Pack).Select(Function(V) VersionJson(Pack, V)))}})
            Case "modpacks/*/versions/*/download"
                If Not HasVersion(Pack, Parts(5)) Then GoTo NotFound
                Data.CountDownload(Parts(3))
                If Pack.Value(Of Boolean?)("node").GetValueOrDefault() Then
                    Dim Expires = DateTimeOffset.UtcNow.ToUnixTimeSeconds() + NodeLinkSeconds
                    Reply(Response, 200, New JObject From {{"url", $"{BaseUrl}/node/{Uri.EscapeDataString(Parts(3))}/{Uri.EscapeDataString(Parts(5))}?expires={Expires}"}})
                Else
                    Reply(Response, 200, "application/zip", Data.VersionZip(Parts(3), Parts(5)))
                End If
            Case "modpacks/*/update"
                If Not HasVersion(Pack, Query("from")) Then GoTo NotFound
                Dim Latest = PackData.Versions(Pack).Last()
                If Query("from") = Latest Then
                    Reply(Response, 409, New JObject From {{"error", "already latest"}})
                    Return
                End If
                Dim Patch = Data.PatchZip(Parts(3), Query("from"), Latest)
                Reply(Response, 200, New JObject From {
                    {"latest_version", Latest},
                    {"patch_url", $"{BaseUrl}/api/v1/modpacks/{Uri.EscapeDataString(Parts(3))}/patch?from={Uri.EscapeDataString(Query("from"))}&to={Uri.EscapeDataString(Latest)}"},
                    {"patch_sha256", Convert.ToHexStringLower(SHA256.HashData(Patch))},
                    {"patch_size", Patch.Length}})
            Case "modpacks/*/patch"
                If Not HasVersion(Pack, Query("from")) OrElse Not HasVersion(Pack, Query("to")) Then GoTo NotFound
                Reply(Response, 200, "application/zip", Data.PatchZip(Parts(3), Query("from"), Query("to")))
            Case "launcher/update"
                Dim Launcher = Data.Launcher()
                If Launcher Is Nothing Then GoTo NotFound
                Dim Latest = Launcher("version").ToString()
                Reply(Response, 200, New JObject From {
                    {"update_available", IsNewer(Latest, If(Query("current"), ""))},
                    {"force_update", Launcher("force_update")},
                    {"latest", New JObject From {
                        {"version", Latest},
                        {"version_code", Launcher("version_code")},
                        {"download_url", $"{BaseUrl}/launcher/{Uri.EscapeDataString(Launcher("file").ToString())}"},
                        {"changelog", Launcher("changelog")},
                        {"direct_download", Launcher("direct_download")}}}})
            Case Else
                GoTo NotFound
        End Select
        Return
NotFound:
        Reply(Response, 404, New JObject From {{"error", "not found"}})
    End Sub

    ''' <summary>
    ''' Whether the pack is known and has this version.
    ''' </summary>
    Private Shared Function HasVersion(Pack As JObject, Version As String) As Boolean
        Return Pack IsNot Nothing AndAlso PackData.Versions(Pack).Contains(Version)
    End Function

    Private Function VersionJson(Pack As JObject, Version As String) As JObject
        Dim Slug = Pack("slug").ToString()
        Dim Zip = Data.VersionZip(Slug, Version)
        Return New JObject From {
            {"version", Version},
            {"file_name", $"{Slug}-{Version}.zip"},
            {"file_size", Zip.Length},
            {"sha256", Convert.ToHexStringLower(SHA256.HashData(Zip))},
            {"created_at", Data.VersionCreatedAt(Slug, Version)},
            {"download_url", $"{BaseUrl}/api/v1/modpacks/{Uri.EscapeDataString(Slug)}/versions/{Uri.EscapeDataString(Version)}/download"},
            {"has_upload", True}}
    End Function

    ''' <summary>
    ''' A pack as the list shows it: pack.json with its latest version's file.
    ''' </summary>
    Private Function PackJson(Pack As JObject) As JObject
        Dim Latest = PackData.Versions(Pack).Last()
        Dim Result = CType(Pack.DeepClone(), JObject)
        Result.Remove("versions")
        Result.Remove("node")
        Result.Merge(VersionJson(Pack, Latest))
        Result("pack_version") = Latest
        Result("downloads") = Data.DownloadCount(Pack("slug").ToString())
        Result("updated_at") = Result("created_at")
        Return Result
    End Function

    ''' <summary>
    ''' Whether X-PCL-Signature is the HMAC-SHA256 of "METHOD\npath-and-query\ntimestamp\nnonce\nsha256-hex(body)".
    ''' </summary>
    Private Function IsSigned(Request As HttpListenerRequest) As Boolean
        Dim Canonical = String.Join(vbLf, Request.HttpMethod.ToUpperInvariant(), Request.RawUrl, Request.Headers("X-PCL-Timestamp"),
                                    Request.Headers("X-PCL-Nonce"), Convert.ToHexStringLower(SHA256.HashData(Array.Empty(Of Byte)())))
        Dim Expected = Convert.ToHexStringLower(HMACSHA256.HashData(Encoding.UTF8.GetBytes(Secret), Encoding.UTF8.GetBytes(Canonical)))
        Return String.Equals(Expected, Request.Headers("X-PCL-Signature"), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsNewer(Latest As String, Current As String) As Boolean
        Dim LatestVersion As Version = Nothing, CurrentVersion As Version = Nothing
        If Version.TryParse(Latest, LatestVersion) AndAlso Version.TryParse(Current, CurrentVersion) Then Return LatestVersion > CurrentVersion
        Return Latest <> Current
    End Function

    Private Shared Sub Reply(Response As HttpListenerResponse, Status As Integer, Json As JObject)
        Reply(Response, Status, "application/json", Encoding.UTF8.GetBytes(Json.ToString()))
    End Sub

    Private Shared Sub Reply(Response As HttpListenerResponse, Status As Integer, ContentType As String, Body As Byte())
        Response.StatusCode = Status
        Response.ContentType = ContentType
        Response.ContentLength64 = Body.Length
        Response.OutputStream.Write(Body, 0, Body.Length)
        Response.Close()
    End Sub

End Class
