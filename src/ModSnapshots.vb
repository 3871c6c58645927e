' Creates and restores file-level backups of a game instance folder, limited to the saves, mods,
' config and defaultconfigs trees and four top-level settings files. SnapshotCreate and
' SnapshotRestore both normalize the root, hold an exclusive lock file in the snapshot storage
' folder, and refuse to run while an unfinished restore journal exists. Creation inventories the
' tree, copies and hashes each file into a pending folder, re-inventories to detect concurrent
' changes, writes the manifest and then renames the folder to its id. Restore validates the
' manifest and payload, takes a safety snapshot, stages the selected files, and swaps each
' top-level entry under a journal so that failures can be rolled back. Every path is built through
' SafeChild, which rejects traversal and reparse points.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModSnapshots

    ''' <summary>
    ''' Restore requires a non-zero mask made only of these bits. Selected maps a path to exactly
    ''' one bit from its first segment.
    ''' </summary>
    <Flags>
    Public Enum SnapshotCategories
        Saves = 1
        Mods = 2
        Configs = 4
    End Enum

    ''' <summary>
    ''' Serialized as manifest.json. Id, CreatedUtc, Reason and TotalBytes are inherited.
    ''' ReadManifest accepts only FormatVersion 1. Paths use forward slashes and are sorted
    ''' case-insensitively by Inventory.
    ''' </summary>
    Public Class SnapshotManifest
        Inherits SnapshotInfo
        Public Property FormatVersion As Integer = 1
        Public Property InstanceRoot As String
        Public Property Directories As New List(Of String)
        Public Property Files As New List(Of SnapshotFile)
    End Class

    ''' <summary>
    ''' SameInventory compares Length and LastWriteUtc. Sha256 is 64 lowercase hex characters,
    ''' filled in while the file is copied.
    ''' </summary>
    Public Class SnapshotFile
        Public Property RelativePath As String
        Public Property Length As Long
        Public Property LastWriteUtc As DateTime
        Public Property Sha256 As String
    End Class

    ''' <summary>
    ''' One journal entry per top-level entry. Rollback undoes only the moves whose flags are set.
    ''' </summary>
    Private Class RestoreStep
        Public Property Name As String
        Public Property HadOriginal As Boolean
        Public Property MovedOriginal As Boolean
        Public Property Installed As Boolean
    End Class

    ''' <summary>
    ''' Matches the id built in CreateCore: a UTC timestamp in yyyyMMdd-HHmmss form, a dash, and a
    ''' GUID in "N" form (32 lowercase hex characters). Names such as pending- and restore- never
    ''' match.
    ''' </summary>
    Private ReadOnly IdPattern As New Regex("^\d{8}-\d{6}-[a-f0-9]{32}$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' These two lists are the whole scope. Nothing else under the root is backed up, validated or
    ''' touched by a restore.
    ''' </summary>
    Private ReadOnly DirectoryRoots() As String = {"saves", "mods", "config", "defaultconfigs"}
    Private ReadOnly FileRoots() As String = {"options.txt", "optionsof.txt", "optionsshaders.txt", "servers.dat"}
    ''' <summary>
    ''' No BOM on write. throwOnInvalid makes malformed bytes in a manifest or journal raise an
    ''' error instead of being silently replaced.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(False, True)

    Public Function SnapshotStoragePath(root As String) As String
        Return SafeChild(NormalizeRoot(root), ".rainbow-snapshots")
    End Function

    ''' <summary>
    ''' Takes no lock. Folders with a non-matching name or a manifest that fails validation are
    ''' skipped silently, so one corrupt snapshot does not hide the rest. Results are sorted newest
    ''' first.
    ''' </summary>
    Public Function SnapshotList(root As String) As List(Of SnapshotInfo)
        root = NormalizeRoot(root)
        Dim storage = SnapshotStoragePath(root)
        Dim result As New List(Of SnapshotInfo)
        If Not Directory.Exists(storage) Then Return result
        For Each dir As String In Directory.GetDirectories(storage)
            Dim id = Path.GetFileName(dir)
            If Not IdPattern.IsMatch(id) Then Continue For
            Try
                result.Add(ReadManifest(root, id))
            Catch ex As IOException
            Catch ex As InvalidDataException
            Catch ex As OverflowException
            Catch ex As JsonException
            Catch ex As UnauthorizedAccessException
            Catch ex As ArgumentException
            End Try
        Next
        Return result.OrderByDescending(Function(item) item.CreatedUtc).ToList
    End Function

    ''' <summary>
    ''' When guard returns False, the operation throws. It is checked before the lock is taken and
    ''' again throughout the copy.
    ''' </summary>
    Public Function SnapshotCreate(root As String, reason As String, Optional guard As Func(Of Boolean) = Nothing) As SnapshotInfo
        root = NormalizeRoot(root)
        CheckGuard(guard)
        Using Operation = OpenOperation(root)
            CheckPendingRestore(root)
            Return CreateCore(root, reason, guard)
        End Using
    End Function

    ''' <summary>
    ''' Returns the safety snapshot taken just before the swap, not the restored one, so the caller
    ''' can undo the restore.
    ''' </summary>
    Public Function SnapshotRestore(root As String, id As String, categories As SnapshotCategories, Optional guard As Func(Of Boolean) = Nothing) As SnapshotInfo
        root = NormalizeRoot(root)
        ' For example, 3 (Saves|Mods) is accepted, while 0 or 8 is rejected.
        If categories = 0 OrElse (categories And Not (SnapshotCategories.Saves Or SnapshotCategories.Mods Or SnapshotCategories.Configs)) <> 0 Then Throw New ArgumentException("请至少选择存档、模组或配置中的一项。")
        CheckGuard(guard)
        Using Operation = OpenOperation(root)
            CheckPendingRestore(root)
            Dim manifest = ReadManifest(root, id)
            ' The whole payload is verified before anything under the root changes. A corrupt
            ' snapshot therefore fails with the game files untouched.
            VerifyPayload(root, manifest, guard)
            ' The safety snapshot covers every category, whatever was selected.
            Dim safety = CreateCore(root, "恢复前自动备份 · " & id, guard)
            Dim storage = SnapshotStoragePath(root)
            ' CheckPendingRestore finds transaction folders by this prefix.
            Dim transaction = SafeChild(storage, "restore-" & Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(transaction)
            Dim staged = SafeChild(transaction, "staged"), original = SafeChild(transaction, "original")
            Directory.CreateDirectory(staged) : Directory.CreateDirectory(original)
            Dim steps As New List(Of RestoreStep)
            Dim payload = SafeChild(SafeChild(storage, id), "payload")
            Dim status = "preparing"
            Try
                ' Empty directories are created explicitly, because CopyVerified only creates the
                ' parents of files.
                For Each dir As String In manifest.Directories
                    If Selected(dir, categories) Then Directory.CreateDirectory(SafeChild(staged, dir))
                Next
                For Each item In manifest.Files
                    If Selected(item.RelativePath, categories) Then
                        CheckGuard(guard)
                        ' Passing the manifest hash makes a payload file that changed after
                        ' VerifyPayload fail here.
                        CopyVerified(SafeChild(payload, item.RelativePath), SafeChild(staged, item.RelativePath), item.Sha256)
                    End If
                Next
                ' A step is added for each selected top-level root, even one missing from the
                ' snapshot. For such a root the current entry is moved aside and nothing is
                ' installed, so it ends up absent. The Configs bit covers config, defaultconfigs
                ' and all four root files.
                For Each item In DirectoryRoots.Concat(FileRoots)
                    If Selected(item, categories) Then
                        steps.Add(New RestoreStep With {.Name = item, .HadOriginal = Exists(SafeChild(root, item))})
                    End If
                Next
                ' The journal is written before any game file moves, so an interruption from here
                ' on leaves a non-final status behind.
                WriteJournal(transaction, "ready", id, safety.Id, steps)
                CheckGuard(guard)
                For Each [step] In steps
                    CheckGuard(guard)
                    Dim current = SafeChild(root, [step].Name), backup = SafeChild(original, [step].Name), replacement = SafeChild(staged, [step].Name)
                    ValidateTree(current)
                    ' The status is written before each move. After a crash it names the step in
                    ' progress, and CheckPendingRestore blocks later operations until someone
                    ' deals with it.
                    status = "moving_original:" & [step].Name : WriteJournal(transaction, status, id, safety.Id, steps)
                    If [step].HadOriginal Then MovePath(current, backup) : [step].MovedOriginal = True
                    status = "installing:" & [step].Name : WriteJournal(transaction, status, id, safety.Id, steps)
                    ' The flags are set only after a move succeeds, which is what rollback relies
                    ' on.
                    If Exists(replacement) Then MovePath(replacement, current) : [step].Installed = True
                    WriteJournal(transaction, "installed:" & [step].Name, id, safety.Id, steps)
                Next
                CheckGuard(guard)
                WriteJournal(transaction, "completed", id, safety.Id, steps)
                ' Deletion is best effort. A leftover folder whose journal says completed is
                ' ignored by CheckPendingRestore.
                TryDeleteTree(transaction)
                Return safety
            Catch ex As Exception
                ' Rollback runs in reverse order. It moves each installed entry back into staged,
                ' then returns the original to its place.
                Dim rollbackEx As Exception = Nothing
                Try
                    ' A guard refusal here throws into the inner handler, so the transaction
                    ' folder and its journal are kept.
                    CheckGuard(guard)
                    For Each [step] In steps.AsEnumerable.Reverse
                        CheckGuard(guard)
                        Dim current = SafeChild(root, [step].Name)
                        If [step].Installed AndAlso Exists(current) Then MovePath(current, SafeChild(staged, [step].Name))
                        If [step].MovedOriginal Then MovePath(SafeChild(original, [step].Name), current)
                    Next
                    WriteJournal(transaction, "rolled_back", id, safety.Id, steps)
                    TryDeleteTree(transaction)
                Catch inner As Exception
                    rollbackEx = inner
                End Try
                ' The journal keeps its last non-final status, so further snapshot operations stay
                ' blocked until the recorded state is sorted out.
                If rollbackEx IsNot Nothing Then Throw New IOException("恢复中止，原文件和恢复记录保留在：" & transaction & "。请关闭游戏后按记录处理；恢复前快照：" & safety.Id, New AggregateException(ex, rollbackEx))
                Throw New IOException("恢复未完成，已保留恢复前的状态。" & ex.Message, ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' A blank reason becomes the default text. Longer reasons are cut to 500 characters.
    ''' </summary>
    Private Function CreateCore(root As String, reason As String, guard As Func(Of Boolean)) As SnapshotInfo
        CheckGuard(guard)
        If String.IsNullOrWhiteSpace(reason) Then reason = "手动快照"
        If reason.Length > 500 Then reason = reason.Substring(0, 500)
        Dim manifest = Inventory(root, guard)
        ' CreatedUtc is read separately and may differ slightly from the timestamp in the id.
        manifest.Id = DateTime.UtcNow.ToString("yyyyMMdd-HHmmss") & "-" & Guid.NewGuid.ToString("N")
        manifest.CreatedUtc = DateTime.UtcNow
        manifest.Reason = reason
        manifest.InstanceRoot = root
        Dim storage = SnapshotStoragePath(root), pending = SafeChild(storage, "pending-" & manifest.Id)
        Directory.CreateDirectory(pending)
        Try
            Dim drive = New DriveInfo(Path.GetPathRoot(storage))
            ' Requires TotalBytes plus 16 MiB of free space. For example, 1 GiB of files needs at
            ' least 1 GiB + 16 MiB free. The check is skipped when the drive reports not ready.
            If drive.IsReady AndAlso drive.AvailableFreeSpace < manifest.TotalBytes + 16 * 1024 * 1024 Then Throw New IOException("磁盘剩余空间不足，无法完整备份。原操作已停止。")
            Dim payload = SafeChild(pending, "payload")
            Directory.CreateDirectory(payload)
            For Each dir As String In manifest.Directories
                Directory.CreateDirectory(SafeChild(payload, dir))
            Next
            For Each item In manifest.Files
                CheckGuard(guard)
                ' Passing Nothing means the hash is computed from the source rather than compared
                ' to an expected value.
                item.Sha256 = CopyVerified(SafeChild(root, item.RelativePath), SafeChild(payload, item.RelativePath), Nothing)
                ' The copy gets the recorded source timestamp, so the payload mirrors the
                ' manifest.
                File.SetLastWriteTimeUtc(SafeChild(payload, item.RelativePath), item.LastWriteUtc)
            Next
            ' The second inventory catches files added, removed, resized or rewritten during the
            ' copy. Hashes are not compared.
            Dim after = Inventory(root, guard)
            If Not SameInventory(manifest, after) Then Throw New IOException("备份期间游戏文件发生变化，请关闭游戏及编辑器后重试。")
            WriteJsonNew(SafeChild(pending, "manifest.json"), manifest)
            CheckGuard(guard)
            ' The rename publishes the snapshot. Until then the pending- name is invisible to
            ' SnapshotList.
            MovePath(pending, SafeChild(storage, manifest.Id))
            Return manifest
        Catch
            TryDeleteTree(pending)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Throws if a directory root is a file or a file root is a directory. Sorting with
    ''' OrdinalIgnoreCase lets SameInventory compare entries by position.
    ''' </summary>
    Private Function Inventory(root As String, guard As Func(Of Boolean)) As SnapshotManifest
        Dim manifest As New SnapshotManifest
        For Each item In DirectoryRoots
            Dim fullPath = SafeChild(root, item)
            If File.Exists(fullPath) Then Throw New IOException("预期目录却发现文件：" & item)
            If Directory.Exists(fullPath) Then ScanDirectory(root, item, manifest, guard)
        Next
        For Each item In FileRoots
            Dim fullPath = SafeChild(root, item)
            If Directory.Exists(fullPath) Then Throw New IOException("预期配置文件却发现目录：" & item)
            If File.Exists(fullPath) Then AddFile(root, item, manifest, guard)
        Next
        manifest.Directories = manifest.Directories.OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList
        manifest.Files = manifest.Files.OrderBy(Function(item) item.RelativePath, StringComparer.OrdinalIgnoreCase).ToList
        Return manifest
    End Function

    ''' <summary>
    ''' Each directory is recorded before its children, depth first, with segments joined by "/".
    ''' </summary>
    Private Sub ScanDirectory(root As String, relative As String, manifest As SnapshotManifest, guard As Func(Of Boolean))
        CheckGuard(guard)
        Dim full = SafeChild(root, relative)
        manifest.Directories.Add(relative)
        For Each dir As String In Directory.GetDirectories(full)
            ScanDirectory(root, relative & "/" & Path.GetFileName(dir), manifest, guard)
        Next
        For Each filePath In Directory.GetFiles(full)
            AddFile(root, relative & "/" & Path.GetFileName(filePath), manifest, guard)
        Next
    End Sub

    Private Sub AddFile(root As String, relative As String, manifest As SnapshotManifest, guard As Func(Of Boolean))
        CheckGuard(guard)
        Dim info As New FileInfo(SafeChild(root, relative))
        manifest.Files.Add(New SnapshotFile With {.RelativePath = relative, .Length = info.Length, .LastWriteUtc = info.LastWriteTimeUtc})
        manifest.TotalBytes += info.Length
    End Sub

    ''' <summary>
    ''' Assumes both manifests were sorted by Inventory. Directories are compared in sequence, and
    ''' files pairwise by path, length and timestamp.
    ''' </summary>
    Private Function SameInventory(first As SnapshotManifest, second As SnapshotManifest) As Boolean
        If Not first.Directories.SequenceEqual(second.Directories, StringComparer.OrdinalIgnoreCase) OrElse first.Files.Count <> second.Files.Count Then Return False
        For index = 0 To first.Files.Count - 1
            Dim firstFile = first.Files(index), secondFile = second.Files(index)
            If Not String.Equals(firstFile.RelativePath, secondFile.RelativePath, StringComparison.OrdinalIgnoreCase) OrElse firstFile.Length <> secondFile.Length OrElse firstFile.LastWriteUtc <> secondFile.LastWriteUtc Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Rejects any manifest that could steer paths outside the snapshot or that is inconsistent
    ''' with itself.
    ''' </summary>
    Private Function ReadManifest(root As String, id As String) As SnapshotManifest
        If id Is Nothing OrElse Not IdPattern.IsMatch(id) Then Throw New ArgumentException("快照编号无效。")
        Dim snapshotFolder = SafeChild(SnapshotStoragePath(root), id)
        Dim fullPath = SafeChild(snapshotFolder, "manifest.json")
        ' Size is capped at 32 MiB before the file is read.
        If New FileInfo(fullPath).Length > 32 * 1024 * 1024 Then Throw New InvalidDataException("快照清单过大。")
        ' TypeNameHandling.None stops the JSON from choosing types, and MaxDepth limits nesting.
        Dim manifest = JsonConvert.DeserializeObject(Of SnapshotManifest)(File.ReadAllText(fullPath, Utf8), New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.None, .MaxDepth = 20})
        ' InstanceRoot must equal the normalized root. A snapshot folder copied into another
        ' instance is rejected.
        If manifest Is Nothing OrElse manifest.FormatVersion <> 1 OrElse manifest.Id <> id OrElse Not String.Equals(manifest.InstanceRoot, root, StringComparison.OrdinalIgnoreCase) OrElse manifest.Files Is Nothing OrElse manifest.Directories Is Nothing Then Throw New InvalidDataException("快照清单不属于当前实例或格式无效。")
        Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each dir As String In manifest.Directories
            If Not IsDirectoryRelative(dir) OrElse Not paths.Add(dir) Then Throw New InvalidDataException("快照目录清单无效。")
            ' Called only for its checks; the returned path is discarded.
            SafeChild(snapshotFolder, "payload/" & dir)
        Next
        Dim directories As New HashSet(Of String)(manifest.Directories, StringComparer.OrdinalIgnoreCase)
        Dim total As Long = 0
        For Each item In manifest.Files
            ' paths already holds the directories. A file that repeats a directory path or another
            ' file path is rejected.
            If item Is Nothing OrElse item.Length < 0 OrElse item.Sha256 Is Nothing OrElse Not Regex.IsMatch(item.Sha256, "^[a-f0-9]{64}$") OrElse Not IsFileRelative(item.RelativePath) OrElse Not paths.Add(item.RelativePath) Then Throw New InvalidDataException("快照文件清单无效。")
            SafeChild(snapshotFolder, "payload/" & item.RelativePath)
            Dim parent = item.RelativePath.LastIndexOf("/"c)
            ' Top-level files such as servers.dat contain no "/", so they skip the parent check.
            If parent >= 0 AndAlso Not directories.Contains(item.RelativePath.Substring(0, parent)) Then Throw New InvalidDataException("快照缺少父目录。")
            total += item.Length
        Next
        ' For example, "saves/a/b" requires "saves/a" to be listed, and "saves/a" requires
        ' "saves".
        For Each dir As String In manifest.Directories
            Dim parent = dir.LastIndexOf("/"c)
            If parent >= 0 AndAlso Not directories.Contains(dir.Substring(0, parent)) Then Throw New InvalidDataException("快照缺少父目录。")
        Next
        ' TotalBytes must equal the sum of the file lengths.
        If total <> manifest.TotalBytes Then Throw New InvalidDataException("快照大小与清单不一致。")
        Return manifest
    End Function

    Private Sub VerifyPayload(root As String, manifest As SnapshotManifest, guard As Func(Of Boolean))
        Dim payload = SafeChild(SafeChild(SnapshotStoragePath(root), manifest.Id), "payload")
        If Not Directory.Exists(payload) Then Throw New InvalidDataException("快照数据目录缺失。")
        For Each dir As String In manifest.Directories
            If Not Directory.Exists(SafeChild(payload, dir)) Then Throw New InvalidDataException("快照目录缺失：" & dir)
        Next
        For Each item In manifest.Files
            CheckGuard(guard)
            Dim full = SafeChild(payload, item.RelativePath)
            If Not File.Exists(full) OrElse New FileInfo(full).Length <> item.Length OrElse FileHash(full) <> item.Sha256 Then Throw New InvalidDataException("快照校验失败，未修改游戏文件：" & item.RelativePath)
        Next
    End Sub

    ''' <summary>
    ''' For example, "saves/w/level.dat" maps to Saves, "mods/x.jar" to Mods, and "defaultconfigs/a"
    ''' or "servers.dat" to Configs.
    ''' </summary>
    Private Function Selected(relative As String, categories As SnapshotCategories) As Boolean
        Dim top = relative.Split("/"c)(0)
        Dim mask = If(top.Equals("saves", StringComparison.OrdinalIgnoreCase), SnapshotCategories.Saves, If(top.Equals("mods", StringComparison.OrdinalIgnoreCase), SnapshotCategories.Mods, SnapshotCategories.Configs))
        Return (mask And categories) <> 0
    End Function

    ''' <summary>
    ''' Only the first segment is checked here. SafeChild validates the rest.
    ''' </summary>
    Private Function IsDirectoryRelative(relative As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(relative) AndAlso DirectoryRoots.Contains(relative.Split("/"c)(0), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A file path must either sit below a directory root or be exactly one of the file roots. For
    ''' example, "saves" alone fails.
    ''' </summary>
    Private Function IsFileRelative(relative As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(relative) AndAlso ((relative.Contains("/") AndAlso IsDirectoryRelative(relative)) OrElse FileRoots.Contains(relative, StringComparer.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Returns an absolute path with no trailing separator. For example, "C:\" becomes "C:", whose
    ''' length equals its root's, so it is rejected, while "C:\Games" is accepted.
    ''' </summary>
    Private Function NormalizeRoot(root As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New ArgumentException("游戏目录为空。")
        Dim full = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If full.Length <= Path.GetPathRoot(full).TrimEnd(Path.DirectorySeparatorChar).Length OrElse Not Directory.Exists(full) Then Throw New IOException("游戏目录不存在或不能是磁盘根目录。")
        RejectReparse(full)
        Return full
    End Function

    ''' <summary>
    ''' Accepts only "/"-separated relative paths. Segments must be non-empty, not "." or "..", must
    ''' not end in a dot or space, and must contain no invalid characters. The combined path must
    ''' start with root plus a separator, and no component on the way up may be a reparse point.
    ''' </summary>
    Private Function SafeChild(root As String, relative As String) As String
        If String.IsNullOrWhiteSpace(relative) OrElse relative.Contains("\") OrElse Path.IsPathRooted(relative) Then Throw New InvalidDataException("快照相对路径无效。")
        For Each item In relative.Split("/"c)
            If item.Length = 0 OrElse item = "." OrElse item = ".." OrElse item.EndsWith(".") OrElse item.EndsWith(" ") OrElse item.IndexOfAny(Path.GetInvalidFileNameChars) >= 0 Then Throw New InvalidDataException("快照路径越界或包含非法字符。")
        Next
        Dim full = Path.GetFullPath(Path.Combine(root, relative.Replace("/"c, Path.DirectorySeparatorChar)))
        If Not full.StartsWith(root.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("快照路径超出允许范围。")
        RejectReparse(full)
        Return full
    End Function

    ''' <summary>
    ''' Checks the path and every ancestor up to the volume root. Components that do not exist yet
    ''' are skipped, so paths for new files still pass.
    ''' </summary>
    Private Sub RejectReparse(full As String)
        Dim current = full
        While Not String.IsNullOrEmpty(current)
            Try
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("快照不处理目录联接或符号链接：" & current)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            current = Path.GetDirectoryName(current)
        End While
    End Sub

    ''' <summary>
    ''' FileShare.None makes the lock exclusive while the stream is open. A second concurrent create
    ''' or restore fails and gets the busy message.
    ''' </summary>
    Private Function OpenOperation(root As String) As FileStream
        Dim storage = SnapshotStoragePath(root)
        Directory.CreateDirectory(storage)
        Try
            Return New FileStream(SafeChild(storage, "operation.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
            Throw New IOException("此实例正在创建或恢复快照，请稍后再试。", ex)
        End Try
    End Function

    ''' <summary>
    ''' A restore- folder without recovery.json is ignored. Any other status than completed or
    ''' rolled_back blocks the operation.
    ''' </summary>
    Private Sub CheckPendingRestore(root As String)
        For Each transaction In Directory.GetDirectories(SnapshotStoragePath(root), "restore-*")
            RejectReparse(transaction)
            Dim journal = SafeChild(transaction, "recovery.json")
            If File.Exists(journal) Then
                Dim status = JObject.Parse(File.ReadAllText(journal, Utf8)).Value(Of String)("status")
                If status <> "completed" AndAlso status <> "rolled_back" Then Throw New IOException("检测到未完成的恢复。原文件和恢复记录保留在：" & transaction & "。请先处理该恢复记录。")
            End If
        Next
    End Sub

    ''' <summary>
    ''' CreateNew fails if the destination already exists. The data is flushed to disk before any
    ''' hashing.
    ''' </summary>
    Private Function CopyVerified(source As String, destination As String, expected As String) As String
        RejectReparse(source) : RejectReparse(destination)
        Directory.CreateDirectory(Path.GetDirectoryName(destination))
        Using input As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using output As New FileStream(destination, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                input.CopyTo(output, 1024 * 1024)
                output.Flush(True)
            End Using
            ' The source is hashed after copying. If it changed during the copy, the destination
            ' hash will not match and the write check fails.
            input.Position = 0
            Dim actual As String
            Using sha As SHA256 = SHA256.Create
                actual = BitConverter.ToString(sha.ComputeHash(input)).Replace("-", "").ToLowerInvariant
            End Using
            If expected IsNot Nothing AndAlso actual <> expected Then Throw New InvalidDataException("快照文件在读取时发生变化。")
            If FileHash(destination) <> actual Then Throw New IOException("快照写入校验失败。")
            Return actual
        End Using
    End Function

    ''' <summary>
    ''' Returns lowercase hex without separators, the same format stored in the manifest.
    ''' </summary>
    Private Function FileHash(full As String) As String
        RejectReparse(full)
        Using input As New FileStream(full, FileMode.Open, FileAccess.Read, FileShare.Read)
            Using sha As SHA256 = SHA256.Create
                Return BitConverter.ToString(sha.ComputeHash(input)).Replace("-", "").ToLowerInvariant
            End Using
        End Using
    End Function

    ''' <summary>
    ''' CreateNew refuses to overwrite. Flush(True) pushes the bytes to disk before returning.
    ''' </summary>
    Private Sub WriteJsonNew(full As String, value As Object)
        Dim bytes = Utf8.GetBytes(JsonConvert.SerializeObject(value, Formatting.Indented))
        Using stream As New FileStream(full, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            stream.Write(bytes, 0, bytes.Length)
            stream.Flush(True)
        End Using
    End Sub

    ''' <summary>
    ''' A full temporary receipt is written first and then replaces the journal in one step, so a
    ''' reader never sees a half-written journal. The first write uses a move because File.Replace
    ''' needs an existing target.
    ''' </summary>
    Private Sub WriteJournal(transaction As String, status As String, id As String, safetyId As String, steps As List(Of RestoreStep))
        Dim journal = SafeChild(transaction, "recovery.json")
        Dim receipt = SafeChild(transaction, "receipt-" & Guid.NewGuid.ToString("N") & ".tmp")
        WriteJsonNew(receipt, New With {.status = status, .snapshotId = id, .safetyId = safetyId, .steps = steps})
        If File.Exists(journal) Then
            File.Replace(receipt, journal, Nothing)
        Else
            File.Move(receipt, journal)
        End If
    End Sub

    ''' <summary>
    ''' Makes up to four attempts, waiting 100, 200 and 300 ms between them. A retry happens only
    ''' while the source still exists and the destination does not, meaning nothing has moved yet.
    ''' The tree is validated again before each retry.
    ''' </summary>
    Private Sub MovePath(source As String, destination As String)
        ValidateTree(source) : RejectReparse(destination)
        For attempt = 0 To 3
            Try
                If Directory.Exists(source) Then
                    Directory.Move(source, destination)
                Else
                    File.Move(source, destination)
                End If
                Exit Sub
            Catch ex As IOException
                If attempt = 3 OrElse Not Exists(source) OrElse Exists(destination) Then Throw
            Catch ex As UnauthorizedAccessException
                If attempt = 3 OrElse Not Exists(source) OrElse Exists(destination) Then Throw
            End Try
            Threading.Thread.Sleep(100 * (attempt + 1)) : ValidateTree(source) : RejectReparse(destination)
        Next
    End Sub

    ''' <summary>
    ''' Recursively runs RejectReparse on every entry, so a link deep inside a tree stops the move.
    ''' </summary>
    Private Sub ValidateTree(full As String)
        RejectReparse(full)
        If Directory.Exists(full) Then
            For Each child In Directory.GetFileSystemEntries(full)
                ValidateTree(child)
            Next
        End If
    End Sub

    Private Sub CheckGuard(guard As Func(Of Boolean))
        If guard IsNot Nothing AndAlso Not guard() Then Throw New IOException("游戏正在运行或实例正在修改，请关闭游戏并等待其他任务结束后重试。")
    End Sub

    ''' <summary>
    ''' Runs the reparse check before testing, so a link never counts as existing.
    ''' </summary>
    Private Function Exists(full As String) As Boolean
        RejectReparse(full)
        Return File.Exists(full) OrElse Directory.Exists(full)
    End Function

    ''' <summary>
    ''' Only deletes pending- or restore- folders that sit directly in .rainbow-snapshots. Errors
    ''' are swallowed, so cleanup never masks the original result.
    ''' </summary>
    Private Sub TryDeleteTree(full As String)
        Try
            Dim name = Path.GetFileName(full)
            If Not name.StartsWith("pending-", StringComparison.Ordinal) AndAlso Not name.StartsWith("restore-", StringComparison.Ordinal) Then Exit Sub
            If Path.GetFileName(Path.GetDirectoryName(full)) <> ".rainbow-snapshots" Then Exit Sub
            ValidateTree(full)
            If Directory.Exists(full) Then Directory.Delete(full, True)
        Catch
        End Try
    End Sub

End Module
