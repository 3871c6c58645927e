' Runs a launch preflight check for a game instance. It collects mod loader versions from the
' instance's version data and its libraries list, inspects the environment, and then adds memory
' and disk findings. Each finished report is cached under its normalized instance root, behind a
' lock, so later lookups can fetch it. Before launch, a timer forwards the launch loader's
' cancellation into a token. Errors always block the launch, while warnings let the user continue,
' open the report, or cancel.
Imports System.Threading
Public Class InstancePreflightReport
    Public Property Root As String
    Public Property InstanceName As String
    Public Property CheckedUtc As Date
    Public Property Environment As GameEnvironmentManifest
    Public Property Findings As New List(Of PreflightFinding)
    Public ReadOnly Property HasErrors As Boolean
        Get
            Return Findings.Any(Function(f) f.Severity = "error")
        End Get
    End Property
End Class

Public Module ModPreflight
    ''' <summary>
    ''' Keeps only the latest report per root, replaced on each run, with case-insensitive keys;
    ''' access it only while holding ReportsLock.
    ''' </summary>
    Private ReadOnly Reports As New Dictionary(Of String, InstancePreflightReport)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ReportsLock As New Object

    Public Function EnvironmentInspectInstance(instance As McInstance, includeHashes As Boolean, token As CancellationToken) As GameEnvironmentManifest
        If instance Is Nothing Then Throw New InvalidOperationException("请先选择游戏实例。")
        token.ThrowIfCancellationRequested()
        ' Keys are lowercased and compared case-insensitively, so a loader reported twice with
        ' different casing keeps only the last value.
        Dim loaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each item In instance.Version.ModLoaderVersions
            loaders(item.Key.ToString.ToLowerInvariant) = item.Value
        Next
        ' TryCast yields Nothing when "libraries" is absent or not an array, and then the Quilt
        ' scan is skipped.
        Dim libraries = TryCast(instance.JsonObject("libraries"), Newtonsoft.Json.Linq.JArray)
        If libraries IsNot Nothing Then
            For Each library In libraries.OfType(Of Newtonsoft.Json.Linq.JObject)()
                Dim name = CStr(library("name"))
                If name IsNot Nothing AndAlso name.StartsWith("org.quiltmc:quilt-loader:", StringComparison.Ordinal) Then
                    ' Library names are colon-separated coordinates (group:artifact:version), so
                    ' segment 2 is the loader version; it overwrites any "quilt" entry taken from
                    ' the version data.
                    loaders("quilt") = name.Split(":"c)(2)
                End If
            Next
        End If
        Return EnvironmentInspect(instance.PathIndie, instance.Version.VanillaName, loaders, includeHashes, token)
    End Function

    Public Function RunInstancePreflight(instance As McInstance, token As CancellationToken) As InstancePreflightReport
        If instance Is Nothing Then Throw New InvalidOperationException("请先选择游戏实例。")
        Dim report As New InstancePreflightReport With {.Root = instance.PathIndie, .InstanceName = instance.Name, .CheckedUtc = Date.UtcNow}
        Try
            report.Environment = EnvironmentInspectInstance(instance, False, token)
            report.Findings.AddRange(EnvironmentPreflight(report.Environment))
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            report.Findings.Add(New PreflightFinding With {.Severity = "error", .Code = "inspection_failed", .Message = "无法完整读取模组环境：" + ex.Message})
        End Try
        token.ThrowIfCancellationRequested()
        Try
            Dim configuredGb = PageInstanceSetup.GetRam(instance)
            ' Dividing by 1073741824 (2^30) expresses bytes in GiB, so these values can be
            ' compared with the configured amount.
            Dim totalGb = My.Computer.Info.TotalPhysicalMemory / 1073741824
            Dim availableGb = My.Computer.Info.AvailablePhysicalMemory / 1073741824
            Dim drive As New IO.DriveInfo(IO.Path.GetPathRoot(report.Root))
            ' -1 means free space is unknown, and AddPreflightResourceFindings skips its disk
            ' checks for negative values.
            Dim freeDisk As Long = -1
            If drive.IsReady Then freeDisk = drive.AvailableFreeSpace
            AddPreflightResourceFindings(report.Findings, configuredGb, totalGb, availableGb, freeDisk)
        Catch ex As Exception
            report.Findings.Add(New PreflightFinding With {.Severity = "warning", .Code = "resource_unknown", .Message = "未能读取内存或磁盘状态，请检查空间是否充足。"})
        End Try
        ' The scope note is added only when the environment was read, because it counts the
        ' inspected mods.
        If report.Environment IsNot Nothing Then report.Findings.Add(New PreflightFinding With {.Severity = "info", .Code = "scope", .Message = $"已检查 {report.Environment.Mods.Count} 个启用的模组文件。体检依据模组声明；实际运行冲突仍需日志分析。"})
        report.Findings.Add(New PreflightFinding With {.Severity = "info", .Code = "java_stage", .Message = "Java 版本与游戏依赖库会继续由启动流程检查和补齐。"})
        SyncLock ReportsLock
            ' Stored only after every finding is added, so readers never see a half-built report.
            Reports(NormalizeReportRoot(report.Root)) = report
        End SyncLock
        Return report
    End Function

    Public Sub AddPreflightResourceFindings(findings As List(Of PreflightFinding), configuredGb As Double, totalGb As Double, availableGb As Double, freeDiskBytes As Long)
        ' The memory checks are exclusive: exceeding a known total is an error, and otherwise
        ' exceeding what is available is a warning. For example, configured 8, total 16, available
        ' 6 gives memory_pressure, while configured 20 with total 16 gives memory_exceeds_total.
        If configuredGb > totalGb AndAlso totalGb > 0 Then
            findings.Add(New PreflightFinding With {.Severity = "error", .Code = "memory_exceeds_total", .Message = $"分配内存 {configuredGb:0.#} GiB 超过物理内存 {totalGb:0.#} GiB，请降低分配值。"})
        ElseIf configuredGb > availableGb AndAlso availableGb >= 0 Then
            findings.Add(New PreflightFinding With {.Severity = "warning", .Code = "memory_pressure", .Message = $"准备分配 {configuredGb:0.#} GiB 内存，目前可用约 {availableGb:0.#} GiB；建议先关闭其他程序。"})
        End If
        ' Below 128 MiB is an error and below 2 GiB is a warning; with 1 GiB free only disk_low is
        ' added. The 2 GiB bound uses Long literals because 2*1024^3 overflows Integer.
        If freeDiskBytes >= 0 AndAlso freeDiskBytes < 128 * 1024 * 1024 Then
            findings.Add(New PreflightFinding With {.Severity = "error", .Code = "disk_critical", .Message = "游戏所在磁盘剩余空间不足 128 MiB，请先释放空间，避免无法写入存档。"})
        ElseIf freeDiskBytes >= 0 AndAlso freeDiskBytes < 2 * 1024L * 1024L * 1024L Then
            findings.Add(New PreflightFinding With {.Severity = "warning", .Code = "disk_low", .Message = "游戏所在磁盘剩余空间不足 2 GiB，请留意下载、快照和存档需要的空间。"})
        End If
    End Sub

    Public Function GetInstancePreflightReport(root As String) As InstancePreflightReport
        SyncLock ReportsLock
            Dim report As InstancePreflightReport = Nothing
            Reports.TryGetValue(NormalizeReportRoot(root), report)
            Return report
        End SyncLock
    End Function

    Private Function NormalizeReportRoot(root As String) As String
        ' Full-path resolution plus trimming trailing separators lets "dir\" and "dir" map to the
        ' same cache key.
        Return IO.Path.GetFullPath(root).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
    End Function

    Public Function PreflightReportText(report As InstancePreflightReport) As String
        Dim builder As New Text.StringBuilder
        builder.AppendLine("启动前体检 · " + report.InstanceName)
        builder.AppendLine(report.CheckedUtc.ToLocalTime.ToString("yyyy-MM-dd HH:mm:ss"))
        ' OrderBy is stable, so errors come first, then warnings, then everything else, each group
        ' keeping its insertion order.
        For Each item In report.Findings.OrderBy(Function(f) If(f.Severity = "error", 0, If(f.Severity = "warning", 1, 2)))
            builder.AppendLine($"[{PreflightSeverityName(item.Severity)}] {item.Message}")
        Next
        Return builder.ToString()
    End Function

    Public Function PreflightSeverityName(severity As String) As String
        Select Case severity
            Case "error" : Return "需要处理"
            Case "warning" : Return "建议检查"
            ' Any severity other than error or warning gets the explanatory label.
            Case Else : Return "说明"
        End Select
    End Function

    Public Sub OpenInstancePreflight(instance As McInstance)
        ' The page switch is marshalled onto the UI thread, since this can be called from the
        ' launch thread.
        RunInUi(Sub()
                    PageInstanceLeft.Instance = instance
                    FrmMain.PageChange(FormMain.PageType.InstanceSetup, FormMain.PageSubType.InstancePreflight)
                End Sub, False)
    End Sub

    Public Sub EnsurePreflightAllowsLaunch(instance As McInstance)
        McLaunchLog("正在进行启动前体检…", MeloongCore.LogLevel.Info)
        ' Captured here because the timer callback runs on another thread, where CurrentThread
        ' would differ.
        Dim launchThread = Thread.CurrentThread
        Using cancellation As New CancellationTokenSource
            ' Polls every 100 ms starting at once. ObjectDisposedException is swallowed because a
            ' callback can still run while the token source is being disposed.
            Using New Threading.Timer(Sub()
                                          If McLaunchLoader.IsCanceledWithThread(launchThread) Then
                                              Try
                                                  cancellation.Cancel()
                                              Catch ex As ObjectDisposedException
                                              End Try
                                          End If
                                      End Sub, Nothing, 0, 100)
                Dim report = RunInstancePreflight(instance, cancellation.Token)
                ' Checked again because the run can finish its resource probe after a cancellation
                ' arrives.
                cancellation.Token.ThrowIfCancellationRequested()
                ' Info findings never stop a launch; a report with only info returns at once.
                Dim actionable As New List(Of PreflightFinding)(report.Findings.Where(Function(f) f.Severity <> "info"))
                If actionable.Count = 0 Then Return
                ' At most six messages are listed; with 9 actionable findings, 6 lines appear plus
                ' a note about 3 more.
                Dim message = String.Join(vbCrLf, actionable.Take(6).Select(Function(f) "· " + f.Message))
                If actionable.Count > 6 Then message += vbCrLf + $"另有 {actionable.Count - 6} 项，请查看完整报告。"
                If report.HasErrors Then
                    ' With errors, the launch is always aborted; a result of 1 just opens the
                    ' report page first.
                    If MyMsgBox(message + vbCrLf & vbCrLf + "请处理上述问题后重新启动。", "启动体检未通过", "查看报告", "取消启动", "", True, True, False, Nothing, Nothing, Nothing) = 1 Then OpenInstancePreflight(instance)
                    Throw New OperationCanceledException("启动体检发现需要处理的问题。")
                Else
                    ' Result 1 continues, re-checking cancellation first; result 2 opens the
                    ' report and then cancels; any other result cancels.
                    Select Case MyMsgBox(message + vbCrLf & vbCrLf + "这些是提示项，可以继续尝试启动。", "启动体检提示", "继续启动", "查看报告", "取消启动", False, True, False, Nothing, Nothing, Nothing)
                        Case 1
                            cancellation.Token.ThrowIfCancellationRequested()
                            Return
                        Case 2
                            OpenInstancePreflight(instance)
                    End Select
                    Throw New OperationCanceledException("已取消启动，可在体检报告中查看详情。")
                End If
            End Using
        End Using
    End Sub
End Module
