Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' 本地崩溃分析：收集游戏日志、最新的崩溃报告与 JVM 错误日志，按规则表识别常见的崩溃原因。
''' 调用顺序为 Collect、Prepare、Analyze，之后可读取摘要、AI 上下文或输出错误报告。
''' </summary>
Public Class CrashAnalyzer

    ''' <summary>
    ''' Used only for its name in Output. It may be Nothing, and then the name is written as 未知.
    ''' </summary>
    Private ReadOnly Instance As McInstance
    ''' <summary>
    ''' Replaced as a whole by Collect, which turns a Nothing argument into an empty list.
    ''' </summary>
    Private LogLines As New List(Of String)
    ''' <summary>
    ''' Both paths stay Nothing when the folder is missing or has no matching file, and Prepare and
    ''' Output check for that.
    ''' </summary>
    Private CrashReportPath As String
    Private JvmErrorPath As String
    ''' <summary>
    ''' These start empty, so Analyze and GetAiContext still work when Prepare was never called.
    ''' </summary>
    Private CrashReport As String = ""
    Private JvmError As String = ""
    ''' <summary>
    ''' 识别出的原因，每项一句中文，去重并保持发现顺序。
    ''' </summary>
    Private ReadOnly Findings As New List(Of String)

    ''' <summary>
    ''' Each rule turns one match into a finding. The texts are searched with the rules in this
    ''' order, so findings keep this order too.
    ''' </summary>
    Private Shared ReadOnly Rules As New List(Of KeyValuePair(Of Regex, Func(Of Match, String))) From {
        Rule("Mod ID: '([^']+)', Requested by: '([^']+)'",
             Function(m) $"缺少前置 Mod 或其版本不符：{m.Groups(1).Value}（{m.Groups(2).Value} 需要）"),
        Rule("Mod `([^`]+)` \(([^)]+)\) requires `([^`]+)` \(([^)]+)\)",
             Function(m) $"缺少前置 Mod 或其版本不符：{m.Groups(3).Value}（{m.Groups(4).Value}），{m.Groups(1).Value} 需要"),
        Rule("Mod '([^']+)' \([^)]+\)[^\r\n]*? requires [^\r\n]*? of (?:'[^']+' \(([^)]+)\)|(?:mod )?([^,\s]+)),? which is missing",
             Function(m) $"缺少前置 Mod：{If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)}（{m.Groups(1).Value} 需要）"),
        Rule("Mod (\S+) \([^)]*\) requires \[([^@\]]+)",
             Function(m) $"缺少前置 Mod：{m.Groups(2).Value}（{m.Groups(1).Value} 需要）"),
        Rule("Mod ID: '([^']+)' from mod files: ([^\r\n]+)",
             Function(m) $"Mod 重复安装：{m.Groups(1).Value}（{m.Groups(2).Value.Trim()}），只保留一个"),
        Rule("(?i)(?:DuplicateModsFoundException|duplicate mod id|duplicate instances of)",
             Function(m) "存在重复安装的 Mod，只保留其中一个"),
        Rule("UnsupportedClassVersionError|compiled by a more recent version of the Java Runtime",
             Function(m) "Java 版本过低：游戏或 Mod 需要更新的 Java，请在版本设置中选择更高版本的 Java"),
        Rule("java\.lang\.OutOfMemoryError",
             Function(m) "内存不足（OutOfMemoryError）：请增大游戏内存，或减少 Mod 与光影"),
        Rule("Mixin apply for mod ([\w\-]+) failed|in config \[([\w\-.]+?)\.mixins?\.json\] FAILED",
             Function(m) $"Mod 的 Mixin 注入失败：{If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)}"),
        Rule("Suspected Mods?:[ \t]*(?:\r?\n[ \t]+)?(?!None|NONE|Unknown)(\S[^\r\n]*)",
             Function(m) $"崩溃报告怀疑的 Mod：{m.Groups(1).Value.Trim()}"),
        Rule("Pixel format not accelerated|GLFW error 65542|driver does not appear to support OpenGL|No OpenGL context|" &
             "atio6axx\.dll|ig[0-9a-z]+icd(?:32|64)\.dll|nvoglv(?:32|64)\.dll",
             Function(m) "显卡驱动或 OpenGL 出错：请更新显卡驱动，并确认游戏使用的是独立显卡")
    }

    ''' <summary>
    ''' Each pattern is compiled once with CultureInvariant, when the shared Rules list is built.
    ''' </summary>
    Private Shared Function Rule(Pattern As String, Describe As Func(Of Match, String)) As KeyValuePair(Of Regex, Func(Of Match, String))
        Return New KeyValuePair(Of Regex, Func(Of Match, String))(New Regex(Pattern, RegexOptions.CultureInvariant), Describe)
    End Function

    Public Sub New(Optional Instance As McInstance = Nothing)
        Me.Instance = Instance
    End Sub

    ''' <summary>
    ''' 记录游戏日志，并找出 Folder 中最新的崩溃报告（crash-reports\crash-*.txt）与 JVM 错误日志（hs_err_pid*.log）。
    ''' </summary>
    Public Sub Collect(Folder As String, Lines As List(Of String))
        LogLines = If(Lines, New List(Of String))
        ' Crash reports are looked for in the crash-reports subfolder, and JVM error logs in the
        ' folder itself.
        CrashReportPath = NewestFile(Path.Combine(Folder, "crash-reports"), "crash-*.txt")
        JvmErrorPath = NewestFile(Folder, "hs_err_pid*.log")
    End Sub

    Private Shared Function NewestFile(Folder As String, Pattern As String) As String
        If Not Directory.Exists(Folder) Then Return Nothing
        ' The newest file is the one with the latest LastWriteTimeUtc. When no file matches,
        ' FirstOrDefault gives Nothing and ?. passes that on.
        Return New DirectoryInfo(Folder).EnumerateFiles(Pattern).
            OrderByDescending(Function(Info) Info.LastWriteTimeUtc).FirstOrDefault()?.FullName
    End Function

    ''' <summary>
    ''' 读取收集到的文件。
    ''' </summary>
    Public Sub Prepare()
        ' Each file is read whole, and a read failure throws out of Prepare.
        CrashReport = If(CrashReportPath Is Nothing, "", File.ReadAllText(CrashReportPath))
        JvmError = If(JvmErrorPath Is Nothing, "", File.ReadAllText(JvmErrorPath))
    End Sub

    Public Sub Analyze()
        Findings.Clear()
        ' The game log is joined with LF, so each of its lines ends where patterns built on
        ' [^\r\n] stop. The texts are searched in the order game log, crash report, JVM log.
        Dim Texts = {String.Join(vbLf, LogLines), CrashReport, JvmError}
        ' The rule loop is the outer one, so findings are grouped by rule first. Within one rule,
        ' matches in the game log come before those in the crash report, which come before the JVM
        ' log.
        For Each Item In Rules
            For Each Content In Texts
                For Each Found As Match In Item.Key.Matches(Content)
                    Dim Finding = Item.Value(Found)
                    ' Findings are deduplicated on the finished sentence, so the same cause found
                    ' in two texts is listed once.
                    If Not Findings.Contains(Finding) Then Findings.Add(Finding)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' 给玩家看的简短结论。最多列出 8 项原因。
    ''' </summary>
    Public Function GetAiLocalSummary() As String
        If Findings.Count = 0 Then Return "PCL 本地规则未能识别出崩溃原因，请查看日志末尾与崩溃报告中的第一个异常。"
        Dim Summary = "PCL 本地规则发现：" & String.Join("；", Findings.Take(8)) & "。"
        ' For example, 11 findings list the first 8 joined with ；, then add 另有 3 项类似问题。
        If Findings.Count > 8 Then Summary &= $"另有 {Findings.Count - 8} 项类似问题。"
        Return Summary
    End Function

    ''' <summary>
    ''' The findings, then the start of the crash report (description and stack trace come first),
    ''' the start of the JVM error log (its problematic frame comes first) and the end of the game
    ''' log. The crash report may fill 2/5 of what the findings leave, the JVM log 1/5, and the game
    ''' log takes the rest. The whole text is at most MaxChars long.
    ''' </summary>
    Public Function GetAiContext(MaxChars As Integer) As String
        If MaxChars <= 0 Then Return ""
        Dim Builder As New StringBuilder()
        Builder.Append("=== PCL 本地规则识别结果 ===" & vbLf)
        If Findings.Count = 0 Then Builder.Append("（未识别出已知原因）" & vbLf)
        For Each Finding In Findings
            Builder.Append("- " & Finding & vbLf)
        Next
        ' Remaining is worked out once, after the findings, and both shares below come from it.
        ' For example, MaxChars 10000 with a 200-character findings part gives 9800: the crash
        ' report gets up to 3920 and the JVM log up to 1960.
        Dim Remaining = Math.Max(0, MaxChars - Builder.Length)
        If CrashReport <> "" Then
            Builder.Append($"=== 崩溃报告（{Path.GetFileName(CrashReportPath)}） ===" & vbLf)
            Builder.Append(Head(CrashReport, Remaining * 2 \ 5) & vbLf)
        End If
        If JvmError <> "" Then
            Builder.Append($"=== JVM 错误日志（{Path.GetFileName(JvmErrorPath)}） ===" & vbLf)
            Builder.Append(Head(JvmError, Remaining \ 5) & vbLf)
        End If
        Dim Log = String.Join(vbLf, LogLines)
        If Log <> "" Then
            Builder.Append("=== 游戏日志末尾 ===" & vbLf)
            ' The log gets whatever is left after everything appended so far, headers included, so
            ' it grows when the crash report or JVM log is shorter than its share. It keeps the
            ' tail of the log.
            Dim LogBudget = Math.Max(0, MaxChars - Builder.Length)
            Builder.Append(If(Log.Length > LogBudget, Log.Substring(Log.Length - LogBudget), Log))
        End If
        ' The final cut is still needed because the findings and headers alone can go past
        ' MaxChars; Remaining only clamps the shares to 0.
        Return If(Builder.Length > MaxChars, Builder.ToString(0, MaxChars), Builder.ToString())
    End Function

    Private Shared Function Head(Text As String, MaxChars As Integer) As String
        Return If(Text.Length > MaxChars, Text.Substring(0, MaxChars), Text)
    End Function

    ''' <summary>
    ''' 把游戏日志、崩溃报告、JVM 错误日志、本地分析结论与 ExtraFiles 中存在的文件写入
    ''' PCL\CrashReport 下的一个新文件夹；IsHidden 为 False 时随后打开它。
    ''' </summary>
    Public Sub Output(IsHidden As Boolean, ExtraFiles As List(Of String))
        ' The folder name is local time to the second, so two outputs in the same second share one
        ' folder and its files are overwritten.
        Dim Folder = Path.Combine(MeloongCore.Paths.Base, "PCL", "CrashReport", "错误报告-" & Date.Now.ToString("yyyy-MM-dd_HH.mm.ss"))
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "PCL 本地分析.txt"),
                          $"实例：{If(Instance?.Name, "未知")}" & vbCrLf & GetAiLocalSummary() & vbCrLf, Encoding.UTF8)
        If LogLines.Count > 0 Then File.WriteAllLines(Path.Combine(Folder, "游戏日志.txt"), LogLines, Encoding.UTF8)
        ' Nothing entries and paths that no longer exist are skipped. Sources with the same file
        ' name overwrite each other, and the later one wins.
        For Each Source In {CrashReportPath, JvmErrorPath}.Concat(If(ExtraFiles, New List(Of String)))
            If Source IsNot Nothing AndAlso File.Exists(Source) Then File.Copy(Source, Path.Combine(Folder, Path.GetFileName(Source)), True)
        Next
        If Not IsHidden Then ModBase.OpenExplorer(Folder)
    End Sub

End Class
