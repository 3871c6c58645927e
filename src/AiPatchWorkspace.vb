' Validates a JSON reply that lists text files, then writes those files as new files into a
' freshly named directory, along with a manifest of per-file SHA-256 hashes and sizes. TryWrite
' does all parsing and checks before anything touches disk: it normalizes each path, matches it
' against an allow list, and rejects duplicates and file/directory clashes. Writing then goes
' through EnsureDirectory and WriteNewFile. Both record every directory and file they create in
' lists that are shared with CleanupKnownPaths. On failure, those lists are undone in reverse
' order; cancellation is rethrown after cleanup, and other errors are reported in the result.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MeloongCore

Public Module AiPatchWorkspace
    ''' <summary>
    ''' Limits checked in TryWrite: number of files, UTF-8 byte size per file and summed over all
    ''' files, and raw reply length in characters.
    ''' </summary>
    Private Const MaxFiles As Integer = 64
    Private Const MaxFileBytes As Integer = 256 * 1024
    Private Const MaxTotalBytes As Integer = 2 * 1024 * 1024
    Private Const MaxResponseChars As Integer = 4 * 1024 * 1024
    ''' <summary>
    ''' The encoder writes no byte-order mark, and the True flag makes GetBytes throw on unpaired
    ''' surrogates instead of replacing them, so that case ends in the catch as an ordinary failure.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(False, True)

    ''' <summary>
    ''' Exact relative paths accepted outside the source trees. The comparison ignores case, and the
    ''' META-INF entries match because NormalizeRelativePath has already turned backslashes into
    ''' slashes.
    ''' </summary>
    Private ReadOnly AllowedRootFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "build.gradle", "build.gradle.kts", "settings.gradle", "settings.gradle.kts",
        "gradle.properties", "README.md", "fabric.mod.json", "quilt.mod.json",
        "META-INF/mods.toml", "META-INF/neoforge.mods.toml"}
    ''' <summary>
    ''' Extensions allowed under src/main/resources/; Path.GetExtension returns them with the
    ''' leading dot.
    ''' </summary>
    Private ReadOnly ResourceExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".json", ".toml", ".properties", ".mcmeta", ".txt", ".md", ".yaml", ".yml", ".xml", ".cfg"}

    ''' <summary>将模型返回的严格 JSON 源码草稿写入隔离工作区，绝不执行构建。</summary>
    Public Function TryWrite(ModelJson As String,
                             Optional ParentDirectory As String = Nothing,
                             Optional Token As Threading.CancellationToken = Nothing,
                             Optional MinecraftVersion As String = "",
                             Optional LoaderName As String = "") As AiPatchWorkspaceResult
        ' The helpers fill CreatedFiles and CreatedDirectories while writing, and the catch block
        ' reads them. WorkspacePath stays Nothing until a directory name is chosen.
        Dim ResultValue As New AiPatchWorkspaceResult
        Dim CreatedFiles As New List(Of String)
        Dim CreatedDirectories As New List(Of String)
        Dim WorkspacePath As String = Nothing
        Try
            Token.ThrowIfCancellationRequested()
            If String.IsNullOrWhiteSpace(ModelJson) OrElse ModelJson.Length > MaxResponseChars Then Throw New InvalidDataException("补丁响应为空或超过大小上限。")
            ' Duplicate keys make Parse throw, so a second "files" key cannot silently replace the
            ' first.
            Dim Document = JObject.Parse(ModelJson, New JsonLoadSettings With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
            Dim Files = TryCast(Document("files"), JArray)
            If Files Is Nothing OrElse Files.Count = 0 OrElse Files.Count > MaxFiles Then Throw New InvalidDataException("补丁文件清单无效；单次需要 1 至 64 个源码文件。")

            Dim Entries As New List(Of Tuple(Of String, Byte()))
            Dim UniquePaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim TotalBytes As Long = 0
            For Each Item In Files
                Token.ThrowIfCancellationRequested()
                ' Non-string path or content values are rejected before CStr, so numbers or
                ' objects are never coerced into text.
                If Item.Type <> JTokenType.Object OrElse Item("path") Is Nothing OrElse Item("path").Type <> JTokenType.String OrElse Item("content") Is Nothing OrElse Item("content").Type <> JTokenType.String Then Throw New InvalidDataException("补丁文件项必须包含文本 path 和 content。")
                Dim RelativePath = NormalizeRelativePath(CStr(Item("path")))
                If Not IsAllowedPath(RelativePath) Then Throw New InvalidDataException("补丁文件不在源码白名单中：" & RelativePath)
                ' The set ignores case, so "Src/Main/java/A.java" and "src/main/java/A.java" count
                ' as the same path.
                If Not UniquePaths.Add(RelativePath) Then Throw New InvalidDataException("补丁文件路径重复：" & RelativePath)
                Dim Content As String = CStr(Item("content"))
                ' Tab, LF and CR are the only control characters allowed; a single NUL or ESC in
                ' any file rejects the whole reply.
                If Content.Any(Function(Character) Char.IsControl(Character) AndAlso Character <> ControlChars.Tab AndAlso Character <> ControlChars.Lf AndAlso Character <> ControlChars.Cr) Then Throw New InvalidDataException("补丁文件包含非文本控制字符：" & RelativePath)
                Dim Bytes = Utf8.GetBytes(Content)
                If Bytes.Length > MaxFileBytes Then Throw New InvalidDataException("补丁单文件超过 256 KiB：" & RelativePath)
                ' The running total is checked after each file. Eight files of 256 KiB reach
                ' exactly 2,097,152 bytes and pass, while a ninth brings the total to 2,359,296
                ' and fails.
                TotalBytes += Bytes.Length
                If TotalBytes > MaxTotalBytes Then Throw New InvalidDataException("补丁总大小超过 2 MiB。")
                Entries.Add(Tuple.Create(RelativePath, Bytes))
            Next
            ' Walks each path's ancestors; for "a/b/c.java" it checks "a/b", then "a". If either
            ' is also a file entry, one name would have to be both a file and a directory, so the
            ' reply is rejected before any write.
            For Each Entry In Entries
                Dim Prefix = Entry.Item1
                While Prefix.Contains("/")
                    Prefix = Prefix.Substring(0, Prefix.LastIndexOf("/"c))
                    If UniquePaths.Contains(Prefix) Then Throw New InvalidDataException("补丁文件与目录路径冲突：" & Prefix)
                End While
            Next

            ' Hashes come from the exact bytes that will be written, formatted as lowercase hex
            ' without dashes, 64 characters per file.
            Dim FileMetadata As New JArray
            For Each Entry In Entries
                Using Algorithm As SHA256 = SHA256.Create()
                    FileMetadata.Add(New JObject From {
                        {"path", Entry.Item1},
                        {"sha256", BitConverter.ToString(Algorithm.ComputeHash(Entry.Item2)).Replace("-", "").ToLowerInvariant()},
                        {"bytes", Entry.Item2.Length}})
                End Using
            Next

            ' Caller-supplied version and loader override the reply's values only when non-blank.
            ' Otherwise ReadMetadata supplies them, returning "" for an absent key.
            Dim Metadata As New JObject From {
                {"schema", "rainbowcity.patch-workspace.v1"},
                {"status", "draft"},
                {"created_at", DateTime.UtcNow.ToString("o")},
                {"name", ReadMetadata(Document, "name", 120)},
                {"mod_id", ReadMetadata(Document, "mod_id", 80)},
                {"minecraft", If(String.IsNullOrWhiteSpace(MinecraftVersion), ReadMetadata(Document, "minecraft", 80), MinecraftVersion)},
                {"loader", If(String.IsNullOrWhiteSpace(LoaderName), ReadMetadata(Document, "loader", 80), LoaderName)},
                {"summary", ReadMetadata(Document, "summary", 2000)},
                {"files", FileMetadata},
                {"warning", "仅为源代码草稿，未编译、未安装到 mods；请审查并在隔离实例验证。"}}
            ' The manifest bytes are built before any directory exists, so a metadata error cannot
            ' leave a partly written workspace.
            Dim ManifestBytes = Utf8.GetBytes(Metadata.ToString(Formatting.Indented))
            ' GetFullPath makes the parent absolute, so the containment test in the write loop
            ' compares absolute paths.
            Dim Parent = IO.Path.GetFullPath(If(ParentDirectory, Path.Combine(Paths.Base, "PCL", "RainbowAI", "patch-workspaces")))
            AssertNoReparseAncestors(Parent)
            Token.ThrowIfCancellationRequested()
            ' The name joins a UTC timestamp with a 32-hex-digit GUID, so calls within the same
            ' second still get distinct directories; the existence check below refuses to reuse a
            ' name regardless.
            WorkspacePath = IO.Path.Combine(Parent, $"{DateTime.UtcNow:yyyyMMdd-HHmmss}-{Guid.NewGuid():N}")
            If Directory.Exists(WorkspacePath) OrElse File.Exists(WorkspacePath) Then Throw New IOException("补丁工作区已存在。")
            EnsureDirectory(WorkspacePath, CreatedDirectories, Token)
            For Each Entry In Entries
                Token.ThrowIfCancellationRequested()
                ' The StartsWith test requires a trailing separator, so a sibling such as
                ' "<workspace>x" is not treated as inside the workspace.
                Dim TargetPath = Path.GetFullPath(Path.Combine(WorkspacePath, Entry.Item1.Replace("/"c, Path.DirectorySeparatorChar)))
                If Not TargetPath.StartsWith(WorkspacePath.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("补丁路径越过工作区。")
                EnsureDirectory(Path.GetDirectoryName(TargetPath), CreatedDirectories, Token)
                WriteNewFile(TargetPath, Entry.Item2, CreatedFiles, Token)
            Next
            Token.ThrowIfCancellationRequested()
            ' The manifest is written only after every source file has succeeded.
            Dim ManifestPath = Path.Combine(WorkspacePath, "rainbow-patch-manifest.json")
            WriteNewFile(ManifestPath, ManifestBytes, CreatedFiles, Token)
            Token.ThrowIfCancellationRequested()
            ResultValue.Success = True
            ResultValue.Files = Entries.Select(Function(Entry) Entry.Item1).ToList()
            ResultValue.WorkspacePath = WorkspacePath
            ResultValue.ManifestPath = ManifestPath
            ResultValue.Summary = "已生成隔离的补丁模组源代码草稿，尚未编译或安装。"
            ResultValue.Details.Add("工作区：" & WorkspacePath)
            ResultValue.Details.Add($"源码文件：{ResultValue.Files.Count} 个；校验清单：rainbow-patch-manifest.json")
            ResultValue.Details.Add("请先审查源码和构建文件，再在独立测试实例验证；编译成功不代表游戏问题已经解决。")
            Return ResultValue
        Catch ex As Exception
            ' Cleanup runs before the rethrow decision, so cancelled runs also remove what they
            ' created.
            CleanupKnownPaths(CreatedFiles, CreatedDirectories, ResultValue.Details)
            If TypeOf ex Is OperationCanceledException Then Throw
            ResultValue.ErrorMessage = ex.Message
            ResultValue.Summary = "补丁工作区写入失败：" & ex.Message
            ' A directory still present here is one that cleanup could not remove, so its path is
            ' returned for manual inspection.
            If WorkspacePath IsNot Nothing AndAlso Directory.Exists(WorkspacePath) Then
                ResultValue.WorkspacePath = WorkspacePath
                ResultValue.Details.Add("部分文件未能清理，请人工检查；此目录不是完整补丁：" & WorkspacePath)
            End If
            Return ResultValue
        End Try
    End Function

    ''' <summary>
    ''' Converts backslashes to slashes and rejects rooted paths, drive colons, empty, "." or ".."
    ''' segments, reserved characters, and segments ending in a dot or space. The slash form it
    ''' returns is the key used for all later checks.
    ''' </summary>
    Private Function NormalizeRelativePath(Value As String) As String
        If String.IsNullOrWhiteSpace(Value) OrElse Value.Length > 240 Then Throw New InvalidDataException("补丁文件路径为空或过长。")
        Dim Normalized = Value.Replace("\"c, "/"c)
        If Normalized.StartsWith("/", StringComparison.Ordinal) OrElse Path.IsPathRooted(Normalized) OrElse Normalized.Contains(":") Then Throw New InvalidDataException("补丁文件路径必须是相对路径。")
        For Each Segment In Normalized.Split("/"c)
            If Segment = "" OrElse Segment = "." OrElse Segment = ".." OrElse Segment.Any(Function(Character) Char.IsControl(Character) OrElse "<>:""|?*".Contains(Character)) OrElse Segment.EndsWith(".", StringComparison.Ordinal) OrElse Segment.EndsWith(" ", StringComparison.Ordinal) Then Throw New InvalidDataException("补丁文件路径包含非法片段。")
            ' Only the part before the first dot is tested, so "nul.txt" and "COM1.json" are
            ' rejected as well as bare names. COM and LPT need exactly one digit 1–9 or
            ' superscript 1–3 after them, so "COM10" passes.
            Dim DeviceName = Segment.Split("."c)(0).ToUpperInvariant()
            If DeviceName = "CON" OrElse DeviceName = "PRN" OrElse DeviceName = "AUX" OrElse DeviceName = "NUL" OrElse DeviceName = "CONIN$" OrElse DeviceName = "CONOUT$" OrElse ((DeviceName.StartsWith("COM", StringComparison.Ordinal) OrElse DeviceName.StartsWith("LPT", StringComparison.Ordinal)) AndAlso DeviceName.Length = 4 AndAlso "123456789¹²³".Contains(DeviceName(3))) Then Throw New InvalidDataException("补丁路径不能使用 Windows 设备名。")
        Next
        Return Normalized
    End Function

    ''' <summary>
    ''' A path passes if it is one of the listed root files, or if it lies under one of three source
    ''' roots with a matching extension; "src/main/java/a/B.kt" fails because the Java root accepts
    ''' only .java.
    ''' </summary>
    Private Function IsAllowedPath(Relative As String) As Boolean
        If AllowedRootFiles.Contains(Relative) Then Return True
        Dim Extension = Path.GetExtension(Relative)
        If Relative.StartsWith("src/main/java/", StringComparison.OrdinalIgnoreCase) Then Return Extension.Equals(".java", StringComparison.OrdinalIgnoreCase)
        If Relative.StartsWith("src/main/kotlin/", StringComparison.OrdinalIgnoreCase) Then Return Extension.Equals(".kt", StringComparison.OrdinalIgnoreCase)
        If Relative.StartsWith("src/main/resources/", StringComparison.OrdinalIgnoreCase) Then Return ResourceExtensions.Contains(Extension)
        Return False
    End Function

    ''' <summary>
    ''' An absent key gives "". A present value that is not a string, exceeds Limit, or holds
    ''' disallowed control characters throws and fails the whole write.
    ''' </summary>
    Private Function ReadMetadata(Json As JObject, Key As String, Limit As Integer) As String
        Dim Value = Json(Key)
        If Value Is Nothing Then Return ""
        If Value.Type <> JTokenType.String Then Throw New InvalidDataException("补丁元数据必须是文本：" & Key)
        Dim Text As String = CStr(Value)
        If Text.Length > Limit OrElse Text.Any(Function(Character) Char.IsControl(Character) AndAlso Character <> ControlChars.Tab AndAlso Character <> ControlChars.Lf AndAlso Character <> ControlChars.Cr) Then Throw New InvalidDataException("补丁元数据内容无效：" & Key)
        Return Text
    End Function

    ''' <summary>
    ''' Climbs from the path to the root, throwing if any existing component is a reparse point.
    ''' Components that do not exist yet are skipped through the caught not-found exceptions, and
    ''' the loop stops when GetDirectoryName returns empty or the same path.
    ''' </summary>
    Private Sub AssertNoReparseAncestors(PathValue As String)
        Dim Current = Path.GetFullPath(PathValue)
        Do
            Try
                If (File.GetAttributes(Current) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("补丁工作区路径包含符号链接或目录联接：" & Current)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            Dim ParentPath = Path.GetDirectoryName(Current)
            If String.IsNullOrEmpty(ParentPath) OrElse String.Equals(ParentPath, Current, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            Current = ParentPath
        Loop
    End Sub

    ''' <summary>
    ''' Recurses to the parent first, so missing levels are created and recorded parent before
    ''' child, which the reverse walk in cleanup relies on. The checks before and after creation
    ''' catch a link appearing at any stage.
    ''' </summary>
    Private Sub EnsureDirectory(Target As String, Created As List(Of String), Token As Threading.CancellationToken)
        Token.ThrowIfCancellationRequested()
        AssertNoReparseAncestors(Target)
        If Directory.Exists(Target) Then Exit Sub
        Dim ParentPath = Path.GetDirectoryName(Target)
        If Not String.IsNullOrEmpty(ParentPath) Then EnsureDirectory(ParentPath, Created, Token)
        AssertNoReparseAncestors(Target)
        Directory.CreateDirectory(Target)
        Created.Add(Target)
        AssertNoReparseAncestors(Target)
    End Sub

    Private Sub WriteNewFile(Target As String, Bytes As Byte(), Created As List(Of String), Token As Threading.CancellationToken)
        Token.ThrowIfCancellationRequested()
        AssertNoReparseAncestors(Target)
        ' CreateNew throws if the target already exists, so an existing file is never overwritten
        ' or recorded as created.
        Using Stream As New FileStream(Target, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            Created.Add(Target) '将句柄保护期视为已创建，退出时强制清理，防止取消关闭竞态遗留文件。
            Stream.Write(Bytes, 0, Bytes.Length)
            Stream.Flush()
        End Using
    End Sub

    Private Sub CleanupKnownPaths(Files As List(Of String), Directories As List(Of String), Details As List(Of String))
        ' Deletes files newest first, then directories in reverse creation order so children go
        ' before parents. Non-recursive Delete leaves any directory that still holds content, and
        ' each failure is noted in Details without stopping the rest.
        For Each Item In Files.AsEnumerable().Reverse()
            Try
                AssertNoReparseAncestors(Item)
                File.Delete(Item)
            Catch ex As Exception
                Details.Add("无法清理本次创建的文件：" & Item)
            End Try
        Next
        For Each Item In Directories.AsEnumerable().Reverse()
            Try
                AssertNoReparseAncestors(Item)
                If Directory.Exists(Item) Then Directory.Delete(Item, False)
            Catch ex As Exception
                Details.Add("未清理仍含内容或状态变化的目录：" & Item)
            End Try
        Next
    End Sub
End Module
