Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports MeloongCore
Imports Newtonsoft.Json.Linq

''' <summary>
''' Waiting holds until the first Start, and Start sets Loading. The worker thread or Abort then
''' sets Finished, Failed or Aborted.
''' </summary>
Public Enum LoadState
    Waiting
    Loading
    Finished
    Failed
    Aborted
End Enum

''' <summary>
''' 在独立线程中执行的任务，记录其状态。
''' </summary>
Public Class LoaderTask
    ''' <summary>
    ''' 启动器的全部任务，供任务管理页面显示。
    ''' </summary>
    Public Shared ReadOnly Property All As New List(Of LoaderTask)
    Public ReadOnly Property Name As String
    Public Property State As LoadState = LoadState.Waiting
    ''' <summary>
    ''' 上次失败的原因。
    ''' </summary>
    Public Property [Error] As Exception
    ''' <summary>
    ''' This is the execution that counts. Start replaces it and Abort clears it. A thread that no
    ''' longer matches is treated as cancelled, and its outcome is not written to State.
    ''' </summary>
    Private CurrentThread As Thread

    Public Sub New(Name As String)
        Me.Name = Name
        ' Each task registers itself in All on construction, so it appears on the task page before
        ' it ever runs.
        All.Add(Me)
    End Sub

    ''' <summary>
    ''' 在新线程中开始执行 Work；之前的执行视为已取消。
    ''' </summary>
    Public Sub Start(Work As Action)
        ' Each outcome is recorded only if this thread is still current, so a superseded run
        ' cannot overwrite the state of a newer one. OperationCanceledException maps to Aborted,
        ' and any other exception maps to Failed.
        Dim WorkThread As New Thread(
            Sub()
                Try
                    Work()
                    If Not IsCanceledWithThread(Thread.CurrentThread) Then State = LoadState.Finished
                Catch ex As OperationCanceledException
                    If Not IsCanceledWithThread(Thread.CurrentThread) Then State = LoadState.Aborted
                Catch ex As Exception
                    ' An exception from an aborted or replaced run is dropped without logging or
                    ' alert.
                    If IsCanceledWithThread(Thread.CurrentThread) Then Return
                    [Error] = ex
                    State = LoadState.Failed
                    Logger.Error(ex, Name & "失败", LogBehavior.AlertThenFeedback)
                End Try
            End Sub) With {.IsBackground = True, .Name = Name}
        ' The thread reference, error and state are switched together under the lock before the
        ' thread starts. The new thread therefore sees itself as current on its first check.
        SyncLock Me
            CurrentThread = WorkThread
            [Error] = Nothing
            State = LoadState.Loading
        End SyncLock
        WorkThread.Start()
    End Sub

    ''' <summary>
    ''' 取消当前执行；执行中的线程通过 IsCanceledWithThread 得知。
    ''' </summary>
    Public Sub Abort()
        SyncLock Me
            ' Only a running task can be aborted. The thread is not interrupted; it keeps working
            ' until it calls IsCanceledWithThread and finds it no longer matches.
            If State <> LoadState.Loading Then Return
            CurrentThread = Nothing
            State = LoadState.Aborted
        End SyncLock
    End Sub

    ''' <summary>
    ''' 该线程的执行是否已被取消或被新的执行取代。
    ''' </summary>
    Public Function IsCanceledWithThread(Thread As Thread) As Boolean
        SyncLock Me
            ' This is a reference comparison. After Abort, CurrentThread is Nothing, so every
            ' thread compares as cancelled.
            Return Thread IsNot CurrentThread
        End SyncLock
    End Function
End Class

Public Module ModLaunch

    ''' <summary>
    ''' 启动游戏的任务。
    ''' </summary>
    Public ReadOnly McLaunchLoader As New LoaderTask("Minecraft 启动")

#Region "启动"
    ''' <summary>
    ''' 在启动任务的线程中启动实例：登录、启动前体检，然后在快照操作之外启动 Java，并交给游戏监视线程。
    ''' </summary>
    Public Sub McLaunchStart(Instance As McInstance)
        Dim LaunchThread = Thread.CurrentThread
        McLaunchLog("开始启动：" & Instance.Name)
        If Not Instance.IsLoaded Then Instance.Load()
        ' An instance in the error state fails the launch with its Info text, which LoaderTask
        ' records as Failed.
        If Instance.State = McInstanceState.Error Then Throw New InvalidDataException(Instance.Info)
        McLoginLoader.Run()
        McLaunchLog("已登录离线账号：" & McLoginLoader.Output.Name)
        ModPreflight.EnsurePreflightAllowsLaunch(Instance)
        ' This is the last cancellation point before files are written and the process starts.
        If McLaunchLoader.IsCanceledWithThread(LaunchThread) Then Throw New OperationCanceledException
        Dim Java As String = Setup.Get("LaunchJavaPath")
        ' An empty setting falls back to javaw on Windows, which has no console window, or java
        ' elsewhere.
        If Java = "" Then Java = If(OperatingSystem.IsWindows(), "javaw", "java")
        Dim Arguments = McLaunchArguments(Instance, McLoginLoader.Output, PageInstanceSetup.GetRam(Instance))
        Dim BatPath = Path.Combine(Paths.Base, "PCL", "LatestLaunch.bat")
        Directory.CreateDirectory(Path.GetDirectoryName(BatPath))
        ' The batch file only records the command: a cd /D into the instance directory, then the
        ' quoted Java path with the arguments. It is written but not run here.
        File.WriteAllText(BatPath, $"cd /D ""{Instance.PathIndie}""{vbCrLf}""{Java}"" {Arguments}{vbCrLf}")
        Dim GameProcess As Process = Nothing
        Dim LogLines As New List(Of String)
        ' The process is started inside the callback. A False result means the instance is busy
        ' with a backup, restore or change, and the launch fails with that message.
        If Not ModSnapshotIntegration.SnapshotTryStartLaunch(
            Sub()
                If McLaunchLoader.IsCanceledWithThread(LaunchThread) Then Return
                Directory.CreateDirectory(Instance.PathIndie)
                GameProcess = McLaunchProcess(Java, Arguments, Instance.PathIndie, LogLines)
                ' Registering under this lock is what lets room hosting find the process and check
                ' its LAN port.
                SyncLock GameProcesses
                    GameProcesses.Add(GameProcess)
                End SyncLock
            End Sub) Then Throw New InvalidOperationException("该实例正在备份、恢复或修改，请完成后再启动。")
        ' Nothing here means the callback did not start a process, for example because it returned
        ' early on cancellation. The launch then ends as Aborted.
        If GameProcess Is Nothing Then Throw New OperationCanceledException
        McLaunchLog($"游戏进程已启动（PID {GameProcess.Id}）")
        Hint("游戏已启动：" & Instance.Name, HintType.Green)
        ' Watching runs on its own background thread, so the launch task reaches Finished once the
        ' process is up. Exit code 0 ends quietly. Any other code opens the crash window with a
        ' copy of the log taken under the collector's lock.
        Dim Watcher As New Thread(
            Sub()
                Dim ExitCode = McLaunchWatch(Instance, GameProcess)
                If ExitCode = 0 Then Return
                McLaunchLog($"游戏异常退出（返回值 {ExitCode}）", LogLevel.Warn)
                RunInUi(Sub() Call New FormAiCrash(Instance, Function()
                                                                  SyncLock LogLines
                                                                      Return LogLines.ToList()
                                                                  End SyncLock
                                                              End Function, Function() GameProcess.HasExited AndAlso Not HasRunningMinecraft).Show())
            End Sub) With {.IsBackground = True, .Name = "游戏监视"}
        Watcher.Start()
    End Sub

    ''' <summary>
    ''' 启动游戏进程，把它的输出逐行收集到 LogLines（保留最新的 1000 行）。
    ''' </summary>
    Public Function McLaunchProcess(Java As String, Arguments As String, WorkingDirectory As String, LogLines As List(Of String)) As Process
        Dim GameProcess As New Process With {.StartInfo = New ProcessStartInfo(Java, Arguments) With {
            .WorkingDirectory = WorkingDirectory, .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True}}
        Dim Receive = Sub(sender As Object, e As DataReceivedEventArgs)
                          If e.Data Is Nothing Then Return
                          SyncLock LogLines
                              LogLines.Add(e.Data)
                              ' Only the newest 1000 lines are kept: the 1001st line evicts the
                              ' oldest. Both streams share this handler, so lines interleave in
                              ' arrival order.
                              If LogLines.Count > 1000 Then LogLines.RemoveAt(0)
                          End SyncLock
                      End Sub
        AddHandler GameProcess.OutputDataReceived, Receive
        AddHandler GameProcess.ErrorDataReceived, Receive
        GameProcess.Start()
        ' Asynchronous reading must begin after Start. A null line marks the end of a stream and
        ' is skipped.
        GameProcess.BeginOutputReadLine()
        GameProcess.BeginErrorReadLine()
        Return GameProcess
    End Function

    ''' <summary>
    ''' 监视游戏进程直到退出：以当前生效的性能方案记录本次运行，窗口出现时标记就绪，运行中定时采样，退出后按结果结束记录。返回游戏的返回值。
    ''' </summary>
    Public Function McLaunchWatch(Instance As McInstance, GameProcess As Process) As Integer
        Dim Session As PerformanceSessionHandle = Nothing
        Try
            Dim Preset = PerformancePresetActive(Instance.PathIndie)
            ' If starting the session throws, Session stays Nothing, and the session calls below
            ' still receive it.
            Session = PerformanceSessionStart(Instance.PathIndie, Instance.Name, GameProcess, Preset?.PresetId, Preset?.PresetName, Preset?.Id, Preset?.OptionsSha256)
        Catch ex As Exception
            Logger.Warn(ex, "开始记录性能会话失败")
        End Try
        ' The loop polls once per second. Refresh is needed so MainWindowHandle reflects the
        ' current window, and WindowReady is called on every tick while a window exists.
        Do Until GameProcess.WaitForExit(1000)
            GameProcess.Refresh()
            If GameProcess.MainWindowHandle <> IntPtr.Zero Then PerformanceSessionWindowReady(Session)
            PerformanceSessionSample(Session)
        Loop
        ' The untimed WaitForExit also waits for redirected output to finish, so the last log
        ' lines arrive before the exit is reported.
        GameProcess.WaitForExit()
        PerformanceSessionFinish(Session, If(GameProcess.ExitCode = 0, "completed", "crashed"))
        McLaunchLog($"游戏已退出（返回值 {GameProcess.ExitCode}）")
        Return GameProcess.ExitCode
    End Function

    ''' <summary>
    ''' 由版本 JSON 生成 Java 的启动参数：内存、JVM 参数、主类与游戏参数，其中的 ${…} 占位符均已替换。
    ''' </summary>
    Public Function McLaunchArguments(Instance As McInstance, Login As McLoginResult, RamGb As Double) As String
        Dim Json = Instance.JsonObject
        Dim Separator = If(OperatingSystem.IsWindows(), ";", ":")
        Dim Values As New Dictionary(Of String, String) From {
            {"auth_player_name", Login.Name}, {"auth_uuid", Login.Uuid}, {"auth_access_token", Login.AccessToken},
            {"auth_session", Login.AccessToken}, {"clientid", Login.ClientToken}, {"auth_xuid", "0"}, {"user_type", "legacy"},
            {"user_properties", "{}"}, {"version_name", Instance.Name}, {"version_type", "PCL"},
            {"game_directory", Instance.PathIndie.TrimEnd(Path.DirectorySeparatorChar)},
            {"assets_root", Path.Combine(Instance.PathMinecraft, "assets")}, {"game_assets", Path.Combine(Instance.PathMinecraft, "assets")},
            {"assets_index_name", If(Json("assetIndex")?("id")?.ToString(), If(Json("assets")?.ToString(), "legacy"))},
            {"natives_directory", Instance.PathVersion & Instance.Name & "-natives"},
            {"library_directory", Path.Combine(Instance.PathMinecraft, "libraries")}, {"classpath_separator", Separator},
            {"launcher_name", "PCL"}, {"launcher_version", "1"},
            {"classpath", String.Join(Separator, McLibListGet(Instance, True).Select(Function(l) l.LocalPath))}}
        ' The heap limit is given in megabytes: RamGb 2.5 gives -Xmx2560m.
        Dim JvmArguments As New List(Of String) From {$"-Xmx{CInt(RamGb * 1024)}m"}
        Dim GameArguments As New List(Of String)
        ' Newer version JSON has an arguments object with rule-filtered lists. Older JSON has a
        ' single minecraftArguments string, split on spaces, plus fixed natives and classpath JVM
        ' arguments.
        If Json("arguments") IsNot Nothing Then
            JvmArguments.AddRange(McLaunchArgumentList(Json("arguments")("jvm")))
            GameArguments.AddRange(McLaunchArgumentList(Json("arguments")("game")))
        Else
            JvmArguments.AddRange({"-Djava.library.path=${natives_directory}", "-cp", "${classpath}"})
            GameArguments.AddRange(If(Json("minecraftArguments")?.ToString(), "").Split(" "c, StringSplitOptions.RemoveEmptyEntries))
        End If
        ' The main class sits between the JVM and game arguments. Only ${name} placeholders found
        ' in Values are replaced; others such as ${unknown} stay as written.
        Dim All = JvmArguments.Append(Json("mainClass")?.ToString()).Concat(GameArguments).
            Select(Function(Argument) Text.RegularExpressions.Regex.Replace(Argument, "\$\{(\w+)\}", Function(m) If(Values.ContainsKey(m.Groups(1).Value), Values(m.Groups(1).Value), m.Value)))
        ' Arguments containing a space are wrapped in quotes, so a game directory such as C:\My
        ' Games\x stays a single argument.
        Return String.Join(" ", All.Select(Function(Argument) If(Argument.Contains(" "c), """" & Argument & """", Argument)))
    End Function

    ''' <summary>
    ''' 版本 JSON 中 arguments.game / arguments.jvm 的参数，只保留规则允许当前系统的项。
    ''' </summary>
    Private Function McLaunchArgumentList(Arguments As JToken) As List(Of String)
        Dim Result As New List(Of String)
        ' A missing or non-array token yields an empty list. Plain strings are always kept. Object
        ' items are kept only when their rules pass, and their value may be a single string or an
        ' array.
        For Each Item In If(TryCast(Arguments, JArray), New JArray)
            If Item.Type = JTokenType.String Then
                Result.Add(Item.ToString())
            ElseIf McJsonRuleCheck(Item("rules")) Then
                Dim Value = Item("value")
                If Value.Type = JTokenType.Array Then Result.AddRange(Value.Select(Function(v) v.ToString())) Else Result.Add(Value.ToString())
            End If
        Next
        Return Result
    End Function
#End Region

    ''' <summary>
    ''' 写入启动日志。
    ''' </summary>
    Public Sub McLaunchLog(Text As String, Optional Level As LogLevel = LogLevel.Info)
        Logger.Log(Nothing, "[Launch] " & Text, Level, LogBehavior.None)
    End Sub

End Module
