' Gives an AI assistant a few read-only tools and one guarded config edit, all confined to one
' instance root directory. Execute dispatches a tool name and its JSON arguments to directory
' listing, text reading, JAR metadata inspection or a Modrinth search, and turns any failure other
' than caller cancellation into an {ok:false,error} object. Every path passes NormalizeRelative
' and SafePath, each ancestor is checked for reparse points, and every read is capped by
' ReadBounded. ApplyConfigEdit takes a per-file lock and checks the SHA-256 from an earlier read
' before ApplyConfigCore backs up, replaces, verifies and records the change in a manifest.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

Public Module AiWorkspaceTools
    ''' <summary>
    ''' Byte caps: 64 KiB for a readable or editable text file, and 128 KiB in total across all
    ''' metadata entries read from one JAR.
    ''' </summary>
    Private Const TextLimit = 65536
    Private Const MetadataLimit = 131072
    ''' <summary>
    ''' Strict UTF-8 with no BOM: GetString and GetBytes throw on invalid input instead of
    ''' substituting characters, which Decode relies on to reject non-UTF-8 files.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(False, True)
    ''' <summary>
    ''' One lock object per full target path, compared case-insensitively; an entry is added on the
    ''' first edit of a path and nothing here removes it, so edits of the same file run one at a
    ''' time.
    ''' </summary>
    Private ReadOnly EditLocks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' These extensions matter only under config/ and defaultconfigs/; see IsConfig.
    ''' </summary>
    Private ReadOnly TextExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".json", ".toml", ".properties", ".cfg", ".conf", ".ini", ".yaml", ".yml", ".txt", ".xml"}
    ''' <summary>
    ''' Exact, case-sensitive entry names inside a JAR whose contents InspectMod returns; all other
    ''' entries are skipped.
    ''' </summary>
    Private ReadOnly MetadataNames As New HashSet(Of String)(StringComparer.Ordinal) From {
        "fabric.mod.json", "quilt.mod.json", "META-INF/mods.toml", "META-INF/neoforge.mods.toml",
        "mcmod.info", "META-INF/MANIFEST.MF"}
    ''' <summary>
    ''' Matches a path segment that is a .env file or contains a credential-like word, or a path
    ''' ending in a key-store or database extension; e.g. config/oauth-settings.json matches.
    ''' NormalizeRelative rejects such paths and ListFiles hides them.
    ''' </summary>
    Private ReadOnly SecretName As New Regex("(^|[/\\])(?:\.env(?:\.|$)|[^/\\]*(?:secret|password|passwd|credential|session|account|authentication|oauth|login|token|private[-_]?key|api[-_]?key)[^/\\]*)(?:[/\\]|$)|\.(?:pem|key|pfx|p12|jks|keystore|db|sqlite)(?:$)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Matches a credential key, then : or =, then a quoted or bare value; group 1 keeps the key
    ''' and separator so Redact replaces only the value.
    ''' </summary>
    Private ReadOnly SecretValue As New Regex("(?im)([""']?(?:(?:access|refresh|client|id|auth|api)[_-]?token|token|authorization|password|passwd|secret|api[_-]?key|private[_-]?key|license[_-]?key|session[_-]?(?:key|token)|x-api-key)[""']?\s*[:=]\s*)(?:""[^""\r\n]*""|'[^'\r\n]*'|[^\s,;}\r\n]+)", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Each case first rejects unknown argument names, then checks types. Cancellation of the
    ''' caller's Token is rethrown; any other exception, including the search's own 25-second
    ''' timeout, becomes {ok:false,error} with text chosen by SafeError.
    ''' </summary>
    Public Function Execute(Name As String, Args As JObject, Root As String, Token As CancellationToken) As JObject
        Try
            Token.ThrowIfCancellationRequested()
            If Args Is Nothing Then Throw New InvalidDataException("工具参数必须是对象。")
            Select Case Name
                Case "list_files"
                    CheckArguments(Args, "path", "recursive")
                    Dim Recursive As Boolean = False
                    If Args.Item("recursive") IsNot Nothing Then
                        If Args.Item("recursive").Type <> JTokenType.Boolean Then Throw New InvalidDataException("recursive 必须是布尔值。")
                        Recursive = CBool(Args.Item("recursive"))
                    End If
                    ' path defaults to mods when absent; recursive defaults to false and must be a
                    ' real JSON boolean, not a string.
                    Return ListFiles(Root, StringArg(Args, "path", False, "mods"), Recursive, Token)
                Case "read_file"
                    CheckArguments(Args, "path")
                    Return ReadText(Root, StringArg(Args, "path"), Token)
                Case "inspect_mod"
                    CheckArguments(Args, "path")
                    Return InspectMod(Root, StringArg(Args, "path"), Token)
                Case "search_mod"
                    CheckArguments(Args, "query", "mc", "loader")
                    ' All three are required strings; their content is checked in BuildSearchUri.
                    Return SearchMod(StringArg(Args, "query"), StringArg(Args, "mc"), StringArg(Args, "loader"), Token)
                Case Else
                    Throw New InvalidDataException("不支持的只读工具。")
            End Select
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Throw
        Catch ex As Exception
            Return New JObject() From {{"ok", False}, {"error", SafeError(ex)}}
        End Try
    End Function

    ''' <summary>
    ''' Any property not in Names fails the whole call, compared case-sensitively, so a misspelled
    ''' key is an error rather than ignored.
    ''' </summary>
    Private Sub CheckArguments(Args As JObject, ParamArray Names As String())
        For Each Item In Args.Properties()
            If Not Names.Contains(Item.Name, StringComparer.Ordinal) Then Throw New InvalidDataException("工具包含不支持的参数。")
        Next
    End Sub

    ''' <summary>
    ''' Fallback is used only when an optional argument is absent; a present value that is not a
    ''' string, JSON null included, throws even for an optional argument.
    ''' </summary>
    Private Function StringArg(Args As JObject, Name As String, Optional Required As Boolean = True, Optional Fallback As String = "") As String
        If Args.Item(Name) Is Nothing AndAlso Not Required Then Return Fallback
        If Args.Item(Name) Is Nothing OrElse Args.Item(Name).Type <> JTokenType.String Then Throw New InvalidDataException("缺少文本参数：" & Name)
        Return CStr(Args.Item(Name))
    End Function

    ''' <summary>
    ''' Breadth-first walk; each queue item is (full path, relative path, depth). It stops at 200
    ''' results, 1000 visited entries or 3 seconds, explores at most 5 levels below the start and
    ''' keeps at most 128 directories pending; hitting a cap sets truncated.
    ''' </summary>
    Private Function ListFiles(Root As String, Relative As String, Recursive As Boolean, Token As CancellationToken) As JObject
        Dim Start = NormalizeRelative(Relative)
        ' Only the first segment is compared; NormalizeRelative has already refused .. segments,
        ' so a path such as mods/sub cannot leave mods.
        If Not {"mods", "config", "defaultconfigs", "logs", "crash-reports"}.Contains(Start.Split("/"c)(0), StringComparer.OrdinalIgnoreCase) Then Throw New InvalidDataException("只能枚举 mods、config、defaultconfigs、logs 或 crash-reports。")
        Dim RootPath = SafePath(Root, Start)
        If Not Directory.Exists(RootPath) Then Throw New InvalidDataException("目录不存在。")
        Dim Files As New JArray(), Pending As New Queue(Of Tuple(Of String, String, Integer)), Visited = 0, Truncated = False
        Pending.Enqueue(Tuple.Create(RootPath, Start, 0))
        Dim Watch = Stopwatch.StartNew()
        Do While Pending.Count > 0 AndAlso Files.Count < 200 AndAlso Visited < 1000 AndAlso Watch.Elapsed < TimeSpan.FromSeconds(3)
            Dim Current = Pending.Dequeue()
            ' Checks the directory and all its ancestors again right before enumerating it.
            AssertNoReparse(Current.Item1)
            For Each Entry In New DirectoryInfo(Current.Item1).EnumerateFileSystemInfos()
                Token.ThrowIfCancellationRequested()
                Visited += 1
                ' Visited counts every entry seen, skipped ones included, so folders full of
                ' unlisted files still use up the budget.
                If Visited > 1000 OrElse Files.Count >= 200 OrElse Watch.Elapsed >= TimeSpan.FromSeconds(3) Then Truncated = True : Exit For
                Dim RelativePath = Current.Item2 & "/" & Entry.Name
                ' Links and junctions are neither listed nor descended into, and secret-looking
                ' names are left out without notice.
                If SecretName.IsMatch(RelativePath) OrElse (Entry.Attributes And FileAttributes.ReparsePoint) <> 0 Then Continue For
                AssertNoReparse(Entry.FullName)
                Dim IsDirectory = (Entry.Attributes And FileAttributes.Directory) <> 0
                ' Directories are always listed; files only if IsListableFile allows them, e.g.
                ' mods/a.jar and logs/latest.log pass, mods/readme.txt does not.
                If Not IsDirectory AndAlso Not IsListableFile(RelativePath) Then Continue For
                Files.Add(New JObject() From {{"path", RelativePath}, {"type", If(IsDirectory, "directory", "file")}, {"bytes", If(IsDirectory, 0L, New FileInfo(Entry.FullName).Length)}})
                If IsDirectory AndAlso Recursive Then
                    ' Children of a directory at depth 5, or found while 128 directories are
                    ' pending, are listed but not enqueued.
                    If Current.Item3 < 5 AndAlso Pending.Count < 128 Then
                        Pending.Enqueue(Tuple.Create(Entry.FullName, RelativePath, Current.Item3 + 1))
                    Else
                        Truncated = True
                    End If
                End If
            Next
        Loop
        ' truncated is also true when directories are still queued after a limit ended the loop.
        Return New JObject() From {{"ok", True}, {"files", Files}, {"truncated", Truncated OrElse Pending.Count > 0 OrElse Files.Count >= 200}}
    End Function

    ''' <summary>
    ''' Under mods/ only .jar files count; elsewhere a file is listable exactly when ReadText would
    ''' accept it.
    ''' </summary>
    Private Function IsListableFile(Relative As String) As Boolean
        If Relative.StartsWith("mods/", StringComparison.OrdinalIgnoreCase) Then Return Relative.EndsWith(".jar", StringComparison.OrdinalIgnoreCase)
        Return IsReadableText(Relative)
    End Function

    ''' <summary>
    ''' Options.txt at the root, or a file under config/ or defaultconfigs/ with a TextExtensions
    ''' extension, case-insensitively. GetExtension takes only the last extension, so
    ''' config/a.json.bak is not a config.
    ''' </summary>
    Private Function IsConfig(Relative As String) As Boolean
        Return Relative.Equals("options.txt", StringComparison.OrdinalIgnoreCase) OrElse
               ((Relative.StartsWith("config/", StringComparison.OrdinalIgnoreCase) OrElse Relative.StartsWith("defaultconfigs/", StringComparison.OrdinalIgnoreCase)) AndAlso
                TextExtensions.Contains(Path.GetExtension(Relative)))
    End Function

    ''' <summary>
    ''' Adds .log and .txt files under logs/ or crash-reports/ to the configs; a compressed log such
    ''' as latest.log.gz has extension .gz and is excluded.
    ''' </summary>
    Private Function IsReadableText(Relative As String) As Boolean
        Return IsConfig(Relative) OrElse ((Relative.StartsWith("logs/", StringComparison.OrdinalIgnoreCase) OrElse
            Relative.StartsWith("crash-reports/", StringComparison.OrdinalIgnoreCase)) AndAlso {".log", ".txt"}.Contains(Path.GetExtension(Relative), StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Reads at most 64 KiB of strict UTF-8. A config with a credential field is refused outright,
    ''' while a log is returned redacted. The hash is of the raw bytes on disk, which is the value
    ''' ApplyConfigEdit later expects.
    ''' </summary>
    Private Function ReadText(Root As String, Relative As String, Token As CancellationToken) As JObject
        Dim Normalized = NormalizeRelative(Relative)
        If Not IsReadableText(Normalized) Then Throw New InvalidDataException("该路径不属于允许读取的配置或日志文本。")
        Dim Bytes = ReadFileBytes(SafePath(Root, Normalized), TextLimit, Token), Content = Decode(Bytes)
        If IsConfig(Normalized) AndAlso ContainsSensitiveText(Content) Then Throw New InvalidDataException("该配置包含凭据字段，不向 AI 提供或修改。")
        Dim Redacted = Redact(Content)
        ' redacted is true when Redact changed anything; ApplyConfigEdit rejects the placeholders,
        ' so such text cannot be written back unchanged.
        Return New JObject() From {{"ok", True}, {"path", Normalized}, {"content", Redacted}, {"sha256", Hash(Bytes)}, {"bytes", Bytes.Length}, {"redacted", Content <> Redacted}}
    End Function

    ''' <summary>
    ''' Rejects archives over 512 MiB or 50000 entries before scanning. Used sums the decompressed
    ''' bytes read; the declared Entry.Length is checked up front and ReadBounded enforces the
    ''' remaining budget on the real stream, so the total stays within 128 KiB even if an entry is
    ''' longer than declared.
    ''' </summary>
    Private Function InspectMod(Root As String, Relative As String, Token As CancellationToken) As JObject
        Dim Normalized = NormalizeRelative(Relative)
        If Not Normalized.StartsWith("mods/", StringComparison.OrdinalIgnoreCase) OrElse Not Normalized.EndsWith(".jar", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("只能检查 mods 内的 JAR 声明元数据。")
        Dim JarPath = SafePath(Root, Normalized), Metadata As New JArray(), Used = 0
        Using Stream As New FileStream(JarPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            If Stream.Length > 536870912L Then Throw New InvalidDataException("JAR 超过检查大小上限。")
            Using Archive As New ZipArchive(Stream, ZipArchiveMode.Read)
                If Archive.Entries.Count > 50000 Then Throw New InvalidDataException("JAR 条目数超过检查上限。")
                For Each Entry In Archive.Entries
                    Token.ThrowIfCancellationRequested()
                    If Not MetadataNames.Contains(Entry.FullName) Then Continue For
                    ' Example: with 100 KiB already used, a 40 KiB mods.toml fails the whole call
                    ' rather than being partly returned.
                    If Entry.Length > MetadataLimit OrElse Used + Entry.Length > MetadataLimit Then Throw New InvalidDataException("Mod 声明元数据超过 128 KiB。")
                    Using Input = Entry.Open()
                        Dim Bytes = ReadBounded(Input, MetadataLimit - Used, Token)
                        Used += Bytes.Length
                        Metadata.Add(New JObject() From {{"name", Entry.FullName}, {"content", Redact(Decode(Bytes))}})
                    End Using
                Next
            End Using
        End Using
        Return New JObject() From {{"ok", True}, {"path", Normalized}, {"metadata", Metadata}, {"bytes", Used}}
    End Function

    ''' <summary>
    ''' Validates query, version and loader and builds the search address, with facets as a JSON
    ''' array of one-item arrays, each one condition.
    ''' </summary>
    Friend Function BuildSearchUri(Query As String, Minecraft As String, Loader As String) As Uri
        If String.IsNullOrWhiteSpace(Query) OrElse Query.Length > 160 OrElse Query.Any(Function(c) Char.IsControl(c)) Then Throw New InvalidDataException("搜索词必须是 1 至 160 字符的文本。")
        ' Version must start with a letter or digit and have at most 64 characters of letters,
        ' digits, dot, underscore, plus, space or hyphen; 1.20.1 passes, an empty string fails.
        If Not Regex.IsMatch(Minecraft, "\A[A-Za-z0-9][A-Za-z0-9._+ -]{0,63}\z") Then Throw New InvalidDataException("需要明确的 Minecraft 版本。")
        Loader = Loader.ToLowerInvariant()
        If Not {"fabric", "forge", "neoforge", "quilt"}.Contains(Loader, StringComparer.Ordinal) Then Throw New InvalidDataException("加载器必须是 fabric、forge、neoforge 或 quilt。")
        Dim Facets = New JArray(New JArray("project_type:mod"), New JArray("versions:" & Minecraft), New JArray("categories:" & Loader))
        ' Both values are percent-escaped; for version 1.20.1 and loader fabric the facets text is
        ' [["project_type:mod"],["versions:1.20.1"],["categories:fabric"]].
        Dim Value = New Uri("https://api.modrinth.com/v2/search?limit=10&query=" & Uri.EscapeDataString(Query) & "&facets=" & Uri.EscapeDataString(Facets.ToString(Newtonsoft.Json.Formatting.None)))
        ' Checks the parsed result again, so no escaped input can change scheme, host, port or
        ' path.
        If Value.Scheme <> "https" OrElse Value.Host <> "api.modrinth.com" OrElse Value.Port <> 443 OrElse Value.AbsolutePath <> "/v2/search" Then Throw New InvalidDataException("搜索地址不在官方白名单内。")
        Return Value
    End Function

    ''' <summary>
    ''' Sends one GET with redirects and cookies off and a 25-second limit linked to the caller's
    ''' token, reads at most 512 KiB, and keeps only hits whose own versions and categories include
    ''' the requested version and loader. Async calls are awaited synchronously with
    ''' GetAwaiter().GetResult().
    ''' </summary>
    Private Function SearchMod(Query As String, Minecraft As String, Loader As String, Token As CancellationToken) As JObject
        Dim SearchUri = BuildSearchUri(Query, Minecraft, Loader), Handler As HttpMessageHandler = New HttpClientHandler() With {.AllowAutoRedirect = False, .UseCookies = False, .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate}
        Using Client As New HttpClient(Handler, True)
            Using LinkedSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
                LinkedSource.CancelAfter(TimeSpan.FromSeconds(25))
                Using Request As New HttpRequestMessage(HttpMethod.Get, SearchUri)
                    Request.Headers.UserAgent.ParseAdd("DalneRexLauncher/3.1 (AI-WorkspaceTools)")
                    ' ResponseHeadersRead returns before the body is buffered, letting ReadBounded
                    ' stop at 512 KiB; any non-success status, a redirect included, throws.
                    Using Response = Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead, LinkedSource.Token).GetAwaiter().GetResult()
                        If Not Response.IsSuccessStatusCode Then Throw New InvalidDataException("Modrinth 搜索失败，HTTP " & CInt(Response.StatusCode) & "；未跟随重定向。")
                        Using Input = Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                            ' The limit counts decompressed bytes, because AutomaticDecompression
                            ' unwraps gzip or deflate before the stream is read.
                            Dim RawBytes = ReadBounded(Input, 524288, LinkedSource.Token), Parsed = JObject.Parse(Decode(RawBytes))
                            Dim Hits = TryCast(Parsed("hits"), JArray)
                            If Hits Is Nothing Then Throw New InvalidDataException("官方搜索返回格式无效。")
                            Dim Results As New JArray()
                            For Each HitToken As JToken In Hits.Take(10)
                                Dim ProjectId = CStr(HitToken("project_id"))
                                ' The id must be 1 to 64 ASCII letters or digits since it is
                                ' joined into the result URL; hits of other project types are
                                ' dropped.
                                If Not Regex.IsMatch(If(ProjectId, ""), "\A[A-Za-z0-9]{1,64}\z") OrElse CStr(HitToken("project_type")) <> "mod" Then Continue For
                                Dim HitVersions = TryCast(HitToken("versions"), JArray), HitCategories = TryCast(HitToken("categories"), JArray)
                                ' A hit lacking either array is dropped; the version must match
                                ' exactly, while the loader match ignores case.
                                If HitVersions Is Nothing OrElse HitCategories Is Nothing OrElse
                                   Not HitVersions.Any(Function(v) CStr(v) = Minecraft) OrElse
                                   Not HitCategories.Any(Function(c) String.Equals(CStr(c), Loader, StringComparison.OrdinalIgnoreCase)) Then Continue For
                                ' Title and description pass through Redact and are cut to 200 and
                                ' 1000 characters.
                                Results.Add(New JObject() From {{"project_id", ProjectId}, {"title", SafeText(CStr(HitToken("title")), 200)}, {"description", SafeText(CStr(HitToken("description")), 1000)}, {"url", "https://modrinth.com/mod/" & ProjectId}})
                            Next
                            Return New JObject() From {{"ok", True}, {"source", "Modrinth official API"}, {"query", Query}, {"mc", Minecraft}, {"loader", Loader.ToLowerInvariant()}, {"results", Results}, {"note", "搜索结果为项目；安装前仍须核对具体文件及其版本、加载器和依赖。"}}
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

#Region "配置修改"

    ''' <summary>
    ''' Checks the request before taking any lock: a config path, a 64-digit hex hash, non-null
    ''' content of at most 64 KiB that decodes cleanly, no credential fields or redaction
    ''' placeholders, and valid JSON for .json targets. It then locks per file and calls
    ''' ApplyConfigCore. Guard must return true or the edit stops with GameRunningException.
    ''' </summary>
    Public Function ApplyConfigEdit(Root As String, Relative As String, ExpectedSha256 As String,
                                    NewContent As String, Guard As Func(Of Boolean),
                                    Token As CancellationToken) As AiExecutionResult
        Dim Result As New AiExecutionResult(), Normalized = "", Full = ""
        Try
            Normalized = NormalizeRelative(Relative)
            If Not IsConfig(Normalized) Then Throw New InvalidDataException("只允许修改已有 config/defaultconfigs 配置或 options.txt。")
            If Not Regex.IsMatch(If(ExpectedSha256, ""), "\A[0-9a-fA-F]{64}\z") Then Throw New InvalidDataException("需要读取时取得的 SHA-256。")
            If NewContent Is Nothing Then Throw New InvalidDataException("配置内容不能为空值。")
            Dim NewBytes = Utf8.GetBytes(NewContent)
            If NewBytes.Length > TextLimit Then Throw New InvalidDataException("配置超过 64 KiB。")
            ' The result is discarded; the call rejects content with control characters other than
            ' tab, LF and CR, as reading it back would.
            Decode(NewBytes)
            If ContainsSensitiveText(NewContent) Then Throw New InvalidDataException("不能由 AI 写入凭据字段。")
            ' Catches placeholders that Redact produces, e.g. <user-home> or [REDACTED], so
            ' redacted text read earlier cannot overwrite the real values.
            If Regex.IsMatch(NewContent, "(?i)<(?:[^>]*(?:redact|token|secret|password|user-home|player-name)[^>]*)>|\[(?:REDACTED|PRIVATE KEY REDACTED)\]") Then
                Throw New InvalidDataException("不能把脱敏占位符写回配置文件。")
            End If
            If Normalized.EndsWith(".json", StringComparison.OrdinalIgnoreCase) Then
                Try
                    JToken.Parse(NewContent)
                Catch ex As Newtonsoft.Json.JsonException
                    Throw New InvalidDataException("修改后的 JSON 配置语法无效。")
                End Try
            End If
            Full = SafePath(Root, Normalized)
            Dim FileLock As Object = Nothing
            ' The dictionary lock is held only to fetch or create the per-path lock, so edits of
            ' different files do not wait on each other.
            SyncLock EditLocks
                If Not EditLocks.TryGetValue(Full, FileLock) Then
                    FileLock = New Object()
                    EditLocks.Add(Full, FileLock)
                End If
            End SyncLock
            SyncLock FileLock
                ' ApplyConfigCore catches its own exceptions, so the handlers below report
                ' failures from the checks above.
                Return ApplyConfigCore(Root, Normalized, Full, ExpectedSha256, NewBytes, Guard, Token)
            End SyncLock
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Result.Cancelled = True : Result.Summary = "配置修改已取消，未应用更改。"
        Catch ex As Exception
            Result.Summary = "配置修改未执行：" & SafeError(ex)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Stages are recorded in manifest.json: prepared, then applied, or on failure not_applied,
    ''' rolled_back or recovery_required. The file is re-read under the guard and its hash compared
    ''' with Expected; original.bin and replacement.tmp go into a fresh backup folder, the hash is
    ''' checked again just before File.Replace, and the written hash is verified afterwards.
    ''' </summary>
    Private Function ApplyConfigCore(Root As String, Normal As String, Full As String, Expected As String,
                                    NewBytes As Byte(), Guard As Func(Of Boolean), Token As CancellationToken) As AiExecutionResult
        Dim Result As New AiExecutionResult(), Backup As String = Nothing, Temporary As String = Nothing,
            Receipt As String = Nothing, Applied As Boolean = False, OldBytes As Byte() = Nothing, BeforeHash As String = Nothing
        Dim AfterHash = Hash(NewBytes), Manifest As JObject = Nothing
        Try
            Token.ThrowIfCancellationRequested()
            RequireStopped(Guard)
            OldBytes = ReadFileBytes(Full, TextLimit, Token)
            If ContainsSensitiveText(Decode(OldBytes)) Then Throw New InvalidDataException("该配置含凭据字段，不允许 AI 修改。")
            BeforeHash = Hash(OldBytes)
            ' Example: if the file was saved after read_file returned its hash, the hashes differ
            ' and nothing is written.
            If Not String.Equals(BeforeHash, Expected, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("配置自读取后已改变，请重新读取并确认。")
            ' A UTC timestamp plus a GUID makes each backup folder distinct, and WriteNew uses
            ' CreateNew, so no earlier backup is overwritten.
            Backup = Path.Combine(SafePath(Root, ".rainbow-ai-backups"), "config-" & DateTime.UtcNow.ToString("yyyyMMdd-HHmmss") & "-" & Guid.NewGuid().ToString("N"))
            AssertNoReparse(Backup)
            Directory.CreateDirectory(Backup)
            ' Checked before and after creation, since CreateDirectory also succeeds when the path
            ' already exists.
            AssertNoReparse(Backup)
            Dim OriginalPath = Path.Combine(Backup, "original.bin")
            Temporary = Path.Combine(Backup, "replacement.tmp")
            Receipt = Path.Combine(Backup, "manifest.json")
            WriteNew(OriginalPath, OldBytes)
            WriteNew(Temporary, NewBytes)
            ' The backup path is stored relative to the instance root with forward slashes, like
            ' the source path.
            Manifest = New JObject() From {{"schema", "dalnerex.config-edit.v1"}, {"status", "prepared"}, {"created_at", DateTime.UtcNow.ToString("o")}, {"source", Normal}, {"backup", ".rainbow-ai-backups/" & Path.GetFileName(Backup) & "/original.bin"}, {"before_sha256", BeforeHash}, {"after_sha256", AfterHash}}
            WriteReceipt(Receipt, Manifest)
            ' Last checks right before the swap: cancellation, the guard, links on the target and
            ' the temporary file, and the current hash.
            Token.ThrowIfCancellationRequested() : RequireStopped(Guard) : AssertNoReparse(Full) : AssertNoReparse(Temporary)
            If Hash(ReadFileBytes(Full, TextLimit, Token)) <> BeforeHash Then Throw New InvalidDataException("配置在确认期间被修改，已停止。")
            ' Moves replacement.tmp onto the target; no extra backup name is passed because
            ' original.bin already holds the old bytes.
            File.Replace(Temporary, Full, Nothing)
            Applied = True
            ' Uses CancellationToken.None so that, once the file has been replaced, cancellation
            ' cannot skip the verification.
            If Hash(ReadFileBytes(Full, TextLimit, CancellationToken.None)) <> AfterHash Then Throw New IOException("配置写入后校验失败。")
            Manifest("status") = "applied"
            WriteReceipt(Receipt, Manifest)
            Result.Success = True : Result.Summary = "已应用配置更改并验证 SHA-256；原文件已有备份。"
            Result.Details.Add("配置：" & Normal) : Result.Details.Add("恢复清单：" & Receipt)
            Return Result
        Catch ex As Exception
            ' Restored starts true when nothing was applied, because the target was never changed.
            Dim Restored = Not Applied
            If Applied Then
                Try
                    RequireStopped(Guard) : AssertNoReparse(Full) : AssertNoReparse(Backup)
                    ' Rollback is abandoned if the file no longer holds the new bytes, so a later
                    ' outside edit is not overwritten; the status then becomes recovery_required.
                    If Hash(ReadFileBytes(Full, TextLimit, CancellationToken.None)) <> AfterHash Then Throw New IOException("目标已被外部修改，保留备份以免覆盖。")
                    Dim Restore = Path.Combine(Backup, "restore.tmp") : WriteNew(Restore, OldBytes)
                    File.Replace(Restore, Full, Nothing) : Restored = Hash(ReadFileBytes(Full, TextLimit, CancellationToken.None)) = BeforeHash
                Catch
                    Restored = False
                End Try
            End If
            If Manifest IsNot Nothing Then
                Try
                    ' Example: a hash mismatch before the swap gives not_applied; a failed
                    ' post-write check followed by a good restore gives rolled_back.
                    Manifest("status") = If(Not Applied, "not_applied", If(Restored, "rolled_back", "recovery_required"))
                    WriteReceipt(Receipt, Manifest)
                Catch
                End Try
            End If
            ' After a successful File.Replace the temporary file is gone and Delete does nothing;
            ' any error here is ignored.
            If Temporary IsNot Nothing Then
                Try
                    AssertNoReparse(Temporary)
                    File.Delete(Temporary)
                Catch
                End Try
            End If
            ' Cancelled counts only the caller's token; Details carries the manifest path whenever
            ' a backup folder was planned.
            Result.Cancelled = TypeOf ex Is OperationCanceledException AndAlso Token.IsCancellationRequested
            Result.StoppedForRunningProcess = TypeOf ex Is GameRunningException
            ' Order of messages: failed rollback first, then rolled back, otherwise not applied
            ' with the cause.
            Result.Summary = If(Not Restored, "配置未能自动回滚，请使用备份恢复。", If(Applied, "配置修改失败，已回滚原文件。", "配置修改未应用：" & SafeError(ex)))
            If Receipt IsNot Nothing Then Result.Details.Add("恢复清单：" & Receipt)
            Return Result
        End Try
    End Function

    ''' <summary>
    ''' A missing guard, a false result and a guard that throws all stop the edit with
    ''' GameRunningException.
    ''' </summary>
    Private Sub RequireStopped(Guard As Func(Of Boolean))
        Dim Ok As Boolean
        Try
            Ok = Guard IsNot Nothing AndAlso Guard()
        Catch
            Ok = False
        End Try
        If Not Ok Then Throw New GameRunningException()
    End Sub

#End Region

    ''' <summary>
    ''' Returns a slash-separated relative path of at most 240 characters, rejecting rooted paths,
    ''' any colon, empty, . or .. segments, segments ending in a dot or space, characters invalid in
    ''' Windows names, and reserved device names. Secret-looking paths are refused last. Nothing is
    ''' resolved on disk here; SafePath does that.
    ''' </summary>
    Private Function NormalizeRelative(Value As String) As String
        If String.IsNullOrWhiteSpace(Value) OrElse Value.Length > 240 Then Throw New InvalidDataException("相对路径为空或过长。")
        Dim Normal = Value.Replace("\"c, "/"c)
        If Normal.StartsWith("/", StringComparison.Ordinal) OrElse Path.IsPathRooted(Normal) OrElse Normal.Contains(":") Then Throw New InvalidDataException("工具只能访问实例内相对路径。")
        For Each Part In Normal.Split("/"c)
            If Not (Part <> "" AndAlso Part <> "." AndAlso Part <> ".." AndAlso Not Part.EndsWith(".", StringComparison.Ordinal) AndAlso Not Part.EndsWith(" ", StringComparison.Ordinal) AndAlso Not Part.Any(Function(c) Char.IsControl(c) OrElse "<>:""|?*".Contains(c))) Then
                Throw New InvalidDataException("相对路径包含非法片段。")
            End If
            ' The device check uses the text before the first dot with trailing spaces removed, so
            ' con.json and AUX .txt are both refused.
            Dim FirstPart = Part.Split("."c)(0).TrimEnd(" "c).ToUpperInvariant()
            If {"CON", "NUL", "PRN", "AUX", "CONIN$", "CONOUT$"}.Contains(FirstPart) OrElse Regex.IsMatch(FirstPart, "\A(?:COM|LPT)[1-9¹²³]\z") Then
                Throw New InvalidDataException("不能访问 Windows 设备路径。")
            End If
        Next
        If SecretName.IsMatch(Normal) Then Throw New InvalidDataException("该路径可能包含凭据，不允许 AI 访问。")
        Return Normal
    End Function

    ''' <summary>
    ''' The resolved path must start with the root plus a separator, case-insensitively, so the root
    ''' itself and a sibling such as root-other are refused; then every existing component is
    ''' checked for links.
    ''' </summary>
    Private Function SafePath(Root As String, Relative As String) As String
        If String.IsNullOrWhiteSpace(Root) Then Throw New InvalidDataException("未选择 Minecraft 实例。")
        Dim Base = Path.GetFullPath(Root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        Dim Full = Path.GetFullPath(Path.Combine(Base, NormalizeRelative(Relative).Replace("/"c, Path.DirectorySeparatorChar)))
        If Not Full.StartsWith(Base & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("路径越过实例目录。")
        AssertNoReparse(Full)
        Return Full
    End Function

    ''' <summary>
    ''' Walks from the path up to the volume root, testing each existing component for a reparse
    ''' point; missing components are skipped, so a path about to be created can be checked too.
    ''' </summary>
    Private Sub AssertNoReparse(Full As String)
        Dim Current = Path.GetFullPath(Full)
        Do
            Try
                If (File.GetAttributes(Current) And FileAttributes.ReparsePoint) <> 0 Then Throw New InvalidDataException("路径包含符号链接或目录联接，已拒绝。")
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            Dim Parent = Path.GetDirectoryName(Current)
            If String.IsNullOrEmpty(Parent) OrElse Parent = Current Then Exit Do
            Current = Parent
        Loop
    End Sub

    ''' <summary>
    ''' The stream length is checked first, and ReadBounded applies the same limit to the bytes
    ''' actually read, covering a file that grows in between.
    ''' </summary>
    Private Function ReadFileBytes(Full As String, Limit As Integer, Token As CancellationToken) As Byte()
        AssertNoReparse(Full)
        Using Stream As New FileStream(Full, FileMode.Open, FileAccess.Read, FileShare.Read)
            If Stream.Length > Limit Then Throw New InvalidDataException("文件超过允许读取的大小上限。")
            Return ReadBounded(Stream, Limit, Token)
        End Using
    End Function

    ''' <summary>
    ''' Copies in 4 KiB chunks and throws as soon as the total would pass Limit, checking
    ''' cancellation before each read.
    ''' </summary>
    Private Function ReadBounded(Input As Stream, Limit As Integer, Token As CancellationToken) As Byte()
        Using Memory As New MemoryStream()
            Dim Buffer(4095) As Byte
            Do
                Token.ThrowIfCancellationRequested()
                Dim Count = Input.ReadAsync(Buffer, 0, Buffer.Length, Token).GetAwaiter().GetResult()
                If Count = 0 Then Exit Do
                If Memory.Length + Count > Limit Then Throw New InvalidDataException("响应超过大小上限。")
                Memory.Write(Buffer, 0, Count)
            Loop
            Return Memory.ToArray()
        End Using
    End Function

    Private Function Decode(Bytes As Byte()) As String
        ' Invalid UTF-8 throws from GetString because Utf8 was built to throw; a leading BOM is
        ' removed after decoding.
        Dim Text = Utf8.GetString(Bytes).TrimStart(ChrW(&HFEFF))
        ' Any control character other than tab, LF or CR rejects the whole text, which screens out
        ' binary files.
        If Text.Any(Function(c) Char.IsControl(c) AndAlso c <> vbTab AndAlso c <> vbLf AndAlso c <> vbCr) Then Throw New InvalidDataException("文件不是允许的 UTF-8 文本。")
        Return Text
    End Function

    ''' <summary>
    ''' A refusal test: a credential assignment, a PEM private key header, or a Bearer value of at
    ''' least 8 characters.
    ''' </summary>
    Private Function ContainsSensitiveText(Text As String) As Boolean
        Return SecretValue.IsMatch(Text) OrElse
               Regex.IsMatch(Text, "-----BEGIN (?:[A-Z ]+ )?PRIVATE KEY-----|(?i)\bBearer\s+[A-Za-z0-9._~+/-]{8,}")
    End Function

    ''' <summary>
    ''' Order matters: Authorization: Bearer abc123xyz becomes Authorization: [REDACTED] [REDACTED];
    ''' with the first two passes swapped, only the word Bearer would be replaced and the token
    ''' would remain. The last pass turns C:\Users\someone\game into &lt;user-home&gt;\game.
    ''' </summary>
    Private Function Redact(Text As String) As String
        Dim Result = Regex.Replace(Text, "(?i)\bBearer\s+[A-Za-z0-9._~+/-]+", "Bearer [REDACTED]")
        Result = SecretValue.Replace(Result, "$1[REDACTED]")
        Result = Regex.Replace(Result, "(?i)(--(?:accessToken|clientToken|refreshToken)\s+)(?:""[^""]*""|\S+)", "$1[REDACTED]")
        Result = Regex.Replace(Result, "-----BEGIN (?:[A-Z ]+ )?PRIVATE KEY-----[\s\S]*?-----END (?:[A-Z ]+ )?PRIVATE KEY-----", "[PRIVATE KEY REDACTED]")
        Result = Regex.Replace(Result, "(?i)[A-Z]:[\\/]Users[\\/][^\\/\s]+", "<user-home>")
        Return Result
    End Function

    ''' <summary>
    ''' Lowercase hex, 64 characters; callers compare the expected value ignoring case.
    ''' </summary>
    Private Function Hash(Bytes As Byte()) As String
        Using Sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(Sha.ComputeHash(Bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' CreateNew fails if the file already exists, and Flush(True) flushes the data through to disk
    ''' before returning.
    ''' </summary>
    Private Sub WriteNew(Full As String, Bytes As Byte())
        AssertNoReparse(Full)
        Using Stream As New FileStream(Full, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            Stream.Write(Bytes, 0, Bytes.Length) : Stream.Flush(True)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the manifest to a fresh temporary file and then replaces or moves it into place, so
    ''' the manifest is never rewritten in place; Finally removes the temporary file if it is still
    ''' there.
    ''' </summary>
    Private Sub WriteReceipt(Full As String, Receipt As JObject)
        AssertNoReparse(Full)
        Dim Temporary = Full & ".tmp-" & Guid.NewGuid().ToString("N")
        Try
            WriteNew(Temporary, Utf8.GetBytes(Receipt.ToString(Newtonsoft.Json.Formatting.Indented)))
            AssertNoReparse(Full)
            If File.Exists(Full) Then
                File.Replace(Temporary, Full, Nothing)
            Else
                File.Move(Temporary, Full)
            End If
        Finally
            Try
                AssertNoReparse(Temporary)
                File.Delete(Temporary)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Redacts before cutting, so truncation cannot split a secret before Redact sees it; null
    ''' becomes an empty string.
    ''' </summary>
    Private Function SafeText(Value As String, Limit As Integer) As String
        Dim Safe = Redact(If(Value, ""))
        Return If(Safe.Length > Limit, Safe.Substring(0, Limit), Safe)
    End Function

    ''' <summary>
    ''' Messages of InvalidDataException and GameRunningException pass through; any other exception
    ''' gets a fixed text, so paths or system details in its message are not shown. Every
    ''' OperationCanceledException reaching here is reported as a timeout.
    ''' </summary>
    Private Function SafeError(ErrorValue As Exception) As String
        If TypeOf ErrorValue Is GameRunningException OrElse TypeOf ErrorValue Is InvalidDataException Then Return ErrorValue.Message
        If TypeOf ErrorValue Is OperationCanceledException Then Return "工具请求超时。"
        Return "工具操作失败；文件不可访问、格式无效或网络不可用。"
    End Function

    ''' <summary>
    ''' Raised when Guard does not confirm the game is stopped; ApplyConfigCore maps it to
    ''' StoppedForRunningProcess.
    ''' </summary>
    Private Class GameRunningException
        Inherits InvalidOperationException
        Public Sub New()
            MyBase.New("Minecraft 正在运行或状态未知，不能修改配置。")
        End Sub
    End Class

End Module
