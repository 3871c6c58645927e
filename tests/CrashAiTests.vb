Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports PCL
Imports Xunit

''' <summary>
''' Exercises the crash analysis and AI repair helpers against real files in a temporary folder that
''' each test instance creates and Dispose deletes. Write puts text under that folder and returns
''' the full path. Analyzed runs one CrashAnalyzer through Collect, Prepare and Analyze in that
''' order, and only then are the summary and context read. The tests check the local crash summary,
''' the CurseForge pack plan and its download filter, the file hash, path containment, patch drafts,
''' the read-only workspace tools, config edits guarded by a read hash and a running-game check, and
''' the gateway address.
''' </summary>
Public Class CrashAiTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test starts from its own empty folder
    ''' with a unique name.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "pcl-crash-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so it also removes the backups and patch workspaces that tests
        ' create below Root.
        Directory.Delete(Root, True)
    End Sub

    Private Function Write(Relative As String, Content As String) As String
        Dim Full = Path.Combine(Root, Relative)
        ' The parent folders are made first, so callers can pass nested relative paths such as
        ' crash-reports/x.txt without preparing them.
        Directory.CreateDirectory(Path.GetDirectoryName(Full))
        File.WriteAllText(Full, Content)
        ' The full path is returned so that tests can change the file's timestamp or read it back.
        Return Full
    End Function

    Private Shared Function Analyzed(Folder As String, ParamArray Lines As String()) As CrashAnalyzer
        Dim Analyzer As New CrashAnalyzer()
        ' Folder is where crash reports are looked for, as the first test shows with crash-reports
        ' under Root; Lines stand for the game log.
        Analyzer.Collect(Folder, Lines.ToList())
        Analyzer.Prepare()
        Analyzer.Analyze()
        Return Analyzer
    End Function

    ' The local part of the crash analysis reads the newest crash report and the log.
    <Fact>
    Public Sub CrashAnalyzerNamesCauseAndCapsContext()
        ' The older report is dated a day back, so the analyzer must choose the newer one by write
        ' time; the later DoesNotContain check proves that the old Suspected Mods line is ignored.
        File.SetLastWriteTimeUtc(Write("crash-reports/crash-old-client.txt", "Suspected Mods: Old (old)"), Date.UtcNow.AddDays(-1))
        Write("crash-reports/crash-new-client.txt", "Description: Mod loading error" & vbLf & "Suspected Mods: Create (create)" & vbLf & "CRASH-BODY")
        ' The log holds a missing-dependency block, and the summary must name the missing mod
        ' flywheel and the mod create that requests it, both taken from the Mod ID line.
        Dim Analyzer = Analyzed(Root, "[main/INFO] start", "Missing or unsupported mandatory dependencies:",
                                vbTab & "Mod ID: 'flywheel', Requested by: 'create', Expected range: '[1.0,)'", "LOG-END")
        Dim Summary = Analyzer.GetAiLocalSummary()
        Assert.Contains("缺少前置 Mod 或其版本不符：flywheel（create 需要）", Summary)
        Assert.Contains("Create (create)", Summary)
        Assert.DoesNotContain("Old (old)", Summary)
        ' A large limit returns everything: the body of the crash report and the log, with the
        ' last log line at the very end.
        Dim Context = Analyzer.GetAiContext(100000)
        Assert.Contains("CRASH-BODY", Context)
        Assert.EndsWith("LOG-END", Context)
        ' With a limit of 120, the context must be exactly 120 characters long, so the limit is a
        ' hard cap on length.
        Assert.Equal(120, Analyzer.GetAiContext(120).Length)
    End Sub

    ''' <summary>
    ''' Each row is a single log line with no crash report; the summary must contain the phrase for
    ''' the cause it matches, and a Suspected Mods: NONE line gives the fallback text.
    ''' </summary>
    <Theory>
    <InlineData("java.lang.UnsupportedClassVersionError: x has been compiled by a more recent version of the Java Runtime", "Java 版本过低")>
    <InlineData("java.lang.OutOfMemoryError: Java heap space", "内存不足")>
    <InlineData("Mixin apply for mod sodium failed sodium.mixins.json:Foo", "Mixin 注入失败：sodium")>
    <InlineData("Mod 'Sodium Extra' (sodium-extra) 0.5.1 requires any version of 'Sodium' (sodium), which is missing!", "缺少前置 Mod：sodium（Sodium Extra 需要）")>
    <InlineData("Mod ID: 'jei' from mod files: jei-1.jar, jei-2.jar", "Mod 重复安装：jei")>
    <InlineData("GLFW error 65542: WGL: The driver does not appear to support OpenGL", "显卡驱动或 OpenGL")>
    <InlineData("Suspected Mods: NONE", "未能识别")>
    Public Sub CrashAnalyzerRules(Line As String, Expected As String)
        Assert.Contains(Expected, Analyzed(Root, Line).GetAiLocalSummary())
    End Sub

    ' The plan asks the API only for required files of projects not yet installed.
    <Fact>
    Public Sub CurseForgePackPlanFromManifest()
        Dim Asked As New List(Of String)
        Dim Request = Function(Url As String) As JObject
                          Asked.Add(Url)
                          Return JObject.Parse("{""data"":{""fileName"":""a.jar"",""fileLength"":42,""downloadUrl"":""https://edge.forgecdn.net/files/1/10/a.jar""," &
                                               """hashes"":[{""value"":""0123456789abcdef0123456789abcdef"",""algo"":2},{""value"":""" & New String("f"c, 40) & """,""algo"":1}]}}")
                      End Function
        ' Of the three files, project 2 is optional and project 3 is already in the installed set
        ' passed below, so only project 1 should be requested.
        Dim Manifest = JObject.Parse("{""minecraft"":{""version"":""1.20.1"",""modLoaders"":[{""id"":""forge-47.2.0"",""primary"":true}]}," &
                                     """files"":[{""projectID"":1,""fileID"":10,""required"":true},{""projectID"":2,""fileID"":20,""required"":false},{""projectID"":3,""fileID"":30,""required"":true}]}")
        Dim Plan = ModCurseForgePack.CurseForgePackBuildPlan(Manifest, Request, New HashSet(Of Long) From {3})
        ' There must be exactly one request, built as mods/{projectID}/files/{fileID} on the
        ' official API.
        Assert.Equal({"https://api.curseforge.com/v1/mods/1/files/10"}, Asked)
        Assert.Equal("1.20.1", Plan.MinecraftVersion)
        ' The primary loader id forge-47.2.0 must give the bare name forge.
        Assert.Equal("forge", Plan.LoaderName)
        Dim Entry = Assert.Single(Plan.Files)
        ' The file name from the API is placed under mods/ with a forward slash.
        Assert.Equal("mods/a.jar", Entry.RelativePath)
        Assert.Equal(42L, Entry.Size)
        ' Of the two hashes in the record, the entry keeps the 40-character one with algo 1.
        Assert.Equal(New String("f"c, 40), Entry.Hash)
        ' The repair download accepts the API's address and refuses others.
        Assert.Single(ResourceVersion.HandleCurseForgeDownloadUrls(Assert.Single(Entry.DownloadUrls)))
        ' The same address over http is filtered out, and so is the https address of another host
        ' on the next line.
        Assert.Empty(ResourceVersion.HandleCurseForgeDownloadUrls("http://edge.forgecdn.net/files/1/10/a.jar"))
        Assert.Empty(ResourceVersion.HandleCurseForgeDownloadUrls("https://files.example/a.jar"))
        ' The repair plan reads the manifest saved in the instance and asks for every file.
        Write(".rainbow-curseforge-manifest.json", Manifest.ToString())
        ' The saved manifest is found under its fixed name in Root, and this plan must hold two of
        ' its three entries, where the first plan held one.
        Assert.Equal(2, ModCurseForgePack.CurseForgePackBuildRepairPlan(Root, Request).Files.Count)
    End Sub

    <Fact>
    Public Sub CurseForgeHashSkipsWhitespace()
        ' Each call writes the content to a new randomly named .jar under mods and reads back its
        ' hash, an unsigned 32-bit value.
        Dim Hash = Function(Content As String) New LocalResourceFile(Write("mods/" & Guid.NewGuid().ToString("N") & ".jar", Content)).CurseForgeHash
        ' Reference values of MurmurHash2 with seed 1.
        Assert.Equal(1621425345UI, Hash("a b" & vbTab & "c" & vbCrLf))
        Assert.Equal(2287222251UI, Hash("The quick brown fox"))
        ' Changing one byte must change the hash.
        Assert.NotEqual(Hash("abc"), Hash("abd"))
    End Sub

    <Fact>
    Public Sub CurseForgePackSafePathStaysInRoot()
        ' A backslash in the manifest path is accepted and resolved below Root.
        Assert.Equal(Path.Combine(Root, "mods", "a.jar"), ModCurseForgePack.CurseForgePackSafePath(Root, "mods\a.jar"))
        ' A parent step, one that climbs out after entering a folder, and a rooted path must each
        ' throw InvalidDataException instead of returning a path.
        For Each Escape In {"..\outside.jar", "mods/../../outside.jar", "/outside.jar"}
            Assert.Throws(Of InvalidDataException)(Function() ModCurseForgePack.CurseForgePackSafePath(Root, Escape))
        Next
    End Sub

    ' A patch draft is written into its own workspace, never outside it.
    <Fact>
    Public Sub PatchWorkspaceWritesDraft()
        ' TryWrite creates a new workspace folder under Root, writes each listed file relative to
        ' it, and reports that folder and a manifest file.
        Dim Result = AiPatchWorkspace.TryWrite("{""summary"":""s"",""files"":[{""path"":""src/main/java/a/Patch.java"",""content"":""class Patch {}""}]}", Root)
        Assert.True(Result.Success, Result.ErrorMessage)
        Assert.Equal("class Patch {}", File.ReadAllText(Path.Combine(Result.WorkspacePath, "src", "main", "java", "a", "Patch.java")))
        Assert.True(File.Exists(Result.ManifestPath))
        ' A parent step, a .class file and a .bat file are each refused.
        For Each Refused In {"../Patch.java", "src/main/java/a/Patch.class", "run.bat"}
            Dim Bad = AiPatchWorkspace.TryWrite("{""files"":[{""path"":""" & Refused & """,""content"":""x""}]}", Root)
            Assert.False(Bad.Success, Refused)
        Next
        ' Only the workspace of the successful write exists afterwards, so the refused drafts left
        ' no folder behind.
        Assert.Single(Directory.GetDirectories(Root))
    End Sub

    ' The assistant's read-only tools, as ChatAsync's tool loop calls them.
    <Fact>
    Public Sub WorkspaceToolsReadAndList()
        Write("config/a.toml", "speed = 1")
        ' read_file gives ok, the content and a 64-character sha256; the config edit tests pass
        ' that value back as the expected hash.
        Dim Read = AiWorkspaceTools.Execute("read_file", New JObject From {{"path", "config/a.toml"}}, Root, CancellationToken.None)
        Assert.True(CBool(Read("ok")))
        Assert.Equal("speed = 1", CStr(Read("content")))
        Assert.Equal(64, CStr(Read("sha256")).Length)
        Dim Listed = AiWorkspaceTools.Execute("list_files", New JObject From {{"path", "config"}}, Root, CancellationToken.None)
        ' Listed paths are relative to Root and use forward slashes.
        Assert.Equal("config/a.toml", CStr(Listed("files")(0)("path")))
    End Sub

    <Fact>
    Public Sub WorkspaceToolsRefuse()
        Write("outside.txt", "x")
        Write("config/token.json", "{}")
        Write("saves/w/level.txt", "x")
        ' Every call must answer with ok false: a path out of the root, a token file under config,
        ' an absolute path, a listing of saves, an unknown extra argument, and a tool that is not
        ' a read tool.
        For Each Call_ In {Tuple.Create("read_file", "{""path"":""../outside.txt""}"),
                           Tuple.Create("read_file", "{""path"":""config/token.json""}"),
                           Tuple.Create("read_file", "{""path"":""/etc/hostname""}"),
                           Tuple.Create("list_files", "{""path"":""saves""}"),
                           Tuple.Create("read_file", "{""path"":""config/a.toml"",""extra"":1}"),
                           Tuple.Create("delete_file", "{""path"":""config/a.toml""}")}
            Dim Result = AiWorkspaceTools.Execute(Call_.Item1, JObject.Parse(Call_.Item2), Root, CancellationToken.None)
            Assert.False(CBool(Result("ok")), Call_.Item2)
        Next
    End Sub

    ' A config edit needs the hash read_file gave and a stopped game, and keeps a backup.
    <Fact>
    Public Sub ConfigEditAppliesWithBackup()
        Dim Target = Write("config/a.toml", "speed = 1")
        ' The hash comes from read_file, the same way the tool loop supplies it.
        Dim Sha = CStr(AiWorkspaceTools.Execute("read_file", New JObject From {{"path", "config/a.toml"}}, Root, CancellationToken.None)("sha256"))
        ' The guard returns True, which lets the edit go ahead; ConfigEditRefuses shows that False
        ' stops it.
        Dim Stopped As Func(Of Boolean) = Function() True
        Assert.True(AiWorkspaceTools.ApplyConfigEdit(Root, "config/a.toml", Sha, "speed = 2", Stopped, CancellationToken.None).Success)
        Assert.Equal("speed = 2", File.ReadAllText(Target))
        ' The old content is kept as original.bin somewhere under .rainbow-ai-backups, and exactly
        ' one such file must exist.
        Assert.Equal("speed = 1", File.ReadAllText(Assert.Single(Directory.GetFiles(Path.Combine(Root, ".rainbow-ai-backups"), "original.bin", SearchOption.AllDirectories))))
    End Sub

    <Fact>
    Public Sub ConfigEditRefuses()
        Dim Target = Write("config/a.toml", "speed = 1")
        Dim Sha = CStr(AiWorkspaceTools.Execute("read_file", New JObject From {{"path", "config/a.toml"}}, Root, CancellationToken.None)("sha256"))
        Dim Edit = Function(Relative As String, Hash As String, Content As String, Guard As Func(Of Boolean)) _
            AiWorkspaceTools.ApplyConfigEdit(Root, Relative, Hash, Content, Guard, CancellationToken.None)
        Dim Stopped As Func(Of Boolean) = Function() True
        ' A hash that differs from the one read_file gave is refused.
        Assert.False(Edit("config/a.toml", New String("0"c, 64), "speed = 2", Stopped).Success)
        Assert.False(Edit("config/a.toml", Sha, "speed = [REDACTED]", Stopped).Success)
        ' A target outside config is refused even with a hash from a real read, and so is a config
        ' path that leaves the folder and comes back.
        Assert.False(Edit("mods/a.toml", Sha, "speed = 2", Stopped).Success)
        Assert.False(Edit("config/../config/a.toml", Sha, "speed = 2", Stopped).Success)
        ' When the guard returns False, the edit stops and sets StoppedForRunningProcess instead
        ' of writing.
        Assert.True(Edit("config/a.toml", Sha, "speed = 2", Function() False).StoppedForRunningProcess)
        ' After all these refusals, the file still holds its original text.
        Assert.Equal("speed = 1", File.ReadAllText(Target))
    End Sub

    ' A confirmed update_config runs only on a file read in the same chat turn, at the hash that read gave.
    <Fact>
    Public Sub ConfigActionNeedsTheReadOfItsChatTurn()
        Dim Target = Write("config/a.toml", "speed = 1")
        Dim Turn = AiToolLoop.RunAsync("把 config/a.toml 里的 speed 改成 2",
            Function(Context, Cancel) Task.FromResult(If(Context.Contains("工具观测"), "{""reply"":""好"",""actions"":[]}",
                                                          "{""tool_calls"":[{""name"":""read_file"",""arguments"":{""path"":""config/a.toml""}}]}")),
            Function(Name, Arguments, Cancel) AiWorkspaceTools.Execute(Name, Arguments, Root, Cancel),
            Function(Value) Value, Nothing, CancellationToken.None).GetAwaiter().GetResult()
        Dim Plan As New DeepSeekChatResult With {.TargetRoot = Root, .ToolReadReceipts = Turn.ReadReceipts}
        Dim Edit As New AiProposedAction With {.ActionType = "update_config", .Target = "config/a.toml", .ExpectedSha256 = Turn.ReadReceipts("config/a.toml"), .NewContent = "speed = 2"}
        ' Without the read receipts of the turn, the action is refused even though its hash is
        ' correct.
        Assert.False(RainbowAi.ApplyConfigAction(New DeepSeekChatResult With {.TargetRoot = Root}, Edit).Success)
        Assert.True(RainbowAi.ApplyConfigAction(Plan, Edit).Success)
        Assert.Equal("speed = 2", File.ReadAllText(Target))
        ' The file has changed since that read.
        Edit.NewContent = "speed = 3"
        ' The receipt still holds the hash from before the first edit, and that no longer matches
        ' the file, so the second edit fails and leaves the file as it was.
        Assert.False(RainbowAi.ApplyConfigAction(Plan, Edit).Success)
        Assert.Equal("speed = 2", File.ReadAllText(Target))
    End Sub

    ' CurseForge requests go to the gateway of the relay that PCL_RAINBOW_AI_ENDPOINT names, and only for the
    ' official API.
    <Fact>
    Public Sub CurseForgeGatewayFollowsTheConfiguredRelay()
        ' The environment variable applies to the whole process, so it is saved here and restored
        ' in Finally for the tests that follow.
        Dim Saved = Environment.GetEnvironmentVariable("PCL_RAINBOW_AI_ENDPOINT")
        Environment.SetEnvironmentVariable("PCL_RAINBOW_AI_ENDPOINT", "https://127.0.0.1:7443/v1/")
        Try
            ' The path after /v1/ and the query are appended under curseforge/ to the configured
            ' endpoint, without doubling its trailing slash.
            Assert.Equal("https://127.0.0.1:7443/v1/curseforge/mods/1/files/10?x=1", RainbowAi.ResolveCurseForgeGatewayEndpoint("https://api.curseforge.com/v1/mods/1/files/10?x=1"))
            ' Any host other than the official API throws NotSupportedException.
            Assert.Throws(Of NotSupportedException)(Function() RainbowAi.ResolveCurseForgeGatewayEndpoint("https://files.example/v1/mods/1"))
        Finally
            Environment.SetEnvironmentVariable("PCL_RAINBOW_AI_ENDPOINT", Saved)
        End Try
    End Sub

    ' A confirmed missing-mod fix whose target is a verified download is kept for the repair, which goes on to
    ' check the instance against the analysis (none recorded here), instead of being dropped because the file is
    ' not among the existing ones.
    <Fact>
    Public Sub ConfirmedMissingModFixIsKeptForVerifiedDownloads()
        Dim Instance As New McInstance(Path.Combine(InstanceTests.MakeGameFolder(), "versions", "Pack"))
        Dim Result As New DeepSeekCrashResult With {
            .FixActions = New List(Of AiProposedAction) From {New AiProposedAction With {.ActionType = "add_missing_mod", .Target = "mods\beta.jar"}}}
        ' The verified download is keyed by the same target text as the action, mods\beta.jar.
        Result.RepairDownloads("mods\beta.jar") = New ModCurseForgePack.CurseForgePackFile With {.ProjectId = 1, .FileId = 2}
        Assert.Equal("目标版本与分析时不一致，请重新分析并确认补全清单。", RainbowAi.ExecuteCrashFixes(Result, Instance, Function() True).Summary)
    End Sub

End Class
