' Maps block-state IDs to Chinese display names by reading zh_CN/zh_cn language files from a local
' hashed asset store and from the resources of a SchematicResourceSet. SchematicLoadChineseNames
' finds the asset index through version metadata. SchematicLoadChineseNamesFromAssets then turns
' the states into per-namespace sets of wanted keys and loads the index's objects table once. For
' each namespace it merges local files first and resource-pack files after, into one translation
' table. Reads are bounded by file size, JSON depth, node count and a shared 64 MiB running total,
' and exceptions matched by IsReadFailure become warnings instead of propagating.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Module ModSchematicNames
    ''' <summary>
    ''' Thrown only by MergeLanguage when the running byte total passes 64 MiB. IsReadFailure does
    ''' not match it, so the per-file catch blocks let it reach the handlers that stop all further
    ''' loading.
    ''' </summary>
    Private Class NameBudgetExceededException
        Inherits Exception
    End Class


    ''' <summary>
    ''' Per-file cap of 2 MiB, applied both to a local object's declared size and to any language
    ''' file handed to MergeLanguage.
    ''' </summary>
    Private Const LanguageLimit As Integer = 2 * 1024 * 1024
    ''' <summary>
    ''' No BOM is emitted, and invalid UTF-8 throws instead of being replaced. The decoder exception
    ''' derives from ArgumentException, so IsReadFailure treats it as a read failure.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(False, True)
    ''' <summary>
    ''' Exactly 40 hex digits of either case; the \A and \z anchors also reject a trailing newline.
    ''' </summary>
    Private ReadOnly HashPattern As New Regex("\A[a-fA-F0-9]{40}\z", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Accepts a namespace:path ID with an optional [key=value,...] property list, e.g.
    ''' foo:stone_slab[type=top] gives namespace foo and path stone_slab. The properties are
    ''' validated but not captured.
    ''' </summary>
    Private ReadOnly IdPattern As New Regex("\A(?<namespace>[a-z0-9_.-]+):(?<path>[a-z0-9_./-]+)(?:\[[a-z0-9_]+=[a-z0-9_.:/-]+(?:,[a-z0-9_]+=[a-z0-9_.:/-]+)*\])?\z", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' If version metadata cannot be read, the failure becomes a warning and assets stays Nothing,
    ''' so names can still come from resource packs alone.
    ''' </summary>
    Public Function SchematicLoadChineseNames(instance As McInstance, resources As SchematicResourceSet, states As IEnumerable(Of String), Optional token As CancellationToken = Nothing) As Dictionary(Of String, String)
        If instance Is Nothing Then Throw New ArgumentNullException(NameOf(instance))
        If resources Is Nothing Then Throw New ArgumentNullException(NameOf(resources))
        Dim assets As SchematicNameAssetSource = Nothing
        Try
            assets = SchematicResolveNameAssets(instance.PathVersion, token)
        Catch ex As Exception When IsReadFailure(ex)
            resources.Warn("无法定位本地中文资源索引，仍尝试已启用资源包：" & ex.Message)
        End Try
        Return SchematicLoadChineseNamesFromAssets(assets, resources, states, token)
    End Function

    Public Function SchematicLoadChineseNamesFromAssets(assets As SchematicNameAssetSource, resources As SchematicResourceSet, states As IEnumerable(Of String), Optional token As CancellationToken = Nothing) As Dictionary(Of String, String)
        If resources Is Nothing OrElse states Is Nothing Then Throw New ArgumentNullException(NameOf(resources))
        Dim stateSuffixes As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim namespaces As New Dictionary(Of String, HashSet(Of String))(StringComparer.Ordinal)
        For Each state In states
            token.ThrowIfCancellationRequested()
            ' stateSuffixes is keyed by the full state string, so repeated states collapse into
            ' one entry.
            If state Is Nothing OrElse state.Length > 4096 Then Continue For
            Dim match = IdPattern.Match(state)
            If Not match.Success Then Continue For
            Dim ns = match.Groups("namespace").Value
            Dim path = match.Groups("path").Value
            ' Rejects empty, "." and ".." path segments, e.g. a//b or a/../b, before they are
            ' turned into dotted keys.
            If path.Split("/"c).Any(Function(part) part.Length = 0 OrElse part = "." OrElse part = "..") Then Continue For
            ' The cap counts distinct states already accepted, so the 65537th new state ends the
            ' scan and every later state is dropped.
            If stateSuffixes.Count >= 65536 Then
                resources.Warn("中文名称请求超过 65536 个状态，后续状态保留原始 ID。")
                Exit For
            End If
            If Not namespaces.ContainsKey(ns) Then
                ' States in a namespace beyond the first 256 are skipped, not truncated, so they
                ' never reach stateSuffixes.
                If namespaces.Count >= 256 Then Continue For
                namespaces(ns) = New HashSet(Of String)(StringComparer.Ordinal)
            End If
            ' A path of a/b in namespace foo gives suffix foo.a.b, which is looked up as
            ' block.foo.a.b and item.foo.a.b.
            Dim suffix = ns & "." & path.Replace("/"c, "."c)
            namespaces(ns).Add("block." & suffix)
            namespaces(ns).Add("item." & suffix)
            stateSuffixes(state) = suffix
        Next
        Dim bytesLoaded As Long = 0
        Dim translations As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ' Returning here skips reading the asset index and resource packs entirely.
        If stateSuffixes.Count = 0 Then Return translations
        Dim objects As JObject = Nothing
        If assets IsNot Nothing Then
            Try
                ' The objects table is loaded once and shared by all namespaces. When it is
                ' Nothing, only resource packs are consulted.
                objects = LoadAssetObjects(assets, token)
            Catch ex As Exception When IsReadFailure(ex)
                resources.Warn("本地中文 assets 索引不可用，保留资源包译名：" & ex.Message)
            End Try
        End If
        ' Namespaces are visited in ordinal order, so the point where the 64 MiB budget cuts
        ' loading off does not depend on input order.
        For Each item In namespaces.OrderBy(Function(pair) pair.Key, StringComparer.Ordinal)
            token.ThrowIfCancellationRequested()
            Dim ns = item.Key
            ' Later files overwrite earlier keys in translations, and resource packs run after the
            ' local index, so a pack translation replaces a local one.
            Dim paths = {"lang/zh_CN.lang", "lang/zh_cn.lang", "lang/zh_cn.json"}
            If objects IsNot Nothing Then
                For Each suffix In paths
                    Dim logical = ns & "/" & suffix
                    Dim bytes As Byte()
                    Try
                        ' Returns Nothing when the index has no entry for this path; that file is
                        ' then skipped without a warning.
                        bytes = ReadAssetObject(assets, objects, logical, token)
                        If bytes IsNot Nothing Then MergeLanguage(logical, bytes, item.Value, translations, bytesLoaded, token)
                    Catch ex As NameBudgetExceededException
                        resources.Warn("中文语言读取达到 64 MiB 上限，后续名称保留原始 ID。")
                        ' Exit For only leaves the loop over local files. The check below sees the
                        ' total already over the budget and ends the namespace loop as well.
                        Exit For
                    Catch ex As Exception When IsReadFailure(ex)
                        resources.Warn("忽略不可用的本地中文语言资源 " & logical & "：" & ex.Message)
                    End Try
                Next
            End If
            ' MergeLanguage adds a file's bytes before throwing, so after a budget overrun the
            ' total is already past 64 MiB here.
            If bytesLoaded > 64L * 1024 * 1024 Then Exit For
            Try
                ' Within one source the files are merged in the order listed, so zh_cn.json keys
                ' replace keys from the .lang files.
                resources.VisitResources(paths.Select(Function(suffix) "assets/" & ns & "/" & suffix),
                    Sub(path, bytes)
                        Try
                            MergeLanguage(path, bytes, item.Value, translations, bytesLoaded, token)
                        Catch ex As Exception When IsReadFailure(ex)
                            resources.Warn("忽略无效的中文语言资源 " & path & "，保留已有译名：" & ex.Message)
                        End Try
                    End Sub, token)
            Catch ex As NameBudgetExceededException
                resources.Warn("中文语言读取达到 64 MiB 上限，后续名称保留原始 ID。")
                Exit For
            Catch ex As Exception When IsReadFailure(ex)
                resources.Warn("中文资源加载不完整，未找到的名称保留原始 ID：" & ex.Message)
            End Try
        Next
        Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each name In stateSuffixes
            Dim value As String = Nothing
            ' The block key is tried first, so when both block.X and item.X exist the block
            ' translation is used.
            If translations.TryGetValue("block." & name.Value, value) OrElse translations.TryGetValue("item." & name.Value, value) Then
                result(name.Key) = value
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Follows version metadata from versions/&lt;id&gt;/&lt;id&gt;.json through inheritsFrom or
    ''' jar links until an asset index reference appears. assetsRoot is taken as the assets folder
    ''' beside the versions folder.
    ''' </summary>
    Public Function SchematicResolveNameAssets(versionDirectory As String, Optional token As CancellationToken = Nothing) As SchematicNameAssetSource
        Dim path = ModSchematicResources.ResourceFullPath(versionDirectory)
        Dim versions = System.IO.Path.GetDirectoryName(path)
        Dim assetsRoot = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(versions), "assets")
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For depth = 0 To 31
            token.ThrowIfCancellationRequested()
            ' The seen set compares paths case-insensitively, so a chain that returns to an
            ' earlier version under different casing also counts as a loop.
            If Not seen.Add(path) Then Throw New InvalidDataException("资源索引继承出现循环。")
            Dim id = System.IO.Path.GetFileName(path)
            Dim json = ReadJson(ReadFile(System.IO.Path.Combine(path, id & ".json"), 1024 * 1024, token), token)
            Dim index = TryCast(json("assetIndex"), JObject)
            ' An assetIndex object wins over a plain assets string. Its sha1 is optional, but when
            ' present it must be 40 hex digits.
            If index IsNot Nothing Then
                Dim value = StringValue(index("id"))
                ValidateIndexId(value)
                Dim hash As String = Nothing
                If index("sha1") IsNot Nothing Then
                    hash = StringValue(index("sha1"))
                    If Not HashPattern.IsMatch(hash) Then Throw New InvalidDataException("资源索引 SHA1 无效。")
                End If
                Return New SchematicNameAssetSource() With {.AssetsRoot = assetsRoot, .IndexId = value, .IndexSha1 = hash}
            End If
            If json("assets") IsNot Nothing Then
                Dim value = StringValue(json("assets"))
                ValidateIndexId(value)
                Return New SchematicNameAssetSource() With {.AssetsRoot = assetsRoot, .IndexId = value}
            End If
            ' inheritsFrom is preferred. jar is used only when inheritsFrom is absent.
            Dim inherited = If(json("inheritsFrom"), json("jar"))
            If inherited Is Nothing Then Throw New FileNotFoundException("版本元数据中没有本地 assets 索引引用。")
            Dim parent = StringValue(inherited)
            ValidateIndexId(parent)
            ' The parent name passed ValidateIndexId, so it cannot hold separators or invalid
            ' filename characters to leave the versions folder.
            path = ModSchematicResources.ResourceFullPath(System.IO.Path.Combine(versions, parent))
        Next
        Throw New InvalidDataException("资源索引继承超过 32 层。")
    End Function

    Private Function LoadAssetObjects(source As SchematicNameAssetSource, token As CancellationToken) As JObject
        ValidateIndexId(source.IndexId)
        Dim path = System.IO.Path.Combine(ModSchematicResources.ResourceFullPath(source.AssetsRoot), "indexes", source.IndexId & ".json")
        Dim bytes = ReadFile(path, 8 * 1024 * 1024, token)
        ' The index hash is checked only when the metadata supplied one; assets-string sources
        ' skip verification.
        If Not String.IsNullOrEmpty(source.IndexSha1) Then RequireHash(bytes, source.IndexSha1)
        Dim objects = TryCast(ReadJson(bytes, token)("objects"), JObject)
        If objects Is Nothing Then Throw New InvalidDataException("assets 索引缺少 objects。")
        Return objects
    End Function

    Private Function ReadAssetObject(source As SchematicNameAssetSource, objects As JObject, logical As String, token As CancellationToken) As Byte()
        ' logical has the form <namespace>/lang/zh_cn.json, matching the keys of the index's
        ' objects table.
        Dim item = objects.Item(logical)
        If item Is Nothing Then Return Nothing
        Dim entry As JObject = TryCast(item, JObject)
        If entry Is Nothing Then Throw New InvalidDataException("assets 对象条目无效。")
        Dim hash As String = StringValue(entry("hash"))
        If Not HashPattern.IsMatch(hash) Then Throw New InvalidDataException("assets 对象 SHA1 无效，未读取路径。")
        hash = hash.ToLowerInvariant()
        Dim size = entry("size")
        ' size must be a JSON integer. A value too large for Long throws OverflowException, which
        ' IsReadFailure also covers.
        If size Is Nothing OrElse size.Type <> JTokenType.Integer Then Throw New InvalidDataException("assets 对象缺少大小。")
        Dim expected = size.Value(Of Long)()
        If expected < 0 OrElse expected > LanguageLimit Then Throw New InvalidDataException("中文语言对象超过 2 MiB。")
        ' Objects are stored by hash, e.g. hash ab12... lives at objects/ab/ab12.... The hash is
        ' lowercased first to build that name.
        Dim objectPath = System.IO.Path.Combine(ModSchematicResources.ResourceFullPath(source.AssetsRoot), "objects", hash.Substring(0, 2), hash)
        Dim bytes = ReadFile(objectPath, LanguageLimit, token)
        ' The length is compared to the declared size before hashing, so a mismatched file fails
        ' without computing SHA-1.
        If bytes.Length <> expected Then Throw New InvalidDataException("中文语言对象大小不一致。")
        RequireHash(bytes, hash)
        Return bytes
    End Function

    ''' <summary>
    ''' Keys are gathered in parsed and copied into names only after the whole file parses, so a
    ''' file that fails halfway contributes nothing.
    ''' </summary>
    Private Sub MergeLanguage(path As String, bytes As Byte(), wanted As HashSet(Of String), names As Dictionary(Of String, String), ByRef totalBytes As Long, token As CancellationToken)
        totalBytes += bytes.Length
        If totalBytes > 64L * 1024 * 1024 Then Throw New NameBudgetExceededException()
        ' The budget is charged before this size check, so even an oversized file counts toward
        ' the 64 MiB total.
        If bytes.Length > LanguageLimit Then Throw New InvalidDataException("中文语言资源超过大小限制。")
        Dim parsed As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If path.EndsWith(".json", StringComparison.Ordinal) Then
            Dim json = ReadJson(bytes, token)
            For Each item In json.Properties()
                token.ThrowIfCancellationRequested()
                ' One non-string value rejects the whole JSON file, not just that key.
                If item.Value.Type <> JTokenType.String Then Throw New InvalidDataException("语言 JSON 包含非字符串译文。")
                If wanted.Contains(item.Name) Then
                    Dim value = item.Value.Value(Of String)
                    If ValidName(value) Then parsed(item.Name) = value
                End If
            Next
        Else
            ' Handles CRLF, LF and lone CR endings. A leading BOM is stripped so the first key
            ' matches.
            Dim lines = Utf8.GetString(bytes).TrimStart(ChrW(&HFEFF)).Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            For Each line In lines
                token.ThrowIfCancellationRequested()
                If line.Length = 0 OrElse line.StartsWith("#", StringComparison.Ordinal) Then Continue For
                Dim index = line.IndexOf("="c)
                ' The split is at the first '=', so a value may itself contain '='. Lines without
                ' '=' or starting with it are ignored, and a later duplicate key overrides an
                ' earlier one.
                If index <= 0 Then Continue For
                Dim key = line.Substring(0, index)
                Dim value = line.Substring(index + 1)
                If wanted.Contains(key) AndAlso ValidName(value) Then parsed(key) = value
            Next
        End If
        For Each item In parsed
            names(item.Key) = item.Value
        Next
    End Sub

    ''' <summary>
    ''' Accepts only non-blank names of at most 256 characters with no control characters, so one
    ''' bad translation is skipped and the other keys still load.
    ''' </summary>
    Private Function ValidName(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value) AndAlso value.Length <= 256 AndAlso Not value.Any(Function(character) Char.IsControl(character))
    End Function

    ''' <summary>
    ''' The path and open stream go through ModSchematicResources checks before a read capped at
    ''' limit bytes.
    ''' </summary>
    Private Function ReadFile(path As String, limit As Integer, token As CancellationToken) As Byte()
        ModSchematicResources.ResourceAssertRegular(path)
        Using stream As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            ModSchematicResources.ResourceVerifyFileLocation(stream, path)
            Return ModSchematicResources.ResourceReadBounded(stream, stream.Length, limit, token)
        End Using
    End Function

    Private Function ReadJson(bytes As Byte(), token As CancellationToken) As JObject
        ' Two passes over the same text: first a cheap token scan enforces limits, then the
        ' JObject is built only if the text passed.
        Dim text = Utf8.GetString(bytes).TrimStart(ChrW(&HFEFF))
        Dim nodes As Integer
        Using scanner As New Newtonsoft.Json.JsonTextReader(New StringReader(text)) With {.MaxDepth = 16, .DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
            While scanner.Read()
                nodes += 1
                ' (nodes And 255) = 0 holds on every 256th token, checking cancellation without
                ' doing so on each token.
                If (nodes And 255) = 0 Then token.ThrowIfCancellationRequested()
                If nodes > 200000 Then Throw New InvalidDataException("中文资源 JSON 节点过多。")
                If TypeOf scanner.Value Is String AndAlso CStr(scanner.Value).Length > 32768 Then Throw New InvalidDataException("中文资源 JSON 字符串过长。")
            End While
        End Using
        token.ThrowIfCancellationRequested()
        Using reader As New Newtonsoft.Json.JsonTextReader(New StringReader(text)) With {.MaxDepth = 16, .DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
            ' A repeated property name is an error, not a silent overwrite. The Read after loading
            ' catches extra content after the root object.
            Dim result = JObject.Load(reader, New JsonLoadSettings() With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
            If reader.Read() Then Throw New InvalidDataException("中文资源 JSON 后存在额外内容。")
            Return result
        End Using
    End Function

    Private Sub ValidateIndexId(id As String)
        ' Rejects empty, over-long, dot-only and trailing-dot or trailing-space names, plus
        ' invalid filename characters and reserved device names. A device name with an extension,
        ' such as nul.json, is also rejected, while CONSOLE passes because the name must be
        ' followed by a dot or the end.
        If String.IsNullOrEmpty(id) OrElse id.Length > 128 OrElse id = "." OrElse id = ".." OrElse id.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 OrElse Regex.IsMatch(id, "\A(CON|PRN|AUX|NUL|CONIN\$|CONOUT\$|COM[1-9¹²³]|LPT[1-9¹²³])(?:\.|\z)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant) OrElse id.EndsWith(".", StringComparison.Ordinal) OrElse id.EndsWith(" ", StringComparison.Ordinal) Then
            Throw New InvalidDataException("资源索引或继承版本名称包含不安全字符。")
        End If
    End Sub

    ''' <summary>
    ''' Missing fields and non-string fields both raise InvalidDataException, so callers treat them
    ''' as read failures.
    ''' </summary>
    Private Function StringValue(value As JToken) As String
        If value Is Nothing OrElse value.Type <> JTokenType.String Then Throw New InvalidDataException("资源索引需要字符串字段。")
        Return value.Value(Of String)
    End Function

    Private Sub RequireHash(bytes As Byte(), expected As String)
        If Not HashPattern.IsMatch(expected) Then Throw New InvalidDataException("SHA1 格式无效。")
        Using hasher = SHA1.Create()
            ' BitConverter gives hex such as AB-12-...; removing the dashes and comparing ignoring
            ' case accepts either case in expected.
            If Not String.Equals(BitConverter.ToString(hasher.ComputeHash(bytes)).Replace("-", ""), expected, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("本地中文资源 SHA1 校验失败。")
        End Using
    End Sub

    ''' <summary>
    ''' Lists the exception types that become warnings. Any other type, including cancellation,
    ''' still propagates to the caller.
    ''' </summary>
    Private Function IsReadFailure(ex As Exception) As Boolean
        Return TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is Newtonsoft.Json.JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is OverflowException
    End Function
End Module
