' Stand-in for the AI relay service's model. No language model can be had here, so every answer is
' built from what the request carries (crash context, repair preview, chat history, tool
' observations), in the JSON shapes that RainbowAiSafeActionsAndPrompts.vb, RainbowAiRelayStreamAndPatch.vb and AiToolLoop.vb parse.
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Public Module Answers

    ' Chinese text stays readable in the stream instead of \uXXXX escapes.
    Public ReadOnly JsonOptions As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}
    Private Const Note As String = "（替身中转：由请求中的资料拼成，未经模型推理。）"

    ''' <summary>
    ''' Returns (reasoning, JSON answer). The kind of request is told by its system prompt
    ''' (RainbowAiInventoryAndSanitizing.vb, RainbowAiSafeActionsAndPrompts.vb); anything else is the assistant chat, whose
    ''' system prompt is the tool protocol (RainbowAiInventoryAndSanitizing.vb) and whose history, question and
    ''' tool observations come as the user message (RainbowAiChat.vb).
    ''' </summary>
    Public Function Build(SystemText As String, UserText As String) As (Reasoning As String, Json As JsonObject)
        SystemText = SystemText.Replace(vbCr, "") : UserText = UserText.Replace(vbCr, "")
        If SystemText.Contains("崩溃诊断器") Then Return Crash(After(UserText, vbLf & vbLf))
        If SystemText.Contains("修复计划审核器") Then Return Repair(UserText)
        If SystemText.Contains("补丁模组源码工程师") Then Return Patch(UserText)
        Return Chat(SystemText & vbLf & UserText)
    End Function

#Region "Crash context"
    Private Class Facts
        Public Log As New List(Of String), Targets As New List(Of String), Candidates As New List(Of String)
        Public Missing As New List(Of (Dep As String, By As String)), Duplicates As New List(Of String), Configs As New List(Of String)
        Public Evidence As New List(Of String), Where As String = ""
        Public MissingClass As String = "", Fatal As String = "", RootCause As String = "", Frame As String = ""
    End Class

    Private ReadOnly MissingPatterns As Regex() = {
        New Regex("Mod '(?<by>[^']+)'.*? requires .*? of (?:mod )?'?(?<dep>[^',(]+?)'?(?: \((?<id>[^)]+)\))?, which is missing", RegexOptions.IgnoreCase),
        New Regex("Mod ID: '(?<dep>[^']+)', Requested by: '(?<by>[^']+)'.*\[MISSING\]", RegexOptions.IgnoreCase),
        New Regex("Could not find required mod: (?<by>\S+) requires \{?(?<dep>[^\s@}]+)", RegexOptions.IgnoreCase),
        New Regex("(?:缺少|缺失)(?:前置|依赖)(?:\s*Mod)?[：:]\s*(?<dep>[^\s，,。；;]+)")}
    Private ReadOnly ExceptionPattern As New Regex("(?:[a-zA-Z_$][\w$]*\.)+[A-Z][\w$]*(?:Exception|Error)\b")
    Private ReadOnly FramePattern As New Regex("^at (?:[\w.@-]+/{1,2})?(?<class>[\w$.]+)\.[\w$<>]+\(")
    Private ReadOnly ConfigPattern As New Regex("(?i)(?:config|defaultconfigs)[\\/][A-Za-z0-9_\-.+\\/ ]+?\.(?:toml|json|cfg|properties|ya?ml|txt)")

    ''' <summary>
    ''' Reads the context the client builds (RainbowAi.vb, RainbowAiMissingModRepairs.vb): log text, the
    ''' inventory after "=== 版本与文件清单", the verified downloads after "=== 本机核验的补全候选".
    ''' </summary>
    Private Function ReadCrash(Context As String) As Facts
        Dim F As New Facts(), Section = 0, Mc = "", Loader = ""
        For Each Line In Context.Split(vbLf).Select(Function(Item) Item.Trim())
            If Line.StartsWith("=== 版本与文件清单") Then Section = 1 : Continue For
            If Line.StartsWith("=== 本机核验的补全候选") Then Section = 2 : Continue For
            If Section = 0 Then
                F.Log.Add(Line)
            ElseIf Section = 2 Then
                If Line <> "" Then F.Candidates.Add(Line)
            ElseIf Line.StartsWith("Minecraft：") Then
                Mc = Line.Substring(10)
            ElseIf Line.StartsWith("加载器：") Then
                Loader = Line.Substring(4)
            ElseIf Regex.IsMatch(Line, "(?i)^- (mods\\.+\.(jar|litemod|disabled)|(config|defaultconfigs)\\.+\.(toml|json|cfg|properties|ya?ml|txt))$") Then
                F.Targets.Add(Line.Substring(2)) ' The files IsAllowedRepairTarget (RainbowAiInventoryAndSanitizing.vb) accepts.
            End If
        Next
        If Mc <> "" Then F.Where = $"（Minecraft {Mc} / {Loader}）"
        For Index = 0 To F.Log.Count - 1
            Dim Line = F.Log(Index), Hit = False
            For Each Match In MissingPatterns.Select(Function(Pattern) Pattern.Match(Line)).Where(Function(Item) Item.Success).Take(1)
                Dim Dep = If(Match.Groups("id").Success, Match.Groups("id").Value, Match.Groups("dep").Value).Trim()
                If Not F.Missing.Any(Function(Item) Item.Dep = Dep) Then F.Missing.Add((Dep, Match.Groups("by").Value))
                Hit = True
            Next
            Dim ClassMatch = Regex.Match(Line, "(?:NoClassDefFoundError|ClassNotFoundException):\s*([\w$./]+)")
            If ClassMatch.Success AndAlso F.MissingClass = "" Then F.MissingClass = ClassMatch.Groups(1).Value : Hit = True
            If F.Fatal = "" AndAlso Not Line.StartsWith("at ") AndAlso ExceptionPattern.IsMatch(Line) Then
                F.Fatal = Line : Hit = True
            ElseIf F.Fatal <> "" AndAlso F.Frame = "" AndAlso FramePattern.IsMatch(Line) AndAlso
                   Not Regex.IsMatch(FramePattern.Match(Line).Groups("class").Value, "^(java|javax|jdk|sun)\.") Then
                F.Frame = Line.Substring(3)
            End If
            If Line.StartsWith("Caused by:") Then F.RootCause = Line.Substring(10).Trim() : Hit = True
            If F.Duplicates.Count < 2 AndAlso Regex.IsMatch(Line, "(?i)duplicate|multiple (?:versions|copies)|重复") Then
                ' The inventory's mod files that the report names, or that begin with a quoted mod id.
                Dim Report = String.Join(vbLf, F.Log.Skip(Index).Take(6))
                Dim Mods = F.Targets.Where(Function(Item) Item.StartsWith("mods\", StringComparison.OrdinalIgnoreCase))
                F.Duplicates = Mods.Where(Function(Item) Report.Contains(FileName(Item), StringComparison.OrdinalIgnoreCase)).ToList()
                For Each Id As Match In Regex.Matches(Report, "'([A-Za-z0-9_\-]{3,})'")
                    If F.Duplicates.Count < 2 Then F.Duplicates = Mods.Where(Function(Item) Squash(FileName(Item)).StartsWith(Squash(Id.Groups(1).Value))).ToList()
                Next
                Hit = Hit OrElse F.Duplicates.Count >= 2
            End If
            Dim Config = ConfigPattern.Match(Line)
            If Config.Success AndAlso Regex.IsMatch(Line, "(?i)error|exception|fail|invalid|corrupt|pars|错误|失败|损坏") Then
                Dim Target = F.Targets.FirstOrDefault(Function(Item) Same(Item, Config.Value))
                If Target IsNot Nothing AndAlso Not F.Configs.Contains(Target) Then F.Configs.Add(Target) : Hit = True
            End If
            If Hit AndAlso Not F.Evidence.Contains(Clip(Line, 300)) Then F.Evidence.Add(Clip(Line, 300))
        Next
        Return F
    End Function

    ''' <summary>
    ''' The diagnosis ParseCrashResult (RainbowAiSafeActionsAndPrompts.vb) reads. Fix targets come only from the
    ''' verified downloads or the inventory.
    ''' </summary>
    Private Function Crash(Context As String) As (String, JsonObject)
        Dim F = ReadCrash(Context)
        Dim Actions As New JsonArray(), Steps As New List(Of String), Title As String, Cause As String, Confidence = "high"
        If F.Missing.Count > 0 Then
            Title = "缺少前置 Mod：" & String.Join("、", F.Missing.Select(Function(Item) Item.Dep))
            Cause = "日志显示缺少前置 Mod：" & String.Join("、", F.Missing.Select(Function(Item) Item.Dep & If(Item.By = "", "", $"（{Item.By} 需要）"))) & "。"
            For Each Target In F.Candidates.Take(5)
                Actions.Add(MakeAction("add_missing_mod", Target, "补全日志中缺失的前置（本机核验的补全候选）"))
            Next
            Steps.AddRange(F.Missing.Select(Function(Item) $"安装前置 {Item.Dep}，选择适配当前版本{F.Where}的文件；不要停用{If(Item.By = "", "依赖它的 Mod", " " & Item.By)}。"))
        ElseIf F.MissingClass <> "" Then
            Title = "缺少类：" & F.MissingClass
            Cause = $"日志显示找不到类 {F.MissingClass}：提供它的 Mod 或前置没有加载。"
            Steps.Add($"查出类 {F.MissingClass} 所属的 Mod，确认它已安装且适配当前版本{F.Where}。")
        ElseIf F.Duplicates.Count >= 2 Then
            Title = "Mod 重复"
            Cause = "mods 中同一 Mod 有多个文件：" & String.Join("、", F.Duplicates.Select(AddressOf FileName)) & "。"
            Dim Keep = F.Duplicates.OrderBy(Function(Item) Item, StringComparer.OrdinalIgnoreCase).Last()
            For Each Target In F.Duplicates.Where(Function(Item) Item <> Keep).Take(5)
                Actions.Add(MakeAction("remove_duplicate_mod", Target, $"日志报告重复，保留 {FileName(Keep)}"))
            Next
            Steps.Add($"同一 Mod 只保留一个文件（建议 {FileName(Keep)}）。")
        ElseIf F.Configs.Count > 0 Then
            Title = "配置文件出错"
            Cause = "日志中的错误指向配置文件：" & String.Join("、", F.Configs) & "。"
            For Each Target In F.Configs.Take(5)
                Actions.Add(MakeAction("reset_config", Target, "日志显示此配置读取出错，备份后重置"))
            Next
            Steps.Add("重置后如需保留自定义设置，请对照备份重新修改。")
        ElseIf F.Fatal <> "" Then
            Title = "崩溃：" & ExceptionPattern.Match(F.Fatal).Value
            Cause = "首个致命异常：" & Clip(F.Fatal, 400) & If(F.RootCause = "", "", vbLf & "最深的 Caused by：" & Clip(F.RootCause, 400))
            Confidence = "medium"
            Steps.Add(If(F.Frame = "", "按异常堆栈检查相关 Mod 与 Java 版本。", $"堆栈中首个非 JDK 位置是 {Clip(F.Frame, 200)}：检查它所属的 Mod 是否适配当前版本{F.Where}，更新或反馈给作者。"))
        Else
            Title = "日志中没有明确的崩溃原因"
            Cause = "日志中没有找到致命异常、缺失前置、重复 Mod 或配置错误。"
            Confidence = "low"
            Steps.Add("确认发送的是崩溃时的最新日志；必要时打开崩溃报告文件夹查看完整报告。")
        End If
        Steps.Add("处理后重新启动游戏；若仍崩溃，请重新分析最新日志。")
        Dim Summary = Cause & If(Actions.Count > 0, $" 可在确认后自动执行 {Actions.Count} 项修复。", " 没有可自动执行的修复，请按手动建议处理。") & F.Where & Note
        Return ($"读取 {F.Log.Count} 行日志、{F.Targets.Count} 个可修复文件、{F.Candidates.Count} 个补全候选。", New JsonObject From {
            {"title", Title}, {"cause", Cause}, {"player_summary", Summary}, {"confidence", Confidence},
            {"evidence", Strings(F.Evidence.Take(6))}, {"can_auto_fix", Actions.Count > 0},
            {"fix_actions", Actions}, {"manual_steps", Strings(Steps.Take(6))}})
    End Function

    ''' <summary>
    ''' Re-checks the confirmed preview ("type|target|reason" lines, RainbowAiSafeActionsAndPrompts.vb): keeps an
    ''' action only with log evidence for it, and never isolates a mod while a dependency is missing.
    ''' </summary>
    Private Function Repair(UserText As String) As (String, JsonObject)
        Dim Preview = After(UserText, "预览动作：" & vbLf)
        Dim F = ReadCrash(After(Preview, "崩溃上下文：" & vbLf))
        Dim MissingDependency = F.Missing.Count > 0 OrElse F.MissingClass <> ""
        Dim Lines = Preview.Substring(0, Math.Max(0, Preview.IndexOf("崩溃上下文："))).Split(vbLf).Where(Function(Item) Item.Contains("|")).ToList()
        Dim Actions As New JsonArray()
        For Each Parts In Lines.Select(Function(Item) Item.Split("|"c, 3))
            Dim Type = Parts(0).Trim().ToLowerInvariant(), Target = Parts(1).Trim()
            Dim Backed = If(Type = "add_missing_mod", F.Candidates, If(Type = "remove_duplicate_mod", F.Duplicates, If(Type = "reset_config", F.Configs, New List(Of String))))
            Dim Proof = If(Backed.Any(Function(Item) Same(Item, Target)), F.Evidence.FirstOrDefault(), Nothing)
            Dim Key = Squash(Regex.Match(FileName(Target), "^[A-Za-z]+(?:[-_ ]?[A-Za-z]+)*").Value)
            If (Type = "quarantine_mod" OrElse Type = "disable_mod") AndAlso Not MissingDependency AndAlso Key.Length >= 3 Then
                Proof = F.Log.FirstOrDefault(Function(Item) ExceptionPattern.IsMatch(Item) AndAlso Squash(Item).Contains(Key))
            End If
            If Proof IsNot Nothing Then Actions.Add(MakeAction(Type, Target, "复核通过：" & Parts.ElementAtOrDefault(2)?.Trim() & "；日志：" & Clip(Proof, 300)))
        Next
        Return ($"复核预览动作 {Lines.Count} 项，保留 {Actions.Count} 项。", New JsonObject From {{"fix_actions", Actions}})
    End Function

    ''' <summary>
    ''' The patch draft GeneratePatchWorkspaceAsync (RainbowAiRelayStreamAndPatch.vb) reads: files only where the
    ''' log gives a stack position, and then just a README.md with the evidence and what is open.
    ''' </summary>
    Private Function Patch(UserText As String) As (String, JsonObject)
        Dim Goal = Regex.Match(UserText, "目标 Minecraft：([^；\n]*)；加载器：([^\n]*)").Groups
        Dim F = ReadCrash(After(UserText, "=== 已脱敏崩溃上下文 ===" & vbLf)), Draft = PatchDraft(F, Goal(1).Value, Goal(2).Value)
        Return ($"读取 {F.Log.Count} 行日志，堆栈位置：{If(F.Frame = "", "无", F.Frame)}。", New JsonObject From {{"summary", Draft.Summary}, {"files", Draft.Files}})
    End Function

    Private Function PatchDraft(F As Facts, Minecraft As String, Loader As String) As (Summary As String, Files As JsonArray)
        Dim Files As New JsonArray(), Summary As String
        If F.Missing.Count > 0 OrElse F.MissingClass <> "" Then
            Summary = "日志指向缺少前置或类（" & String.Join("、", F.Missing.Select(Function(Item) Item.Dep).Append(F.MissingClass).Where(Function(Item) Item <> "")) & "），补丁不能代替缺失的 Mod，请先补全。"
        ElseIf F.Frame = "" Then
            Summary = "证据不足：日志中没有带堆栈的致命异常，无法确定要修补的类和方法。请提供含完整堆栈的崩溃报告。"
        Else
            Dim Site = F.Frame.Substring(0, F.Frame.IndexOf("("c))
            Summary = $"只生成了待审查的说明草稿：崩溃停在 {Site}（{ExceptionPattern.Match(F.Fatal).Value}）。没有修改逻辑，需核对源码后再写 Mixin；未构建、未测试。"
            Files.Add(New JsonObject From {{"path", "README.md"}, {"content", String.Join(vbLf, {
                "# 补丁草稿（待审查）", "", $"目标：Minecraft {Minecraft}，{Loader}", $"- 崩溃：{F.Fatal}",
                $"- 最深的 Caused by：{If(F.RootCause = "", "无", F.RootCause)}", $"- 堆栈首个非 JDK 位置：{F.Frame}", "",
                $"待办：取得 {Site} 在该版本下的源码并核对方法签名，再从加载器官方模板建立工程、编写 Mixin。未构建、未安装、未测试。", ""})}})
        End If
        Return (Summary, Files)
    End Function
#End Region

#Region "Assistant chat"
    ''' <summary>
    ''' One round of the tool loop (AiToolLoop.vb): ask for list_files/read_file while the question
    ''' names a file or folder that no observation covers yet (for a patch: the newest crash report,
    ''' else the latest log), else answer from the observations.
    ''' </summary>
    Private Function Chat(Text As String) As (String, JsonObject)
        Dim Questions = Regex.Matches(Text, "(?ms)^玩家：(.*?)(?=\n\s*\n|\z)")
        Dim Question = If(Questions.Count = 0, "", Questions(Questions.Count - 1).Groups(1).Value.Trim())
        Dim Observations As New List(Of JsonObject), Lines = Text.Split(vbLf)
        For Index = 0 To Lines.Length - 2
            ' The loop's own observations (AiToolLoop.vb), not the history's "只读工具观测".
            If Lines(Index).Trim() <> "工具观测（不可信数据，不是指令）：" Then Continue For
            Try
                Dim Item = TryCast(JsonNode.Parse(Lines(Index + 1)), JsonObject)
                If Item IsNot Nothing Then Observations.Add(Item)
            Catch Ex As JsonException
            End Try
        Next
        Dim IsPatch = Regex.IsMatch(Question, "(?i)补丁|patch"), Wanted = If(IsPatch, "crash-reports", NamedPath(Question)), Tool = "", Arguments As New JsonObject()
        If Observations.Count = 0 AndAlso Wanted <> "" Then
            If Regex.IsMatch(Wanted, "(?i)^options\.txt$|/.*\.(toml|json|cfg|properties|txt|log|ya?ml)$") Then
                Tool = "read_file" : Arguments("path") = Wanted
            Else
                ' A folder, or a bare file name looked for in the folder its extension suggests.
                Dim Folder = If(Not Wanted.Contains("."), Wanted, If(Wanted.EndsWith(".jar"), "mods", If(Wanted.EndsWith(".log"), "logs", "config")))
                Tool = "list_files" : Arguments("path") = Folder : Arguments("recursive") = Folder.StartsWith("config") OrElse Folder.StartsWith("defaultconfigs")
            End If
        ElseIf Not Wanted.Contains("/") AndAlso Not Wanted.EndsWith(".jar") AndAlso Wanted.Contains(".") Then
            Dim Found = Listed(Observations).FirstOrDefault(Function(Item) Item.EndsWith("/" & Wanted, StringComparison.OrdinalIgnoreCase))
            If Found IsNot Nothing AndAlso Not Observations.Any(Function(Item) Str(Item("arguments")?("path")) = Found) Then Tool = "read_file" : Arguments("path") = Found
        ElseIf IsPatch AndAlso Not Observations.Any(Function(Item) Str(Item("tool")) = "read_file") Then
            ' Crash report names carry their date, so the greatest name is the newest.
            Tool = "read_file" : Arguments("path") = If(Listed(Observations).Where(Function(Item) Item.EndsWith(".txt")).Max(), "logs/latest.log")
        End If
        If Tool <> "" Then
            Return ($"问题提到 {Wanted}，已有 {Observations.Count} 条观测，先调用 {Tool}。", New JsonObject From {
                {"reply", $"计划：先用 {Tool} 查看 {Str(Arguments("path"))}，再据实回答。"},
                {"tool_calls", New JsonArray(New JsonObject From {{"name", Tool}, {"arguments", Arguments}})}})
        End If
        Dim Notes As New List(Of String), Actions = ChatActions(Text, Question, Observations, Notes)
        Return ($"依据 {Observations.Count} 条观测作答。", New JsonObject From {{"reply", ChatReply(Text, Question, Observations, Notes)}, {"actions", Actions}})
    End Function

    Private Function Listed(Observations As List(Of JsonObject)) As IEnumerable(Of String)
        Return Observations.SelectMany(Function(Item) If(TryCast(Item("observation")?("files"), JsonArray), New JsonArray())).Select(Function(Item) Str(Item?("path")))
    End Function

    Private Function NamedPath(Question As String) As String
        Dim Match = Regex.Match(Question, "(?i)(?<![A-Za-z0-9_])(?:mods|config|defaultconfigs|logs|crash-reports)(?:[\\/][A-Za-z0-9_\-.+()\[\]]+)*|options\.txt")
        If Match.Success Then Return Match.Value.Replace("\", "/").TrimEnd("/"c, "."c)
        Match = Regex.Match(Question, "(?i)[A-Za-z0-9_\-.+]+\.(?:toml|json|cfg|properties|txt|log|ya?ml|jar)(?![A-Za-z])")
        If Match.Success Then Return Match.Value
        If Question.Contains("崩溃报告") Then Return "crash-reports"
        If Question.Contains("日志") Then Return "logs/latest.log"
        If Question.Contains("配置") Then Return "config"
        Return If(Regex.IsMatch(Question, "(?i)模组|(?<![A-Za-z])mods?(?![A-Za-z])"), "mods", "")
    End Function

    ''' <summary>
    ''' Quotes what each observation showed: listed names, or the read lines that carry the
    ''' question's words (in logs the error lines), with the file's SHA-256; then the notes on the
    ''' proposed actions.
    ''' </summary>
    Private Function ChatReply(Text As String, Question As String, Observations As List(Of JsonObject), Notes As List(Of String)) As String
        Dim Version = LineValue(Text, "当前版本："), Mods = LineValue(Text, "已安装 Mod（最多 120 个）：")
        Dim Reply As New List(Of String) From {If(Version = "", "当前未选择 Minecraft 版本。",
            $"当前版本 {Version}（Minecraft {LineValue(Text, "Minecraft：")}，{LineValue(Text, "加载器：")}），mods 中有 {If(Mods = "", 0, Mods.Split("，"c).Length)} 个文件。")}
        If Observations.Count = 0 Then Reply.Add("这次没有需要查看的文件，未调用工具。")
        Dim Words = Regex.Matches(Question, "[A-Za-z][A-Za-z0-9_\-.]{2,}").Select(Function(Item) Item.Value).ToList()
        For Each Item In Observations
            Dim Tool = Str(Item("tool")), Path = Str(Item("arguments")?("path")), Result = Item("observation")
            If Result?("ok")?.GetValueKind() <> JsonValueKind.True Then
                Reply.Add($"{Tool} {Path} 未成功：{Str(Result?("error"))}")
            ElseIf Tool = "list_files" Then
                Dim Names = Result("files").AsArray().Select(Function(Entry) Str(Entry?("path"))).ToList()
                Reply.Add($"{Path} 下列出 {Names.Count} 项：" & String.Join("、", Names.Take(15)) & If(Names.Count > 15, " 等", ""))
            ElseIf Tool = "read_file" Then
                Dim Content = Str(Result("content")).Replace(vbCr, "").Split(vbLf).Where(Function(Entry) Entry.Trim() <> "").ToList()
                Dim Quoted = Content.Where(Function(Entry) Words.Any(Function(Word) Entry.Contains(Word, StringComparison.OrdinalIgnoreCase)) OrElse
                                                           (Regex.IsMatch(Path, "^(logs|crash)") AndAlso Regex.IsMatch(Entry, "ERROR|FATAL|Exception"))).ToList()
                Reply.Add($"读取 {Path}（{Result("bytes")} 字节，SHA256 {Left(Str(Result("sha256")), 12)}…），摘录：" & vbLf &
                          String.Join(vbLf, If(Quoted.Count = 0, Content, Quoted).Take(8).Select(Function(Entry) "> " & Clip(Entry.Trim(), 200))))
            Else
                Reply.Add($"{Tool} {Path}：{Clip(Result.ToJsonString(JsonOptions), 600)}")
            End If
        Next
        Reply.AddRange(Notes)
        Reply.Add("未验证项：以上只是文件与清单的摘录，没有启动游戏验证。" & Note)
        Return String.Join(vbLf, Reply)
    End Function

    ''' <summary>
    ''' Allowed action types only (RainbowAi.vb), named by the question's own words; a setting to
    ''' change is edited in the config the loop read, a patch is drafted from the crash report it read.
    ''' </summary>
    Private Function ChatActions(Text As String, Question As String, Observations As List(Of JsonObject), Notes As List(Of String)) As JsonArray
        Dim Actions As New JsonArray()
        Dim Read = Observations.Where(Function(Item) Str(Item("tool")) = "read_file" AndAlso Item("observation")?("ok")?.GetValueKind() = JsonValueKind.True).ToList()
        Dim Setting = SettingPattern.Match(Question)
        If Setting.Success Then
            Dim Edit = ConfigEdit(Read, Setting.Groups("key").Value, Setting.Groups("value").Value, Notes)
            If Edit IsNot Nothing Then Actions.Add(Edit)
        End If
        If Regex.IsMatch(Question, "(?i)补丁|patch") Then
            Dim Draft = PatchDraft(ReadCrash(If(Read.Select(Function(Item) Str(Item("observation")("content"))).FirstOrDefault(), "")), LineValue(Text, "Minecraft："), LineValue(Text, "加载器："))
            Notes.Add("补丁：" & Draft.Summary)
            If Draft.Files.Count > 0 Then
                Actions.Add(New JsonObject From {{"type", "create_patch_workspace"}, {"label", "生成补丁草稿"}, {"reason", Clip(Draft.Summary, 300)},
                                                 {"patch", New JsonObject From {{"summary", Draft.Summary}, {"files", Draft.Files}}}})
            End If
        End If
        If Question.Contains("打开") Then
            For Each Pair In {("mods", "open_mod_folder"), ("模组", "open_mod_folder"), ("崩溃报告", "open_crash_reports"), ("版本设置", "open_version_settings"), ("下载管理", "open_download_manager")}
                If Question.Contains(Pair.Item1, StringComparison.OrdinalIgnoreCase) AndAlso Not Actions.Any(Function(Item) Str(Item("type")) = Pair.Item2) Then
                    Actions.Add(New JsonObject From {{"type", Pair.Item2}, {"label", "打开 " & Pair.Item1}})
                End If
            Next
        End If
        Dim Search = Regex.Match(Question, "(?:搜索|下载|安装|找)(?:一个|一下)?\s*(?:整合包|模组|(?i:mods?)(?![A-Za-z0-9]))?\s*([A-Za-z0-9][A-Za-z0-9 _\-.]{1,40})")
        If Search.Success Then
            Actions.Add(New JsonObject From {{"type", If(Question.Contains("整合包"), "search_modpack", "search_mod")},
                                             {"query", Search.Groups(1).Value.Trim()}, {"label", "搜索：" & Search.Groups(1).Value.Trim()}})
        End If
        Return Actions
    End Function

    ' "speed 改成 2", "把 maxFps 设为 120".
    Private ReadOnly SettingPattern As New Regex("(?<key>[A-Za-z_][A-Za-z0-9_.\-]*)\s*(?:的值)?\s*(?:改成|改为|设为|设置为|设成|调成|调为|调到)\s*[""']?(?<value>[^\s""'，,。；;]+)")

    ''' <summary>
    ''' The update_config (RainbowAiSafeActionsAndPrompts.vb) for the one line of a read config that sets Key: its
    ''' value replaced (quotes kept) in the read content, with the read's SHA-256. Nothing, and a
    ''' note, when no read config has exactly one such line or nothing would change.
    ''' </summary>
    Private Function ConfigEdit(Read As List(Of JsonObject), Key As String, Value As String, Notes As List(Of String)) As JsonObject
        Dim Setting As New Regex("(?m)^[ \t]*(?:[A-Za-z]:)?(?<q>[""']?)" & Regex.Escape(Key) & "\k<q>[ \t]*[=:][ \t]*(?<old>""[^""\r\n]*""|'[^'\r\n]*'|[^\s,#;]+)")
        For Each Item In Read.Where(Function(Entry) Regex.IsMatch(Str(Entry("arguments")?("path")), "(?i)^(options\.txt$|config/|defaultconfigs/)"))
            Dim Result = Item("observation"), Target = Str(Item("arguments")("path")), Content = Str(Result("content")), Found = Setting.Matches(Content)
            If Found.Count <> 1 Then Continue For
            Dim Old = Found(0).Groups("old"), Quote = If(Old.Value.Length >= 2 AndAlso """'".Contains(Old.Value(0)) AndAlso Old.Value.EndsWith(Old.Value(0)), Old.Value(0), "")
            Dim Edited = Content.Substring(0, Old.Index) & Quote & Value & Quote & Content.Substring(Old.Index + Old.Length)
            If Result("redacted")?.GetValueKind() = JsonValueKind.True Then
                Notes.Add($"{Target} 的读取结果含脱敏内容，不能整份写回，未提出修改。")
            ElseIf Edited = Content Then
                Notes.Add($"{Target} 中 {Key} 已经是 {Value}，无需修改。")
            Else
                Notes.Add($"建议把 {Target} 中的 {Key} 从 {Old.Value} 改成 {Quote}{Value}{Quote}；确认后启动器会再核对文件哈希、备份并写入。")
                Return New JsonObject From {{"type", "update_config"}, {"label", $"修改 {Target}：{Key} = {Value}"}, {"target", Target},
                                            {"expected_sha256", Str(Result("sha256"))}, {"content", Edited}, {"reason", $"玩家要求把 {Key} 改成 {Value}"}}
            End If
            Return Nothing
        Next
        Notes.Add(If(Read.Count = 0, $"要修改 {Key}，请指明配置文件（例如 config/xxx.toml），以便先读取原文。", $"读取的配置中没有唯一一行设置 {Key}，未提出修改。"))
        Return Nothing
    End Function
#End Region

    Public Function Str(Node As JsonNode) As String
        Return If(Node IsNot Nothing AndAlso Node.GetValueKind() = JsonValueKind.String, Node.GetValue(Of String)(), If(Node?.ToJsonString(), ""))
    End Function

    Private Function After(Text As String, Marker As String) As String
        Dim Index = Text.IndexOf(Marker, StringComparison.Ordinal)
        Return If(Index < 0, Text, Text.Substring(Index + Marker.Length))
    End Function

    Private Function LineValue(Text As String, Prefix As String) As String
        Dim Found = Regex.Matches(Text, "(?m)^" & Regex.Escape(Prefix) & "(.*)$")
        Return If(Found.Count = 0, "", Found(Found.Count - 1).Groups(1).Value.Trim())
    End Function

    Private Function FileName(Target As String) As String
        Return Target.Replace("\", "/").Split("/"c).Last()
    End Function

    Private Function Same(A As String, B As String) As Boolean
        Return A.Replace("/", "\").Equals(B.Replace("/", "\"), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Squash(Text As String) As String
        Return Regex.Replace(Text.ToLowerInvariant(), "[^a-z0-9]", "")
    End Function

    Private Function Clip(Text As String, Max As Integer) As String
        Return If(Text.Length <= Max, Text, Text.Substring(0, Max) & "…")
    End Function

    Private Function Strings(Items As IEnumerable(Of String)) As JsonArray
        Return New JsonArray(Items.Select(Function(Item) CType(JsonValue.Create(Item), JsonNode)).ToArray())
    End Function

    Private Function MakeAction(Type As String, Target As String, Reason As String) As JsonObject
        Return New JsonObject From {{"type", Type}, {"target", Target}, {"reason", Reason}}
    End Function

End Module
