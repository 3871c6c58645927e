' Builds an ordered set of resource sources for schematic display from the base client JAR, the
' enabled mod JARs and the enabled resource packs, where later sources override earlier ones. Path
' helpers check every disk segment and refuse reparse points and device-namespace prefixes. After
' a file is opened, its handle's final path is compared with the requested path. Reads use
' explicit byte limits and check cancellation, and JSON parsing caps nesting depth and refuses
' duplicate keys and trailing content. A failed source of the listed exception kinds becomes a
' warning on the returned set, while cancellation and other errors propagate and dispose what was
' loaded.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32.SafeHandles
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModSchematicResources

    ''' <summary>
    ''' These prefixes serve two purposes: they reject device-namespace input paths, and they strip
    ''' the namespace from the path that GetFinalPathNameByHandle returns.
    ''' </summary>
    Private Const UncPrefix As String = "\\"
    Private Const DeviceNamespacePrefix As String = "\\?\"
    Private Const DeviceUncPrefix As String = "\\?\UNC\"

    ''' <summary>
    ''' Segments may contain only lowercase ASCII letters, digits, underscore, dot and hyphen. \A
    ''' and \z anchor the whole segment, so a trailing newline cannot match.
    ''' </summary>
    Private ReadOnly SafeSegment As New Regex("\A[a-z0-9_.-]+\z", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Matches Windows reserved device names case-insensitively, with or without an extension,
    ''' including the superscript-digit COM and LPT forms; for example nul.txt and com1 match.
    ''' </summary>
    Private ReadOnly UnsafeWindowsName As New Regex("\A(CON|PRN|AUX|NUL|CONIN\$|CONOUT\$|COM[1-9¹²³]|LPT[1-9¹²³])(?:\.|\z)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Throws DecoderFallbackException on malformed bytes instead of silently substituting
    ''' characters.
    ''' </summary>
    Private ReadOnly StrictUtf8 As New UTF8Encoding(False, True)

    ''' <summary>
    ''' Returns the path that an open handle really refers to. Flags 0 requests the normalized
    ''' DOS-style name, and a return of 0 means failure.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function GetFinalPathNameByHandle(handle As SafeFileHandle, result As StringBuilder, size As UInteger, flags As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' 按传入顺序加载资源来源，后加载的来源覆盖先前来源。
    ''' </summary>
    Public Function SchematicResourcesFromPaths(paths As IEnumerable(Of String), Optional token As CancellationToken = Nothing) As SchematicResourceSet
        If paths Is Nothing Then Throw New ArgumentNullException(NameOf(paths))
        ' These budgets are shared by all sources, and each new source is compared against what
        ' remains.
        Const maxTotalEntries As Integer = 500000
        Const maxIndexBytes As Long = 64L * 1024 * 1024
        Dim result As New SchematicResourceSet()
        Dim namespaces As New HashSet(Of String)(StringComparer.Ordinal)
        Dim totalEntries As Integer
        Dim totalIndexBytes As Long
        Dim sourceCount As Integer

        Try
            For Each path As String In paths
                token.ThrowIfCancellationRequested()
                sourceCount += 1
                ' The 513th path ends the loop with a warning, and any later paths are never
                ' enumerated.
                If sourceCount > 512 Then
                    result.Warn("资源来源超过 512 个，后续来源未加载。")
                    Exit For
                End If
                ' source stays non-Nothing until ownership passes to result, so the Finally
                ' disposes it on any failure, including exceptions that the filter lets through.
                Dim source As SchematicResourceSource = Nothing
                Try
                    source = New SchematicResourceSource(path, token)
                    ' Comparing against the remaining budget avoids overflow in the sum. For
                    ' example, with 499000 entries loaded, a source of 2000 fails because 2000 >
                    ' 1000.
                    If source.EntryCount > maxTotalEntries - totalEntries Then Throw New InvalidDataException("资源总目录项超过 500000 个。")
                    If source.IndexCost > maxIndexBytes - totalIndexBytes Then Throw New InvalidDataException("资源索引超过 64 MiB 内存预算。")
                    ' Metadata is checked before the budgets are charged, so a source rejected for
                    ' a bad pack.mcmeta consumes no budget.
                    CheckPackMetadata(source, result, token)
                    totalEntries += source.EntryCount
                    totalIndexBytes += source.IndexCost
                    ' At most eight overlapping namespaces are named per source, which keeps the
                    ' warning short.
                    Dim overlapping = source.Namespaces.Where(Function(name) namespaces.Contains(name)).Take(8).ToArray
                    If overlapping.Length > 0 Then result.Warn($"{source.Description} 覆盖已有命名空间：{String.Join(", ", overlapping)}；按来源列表后者优先。")
                    namespaces.UnionWith(source.Namespaces)
                    For Each warning As String In source.Warnings
                        result.Warn($"{source.Description}：{warning}")
                    Next
                    result.Add(source)
                    ' Clearing the local hands the source to the set, so the Finally does not
                    ' dispose it.
                    source = Nothing
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is JsonException
                    result.Warn($"未加载资源来源 {If(path, "(空)")}：{ex.Message}")
                Finally
                    source?.Dispose()
                End Try
            Next
            If result.SourceDescriptions.Count = 0 Then result.Warn("没有可用的本地游戏资源；需要先安装相应 Minecraft 客户端。")
            Return result
        Catch
            result.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 为指定实例创建资源集合：基础版本客户端、本地库、已启用模组和已启用资源包。
    ''' </summary>
    Public Function SchematicResourcesForInstance(instance As McInstance, Optional token As CancellationToken = Nothing) As SchematicResourceSet
        If instance Is Nothing Then Throw New ArgumentNullException(NameOf(instance))
        token.ThrowIfCancellationRequested()
        Dim paths As New List(Of String)
        Dim warnings As New List(Of String)
        Dim clientJarPath As String = Nothing
        Try
            ' If resolution fails, the error becomes a warning and clientJarPath stays Nothing, so
            ' no client source is added.
            clientJarPath = SchematicResolveClientJar(instance.PathVersion, token)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is DecoderFallbackException OrElse TypeOf ex Is UnauthorizedAccessException
            warnings.Add($"无法解析原版资源继承链：{ex.Message}")
        End Try
        ' When the resolved JAR is not on disk, the last entry from McLibListGet is used as a
        ' fallback without a further existence check here.
        If clientJarPath IsNot Nothing AndAlso Not File.Exists(clientJarPath) Then
            Try
                Dim clientLibrary = McLibListGet(instance, True).LastOrDefault
                If clientLibrary IsNot Nothing Then clientJarPath = clientLibrary.LocalPath
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                warnings.Add($"无法定位本地客户端 JAR：{ex.Message}")
            End Try
        End If
        If clientJarPath IsNot Nothing Then paths.Add(clientJarPath)

        Dim root = ResourceFullPath(instance.PathIndie)
        Try
            Dim environment = ModPreflight.EnvironmentInspectInstance(instance, False, token)
            ' Mods are ordered by relative path, ignoring case, so for a shared namespace the
            ' later name in that order wins.
            For Each modEntry In environment.Mods.OrderBy(Function(value) value.RelativePath, StringComparer.OrdinalIgnoreCase)
                ' Relative paths use forward slashes, which are converted to the platform
                ' separator before joining under mods.
                paths.Add(Path.Combine(root, "mods", modEntry.RelativePath.Replace("/"c, Path.DirectorySeparatorChar)))
            Next
            If environment.Mods.Count > 0 Then warnings.Add("模组仅加载启用 JAR 内的静态 assets，按文件名排列；动态模型、嵌套模组、内置可选包和加载器实际资源顺序可能不同。")
            For Each item In environment.InspectionFindings.Where(Function(candidate) candidate.Code = "discovery_scope_unknown")
                warnings.Add(item.Message)
            Next
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            warnings.Add($"无法完整读取启用模组资源：{ex.Message}")
        End Try
        ' Packs are appended last, so they override the mods and the client JAR.
        paths.AddRange(SchematicEnabledResourcePacks(root, warnings, token))
        Dim sourceResult = SchematicResourcesFromPaths(paths, token)
        ' Warnings gathered here are added after the warnings produced during loading.
        For Each warning In warnings
            sourceResult.Warn(warning)
        Next
        Return sourceResult
    End Function

    ''' <summary>
    ''' 解析版本目录中的基础客户端 JAR，仅处理同一版本根目录内的 inheritsFrom。
    ''' </summary>
    Public Function SchematicResolveClientJar(versionDirectory As String, Optional token As CancellationToken = Nothing) As String
        Dim directory = ResourceFullPath(versionDirectory)
        ' Inherited versions are looked up as sibling folders inside the same versions directory.
        Dim versionsDirectory = Path.GetDirectoryName(directory)
        Dim visited As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The walk is capped at 32 steps, and a cycle is caught earlier by the case-insensitive
        ' visited set.
        For depth = 0 To 31
            token.ThrowIfCancellationRequested()
            If Not visited.Add(directory) Then Throw New InvalidDataException("版本资源继承出现循环。")
            Dim name = Path.GetFileName(directory)
            ValidateDiskSegment(name)
            ' Each version folder must hold a JSON file named after the folder itself.
            Dim jsonPath = Path.Combine(directory, name & ".json")
            ResourceAssertRegular(jsonPath)
            Dim versionJson = ReadJsonFile(jsonPath, token)
            Dim jarName As String = Nothing
            ' A jar field takes precedence over inheritsFrom.
            If versionJson("jar") IsNot Nothing Then
                If versionJson("jar").Type <> JTokenType.String Then Throw New InvalidDataException("版本 jar 引用不是字符串。")
                jarName = versionJson("jar").Value(Of String)
            ElseIf versionJson("inheritsFrom") IsNot Nothing Then
                If versionJson("inheritsFrom").Type <> JTokenType.String Then Throw New InvalidDataException("版本继承引用不是字符串。")
                jarName = versionJson("inheritsFrom").Value(Of String)
            End If
            ' If neither field is present, or jar names the folder itself, that folder's own JAR
            ' is returned. For example, B with inheritsFrom A moves on to versions\A, and A with
            ' no fields returns A\A.jar.
            If String.IsNullOrEmpty(jarName) OrElse (versionJson("jar") IsNot Nothing AndAlso String.Equals(jarName, name, StringComparison.OrdinalIgnoreCase)) Then
                Return Path.Combine(directory, name & ".jar")
            End If
            ' Validating the name as a single segment keeps the next folder directly inside
            ' versionsDirectory.
            ValidateDiskSegment(jarName)
            directory = ResourceFullPath(Path.Combine(versionsDirectory, jarName))
        Next
        Throw New InvalidDataException("版本资源继承超过 32 层。")
    End Function

    ''' <summary>
    ''' 从 options.txt 读取已启用资源包，返回目录或 ZIP 文件；不直接访问已启用的 Mod。
    ''' </summary>
    Public Function SchematicEnabledResourcePacks(root As String, warnings As List(Of String), Optional token As CancellationToken = Nothing) As List(Of String)
        If warnings Is Nothing Then Throw New ArgumentNullException(NameOf(warnings))
        root = ResourceFullPath(root)
        Dim result As New List(Of String)
        Dim optionsPath = Path.Combine(root, "options.txt")
        ' This check sits outside the Try, so a linked options.txt throws to the caller instead of
        ' becoming a warning.
        ResourceAssertRegular(optionsPath)
        If Not File.Exists(optionsPath) Then Return result
        Try
            Dim content As String
            Using stream As New FileStream(optionsPath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' The real location of the handle is confirmed before any bytes are read.
                ResourceVerifyFileLocation(stream, optionsPath)
                ' Files over 1 MiB or with invalid UTF-8 fail and produce a single warning.
                content = StrictUtf8.GetString(ResourceReadBounded(stream, stream.Length, 1024 * 1024, token))
            End Using
            Dim lines = content.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            ' Exactly one resourcePacks line is accepted. None means no packs, and two or more are
            ' treated as invalid.
            Dim resourcePackLines = lines.Where(Function(line) line.StartsWith("resourcePacks:", StringComparison.Ordinal)).ToArray
            If resourcePackLines.Length = 0 Then Return result
            If resourcePackLines.Length <> 1 Then Throw New InvalidDataException("options.txt 包含重复资源包设置。")
            ' For example, resourcePacks:["vanilla","file/A.zip"] yields only resourcepacks\A.zip,
            ' because vanilla is skipped and the file/ prefix is removed.
            Dim packs = TryCast(ParseJson(resourcePackLines(0).Substring("resourcePacks:".Length)), JArray)
            If packs Is Nothing OrElse packs.Count > 256 Then Throw New InvalidDataException("启用资源包列表无效或过长。")
            Dim resourcePackDirectory = Path.Combine(root, "resourcepacks")
            ' A reparse point on the resourcepacks folder drops every pack with one warning.
            ResourceAssertRegular(resourcePackDirectory)
            For Each value As JToken In packs
                token.ThrowIfCancellationRequested()
                If value.Type <> JTokenType.String Then Throw New InvalidDataException("资源包名称不是字符串。")
                Dim packName = value.Value(Of String)
                If packName = "vanilla" Then Continue For
                If packName.StartsWith("file/", StringComparison.Ordinal) Then packName = packName.Substring("file/".Length)
                ' A failure for one pack is warned and skipped, so the rest of the list still
                ' loads.
                Try
                    ValidateDiskSegment(packName)
                    Dim packPath = Path.Combine(resourcePackDirectory, packName)
                    ResourceAssertRegular(packPath)
                    ' Names that resolve to neither a file nor a folder are warned about and left
                    ' out.
                    If Not File.Exists(packPath) AndAlso Not Directory.Exists(packPath) Then
                        warnings.Add($"启用的资源包不存在或属于未支持的内置包：{packName}")
                    Else
                        result.Add(packPath)
                    End If
                Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    warnings.Add($"未加载启用资源包 {packName}：{ex.Message}")
                End Try
            Next
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is DecoderFallbackException OrElse TypeOf ex Is UnauthorizedAccessException
            warnings.Add($"无法解析已启用资源包：{ex.Message}")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads pack.mcmeta from the source, up to 1 MiB, and skips the check when Read returns
    ''' Nothing. Parse errors propagate, so the caller skips the whole source. The overlays and
    ''' filter keys are only reported, never applied.
    ''' </summary>
    Private Sub CheckPackMetadata(source As SchematicResourceSource, result As SchematicResourceSet, token As CancellationToken)
        Dim metadata = source.Read("pack.mcmeta", 1024 * 1024, token)
        If metadata Is Nothing Then Return
        Dim root = TryCast(ParseJson(StrictUtf8.GetString(metadata)), JObject)
        If root Is Nothing Then Throw New InvalidDataException("pack.mcmeta 必须是对象。")
        If root("overlays") IsNot Nothing Then result.Warn($"{source.Description} 含 overlays 规则，目前未按游戏版本应用覆盖层。")
        If root("filter") IsNot Nothing Then result.Warn($"{source.Description} 含 filter 规则，目前未应用跨资源包过滤，部分显示可能不准确。")
    End Sub

    ''' <summary>
    ''' Opens the file, confirms its location, and reads at most 1 MiB, requiring the top-level JSON
    ''' value to be an object.
    ''' </summary>
    Private Function ReadJsonFile(pathValue As String, token As CancellationToken) As JObject
        Using stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read)
            ResourceVerifyFileLocation(stream, pathValue)
            Dim result = TryCast(ParseJson(StrictUtf8.GetString(ResourceReadBounded(stream, stream.Length, 1024 * 1024, token))), JObject)
            If result Is Nothing Then Throw New InvalidDataException("版本 JSON 不是对象。")
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Dates are left as strings. Any token after the first value, such as a second object, is
    ''' refused.
    ''' </summary>
    Private Function ParseJson(value As String) As JToken
        Using reader As New JsonTextReader(New StringReader(value)) With {.MaxDepth = 32, .DateParseHandling = DateParseHandling.None}
            Dim parsed = JToken.Load(reader, New JsonLoadSettings With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
            If reader.Read() Then Throw New InvalidDataException("JSON 后包含多余内容。")
            Return parsed
        End Using
    End Function

    ''' <summary>
    ''' Reads exactly expected bytes in chunks of up to 64 KiB, then requires end of stream. For
    ''' example, with expected 100 and a 101-byte stream, the final ReadByte returns data and
    ''' throws. Refusing values above limit before allocating also keeps CInt in range. An expected
    ''' value of 0 returns an empty array.
    ''' </summary>
    Friend Function ResourceReadBounded(input As Stream, expected As Long, limit As Integer, token As CancellationToken) As Byte()
        If expected < 0 OrElse expected > limit Then Throw New InvalidDataException("资源超过读取大小限制。")
        Dim result = New Byte(CInt(expected) - 1) {}
        Dim position As Integer
        While position < result.Length
            token.ThrowIfCancellationRequested()
            Dim read = input.Read(result, position, Math.Min(65536, result.Length - position))
            If read = 0 Then Throw New InvalidDataException("资源数据被截断。")
            position += read
        End While
        token.ThrowIfCancellationRequested()
        If input.ReadByte() <> -1 Then Throw New InvalidDataException("资源数据超过声明的大小。")
        Return result
    End Function

    ''' <summary>
    ''' Requires an assets/ path of at most 512 characters with at least three segments. SafeSegment
    ''' alone would accept . and .., so those are refused explicitly.
    ''' </summary>
    Friend Sub ValidateResourcePath(value As String)
        If value Is Nothing OrElse value.Length > 512 OrElse Not value.StartsWith("assets/", StringComparison.Ordinal) Then Throw New InvalidDataException("资源路径必须位于 assets 命名空间内。")
        Dim segments = value.Split("/"c)
        If segments.Length < 3 Then Throw New InvalidDataException("资源路径缺少命名空间或文件名。")
        For index = 0 To segments.Length - 1
            Dim segment = segments(index)
            ' The only exception to SafeSegment is a final zh_CN.lang directly under lang, whose
            ' uppercase letters it would refuse; that segment still goes through
            ' ValidateDiskSegment.
            Dim allowedLocalePath = index = segments.Length - 1 AndAlso segments.Length >= 4 AndAlso segments(index - 1) = "lang" AndAlso segment = "zh_CN.lang"
            If segment = "." OrElse segment = ".." OrElse (Not allowedLocalePath AndAlso Not SafeSegment.IsMatch(segment)) Then Throw New InvalidDataException("资源路径包含无效字符或越界片段。")
            ValidateDiskSegment(segment)
        Next
    End Sub

    ''' <summary>
    ''' Entry names must be relative, forward-slash only, free of colons and NUL, and at most 1024
    ''' characters.
    ''' </summary>
    Friend Sub ValidateArchivePath(value As String)
        If String.IsNullOrEmpty(value) OrElse value.Length > 1024 OrElse value.Contains("\") OrElse value.StartsWith("/", StringComparison.Ordinal) OrElse value.Contains(":") OrElse value.IndexOf(ChrW(0)) >= 0 Then Throw New InvalidDataException("ZIP 包含不安全的路径。")
        ' Trailing slashes are trimmed first, so a/b/ passes while a//b fails on its empty
        ' segment.
        For Each segment In value.TrimEnd("/"c).Split("/"c)
            If segment.Length = 0 OrElse segment = "." OrElse segment = ".." Then Throw New InvalidDataException("ZIP 包含越界路径。")
        Next
    End Sub

    ''' <summary>
    ''' Windows drops trailing dots and spaces from names, so such names are refused to keep the
    ''' checked name identical to the one that is opened.
    ''' </summary>
    Private Sub ValidateDiskSegment(value As String)
        If String.IsNullOrWhiteSpace(value) OrElse value = "." OrElse value = ".." OrElse value.Length > 255 OrElse
                value.EndsWith(".", StringComparison.Ordinal) OrElse value.EndsWith(" ", StringComparison.Ordinal) OrElse
                value.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse UnsafeWindowsName.IsMatch(value) Then
            Throw New InvalidDataException("路径片段不安全。")
        End If
    End Sub

    ''' <summary>
    ''' Segments are validated before GetFullPath, so .. is refused rather than resolved. Trailing
    ''' separators are trimmed except on a bare root, so C:\Games\ becomes C:\Games while C:\ stays
    ''' as it is.
    ''' </summary>
    Friend Function ResourceFullPath(value As String) As String
        If String.IsNullOrWhiteSpace(value) OrElse Not Path.IsPathRooted(value) OrElse value.StartsWith(DeviceNamespacePrefix, StringComparison.Ordinal) OrElse value.StartsWith(UncPrefix & ".\", StringComparison.Ordinal) Then Throw New InvalidDataException("资源来源必须是普通绝对路径。")
        Dim root = Path.GetPathRoot(value)
        For Each segment In value.Substring(root.Length).Split(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If segment.Length > 0 Then ValidateDiskSegment(segment)
        Next
        Dim result = Path.GetFullPath(value)
        If result.Length > Path.GetPathRoot(result).Length Then result = result.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        ResourceAssertRegular(result)
        Return result
    End Function

    ''' <summary>
    ''' Walks from the path up to its root and fails on any existing reparse point. Components that
    ''' do not exist are skipped, so a missing path passes, and the loop ends when GetDirectoryName
    ''' returns Nothing at the root.
    ''' </summary>
    Friend Sub ResourceAssertRegular(value As String)
        Dim current = value
        While Not String.IsNullOrEmpty(current)
            Try
                If File.GetAttributes(current).HasFlag(FileAttributes.ReparsePoint) Then Throw New InvalidDataException("资源来源包含符号链接或目录联接。")
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            current = Path.GetDirectoryName(current)
        End While
    End Sub

    ''' <summary>
    ''' The buffer holds 32768 characters, and a return value at or above that size means it was too
    ''' small.
    ''' </summary>
    Friend Sub ResourceVerifyFileLocation(input As FileStream, expected As String)
        Dim buffer = New StringBuilder(32768)
        Dim length = GetFinalPathNameByHandle(input.SafeFileHandle, buffer, CUInt(buffer.Capacity), 0)
        If length = 0 OrElse length >= buffer.Capacity Then Throw New IOException("无法确认资源文件的实际路径。")
        Dim resolved = buffer.ToString()
        ' \\?\UNC\server\x maps back to \\server\x, and \\?\C:\x becomes C:\x, before the
        ' case-insensitive comparison.
        If resolved.StartsWith(DeviceUncPrefix, StringComparison.OrdinalIgnoreCase) Then
            resolved = UncPrefix & resolved.Substring(DeviceUncPrefix.Length)
        ElseIf resolved.StartsWith(DeviceNamespacePrefix, StringComparison.Ordinal) Then
            resolved = resolved.Substring(DeviceNamespacePrefix.Length)
        End If
        If Not String.Equals(resolved, Path.GetFullPath(expected), StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("资源文件的实际位置发生变化或包含链接。")
    End Sub

    ''' <summary>
    ''' Locates the ZIP end-of-central-directory record by scanning backward through the last 65557
    ''' bytes, which is the 22-byte record plus the largest possible 65535-byte comment.
    ''' </summary>
    Friend Function ResourceZipEntryCount(input As FileStream) As Integer
        If input.Length < 22 Then Throw New InvalidDataException("ZIP 目录缺失。")
        Dim tailSize = CInt(Math.Min(input.Length, 65557))
        Dim tail = New Byte(tailSize - 1) {}
        input.Position = input.Length - tailSize
        Dim read As Integer
        While read < tail.Length
            Dim block = input.Read(tail, read, tail.Length - read)
            If block = 0 Then Throw New InvalidDataException("ZIP 目录被截断。")
            read += block
        End While
        For index = tail.Length - 22 To 0 Step -1
            ' A signature counts only where its comment length ends exactly at the file end, so
            ' signature bytes that occur inside a comment are ignored.
            If BitConverter.ToUInt32(tail, index) <> &H6054B50UI OrElse index + 22 + BitConverter.ToUInt16(tail, index + 20) <> tail.Length Then Continue For
            Dim count = BitConverter.ToUInt16(tail, index + 10)
            ' Disk numbers must be 0 and the per-disk count must equal the total; a count of
            ' 0xFFFF signals ZIP64.
            If BitConverter.ToUInt16(tail, index + 4) <> 0 OrElse BitConverter.ToUInt16(tail, index + 6) <> 0 OrElse BitConverter.ToUInt16(tail, index + 8) <> count OrElse count = UShort.MaxValue Then Throw New InvalidDataException("不支持分卷或 ZIP64 资源归档。")
            Dim size = CLng(BitConverter.ToUInt32(tail, index + 12))
            Dim offset = CLng(BitConverter.ToUInt32(tail, index + 16))
            ' The central directory must be at most 32 MiB and lie entirely inside the file.
            If size > 32L * 1024 * 1024 OrElse offset > input.Length OrElse size > input.Length - offset Then Throw New InvalidDataException("ZIP 中央目录超过限制或位置无效。")
            ' The stream is rewound so the caller can read the archive from the start.
            input.Position = 0
            Return count
        Next
        Throw New InvalidDataException("ZIP 中央目录缺失或尾部损坏。")
    End Function

End Module
