' Previews, applies, lists and undoes performance presets that rewrite settings in an instance's
' options.txt. A preview reads the file, computes the changes and records its SHA-256 hash. Apply
' runs the preview again under an exclusive lock file and refuses if the hash or the change list
' differs. It then stores a backup, a receipt and a snapshot before it swaps the file. Receipts
' live in one folder per GUID under .rainbow-performance/presets, and their status moves prepared
' → applied → restoring → restored. History and Active reconcile that status against the live
' file's hash, because a crash can leave the stored status behind.
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public Module ModPerformancePresets
    ''' <summary>
    ''' A 1 MiB cap applies to reading options.txt, to reading its backup, and to the rewritten
    ''' output.
    ''' </summary>
    Private Const MaxOptionsBytes As Integer = 1024 * 1024
    ''' <summary>
    ''' No BOM is emitted, and invalid byte sequences throw instead of being silently replaced, so
    ''' an undecodable file is never rewritten.
    ''' </summary>
    Private ReadOnly StrictUtf8 As New System.Text.UTF8Encoding(False, True)
    ''' <summary>
    ''' Receipt ids come from Guid.ToString("N"), which gives 32 lowercase hex digits, so only
    ''' folders named that way count as receipts.
    ''' </summary>
    Private ReadOnly ReceiptIdPattern As New Regex("^[a-f0-9]{32}$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Matches the lowercase 64-digit hex form that HashBytes produces.
    ''' </summary>
    Private ReadOnly HashPattern As New Regex("^[a-f0-9]{64}$", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Read-only. A key missing from the file yields a change whose Before is Nothing in normal
    ''' mode, which RewriteOptions later appends. In conservative mode a missing key is skipped. For
    ''' example, balanced on 1.20.1 with renderDistance:12 already present produces no
    ''' renderDistance change.
    ''' </summary>
    Public Function PerformancePresetPreview(root As String, minecraftVersion As String, presetId As String) As PerformancePresetPlan
        root = NormalizePresetRoot(root)
        Dim options = ReadOptions(root)
        Dim conservative As Boolean
        Dim values = PresetValues(minecraftVersion, presetId, conservative)
        Dim result As New PerformancePresetPlan With {
            .Id = presetId,
            .Name = PresetName(presetId),
            .Root = root,
            .MinecraftVersion = minecraftVersion,
            .OriginalHash = HashBytes(options.Bytes),
            .OriginalExisted = True
        }
        If conservative Then
            result.Warnings.Add("此版本采用保守模式：仅调整已存在的视距、模拟距离、粒子和帧率上限，不修改新版画质预设。")
        End If
        For Each value In values
            ' Only keys this preset touches are checked for duplicates, because a rewrite could
            ' only update one of the copies.
            If options.DuplicateKeys.Contains(value.Key) Then Throw New IO.InvalidDataException("options.txt 中设置重复：" & value.Key & "。请先整理重复项。")
            Dim current As String = Nothing
            Dim exists = options.Values.TryGetValue(value.Key, current)
            If conservative AndAlso Not exists Then Continue For
            If exists AndAlso Not ValidSettingValue(current, value.Kind) Then Throw New IO.InvalidDataException("无法识别设置 " & value.Key & " 的值，已停止修改。")
            ' Ordinal comparison, so "12" versus "012" counts as a change.
            If Not String.Equals(current, value.Value, StringComparison.Ordinal) Then result.Changes.Add(New PerformanceSettingChange With {.Key = value.Key, .Label = value.Label, .Before = current, .After = value.Value})
        Next
        result.Warnings.Add("实际帧率取决于硬件、世界和模组；垂直同步或服务器设置可能限制效果。")
        Return result
    End Function

    ''' <summary>
    ''' The order of steps is deliberate. The backup and a "prepared" receipt exist before the
    ''' snapshot and before any write, so an interruption leaves a record that History can reconcile
    ''' by hash. The hash is checked again right before the swap.
    ''' </summary>
    Public Function PerformancePresetApply(plan As PerformancePresetPlan) As PerformancePresetReceipt
        If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))
        Dim root = NormalizePresetRoot(plan.Root)
        ' The game check runs before the lock is taken. The lock file is opened with
        ' FileShare.None, so a second apply or restore on the same instance fails to open it while
        ' this one holds it.
        Using SnapshotOperation(root)
            RequireGameStopped(root)
            Using stateLock = OpenStateLock(root)
                Dim current = PerformancePresetPreview(root, plan.MinecraftVersion, plan.Id)
                ' A stale plan is rejected. The plan must come from a preview of the exact bytes
                ' on disk now.
                If Not plan.OriginalExisted OrElse Not String.Equals(plan.OriginalHash, current.OriginalHash, StringComparison.Ordinal) Then Throw New InvalidOperationException("预览后 options.txt 已改变，请重新预览方案。")
                If Not SameChanges(plan.Changes, current.Changes) Then Throw New InvalidOperationException("方案预览已失效，请重新预览。")
                If current.Changes.Count = 0 Then Throw New InvalidOperationException("当前设置已符合此方案，无需重复应用。")
                ' The file is read again after the preview. RequireHash proves these bytes are the
                ' same ones the preview hashed before they are rewritten.
                Dim document = ReadOptions(root)
                RequireHash(document.Bytes, current.OriginalHash)
                Dim updated = RewriteOptions(document, current.Changes)
                Dim receipt As New PerformancePresetReceipt With {
                    .Id = Guid.NewGuid().ToString("N"),
                    .PresetId = current.Id,
                    .PresetName = current.Name,
                    .MinecraftVersion = current.MinecraftVersion,
                    .AppliedUtc = DateTime.UtcNow,
                    .OriginalHash = current.OriginalHash,
                    .OriginalExisted = True,
                    .OptionsSha256 = HashBytes(updated),
                    .Status = "prepared",
                    .Changes = current.Changes
                }
                Dim folder = ReceiptFolder(root, receipt.Id)
                IO.Directory.CreateDirectory(folder)
                ' The folder is a fresh GUID. CreateNew still refuses to overwrite an existing
                ' backup.
                WriteNewFile(SafePath(folder, "options.before"), document.Bytes)
                ' The first save has no SnapshotId. History hides a prepared receipt until it has
                ' one, and Restore refuses it.
                SaveReceipt(root, receipt)
                receipt.SnapshotId = SnapshotCreate(root, "应用性能方案：" & current.Name, Function() SnapshotGameGuard(root)).Id
                SaveReceipt(root, receipt)
                ' Snapshot creation takes time, so the game and the file are checked again.
                ' AtomicOptionsWrite repeats both checks just before its swap.
                RequireGameStopped(root)
                RequireCurrentHash(root, current.OriginalHash)
                AtomicOptionsWrite(root, updated, current.OriginalHash)
                Try
                    receipt.Status = "applied"
                    SaveReceipt(root, receipt)
                Catch
                    Try
                        RequireGameStopped(root)
                        AtomicOptionsWrite(root, document.Bytes, receipt.OptionsSha256)
                    Catch
                    End Try
                    Throw
                Finally
                    ' Runs whether or not the receipt was saved, because options.txt may have
                    ' changed either way.
                    IniClearDirectoryCache(root)
                End Try
                Return receipt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Statuses are corrected in memory only and never saved. A prepared receipt with a snapshot
    ''' whose output hash matches the live file is shown as applied; other prepared receipts are
    ''' hidden. A restoring receipt becomes restored or applied depending on which hash the file
    ''' matches. Unreadable receipts are skipped silently. The newest AppliedUtc comes first.
    ''' </summary>
    Public Function PerformancePresetHistory(root As String) As List(Of PerformancePresetReceipt)
        root = NormalizePresetRoot(root)
        Dim containerPath = PresetStorage(root)
        Dim result As New List(Of PerformancePresetReceipt)
        If Not IO.Directory.Exists(containerPath) Then Return result
        Dim currentHash As String = Nothing
        Dim currentHashKnown = False
        Dim scanned = 0
        For Each candidate In IO.Directory.EnumerateDirectories(containerPath)
            scanned += 1
            ' Every subdirectory counts toward the limit, including ones skipped below for not
            ' looking like receipt ids.
            If scanned > 4096 Then Throw New IO.InvalidDataException("性能方案历史过多，请先整理历史目录。")
            Dim id = IO.Path.GetFileName(candidate)
            If Not ReceiptIdPattern.IsMatch(id) Then Continue For
            Try
                Dim item = ReadReceipt(root, id)
                If item.Status = "prepared" OrElse item.Status = "restoring" Then
                    ' The file is hashed at most once, and only when a receipt needs it. If
                    ' reading fails, currentHash stays Nothing and matches no stored hash, so
                    ' prepared receipts stay hidden and restoring ones keep their status.
                    If Not currentHashKnown Then
                        currentHashKnown = True
                        Try
                            currentHash = HashBytes(ReadOptions(root).Bytes)
                        Catch ex As IO.IOException
                        Catch ex As IO.InvalidDataException
                        Catch ex As InvalidOperationException
                        Catch ex As UnauthorizedAccessException
                        End Try
                    End If
                End If
                If item.Status = "prepared" Then
                    If String.IsNullOrEmpty(item.SnapshotId) OrElse Not String.Equals(currentHash, item.OptionsSha256, StringComparison.Ordinal) Then Continue For
                    item.Status = "applied"
                ElseIf item.Status = "restoring" Then
                    If String.Equals(currentHash, item.OriginalHash, StringComparison.Ordinal) Then
                        item.Status = "restored"
                    ElseIf String.Equals(currentHash, item.OptionsSha256, StringComparison.Ordinal) Then
                        item.Status = "applied"
                    End If
                End If
                result.Add(item)
            Catch ex As IO.IOException
            Catch ex As UnauthorizedAccessException
            Catch ex As JsonException
            Catch ex As IO.InvalidDataException
            Catch ex As ArgumentException
            Catch ex As InvalidOperationException
            End Try
        Next
        Return result.OrderByDescending(Function(item) item.AppliedUtc).ToList()
    End Function

    ''' <summary>
    ''' Returns Nothing when options.txt cannot be read. Because History is sorted newest first,
    ''' this is the latest applied receipt whose output equals the current file.
    ''' </summary>
    Public Function PerformancePresetActive(root As String) As PerformancePresetReceipt
        root = NormalizePresetRoot(root)
        Dim currentHash As String
        Try
            currentHash = HashBytes(ReadOptions(root).Bytes)
        Catch ex As IO.IOException
            Return Nothing
        Catch ex As IO.InvalidDataException
            Return Nothing
        Catch ex As UnauthorizedAccessException
            Return Nothing
        Catch ex As InvalidOperationException
            Return Nothing
        End Try
        Return PerformancePresetHistory(root).FirstOrDefault(Function(item) item.Status = "applied" AndAlso String.Equals(currentHash, item.OptionsSha256, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Any status except restored is accepted once SnapshotId is set, so an interrupted restore can
    ''' be retried. The live file must still equal the preset's output, so any edit made after
    ''' applying blocks the undo.
    ''' </summary>
    Public Function PerformancePresetRestore(root As String, receiptId As String) As PerformancePresetReceipt
        root = NormalizePresetRoot(root)
        Using SnapshotOperation(root)
            RequireGameStopped(root)
            Using stateLock = OpenStateLock(root)
                Dim receipt = ReadReceipt(root, receiptId)
                If receipt.Status = "restored" Then Throw New InvalidOperationException("该方案已经撤销。")
                If String.IsNullOrEmpty(receipt.SnapshotId) Then Throw New InvalidOperationException("该方案未完成应用。")
                RequireCurrentHash(root, receipt.OptionsSha256)
                Dim original = ReadBounded(SafePath(ReceiptFolder(root, receipt.Id), "options.before"), MaxOptionsBytes)
                ' The backup must hash to the value recorded before the apply, so a damaged or
                ' swapped backup is never written.
                RequireHash(original, receipt.OriginalHash)
                Dim restorePoint = SnapshotCreate(root, "撤销性能方案：" & receipt.PresetName, Function() SnapshotGameGuard(root))
                receipt.RestoreSnapshotId = restorePoint.Id
                receipt.RestoredUtc = DateTime.UtcNow
                ' Saved as "restoring" before the write. If the final save fails, History still
                ' reports restored, because the file then hashes to OriginalHash.
                receipt.Status = "restoring"
                SaveReceipt(root, receipt)
                RequireGameStopped(root)
                RequireCurrentHash(root, receipt.OptionsSha256)
                AtomicOptionsWrite(root, original, receipt.OptionsSha256)
                Try
                    receipt.Status = "restored"
                    SaveReceipt(root, receipt)
                Finally
                    IniClearDirectoryCache(root)
                End Try
                Return receipt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Also serves as a validator. An unknown id throws, and PresetValues and ReadReceipt call this
    ''' only for that check.
    ''' </summary>
    Private Function PresetName(id As String) As String
        Select Case id
            Case "smooth" : Return "流畅"
            Case "balanced" : Return "均衡"
            Case "quality" : Return "画质"
            Case Else : Throw New ArgumentException("未知性能方案。", NameOf(id))
        End Select
    End Function

    ''' <summary>
    ''' Only "major.minor[.patch]" is accepted, and a missing patch counts as 0. Major 1 from 1.7.2
    ''' upward, and any major of 26 or more, are allowed. Conservative mode covers majors other than
    ''' 1, 1.22+, and 1.21.11+. For example, "1.21.10" is normal and "1.21.11" is conservative.
    ''' "1.20" gets simulationDistance and graphicsMode, while "1.12.2" gets fancyGraphics and no
    ''' simulation distance.
    ''' </summary>
    Private Function PresetValues(version As String, id As String, ByRef conservative As Boolean) As List(Of PresetValue)
        PresetName(id)
        Dim match = Regex.Match(If(version, ""), "^(\d+)\.(\d+)(?:\.(\d+))?$", RegexOptions.CultureInvariant)
        If Not match.Success Then Throw New NotSupportedException("暂不自动调整未知版本、快照版或预发布版的设置。")
        Dim major, minor, revision As Integer
        If Not Integer.TryParse(match.Groups(1).Value, major) OrElse Not Integer.TryParse(match.Groups(2).Value, minor) OrElse
           (match.Groups(3).Success AndAlso Not Integer.TryParse(match.Groups(3).Value, revision)) Then Throw New NotSupportedException("无法识别 Minecraft 版本。")
        If major = 1 AndAlso (minor < 7 OrElse (minor = 7 AndAlso revision < 2)) Then Throw New NotSupportedException("暂不支持 Minecraft 1.7.2 之前的设置格式。")
        If major <> 1 AndAlso major < 26 Then Throw New NotSupportedException("无法识别 Minecraft 版本。")
        conservative = major <> 1 OrElse minor > 21 OrElse (minor = 21 AndAlso revision >= 11)
        Dim smooth = id = "smooth"
        Dim quality = id = "quality"
        Dim result As New List(Of PresetValue) From {
            New PresetValue("renderDistance", "渲染距离（区块）", If(smooth, "6", If(quality, "20", "12")), "integer"),
            New PresetValue("particles", "粒子（0 全部 / 1 减少 / 2 最少）", If(smooth, "2", If(quality, "0", "1")), "enum"),
            New PresetValue("maxFps", "帧率上限", "120", "integer")
        }
        ' In conservative mode this key is requested, but the preview skips it if the file lacks
        ' it.
        If conservative OrElse minor >= 18 Then result.Add(New PresetValue("simulationDistance", "模拟距离（区块）", If(smooth, "5", If(quality, "10", "8")), "integer"))
        If Not conservative Then
            If minor >= 16 Then
                ' Balanced and quality both use 1; only smooth drops to 0.
                result.Add(New PresetValue("graphicsMode", "画质（0 流畅 / 1 精美 / 2 极佳）", If(smooth, "0", "1"), "enum"))
            Else
                result.Add(New PresetValue("fancyGraphics", "精美画质", If(smooth, "false", "true"), "boolean"))
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Booleans must be exactly lowercase true or false. Other kinds must be plain digits that
    ''' parse as Int32, so "-1", "1.5" and "2 " are rejected. Enums allow 0–2; integers allow
    ''' 0–100000.
    ''' </summary>
    Private Function ValidSettingValue(value As String, kind As String) As Boolean
        If kind = "boolean" Then Return value = "true" OrElse value = "false"
        Dim number As Integer
        If Not Regex.IsMatch(value, "^\d+$", RegexOptions.CultureInvariant) OrElse Not Integer.TryParse(value, number) Then Return False
        Return If(kind = "enum", number >= 0 AndAlso number <= 2, number >= 0 AndAlso number <= 100000)
    End Function

    ''' <summary>
    ''' Bytes are the raw file including any BOM, and Text is decoded without it. Values keeps the
    ''' last occurrence of each key, and DuplicateKeys records every key seen twice or more.
    ''' </summary>
    Private Class OptionsDocument
        Public Bytes As Byte()
        Public Text As String
        Public Bom As Boolean
        Public Values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Public DuplicateKeys As New HashSet(Of String)(StringComparer.Ordinal)
    End Class

    Private Class PresetValue
        Public Key, Label, Value, Kind As String
        Public Sub New(keyValue As String, labelValue As String, valueText As String, valueKind As String)
            Key = keyValue
            Label = labelValue
            Value = valueText
            Kind = valueKind
        End Sub
    End Class

    ''' <summary>
    ''' Each line is split at its first colon, with no trimming, so "key:a:b" gives key "key" and
    ''' value "a:b". Lines with no colon, or one at position 0, are ignored. Missing, oversized,
    ''' non-UTF-8, NUL-containing or blank files throw before anything is parsed.
    ''' </summary>
    Private Function ReadOptions(root As String) As OptionsDocument
        Dim filePath = SafePath(root, "options.txt")
        If Not IO.File.Exists(filePath) Then Throw New InvalidOperationException("此实例尚无 options.txt，请先启动游戏并正常退出一次，再应用性能方案。")
        Dim result As New OptionsDocument With {.Bytes = ReadBounded(filePath, MaxOptionsBytes)}
        ' The EF BB BF prefix is stripped before decoding and remembered so RewriteOptions can put
        ' it back.
        result.Bom = result.Bytes.Length >= 3 AndAlso result.Bytes(0) = &HEF AndAlso result.Bytes(1) = &HBB AndAlso result.Bytes(2) = &HBF
        Try
            result.Text = StrictUtf8.GetString(result.Bytes, If(result.Bom, 3, 0), result.Bytes.Length - If(result.Bom, 3, 0))
        Catch ex As System.Text.DecoderFallbackException
            Throw New IO.InvalidDataException("options.txt 不是有效 UTF-8，已停止修改以保留原文件。", ex)
        End Try
        If result.Text.IndexOf(ChrW(0)) >= 0 Then Throw New IO.InvalidDataException("options.txt 包含无效字符。")
        If String.IsNullOrWhiteSpace(result.Text) Then Throw New IO.InvalidDataException("options.txt 为空，请先启动游戏并正常退出一次。")
        For Each line In Regex.Split(result.Text, "\r\n|\n|\r")
            Dim separator = line.IndexOf(":"c)
            If separator > 0 Then
                Dim key = line.Substring(0, separator)
                If result.Values.ContainsKey(key) Then result.DuplicateKeys.Add(key)
                result.Values(key) = line.Substring(separator + 1)
            End If
        Next
        Return result
    End Function

    Private Function RewriteOptions(document As OptionsDocument, changes As List(Of PerformanceSettingChange)) As Byte()
        Dim text = document.Text
        ' The first line break found sets the style used for appended lines; a file without one
        ' falls back to the platform newline.
        Dim newline = Regex.Match(text, "\r\n|\n|\r").Value
        If newline.Length = 0 Then newline = Environment.NewLine
        For Each change In changes
            If document.Values.ContainsKey(change.Key) Then
                ' Without Multiline, ^ matches only at the start of the text, and the lookbehind
                ' covers later lines. The match stops before the line break, so the original
                ' terminator is kept.
                Dim pattern As New Regex("(^|(?<=[\r\n]))" & Regex.Escape(change.Key) & ":[^\r\n]*", RegexOptions.CultureInvariant)
                ' A MatchEvaluator inserts the value literally, so "$" sequences are not treated
                ' as substitutions. Only the first match is replaced; duplicates were already
                ' rejected.
                text = pattern.Replace(text, Function(item) change.Key & ":" & change.After, 1)
            Else
                ' The text is terminated before appending, for example "a:1\nb:2" plus c:3 becomes
                ' "a:1\nb:2\nc:3\n".
                If text.Length > 0 AndAlso Not text.EndsWith(vbLf, StringComparison.Ordinal) AndAlso Not text.EndsWith(vbCr, StringComparison.Ordinal) Then text &= newline
                text &= change.Key & ":" & change.After & newline
            End If
        Next
        Dim updated = StrictUtf8.GetBytes(text)
        If document.Bom Then updated = New Byte() {&HEF, &HBB, &HBF}.Concat(updated).ToArray()
        ' The size is checked after the BOM is added back, so the result can always be read again
        ' by ReadBounded.
        If updated.Length > MaxOptionsBytes Then Throw New IO.InvalidDataException("更新后的 options.txt 超出大小限制。")
        Return updated
    End Function

    ''' <summary>
    ''' Order-sensitive, and it compares Key, Before and After but ignores Label. The right list
    ''' comes from a fresh preview, so it is not checked for Nothing.
    ''' </summary>
    Private Function SameChanges(left As List(Of PerformanceSettingChange), right As List(Of PerformanceSettingChange)) As Boolean
        If left Is Nothing OrElse left.Count <> right.Count Then Return False
        For index = 0 To left.Count - 1
            If left(index) Is Nothing OrElse left(index).Key <> right(index).Key OrElse left(index).Before <> right(index).Before OrElse left(index).After <> right(index).After Then Return False
        Next
        Return True
    End Function

    Private Function HashBytes(bytes As Byte()) As String
        Using hash = SHA256.Create()
            ' Produces lowercase hex without dashes, the exact form HashPattern and the receipts
            ' expect.
            Return BitConverter.ToString(hash.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Sub RequireHash(bytes As Byte(), expected As String)
        If Not String.Equals(HashBytes(bytes), expected, StringComparison.Ordinal) Then Throw New InvalidOperationException("options.txt 已被修改或备份校验失败；为保留后续修改，操作已停止。")
    End Sub

    Private Sub RequireCurrentHash(root As String, expected As String)
        ' Reads through ReadOptions, so a missing, oversized or undecodable file also fails the
        ' check.
        RequireHash(ReadOptions(root).Bytes, expected)
    End Sub

    Private Sub RequireGameStopped(root As String)
        If Not SnapshotGameGuard(root) Then Throw New InvalidOperationException("游戏、Java 或安装任务正在运行，无法修改性能设置。")
    End Sub

    ''' <summary>
    ''' Trailing separators are removed, except that a drive root keeps its own. For example, "C:\"
    ''' trims to "C:", which is shorter than the root, so "C:\" is used. "C:\Games\inst\" becomes
    ''' "C:\Games\inst".
    ''' </summary>
    Private Function NormalizePresetRoot(root As String) As String
        If String.IsNullOrWhiteSpace(root) OrElse Not IO.Path.IsPathRooted(root) Then Throw New ArgumentException("实例路径必须是绝对路径。")
        Dim full = IO.Path.GetFullPath(root)
        Dim trimmed = full.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        If trimmed.Length < IO.Path.GetPathRoot(full).Length Then trimmed = IO.Path.GetPathRoot(full)
        AssertSafePath(trimmed)
        If Not IO.Directory.Exists(trimmed) Then Throw New IO.DirectoryNotFoundException("实例目录不存在。")
        Return trimmed
    End Function

    Private Sub AssertSafePath(full As String)
        Dim startIndex = IO.Path.GetPathRoot(full).Length
        ' Each segment below the root is rejected if it ends in a dot or a space, or contains a
        ' colon.
        Dim segments = full.Substring(startIndex).Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        For Each segment In segments
            If segment.EndsWith(".", StringComparison.Ordinal) OrElse segment.EndsWith(" ", StringComparison.Ordinal) OrElse segment.Contains(":") Then Throw New IO.InvalidDataException("路径包含不安全的文件名。")
        Next
        ' Walks from the full path up to the root and rejects any existing element that is a
        ' reparse point. Elements that do not exist yet are skipped, so paths about to be created
        ' pass. The loop ends when GetDirectoryName returns Nothing at the root.
        Dim current = full
        Do While Not String.IsNullOrEmpty(current)
            Try
                If (IO.File.GetAttributes(current) And IO.FileAttributes.ReparsePoint) <> 0 Then Throw New IO.InvalidDataException("性能设置不支持目录联接或符号链接。")
            Catch ex As IO.FileNotFoundException
            Catch ex As IO.DirectoryNotFoundException
            End Try
            current = IO.Path.GetDirectoryName(current)
        Loop
    End Sub

    Private Function SafePath(parent As String, name As String) As String
        Dim path = IO.Path.Combine(parent, name)
        AssertSafePath(path)
        Return path
    End Function

    Private Function PresetStorage(root As String) As String
        Return SafePath(SafePath(root, ".rainbow-performance"), "presets")
    End Function

    Private Function ReceiptFolder(root As String, id As String) As String
        ' The id must be a 32-digit hex name, so it cannot reach outside the presets folder.
        If id Is Nothing OrElse Not ReceiptIdPattern.IsMatch(id) Then Throw New IO.InvalidDataException("无效的性能方案记录编号。")
        Return SafePath(PresetStorage(root), id)
    End Function

    Private Function OpenStateLock(root As String) As IO.FileStream
        Dim path = PresetStorage(root)
        IO.Directory.CreateDirectory(path)
        ' The caller keeps the stream open for the whole operation. FileShare.None is what makes
        ' it exclusive.
        Return New IO.FileStream(SafePath(path, "operation.lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
    End Function

    Private Function ReadBounded(filePath As String, limit As Integer) As Byte()
        AssertSafePath(filePath)
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' The size is checked before allocating, so an oversized file never gets a buffer.
            If stream.Length > limit Then Throw New IO.InvalidDataException("文件超过允许的大小：" & IO.Path.GetFileName(filePath))
            Dim result(CInt(stream.Length) - 1) As Byte
            Dim offset As Integer
            ' Read may return fewer bytes than asked. A zero return before the buffer is full
            ' means the file shrank while being read.
            While offset < result.Length
                Dim read = stream.Read(result, offset, result.Length - offset)
                If read = 0 Then Throw New IO.EndOfStreamException()
                offset += read
            End While
            Return result
        End Using
    End Function

    Private Sub WriteNewFile(filePath As String, bytes As Byte())
        AssertSafePath(filePath)
        ' CreateNew fails if the file exists. Flush(True) pushes the data to disk before the file
        ' is used.
        Using stream As New IO.FileStream(filePath, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush(True)
        End Using
    End Sub

    ''' <summary>
    ''' The temporary file sits beside options.txt so File.Replace stays on one volume. The game and
    ''' the hash are rechecked after the slow write, just before the swap. Here, expected is the
    ''' hash the target must still have at that moment.
    ''' </summary>
    Private Sub AtomicOptionsWrite(root As String, bytes As Byte(), expected As String)
        Dim target = SafePath(root, "options.txt")
        Dim temp = SafePath(root, ".rainbow-options-" & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            WriteNewFile(temp, bytes)
            RequireGameStopped(root)
            RequireCurrentHash(root, expected)
            AssertSafePath(target)
            IO.File.Replace(temp, target, Nothing)
        Finally
            ' Removes the temporary file whenever the swap did not consume it.
            If IO.File.Exists(temp) Then IO.File.Delete(temp)
        End Try
    End Sub

    Private Sub SaveReceipt(root As String, receipt As PerformancePresetReceipt)
        Dim folder = ReceiptFolder(root, receipt.Id)
        Dim target = SafePath(folder, "receipt.json")
        Dim temp = SafePath(folder, "receipt-" & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            WriteNewFile(temp, StrictUtf8.GetBytes(JsonConvert.SerializeObject(receipt, Formatting.Indented)))
            ' The first save has no target yet, and File.Replace needs an existing file, so Move
            ' is used instead.
            If IO.File.Exists(target) Then
                IO.File.Replace(temp, target, Nothing)
            Else
                IO.File.Move(temp, target)
            End If
        Finally
            If IO.File.Exists(temp) Then IO.File.Delete(temp)
        End Try
    End Sub

    Private Function ReadReceipt(root As String, id As String) As PerformancePresetReceipt
        ' Receipts are capped at 128 KiB and must be strict UTF-8.
        Dim text = StrictUtf8.GetString(ReadBounded(SafePath(ReceiptFolder(root, id), "receipt.json"), 131072))
        ' The depth limit and disabled type names keep the JSON to plain receipt data.
        Dim settings As New JsonSerializerSettings With {.MaxDepth = 12, .TypeNameHandling = TypeNameHandling.None}
        Dim receipt = JsonConvert.DeserializeObject(Of PerformancePresetReceipt)(text, settings)
        ' The stored Id must equal its folder name, both hashes must be well-formed, and the
        ' status must be one of the four known ones. Anything else throws, and History skips it.
        If receipt Is Nothing OrElse receipt.Id <> id OrElse Not receipt.OriginalExisted OrElse receipt.OriginalHash Is Nothing OrElse Not HashPattern.IsMatch(receipt.OriginalHash) OrElse
           receipt.OptionsSha256 Is Nothing OrElse Not HashPattern.IsMatch(receipt.OptionsSha256) OrElse
           Not {"prepared", "applied", "restoring", "restored"}.Contains(receipt.Status) Then Throw New IO.InvalidDataException("性能方案记录无效。")
        PresetName(receipt.PresetId)
        Return receipt
    End Function
End Module
