' Records how a game process performs into one JSON file per session, kept in a sessions folder
' under the instance directory. PerformanceSessionStart creates a handle keyed by the instance
' root, the PID and the process start time, and stores it in the shared Active dictionary, which
' RegistryGate guards; every later call locks the handle's own Gate. The expected order is Start,
' then WindowReady, which sets the baseline for startup time and for every sample, then Sample
' repeatedly, then End or Finish. Each change is written through Save by replacing the file from a
' temporary copy; Prune keeps the newest finished records, and List reads them back. Process
' identity is rechecked by PID plus start time, so a reused PID stops collection.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' 基于实例与进程身份保存运行性能；启动口径从实际可见窗口出现开始。
''' </summary>
Public Module ModPerformanceMetrics
    ''' <summary>
    ''' Caps both the ended handles left in Active and the finished record files that Prune keeps on
    ''' disk.
    ''' </summary>
    Private Const RetainedSessions As Integer = 100
    ''' <summary>
    ''' Samples beyond this count are trimmed oldest-first, and ReadRecord rejects any file that
    ''' holds more.
    ''' </summary>
    Private Const RetainedSamples As Integer = 240
    ''' <summary>
    ''' RegistryGate guards only Active. IdPattern matches IDs built in Start: 8 date digits, 6 time
    ''' digits, then a 32-hex GUID. Utf8 writes no BOM and throws on invalid bytes.
    ''' </summary>
    Private ReadOnly RegistryGate As New Object,
        Active As New Dictionary(Of String, PerformanceSessionHandle)(StringComparer.OrdinalIgnoreCase),
        IdPattern As New Regex("\A\d{8}-\d{6}-[a-f0-9]{32}\z", RegexOptions.CultureInvariant),
        Utf8 As New UTF8Encoding(False, True)

    ''' <summary>
    ''' Calling it again for a process that is already registered returns the existing handle, so
    ''' repeated starts do not create duplicate records.
    ''' </summary>
    Public Function PerformanceSessionStart(root As String, instanceName As String, gameProcess As Process,
                                            Optional planId As String = Nothing, Optional planName As String = Nothing, Optional presetReceiptId As String = Nothing,
                                            Optional expectedOptionsSha256 As String = Nothing, Optional optionsSha256AtLaunch As String = Nothing) As PerformanceSessionHandle
        root = NormalizeRoot(root)
        If gameProcess Is Nothing Then Throw New ArgumentNullException(NameOf(gameProcess))
        Dim originalStartUtc = gameProcess.StartTime.ToUniversalTime(), originalKey = root & "|" & gameProcess.Id & "|" & originalStartUtc.Ticks
        SyncLock RegistryGate
            Dim existing As PerformanceSessionHandle = Nothing
            If Active.TryGetValue(originalKey, existing) Then Return existing
            Dim tracked As Process = Nothing, ownsTrackedProcess As Boolean, handle As PerformanceSessionHandle = Nothing
            Try
                Try
                    ' Reopens the process by ID so the module owns a Process object it can
                    ' dispose. Reading Handle forces the native handle open, so access failures
                    ' surface here.
                    tracked = Process.GetProcessById(gameProcess.Id)
                    ownsTrackedProcess = True
                    Dim unused = tracked.Handle
                    If tracked.StartTime.ToUniversalTime() <> originalStartUtc Then Throw New InvalidOperationException("游戏进程身份已变化。")
                Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ComponentModel.Win32Exception
                    ' If reopening fails but the caller's process has already exited, the caller's
                    ' object is used instead; it is not owned and is never disposed here. If the
                    ' process is still running, the failure is rethrown.
                    If Not gameProcess.HasExited Then Throw
                    If ownsTrackedProcess Then tracked?.Dispose()
                    tracked = gameProcess
                    ownsTrackedProcess = False
                End Try
                ' Repeats the identity check so that the fallback path is covered as well.
                If tracked.StartTime.ToUniversalTime() <> originalStartUtc Then Throw New InvalidOperationException("游戏进程身份已变化。")
                Dim startedUtc = UtcNow(), baseTimestamp = TimestampNow(), canonicalOptionsSha256 = If(optionsSha256AtLaunch, PerformanceOptionsSha256(root))
                ' Plan fields are kept only when an expected hash is given and it matches the
                ' options hash, ignoring case. Otherwise all three are cleared, so a record never
                ' names a plan whose options were not in effect.
                If String.IsNullOrEmpty(expectedOptionsSha256) OrElse Not String.Equals(canonicalOptionsSha256, expectedOptionsSha256, StringComparison.OrdinalIgnoreCase) Then
                    planId = Nothing
                    planName = Nothing
                    presetReceiptId = Nothing
                End If
                Dim record As New PerformanceSessionRecord With {
                    .Id = startedUtc.ToString("yyyyMMdd-HHmmss") & "-" & Guid.NewGuid().ToString("N"),
                    .InstanceName = Limit(instanceName, 200),
                    .ProcessId = tracked.Id,
                    .ProcessStartUtc = originalStartUtc,
                    .StartedUtc = originalStartUtc,
                    .LastUpdatedUtc = startedUtc,
                    .PlanId = Limit(planId, 80),
                    .PlanName = Limit(planName, 120),
                    .PresetReceiptId = Limit(presetReceiptId, 100),
                    .OptionsSha256 = canonicalOptionsSha256,
                    .LogicalProcessorCount = Math.Max(1, Environment.ProcessorCount)
                }
                ' The collector's own PID and start time let List and Prune recognise a
                ' "collecting" record whose collector has died.
                Using collector = Process.GetCurrentProcess()
                    record.CollectorProcessId = collector.Id
                    record.CollectorProcessStartUtc = collector.StartTime.ToUniversalTime()
                End Using
                ' StartOffsetMilliseconds is the wall time that had already passed since the
                ' process started, floored at 0. Example: collection began 3000 ms after process
                ' start and the window appeared 7 s later by stopwatch, so StartupMilliseconds =
                ' 3000 + 7000 = 10000.
                handle = New PerformanceSessionHandle With {.Root = root, .Key = originalKey, .TrackedProcess = tracked, .OwnsProcess = ownsTrackedProcess, .Record = record, .StartTimestamp = baseTimestamp, .LastTickTimestamp = baseTimestamp, .StartOffsetMilliseconds = Math.Max(0, (startedUtc - originalStartUtc).TotalMilliseconds)}
                ' A process that exited before collection is finalised as crashed here and never
                ' passes through End.
                If tracked.HasExited Then
                    handle.Ended = True
                    record.Status = "crashed"
                    record.ExitCode = tracked.ExitCode
                    record.EndedUtc = tracked.ExitTime.ToUniversalTime()
                    record.CollectionWarning = "进程在采集开始前已退出，未观察到游戏窗口。"
                End If
                ' Saving before registration means a failed save leaves nothing in Active, and the
                ' Catch disposes the owned process.
                Save(handle)
                Active(originalKey) = handle
                ' When more than RetainedSessions ended handles remain, the surplus is removed;
                ' for example, 103 ended handles leads to Take(3). ToArray materialises the keys
                ' first because the dictionary cannot change while it is being enumerated.
                For Each obsolete As String In Active.Where(Function(pair) pair.Value.Ended).Take(Math.Max(0, Active.Values.Where(Function(value) value.Ended).Count - RetainedSessions)).Select(Function(pair) pair.Key).ToArray
                    Active.Remove(obsolete)
                Next
                ' Every later entry point returns early on Ended, so the owned process can be
                ' released at once.
                If handle.Ended Then If ownsTrackedProcess Then tracked.Dispose()
                Prune(root)
                Return handle
            Catch
                If ownsTrackedProcess Then tracked?.Dispose()
                Throw
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs only once: after ReadyTimestamp is set, later calls do nothing. Sets the startup time,
    ''' seeds the CPU counter, and resets LastReadingTimestamp so the first sample measures from
    ''' readiness.
    ''' </summary>
    Public Sub PerformanceSessionWindowReady(handle As PerformanceSessionHandle)
        If handle Is Nothing Then Return
        SyncLock handle.Gate
            If handle.Ended OrElse handle.ReadyTimestamp.HasValue Then Return
            Try
                RequireProcess(handle)
                ' If the process has exited, no ready mark is set, and End then skips its final
                ' sample.
                If handle.TrackedProcess.HasExited Then Return
                Dim readyTimestamp = TimestampNow()
                handle.ReadyTimestamp = readyTimestamp
                handle.LastReadingTimestamp = readyTimestamp
                handle.LastTickTimestamp = readyTimestamp
                handle.Record.WindowReadyUtc = UtcNow()
                handle.Record.StartupMilliseconds = handle.StartOffsetMilliseconds + ElapsedSeconds(handle.StartTimestamp, readyTimestamp) * 1000
                handle.LastCpuSeconds = ReadProcess(handle.TrackedProcess).TotalProcessorSeconds
                handle.Record.LastUpdatedUtc = UtcNow()
                Save(handle)
            Catch ex As Exception
                ' A failure is saved as the record's warning, and the session stays active.
                NoteFailure(handle, ex)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ignores window notifications that come from any process other than the tracked one.
    ''' </summary>
    Public Sub PerformanceSessionWindowReadyForProcess(handle As PerformanceSessionHandle, windowProcessId As Integer)
        If handle Is Nothing OrElse windowProcessId <> handle.Record.ProcessId Then Return
        PerformanceSessionWindowReady(handle)
    End Sub

    Public Sub PerformanceSessionSample(handle As PerformanceSessionHandle)
        If handle Is Nothing Then Return
        SyncLock handle.Gate
            If handle.Ended Then Return
            Dim timestamp = TimestampNow()
            ' Throttles sampling to at most once every 5 s. The tick is advanced before SampleCore
            ' runs, so a failing sample also waits 5 s before the next try. Before WindowReady,
            ' SampleCore takes no sample, but the record is still saved.
            If ElapsedSeconds(handle.LastTickTimestamp, timestamp) < 5 Then Return
            handle.LastTickTimestamp = timestamp
            Try
                SampleCore(handle, timestamp)
                handle.Record.LastUpdatedUtc = UtcNow()
                Save(handle)
            Catch ex As Exception
                NoteFailure(handle, ex)
            End Try
        End SyncLock
    End Sub

    Public Sub PerformanceSessionEnd(handle As PerformanceSessionHandle, status As String)
        If Not handle Is Nothing Then
            ' An unknown status throws before the lock is taken, even for a handle that has
            ' already ended.
            If Not {"completed", "crashed", "cancelled", "interrupted"}.Contains(status, StringComparer.Ordinal) Then Throw New ArgumentException("未知性能会话结束状态。")
            SyncLock handle.Gate
                If handle.Ended Then Return
                Dim exited As Boolean
                Try
                    RequireProcess(handle)
                    exited = handle.TrackedProcess.HasExited
                    If exited Then handle.Record.ExitCode = handle.TrackedProcess.ExitCode
                Catch
                    ' 进程对象不可用时仍需退出等待队列并释放本次采集持有的句柄。
                End Try
                ' A "completed" status is downgraded to "interrupted" if the exit is not
                ' confirmed, including when the process object was unusable. It becomes "crashed"
                ' if the exit code is nonzero; for example, exit code 1 gives "crashed".
                If status = "completed" Then
                    If Not exited Then
                        status = "interrupted"
                        handle.Record.CollectionWarning = "监控已结束，但尚未确认游戏进程退出。"
                    ElseIf handle.Record.ExitCode.GetValueOrDefault <> 0 Then
                        status = "crashed"
                    End If
                End If
                Try
                    Dim finalTimestamp = TimestampNow()
                    ' The final sample is taken only after readiness and at least 0.2 s after the
                    ' last reading, which avoids CPU percentages computed over a tiny interval.
                    If handle.ReadyTimestamp.HasValue AndAlso ElapsedSeconds(handle.LastReadingTimestamp, finalTimestamp) >= 0.2 Then SampleCore(handle, finalTimestamp)
                Catch ex As Exception
                    handle.Record.CollectionWarning = Limit(ex.Message, 240)
                End Try
                handle.Ended = True
                handle.Record.Status = status
                handle.Record.EndedUtc = UtcNow()
                handle.Record.LastUpdatedUtc = handle.Record.EndedUtc.Value
                ' Reads the exit code again, because the process may have exited during the final
                ' sample.
                Try
                    RequireProcess(handle)
                    If handle.TrackedProcess.HasExited Then handle.Record.ExitCode = handle.TrackedProcess.ExitCode
                Catch
                End Try
                ' Even if saving or pruning fails, Finally disposes the owned process and
                ' unregisters the handle. Locks are taken in the order handle Gate then
                ' RegistryGate; Start holds RegistryGate without ever taking a handle Gate.
                Try
                    Save(handle)
                    Prune(handle.Root)
                Catch
                Finally
                    If handle.OwnsProcess Then handle.TrackedProcess.Dispose()
                    SyncLock RegistryGate
                        Active.Remove(handle.Key)
                    End SyncLock
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Waits for the process to exit for a time clamped to 0–5000 ms, then ends the session inside
    ''' the same lock, which End re-enters.
    ''' </summary>
    Public Sub PerformanceSessionFinish(handle As PerformanceSessionHandle, status As String, Optional waitMilliseconds As Integer = 1500)
        If handle Is Nothing Then Return
        SyncLock handle.Gate
            If handle.Ended Then Return
            Try
                If Not handle.TrackedProcess.HasExited Then handle.TrackedProcess.WaitForExit(Math.Max(0, Math.Min(5000, waitMilliseconds)))
            Catch
            End Try
            PerformanceSessionEnd(handle, status)
        End SyncLock
    End Sub

    Public Function PerformanceSessionFinishAsync(handle As PerformanceSessionHandle, status As String) As Task
        ' Runs Finish on the thread pool with the default 1.5 s wait.
        Return Task.Run(Sub() PerformanceSessionFinish(handle, status, 1500))
    End Function

    ''' <summary>
    ''' Returns every valid record, newest StartedUtc first; unreadable or invalid files are
    ''' skipped.
    ''' </summary>
    Public Function PerformanceSessionList(root As String) As List(Of PerformanceSessionRecord)
        root = NormalizeRoot(root)
        Dim dir = Storage(root, False), result As New List(Of PerformanceSessionRecord)
        If Not Directory.Exists(dir) Then Return result
        For Each file In Directory.GetFiles(dir, "*.json")
            Dim record = ReadRecord(file)
            If Not record Is Nothing Then
                ' A "collecting" record whose collector or game process is gone is reported as
                ' interrupted with no end time. Only the returned object changes; the file on disk
                ' does not.
                If record.Status = "collecting" AndAlso (Not ProcessMatches(record.CollectorProcessId, record.CollectorProcessStartUtc) OrElse Not ProcessMatches(record.ProcessId, record.ProcessStartUtc)) Then
                    record.Status = "interrupted"
                    record.EndedUtc = Nothing
                    record.CollectionWarning = "采集未正常结束；保留最后一次保存的数据，结束时间未知。"
                End If
                result.Add(record)
            End If
        Next
        Return result.OrderByDescending(Function(record) record.StartedUtc).ToList()
    End Function

    ''' <summary>
    ''' CPU percent is the change in processor time divided by elapsed time and by the logical
    ''' processor count, clamped to 0–100. Example: 2 s of CPU over 5 s on 4 processors gives
    ''' 2/5/4*100 = 10%, and CpuSeconds grows by 0.1*5*4 = 2.
    ''' </summary>
    Private Sub SampleCore(handle As PerformanceSessionHandle, timestamp As Long)
        RequireProcess(handle)
        If handle.TrackedProcess.HasExited OrElse Not handle.ReadyTimestamp.HasValue Then Return
        Dim reading = ReadProcess(handle.TrackedProcess), elapsed = ElapsedSeconds(handle.LastReadingTimestamp, timestamp)
        ' A zero interval would divide by zero, so it returns before any state changes.
        If elapsed <= 0 Then Return
        If reading.WorkingSetBytes < 0 OrElse Double.IsNaN(reading.TotalProcessorSeconds) OrElse Double.IsInfinity(reading.TotalProcessorSeconds) Then Throw New InvalidDataException("性能采样值无效。")
        Dim cpu As Double?
        If handle.LastCpuSeconds.HasValue Then
            Dim delta = reading.TotalProcessorSeconds - handle.LastCpuSeconds.Value
            ' A negative delta leaves cpu null for this sample, but memory is still recorded.
            ' AverageCpuPercent counts only intervals in which CPU was measured.
            If delta >= 0 Then cpu = Math.Min(100, Math.Max(0, delta / elapsed / handle.Record.LogicalProcessorCount * 100)) : handle.CpuSeconds += cpu.Value / 100 * elapsed * handle.Record.LogicalProcessorCount : handle.Record.CpuMeasuredSeconds += elapsed : handle.Record.AverageCpuPercent = handle.CpuSeconds / handle.Record.CpuMeasuredSeconds / handle.Record.LogicalProcessorCount * 100
        End If
        handle.LastReadingTimestamp = timestamp
        handle.LastCpuSeconds = reading.TotalProcessorSeconds
        ' PostReadySampleCount counts every sample ever taken, so the averages still cover the
        ' whole session after Samples is trimmed.
        handle.Record.PostReadySampleCount += 1
        handle.Record.SampledWallSeconds += elapsed
        handle.SumWorkingSet += reading.WorkingSetBytes
        handle.Record.AverageWorkingSetBytes = handle.SumWorkingSet / handle.Record.PostReadySampleCount
        handle.Record.PeakWorkingSetBytes = Math.Max(handle.Record.PeakWorkingSetBytes.GetValueOrDefault, reading.WorkingSetBytes)
        handle.Record.Samples.Add(New PerformanceSample With {.SecondsAfterReady = ElapsedSeconds(handle.ReadyTimestamp.Value, timestamp), .WorkingSetBytes = reading.WorkingSetBytes, .CpuPercent = cpu})
        If handle.Record.Samples.Count > RetainedSamples Then handle.Record.Samples.RemoveRange(0, handle.Record.Samples.Count - RetainedSamples)
    End Sub

    ''' <summary>
    ''' Refresh discards cached values so that HasExited, ExitCode and memory reads are current. A
    ''' changed PID or start time throws, and collection stops.
    ''' </summary>
    Private Sub RequireProcess(handle As PerformanceSessionHandle)
        handle.TrackedProcess.Refresh()
        If handle.TrackedProcess.Id <> handle.Record.ProcessId OrElse handle.TrackedProcess.StartTime.ToUniversalTime() <> handle.Record.ProcessStartUtc Then Throw New InvalidOperationException("进程 PID 已被复用，已停止采集。")
    End Sub

    Private Function ReadProcess(process As Process) As PerformanceProcessReading
        Return New PerformanceProcessReading With {.WorkingSetBytes = process.WorkingSet64, .TotalProcessorSeconds = process.TotalProcessorTime.TotalSeconds}
    End Function

    ''' <summary>
    ''' Returns the lowercase hex SHA-256 of options.txt, or Nothing if the file is missing or
    ''' larger than 1 MiB. NoReparse throws if the path or any parent is a reparse point.
    ''' </summary>
    Public Function PerformanceOptionsSha256(root As String) As String
        Dim optionsFile = Path.Combine(root, "options.txt")
        NoReparse(optionsFile)
        If Not File.Exists(optionsFile) Then Return Nothing
        Using stream As New FileStream(optionsFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            If stream.Length > 1048576 Then Return Nothing
            Using sha = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes the JSON to a uniquely named temporary file, flushes it to disk, then swaps it in, so
    ''' readers never see a half-written record. The 1 MiB limit matches the read limit in
    ''' ReadRecord.
    ''' </summary>
    Private Sub Save(handle As PerformanceSessionHandle)
        Dim dir = Storage(handle.Root, True), target = Path.Combine(dir, handle.Record.Id & ".json"), temporary = Path.Combine(dir, handle.Record.Id & ".tmp-" & Guid.NewGuid().ToString("N"))
        NoReparse(target)
        NoReparse(temporary)
        Try
            Dim bytes = Utf8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(handle.Record, Newtonsoft.Json.Formatting.None))
            If bytes.Length > 1048576 Then Throw New InvalidDataException("性能会话记录超过大小上限。")
            Using stream As New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                stream.Write(bytes, 0, bytes.Length)
                stream.Flush(True)
            End Using
            ' File.Replace needs an existing target, so the first save moves the file into place
            ' instead.
            If File.Exists(target) Then File.Replace(temporary, target, Nothing) Else File.Move(temporary, target)
        Finally
            ' Removes the temporary file when an earlier step failed before the swap.
            Try
                NoReparse(temporary)
                If File.Exists(temporary) Then File.Delete(temporary)
            Catch
            End Try
        End Try
    End Sub

    Private Sub NoteFailure(handle As PerformanceSessionHandle, ex As Exception)
        handle.Record.CollectionWarning = Limit(ex.Message, 240)
        handle.Record.LastUpdatedUtc = UtcNow()
        ' Save errors are swallowed so that reporting a failure cannot throw in turn.
        Try : Save(handle) : Catch : End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for any rejected file: a name that does not match the ID pattern, a size
    ''' over 1 MiB, a parse error, the wrong format version, an ID that differs from the file name,
    ''' samples that are missing or too many, or an unknown status.
    ''' </summary>
    Private Function ReadRecord(recordFile As String) As PerformanceSessionRecord
        Try
            Dim id = Path.GetFileNameWithoutExtension(recordFile)
            If Not IdPattern.IsMatch(id) Then Return Nothing
            NoReparse(recordFile)
            If New FileInfo(recordFile).Length > 1048576 Then Return Nothing
            ' TypeNameHandling None and MaxDepth 16 restrict the JSON the deserializer will
            ' accept.
            Dim record = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PerformanceSessionRecord)(File.ReadAllText(recordFile, Utf8), New Newtonsoft.Json.JsonSerializerSettings With {.MaxDepth = 16, .TypeNameHandling = Newtonsoft.Json.TypeNameHandling.None})
            If record Is Nothing OrElse record.FormatVersion <> 1 OrElse record.Id <> id OrElse record.Samples Is Nothing OrElse record.Samples.Count > RetainedSamples OrElse record.PostReadySampleCount < record.Samples.Count OrElse Not {"collecting", "completed", "crashed", "cancelled", "interrupted"}.Contains(record.Status) Then Return Nothing
            Return record
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Keeps the RetainedSessions newest records by StartedUtc. Records still being collected by a
    ''' live collector for a live game are left out of the count and are never deleted. Errors are
    ''' ignored.
    ''' </summary>
    Private Sub Prune(root As String)
        Try
            Dim dir = Storage(root, False), records As New List(Of KeyValuePair(Of String, PerformanceSessionRecord))
            For Each file In Directory.GetFiles(dir, "*.json")
                Dim record = ReadRecord(file)
                If Not record Is Nothing AndAlso (record.Status <> "collecting" OrElse Not ProcessMatches(record.CollectorProcessId, record.CollectorProcessStartUtc) OrElse Not ProcessMatches(record.ProcessId, record.ProcessStartUtc)) Then records.Add(New KeyValuePair(Of String, PerformanceSessionRecord)(file, record))
            Next
            For Each old In records.OrderByDescending(Function(pair) pair.Value.StartedUtc).Skip(RetainedSessions)
                NoReparse(old.Key)
                ' Deletes only files directly inside the storage folder whose names match the ID
                ' pattern.
                If Path.GetDirectoryName(old.Key) = dir AndAlso IdPattern.IsMatch(Path.GetFileNameWithoutExtension(old.Key)) Then File.Delete(old.Key)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' True only if a process with that ID is still running and started at exactly that time; any
    ''' exception gives False.
    ''' </summary>
    Private Function ProcessMatches(id As Integer, started As Date) As Boolean
        Try
            Using candidate = Process.GetProcessById(id)
                Return Not candidate.HasExited AndAlso candidate.StartTime.ToUniversalTime() = started
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Function NormalizeRoot(root As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New ArgumentException("实例目录为空。")
        ' Trailing separators are trimmed, so "X\inst\" and "X\inst" give the same session key.
        root = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If Not Directory.Exists(root) Then Throw New DirectoryNotFoundException("实例目录不存在。")
        NoReparse(root)
        Return root
    End Function

    Private Function Storage(root As String, create As Boolean) As String
        Dim result = Path.Combine(root, ".rainbow-performance", "sessions")
        NoReparse(result)
        If create Then Directory.CreateDirectory(result)
        Return result
    End Function

    ''' <summary>
    ''' Walks from the path up through each parent, throwing IOException at the first reparse point.
    ''' Parts that do not exist are skipped, and the loop ends when GetDirectoryName returns null at
    ''' the root.
    ''' </summary>
    Private Sub NoReparse(startPath As String)
        Dim current = startPath
        While Not String.IsNullOrEmpty(current)
            Try
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then Throw New IOException("性能记录不写入符号链接或目录联接。")
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            current = Path.GetDirectoryName(current)
        End While
    End Sub

    ''' <summary>
    ''' Truncates to at most maximum characters; Nothing stays Nothing.
    ''' </summary>
    Private Function Limit(value As String, maximum As Integer) As String
        Return If(value Is Nothing, Nothing, If(value.Length <= maximum, value, value.Substring(0, maximum)))
    End Function

    Private Function UtcNow() As Date
        Return Date.UtcNow
    End Function

    Private Function TimestampNow() As Long
        Return Stopwatch.GetTimestamp()
    End Function

    ''' <summary>
    ''' Converts the stopwatch tick difference to seconds, clamping negative intervals to 0.
    ''' </summary>
    Private Function ElapsedSeconds(first As Long, last As Long) As Double
        Return Math.Max(0, (CDbl(last) - CDbl(first)) / Stopwatch.Frequency)
    End Function

End Module
