Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

''' <summary>
''' Talks to the modpack service over HTTP: it lists packs and their versions, checks for launcher
''' and pack updates, and downloads packs, patches and launcher builds to local files. Each service
''' request path, including its query, is signed by BuildSignedHeaders, and the signed path must be
''' exactly the one requested. Entry and PackVersion hold parsed listing data, and WithVersion
''' combines them so DownloadPack can fetch any version. Installed packs are tracked by a small JSON
''' marker file that WriteMarker creates and ReadMarker parses. Patches from CheckUpdate are fetched
''' by DownloadPatch and then unpacked into the instance by ApplyPatch.
''' </summary>
Public Module OfficialPackApi

    ''' <summary>
    ''' The service address: the environment variable MIRONOR_SERVER when it is set, else the default.
    ''' </summary>
    Public ReadOnly Property BaseUrl As String
        Get
            ' An environment variable named MIRONOR_SERVER overrides the built-in address; callers
            ' still pass the result through NormalizeBase before building URLs.
            Return If(Environment.GetEnvironmentVariable("MIRONOR_SERVER"), "http://203.0.113.10:2080")
        End Get
    End Property
    ''' <summary>
    ''' HMAC key used by BuildSignedHeaders; changing it changes every signature this module sends.
    ''' </summary>
    Private Const ClientSecret As String = "CLIENT_SECRET_PLACEHOLDER"
    ''' <summary>
    ''' WriteMarker writes this file into the root of an instance folder, and ReadMarker looks for
    ''' it there.
    ''' </summary>
    Public Const MarkerFileName As String = ".mironor-official.json"

    ''' <summary>
    ''' One modpack as listed by FetchPacks, with one property per snake_case JSON field; its
    ''' version fields describe the pack's current version.
    ''' </summary>
    Public Class Entry

        Public Property Id As Integer
        Public Property Slug As String = ""
        Public Property Name As String = ""
        Public Property Summary As String = ""
        Public Property Description As String = ""
        Public Property McVersion As String = ""
        Public Property Loader As String = ""
        Public Property LoaderVersion As String = ""
        Public Property PackVersion As String = ""
        Public Property Tags As New List(Of String)
        Public Property CoverUrl As String = ""
        Public Property DownloadUrl As String = ""
        Public Property FileName As String = ""
        Public Property FileSize As Long
        Public Property Sha256 As String = ""
        ''' <summary>
        ''' True when the file is served by the service itself, which makes DownloadPack send signed
        ''' headers.
        ''' </summary>
        Public Property HasUpload As Boolean
        Public Property Downloads As Long
        Public Property UpdatedAt As Long

        ''' <summary>
        ''' Keeps the pack's descriptive fields but takes the version, download URL, file name,
        ''' size, hash and upload flag from the given PackVersion, so DownloadPack fetches and
        ''' checks that version. The copy shares the same Tags list instance rather than a new one.
        ''' </summary>
        Public Function WithVersion(Version As PackVersion) As Entry
            Return New Entry With {
                .Id = Id, .Slug = Slug, .Name = Name, .Summary = Summary,
                .Description = Description, .McVersion = McVersion, .Loader = Loader,
                .LoaderVersion = LoaderVersion, .PackVersion = Version.Version, .Tags = Tags,
                .CoverUrl = CoverUrl, .DownloadUrl = Version.DownloadUrl, .FileName = Version.FileName,
                .FileSize = Version.FileSize, .Sha256 = Version.Sha256, .HasUpload = Version.HasUpload,
                .Downloads = Downloads, .UpdatedAt = UpdatedAt
            }
        End Function
    End Class

    Public Class PackVersion
        Public Property Version As String = ""
        Public Property FileName As String = ""
        Public Property FileSize As Long
        Public Property Sha256 As String = ""
        Public Property CreatedAt As Long
        Public Property DownloadUrl As String = ""
        Public Property HasUpload As Boolean
    End Class

    Public Class LauncherUpdateInfo
        Public Property LatestVersion As String = ""
        Public Property VersionCode As Long
        Public Property DownloadUrl As String = ""
        Public Property Changelog As String = ""
        Public Property ForceUpdate As Boolean
        Public Property DirectDownload As Boolean
        Public Property UpdateAvailable As Boolean
    End Class

    Public Class UpdateInfo
        Public Property LatestVersion As String = ""
        Public Property PatchUrl As String = ""
        Public Property PatchSha256 As String = ""
        Public Property PatchSize As Long
    End Class

    Public Class InstalledPack
        Public Property Slug As String = ""
        Public Property Version As String = ""
        Public Property Name As String = ""
        Public Property InstancePath As String = ""
    End Class

    Public Function FetchPackVersions(Pack As Entry) As List(Of PackVersion)
        Dim BaseApiUrl = NormalizeBase(BaseUrl)
        ' The trailing "_" timestamp makes each URL distinct, and it is part of the path that gets
        ' signed.
        Dim UrlPath = "/api/v1/modpacks/" & Uri.EscapeDataString(Pack.Slug) & "/versions?_=" & ModBase.GetUnixTimestampUtc()
        Dim Response = ModNet.NetRequestByClient(BaseApiUrl & UrlPath, Nothing, Nothing,
                                                 Nothing, "*/*", 15000, BuildSignedHeaders("GET", UrlPath), True, Nothing, False, False)
        ' A reply that is not a JSON object makes the CType throw; an object without a "data"
        ' array yields an empty list.
        Dim Arr = TryCast(CType(Response.DeserializeJson, JObject)("data"), JArray)
        Dim Result As New List(Of PackVersion)
        If Arr Is Nothing Then Return Result
        For Each Item In Arr
            Dim ObjectItem = TryCast(Item, JObject)
            If ObjectItem Is Nothing Then Continue For
            Dim DownloadUrl = GetString(ObjectItem, "download_url")
            Result.Add(New PackVersion With {
                .Version = GetString(ObjectItem, "version"),
                .FileName = GetString(ObjectItem, "file_name"),
                .FileSize = GetLong(ObjectItem, "file_size"),
                .Sha256 = GetString(ObjectItem, "sha256"),
                .CreatedAt = GetLong(ObjectItem, "created_at"),
                .DownloadUrl = DownloadUrl,
                .HasUpload = DownloadUrl.StartsWithF(BaseApiUrl & "/", True)
            })
        Next
        Return Result
    End Function

    Public Function FetchPacks() As List(Of Entry)
        Dim BaseApiUrl = NormalizeBase(BaseUrl)
        ' An empty address would give a relative URL, so the call fails early with a clear
        ' message.
        If BaseApiUrl = "" Then Throw New Exception("官方整合包服务地址为空")
        ' At most 100 packs are requested, and this call does not page through further results.
        Dim UrlPath = "/api/v1/modpacks?limit=100&_=" & ModBase.GetUnixTimestampUtc()
        Dim Response = ModNet.NetRequestByClient(BaseApiUrl & UrlPath, Nothing, Nothing,
                                                 Nothing, "*/*", 20000, BuildSignedHeaders("GET", UrlPath), True, Nothing, False, False)
        Dim Json = CType(Response.DeserializeJson, JObject)
        Dim DataArray = TryCast(Json("data"), JArray)
        Dim Result As New List(Of Entry)
        If DataArray Is Nothing Then Return Result
        For Each RawItem In DataArray

            Dim Item = TryCast(RawItem, JObject)
            If Item Is Nothing Then Continue For
            Dim Entry As New Entry With {
                .Id = GetLong(Item, "id"),
                .Slug = GetString(Item, "slug"),
                .Name = GetString(Item, "name"),
                .Summary = GetString(Item, "summary"),
                .Description = GetString(Item, "description"),
                .McVersion = GetString(Item, "mc_version"),
                .Loader = GetString(Item, "loader"),
                .LoaderVersion = GetString(Item, "loader_version"),
                .PackVersion = GetString(Item, "pack_version"),
                .CoverUrl = GetString(Item, "cover_url"),
                .DownloadUrl = GetString(Item, "download_url"),
                .FileName = GetString(Item, "file_name"),
                .FileSize = GetLong(Item, "file_size"),
                .Sha256 = GetString(Item, "sha256"),
                .HasUpload = GetBool(Item, "has_upload"),
                .Downloads = GetLong(Item, "downloads"),
                .UpdatedAt = GetLong(Item, "updated_at")
            }
            ' Blank tags are dropped; a missing or non-array "tags" field leaves the list empty.
            Dim Tags = TryCast(Item("tags"), JArray)
            If Tags IsNot Nothing Then
                For Each Tag In Tags
                    Dim TagText = Tag.ToString()
                    If Not String.IsNullOrWhiteSpace(TagText) Then Entry.Tags.Add(TagText)
                Next
            End If
            Result.Add(Entry)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Returns the service's modpack_count, or 0 when the field is missing or not a whole number.
    ''' </summary>
    Public Function TestConnection() As Integer
        Dim BaseApiUrl = NormalizeBase(BaseUrl)
        If BaseApiUrl = "" Then Throw New Exception("官方整合包服务地址为空")
        Dim Response = ModNet.NetRequestByClient(BaseApiUrl & "/api/v1/meta", Nothing, Nothing,
                                                 Nothing, "*/*", 15000, BuildSignedHeaders("GET", "/api/v1/meta"), True, Nothing, False, False)
        Return GetLong(CType(Response.DeserializeJson, JObject), "modpack_count")
    End Function

    ''' <summary>
    ''' Downloads a pack to LocalPath and checks it. When signing is needed, the service may reply
    ''' with JSON naming a node URL instead of the file itself, and that URL is then fetched
    ''' unsigned. Afterwards the size and SHA-256 are checked; on a mismatch the file is deleted and
    ''' an exception is thrown.
    ''' </summary>
    Public Sub DownloadPack(Pack As Entry, LocalPath As String,
                            Optional Progress As Action(Of Long, Long) = Nothing)
        If Pack Is Nothing Then Throw New ArgumentNullException(NameOf(Pack))
        If String.IsNullOrWhiteSpace(Pack.DownloadUrl) Then Throw New Exception("该整合包没有配置下载地址")
        Dim BaseApiUrl = NormalizeBase(BaseUrl)
        ' Signs either when the entry says it was uploaded or when its URL sits under the service
        ' base, so both FetchPacks entries and FetchPackVersions entries are covered.
        Dim RequiresSignature = Pack.HasUpload OrElse Pack.DownloadUrl.StartsWithF(BaseApiUrl & "/", True)
        Dim TargetDir = IO.Path.GetDirectoryName(LocalPath)
        ' A bare file name gives no directory part, so nothing is created in that case.
        If Not String.IsNullOrEmpty(TargetDir) Then IO.Directory.CreateDirectory(TargetDir)
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromHours(2)
            Using Request As New HttpRequestMessage(HttpMethod.Get, Pack.DownloadUrl)
                If RequiresSignature Then
                    ' The signed path is taken from the parsed URL so it matches what HttpClient
                    ' actually requests.
                    Dim Headers = BuildSignedHeaders("GET", New Uri(Pack.DownloadUrl).PathAndQuery)
                    For Index As Integer = 0 To Headers.GetUpperBound(0)
                        Request.Headers.TryAddWithoutValidation(Headers(Index, 0), Headers(Index, 1))
                    Next
                End If
                ' ResponseHeadersRead makes the body stream to disk instead of being buffered in
                ' memory.
                Using Response = Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                    EnsureDownloadResponse(Response)
                    Dim MediaType = If(Response.Content.Headers.ContentType Is Nothing, "", Response.Content.Headers.ContentType.MediaType)
                    ' A JSON reply to a signed request is a redirect description rather than the
                    ' archive.
                    If RequiresSignature AndAlso String.Equals(MediaType, "application/json", StringComparison.OrdinalIgnoreCase) Then
                        Dim UrlText = GetString(CType(Response.Content.ReadAsStringAsync().GetAwaiter().GetResult().DeserializeJson, JObject), "url")
                        If String.IsNullOrWhiteSpace(UrlText) Then Throw New Exception("后端没有返回节点下载地址")
                        DownloadDirect(UrlText, LocalPath, Progress)
                    Else
                        DownloadResponseStream(Response, LocalPath, Progress)
                    End If
                End Using
            End Using
        End Using
        ' The size check runs first, so the SHA-256 is only computed when the size already
        ' matches; a FileSize of 0 skips it.
        If Pack.FileSize > 0 AndAlso New IO.FileInfo(LocalPath).Length <> Pack.FileSize Then
            Dim ActualSize = New IO.FileInfo(LocalPath).Length
            FileUtils.Delete(LocalPath, False)
            Throw New Exception($"整合包大小校验失败（应为 {Pack.FileSize} 字节，实际为 {ActualSize} 字节）")
        End If
        If Not String.IsNullOrWhiteSpace(Pack.Sha256) AndAlso
           Not CryptographyUtils.ComputeFileHash(LocalPath, CryptographyUtils.HashMethod.Sha256).Equals(Pack.Sha256, StringComparison.OrdinalIgnoreCase) Then
            FileUtils.Delete(LocalPath, False)
            Throw New Exception("整合包 SHA-256 校验失败，文件可能已损坏或被篡改")
        End If
    End Sub

    ''' <summary>
    ''' Fetches a node URL without signature headers. A 401 is checked before EnsureDownloadResponse
    ''' so that it reports an expired link instead of a signature failure.
    ''' </summary>
    Private Sub DownloadDirect(Url As String, LocalPath As String, Progress As Action(Of Long, Long))
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromHours(2)
            Using Response = Client.GetAsync(Url, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                If Response.StatusCode = Net.HttpStatusCode.Unauthorized Then Throw New Exception("节点下载链接已过期，请重新点击下载")
                EnsureDownloadResponse(Response)
                DownloadResponseStream(Response, LocalPath, Progress)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Maps 401 and 404 to readable messages; any other non-success status throws
    ''' HttpRequestException from EnsureSuccessStatusCode.
    ''' </summary>
    Private Sub EnsureDownloadResponse(Response As HttpResponseMessage)
        If Response.StatusCode = Net.HttpStatusCode.Unauthorized Then Throw New Exception("官方整合包客户端签名校验失败，请检查本机时间或服务端客户端密钥配置")
        If Response.StatusCode = Net.HttpStatusCode.NotFound Then Throw New Exception("整合包文件不存在，请联系管理员")
        Response.EnsureSuccessStatusCode()
    End Sub

    ''' <summary>
    ''' Copies the response body to LocalPath in 80 KB chunks. FileMode.Create replaces any existing
    ''' file.
    ''' </summary>
    Private Sub DownloadResponseStream(Response As HttpResponseMessage, LocalPath As String,
                                       Progress As Action(Of Long, Long))
        ' Total is 0 when the server sends no Content-Length, so progress callers must handle an
        ' unknown total.
        Dim Total = Response.Content.Headers.ContentLength.GetValueOrDefault()
        Using ContentStream = Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
            Using Stream As New IO.FileStream(LocalPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 81920, False)

                Dim Buffer(81919) As Byte
                Dim Downloaded As Long = 0
                While True
                    Dim Count = ContentStream.Read(Buffer, 0, Buffer.Length)
                    If Count <= 0 Then Exit While
                    Stream.Write(Buffer, 0, Count)
                    Downloaded += Count
                    ' Reports the running byte count after each chunk, for example (81920, total),
                    ' then (163840, total), and so on.
                    If Progress IsNot Nothing Then Progress(Downloaded, Total)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the authentication headers as rows of name and value. The signature is a lowercase
    ''' hex HMAC-SHA256 over the method, path with query, Unix timestamp, nonce and body hash,
    ''' joined by line feeds.
    ''' </summary>
    Private Function BuildSignedHeaders(Method As String, PathAndQuery As String) As String(,)
        Dim Timestamp = ModBase.GetUnixTimestampUtc().ToString()
        ' A GUID in "N" format is 32 hex digits, so the nonce is the first 16 of them.
        Dim Nonce = Guid.NewGuid().ToString("N").Substring(0, 16)
        ' Every caller here signs a bodyless GET, so the body hash is always that of empty text.
        Dim BodyHash = CryptographyUtils.ComputeHash("", CryptographyUtils.HashMethod.Sha256)
        Dim Canonical = Method.ToUpperInvariant() & vbLf & PathAndQuery & vbLf & Timestamp & vbLf & Nonce & vbLf & BodyHash
        Dim Signature As String
        Using Hmac As New HMACSHA256(Encoding.UTF8.GetBytes(ClientSecret))

            ' Yields 64 lowercase hex characters with no dashes.
            Signature = BitConverter.ToString(Hmac.ComputeHash(Encoding.UTF8.GetBytes(Canonical))).Replace("-", "").ToLowerInvariant()
        End Using
        ' Callers loop from 0 to GetUpperBound(0) and add column 0 as the name and column 1 as the
        ' value.
        Return {{"X-PCL-Client", "pcl2"}, {"X-PCL-Timestamp", Timestamp}, {"X-PCL-Nonce", Nonce}, {"X-PCL-Signature", Signature}, {"Accept", "application/json"}, {"Cache-Control", "no-cache"}}
    End Function

    ''' <summary>
    ''' Trims whitespace and every trailing slash, so a value ending in "//" loses both; null or
    ''' blank input gives "".
    ''' </summary>
    Public Function NormalizeBase(Server As String) As String
        If String.IsNullOrWhiteSpace(Server) Then Return ""
        Return Server.Trim().TrimEnd("/"c)
    End Function

    Public Function LoaderName(Loader As String) As String
        ' Matching ignores case, so "Forge" and "FORGE" both map to "Forge".
        Select Case (If(Loader, "")).ToLowerInvariant()
            Case "vanilla" : Return "原版"
            Case "forge" : Return "Forge"
            Case "neoforge" : Return "NeoForge"
            Case "fabric" : Return "Fabric"
            Case "quilt" : Return "Quilt"
            Case "liteloader" : Return "LiteLoader"
            Case "optifine" : Return "OptiFine"
            ' Unknown loader names are returned as given; null or blank input returns the unknown
            ' label.
            Case Else : Return If(String.IsNullOrWhiteSpace(Loader), "未知", Loader)
        End Select
    End Function

    ''' <summary>
    ''' Scales by 1024 until the value drops below 1024 or the TB unit is reached. For example, 1536
    ''' becomes 1.5 KB and 1048576 becomes 1 MB. Zero and negative values give "0 B".
    ''' </summary>
    Public Function FormatSize(Bytes As Long) As String
        If Bytes <= 0 Then Return "0 B"
        Dim Units = {"B", "KB", "MB", "GB", "TB"}
        Dim Index As Integer = 0
        Dim Value As Double = Bytes
        While Value >= 1024 AndAlso Index < Units.Length - 1
            Value /= 1024
            Index += 1
        End While
        ' Plain bytes print as whole numbers, and larger units show at most one decimal, so 1023
        ' gives "1023 B" and 2048 gives "2 KB".
        Return Value.ToString(If(Index = 0, "0", "0.#")) & " " & Units(Index)
    End Function

    Public Function SafeInstanceName(Name As String) As String
        ' Besides the characters the OS forbids in file names, "!" and ";" are also replaced.
        Dim Invalid = IO.Path.GetInvalidFileNameChars().Concat({"!"c, ";"c}).ToArray()
        Dim Builder As New StringBuilder()
        For Each Character In If(Name, "")
            If Invalid.Contains(Character) Then
                Builder.Append("_"c)
            Else
                Builder.Append(Character)
            End If
        Next
        ' Trailing dots are removed, so "My:Pack." becomes "My_Pack".
        Dim Result = Builder.ToString().Trim().TrimEnd("."c)
        ' Null, empty or all-dot names fall back to a fixed name.
        If Result = "" OrElse Result = "." OrElse Result = ".." Then Result = "OfficialPack"
        ' Long names are cut to 60 characters, and any space left at the cut is trimmed.
        If Result.Length > 60 Then Result = Result.Substring(0, 60).TrimEnd()
        Return Result
    End Function

    ''' <summary>
    ''' Missing or JSON-null fields become "", so callers never see Nothing.
    ''' </summary>
    Private Function GetString(Obj As JObject, Key As String) As String
        Dim Value = Obj(Key)
        If Value Is Nothing OrElse Value.Type = JTokenType.Null Then Return ""
        Return Value.ToString()
    End Function

    Private Function GetBool(Obj As JObject, Key As String) As Boolean
        Dim Value = Obj(Key)
        If Value Is Nothing OrElse Value.Type = JTokenType.Null Then Return False
        ' A JSON true and the string "true" both count, ignoring case; anything else is False.
        Return Value.ToString().Equals("true", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetLong(Obj As JObject, Key As String) As Long
        Dim Value = Obj(Key)
        If Value Is Nothing OrElse Value.Type = JTokenType.Null Then Return 0
        Dim LongValue As Long
        ' Values that do not parse as a whole number, such as 1.5 or "abc", become 0.
        Return If(Long.TryParse(Value.ToString(), LongValue), LongValue, 0)
    End Function

    ''' <summary>
    ''' Asks the service about a newer launcher for this platform. It returns Nothing when the reply
    ''' has no "latest" object and also on any failure, which is only logged.
    ''' </summary>
    Public Function CheckLauncherUpdate(CurrentVersion As String) As LauncherUpdateInfo
        Dim UrlPath = "/api/v1/launcher/update?current=" & Uri.EscapeDataString(CurrentVersion) &
                      "&platform=windows&_=" & ModBase.GetUnixTimestampUtc()
        Try
            Dim Response = ModNet.NetRequestByClient(NormalizeBase(BaseUrl) & UrlPath, Nothing, Nothing,
                                                     Nothing, "*/*", 15000, BuildSignedHeaders("GET", UrlPath), True, Nothing, False, False)
            Dim Json = CType(Response.DeserializeJson, JObject)
            Dim LatestObj = TryCast(Json("latest"), JObject)
            If LatestObj Is Nothing Then Return Nothing
            Return New LauncherUpdateInfo With {
                .LatestVersion = GetString(LatestObj, "version"),
                .VersionCode = GetLong(LatestObj, "version_code"),
                .DownloadUrl = GetString(LatestObj, "download_url"),
                .Changelog = GetString(LatestObj, "changelog"),
                .ForceUpdate = GetBool(Json, "force_update"),
                .DirectDownload = GetBool(LatestObj, "direct_download"),
                .UpdateAvailable = GetBool(Json, "update_available")
            }
        Catch ex As Exception
            Logger.Warn(ex, "检查 MiroNor 启动器更新失败", LogBehavior.ToastIfDebug)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Streams a launcher build from any URL without signature headers, with a ten-minute timeout.
    ''' No hash or size check is made.
    ''' </summary>
    Public Sub DownloadLauncherUpdate(Url As String, LocalPath As String,
                                      Optional Progress As Action(Of Long, Long) = Nothing)
        Dim TargetDir = IO.Path.GetDirectoryName(LocalPath)
        If Not String.IsNullOrEmpty(TargetDir) Then IO.Directory.CreateDirectory(TargetDir)
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromMinutes(10)
            Using Response = Client.GetAsync(Url, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                Response.EnsureSuccessStatusCode()
                Dim Total = Response.Content.Headers.ContentLength.GetValueOrDefault()
                Using ContentStream = Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                    Using Stream As New IO.FileStream(LocalPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 81920, False)

                        Dim Buffer(81919) As Byte
                        Dim Downloaded As Long = 0
                        While True
                            Dim Count = ContentStream.Read(Buffer, 0, Buffer.Length)
                            If Count <= 0 Then Exit While
                            Stream.Write(Buffer, 0, Count)
                            Downloaded += Count
                            If Progress IsNot Nothing Then Progress(Downloaded, Total)
                        End While
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Asks for a patch from InstalledVersion to the pack's latest version. A 404 or 409 reply
    ''' returns Nothing, and any other request error propagates.
    ''' </summary>
    Public Function CheckUpdate(Pack As Entry, InstalledVersion As String) As UpdateInfo
        Dim UrlPath = "/api/v1/modpacks/" & Uri.EscapeDataString(Pack.Slug) &
                      "/update?from=" & Uri.EscapeDataString(InstalledVersion) & "&_=" & ModBase.GetUnixTimestampUtc()
        Try
            Dim Response = ModNet.NetRequestByClient(NormalizeBase(BaseUrl) & UrlPath, Nothing, Nothing,
                                                     Nothing, "*/*", 15000, BuildSignedHeaders("GET", UrlPath), True, Nothing, False, False)
            Dim Json = CType(Response.DeserializeJson, JObject)
            Return New UpdateInfo With {
                .LatestVersion = GetString(Json, "latest_version"),
                .PatchUrl = GetString(Json, "patch_url"),
                .PatchSha256 = GetString(Json, "patch_sha256"),
                .PatchSize = GetLong(Json, "patch_size")
            }
        Catch ex As HttpRequestCodeException
            If ex.StatusCode = Net.HttpStatusCode.NotFound OrElse ex.StatusCode = Net.HttpStatusCode.Conflict Then Return Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Downloads a patch with signed headers and checks it against PatchSha256 when that is given,
    ''' deleting the file on a mismatch. No size check is made.
    ''' </summary>
    Public Sub DownloadPatch(Update As UpdateInfo, LocalPath As String,
                             Optional Progress As Action(Of Long, Long) = Nothing)
        ' Parsing first makes an empty or relative PatchUrl throw before any folder is created.
        Dim PatchUri = New Uri(Update.PatchUrl)
        Dim TargetDir = IO.Path.GetDirectoryName(LocalPath)
        If Not String.IsNullOrEmpty(TargetDir) Then IO.Directory.CreateDirectory(TargetDir)
        Using Client As New HttpClient()
            Client.Timeout = TimeSpan.FromHours(1)
            Using Request As New HttpRequestMessage(HttpMethod.Get, PatchUri)
                Dim Headers = BuildSignedHeaders("GET", PatchUri.PathAndQuery)
                For Index As Integer = 0 To Headers.GetUpperBound(0)
                    Request.Headers.TryAddWithoutValidation(Headers(Index, 0), Headers(Index, 1))
                Next
                Using Response = Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                    Response.EnsureSuccessStatusCode()
                    Dim Total = Response.Content.Headers.ContentLength.GetValueOrDefault()
                    Using ContentStream = Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                        Using Stream As New IO.FileStream(LocalPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 81920, False)

                            Dim Buffer(81919) As Byte
                            Dim Downloaded As Long = 0
                            While True
                                Dim Count = ContentStream.Read(Buffer, 0, Buffer.Length)
                                If Count <= 0 Then Exit While
                                Stream.Write(Buffer, 0, Count)
                                Downloaded += Count
                                If Progress IsNot Nothing Then Progress(Downloaded, Total)
                            End While
                        End Using
                    End Using
                End Using
            End Using
        End Using
        If Not String.IsNullOrWhiteSpace(Update.PatchSha256) AndAlso
           Not CryptographyUtils.ComputeFileHash(LocalPath, CryptographyUtils.HashMethod.Sha256).Equals(Update.PatchSha256, StringComparison.OrdinalIgnoreCase) Then
            FileUtils.Delete(LocalPath, False)
            Throw New Exception("增量补丁 SHA-256 校验失败")
        End If
    End Sub

    ''' <summary>
    ''' Writes every file in the patch archive into the instance, then deletes the paths listed
    ''' under "deleted" in the .mironor-patch.json manifest. The manifest must exist, or nothing is
    ''' written. Any resolved path outside the instance root throws.
    ''' </summary>
    Public Sub ApplyPatch(PatchPath As String, InstancePath As String)
        ' The trailing backslash matters for the prefix checks below: with a root of "C:\Inst\", a
        ' path in "C:\Inst2\" does not match.
        Dim Root = IO.Path.GetFullPath(If(InstancePath, "").TrimEnd("\"c) & "\")
        Using Archive = FileUtils.OpenZip(PatchPath, Nothing)

            Dim ManifestEntry = Archive.GetEntry(".mironor-patch.json")
            If ManifestEntry Is Nothing Then Throw New Exception("增量补丁缺少清单")
            ' The manifest is read before any file is written, so an archive without it changes
            ' nothing.
            Dim Manifest = CType(ManifestEntry.Open().ReadString(Encoding.UTF8).DeserializeJson(), JObject)
            For Each Entry In Archive.Entries
                ' Names ending in "/" are directory entries, so they are skipped; folders are
                ' created as files need them.
                If Entry.FullName = ".mironor-patch.json" OrElse Entry.FullName.EndsWith("/") Then Continue For
                Dim RelativePath = Entry.FullName.Replace("/"c, "\"c)
                ' GetFullPath resolves ".." segments, so a name like "..\x" ends outside Root and
                ' fails the check.
                Dim TargetPath = IO.Path.GetFullPath(IO.Path.Combine(Root, RelativePath))
                If Not TargetPath.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("增量补丁包含非法路径")
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(TargetPath))
                ' FileMode.Create replaces existing files with the patch contents.
                Using Stream = Entry.Open(), Output As New IO.FileStream(TargetPath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 81920, False)

                    Stream.CopyTo(Output)
                End Using
            Next
            Dim Deleted = TryCast(Manifest("deleted"), JArray)
            ' Returning here leaves the Using block, so the archive is still disposed.
            If Deleted Is Nothing Then Return
            For Each Item In Deleted
                ' Leading separators are trimmed so that Combine treats the listed path as
                ' relative to Root rather than rooted.
                Dim RelativePath = Item.ToString().Replace("/"c, "\"c).TrimStart("\"c)
                Dim TargetPath = IO.Path.GetFullPath(IO.Path.Combine(Root, RelativePath))
                If Not TargetPath.StartsWith(Root, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("增量补丁包含非法删除路径")
                ' Only files are removed; paths that are missing or that name directories are
                ' ignored.
                If IO.File.Exists(TargetPath) Then IO.File.Delete(TargetPath)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Records the pack's slug, current PackVersion and name in the marker file. The folder is
    ''' created first if needed.
    ''' </summary>
    Public Sub WriteMarker(Pack As Entry, InstanceFolder As String)
        Dim Marker As New JObject
        Marker("slug") = Pack.Slug
        Marker("version") = Pack.PackVersion
        Marker("name") = Pack.Name
        IO.Directory.CreateDirectory(InstanceFolder)
        FileUtils.Write(IO.Path.Combine(InstanceFolder, MarkerFileName), Marker.ToString(), Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no marker or it cannot be parsed, with the parse failure
    ''' logged.
    ''' </summary>
    Public Function ReadMarker(InstanceFolder As String) As InstalledPack
        Dim MarkerPath = IO.Path.Combine(InstanceFolder, MarkerFileName)
        If Not IO.File.Exists(MarkerPath) Then Return Nothing
        Try
            Dim Json = CType(FileUtils.ReadAsString(MarkerPath, Nothing, Nothing).DeserializeJson(), JObject)
            Return New InstalledPack With {
                .Slug = GetString(Json, "slug"),
                .Version = GetString(Json, "version"),
                .Name = GetString(Json, "name"),
                .InstancePath = If(InstanceFolder.EndsWith("\"), InstanceFolder, InstanceFolder & "\")
            }
        Catch ex As Exception
            Logger.Warn(ex, "读取官方整合包安装标记失败", LogBehavior.ToastIfDebug)
            Return Nothing
        End Try
    End Function
End Module
