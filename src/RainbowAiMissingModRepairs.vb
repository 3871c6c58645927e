' Finds missing mod jars for a crashed instance from CurseForge metadata and installs them without
' touching existing mods. PopulateRepairDownloads fills Result.RepairDownloads, keyed by
' normalized "mods\…jar" target, in one of two ways: from a local modpack manifest, or by
' fingerprint-matching installed jars through BuildInstalledDependencyPlan. Each entry goes
' through ValidateRepairDownload. FilterConfirmedRepairPreview then limits proposed actions to
' those keys. ApplyMissingModRepairs locks the instance root and runs ApplyMissingModRepairsCore
' inside a snapshot, which stages downloads, installs them, records progress in a manifest and
' rolls back on failure. A cap of 128 files applies at each of these stages.
Imports System.Net.Http
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encoding
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Animation
Imports MeloongCore
Imports Newtonsoft.Json.Linq
Imports PCLCS

Partial Public Module RainbowAi

#Region "原生反馈执行"

    ''' <summary>
    ''' Narrows the proposed actions to what may be shown for confirmation. When verified downloads
    ''' exist, only add_missing_mod actions whose normalized target is one of the verified downloads
    ''' survive. Otherwise the repair-first policy decides.
    ''' </summary>
    Private Function FilterConfirmedRepairPreview(Result As DeepSeekCrashResult) As List(Of AiProposedAction)
        ' A null FixActions list is treated as empty.
        Dim AllActions As List(Of AiProposedAction) = If(Result.FixActions, New List(Of AiProposedAction)())
        If Result.RepairDownloads.Count > 0 Then
            ' More than 128 proposals yields an empty preview rather than a truncated one,
            ' matching the 128-file cap used when populating and applying downloads.
            If AllActions.Count > 128 Then Return New List(Of AiProposedAction)()
            ' Targets are normalized with the same call PopulateRepairDownloads used for its keys,
            ' so both sides agree on spelling; null actions and any other action type are dropped.
            Return AllActions.Where(Function(Action) _
                Action IsNot Nothing AndAlso "add_missing_mod".Equals(Action.ActionType) AndAlso
                Result.RepairDownloads.ContainsKey(NormalizeCrashActionTarget("add_missing_mod", Action.Target))).ToList()
        End If
        ' Without verified downloads, the choice goes to ApplyRepairFirstPolicy with the allowed
        ' targets and the missing-dependency flag.
        Return ApplyRepairFirstPolicy(AllActions, Result.AllowedRepairTargets, Nothing,
                                      Result.HasMissingDependencyEvidence)
    End Function

    Private Const CurseForgeFingerprintSearchUrl As String = "https://api.curseforge.com/v1/fingerprints/432"

    ''' <summary>
    ''' Apart from cancellation, every failure here is caught: the download map is cleared and the
    ''' message becomes the first manual step, so the caller never gets a partial set.
    ''' </summary>
    Private Sub PopulateRepairDownloads(Result As DeepSeekCrashResult, Version As ModMinecraft.McInstance,
                                        Token As CancellationToken)
        If Version Is Nothing Then Return
        Try
            Token.ThrowIfCancellationRequested()
            ' Full path with a trailing separator; every later path is combined from it and it is
            ' stored as RepairVersionRoot.
            Dim RootFull = EnsureTrailingSeparator(Path.GetFullPath(Version.PathIndie))
            ' A jar name under mods is passed so the reparse-point check covers the path down to
            ' the mods folder; a hit aborts through the general catch.
            If HasReparsePointInPath(RootFull, Path.Combine(RootFull, "mods", "probe.jar")) Then
                Throw New InvalidDataException("Mod 目录包含符号链接，无法安全补全。")
            End If
            Dim Plan As ModCurseForgePack.CurseForgePackPlan = Nothing
            ' A manifest file takes priority; fingerprinting runs only when the crash shows
            ' missing-dependency evidence. In the manifest branch InstalledProjects stays empty,
            ' so no plan file is skipped as already installed.
            Dim ManifestPath = Path.Combine(RootFull, ".rainbow-curseforge-manifest.json")
            Dim InstalledProjects As New HashSet(Of Long)()
            If File.Exists(ManifestPath) Then
                Plan = ModCurseForgePack.CurseForgePackBuildRepairPlan(RootFull, AddressOf DlSourceLooseRequest)
            ElseIf Result.HasMissingDependencyEvidence Then
                ' InstalledProjects is filled here with the projects matched to local jars.
                Plan = BuildInstalledDependencyPlan(Version, RootFull, InstalledProjects, Token)
            End If
            Token.ThrowIfCancellationRequested()
            If Plan IsNot Nothing Then
                ' The instance must be loaded before Version.Version is read.
                If Not Version.IsLoaded Then Version.Load()
                ' The plan's Minecraft version and loader must match the instance, ignoring case;
                ' a mismatch throws and ends in the catch with no downloads.
                If Not String.Equals(Plan.MinecraftVersion, Version.Version.VanillaName, StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(Plan.LoaderName, GetLoaderName(Version), StringComparison.OrdinalIgnoreCase) Then _
                    Throw New InvalidDataException("CurseForge 安装清单与当前 Minecraft / 加载器不一致，未选择补全文件。")
                ' These are recorded before any file is filtered, so they are set even when no
                ' file qualifies.
                Result.RepairVersionRoot = RootFull
                Result.RepairMinecraftVersion = Plan.MinecraftVersion
                Result.RepairLoaderName = Plan.LoaderName
                For Each Entry In Plan.Files
                    Token.ThrowIfCancellationRequested()
                    ' Projects already matched to an installed jar are not offered again.
                    If InstalledProjects.Contains(Entry.ProjectId) Then Continue For
                    ' Forward slashes become backslashes, so "mods/a.jar" passes the prefix test
                    ' as "mods\a.jar"; a null path becomes empty and is skipped.
                    Dim Target = If(Entry.RelativePath, "").Replace("/", "\")
                    If Not Target.StartsWith("mods\", StringComparison.OrdinalIgnoreCase) OrElse
                       Not Path.GetExtension(Target).Equals(".jar", StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' The test is repeated on the normalized form because that form becomes the
                    ' map key and must still be a jar under mods.
                    Dim ModTarget = NormalizeCrashActionTarget("add_missing_mod", Entry.RelativePath)
                    If Not ModTarget.StartsWith("mods\", StringComparison.OrdinalIgnoreCase) OrElse
                       Not Path.GetExtension(ModTarget).Equals(".jar", StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' GetFullPath resolves any "..", and the prefix test then rejects results
                    ' outside root\mods\. Anything already present at the target is not missing
                    ' and is skipped.
                    Dim ModPath = Path.GetFullPath(Path.Combine(RootFull, ModTarget))
                    If Not ModPath.StartsWith(EnsureTrailingSeparator(Path.Combine(RootFull, "mods")), StringComparison.OrdinalIgnoreCase) OrElse
                       File.Exists(ModPath) OrElse Directory.Exists(ModPath) OrElse
                       HasReparsePointInPath(RootFull, ModPath) Then Continue For
                    ' A disabled or .old copy means the user switched the mod off, so population
                    ' stops rather than adding it back.
                    If File.Exists(ModPath & ".disabled") OrElse File.Exists(ModPath & ".old") Then
                        Throw New InvalidDataException("缺失文件存在已停用版本，请先检查：" & ModTarget)
                    End If
                    ' An invalid entry throws and discards every download through the catch.
                    ValidateRepairDownload(Entry)
                    ' A verified missing file is itself treated as evidence of a missing
                    ' dependency.
                    Result.HasMissingDependencyEvidence = True
                    ' Assignment by indexer means duplicate normalized targets keep the last
                    ' entry.
                    Result.RepairDownloads(ModTarget) = Entry
                Next
            End If
            If Result.RepairDownloads.Count > 0 Then
                Result.Evidence.Add($"已从 CurseForge 官方元数据核验 {Result.RepairDownloads.Count} 个缺失 Mod 文件，优先补全，不停用依赖它们的 Mod。")
                ' Keys are appended to the model context as the only selectable candidates.
                Result.RepairContext &= vbLf & "=== 本机核验的补全候选（只允许选择，不允许提供下载链接） ===" & vbLf &
                                        String.Join(vbLf, Result.RepairDownloads.Keys)
                ' Over 128, the map is cleared so nothing can be applied, though the evidence and
                ' context lines above still list the files.
                If Result.RepairDownloads.Count > 128 Then
                    Result.RepairDownloads.Clear()
                    Result.ManualSteps.Insert(0, "缺失文件超过单次安全上限 128 个，请重新安装此整合包以完整恢复依赖。")
                End If
            ElseIf Result.HasMissingDependencyEvidence Then
                Result.ManualSteps.Insert(0, "优先检查缺失前置及其 Minecraft / 加载器版本；没有官方核验的补全文件时保留现有 Mod，不自动隔离。")
            End If
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Result.RepairDownloads.Clear()
            Result.ManualSteps.Insert(0, "依赖补全核验未完成：" & CleanModelText(ex.Message, 300, False) & "。请检查 CurseForge 官方 Key、网络及项目第三方下载许可后重试。")
            RainbowCompatibility.Log("[AI] CurseForge 依赖补全元数据核验未完成。", LogLevel.Trace, "出现错误")
        End Try
    End Sub

    ''' <summary>
    ''' Hashes every jar in mods and posts their CurseForge fingerprints. Exact matches whose SHA-1
    ''' equals a local file become required files of an in-memory manifest, and that manifest is
    ''' turned into a plan. Returns Nothing when there is no mods folder or no usable jar. Throws
    ''' for an unsupported loader, more than 300 jars, or no match.
    ''' </summary>
    Private Function BuildInstalledDependencyPlan(Version As ModMinecraft.McInstance, Root As String,
                                                  InstalledProjects As HashSet(Of Long),
                                                  Token As CancellationToken) As ModCurseForgePack.CurseForgePackPlan
        Dim ModsPath = Path.Combine(Root, "mods")
        If Not Directory.Exists(ModsPath) Then Return Nothing
        If Not Version.IsLoaded Then Version.Load()
        Dim LoaderId As String
        ' Order decides precedence: NeoForge, then Forge, then Fabric; the id is the loader prefix
        ' plus its recorded version.
        If EnumUtils.HasFlagF(Version.Version.ModLoaders, PCLCS.ModLoaders.NeoForge) Then
            LoaderId = "neoforge-" & Version.Version.ModLoaderVersions(PCLCS.ModLoaders.NeoForge)
        ElseIf EnumUtils.HasFlagF(Version.Version.ModLoaders, PCLCS.ModLoaders.Forge) Then
            LoaderId = "forge-" & Version.Version.ModLoaderVersions(PCLCS.ModLoaders.Forge)
        ElseIf EnumUtils.HasFlagF(Version.Version.ModLoaders, PCLCS.ModLoaders.Fabric) Then
            LoaderId = "fabric-" & Version.Version.ModLoaderVersions(PCLCS.ModLoaders.Fabric)
        Else
            Throw New InvalidDataException("当前加载器暂不支持自动核验前置。")
        End If
        Dim HashToPath As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim Fingerprints As New JArray
        ' Taking 301 is enough to detect more than 300 jars without listing the whole folder.
        Dim JarFiles As List(Of String) =
            Directory.EnumerateFiles(ModsPath, "*.jar").Take(301).ToList()
        If JarFiles.Count > 300 Then Throw New InvalidDataException("当前 Mod 超过 300 个，请通过整合包安装清单补全。")
        For Each ModFile In JarFiles
            Token.ThrowIfCancellationRequested()
            ' Jars behind reparse points are neither fingerprinted nor hashed.
            If HasReparsePointInPath(Root, ModFile) Then Continue For
            Fingerprints.Add(New LocalResourceFile(ModFile).CurseForgeHash)
            ' The SHA-1 (length 40) maps back to the local file for checking matches; identical
            ' jars share one key.
            HashToPath(ComputeRepairHash(ModFile, 40)) = ModFile
        Next
        ' If every jar was skipped, there is no plan.
        If Fingerprints.Count = 0 Then Return Nothing
        Dim Matching As JObject = CType(DlModRequest(CurseForgeFingerprintSearchUrl, HttpMethod.Post,
            (New JObject From {{"fingerprints", Fingerprints}}).ToString(Newtonsoft.Json.Formatting.None),
            "application/json"), JObject)
        Token.ThrowIfCancellationRequested()
        Dim Dependencies As New JArray()
        Dim VerifiedFiles As New Dictionary(Of String, JObject)(StringComparer.OrdinalIgnoreCase)
        ' A response without data or exactMatches gives an empty loop and then the throw below.
        Dim ExactMatches = TryCast(Matching("data")?("exactMatches"), JArray)
        For Each Entry In If(ExactMatches, New JArray())
            Dim ModFile = TryCast(Entry("file"), JObject)
            If ModFile Is Nothing Then Continue For
            Dim Hashes = TryCast(ModFile("hashes"), JArray)
            If Hashes Is Nothing Then Continue For
            ' The hash entry with algo 1 is compared to the local SHA-1 keys, and the dictionary
            ' comparer ignores case.
            Dim Sha1 = Hashes.FirstOrDefault(Function(Hash) CInt(Hash("algo")) = 1)?("value")?.ToString()
            If String.IsNullOrEmpty(Sha1) OrElse Not HashToPath.ContainsKey(Sha1) Then Continue For
            Dim ProjectId = CLng(ModFile("modId"))
            Dim FileId = CLng(ModFile("id"))
            ' Add returns False for a project already seen, so only the first matched file per
            ' project is kept; the same set later makes PopulateRepairDownloads skip these
            ' projects.
            If ProjectId <= 0 OrElse FileId <= 0 OrElse Not InstalledProjects.Add(ProjectId) Then Continue For
            Dependencies.Add(New JObject From {{"projectID", ProjectId}, {"fileID", FileId}, {"required", True}})
            ' Keyed by the file endpoint URL so the lookup delegate below answers from the
            ' fingerprint response instead of a new request.
            VerifiedFiles($"https://api.curseforge.com/v1/mods/{ProjectId}/files/{FileId}") =
                New JObject From {{"data", ModFile.DeepClone()}}
        Next
        If Dependencies.Count = 0 Then Throw New InvalidDataException("未能将已安装 Mod 的哈希与 CurseForge 官方文件精确匹配，已保留原文件。")
        ' Unknown URLs get an empty JObject from the delegate, and InstalledProjects is passed
        ' along with the in-memory manifest.
        Return ModCurseForgePack.CurseForgePackBuildPlan(New JObject From {
            {"name", Version.Name},
            {"manifestType", "minecraftModpack"},
            {"manifestVersion", 1},
            {"minecraft", New JObject From {
                {"version", Version.Version.VanillaName},
                {"modLoaders", New JArray(New JObject From {{"id", LoaderId}, {"primary", True}})}
            }},
            {"files", Dependencies},
            {"overrides", "overrides"}
        },
        Function(Url As String) If(VerifiedFiles.ContainsKey(Url), VerifiedFiles(Url), New JObject()),
        InstalledProjects)
    End Function

    ''' <summary>
    ''' Rejects a null entry, non-positive ids, sizes of zero or above 512 MiB (536,870,912 bytes),
    ''' hashes that are not 40 or 32 hex characters, and empty URL lists. Each URL must also yield
    ''' at least one result from HandleCurseForgeDownloadUrls.
    ''' </summary>
    Private Sub ValidateRepairDownload(Entry As ModCurseForgePack.CurseForgePackFile)
        If Entry Is Nothing OrElse Entry.ProjectId <= 0 OrElse Entry.FileId <= 0 OrElse
           Entry.Size <= 0 OrElse Entry.Size > 512L * 1024L * 1024L OrElse
           Not Text.RegularExpressions.Regex.IsMatch(If(Entry.Hash, ""), "\A(?:[a-fA-F0-9]{40}|[a-fA-F0-9]{32})\z") OrElse
           Entry.DownloadUrls Is Nothing OrElse Entry.DownloadUrls.Count = 0 Then _
            Throw New InvalidDataException("官方补全文件缺少有效大小、哈希或下载地址。")
        For Each RawUrl In Entry.DownloadUrls
            If ResourceVersion.HandleCurseForgeDownloadUrls(RawUrl).Count = 0 Then _
                Throw New InvalidDataException("补全文件并非允许的 CurseForge 官方下载地址。")
        Next
    End Sub

    ''' <summary>
    ''' Length 40 selects SHA-1 and any other length selects MD5. The output is lowercase hex
    ''' without dashes, so a 20-byte SHA-1 gives 40 characters and a stored hash's length picks the
    ''' algorithm that recomputes it.
    ''' </summary>
    Private Function ComputeRepairHash(FilePath As String, HashLength As Integer) As String
        Using Stream = File.OpenRead(FilePath)
            Using Algorithm As HashAlgorithm = If(HashLength = 40,
                                                  CType(SHA1.Create(), HashAlgorithm),
                                                  MD5.Create())
                Return BitConverter.ToString(Algorithm.ComputeHash(Stream)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The per-root lock serializes repairs of one instance. SafeGuard adds NotBusy to the caller's
    ''' guard, and the core runs inside a labelled snapshot.
    ''' </summary>
    Private Function ApplyMissingModRepairs(Actions As IEnumerable(Of AiProposedAction),
                                            Downloads As Dictionary(Of String, ModCurseForgePack.CurseForgePackFile),
                                            Version As ModMinecraft.McInstance, Guard As Func(Of Boolean),
                                            Token As CancellationToken) As AiExecutionResult
        Dim RootFull = EnsureTrailingSeparator(Path.GetFullPath(Version.PathIndie))
        SyncLock GetRepairLock(RootFull)
            Dim SafeGuard As Func(Of Boolean) = Function() CanModifyTargetVersion(Guard) AndAlso NotBusy()
            Return ModSnapshotIntegration.SnapshotWithBackup(
                RootFull, "AI 补全模组前",
                Function() ApplyMissingModRepairsCore(Actions, Downloads, RootFull, Version.Version.VanillaName, SafeGuard, Token),
                SafeGuard)
        End SyncLock
    End Function

    ''' <summary>
    ''' Works in two passes: first it downloads every file into a staging folder, then it moves each
    ''' one into mods, writing the manifest after each file. On cancellation, installed files are
    ''' kept. On other errors, installed files are rolled back unless the game is running.
    ''' </summary>
    Private Function ApplyMissingModRepairsCore(Actions As IEnumerable(Of AiProposedAction),
                                                 Downloads As Dictionary(Of String, ModCurseForgePack.CurseForgePackFile),
                                                 Root As String, VersionName As String,
                                                 Guard As Func(Of Boolean), Token As CancellationToken,
                                                 Optional DownloadOverride As Action(Of ModCurseForgePack.CurseForgePackFile, String, CancellationToken) = Nothing) As AiExecutionResult
        Dim Result As New AiExecutionResult()
        Dim SelectedActions As List(Of AiProposedAction) = If(Actions, Enumerable.Empty(Of AiProposedAction)()).ToList()
        ' An empty list or one over 128 returns only a summary, with Success left False.
        If SelectedActions.Count = 0 OrElse SelectedActions.Count > 128 Then Return New AiExecutionResult() With {.Summary = "补全清单为空或超过 128 个文件的安全上限。"}
        ' The backup folder name is a millisecond timestamp plus eight hex characters of a GUID,
        ' so runs within the same millisecond still get separate folders.
        Dim RelativeBackup = ".rainbow-ai-backups\" & Date.Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim BackupFull = ModCurseForgePack.CurseForgePackSafePath(Root, RelativeBackup)
        Dim ManifestPath = Path.Combine(BackupFull, "manifest.json")
        Dim ManifestActions As New JArray()
        ' Status moves from staging to installing to completed or stopped_process_running, or to
        ' one of the catch statuses. Staging is never written, because the first write sets
        ' installing.
        Dim Manifest As New JObject From {{"created_at", Date.UtcNow.ToString("o")}, {"version", VersionName}, {"status", "staging"}, {"actions", ManifestActions}}
        ' Holds the full path and entry of each moved file in install order; rollback walks it in
        ' reverse.
        Dim Installed As New List(Of KeyValuePair(Of String, ModCurseForgePack.CurseForgePackFile))()
        Dim TemporaryFiles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Token.ThrowIfCancellationRequested()
            If Not CanModifyTargetVersion(Guard) Then Return New AiExecutionResult() With {.StoppedForRunningProcess = True, .Summary = "目标 Minecraft 正在运行或状态未知，未补全文件。"}
            Dim PlannedTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each Action In SelectedActions
                Token.ThrowIfCancellationRequested()
                Dim Target = NormalizeCrashActionTarget(Action.ActionType, Action.Target)
                Dim Entry As ModCurseForgePack.CurseForgePackFile = Nothing
                ' Every action must be add_missing_mod, have a unique normalized target and appear
                ' in Downloads. Otherwise the batch fails before anything is installed, so
                ' rollback has nothing to do.
                If Action.ActionType <> "add_missing_mod" OrElse Not PlannedTargets.Add(Target) OrElse
                   Downloads Is Nothing OrElse Not Downloads.TryGetValue(Target, Entry) Then _
                    Throw New InvalidDataException("补全操作不在本机核验清单中。")
                ValidateRepairDownload(Entry)
                Dim FullPath = ModCurseForgePack.CurseForgePackSafePath(Root, Target)
                If File.Exists(FullPath) OrElse Directory.Exists(FullPath) OrElse
                   File.Exists(FullPath & ".disabled") OrElse File.Exists(FullPath & ".old") Then _
                    Throw New IOException("目标文件或停用版本已存在，已停止补全并保留它：" & Target)
                Dim TemporaryPath = ModCurseForgePack.CurseForgePackSafePath(Root, RelativeBackup & "\staging\" & Path.GetFileName(Target))
                Directory.CreateDirectory(Path.GetDirectoryName(TemporaryPath))
                ' Registered before the download so the Finally block removes a partial file if
                ' the download throws.
                TemporaryFiles.Add(Target, TemporaryPath)
                ' DownloadOverride lets a caller replace the network download; by default
                ' DownloadRepairFile fetches the file.
                If DownloadOverride Is Nothing Then
                    DownloadRepairFile(Entry, TemporaryPath, Token)
                Else
                    DownloadOverride(Entry, TemporaryPath, Token)
                End If
                ManifestActions.Add(New JObject From {
                    {"type", "add_missing_mod"},
                    {"source", Target},
                    {"project_id", Entry.ProjectId},
                    {"file_id", Entry.FileId},
                    {"hash", Entry.Hash},
                    {"size", Entry.Size},
                    {"rollback", "remove_added_file_only_if_hash_matches"},
                    {"status", "verified"}
                })
            Next
            Token.ThrowIfCancellationRequested()
            ' All staged files are checked together against the existing mods before anything is
            ' moved.
            VerifyNoDuplicateRepairMods(Root, TemporaryFiles.Values, Token)
            ' Installing is written before the first move, so an interruption mid-loop leaves a
            ' record on disk.
            Manifest("status") = "installing" : WriteJsonAtomically(ManifestPath, Manifest)
            For Each Action In SelectedActions
                Token.ThrowIfCancellationRequested()
                ' The guard is rechecked before each file; stopping keeps earlier files and
                ' reports a partial count.
                If Not CanModifyTargetVersion(Guard) Then
                    Result.StoppedForRunningProcess = True
                    Exit For
                End If
                Dim Target = NormalizeCrashActionTarget(Action.ActionType, Action.Target)
                ' Direct indexing is safe here because the first pass confirmed every target is in
                ' Downloads.
                Dim Entry = Downloads(Target)
                Dim FullPath = ModCurseForgePack.CurseForgePackSafePath(Root, Target)
                InstallVerifiedRepairFile(Root, Target, TemporaryFiles(Target), Entry.Hash, Entry.Size, Guard, Token)
                Installed.Add(New KeyValuePair(Of String, ModCurseForgePack.CurseForgePackFile)(FullPath, Entry))
                ' Targets are unique, so First finds exactly the manifest item for this file.
                ManifestActions.Cast(Of JToken)().First(Function(Item) Item("source").ToString() = Target)("status") = "installed"
                WriteJsonAtomically(ManifestPath, Manifest)
                Result.Details.Add("已补全并校验：" & Target)
            Next
            ' Success means at least one file landed, even if the loop stopped early.
            Result.Success = Installed.Count > 0
            Manifest("status") = If(Result.StoppedForRunningProcess, "stopped_process_running", "completed")
            WriteJsonAtomically(ManifestPath, Manifest)
            Result.Summary = If(Result.StoppedForRunningProcess,
                $"Minecraft 已重新运行，已停止后续补全；完成 {Installed.Count}/{SelectedActions.Count} 个文件。",
                $"已补全并验证 {Installed.Count} 个缺失 Mod。请重新启动游戏验证；未删除或覆盖原有 Mod。")
            Result.Details.Add("恢复清单：" & ManifestPath & "（回退时仅移走清单中哈希仍相同的新文件）")
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Result.Cancelled = True
            ' Files already installed are kept on cancellation, not rolled back.
            Result.Success = Installed.Count > 0
            Result.Summary = $"补全已取消；已完成 {Installed.Count}/{SelectedActions.Count} 个文件，原有文件未改动。"
            Manifest("status") = "cancelled"
            If Installed.Count > 0 Then Result.Details.Add("恢复清单：" & ManifestPath)
            Try
                ' The manifest is written only if the backup folder exists; write errors are
                ' ignored so the result still returns.
                If Directory.Exists(BackupFull) Then WriteJsonAtomically(ManifestPath, Manifest)
            Catch
            End Try
        Catch ex As Exception
            ' If the game is running or its state is unknown, no rollback is attempted and the
            ' manifest marks rollback as deferred.
            If Not CanModifyTargetVersion(Guard) Then
                Result.StoppedForRunningProcess = True
                Result.Success = Installed.Count > 0
                Result.Summary = $"Minecraft 已重新运行或状态未知，已停止文件操作；完成 {Installed.Count}/{SelectedActions.Count} 个补全文件。"
                Manifest("status") = "stopped_process_running_rollback_deferred"
                Try
                    If Directory.Exists(BackupFull) Then WriteJsonAtomically(ManifestPath, Manifest)
                Catch
                End Try
                If Installed.Count > 0 Then Result.Details.Add("游戏退出后可按恢复清单回退已补全文件：" & ManifestPath)
                Return Result
            End If
            Dim RollbackCompleted = True
            ' Reverse install order. A file is moved to the rollback folder only if its hash,
            ' recomputed with the algorithm chosen by hash length, still matches; a file that is
            ' already gone counts as done. Any failure marks the rollback incomplete but the loop
            ' continues.
            For Each Item In Installed.AsEnumerable().Reverse()
                Try
                    If Not CanModifyTargetVersion(Guard) Then
                        Result.StoppedForRunningProcess = True
                        ' Thrown into the per-file catch, so the rollback is marked incomplete and
                        ' each later file rechecks the guard.
                        Throw New IOException("Minecraft 已重新运行，已停止回退。")
                    End If
                    Dim Current = Item.Key
                    If File.Exists(Current) Then
                        If Not ComputeRepairHash(Current, Item.Value.Hash.Length).Equals(Item.Value.Hash, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IOException("新增文件已改变。")
                        End If
                        Dim Rollback = ModCurseForgePack.CurseForgePackSafePath(Root, RelativeBackup & "\rollback\" & Path.GetFileName(Current))
                        Directory.CreateDirectory(Path.GetDirectoryName(Rollback)) : File.Move(Current, Rollback)
                    End If
                Catch
                    RollbackCompleted = False
                End Try
            Next
            Manifest("status") = If(RollbackCompleted, "rolled_back", "rollback_incomplete")
            Try
                If Directory.Exists(BackupFull) Then WriteJsonAtomically(ManifestPath, Manifest)
            Catch
            End Try
            Result.Success = False
            Result.Summary = If(RollbackCompleted, "补全未完成，已回退本次新增文件；原有 Mod 保持不变。", "补全未完成，部分新增文件未能回退，请查看恢复清单。")
            Result.Details.Add(CleanModelText(ex.Message, 400, False))
            If Directory.Exists(BackupFull) Then Result.Details.Add("恢复清单：" & ManifestPath)
        Finally
            ' Runs for every outcome, including early returns. Staged files that installation
            ' already moved no longer exist and are skipped, and delete errors are ignored.
            For Each TemporaryPath In TemporaryFiles.Values
                Try
                    If File.Exists(TemporaryPath) AndAlso Not HasReparsePointInPath(Root, TemporaryPath) Then
                        File.Delete(TemporaryPath)
                    End If
                Catch
                End Try
            Next
        End Try
        Return Result
    End Function

#End Region

End Module
