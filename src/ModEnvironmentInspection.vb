' Scans a game directory's mods folder, opening each JAR as a ZIP archive to read Fabric, Quilt,
' Forge/NeoForge or legacy metadata into a GameEnvironmentManifest, then checks that manifest for
' duplicate ids, loader mismatches and unmet or conflicting dependency versions.
' EnvironmentInspect builds one ReadBudget and one DiscoveryPolicy from the loader list and
' Minecraft version. InspectDirectory then walks the folders, checks each file's ZIP end record
' and hands the archive to InspectArchive, which picks one metadata parser and recurses into
' declared nested JARs. Most per-file problems become findings instead of stopping the scan.
' EnvironmentPreflight works from the manifest alone and grades every dependency with
' EnvironmentVersionMatches, whose true/false/Nothing result selects error, warning or info.
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModEnvironmentInspection
    ''' <summary>
    ''' Byte cap for any single metadata entry read through EntryBytes (512 KiB); a larger entry
    ''' raises InspectionLimitException.
    ''' </summary>
    Private Const MetadataLimit As Integer = 524288
    ''' <summary>
    ''' 16 MiB, used as the per-entry cap for nested JARs in EntryBytes and as the largest central
    ''' directory ValidateZipIndex accepts.
    ''' </summary>
    Private Const NestedLimit As Integer = 16777216

    ''' <summary>
    ''' The second constructor argument makes invalid byte sequences throw DecoderFallbackException
    ''' instead of being replaced, and InspectDirectory reports that as metadata_unreadable.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(False, True)
    ''' <summary>
    ''' Ids must start with a letter and hold 1 to 128 letters, digits, underscores, dots or
    ''' hyphens; \A and \z anchor the whole string, so an id with a trailing newline fails.
    ''' </summary>
    Private ReadOnly ModIdPattern As New Regex("\A[A-Za-z][A-Za-z0-9_.-]{0,127}\z", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' One instance is passed through every InspectDirectory and InspectArchive call for a root, so
    ''' its caps apply to the whole scan, not to one JAR.
    ''' </summary>
    Private Class ReadBudget
        ''' <summary>
        ''' Running total of nested JAR bytes read; InspectArchive refuses an entry that would push
        ''' it past 64 MiB.
        ''' </summary>
        Public NestedBytes As Long
        ''' <summary>
        ''' Count of nested JARs opened; once it reaches 256, further nested paths become
        ''' inspection-limit warnings.
        ''' </summary>
        Public NestedCount As Integer
        ''' <summary>
        ''' Folders entered so far; more than 4096 aborts the whole inspection.
        ''' </summary>
        Public Directories As Integer
    End Class

    ''' <summary>
    ''' Decides which folders and files are treated as mods; ReadQuiltDiscoveryPolicy may change the
    ''' two fields that default to True.
    ''' </summary>
    Private Class DiscoveryPolicy
        ''' <summary>
        ''' Set when a Quilt loader is present; enables recursion into subfolders at every depth
        ''' under Quilt's folder rules.
        ''' </summary>
        Public Quilt As Boolean
        ''' <summary>
        ''' Quilt or Fabric present; makes the .jar extension test case-sensitive and skips
        ''' dot-prefixed and hidden files.
        ''' </summary>
        Public FabricFamily As Boolean
        Public Subfolders As Boolean = True
        Public RestrictVersions As Boolean = True
        ''' <summary>
        ''' Forge on Minecraft 1.12 or older; enables scanning one subfolder named exactly after the
        ''' Minecraft version.
        ''' </summary>
        Public LegacyForge As Boolean
    End Class

    ''' <summary>
    ''' Signals a size or count cap; it is caught apart from other errors so the mod is reported as
    ''' an inspection_limit warning rather than as an unreadable JAR.
    ''' </summary>
    Private Class InspectionLimitException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' Returns a manifest with the given Minecraft version and loaders plus one EnvironmentMod per
    ''' JAR found. Throws InvalidDataException for a blank root, a linked path component, or when
    ''' the directory, depth or mod-count caps are hit. Cancellation surfaces as
    ''' OperationCanceledException.
    ''' </summary>
    Public Function EnvironmentInspect(ByVal root As String, ByVal mcVersion As String,
                                       ByVal loaders As Dictionary(Of String, String),
                                       Optional ByVal includeHashes As Boolean = False,
                                       Optional ByVal token As Threading.CancellationToken = Nothing) As GameEnvironmentManifest
        token.ThrowIfCancellationRequested()
        If String.IsNullOrWhiteSpace(root) Then Throw New IO.InvalidDataException("未选择游戏目录。")
        ' Trailing separators are removed so that modsRoot.Length + 1 in InspectDirectory points
        ' just past the separator when relative paths are cut out.
        root = IO.Path.GetFullPath(root).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        AssertRegularPath(root)
        ' A Nothing version becomes "", which NumericVersion rejects, so LegacyForge stays off.
        Dim result As New GameEnvironmentManifest With {.MinecraftVersion = If(mcVersion, "")}
        If loaders IsNot Nothing Then
            For Each item In loaders
                ' Keys are canonicalized so later ContainsKey("fabric") style checks also match
                ' aliases such as "fabric-loader"; two aliases of one loader leave the later
                ' value.
                result.Loaders(CanonicalLoader(item.Key)) = If(item.Value, "")
            Next
        End If
        Dim modsRoot = IO.Path.Combine(root, "mods")
        ' Checked before the existence test, so a mods folder that is a junction or symlink is
        ' refused rather than scanned.
        AssertRegularPath(modsRoot)
        ' Without a mods folder the result carries only the version and loaders, with no findings.
        If Not IO.Directory.Exists(modsRoot) Then Return result
        Dim budget As New ReadBudget()
        Dim policy As New DiscoveryPolicy With {
            .Quilt = result.Loaders.ContainsKey("quilt"),
            .FabricFamily = result.Loaders.ContainsKey("quilt") OrElse result.Loaders.ContainsKey("fabric")}
        Dim numeric = NumericVersion(result.MinecraftVersion)
        ' For example "1.12.2" parses to [1,12,2] and qualifies, while "1.13" or a snapshot name
        ' that fails NumericVersion does not.
        policy.LegacyForge = result.Loaders.ContainsKey("forge") AndAlso numeric IsNot Nothing AndAlso numeric.Length >= 2 AndAlso numeric(0) = 1 AndAlso numeric(1) <= 12
        ' Must run before InspectDirectory, since it can switch off subfolder scanning or
        ' version-folder filtering.
        If policy.Quilt Then ReadQuiltDiscoveryPolicy(root, policy, result, token)
        For Each name In {"fabric_loader_dependencies.json", "quilt-loader-overrides.json", "quilt_loader_dependencies.json"}
            Dim configPath = IO.Path.Combine(root, "config", name)
            AssertRegularPath(configPath)
            ' Only the file's presence is checked; EnvironmentPreflight looks for this finding
            ' code and downgrades dependency errors to warnings.
            If IO.File.Exists(configPath) Then AddInspection(result, "warning", "dependency_overrides_present", $"检测到加载器依赖覆盖文件，声明式依赖检查仅供参考：{name}")
        Next
        ' The mods folder is passed both as the root for relative paths and as the first folder,
        ' at depth 0.
        InspectDirectory(modsRoot, modsRoot, result, includeHashes, token, budget, policy, 0)
        Return result
    End Function

    ''' <summary>
    ''' Reads a properties-style file and understands only load_sub_folders and
    ''' restrict_game_versions. A file over 64 KiB, or any line holding a backslash, stops parsing,
    ''' turns subfolder scanning off and records discovery_scope_unknown.
    ''' </summary>
    Private Sub ReadQuiltDiscoveryPolicy(ByVal root As String, ByVal policy As DiscoveryPolicy, ByVal manifest As GameEnvironmentManifest, ByVal token As Threading.CancellationToken)
        Dim path = IO.Path.Combine(root, "config", "quilt-loader.txt")
        AssertRegularPath(path)
        If Not IO.File.Exists(path) Then Return
        token.ThrowIfCancellationRequested()
        Using stream As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            If stream.Length > 65536 Then
                policy.Subfolders = False
                AddInspection(manifest, "warning", "discovery_scope_unknown", "Quilt 配置超过读取上限，仅检查顶层模组。")
                Return
            End If
            ' A fixed code page is used instead of the strict Utf8 field, and byte-order-mark
            ' detection is off.
            Using reader As New IO.StreamReader(stream, Encoding.GetEncoding(28591), False)
                ' Splits on CRLF or LF; a stray CR left at a line end is removed by the Trim
                ' below.
                For Each rawLine In reader.ReadToEnd().Split({ChrW(13) & ChrW(10), ChrW(10)}, StringSplitOptions.None)
                    token.ThrowIfCancellationRequested()
                    Dim line = rawLine.Trim()
                    ' Lines starting with # or ! are comments, as in Java properties files.
                    If line.StartsWith("#", StringComparison.Ordinal) OrElse line.StartsWith("!", StringComparison.Ordinal) Then Continue For
                    If line.Contains("\") Then
                        policy.Subfolders = False
                        AddInspection(manifest, "warning", "discovery_scope_unknown", "Quilt 配置使用了未支持的转义或续行语法，仅检查顶层模组。")
                        Return
                    End If
                    ' Accepts "key=value", "key:value" or "key value" with lowercase true or
                    ' false, e.g. "load_sub_folders = false" turns Subfolders off; other lines are
                    ' ignored and a later line overrides an earlier one.
                    Dim match = Regex.Match(line, "^(load_sub_folders|restrict_game_versions)\s*(?:=|:|\s)\s*(true|false)\s*$", RegexOptions.CultureInvariant)
                    If Not match.Success Then Continue For
                    Dim value = match.Groups(2).Value = "true"
                    If match.Groups(1).Value = "load_sub_folders" Then policy.Subfolders = value Else policy.RestrictVersions = value
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Recursive folder walk. Each matching JAR is added to result.Mods before it is opened, so
    ''' unreadable files still appear with MetadataComplete False. Exceptions of the caught types
    ''' become findings for that file; any other type ends the scan.
    ''' </summary>
    Private Sub InspectDirectory(ByVal modsRoot As String, ByVal folder As String, ByVal result As GameEnvironmentManifest,
                                 ByVal hashes As Boolean, ByVal token As Threading.CancellationToken,
                                 ByVal budget As ReadBudget, ByVal policy As DiscoveryPolicy, ByVal depth As Integer)
        token.ThrowIfCancellationRequested()
        budget.Directories += 1
        ' Both limits are checked after counting this folder, so depth 17 or a 4097th folder
        ' anywhere in the tree aborts the whole inspection.
        If depth > 16 OrElse budget.Directories > 4096 Then Throw New IO.InvalidDataException("模组目录层级或数量超出检查上限。")
        AssertRegularPath(folder)
        For Each path In IO.Directory.EnumerateFiles(folder)
            token.ThrowIfCancellationRequested()
            ' With Fabric or Quilt the extension must be exactly ".jar", so "MOD.JAR" is skipped;
            ' otherwise case is ignored.
            If Not IO.Path.GetExtension(path).Equals(".jar", If(policy.FabricFamily, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) Then Continue For
            If policy.FabricFamily AndAlso (IO.Path.GetFileName(path).StartsWith(".", StringComparison.Ordinal) OrElse (IO.File.GetAttributes(path) And IO.FileAttributes.Hidden) <> 0) Then
                Continue For
            End If
            ' Tested before adding, so the list never exceeds 4096 entries; this throw is outside
            ' the Try and ends the scan.
            If result.Mods.Count >= 4096 Then Throw New IO.InvalidDataException("模组文件超过 4096 个，未继续读取不完整环境。")
            ' E.g. modsRoot "C:\g\mods" and path "C:\g\mods\sub\a.jar" give "sub/a.jar", always
            ' with forward slashes.
            Dim relative = path.Substring(modsRoot.Length + 1).Replace("\"c, "/"c)
            Dim item As New EnvironmentMod With {.RelativePath = relative, .Name = IO.Path.GetFileName(path)}
            result.Mods.Add(item)
            Try
                ' Inside the Try, so a linked JAR only marks that file as jar_unreadable.
                AssertRegularPath(path)
                Using stream As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    item.Size = stream.Length
                    ' Size is stored before the 2 GiB check so oversized files still report their
                    ' length.
                    If stream.Length > 2147483648 Then Throw New InspectionLimitException("JAR 超过 2 GiB 读取上限。")
                    ' Hashing reads the stream from position 0 to its end in one pass.
                    If hashes Then HashJar(stream, item, token)
                    stream.Position = 0
                    ' The end record is checked before ZipArchive parses anything, so ZIP64,
                    ' multi-volume and oversized directories surface as limit warnings; on success
                    ' the position is back at 0.
                    ValidateZipIndex(stream, token)
                    ' leaveOpen is True because the outer Using owns the FileStream.
                    Using archive As New ZipArchive(stream, ZipArchiveMode.Read, True)
                        InspectArchive(archive, item, result, token, budget, 0)
                    End Using
                End Using
                ' Checked again after reading, so a link that appears during the read still marks
                ' the file unreadable.
                AssertRegularPath(path)
                ' No parser set a primary id: either no supported metadata, or ids came only from
                ' nested or provided entries.
                If item.Id = "" Then
                    item.MetadataComplete = False
                    AddInspection(result, "warning", "metadata_unknown", $"{relative} 未包含受支持的模组元数据。")
                End If
            Catch ex As OperationCanceledException
                Throw
            Catch ex As InspectionLimitException
                item.MetadataComplete = False
                AddInspection(result, "warning", "inspection_limit", $"{relative}：{ex.Message}", item.Id)
            Catch ex As Exception When TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                item.MetadataComplete = False
                AddInspection(result, "error", "jar_unreadable", $"{relative} 无法安全读取，可能已损坏、被占用或包含链接：{ex.Message}", item.Id)
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is DecoderFallbackException
                item.MetadataComplete = False
                AddInspection(result, "warning", "metadata_unreadable", $"{relative} 元数据无法完整解析：{ex.Message}", item.Id)
            End Try
        Next
        ' AndAlso binds tighter than OrElse, so this reads Quilt OrElse (LegacyForge AndAlso depth
        ' = 0): Quilt recurses at every level, legacy Forge only from the top folder, and other
        ' setups never recurse.
        If policy.Quilt OrElse policy.LegacyForge AndAlso depth = 0 Then
            If policy.Quilt AndAlso Not policy.Subfolders Then Return
            For Each subFolder In IO.Directory.EnumerateDirectories(folder)
                token.ThrowIfCancellationRequested()
                Dim leaf = IO.Path.GetFileName(subFolder)
                ' Legacy Forge only descends into a folder named exactly like the Minecraft
                ' version, e.g. mods/1.12.2.
                If Not policy.Quilt AndAlso leaf <> result.MinecraftVersion Then Continue For
                ' Quilt skips dot-prefixed folders and folders ending in ".disabled".
                If policy.Quilt AndAlso (leaf.StartsWith(".", StringComparison.Ordinal) OrElse leaf.EndsWith(".disabled", StringComparison.Ordinal)) Then Continue For
                AssertRegularPath(subFolder)
                If policy.Quilt Then
                    ' A file or folder named quilt_loader_ignored inside a subfolder excludes that
                    ' subfolder.
                    If IO.File.Exists(IO.Path.Combine(subFolder, "quilt_loader_ignored")) OrElse IO.Directory.Exists(IO.Path.Combine(subFolder, "quilt_loader_ignored")) Then Continue For
                    ' A name starting with a digit or a comparison sign is a version constraint;
                    ' with RestrictVersions off such folders are skipped entirely rather than
                    ' scanned.
                    If leaf.Length > 0 AndAlso (Char.IsDigit(leaf(0)) OrElse "<>=~^*".Contains(leaf(0))) Then
                        If Not policy.RestrictVersions Then Continue For
                        ' Terms starting with a digit get "=" so they mean an exact version
                        ' instead of Quilt's default caret, e.g. "1.20.1" becomes "=1.20.1" while
                        ' ">=1.20 <1.21" is kept as written.
                        Dim matched = EnvironmentVersionMatches(result.MinecraftVersion, String.Join(" ", leaf.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(term) If(Char.IsDigit(term(0)), "=" & term, term))), "quilt")
                        ' An undecidable result is reported, and GetValueOrDefault then treats it
                        ' as False, so the folder is skipped.
                        If Not matched.HasValue Then AddInspection(result, "warning", "discovery_scope_unknown", "无法确定 Quilt 版本目录是否生效：" & leaf)
                        If Not matched.GetValueOrDefault() Then Continue For
                    End If
                End If
                InspectDirectory(modsRoot, subFolder, result, hashes, token, budget, policy, depth + 1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks from the path up to the filesystem root and throws if any existing component has the
    ''' ReparsePoint attribute. Components that do not exist are ignored, so it works on paths not
    ''' created yet; the loop ends when GetDirectoryName returns Nothing at the root.
    ''' </summary>
    Private Sub AssertRegularPath(ByVal full As String)
        Dim current = IO.Path.GetFullPath(full)
        Do Until String.IsNullOrEmpty(current)
            Try
                If (IO.File.GetAttributes(current) And IO.FileAttributes.ReparsePoint) <> 0 Then Throw New IO.InvalidDataException("拒绝读取目录联接或符号链接。")
            Catch ex As IO.FileNotFoundException
            Catch ex As IO.DirectoryNotFoundException
            End Try
            current = IO.Path.GetDirectoryName(current)
        Loop
    End Sub

    ''' <summary>
    ''' Feeds both hashes from the same 64 KiB reads until Read returns 0, then stores each as
    ''' lowercase hex without dashes.
    ''' </summary>
    Private Sub HashJar(ByVal source As IO.Stream, ByVal item As EnvironmentMod, ByVal token As Threading.CancellationToken)
        Using sha512Hash = SHA512.Create(), sha1Hash = SHA1.Create()
            Dim buffer(65535) As Byte
            Do
                token.ThrowIfCancellationRequested()
                Dim length = source.Read(buffer, 0, buffer.Length)
                If length = 0 Then Exit Do
                sha512Hash.TransformBlock(buffer, 0, length, Nothing, 0)
                sha1Hash.TransformBlock(buffer, 0, length, Nothing, 0)
            Loop
            ' The empty final block completes each hash so its Hash property can be read.
            sha512Hash.TransformFinalBlock(New Byte() {}, 0, 0)
            sha1Hash.TransformFinalBlock(New Byte() {}, 0, 0)
            item.Sha512 = BitConverter.ToString(sha512Hash.Hash).Replace("-", "").ToLowerInvariant()
            item.Sha1 = BitConverter.ToString(sha1Hash.Hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Sub

    ''' <summary>
    ''' Copies a whole entry into memory. The declared length is checked first and the actual
    ''' decompressed bytes again while copying, so a header that understates the size still stops at
    ''' the limit; a declared length that differs from the bytes read is InvalidDataException.
    ''' </summary>
    Private Function EntryBytes(ByVal entry As ZipArchiveEntry, ByVal limit As Integer, ByVal token As Threading.CancellationToken) As Byte()
        token.ThrowIfCancellationRequested()
        If entry.Length > limit OrElse entry.Length < 0 Then Throw New InspectionLimitException("压缩包条目超过安全读取上限。")
        Using stream = entry.Open(), memory As New IO.MemoryStream()
            Dim buffer(16383) As Byte
            Do
                token.ThrowIfCancellationRequested()
                Dim length = stream.Read(buffer, 0, buffer.Length)
                If length = 0 Then Exit Do
                ' Checked before writing, so the buffer never holds more than limit bytes.
                If memory.Length + length > limit Then Throw New InspectionLimitException("解压后的条目超过安全读取上限。")
                memory.Write(buffer, 0, length)
            Loop
            If memory.Length <> entry.Length Then Throw New IO.InvalidDataException("压缩条目长度不一致。")
            Return memory.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Looks for the end-of-central-directory record in the last 22 + 65535 bytes (record plus
    ''' longest comment) and checks its fields without reading the directory itself. On success the
    ''' stream position is reset to 0.
    ''' </summary>
    Private Sub ValidateZipIndex(ByVal source As IO.Stream, ByVal token As Threading.CancellationToken)
        If source.Length < 22 Then Throw New IO.InvalidDataException("JAR 缺少 ZIP 目录。")
        ' E.g. a 10,000-byte file is read whole; any file over 65557 bytes has only its tail read.
        Dim tailLength = CInt(Math.Min(source.Length, 65557))
        Dim tail(tailLength - 1) As Byte
        source.Position = source.Length - tailLength
        Dim read = 0
        Do While read < tailLength
            token.ThrowIfCancellationRequested()
            Dim count = source.Read(tail, read, tailLength - read)
            If count = 0 Then Throw New IO.EndOfStreamException()
            read += count
        Loop
        ' Searches backwards so the record nearest the end of the file is tried first.
        For index = tailLength - 22 To 0 Step -1
            If BitConverter.ToUInt32(tail, index) <> &H6054B50UI Then Continue For
            ' The comment length at offset 20 must make the record end exactly at the end of the
            ' stream; signature bytes that merely occur inside data or a comment fail this and the
            ' search continues.
            If index + 22 + BitConverter.ToUInt16(tail, index + 20) <> tailLength Then Continue For
            Dim count = BitConverter.ToUInt16(tail, index + 10)
            Dim size = BitConverter.ToUInt32(tail, index + 12)
            Dim offset = BitConverter.ToUInt32(tail, index + 16)
            ' All-ones values in the entry count, directory size or offset fields mean the real
            ' values sit in a ZIP64 record.
            If count = UInt16.MaxValue OrElse size = UInt32.MaxValue OrElse offset = UInt32.MaxValue Then Throw New InspectionLimitException("ZIP64 JAR 目录需交给加载器检查。")
            If size > NestedLimit Then Throw New InspectionLimitException("JAR 目录超过 16 MiB 安全上限。")
            ' The disk-number fields at offsets 4 and 6 must both be zero.
            If BitConverter.ToUInt16(tail, index + 4) <> 0 OrElse BitConverter.ToUInt16(tail, index + 6) <> 0 Then Throw New InspectionLimitException("不支持多卷 JAR。")
            ' The directory must end before this record begins. E.g. in a 1000-byte file with the
            ' record at index 978, offset 900 plus size 78 passes and size 79 fails.
            If CLng(offset) + size > source.Length - tailLength + index Then Throw New IO.InvalidDataException("JAR 目录位置无效。")
            source.Position = 0
            Return
        Next
        Throw New IO.InvalidDataException("JAR 缺少完整 ZIP 结束记录。")
    End Sub

    ''' <summary>
    ''' Ordinal match on the full entry name; returns Nothing if absent and throws if the name
    ''' occurs twice, reading at most two matches.
    ''' </summary>
    Private Function MetadataEntry(ByVal archive As ZipArchive, ByVal name As String) As ZipArchiveEntry
        Dim entries = archive.Entries.Where(Function(entry) entry.FullName.Equals(name, StringComparison.Ordinal)).Take(2).ToList()
        If entries.Count > 1 Then Throw New IO.InvalidDataException("压缩包包含重复元数据条目：" & name)
        Return entries.FirstOrDefault()
    End Function

    ''' <summary>
    ''' Decodes the entry strictly as UTF-8 and parses exactly one JSON value, at most 32 levels
    ''' deep, with date-like strings kept as strings.
    ''' </summary>
    Private Function ReadJson(ByVal entry As ZipArchiveEntry, ByVal token As Threading.CancellationToken) As JToken
        Using reader As New JsonTextReader(New IO.StringReader(Utf8.GetString(EntryBytes(entry, MetadataLimit, token)))) With {.MaxDepth = 32, .DateParseHandling = DateParseHandling.None}
            Dim result = JToken.ReadFrom(reader)
            ' Another token after the first value, as in "{} {}", rejects the file.
            If reader.Read() Then Throw New JsonReaderException("元数据有多余内容。")
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Every finding is stored with its code and severity; only warnings are also copied into the
    ''' plain Warnings list.
    ''' </summary>
    Private Sub AddInspection(ByVal manifest As GameEnvironmentManifest, ByVal severity As String, ByVal code As String, ByVal message As String, Optional ByVal id As String = "")
        manifest.InspectionFindings.Add(New PreflightFinding With {.Severity = severity, .Code = code, .Message = message, .ModId = id})
        If severity = "warning" Then manifest.Warnings.Add(message)
    End Sub

    ''' <summary>
    ''' Maps known loader aliases to one name and lowercases anything else; Nothing becomes "".
    ''' </summary>
    Private Function CanonicalLoader(ByVal value As String) As String
        Select Case If(value, "").ToLowerInvariant()
            Case "fabric", "fabric-loader", "fabricloader" : Return "fabric"
            Case "quilt", "quilt-loader", "quilt_loader" : Return "quilt"
            Case "neoforge", "neo-forge" : Return "neoforge"
            Case Else : Return If(value, "").ToLowerInvariant()
        End Select
    End Function

    ''' <summary>
    ''' Handles one archive level. One primary metadata file is parsed: first a format matching an
    ''' installed loader (Quilt, then Fabric under Fabric or Quilt, then NeoForge, then Forge under
    ''' Forge or NeoForge), otherwise the first present of fabric, quilt, neoforge, forge, then
    ''' mcmod.info. Declared nested JARs are then opened at depth + 1, and all levels add to the
    ''' same item.
    ''' </summary>
    Private Sub InspectArchive(ByVal archive As ZipArchive, ByVal item As EnvironmentMod, ByVal manifest As GameEnvironmentManifest, ByVal token As Threading.CancellationToken, ByVal budget As ReadBudget, ByVal depth As Integer)
        token.ThrowIfCancellationRequested()
        If archive.Entries.Count > 65536 Then Throw New InspectionLimitException("JAR 条目数量超出上限。")
        Dim fabric = MetadataEntry(archive, "fabric.mod.json")
        Dim quilt = MetadataEntry(archive, "quilt.mod.json")
        Dim forge = MetadataEntry(archive, "META-INF/mods.toml")
        Dim neoForge = MetadataEntry(archive, "META-INF/neoforge.mods.toml")
        ' Only the outer JAR records its formats, and every present format is listed even though
        ' only one is parsed.
        If depth = 0 Then
            If fabric IsNot Nothing Then item.MetadataKinds.Add("fabric")
            If quilt IsNot Nothing Then item.MetadataKinds.Add("quilt")
            If forge IsNot Nothing Then item.MetadataKinds.Add("forge")
            If neoForge IsNot Nothing Then item.MetadataKinds.Add("neoforge")
        End If
        Dim nestedPaths As New List(Of String)
        ' Under Quilt, quilt.mod.json is preferred, and fabric.mod.json on the next branch is also
        ' accepted.
        If quilt IsNot Nothing AndAlso manifest.Loaders.ContainsKey("quilt") Then
            ParseQuilt(ReadJson(quilt, token), item, nestedPaths, depth > 0)
        ElseIf fabric IsNot Nothing AndAlso (manifest.Loaders.ContainsKey("fabric") OrElse manifest.Loaders.ContainsKey("quilt")) Then
            ParseFabric(ReadJson(fabric, token), item, nestedPaths, depth > 0)
        ElseIf neoForge IsNot Nothing AndAlso manifest.Loaders.ContainsKey("neoforge") Then
            ParseForge(Utf8.GetString(EntryBytes(neoForge, MetadataLimit, token)), "neoforge", archive, item, depth > 0, token)
        ElseIf forge IsNot Nothing AndAlso (manifest.Loaders.ContainsKey("forge") OrElse manifest.Loaders.ContainsKey("neoforge")) Then
            ParseForge(Utf8.GetString(EntryBytes(forge, MetadataLimit, token)), "forge", archive, item, depth > 0, token)
        ElseIf fabric IsNot Nothing Then
            ParseFabric(ReadJson(fabric, token), item, nestedPaths, depth > 0)
        ElseIf quilt IsNot Nothing Then
            ParseQuilt(ReadJson(quilt, token), item, nestedPaths, depth > 0)
        ElseIf neoForge IsNot Nothing Then
            ParseForge(Utf8.GetString(EntryBytes(neoForge, MetadataLimit, token)), "neoforge", archive, item, depth > 0, token)
        ElseIf forge IsNot Nothing Then
            ParseForge(Utf8.GetString(EntryBytes(forge, MetadataLimit, token)), "forge", archive, item, depth > 0, token)
        Else
            Dim legacy = MetadataEntry(archive, "mcmod.info")
            If legacy IsNot Nothing Then
                Dim root = ReadJson(legacy, token)
                ' mcmod.info may be a bare array or an object with a modList array; any other
                ' shape adds no identities but still marks the file as Forge and incomplete.
                Dim list = If(TryCast(root, JArray), TryCast(TryCast(root, JObject)?("modList"), JArray))
                If list IsNot Nothing Then
                    For Each value In list.OfType(Of JObject)()
                        ' Legacy entries carry no side information, so "unknown" is used.
                        AddIdentity(item, TextValue(value("modid")), TextValue(value("version")), TextValue(value("name")), "unknown", depth > 0, True)
                    Next
                End If
                If depth = 0 Then item.MetadataKinds.Add("forge")
                ' Legacy metadata has no dependency data here, so the mod is always marked
                ' incomplete.
                item.MetadataComplete = False
            End If
        End If
        ' jarjar metadata is read whatever primary format was chosen, and its paths join those
        ' from the parser.
        Dim jarJarMetadata = MetadataEntry(archive, "META-INF/jarjar/metadata.json")
        If jarJarMetadata IsNot Nothing Then
            Dim array = TryCast(TryCast(ReadJson(jarJarMetadata, token), JObject)?("jars"), JArray)
            If array IsNot Nothing Then
                For Each value In array
                    nestedPaths.Add(TextValue(TryCast(value, JObject)?("path")))
                Next
            End If
        End If
        ' Distinct avoids reading a path listed by both sources twice. Each path has its own Try,
        ' so one bad nested JAR sets HasUnresolvedNestedMods and a warning while the others are
        ' still read.
        For Each path In nestedPaths.Distinct(StringComparer.Ordinal)
            token.ThrowIfCancellationRequested()
            Try
                ' Archives at depth 0 to 2 may open nested JARs, so the deepest inspected archive
                ' is at depth 3; the 256 count is shared by the whole scan.
                If depth >= 3 OrElse budget.NestedCount >= 256 Then Throw New InspectionLimitException("内嵌 JAR 数量或层级超出上限。")
                ' Only plain relative forward-slash paths are accepted: "META-INF/jars/a.jar"
                ' passes, while "/a.jar", "C:a.jar", "x\a.jar", "META-INF//a.jar" and "../a.jar"
                ' are refused; a missing path arrives as "" and is refused too.
                If String.IsNullOrWhiteSpace(path) OrElse path.StartsWith("/", StringComparison.Ordinal) OrElse path.Contains(":") OrElse path.Contains("\") OrElse path.Split("/"c).Any(Function(part) part = "" OrElse part = "." OrElse part = "..") Then Throw New FormatException("内嵌 JAR 路径无效。")
                Dim entry = MetadataEntry(archive, path)
                If entry Is Nothing Then Throw New FormatException("未找到声明的内嵌 JAR。")
                ' Uses the entry's declared length to refuse before decompressing anything once 64
                ' MiB in total would be passed.
                If budget.NestedBytes + entry.Length > 67108864 Then Throw New InspectionLimitException("内嵌 JAR 总读取量超出 64 MiB。")
                Dim bytes = EntryBytes(entry, NestedLimit, token)
                ' The budget grows by the bytes actually read, not by the declared length.
                budget.NestedBytes += bytes.Length : budget.NestedCount += 1
                Using nested As New IO.MemoryStream(bytes, False)
                    ValidateZipIndex(nested, token)
                    Using innerArchive As New ZipArchive(nested, ZipArchiveMode.Read)
                        InspectArchive(innerArchive, item, manifest, token, budget, depth + 1)
                    End Using
                End Using
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception When TypeOf ex Is InspectionLimitException OrElse TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is IO.IOException
                item.HasUnresolvedNestedMods = True
                AddInspection(manifest, "warning", "nested_metadata_unknown", $"{item.RelativePath} 的内嵌模组未完整识别：{ex.Message}", item.Id)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the fallback for a missing or null token, accepts strings, integers and booleans as
    ''' text, and throws FormatException for other types, text over 4096 characters or embedded NUL
    ''' characters.
    ''' </summary>
    Private Function TextValue(ByVal value As JToken, Optional ByVal fallback As String = "") As String
        If value Is Nothing OrElse value.Type = JTokenType.Null Then Return fallback
        If value.Type <> JTokenType.String AndAlso value.Type <> JTokenType.Integer AndAlso value.Type <> JTokenType.Boolean Then Throw New FormatException("元数据字段类型无效。")
        Dim text = value.ToString()
        If text.Length > 4096 OrElse text.Any(Function(c) c = ChrW(0)) Then Throw New FormatException("元数据字段长度或字符无效。")
        Return text
    End Function

    ''' <summary>
    ''' Case-insensitive; "*" and "both" mean both sides, while any other value, including "", gives
    ''' the fallback.
    ''' </summary>
    Private Function SideValue(ByVal value As String, Optional ByVal fallback As String = "unknown") As String
        Select Case If(value, "").ToLowerInvariant()
            Case "client" : Return "client"
            Case "server", "dedicated_server" : Return "server"
            Case "*", "both" : Return "both"
            Case Else : Return fallback
        End Select
    End Function

    ''' <summary>
    ''' Keeps only the text after the last colon, e.g. "org:mymod" gives "mymod", then requires
    ''' ModIdPattern; an empty id fails with FormatException.
    ''' </summary>
    Private Function CleanId(ByVal id As String) As String
        If id.Contains(":") Then id = id.Substring(id.LastIndexOf(":"c) + 1)
        If Not ModIdPattern.IsMatch(id) Then Throw New FormatException("模组标识无效。")
        Return id
    End Function

    ''' <summary>
    ''' Merges one id into the item. Only the first declared id from the outer archive becomes Id,
    ''' Version, Name and Side; every other id goes into ProvidedIds. If one id is seen with
    ''' conflicting versions, its version becomes "", and conflicting sides become "unknown", which
    ''' preflight treats as not verifiable and not server-only.
    ''' </summary>
    Private Sub AddIdentity(ByVal item As EnvironmentMod, ByVal id As String, ByVal version As String, ByVal name As String, ByVal side As String, ByVal nested As Boolean, ByVal declared As Boolean)
        id = CleanId(id)
        If item.Id = "" AndAlso Not nested Then
            If declared Then
                item.Id = id : item.Version = version : item.Name = If(name = "", id, name) : item.Side = side
            End If
        End If
        If declared AndAlso Not nested AndAlso Not item.DeclaredIds.Contains(id) Then item.DeclaredIds.Add(id)
        If id <> item.Id AndAlso Not item.ProvidedIds.Contains(id) Then item.ProvidedIds.Add(id)
        ' E.g. id x seen with "1.0" then "1.1" becomes ""; a later "1.1" then differs from "" and
        ' leaves it "".
        If item.ProvidedVersions.ContainsKey(id) AndAlso item.ProvidedVersions(id) <> version Then
            item.ProvidedVersions(id) = ""
        Else
            item.ProvidedVersions(id) = version
        End If
        If item.ProvidedSides.ContainsKey(id) AndAlso item.ProvidedSides(id) <> side Then item.ProvidedSides(id) = "unknown" Else item.ProvidedSides(id) = side
    End Sub

    ''' <summary>
    ''' A missing constraint means any version; a string passes through TextValue, while arrays and
    ''' objects are re-serialized as compact JSON that EnvironmentVersionMatches parses again.
    ''' </summary>
    Private Function ConstraintText(ByVal value As JToken) As String
        If value Is Nothing Then Return "*"
        If value.Type = JTokenType.String Then Return TextValue(value)
        Dim result = value.ToString(Formatting.None)
        If result.Length > 4096 Then Throw New FormatException("依赖约束过长。")
        Return result
    End Function

    ''' <summary>
    ''' Parses fabric.mod.json. depends and recommends become required, conflicts and breaks become
    ''' incompatible; recommends and conflicts are always soft, the others only when they come from
    ''' a nested JAR.
    ''' </summary>
    Private Sub ParseFabric(ByVal data As JToken, ByVal item As EnvironmentMod, ByVal nestedPaths As List(Of String), ByVal nested As Boolean)
        Dim root = TryCast(data, JObject) : If root Is Nothing Then Throw New FormatException("Fabric 元数据不是对象。")
        ' A missing schemaVersion reads as "0", so only version 1 leaves the item complete;
        ' parsing continues either way.
        If TextValue(root("schemaVersion"), "0") <> "1" Then item.MetadataComplete = False
        ' A missing environment reads as "*", which SideValue maps to both.
        Dim id = CleanId(TextValue(root("id"))), version = TextValue(root("version")), side = SideValue(TextValue(root("environment"), "*"), "unknown")
        AddIdentity(item, id, version, TextValue(root("name"), id), side, nested, True)
        ' Provided ids are passed as nested and not declared, so they never become the primary id
        ' or a DeclaredId.
        For Each provides In If(TryCast(root("provides"), JArray), New JArray())
            AddIdentity(item, TextValue(provides), version, "", side, True, False)
        Next
        For Each name In {"depends", "recommends", "conflicts", "breaks"}
            Dim values = TryCast(root(name), JObject)
            If values Is Nothing Then Continue For
            For Each value In values.Properties()
                ' The 4096 cap counts every dependency on the item, including those added from
                ' nested archives.
                If item.Dependencies.Count >= 4096 Then Throw New InspectionLimitException("依赖条目数量超出上限。")
                item.Dependencies.Add(New EnvironmentDependency With {.Id = CleanId(value.Name), .VersionRange = ConstraintText(value.Value), .OwnerId = id, .OwnerSide = side, .Required = name = "depends" OrElse name = "recommends", .Incompatible = name = "breaks" OrElse name = "conflicts", .Soft = If(name = "recommends" OrElse name = "conflicts", True, nested), .Syntax = "fabric"})
            Next
        Next
        For Each jar In If(TryCast(root("jars"), JArray), New JArray())
            ' A jars element that is not an object gives "", which the nested-path check later
            ' refuses.
            nestedPaths.Add(TextValue(TryCast(jar, JObject)?("file")))
        Next
    End Sub

    ''' <summary>
    ''' Parses quilt.mod.json. The side comes from minecraft.environment, a provides entry may be a
    ''' string or an object with its own version (defaulting to the mod's), and a dependency may be
    ''' a string, an object, or another shape that is stored as Complex.
    ''' </summary>
    Private Sub ParseQuilt(ByVal data As JToken, ByVal item As EnvironmentMod, ByVal nestedPaths As List(Of String), ByVal nested As Boolean)
        Dim loader = TryCast(TryCast(data, JObject)?("quilt_loader"), JObject) : If loader Is Nothing Then Throw New FormatException("Quilt 元数据缺少 quilt_loader。")
        If TextValue(data("schema_version"), "0") <> "1" Then item.MetadataComplete = False
        Dim id = CleanId(TextValue(loader("id"))), version = TextValue(loader("version"))
        Dim minecraft = TryCast(data("minecraft"), JObject)
        Dim side = SideValue(If(minecraft Is Nothing, "*", TextValue(minecraft("environment"), "*")), "unknown")
        Dim metadata = TryCast(loader("metadata"), JObject)
        AddIdentity(item, id, version, If(metadata Is Nothing, id, TextValue(metadata("name"), id)), side, nested, True)
        For Each provides In If(TryCast(loader("provides"), JArray), New JArray())
            If provides.Type = JTokenType.String Then AddIdentity(item, TextValue(provides), version, "", side, True, False) Else AddIdentity(item, TextValue(TryCast(provides, JObject)?("id")), TextValue(TryCast(provides, JObject)?("version"), version), "", side, True, False)
        Next
        For Each name In {"depends", "breaks"}
            For Each value In If(TryCast(loader(name), JArray), New JArray())
                If item.Dependencies.Count >= 4096 Then Throw New InspectionLimitException("依赖条目数量超出上限。")
                Dim dependency As New EnvironmentDependency With {.OwnerId = id, .OwnerSide = side, .Syntax = "quilt", .Required = name = "depends", .Incompatible = name = "breaks", .Soft = nested}
                If value.Type = JTokenType.String Then
                    dependency.Id = CleanId(TextValue(value))
                    dependency.VersionRange = "*"
                ElseIf value.Type = JTokenType.Object AndAlso value("id") IsNot Nothing Then
                    dependency.Id = CleanId(TextValue(value("id")))
                    dependency.VersionRange = ConstraintText(value("versions"))
                    dependency.Side = SideValue(TextValue(value("environment"), "*"), "unknown")
                    ' A dependency marked optional (compared without case) is not required; breaks
                    ' entries are never required.
                    dependency.Required = dependency.Required AndAlso Not String.Equals(TextValue(value("optional"), "false"), "true", StringComparison.OrdinalIgnoreCase)
                    ' An unless clause or a namespaced id makes preflight report
                    ' constraint_unknown instead of checking the version.
                    dependency.Complex = value("unless") IsNot Nothing OrElse TextValue(value("id")).Contains(":")
                Else
                    ' Other shapes, such as an array of alternatives, keep no Id and their JSON as
                    ' the range.
                    dependency.Complex = True
                    dependency.VersionRange = ConstraintText(value)
                End If
                item.Dependencies.Add(dependency)
            Next
        Next
        For Each jar In If(TryCast(loader("jars"), JArray), New JArray())
            nestedPaths.Add(TextValue(jar))
        Next
        ' Loader plugins can change loading, so the metadata is marked incomplete.
        If loader("plugins") IsNot Nothing Then item.MetadataComplete = False
    End Sub

    ''' <summary>
    ''' One TOML table. The root table has Name "". Values holds only the scalar forms ReadToml
    ''' understands, and Unsupported holds keys whose values were present but not understood, so
    ''' duplicates are still caught and callers can tell a key was set.
    ''' </summary>
    Private Class TomlSection
        Public Name As String
        Public Values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public Unsupported As New HashSet(Of String)(StringComparer.Ordinal)
    End Class

    ''' <summary>
    ''' Line-based reader for the subset of TOML mods.toml needs. Index 0 is always the root table,
    ''' and each [x] or [[x]] header starts a new section, so repeated [[mods]] tables become
    ''' separate sections with the same name. Multi-line strings are skipped up to their closing
    ''' delimiter, and arrays, inline tables and floats are recorded as unsupported.
    ''' </summary>
    Private Function ReadToml(ByVal text As String) As List(Of TomlSection)
        Dim result As New List(Of TomlSection)
        Dim current As New TomlSection() With {.Name = ""}
        result.Add(current)
        Dim multiline As String = Nothing
        For Each line In text.Split({ChrW(13) & ChrW(10), ChrW(10)}, StringSplitOptions.None)
            If multiline IsNot Nothing Then
                ' Lines are skipped until the closing delimiter; anything after it on that line is
                ' ignored.
                If TomlDelimiterEnd(line, multiline, 0) >= 0 Then multiline = Nothing
                Continue For
            End If
            Dim clean = StripTomlComment(line).Trim()
            If clean = "" Then Continue For
            If clean.StartsWith("[", StringComparison.Ordinal) Then
                ' Dotted and quoted names are allowed and quotes are removed, so
                ' [dependencies."mymod"] becomes "dependencies.mymod"; any other header fails the
                ' whole file.
                Dim table = Regex.Match(clean, "^\[\[?\s*([A-Za-z0-9_.""'-]+)\s*\]\]?$", RegexOptions.CultureInvariant)
                If Not table.Success Then Throw New FormatException("存在未支持的 TOML 表头。")
                current = New TomlSection() With {.Name = table.Groups(1).Value.Replace("""", "").Replace("'", "")}
                result.Add(current)
                Continue For
            End If
            Dim match = Regex.Match(clean, "^([A-Za-z0-9_.-]+)\s*=\s*(.*)$", RegexOptions.CultureInvariant)
            ' Lines that are not key = value, such as the continuation lines of a multi-line
            ' array, are ignored.
            If Not match.Success Then Continue For
            Dim name = match.Groups(1).Value, value = match.Groups(2).Value.Trim()
            ' A repeated key in one section throws, whether the earlier value was understood or
            ' not.
            If current.Values.ContainsKey(name) OrElse current.Unsupported.Contains(name) Then Throw New FormatException("TOML 包含重复字段。")
            ' If the triple quote closes on the same line after its opening three characters, no
            ' multi-line state is entered.
            If value.StartsWith("""""""", StringComparison.Ordinal) OrElse value.StartsWith("'''", StringComparison.Ordinal) Then
                Dim delimiter = value.Substring(0, 3)
                current.Unsupported.Add(name)
                If TomlDelimiterEnd(value, delimiter, 3) < 0 Then multiline = delimiter
            ElseIf value.StartsWith("'", StringComparison.Ordinal) AndAlso value.EndsWith("'", StringComparison.Ordinal) AndAlso value.Length >= 2 Then
                current.Values(name) = value.Substring(1, value.Length - 2)
            ElseIf value.StartsWith("""", StringComparison.Ordinal) Then
                Try
                    current.Values(name) = JsonConvert.DeserializeObject(Of String)(value)
                Catch ex As JsonException
                    current.Unsupported.Add(name)
                End Try
            ElseIf value = "true" OrElse value = "false" OrElse Regex.IsMatch(value, "^\d+$", RegexOptions.CultureInvariant) Then
                current.Values(name) = value
            Else
                current.Unsupported.Add(name)
            End If
        Next
        ' An unterminated multi-line string fails the whole file.
        If multiline IsNot Nothing Then Throw New FormatException("TOML 多行字符串未结束。")
        Return result
    End Function

    ''' <summary>
    ''' Returns the index of the next closing delimiter at or after start, or -1. A literal '''
    ''' closes at its first occurrence; for """ an odd run of backslashes before it means escaped,
    ''' e.g. one backslash skips it and two close the string.
    ''' </summary>
    Private Function TomlDelimiterEnd(ByVal text As String, ByVal delimiter As String, ByVal start As Integer) As Integer
        Dim search = text.IndexOf(delimiter, start, StringComparison.Ordinal)
        Do While search >= 0
            If delimiter = "'''" Then Return search
            Dim slashes = 0
            Dim cursor = search - 1
            Do While cursor >= 0 AndAlso text(cursor) = "\"c
                slashes += 1
                cursor -= 1
            Loop
            If slashes Mod 2 = 0 Then Return search
            search = text.IndexOf(delimiter, search + delimiter.Length, StringComparison.Ordinal)
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' Cuts the line at the first # outside quotes, tracking double and single quotes separately
    ''' with backslash escapes only inside double quotes; e.g. a = "x#y" # c keeps a = "x#y" and a
    ''' trailing space.
    ''' </summary>
    Private Function StripTomlComment(ByVal text As String) As String
        Dim quote As Char = Chr(0), escaped As Boolean
        For index = 0 To text.Length - 1
            Dim current = text(index)
            If escaped Then
                escaped = False
            ElseIf quote = """"c AndAlso current = "\"c Then
                escaped = True
            ElseIf quote = Chr(0) Then
                If current = """"c OrElse current = "'"c Then
                    quote = current
                ElseIf current = "#"c Then
                    Return text.Substring(0, index)
                End If
            ElseIf current = quote Then
                quote = Chr(0)
            End If
        Next
        Return text
    End Function

    ''' <summary>
    ''' Returns the fallback when the key is absent or its value is Nothing, and throws for values
    ''' over 4096 characters.
    ''' </summary>
    Private Function TomlValue(ByVal section As TomlSection, ByVal name As String, Optional ByVal fallback As String = "") As String
        Dim value As String = Nothing
        If section.Values.TryGetValue(name, value) Then
            If value IsNot Nothing AndAlso value.Length > 4096 Then Throw New FormatException("TOML 字段超过读取上限。")
            Return If(value, fallback)
        End If
        Return fallback
    End Function

    ''' <summary>
    ''' Parses mods.toml or neoforge.mods.toml. Each [[mods]] section adds a declared identity, each
    ''' [dependencies.&lt;modId&gt;] section adds a dependency owned by one of those ids, and the
    ''' root modLoader key adds a loader dependency. A root clientSideOnly = true makes every
    ''' identity and dependency owner client-side.
    ''' </summary>
    Private Sub ParseForge(ByVal text As String, ByVal kind As String, ByVal archive As ZipArchive, ByVal item As EnvironmentMod, ByVal nested As Boolean, ByVal token As Threading.CancellationToken)
        Dim sections = ReadToml(text)
        Dim project = sections(0), mods = sections.Where(Function(section) section.Name = "mods").ToList()
        ' At least one mods table is required, or the metadata is unreadable.
        If mods.Count = 0 Then Throw New FormatException("Forge 元数据缺少 mods 表。")
        Dim projectSide = If(TomlValue(project, "clientSideOnly") = "true", "client", "unknown")
        Dim manifestVersion = ""
        Dim manifest = MetadataEntry(archive, "META-INF/MANIFEST.MF")
        If manifest IsNot Nothing Then
            ' Manifest continuation lines (a newline followed by a space) are joined first, so a
            ' wrapped Implementation-Version value is read whole.
            Dim match = Regex.Match(Utf8.GetString(EntryBytes(manifest, MetadataLimit, token)).Replace(ChrW(13) & ChrW(10) & " ", "").Replace(ChrW(10) & " ", ""), "(?im)^Implementation-Version:\s*([^\r\n]+)")
            If match.Success Then manifestVersion = match.Groups(1).Value.Trim()
        End If
        Dim modNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each section In mods
            token.ThrowIfCancellationRequested()
            ' A missing version key defaults to "1".
            Dim id = CleanId(TomlValue(section, "modId")), version = TomlValue(section, "version", "1")
            ' Unparsed versions and ${...} placeholders other than file.jarVersion become "",
            ' which preflight cannot compare; ${file.jarVersion} takes the manifest version,
            ' itself "" when absent.
            If section.Unsupported.Contains("version") Then version = ""
            If version = "${file.jarVersion}" Then version = manifestVersion
            If version.Contains("${") Then version = ""
            AddIdentity(item, id, version, TomlValue(section, "displayName", id), projectSide, nested, True) : modNames.Add(id)
            If section.Unsupported.Contains("version") OrElse section.Unsupported.Contains("modId") Then item.MetadataComplete = False
        Next
        For Each section In sections.Where(Function(value) value.Name.StartsWith("dependencies.", StringComparison.Ordinal))
            token.ThrowIfCancellationRequested()
            Dim owner = section.Name.Substring("dependencies.".Length)
            ' The owner must be one of this file's mod ids, ignoring case; dependencies for any
            ' other owner only mark the item incomplete.
            If Not modNames.Contains(owner) Then
                item.MetadataComplete = False : Continue For
            End If
            Dim dependencyId = CleanId(TomlValue(section, "modId"))
            ' A forge-format outer file that depends on neoforge is reclassified as NeoForge for
            ' the loader-mismatch check.
            If kind = "forge" AndAlso dependencyId = "neoforge" AndAlso Not nested Then
                item.MetadataKinds.Remove("forge") : If Not item.MetadataKinds.Contains("neoforge") Then item.MetadataKinds.Add("neoforge")
            End If
            Dim type = TomlValue(section, "type"), dependency As New EnvironmentDependency With {.Id = dependencyId, .OwnerId = owner, .OwnerSide = projectSide, .VersionRange = TomlValue(section, "versionRange", "*"), .Side = SideValue(TomlValue(section, "side", "BOTH"), "unknown"), .Syntax = "maven", .Soft = nested}
            ' NeoForge files, or any file with a type key, use type, defaulting to required;
            ' discouraged counts as incompatible and soft, and an unknown type is complex. Other
            ' files use the mandatory flag, and without it the dependency is complex.
            If kind = "neoforge" OrElse type <> "" Then
                If type = "" Then type = "required"
                dependency.Required = type = "required" : dependency.Incompatible = type = "incompatible" OrElse type = "discouraged" : dependency.Soft = dependency.Soft OrElse type = "discouraged"
                dependency.Complex = Not {"required", "optional", "incompatible", "discouraged"}.Contains(type)
            Else
                dependency.Required = TomlValue(section, "mandatory") = "true" : dependency.Complex = Not section.Values.ContainsKey("mandatory")
            End If
            ' Any of these keys with an unparsed value makes the dependency complex, so preflight
            ' does not guess.
            If section.Unsupported.Overlaps({"modId", "mandatory", "versionRange", "side", "type"}) Then dependency.Complex = True
            item.Dependencies.Add(dependency)
        Next
        ' javafml and lowcodefml give a javafml dependency on loaderVersion, matched in preflight
        ' against the Forge major version; any other loader name gives an always-complex
        ' dependency.
        Dim loader = TomlValue(project, "modLoader")
        If loader = "javafml" OrElse loader = "lowcodefml" Then
            Dim requirement = TomlValue(project, "loaderVersion")
            If requirement <> "" Then item.Dependencies.Add(New EnvironmentDependency With {.Id = "javafml", .VersionRange = requirement, .Required = True, .Syntax = "maven", .OwnerId = modNames.First(), .OwnerSide = projectSide, .Soft = nested})
        ElseIf loader <> "" Then
            item.Dependencies.Add(New EnvironmentDependency With {.Id = loader, .Required = True, .Complex = True, .OwnerId = modNames.First(), .OwnerSide = projectSide})
        End If
    End Sub

    ''' <summary>
    ''' Null manifest gives one warning. Otherwise the inspection findings are copied, a map from id
    ''' to providers is built from minecraft, java, the loaders and every non-server mod's ids,
    ''' duplicate direct ids are reported, and each dependency of each non-server mod is graded. The
    ''' result keeps one finding per code, mod id, message and range.
    ''' </summary>
    Public Function EnvironmentPreflight(ByVal manifest As GameEnvironmentManifest) As List(Of PreflightFinding)
        Dim findings As New List(Of PreflightFinding)
        If manifest Is Nothing Then
            findings.Add(Finding("warning", "environment_unknown", "无法读取当前模组环境。"))
            Return findings
        End If
        If manifest.InspectionFindings IsNot Nothing Then findings.AddRange(manifest.InspectionFindings.Where(Function(value) value IsNot Nothing))
        Dim mods = If(manifest.Mods, New List(Of EnvironmentMod)()).Where(Function(value) value IsNot Nothing).ToList()
        Dim loaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If manifest.Loaders IsNot Nothing Then
            For Each item In manifest.Loaders
                loaders(CanonicalLoader(item.Key)) = item.Value
            Next
        End If
        Dim provided As New Dictionary(Of String, List(Of ModProvider))(StringComparer.OrdinalIgnoreCase)
        ' Java is given an empty version, so any Java constraint comes out unknown and leads to
        ' the single java_pending note.
        AddProvider(provided, "minecraft", manifest.MinecraftVersion, Nothing, False) : AddProvider(provided, "java", "", Nothing, False)
        For Each loader In loaders
            AddProvider(provided, loader.Key, loader.Value, Nothing, False)
        Next
        ' Under Quilt without Fabric, fabricloader is provided with an unknown version, so its
        ' constraints become unknown rather than missing.
        If loaders.ContainsKey("fabric") Then AddProvider(provided, "fabricloader", loaders("fabric"), Nothing, False) Else If loaders.ContainsKey("quilt") Then AddProvider(provided, "fabricloader", "", Nothing, False)
        If loaders.ContainsKey("quilt") Then AddProvider(provided, "quilt_loader", loaders("quilt"), Nothing, False)
        ' Forge's version is cut to its major part, e.g. "47.2.0" gives "47", which a
        ' loaderVersion of "[47,)" matches; NeoForge provides javafml with an unknown version.
        If loaders.ContainsKey("forge") Then AddProvider(provided, "javafml", (If(loaders("forge"), "")).Split("."c)(0), Nothing, False) Else If loaders.ContainsKey("neoforge") Then AddProvider(provided, "javafml", "", Nothing, False)
        For Each item In mods
            ' Server-only mods neither provide ids nor have their dependencies checked.
            If item.Side = "server" Then Continue For
            ' Only declared ids and the primary id count as direct, so an id that is merely
            ' provided never causes a duplicate_mod error.
            Dim direct As New HashSet(Of String)(If(item.DeclaredIds, New List(Of String)()), StringComparer.OrdinalIgnoreCase)
            If Not String.IsNullOrWhiteSpace(item.Id) Then direct.Add(item.Id)
            Dim identities As New HashSet(Of String)(direct, StringComparer.OrdinalIgnoreCase)
            identities.UnionWith(If(item.ProvidedIds, New List(Of String)()))
            For Each id In identities
                Dim side = item.Side
                ' A per-id side overrides the mod's side, so a server-only provided id is left out
                ' while the mod's other ids stay.
                If item.ProvidedSides IsNot Nothing AndAlso item.ProvidedSides.ContainsKey(id) Then side = item.ProvidedSides(id)
                If side = "server" Then Continue For
                ' Only the primary id starts from item.Version; other ids start unknown unless
                ' ProvidedVersions has an entry.
                Dim version = If(id.Equals(item.Id, StringComparison.OrdinalIgnoreCase), item.Version, "")
                If item.ProvidedVersions IsNot Nothing AndAlso item.ProvidedVersions.ContainsKey(id) Then version = item.ProvidedVersions(id)
                AddProvider(provided, id, version, item, direct.Contains(id))
            Next
        Next
        For Each duplicate In provided
            ' Duplicates are counted by distinct file paths among direct providers, e.g. the same
            ' id declared in a.jar and sub/b.jar gives one error naming both.
            Dim names = duplicate.Value.Where(Function(value) value.Direct AndAlso value.Item IsNot Nothing).Select(Function(value) value.Item.RelativePath).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If names.Count > 1 Then findings.Add(Finding("error", "duplicate_mod", "重复模组 ID " & duplicate.Key & "：" & String.Join("、", names), duplicate.Key))
        Next

        ' Any incomplete mod, unresolved nested JAR or discovery-scope warning lowers
        ' missing-dependency errors to warnings, because the full set of installed ids is
        ' uncertain.
        Dim scopeUnknown = mods.Any(Function(value) Not value.MetadataComplete OrElse value.HasUnresolvedNestedMods) OrElse findings.Any(Function(value) value.Code = "discovery_scope_unknown")
        Dim overridesPresent = findings.Any(Function(value) value.Code = "dependency_overrides_present")
        ' When a connector id is present, loader mismatches and missing dependencies are reported
        ' as warnings instead of errors.
        Dim secondLoader = provided.ContainsKey("connector") OrElse provided.ContainsKey("sinytra_connector")
        For Each item In mods
            If item.Side = "server" Then
                findings.Add(Finding("info", "server_only", item.Name & " 仅用于独立服务端，本次客户端检查跳过其依赖。", item.Id))
                Continue For
            End If
            Dim declaredLoaders = If(item.MetadataKinds, New List(Of String)())
            ' A mismatch needs a non-empty kind list with no installed loader, where a Fabric mod
            ' counts as matched under Quilt; a Forge mod under NeoForge is only a warning.
            If declaredLoaders.Count > 0 AndAlso Not declaredLoaders.Any(Function(kind) loaders.ContainsKey(kind) OrElse kind = "fabric" AndAlso loaders.ContainsKey("quilt")) Then
                findings.Add(Finding(If(secondLoader OrElse (declaredLoaders.Contains("forge") AndAlso loaders.ContainsKey("neoforge")), "warning", "error"), "loader_mismatch", item.Name & " 声明的加载器为 " & String.Join("/", declaredLoaders) & "，与当前环境不匹配。", item.Id))
            End If
            For Each dependency In If(item.Dependencies, New List(Of EnvironmentDependency)())
                ' Dependencies limited to the server side, or owned by a server-side mod, are
                ' skipped in this client check.
                If dependency Is Nothing OrElse dependency.Side = "server" OrElse dependency.OwnerSide = "server" Then Continue For
                Dim depender = If(String.IsNullOrWhiteSpace(dependency.OwnerId), item.Id, dependency.OwnerId)
                ' Complex or id-less dependencies are only flagged, never version-checked.
                If dependency.Complex OrElse String.IsNullOrWhiteSpace(dependency.Id) Then
                    findings.Add(Finding("warning", "constraint_unknown", depender & " 包含条件或组合依赖，需由加载器最终判断。", depender, dependency.VersionRange))
                    Continue For
                End If
                Dim providers As List(Of ModProvider) = Nothing
                If Not provided.TryGetValue(dependency.Id, providers) Then
                    ' Only required dependencies are reported when missing; an optional one that
                    ' is absent produces nothing.
                    If dependency.Required Then findings.Add(Finding(If(dependency.Soft OrElse scopeUnknown OrElse secondLoader OrElse overridesPresent, "warning", "error"), "dependency_missing", depender & " 需要 " & dependency.Id & " " & dependency.VersionRange & "，当前未识别到该依赖。", depender, dependency.VersionRange))
                    Continue For
                End If
                ' Each provider is graded separately, e.g. ">=2" against providers "1.0" and ""
                ' gives False and Nothing: nothing matched, one unknown, so the result is a
                ' constraint_unknown warning.
                Dim matches = providers.Select(Function(candidate) EnvironmentVersionMatches(candidate.Version, dependency.VersionRange, dependency.Syntax)).ToList()
                Dim anyMatched = matches.Any(Function(value) value.HasValue AndAlso value.Value)
                Dim anyUnknown = matches.Any(Function(value) Not value.HasValue)
                ' For conflicts, a single matching provider is enough; scopeUnknown does not
                ' soften this, only soft dependencies and override files do.
                If dependency.Incompatible Then
                    If anyMatched Then
                        findings.Add(Finding(If(dependency.Soft OrElse overridesPresent, "warning", "error"), "dependency_incompatible", depender & " 与 " & dependency.Id & " " & dependency.VersionRange & " 不兼容。", depender, dependency.VersionRange))
                    ElseIf anyUnknown Then
                        findings.Add(Finding("warning", "constraint_unknown", depender & " 对 " & dependency.Id & " 的冲突版本约束无法确定。", depender, dependency.VersionRange))
                    End If
                ElseIf Not anyMatched Then
                    If anyUnknown Then
                        If dependency.Id = "java" Then
                            ' Only the first Java requirement adds java_pending; later ones are
                            ' dropped here.
                            If Not findings.Any(Function(value) value.Code = "java_pending") Then findings.Add(Finding("info", "java_pending", "Java 尚未选定；模组的 Java 要求需结合启动阶段实际选择的版本核对。", depender, dependency.VersionRange))
                        Else
                            findings.Add(Finding("warning", "constraint_unknown", depender & " 需要 " & dependency.Id & " " & dependency.VersionRange & "，当前无法可靠核对版本。", depender, dependency.VersionRange))
                        End If
                    Else
                        findings.Add(Finding(If(dependency.Soft OrElse overridesPresent, "warning", "error"), "dependency_version", depender & " 需要 " & dependency.Id & " " & dependency.VersionRange & "，已安装版本不符合声明。", depender, dependency.VersionRange))
                    End If
                End If
            Next
        Next
        ' Findings with the same code, mod id, message and range collapse to the first one,
        ' keeping their order.
        Return findings.GroupBy(Function(value) value.Code & "|" & value.ModId & "|" & value.Message & "|" & value.RequiredRange).Select(Function(group) group.First()).ToList()
    End Function

    ''' <summary>
    ''' Blank ids are ignored; the dictionary's case-insensitive comparer puts "MyMod" and "mymod"
    ''' in one list.
    ''' </summary>
    Private Sub AddProvider(ByVal known As Dictionary(Of String, List(Of ModProvider)), ByVal id As String, ByVal version As String, ByVal item As EnvironmentMod, ByVal direct As Boolean)
        If String.IsNullOrWhiteSpace(id) Then Return
        Dim list As List(Of ModProvider) = Nothing
        If Not known.TryGetValue(id, list) Then list = New List(Of ModProvider) : known.Add(id, list)
        list.Add(New ModProvider With {.Version = version, .Item = item, .Direct = direct})
    End Sub

    ''' <summary>
    ''' Item is Nothing for built-in providers such as minecraft, java and loaders; Direct marks an
    ''' id the file itself declared.
    ''' </summary>
    Private Class ModProvider
        Public Version As String
        Public Item As EnvironmentMod
        Public Direct As Boolean
    End Class

    Private Function Finding(ByVal severity As String, ByVal code As String, ByVal message As String, Optional ByVal id As String = "", Optional ByVal range As String = "") As PreflightFinding
        Return New PreflightFinding With {.Severity = severity, .Code = code, .Message = message, .ModId = id, .RequiredRange = range}
    End Function

    ''' <summary>
    ''' True means the version satisfies the range, False means it does not, and Nothing means it
    ''' cannot be told. An empty or "*" range always matches, even when the version is unknown.
    ''' Maven syntax goes to MavenMatches; Fabric and Quilt accept JSON ranges, "||" alternatives
    ''' (any of) and space-separated terms (all of), while any other syntax is unknown.
    ''' </summary>
    Public Function EnvironmentVersionMatches(ByVal version As String, ByVal range As String, ByVal syntax As String) As Boolean?
        range = If(range, "").Trim()
        If range = "" OrElse range = "*" Then Return True
        If String.IsNullOrWhiteSpace(version) OrElse version.Contains("${") OrElse range.Length > 4096 Then Return Nothing
        If syntax = "maven" Then Return MavenMatches(version, range)
        If syntax <> "fabric" AndAlso syntax <> "quilt" Then Return Nothing
        If range.StartsWith("[", StringComparison.Ordinal) OrElse range.StartsWith("{", StringComparison.Ordinal) Then
            Try
                Return JsonRangeMatches(version, JToken.Parse(range), syntax, 0)
            Catch ex As JsonException
                Return Nothing
            End Try
        End If
        ' E.g. ">=1.0 <2.0 || 3.x" gives two alternatives, each graded by a recursive call.
        Dim alternatives = range.Split({"||"}, StringSplitOptions.None)
        If alternatives.Length > 1 Then Return MergeMatches(alternatives.Select(Function(value) EnvironmentVersionMatches(version, value, syntax)), False)
        ' Spaces after an operator are removed so ">= 1.2" becomes one term ">=1.2" before
        ' splitting on whitespace.
        Dim terms = Regex.Replace(range, "([<>=~^]+)\s+", "$1")
        Return MergeMatches(Regex.Split(terms, "\s+").Select(Function(value) SemanticTermMatches(version, value, syntax)), True)
    End Function

    ''' <summary>
    ''' A string is graded as a range, an array means any element matches, and for Quilt an object
    ''' with a single any or all key applies that rule to its array; other shapes and depth over 8
    ''' are unknown.
    ''' </summary>
    Private Function JsonRangeMatches(ByVal version As String, ByVal value As JToken, ByVal syntax As String, ByVal depth As Integer) As Boolean?
        If depth > 8 Then Return Nothing
        If value.Type = JTokenType.String Then Return EnvironmentVersionMatches(version, value.ToString(), syntax)
        If value.Type = JTokenType.Array Then Return MergeMatches(value.Select(Function(child) JsonRangeMatches(version, child, syntax, depth + 1)), False)
        If value.Type = JTokenType.Object AndAlso syntax = "quilt" Then
            Dim obj = CType(value, JObject)
            If obj.Properties().Count <> 1 Then Return Nothing
            Dim rule = obj.Properties().First()
            If (rule.Name = "any" OrElse rule.Name = "all") AndAlso rule.Value.Type = JTokenType.Array Then Return MergeMatches(rule.Value.Select(Function(child) JsonRangeMatches(version, child, syntax, depth + 1)), rule.Name = "all")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Three-valued fold: all = True is AND, False is OR. A deciding value (False for AND, True for
    ''' OR) returns at once even after unknowns; otherwise an unknown or an empty input gives
    ''' Nothing. E.g. AND of True and Nothing gives Nothing, AND of Nothing and False gives False.
    ''' </summary>
    Private Function MergeMatches(ByVal values As IEnumerable(Of Boolean?), ByVal all As Boolean) As Boolean?
        Dim anyUnknown = False, anyValue = False
        For Each value In values
            anyValue = True
            If Not value.HasValue Then
                anyUnknown = True
            ElseIf value.Value <> all Then
                Return Not all
            End If
        Next
        If Not anyValue OrElse anyUnknown Then Return Nothing
        Return all
    End Function

    ''' <summary>
    ''' Drops text after "+" and requires 1 to 8 dot-separated digit groups, each at most
    ''' Integer.MaxValue; e.g. "1.20.1+build.3" gives [1,20,1], while "1.20-pre1" gives Nothing.
    ''' </summary>
    Private Function NumericVersion(ByVal value As String) As Long()
        value = If(value, "").Split("+"c)(0)
        If Not Regex.IsMatch(value, "^\d+(?:\.\d+){0,7}$", RegexOptions.CultureInvariant) Then Return Nothing
        Dim result As New List(Of Long)
        For Each part In value.Split("."c)
            Dim number As Long
            If Not Long.TryParse(part, number) OrElse number > Integer.MaxValue Then Return Nothing
            result.Add(number)
        Next
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Missing parts count as 0, so [1,20] equals [1,20,0].
    ''' </summary>
    Private Function CompareNumeric(ByVal left() As Long, ByVal right() As Long) As Integer
        For index = 0 To Math.Max(left.Length, right.Length) - 1
            Dim a = If(index < left.Length, left(index), 0L), b = If(index < right.Length, right(index), 0L)
            If a <> b Then Return a.CompareTo(b)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Grades one term: an optional operator and a target. A bare wildcard matches only with no
    ''' operator or "=". Targets like 1.20.x are prefix matches. With no operator Quilt uses caret
    ''' and Fabric uses equality. Non-numeric versions are compared as exact strings only under "=".
    ''' </summary>
    Private Function SemanticTermMatches(ByVal version As String, ByVal term As String, ByVal syntax As String) As Boolean?
        Dim match = Regex.Match(term, "^(>=|<=|>|<|=|~|\^)?(.+)$", RegexOptions.CultureInvariant)
        If Not match.Success Then Return Nothing
        Dim operators = match.Groups(1).Value, target = match.Groups(2).Value
        If target = "*" OrElse target = "x" OrElse target = "X" Then Return If(operators = "" OrElse operators = "=", CType(True, Boolean?), CType(Nothing, Boolean?))
        Dim left = NumericVersion(version)
        ' E.g. version "1.20.4" against "1.20.x" compares the prefix [1,20] and matches; missing
        ' version parts count as 0, so "1" matches "1.0.x".
        If Regex.IsMatch(target, "^\d+(?:\.\d+)*\.[xX*]$", RegexOptions.CultureInvariant) Then
            If left Is Nothing OrElse (operators <> "" AndAlso operators <> "=") Then Return Nothing
            Dim prefix = NumericVersion(target.Substring(0, target.Length - 2))
            If prefix Is Nothing Then Return Nothing
            For index = 0 To prefix.Length - 1
                If (If(index < left.Length, left(index), 0L)) <> prefix(index) Then Return False
            Next
            Return True
        End If
        If operators = "" Then operators = If(syntax = "quilt", "^", "=")
        Dim right = NumericVersion(target)
        If right Is Nothing OrElse left Is Nothing Then
            If operators = "=" AndAlso Not version.Contains("${") AndAlso Not target.Contains("${") Then Return String.Equals(version, target, StringComparison.Ordinal)
            Return Nothing
        End If
        Dim compare = CompareNumeric(left, right)
        Select Case operators
            Case "="
                Return compare = 0
            Case ">"
                Return compare > 0
            Case ">="
                Return compare >= 0
            Case "<"
                Return compare < 0
            Case "<="
                Return compare <= 0
            ' Tilde raises the second part (or the only one) and caret the first non-zero part
            ' (the last if all are zero), zeroing the rest: "~1.2.3" allows [1.2.3, 1.3.0),
            ' "^0.4.1" allows up to 0.5.0, "^0.0.3" up to 0.0.4.
            Case "~", "^"
                Dim upper = CType(right.Clone(), Long())
                Dim index = If(upper.Length > 1, 1, 0)
                If operators = "^" Then
                    index = 0
                    Do While index < upper.Length - 1 AndAlso upper(index) = 0
                        index += 1
                    Loop
                End If
                upper(index) += 1
                For position = index + 1 To upper.Length - 1
                    upper(position) = 0
                Next
                Return compare >= 0 AndAlso CompareNumeric(left, upper) < 0
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Maven ranges are one or more bracket groups joined by commas, matching if any group matches;
    ''' an exact [v] or an interval like [1,2). Any other text outside the groups, including a bare
    ''' "1.0", makes the result unknown.
    ''' </summary>
    Private Function MavenMatches(ByVal version As String, ByVal range As String) As Boolean?
        Dim left = NumericVersion(version), matches = Regex.Matches(range, "[\[(][^\[\]()]*[\])]", RegexOptions.CultureInvariant)
        If matches.Count = 0 OrElse Regex.Replace(Regex.Replace(range, "[\[(][^\[\]()]*[\])]", ""), "[,\s]", "") <> "" Then Return Nothing
        Dim groups As New List(Of Boolean?), index = 0
        For Each bracket As Match In matches
            ' Text before the first group must be empty and text between groups a single comma, so
            ' "[1,2),[3,4)" is accepted.
            If range.Substring(index, bracket.Index - index).Trim() <> If(index = 0, "", ",") Then Return Nothing
            index = bracket.Index + bracket.Length
            Dim raw = bracket.Value, body = raw.Substring(1, raw.Length - 2).Trim()
            If Not body.Contains(",") Then
                ' A single value in round brackets, such as "(1)", is unknown.
                If raw(0) <> "["c OrElse raw(raw.Length - 1) <> "]"c Then
                    groups.Add(Nothing) : Continue For
                End If
                Dim exact = NumericVersion(body)
                ' Numeric exact values compare by parts, so "1.0" equals "[1]"; otherwise only an
                ' identical string counts, and anything else is unknown.
                groups.Add(If(left Is Nothing OrElse exact Is Nothing, If(version = body, CType(True, Boolean?), CType(Nothing, Boolean?)), CType(CompareNumeric(left, exact) = 0, Boolean?)))
                Continue For
            End If
            Dim bounds = body.Split(","c)
            ' An interval needs exactly two bounds and a numeric installed version.
            If bounds.Length <> 2 OrElse left Is Nothing Then
                groups.Add(Nothing) : Continue For
            End If
            Dim values As New List(Of Boolean?)
            For bound = 0 To 1
                Dim text = bounds(bound).Trim()
                If text = "" Then Continue For
                Dim other = NumericVersion(text)
                If other Is Nothing Then
                    values.Add(Nothing)
                Else
                    Dim compare = CompareNumeric(left, other)
                    ' "[" makes the lower bound inclusive and "]" the upper; an empty bound is
                    ' open. E.g. "[47,)" for version "47": lower compare 0 with "[" is True, the
                    ' upper is skipped, so the group is True.
                    values.Add(If(bound = 0, compare > 0 OrElse compare = 0 AndAlso raw(0) = "["c, compare < 0 OrElse compare = 0 AndAlso raw(raw.Length - 1) = "]"c))
                End If
            Next
            ' An interval with both bounds empty, such as "(,)", matches any numeric version.
            groups.Add(If(values.Count = 0, CType(True, Boolean?), MergeMatches(values, True)))
        Next
        Return MergeMatches(groups, False)
    End Function

End Module
