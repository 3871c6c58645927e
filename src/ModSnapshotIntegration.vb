''' <summary>
''' Protects mod-folder changes and snapshot work on a single Minecraft instance. Mod paths are
''' validated so they stay inside the instance's mods folder, with no unsafe names and no reparse
''' points, and the mods tree is hashed with SHA-256 so that a later check can detect additions,
''' removals or content changes. One lock and one table keyed by the normalized instance root
''' serialize operations; each entry is owned by a single thread and may be entered again by that
''' thread. The same lock gates game launches and install acquisition. SnapshotWithBackup takes the
''' lease, checks the game state, calls SnapshotCreate, checks again, and then runs the mutation.
''' </summary>
Public Module ModSnapshotIntegration

    ''' <summary>
    ''' One lock covers the operation table and the launch and install checks, so no lease can
    ''' appear between a count check and the action that follows it.
    ''' </summary>
    Private ReadOnly OperationGate As New Object
    Private ReadOnly Operations As New Dictionary(Of String, OperationState)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Throws on every failure instead of returning a flag. The returned path is the normalized
    ''' full path, which the fingerprint code uses as its dictionary key.
    ''' </summary>
    Public Function SnapshotValidateModPath(Root As String, FilePath As String, Optional RequireExisting As Boolean = False) As String
        Dim InstanceMods = IO.Path.Combine(OperationKey(Root), "mods")
        If String.IsNullOrWhiteSpace(FilePath) Then Throw New IO.InvalidDataException("Mod 路径为空。")
        If Not IO.Path.IsPathRooted(FilePath) Then Throw New IO.InvalidDataException("Mod 路径必须是绝对路径。")
        Dim FilePathRoot = IO.Path.GetPathRoot(FilePath)
        ' Runs on the raw input because GetFullPath on Windows trims trailing dots and spaces. The
        ' colon test catches alternate data stream names such as "a.jar:x". The root, such as
        ' "C:\", is cut off first so its own colon passes.
        Dim Segments = FilePath.Substring(FilePathRoot.Length).Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        For Each Segment In Segments
            If Segment.EndsWith(".", StringComparison.Ordinal) OrElse
               Segment.EndsWith(" ", StringComparison.Ordinal) OrElse
               Segment.Contains(":") Then
                Throw New IO.InvalidDataException("Mod 路径包含不安全的文件名。")
            End If
        Next
        Dim Full = IO.Path.GetFullPath(FilePath)
        ' The appended separator stops a sibling such as "mods2" from passing, and it also rejects
        ' the mods folder itself.
        If Not Full.StartsWith(InstanceMods & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.InvalidDataException("Mod 路径不属于当前实例的 mods 目录。")
        End If
        Dim FullRoot = IO.Path.GetPathRoot(Full)
        Dim FullSegments = Full.Substring(FullRoot.Length).Split(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        ' Repeated on the resolved path, which now includes the instance root's own segments and
        ' whatever any ".." parts resolved to.
        For Each Segment In FullSegments
            If Segment.EndsWith(".", StringComparison.Ordinal) OrElse
               Segment.EndsWith(" ", StringComparison.Ordinal) OrElse
               Segment.Contains(":") Then
                Throw New IO.InvalidDataException("Mod 路径包含不安全的文件名。")
            End If
        Next
        ' Checks every ancestor, not just the file.
        SnapshotAssertNoReparse(Full)
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(Full)) Then Throw New IO.DirectoryNotFoundException("Mod 的目标文件夹不存在。")
        If IO.Directory.Exists(Full) Then Throw New IO.InvalidDataException("Mod 文件路径指向了文件夹。")
        If RequireExisting AndAlso Not IO.File.Exists(Full) Then Throw New IO.FileNotFoundException("更新前的 Mod 已不存在，请刷新列表后重试。", Full)
        Return Full
    End Function

    ''' <summary>
    ''' Walks from the path up to its drive root, where GetDirectoryName returns Nothing and the
    ''' loop ends. Missing entries are skipped, so paths that do not exist yet can be checked.
    ''' </summary>
    Private Sub SnapshotAssertNoReparse(Full As String)
        Dim CurrentPath = IO.Path.GetFullPath(Full)
        Do Until String.IsNullOrEmpty(CurrentPath)
            Try
                ' For example, if "C:\inst\mods" is a junction, this throws for any file beneath
                ' it even when the file itself is plain.
                If (IO.File.GetAttributes(CurrentPath) And IO.FileAttributes.ReparsePoint) <> 0 Then
                    Throw New IO.InvalidDataException("Mod 路径包含目录联接或符号链接，已停止更新。")
                End If
            Catch ex As IO.FileNotFoundException
            Catch ex As IO.DirectoryNotFoundException
            End Try
            CurrentPath = IO.Path.GetDirectoryName(CurrentPath)
        Loop
    End Sub

    Public NotInheritable Class SnapshotModFingerprint
        Friend ReadOnly Root As String
        ''' <summary>
        ''' Maps each full path to an uppercase hex hash with the hyphens removed. The key comparer
        ''' ignores case, matching the path checks.
        ''' </summary>
        Friend ReadOnly Files As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend Sub New(Value As String)
            Root = Value
        End Sub
    End Class

    Public Function SnapshotCaptureModFingerprint(Root As String) As SnapshotModFingerprint
        ' The root is normalized so that SnapshotRequireModFingerprint can compare it with a
        ' freshly computed key.
        Dim Result As New SnapshotModFingerprint(OperationKey(Root))
        Dim InstanceMods = IO.Path.Combine(Result.Root, "mods")
        SnapshotAssertNoReparse(InstanceMods)
        If Not IO.Directory.Exists(InstanceMods) Then Throw New IO.DirectoryNotFoundException("实例的 mods 目录不存在。")
        SnapshotScanModFingerprint(Result, InstanceMods)
        Return Result
    End Function

    Private Sub SnapshotScanModFingerprint(Fingerprint As SnapshotModFingerprint, Folder As String)
        SnapshotAssertNoReparse(Folder)
        ' Hashes files first and then recurses into subfolders. Each listed file is revalidated
        ' with RequireExisting, so a file removed after listing makes the whole capture throw.
        For Each FilePath In IO.Directory.GetFiles(Folder)
            Dim Full = SnapshotValidateModPath(Fingerprint.Root, FilePath, True)
            ' FileShare.Read lets other readers in but refuses any writer while the hash is
            ' computed.
            Using FileStream As New IO.FileStream(Full, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Using Sha = Security.Cryptography.SHA256.Create()
                    Fingerprint.Files.Add(Full, BitConverter.ToString(Sha.ComputeHash(FileStream)).Replace("-", ""))
                End Using
            End Using
            ' Checked again after hashing because a reparse point could have been swapped in
            ' between validation and opening.
            SnapshotAssertNoReparse(Full)
        Next
        For Each SubFolder In IO.Directory.GetDirectories(Folder)
            SnapshotScanModFingerprint(Fingerprint, SubFolder)
        Next
    End Sub

    Public Sub SnapshotRequireModFingerprint(Root As String, Expected As SnapshotModFingerprint)
        If Expected Is Nothing OrElse Not String.Equals(Expected.Root, OperationKey(Root), StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.InvalidDataException("Mod 更新指纹不属于当前实例。")
        End If
        Dim Actual = SnapshotCaptureModFingerprint(Root)
        ' Equal counts plus every expected key found with an equal hash means the two sets are
        ' identical. For example, adding one file and removing another keeps the count at 3, but
        ' the removed key then fails the lookup below.
        If Actual.Files.Count <> Expected.Files.Count Then
            Throw New InvalidOperationException("下载期间 Mod 文件已新增或移除，可能已恢复快照。更新已停止，请刷新 Mod 列表后重试。")
        End If
        For Each Pair In Expected.Files
            Dim CurrentHash As String = Nothing
            If Not Actual.Files.TryGetValue(Pair.Key, CurrentHash) OrElse Not String.Equals(Pair.Value, CurrentHash, StringComparison.Ordinal) Then
                Throw New InvalidOperationException("下载期间 Mod 内容已改变，可能已恢复快照。更新已停止，请刷新 Mod 列表后重试。")
            End If
        Next
    End Sub

    Private Class OperationState
        ''' <summary>
        ''' Owner is the managed thread ID, and Depth counts the leases that thread holds that are
        ''' not yet disposed.
        ''' </summary>
        Public Owner As Integer
        Public Depth As Integer
    End Class

    Private NotInheritable Class OperationLease
        Implements IDisposable
        Private ReadOnly Key As String
        Private ReadOnly Owner As Integer
        Private Disposed As Integer
        Public Sub New(Value As String, OwnerThread As Integer)
            Key = Value
            Owner = OwnerThread
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the first Dispose call gets past this line, so a lease disposed twice lowers
            ' Depth once.
            If Threading.Interlocked.Exchange(Disposed, 1) <> 0 Then Exit Sub
            SyncLock OperationGate
                Dim Current As OperationState = Nothing
                If Not Operations.TryGetValue(Key, Current) OrElse Current.Owner <> Owner Then Exit Sub
                Current.Depth -= 1
                ' For example, an outer lease sets Depth to 1 and a nested one raises it to 2.
                ' Disposing the inner lease drops it to 1, and disposing the outer one reaches 0
                ' and frees the instance.
                If Current.Depth = 0 Then Operations.Remove(Key)
            End SyncLock
        End Sub
    End Class

    Private Function OperationKey(Root As String) As String
        If String.IsNullOrWhiteSpace(Root) Then Throw New IO.InvalidDataException("未选择 Minecraft 实例。")
        ' Trimming separators makes "C:\inst\" and "C:\inst" the same key.
        Return IO.Path.GetFullPath(Root).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
    End Function

    Public Function SnapshotOperation(Root As String) As IDisposable
        Dim Key = OperationKey(Root)
        Dim ThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        SyncLock OperationGate
            Dim Current As OperationState = Nothing
            If Operations.TryGetValue(Key, Current) Then
                ' A different thread fails at once instead of waiting.
                If Current.Owner <> ThreadId Then Throw New InvalidOperationException("该实例正在备份、恢复或修改，请完成后再试。")
                Current.Depth += 1
                Return New OperationLease(Key, ThreadId)
            End If
            ' The game guard runs only on first entry, and it runs while OperationGate is held.
            If Not SnapshotGameGuard(Root) Then Throw New InvalidOperationException("Minecraft、Java 或版本安装正在运行，或无法确认状态。请关闭游戏并等待任务结束后再试。")
            Operations.Add(Key, New OperationState With {.Owner = ThreadId, .Depth = 1})
            Return New OperationLease(Key, ThreadId)
        End SyncLock
    End Function

    Public Function SnapshotIsBusy(Root As String) As Boolean
        SyncLock OperationGate
            Return Operations.ContainsKey(OperationKey(Root))
        End SyncLock
    End Function

    Public ReadOnly Property SnapshotHasOperations As Boolean
        Get
            SyncLock OperationGate
                Return Operations.Count <> 0
            End SyncLock
        End Get
    End Property

    Public Function SnapshotGameGuard(Root As String) As Boolean
        Try
            ' Any running java or javaw process blocks the operation, even one unrelated to this
            ' instance. Any exception counts as "not safe".
            If Not IO.Directory.Exists(OperationKey(Root)) Then Return False
            If HasRunningMinecraft Then Return False
            If McLaunchLoader.State = LoadState.Loading Then Return False
            If McInstanceLock.HasInstallWorkers Then Return False
            For Each ProcessName In {"java", "javaw"}
                Dim Processes = Process.GetProcessesByName(ProcessName)
                Try
                    For Each ProcessItem In Processes
                        If Not ProcessItem.HasExited Then Return False
                    Next
                Finally
                    ' Disposes every Process object, including when the loop above returns early.
                    For Each ProcessItem In Processes
                        ProcessItem.Dispose()
                    Next
                End Try
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function SnapshotTryStartLaunch(StartAction As Action) As Boolean
        SyncLock OperationGate
            If Operations.Count <> 0 Then Return False
            ' The action runs while the lock is held, so any SnapshotOperation call waits until it
            ' returns.
            StartAction.Invoke()
            Return True
        End SyncLock
    End Function

    Public Function SnapshotTryAcquireInstall(Acquire As Func(Of Boolean)) As Boolean
        SyncLock OperationGate
            If Operations.Count <> 0 Then Return False
            ' The result of Acquire is returned as it is, and it is evaluated under the same lock.
            Return Acquire.Invoke()
        End SyncLock
    End Function

    Public Function SnapshotWithBackup(Of T)(Root As String, Reason As String, Mutation As Func(Of T), Optional Guard As Func(Of Boolean) = Nothing) As T
        Using SnapshotOperation(Root)
            ' Combines the game guard with the optional caller guard. It is checked before and
            ' after the backup and passed to SnapshotCreate. The mutation runs inside the lease,
            ' so nested snapshot calls on this thread are allowed, and the lease is released even
            ' if the mutation throws.
            Dim Ready As Func(Of Boolean) = Function() SnapshotGameGuard(Root) AndAlso (Guard Is Nothing OrElse Guard.Invoke())
            If Not Ready.Invoke() Then Throw New InvalidOperationException("游戏状态已改变，未开始备份或修改。")
            SnapshotCreate(Root, Reason, Ready)
            If Not Ready.Invoke() Then Throw New InvalidOperationException("备份后游戏状态已改变，未执行修改。")
            Return Mutation.Invoke()
        End Using
    End Function

End Module
