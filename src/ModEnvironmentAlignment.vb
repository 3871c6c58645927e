' Compares a host game-environment manifest with the local one, resolves each missing or differing
' mod to a Modrinth file by hash, and installs those files into the instance's mods folder.
' EnvironmentCompare builds a plan of differences and blockers. EnvironmentResolveAsync recomputes
' that plan and queries the Modrinth version_file API per item to produce verified download
' entries. EnvironmentApplyAsync recomputes it again, rechecks the disk against the local
' manifest, downloads into a scratch folder, and ApplyDownloaded swaps a staged copy of mods into
' place under a snapshot and a receipt-logged transaction. A SHA-512 fingerprint of mods taken
' before downloading is re-checked during the swap, so changes made meanwhile abort it.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Module ModEnvironmentAlignment
    ''' <summary>
    ''' Per-file cap of 512 MiB, applied both to the host mod size during resolution and to the byte
    ''' count while streaming a download.
    ''' </summary>
    Private Const MaxFileBytes As Long = 512L * 1024 * 1024
    ''' <summary>
    ''' The sum of all download sizes may not exceed 2 GiB; this is checked after resolution and
    ''' again before applying.
    ''' </summary>
    Private Const MaxTotalBytes As Long = 2L * 1024 * 1024 * 1024
    ''' <summary>
    ''' Metadata JSON responses over 2 MiB are rejected, both by Content-Length and while reading
    ''' the body.
    ''' </summary>
    Private Const MaxMetadataBytes As Integer = 2 * 1024 * 1024
    ''' <summary>
    ''' UTF-8 without a BOM, with throwOnInvalidBytes set, so malformed bytes in a metadata response
    ''' raise an error instead of becoming replacement characters; receipts are written with it too.
    ''' </summary>
    Private ReadOnly Utf8 As New UTF8Encoding(False, True)

    ''' <summary>
    ''' Builds per-mod differences plus blockers; both manifests are validated and then deep-cloned,
    ''' so the plan's items refer to the plan's own copies rather than the caller's objects.
    ''' </summary>
    Public Function EnvironmentCompare(host As GameEnvironmentManifest, local As GameEnvironmentManifest) As EnvironmentAlignmentPlan
        ValidateManifest(host) : ValidateManifest(local)
        Dim plan As New EnvironmentAlignmentPlan With {.HostManifest = Clone(host), .LocalManifest = Clone(local)}
        ' Rebinding to the clones matters because HostMod and LocalMod stored in Items, and the
        ' usedLocal set, must be the very instances that later lookups compare by reference.
        host = plan.HostManifest : local = plan.LocalManifest
        ' The comparison is ordinal and case-sensitive, so "1.20.1" and "1.20.1 " count as
        ' different versions.
        If Not String.Equals(host.MinecraftVersion, local.MinecraftVersion, StringComparison.Ordinal) Then plan.Blockers.Add($"Minecraft 版本不同：房主为 {host.MinecraftVersion}，本地为 {local.MinecraftVersion}。请先安装相同游戏版本。")
        ' Loaders must match as a whole map: same count, and every host key present locally with
        ' an equal version. For example {fabric:0.15} against {fabric:0.16} blocks, and an extra
        ' local loader blocks through the count check.
        If host.Loaders.Count <> local.Loaders.Count OrElse host.Loaders.Any(Function(pair) Not local.Loaders.ContainsKey(pair.Key) OrElse local.Loaders(pair.Key) <> pair.Value) Then plan.Blockers.Add("加载器或加载器版本不同，请先安装与房主一致的基础实例。")
        ' Holds local mods already claimed by a host mod, by reference; it stops one local file
        ' from being the replacement target of two host mods and keeps it off the extra list.
        Dim usedLocal As New HashSet(Of EnvironmentMod)
        For Each item In host.Mods
            ' Host mods whose Side is client or server are recorded as ignored and never matched,
            ' so they never produce a download.
            If IsPersonal(item) Then
                plan.Items.Add(New EnvironmentDifference With {.Kind = "ignored", .HostMod = item, .Message = $"{DisplayName(item)}：房主的客户端或服务端专用模组，无需强制同步。"})
                Continue For
            End If
            ' Any local file with identical content satisfies the host mod, even at a different
            ' path; all such duplicates are marked used so none is later reported as extra.
            Dim exact = local.Mods.Where(Function(value) SameContent(item, value)).ToList()
            If exact.Count > 0 Then
                For Each value In exact
                    usedLocal.Add(value)
                Next
                Continue For
            End If
            ' Content is known to differ at this point; matching falls back first to declared mod
            ' ids, then to the same relative path compared case-insensitively.
            Dim candidates = local.Mods.Where(Function(value) SameIdentity(item, value)).ToList()
            If candidates.Count = 0 Then candidates = local.Mods.Where(Function(value) String.Equals(value.RelativePath, item.RelativePath, StringComparison.OrdinalIgnoreCase)).ToList()
            ' A candidate is unusable if there are several, or if the single one was already
            ' claimed by an earlier host mod or is a personal client/server mod; such items need
            ' manual review, and EnvironmentApplyAsync refuses to run while any remain.
            If candidates.Count > 1 OrElse (candidates.Count = 1 AndAlso (usedLocal.Contains(candidates(0)) OrElse IsPersonal(candidates(0)))) Then
                plan.Items.Add(New EnvironmentDifference With {.Kind = "ambiguous", .HostMod = item, .Message = $"{DisplayName(item)}：匹配到多个文件或个人专用模组，请手动核对。"})
            ElseIf candidates.Count = 1 Then
                ' Claiming the candidate makes it the replacement target, so TargetRelative writes
                ' the host file at this local path.
                usedLocal.Add(candidates(0))
                plan.Items.Add(New EnvironmentDifference With {.Kind = "different", .HostMod = item, .LocalMod = candidates(0), .Message = $"{DisplayName(item)}：文件内容与房主不同。"})
            Else
                ' With no local counterpart, the host file will be written at the host's relative
                ' path.
                plan.Items.Add(New EnvironmentDifference With {.Kind = "missing", .HostMod = item, .Message = $"{DisplayName(item)}：本地缺少此模组。"})
            End If
        Next
        ' An unclaimed local mod is reported as extra only when no host mod has the same content;
        ' extras are kept, not removed.
        For Each item In local.Mods.Where(Function(value) Not usedLocal.Contains(value))
            If Not host.Mods.Any(Function(desired) SameContent(desired, item)) Then plan.Items.Add(New EnvironmentDifference With {.Kind = "extra", .LocalMod = item, .Message = $"{DisplayName(item)}：本地额外模组，将保留。"})
        Next
        Return plan
    End Function

    ''' <summary>
    ''' Turns a plan into concrete download entries by looking up each missing or different host mod
    ''' by file hash on Modrinth. Per-item failures are collected as unsupported messages rather
    ''' than thrown; the caller's cancellation is the exception.
    ''' </summary>
    Public Async Function EnvironmentResolveAsync(plan As EnvironmentAlignmentPlan, Optional token As System.Threading.CancellationToken = Nothing) As Task(Of EnvironmentAlignmentResolution)
        If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))
        ' The plan is recomputed from its manifests rather than used as given, so items and
        ' blockers always reflect the manifests.
        Dim result As New EnvironmentAlignmentResolution With {.Plan = EnvironmentCompare(plan.HostManifest, plan.LocalManifest)}
        ' When blockers exist, the recomputed plan comes back with no downloads.
        If Not result.Plan.CanApplyBase Then Return result
        Dim missing = result.Plan.Items.Where(Function(item) item.Kind = "missing" OrElse item.Kind = "different" OrElse item.Kind = "ambiguous").ToList()
        ' The limit counts ambiguous items too; for example, 510 missing plus 3 ambiguous exceeds
        ' 512, and nothing is resolved.
        If missing.Count > 512 Then result.UnsupportedItems.Add("一次最多对齐 512 个模组，请先导入房主的整合包。") : Return result
        Using client = CreateClient()
            For Each item In missing
                token.ThrowIfCancellationRequested()
                ' Ambiguous items are not looked up; their message becomes an unsupported entry.
                If item.Kind = "ambiguous" Then result.UnsupportedItems.Add(item.Message) : Continue For
                Try
                    ' SHA-512 is used when the host recorded a well-formed one, otherwise SHA-1;
                    ' the choice also sets the algorithm query parameter and the hashes key
                    ' matched below.
                    Dim mod_ = item.HostMod, algo = If(ValidHash(mod_.Sha512, 128), "sha512", "sha1"), hash = If(algo = "sha512", mod_.Sha512, mod_.Sha1)
                    ' A host mod with no valid hash for the chosen algorithm, or with a
                    ' non-positive or over-cap size, cannot be resolved; the exception is caught
                    ' below and reported for this item.
                    If Not ValidHash(hash, If(algo = "sha512", 128, 40)) OrElse mod_.Size <= 0 OrElse mod_.Size > MaxFileBytes Then Throw New InvalidDataException("缺少可信文件哈希或文件过大，需手动安装。")
                    ' The version_file endpoint returns the version that contains a file with this
                    ' hash.
                    Dim entry = Await ReadMetadata(client, New Uri($"https://api.modrinth.com/v2/version_file/{hash.ToLowerInvariant()}?algorithm={algo}"), token).ConfigureAwait(False)
                    ' Both checks compare case-insensitively against string elements of JSON
                    ' arrays, so a missing or non-array field fails. Any one host loader appearing
                    ' in the version's loaders is enough.
                    If Not ContainsString(entry("game_versions"), result.Plan.HostManifest.MinecraftVersion) Then Throw New InvalidDataException("官方条目不支持房主的 Minecraft 版本。")
                    If Not result.Plan.HostManifest.Loaders.Keys.Any(Function(loader) ContainsString(entry("loaders"), loader)) Then Throw New InvalidDataException("官方条目不支持房主的加载器。")
                    Dim envType = CStr(entry("environment"))
                    ' Versions marked with one of these environments are not downloaded; the host
                    ' path goes into OptionalHostFiles, which EnvironmentApplyAsync accepts in
                    ' place of a download for that item.
                    If (New String() {"client_only", "client_only_server_optional", "server_only", "server_only_client_optional", "dedicated_server_only", "singleplayer_only"}).Contains(envType, StringComparer.OrdinalIgnoreCase) Then result.Notices.Add($"{DisplayName(mod_)}：官方标记为专用或可选环境，将保留本地配置，不强制同步。") : result.OptionalHostFiles.Add(mod_.RelativePath) : Continue For
                    Dim files = TryCast(entry("files"), JArray)
                    If files Is Nothing Then Throw New InvalidDataException("官方文件列表缺失。")
                    ' A version may list several files, such as a main jar and a sources jar; only
                    ' a file whose hash under the same algorithm equals the host hash is accepted,
                    ' and exactly one must match.
                    Dim matched = files.OfType(Of JObject).Where(Function(candidate) HashEquals(CStr(candidate("hashes")?(algo)), hash)).ToList()
                    If matched.Count <> 1 Then Throw New InvalidDataException("未能唯一匹配房主的实际文件。")
                    Dim file_ = matched(0), fileType As String = CStr(file_("file_type"))
                    ' Only a file with no file_type, or the value "unknown", is taken as the
                    ' installable jar; any other type stops resolution for this item.
                    If Not String.IsNullOrEmpty(fileType) AndAlso fileType <> "unknown" Then Throw New InvalidDataException("匹配文件是源码、开发附件或资源包，不能作为模组安装。")
                    ' Both hashes are taken from the file entry, so ValidateDownload can require a
                    ' valid SHA-512 and SHA-1 even though only one was used for the lookup.
                    Dim download = New EnvironmentDownload With {.Difference = item, .Url = CStr(file_("url")), .FileName = CStr(file_("filename")), .ProjectId = CStr(entry("project_id")), .VersionId = CStr(entry("id")), .Sha512 = CStr(file_("hashes")?("sha512")), .Sha1 = CStr(file_("hashes")?("sha1")), .Size = CLng(file_("size"))}
                    ValidateDownload(download)
                    ' Repeats ValidateDownload's size and hash comparison against the host mod.
                    If download.Size <> mod_.Size OrElse (ValidHash(mod_.Sha512, 128) AndAlso Not HashEquals(download.Sha512, mod_.Sha512)) OrElse (ValidHash(mod_.Sha1, 40) AndAlso Not HashEquals(download.Sha1, mod_.Sha1)) Then Throw New InvalidDataException("官方文件大小或哈希与房主清单不一致。")
                    result.Downloads.Add(download)
                Catch ex As OperationCanceledException When token.IsCancellationRequested
                    Throw
                Catch ex As Exception When TypeOf ex Is Net.Http.HttpRequestException OrElse TypeOf ex Is IO.IOException OrElse TypeOf ex Is IO.InvalidDataException OrElse TypeOf ex Is Newtonsoft.Json.JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is OperationCanceledException
                    result.UnsupportedItems.Add($"{DisplayName(item.HostMod)}：{ex.Message} 请从原发布平台手动安装。")
                End Try
            Next
        End Using
        ' The total is checked only after all lookups; the downloads stay in the list and a
        ' message is added.
        If result.Downloads.Sum(Function(item) item.Size) > MaxTotalBytes Then result.UnsupportedItems.Add("所需文件总计超过 2 GiB，请通过整合包方式安装。")
        ' Two downloads that would write the same path, compared case-insensitively, are reported;
        ' the path is the local replacement path or the host path.
        Dim targets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In result.Downloads
            If Not targets.Add(TargetRelative(item)) Then result.UnsupportedItems.Add($"多个模组将写入同一路径，请手动核对：{TargetRelative(item)}")
        Next
        Return result
    End Function

    ''' <summary>
    ''' Applies a resolution to the instance at root. Everything is re-derived and re-checked before
    ''' any file is touched; then the downloads are fetched to a scratch folder and installed by
    ''' ApplyDownloaded.
    ''' </summary>
    Public Async Function EnvironmentApplyAsync(root As String, resolution As EnvironmentAlignmentResolution, Optional token As System.Threading.CancellationToken = Nothing) As Task(Of EnvironmentAlignmentResult)
        If resolution Is Nothing OrElse Not resolution.CanApply Then Throw New InvalidOperationException("环境尚未完整解析，不能自动应用。")
        ' The JSON round trip gives a private copy, so later changes the caller makes to the
        ' resolution cannot affect the checks or the download list across the awaits below.
        resolution = Newtonsoft.Json.JsonConvert.DeserializeObject(Of EnvironmentAlignmentResolution)(Newtonsoft.Json.JsonConvert.SerializeObject(resolution))
        ' Download entries are matched against freshly computed difference items, not the ones
        ' embedded in the resolution.
        Dim plan = EnvironmentCompare(resolution.Plan.HostManifest, resolution.Plan.LocalManifest)
        If Not plan.CanApplyBase Then Throw New InvalidOperationException(String.Join(Environment.NewLine, plan.Blockers))
        root = FullRoot(root)
        ' Refuses to start while the game guard reports the instance busy.
        If Not ModSnapshotIntegration.SnapshotGameGuard(root) Then Throw New InvalidOperationException("请关闭 Minecraft 和其他 Java 程序后再对齐环境。")
        ' Re-inspects the mods folder and requires it to equal the local manifest by path, size
        ' and SHA-512, so the plan still describes what is on disk.
        ValidateLocal(root, plan.LocalManifest, token)
        ' This fingerprint is compared again inside ApplyDownloaded, which catches changes to mods
        ' made during the download phase.
        Dim fingerprint = CaptureFingerprint(root)
        ' Ambiguous items abort just below; the list used for matching holds only missing and
        ' different items.
        Dim missing = plan.Items.Where(Function(item) item.Kind = "missing" OrElse item.Kind = "different").ToList()
        If plan.Items.Any(Function(item) item.Kind = "ambiguous") Then Throw New InvalidDataException("存在尚未解决的模组匹配歧义。")
        Dim targets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), hosts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each download In resolution.Downloads
            ValidateDownload(download)
            ' Each download must match a fresh difference with the same kind, the same host path
            ' (ordinal, case-sensitive) and the same content; SingleOrDefault would throw if
            ' several matched.
            Dim matchItem = missing.SingleOrDefault(Function(item) item.Kind = download.Difference.Kind AndAlso item.HostMod.RelativePath = download.Difference.HostMod.RelativePath AndAlso SameContent(item.HostMod, download.Difference.HostMod))
            If matchItem Is Nothing Then Throw New InvalidDataException("下载项与已核对的环境差异不一致。")
            ' The replacement target must be unchanged: either both are null (a new file) or both
            ' name the same local path, ignoring case.
            If Not String.Equals(matchItem.LocalMod?.RelativePath, download.Difference.LocalMod?.RelativePath, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("下载项替换目标发生变化。")
            ' From here on, the download refers to the fresh difference, so TargetRelative uses
            ' the recomputed local path.
            download.Difference = matchItem
            ' hosts collects every host path covered by a download or an optional entry; a second
            ' entry for the same host path is rejected.
            If Not hosts.Add(matchItem.HostMod.RelativePath) Then Throw New InvalidDataException("同一房主文件出现重复下载项。")
            If Not targets.Add(TargetRelative(download)) Then Throw New InvalidDataException("下载目标重复。")
            ' A new file must not overwrite something already on disk at its target path.
            If matchItem.LocalMod Is Nothing AndAlso File.Exists(ModPath(root, TargetRelative(download))) Then Throw New IOException("目标文件已存在，请重新检查环境。")
        Next
        For Each [optional] In resolution.OptionalHostFiles
            ' Each optional entry must name a missing or different host mod that no download
            ' already covers.
            If Not missing.Any(Function(item) item.HostMod.RelativePath = [optional]) OrElse Not hosts.Add([optional]) Then Throw New InvalidDataException("可选环境项与差异清单不一致。")
        Next
        ' Every missing or different item must be covered. For example, three differences with two
        ' downloads and no optional entry stop here, before anything is downloaded.
        If missing.Any(Function(item) Not hosts.Contains(item.HostMod.RelativePath)) Then Throw New InvalidDataException("部分必需模组尚未解析，未开始应用。")
        If resolution.Downloads.Sum(Function(item) item.Size) > MaxTotalBytes Then Throw New InvalidDataException("下载总大小超限。")
        ' The scratch folder is a uniquely named child of snapshot storage with a fixed prefix,
        ' which is what DeleteGenerated requires before it will delete it.
        Dim snapshotStorage = ModSnapshots.SnapshotStoragePath(root) : Directory.CreateDirectory(snapshotStorage)
        Dim download_dir = Child(snapshotStorage, $"alignment-download-{Guid.NewGuid():N}") : Directory.CreateDirectory(download_dir)
        Try
            Using downloadClient = CreateClient()
                For index = 0 To resolution.Downloads.Count - 1
                    token.ThrowIfCancellationRequested()
                    ' Files are stored by index, so the third download becomes "2.jar";
                    ' ApplyDownloaded reads them back by the same index, so the list order must
                    ' not change in between.
                    Await DownloadFile(downloadClient, resolution.Downloads(index), Child(download_dir, index.ToString() & ".jar"), token).ConfigureAwait(False)
                Next
            End Using
            Return ApplyDownloaded(root, resolution.Downloads, download_dir, fingerprint, token)
        Finally
            ' Runs on success and on failure; by then ApplyDownloaded has already copied the files
            ' it needs into its staging folder.
            DeleteGenerated(download_dir, snapshotStorage, "alignment-download-")
        End Try
    End Function

    ''' <summary>
    ''' Installs verified files by building a complete staged copy of mods and then swapping
    ''' directories: the current mods is moved aside and the staged copy moved in, with
    ''' recovery.json recording each stage.
    ''' </summary>
    Private Function ApplyDownloaded(root As String, downloads As List(Of EnvironmentDownload), source As String, expected As Dictionary(Of String, String), token As System.Threading.CancellationToken) As EnvironmentAlignmentResult
        ' The snapshot operation scope is held for the whole swap, and the guard and fingerprint
        ' are checked again under it.
        Using ModSnapshotIntegration.SnapshotOperation(root)
            RequireGuard(root, token) : RequireFingerprint(root, expected)
            ' A snapshot is taken before any change; the predicate lets snapshot creation stop if
            ' the game starts or cancellation is requested.
            Dim snapshot = ModSnapshots.SnapshotCreate(root, "联机环境对齐前", Function() ModSnapshotIntegration.SnapshotGameGuard(root) AndAlso Not token.IsCancellationRequested)
            ' Checked again because snapshot creation can take time.
            RequireFingerprint(root, expected)
            Dim storage = ModSnapshots.SnapshotStoragePath(root)
            ' Exclusive handle on operation.lock for the length of the transaction; another opener
            ' of that file gets an IOException.
            Using transactionLock As New IO.FileStream(Child(storage, "operation.lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
                Dim transaction = Child(storage, "restore-align-" & Guid.NewGuid().ToString("N"))
                Directory.CreateDirectory(transaction)
                Dim staged = Child(transaction, "staged"), original = Child(transaction, "original")
                Directory.CreateDirectory(staged) : Directory.CreateDirectory(original)
                Dim modDir = Child(root, "mods"), stagedMods = Child(staged, "mods"), originalMods = Child(original, "mods")
                ' These flags drive rollback, so only steps that actually happened are undone.
                Dim originalMoved = False, installed = False
                Try
                    Directory.CreateDirectory(stagedMods)
                    ' The staged copy starts as a byte-verified duplicate of the whole mods tree,
                    ' so files not in the downloads carry over unchanged.
                    If Directory.Exists(modDir) Then CopyTree(modDir, stagedMods, root, token)
                    For index = 0 To downloads.Count - 1
                        RequireGuard(root, token)
                        Dim download = downloads(index), relative = TargetRelative(download), target = Child(stagedMods, relative)
                        ' A replacement target already exists in the staged copy, so it is deleted
                        ' first; CopyFileChecked opens its target with CreateNew.
                        Directory.CreateDirectory(IO.Path.GetDirectoryName(target)) : If File.Exists(target) Then File.Delete(target)
                        ' Verified twice: the copy's hash must equal the source's, then its size
                        ' and both hashes must equal the download entry.
                        CopyFileChecked(Child(source, index.ToString() & ".jar"), target) : VerifyFile(target, download)
                    Next
                    ' Last check that the live mods folder is unchanged before anything in it
                    ' moves; the "ready" receipt is written before the first move.
                    RequireGuard(root, token) : RequireFingerprint(root, expected) : WriteReceipt(transaction, "ready", snapshot.Id, originalMoved, installed)
                    ' An instance without a mods folder skips this move and leaves originalMoved
                    ' false, so rollback does not try to restore one.
                    If Directory.Exists(modDir) Then MoveDirectory(modDir, originalMods) : originalMoved = True
                    WriteReceipt(transaction, "original_moved", snapshot.Id, originalMoved, installed)
                    ' After this move the new mods folder is live, which the next receipt records.
                    RequireGuard(root, token) : MoveDirectory(stagedMods, modDir) : installed = True
                    WriteReceipt(transaction, "installed", snapshot.Id, originalMoved, installed)
                    RequireGuard(root, token) : WriteReceipt(transaction, "completed", snapshot.Id, originalMoved, installed)
                    ' On success the transaction folder, including the original mods, is removed;
                    ' the snapshot remains for restoring.
                    DeleteGenerated(transaction, storage, "restore-align-")
                    Return New EnvironmentAlignmentResult With {.AppliedCount = downloads.Count, .SnapshotId = snapshot.Id}
                Catch ex As Exception
                    Try
                        ' Rollback is not attempted while the game runs; this throw reaches the
                        ' handler below, which keeps the transaction folder and reports its path
                        ' and the snapshot id.
                        If Not ModSnapshotIntegration.SnapshotGameGuard(root) Then Throw New IO.IOException("游戏已运行，已暂停回滚以保护文件。")
                        ' Undo runs in reverse order: move the installed folder back to staging,
                        ' then return the original. A failure right after "original_moved" only
                        ' moves the original back.
                        If installed AndAlso Directory.Exists(modDir) Then MoveDirectory(modDir, stagedMods)
                        If originalMoved Then MoveDirectory(originalMods, modDir)
                        WriteReceipt(transaction, "rolled_back", snapshot.Id, originalMoved, installed)
                        DeleteGenerated(transaction, storage, "restore-align-")
                    Catch rollbackError As Exception
                        ' Both the first error and the rollback error are wrapped, and the
                        ' transaction folder with its receipt is left for manual recovery.
                        Throw New IO.IOException($"环境对齐中止，原文件保留在 {transaction}，恢复前快照：{snapshot.Id}", New AggregateException(ex, rollbackError))
                    End Try
                    ' After a successful rollback the original error is still raised, wrapped in a
                    ' message saying the previous mods were kept.
                    Throw New IO.IOException("环境对齐未完成，已保留对齐前的模组。" & ex.Message, ex)
                End Try
            End Using
        End Using
    End Function

    Private Function CreateClient() As Net.Http.HttpClient
        Dim handler As Net.Http.HttpMessageHandler = Nothing
        ' Redirects are not followed, so a 3xx reaches EnsureResponse and is rejected rather than
        ' leading to another host; no cookies or default credentials are sent. The 90-second
        ' client timeout applies alongside the linked timeouts used below.
        If handler Is Nothing Then handler = New Net.Http.HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False, .UseDefaultCredentials = False, .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate}
        Dim client As New Net.Http.HttpClient(handler, True) With {.Timeout = TimeSpan.FromSeconds(90)}
        client.DefaultRequestHeaders.UserAgent.ParseAdd("DalneRex-Launcher/3.1 EnvironmentAlignment") : Return client
    End Function

    Private Sub EnsureResponse(response As Net.Http.HttpResponseMessage, requested As Uri)
        ' Order matters: redirects and 404 get their own messages before the generic non-success
        ' check.
        If CInt(response.StatusCode) >= 300 AndAlso CInt(response.StatusCode) < 400 Then Throw New Net.Http.HttpRequestException("官方请求返回重定向，未自动跟随。")
        If response.StatusCode = Net.HttpStatusCode.NotFound Then Throw New Net.Http.HttpRequestException("Modrinth 未收录此文件。")
        If Not response.IsSuccessStatusCode Then Throw New Net.Http.HttpRequestException($"官方请求失败（HTTP {CInt(response.StatusCode)}）。")
        ' Compares the response's request URI with the one requested; since redirects are off,
        ' they normally match.
        If response.RequestMessage?.RequestUri IsNot Nothing AndAlso response.RequestMessage.RequestUri <> requested Then Throw New Net.Http.HttpRequestException("请求地址发生变化，已停止下载。")
        If response.Content Is Nothing Then Throw New InvalidDataException("官方响应没有内容。")
    End Sub

    ''' <summary>
    ''' Shared by resolve and apply, so an entry must pass the same URL, file name, hash, size and
    ''' target-path checks in both.
    ''' </summary>
    Private Sub ValidateDownload(item As EnvironmentDownload)
        If item Is Nothing OrElse item.Difference Is Nothing OrElse item.Difference.HostMod Is Nothing Then Throw New InvalidDataException("下载项不完整。")
        ValidateUrl(item.Url) : ValidateRelative(item.FileName)
        ' The file name must be one segment ending in .jar; it is only checked, because the file
        ' is stored under the target path instead.
        If item.FileName.Contains("/") OrElse Not item.FileName.EndsWith(".jar", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("官方文件不是普通 JAR 文件。")
        ' Unlike the lookup, this requires both a SHA-512 and a SHA-1 to be well-formed, since
        ' VerifyFile checks both.
        If Not ValidHash(item.Sha512, 128) OrElse Not ValidHash(item.Sha1, 40) OrElse item.Size <= 0 OrElse item.Size > MaxFileBytes Then Throw New InvalidDataException("官方文件校验信息不完整或超过大小上限。")
        With item.Difference.HostMod
            ' Every host hash that is valid must agree, so a host mod with only a SHA-1 is
            ' compared on SHA-1 and size alone.
            If item.Size <> .Size OrElse (ValidHash(.Sha512, 128) AndAlso Not HashEquals(item.Sha512, .Sha512)) OrElse (ValidHash(.Sha1, 40) AndAlso Not HashEquals(item.Sha1, .Sha1)) Then Throw New InvalidDataException("下载信息不匹配房主清单。")
        End With
        ValidateRelative(TargetRelative(item))
    End Sub

    Private Function ValidateUrl(value As String) As Uri
        Dim parsed As Uri = Nothing
        ' Accepts only https URLs on cdn.modrinth.com with the default port, no user info, query
        ' or fragment, and a path beginning with /data/; the parsed Uri is returned for the
        ' request.
        If Not Uri.TryCreate(value, UriKind.Absolute, parsed) OrElse parsed.Scheme <> "https" OrElse Not String.Equals(parsed.DnsSafeHost, "cdn.modrinth.com", StringComparison.OrdinalIgnoreCase) OrElse Not parsed.IsDefaultPort OrElse parsed.UserInfo <> "" OrElse parsed.Fragment <> "" OrElse parsed.Query <> "" OrElse Not parsed.AbsolutePath.StartsWith("/data/", StringComparison.Ordinal) Then Throw New InvalidDataException("拒绝非 Modrinth 官方 CDN 下载地址。")
        Return parsed
    End Function

    Private Function ContainsString(value As JToken, wanted As String) As Boolean
        ' Non-array tokens and non-string elements never match.
        Dim items = TryCast(value, JArray)
        Return items IsNot Nothing AndAlso items.Any(Function(item) item.Type = JTokenType.String AndAlso String.Equals(CStr(item), wanted, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Sub ValidateManifest(value As GameEnvironmentManifest)
        ' Format version must be 1; the version string may be at most 80 characters, with at most
        ' 8 loaders and 4096 mods.
        If value Is Nothing OrElse value.FormatVersion <> 1 OrElse String.IsNullOrWhiteSpace(value.MinecraftVersion) OrElse value.MinecraftVersion.Length > 80 OrElse value.Loaders Is Nothing OrElse value.Loaders.Count > 8 OrElse value.Mods Is Nothing OrElse value.Mods.Count > 4096 Then Throw New InvalidDataException("环境清单格式无效或过大。")
        Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item In value.Mods
            If item Is Nothing Then Throw New InvalidDataException("环境清单包含空文件。")
            ValidateRelative(item.RelativePath)
            ' Each mod path must be a valid relative .jar path, unique under case-insensitive
            ' comparison.
            If Not item.RelativePath.EndsWith(".jar", StringComparison.OrdinalIgnoreCase) OrElse Not paths.Add(item.RelativePath) Then Throw New InvalidDataException("环境清单包含重复或非 JAR 路径。")
        Next
    End Sub

    Private Function Clone(value As GameEnvironmentManifest) As GameEnvironmentManifest
        ' Deep copy through JSON, so only serialized members survive.
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of GameEnvironmentManifest)(Newtonsoft.Json.JsonConvert.SerializeObject(value))
    End Function
    Private Function DisplayName(value As EnvironmentMod) As String
        ' Falls back from Name to RelativePath to a fixed label.
        Return If(String.IsNullOrWhiteSpace(value?.Name), If(value?.RelativePath, "未知模组"), value.Name)
    End Function
    Private Function IsPersonal(value As EnvironmentMod) As Boolean
        ' Side compares case-insensitively; any other value, including empty or null, counts as
        ' shared.
        Return String.Equals(value.Side, "client", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value.Side, "server", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Needs a positive, equal size; SHA-512 decides when both sides have a valid one, otherwise
    ''' both must have an equal valid SHA-1. One side with only SHA-512 and the other with only
    ''' SHA-1 gives False.
    ''' </summary>
    Private Function SameContent(first As EnvironmentMod, second As EnvironmentMod) As Boolean
        If first.Size <= 0 OrElse first.Size <> second.Size Then Return False
        If ValidHash(first.Sha512, 128) AndAlso ValidHash(second.Sha512, 128) Then Return HashEquals(first.Sha512, second.Sha512)
        Return ValidHash(first.Sha1, 40) AndAlso ValidHash(second.Sha1, 40) AndAlso HashEquals(first.Sha1, second.Sha1)
    End Function

    Private Function SameIdentity(first As EnvironmentMod, second As EnvironmentMod) As Boolean
        ' True when any id of second, its Id or a DeclaredIds entry, is among first's Id and
        ' DeclaredIds, case-insensitively; a null list counts as empty.
        Dim ids As New HashSet(Of String)(If(first.DeclaredIds, New List(Of String)), StringComparer.OrdinalIgnoreCase)
        If Not String.IsNullOrWhiteSpace(first.Id) Then ids.Add(first.Id)
        ids.Remove("")
        Return (Not String.IsNullOrWhiteSpace(second.Id) AndAlso ids.Contains(second.Id)) OrElse If(second.DeclaredIds, New List(Of String)).Any(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso ids.Contains(value))
    End Function

    Private Function ValidHash(value As String, length As Integer) As Boolean
        ' Requires exactly length hex digits in either case; \z also rejects a trailing newline.
        Return value IsNot Nothing AndAlso Regex.IsMatch(value, "\A[a-fA-F0-9]{" & length & "}\z", RegexOptions.CultureInvariant)
    End Function
    Private Function HashEquals(first As String, second As String) As Boolean
        Return String.Equals(first, second, StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function TargetRelative(item As EnvironmentDownload) As String
        ' A replacement keeps the local file's path and a new file uses the host path, both
        ' relative to mods.
        Return If(item.Difference.LocalMod Is Nothing, item.Difference.HostMod.RelativePath, item.Difference.LocalMod.RelativePath)
    End Function

    Private Sub ValidateRelative(relative As String)
        ' Paths use "/" only, are at most 180 characters and not rooted.
        If String.IsNullOrWhiteSpace(relative) OrElse relative.Length > 180 OrElse relative.Contains("\") OrElse Path.IsPathRooted(relative) Then Throw New InvalidDataException("模组相对路径无效。")
        For Each item In relative.Split("/"c)
            ' Rejects empty segments (so leading, trailing or doubled slashes), "." and "..", a
            ' trailing dot or space, invalid file-name characters, and reserved device names with
            ' or without an extension, such as "nul.jar".
            If item = "" OrElse item = "." OrElse item = ".." OrElse item.EndsWith(".") OrElse item.EndsWith(" ") OrElse item.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse Regex.IsMatch(item, "\A(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(?:\.|\z)", RegexOptions.IgnoreCase) Then Throw New InvalidDataException("模组相对路径包含危险片段。")
        Next
    End Sub

    Private Function FullRoot(root As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New InvalidDataException("实例路径为空。")
        ' Produces an absolute path with no trailing separator; a drive root such as "C:\" trims
        ' to "C:", whose length equals its path root, so it is rejected below.
        root = Path.GetFullPath(root).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If Not Directory.Exists(root) OrElse root.Length <= Path.GetPathRoot(root).Length Then Throw New DirectoryNotFoundException("实例路径无效。")
        NoReparse(root) : Return root
    End Function

    Private Function Child(root As String, relative As String) As String
        ' Joins root and a validated relative path; the normalized result must start with root
        ' plus a separator, case-insensitively, and no component may be a reparse point.
        ValidateRelative(relative) : Dim full = Path.GetFullPath(Path.Combine(root, relative.Replace("/"c, Path.DirectorySeparatorChar)))
        If Not full.StartsWith(root.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("路径越出实例。")
        NoReparse(full) : Return full
    End Function

    Private Function ModPath(root As String, relative As String) As String
        Return Child(Child(root, "mods"), relative)
    End Function

    Private Sub NoReparse(full As String)
        Dim current = full
        ' Walks from the path up to the volume root checking each existing component; missing
        ' components are skipped, so paths not yet created pass.
        Do While Not String.IsNullOrEmpty(current)
            Try
                If (File.GetAttributes(current) And IO.FileAttributes.ReparsePoint) <> 0 Then Throw New InvalidDataException("环境对齐不处理目录联接或符号链接。")
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            current = Path.GetDirectoryName(current)
        Loop
    End Sub

    Private Function CaptureFingerprint(root As String) As Dictionary(Of String, String)
        ' Maps each file under mods, by "/"-separated relative path, to its lowercase SHA-512;
        ' with no mods folder the map is empty, and a file named mods is refused.
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), modRoot = Child(root, "mods")
        If File.Exists(modRoot) Then Throw New InvalidDataException("mods 路径不是目录。")
        If Directory.Exists(modRoot) Then ScanFingerprint(modRoot, modRoot, result)
        Return result
    End Function

    Private Sub ScanFingerprint(base As String, folder As String, result As Dictionary(Of String, String))
        NoReparse(folder)
        For Each filePath In Directory.GetFiles(folder)
            ' base.Length + 1 skips the separator after base, so ".../mods/a/b.jar" gives
            ' "a/b.jar". Every file counts, not only jars.
            NoReparse(filePath) : Dim relative = filePath.Substring(base.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c)
            ' Add throws on a duplicate key, and keys compare case-insensitively.
            ValidateRelative(relative) : result.Add(relative, HashFile(filePath, "sha512"))
        Next
        For Each subFolder In Directory.GetDirectories(folder) : ScanFingerprint(base, subFolder, result) : Next
    End Sub

    Private Sub RequireFingerprint(root As String, expected As Dictionary(Of String, String))
        Dim current = CaptureFingerprint(root)
        ' Equal size plus an equal hash per key, so any file added, removed or modified under mods
        ' fails.
        If current.Count <> expected.Count OrElse expected.Any(Function(pair) Not current.ContainsKey(pair.Key) OrElse current(pair.Key) <> pair.Value) Then Throw New InvalidOperationException("下载期间模组发生变化，请重新检查联机环境。")
    End Sub

    Private Sub ValidateLocal(root As String, manifest As GameEnvironmentManifest, token As System.Threading.CancellationToken)
        Dim actual = ModEnvironmentInspection.EnvironmentInspect(root, manifest.MinecraftVersion, manifest.Loaders, True, token).Mods
        Dim byPath = actual.ToDictionary(Function(item) item.RelativePath, StringComparer.OrdinalIgnoreCase)
        ' The count check plus a lookup for each manifest entry makes the two sets equal; an entry
        ' without a valid SHA-512 fails outright.
        If byPath.Count <> manifest.Mods.Count Then Throw New InvalidOperationException("本地模组清单已变化，请重新检查。")
        For Each expected In manifest.Mods
            Dim item As EnvironmentMod = Nothing
            If Not ValidHash(expected.Sha512, 128) OrElse Not byPath.TryGetValue(expected.RelativePath, item) OrElse Not HashEquals(item.Sha512, expected.Sha512) OrElse item.Size <> expected.Size Then Throw New InvalidOperationException("当前实例与已检查的本地清单不同，请重新检查。")
        Next
    End Sub

    Private Function HashFile(filePath As String, algorithm As String) As String
        NoReparse(filePath)
        Using input As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' Any algorithm name other than "sha512" selects SHA-1; the result is lowercase hex
            ' with no separators.
            Using hash As Security.Cryptography.HashAlgorithm = If(algorithm = "sha512", CType(Security.Cryptography.SHA512.Create(), Security.Cryptography.HashAlgorithm), Security.Cryptography.SHA1.Create())
                Return BitConverter.ToString(hash.ComputeHash(input)).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    Private Sub VerifyFile(filePath As String, expected As EnvironmentDownload)
        ' Size is checked first, so a wrong-sized file is rejected before any hashing.
        If New FileInfo(filePath).Length <> expected.Size OrElse Not HashEquals(HashFile(filePath, "sha512"), expected.Sha512) OrElse Not HashEquals(HashFile(filePath, "sha1"), expected.Sha1) Then Throw New InvalidDataException("下载文件校验失败，未应用模组。")
    End Sub

    Private Sub CopyFileChecked(source As String, target As String)
        NoReparse(source) : NoReparse(target)
        ' CreateNew fails if the target exists; Flush(True) forces the data to disk before both
        ' files are read back for the hash comparison.
        Using reader As New IO.FileStream(source, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read), writer As New IO.FileStream(target, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
            reader.CopyTo(writer, 65536) : writer.Flush(True)
        End Using
        If HashFile(source, "sha512") <> HashFile(target, "sha512") Then Throw New IOException("暂存文件校验失败。")
    End Sub

    Private Sub CopyTree(source As String, target As String, root As String, token As System.Threading.CancellationToken)
        ' Checks the guard and cancellation once per folder and once per file; Child validates
        ' each name, so a file name that fails ValidateRelative aborts the copy.
        RequireGuard(root, token) : NoReparse(source) : NoReparse(target) : Directory.CreateDirectory(target)
        For Each filePath In Directory.GetFiles(source)
            RequireGuard(root, token) : CopyFileChecked(filePath, Child(target, Path.GetFileName(filePath)))
        Next
        For Each folder In Directory.GetDirectories(source) : CopyTree(folder, Child(target, Path.GetFileName(folder)), root, token) : Next
    End Sub

    Private Sub RequireGuard(root As String, token As System.Threading.CancellationToken)
        token.ThrowIfCancellationRequested()
        If Not ModSnapshotIntegration.SnapshotGameGuard(root) Then Throw New InvalidOperationException("游戏已运行，已停止环境对齐。")
    End Sub

    Private Sub MoveDirectory(source As String, target As String)
        ' Up to four attempts with sleeps of 100, 200 and 300 ms; a retry happens only while the
        ' source still exists and the target does not, otherwise the exception is rethrown.
        For attempt = 0 To 3
            NoReparse(source) : NoReparse(target)
            Try
                Directory.Move(source, target)
                Return
            Catch ex As IO.IOException
                If attempt = 3 OrElse Not Directory.Exists(source) OrElse Directory.Exists(target) Then Throw
                Threading.Thread.Sleep((attempt + 1) * 100)
            Catch ex As UnauthorizedAccessException
                If attempt = 3 OrElse Not Directory.Exists(source) OrElse Directory.Exists(target) Then Throw
                Threading.Thread.Sleep((attempt + 1) * 100)
            End Try
        Next
    End Sub

    Private Sub WriteReceipt(transaction As String, status As String, snapshotId As String, moved As Boolean, installed As Boolean)
        ' The receipt goes to a uniquely named temp file flushed to disk, then replaces or is
        ' moved onto recovery.json, so the receipt is swapped in whole rather than written in
        ' place.
        Dim recovery = Child(transaction, "recovery.json"), temp = Child(transaction, "receipt-" & Guid.NewGuid().ToString("N") & ".tmp")
        ' The anonymous type's member names become the JSON keys: status, safetySnapshotId,
        ' category, movedOriginal and installed.
        Dim json = Newtonsoft.Json.JsonConvert.SerializeObject(New With {status, .safetySnapshotId = snapshotId, .category = "mods", .movedOriginal = moved, installed}, Newtonsoft.Json.Formatting.Indented)
        Using output As New IO.FileStream(temp, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
            Dim bytes = Utf8.GetBytes(json) : output.Write(bytes, 0, bytes.Length) : output.Flush(True)
        End Using
        If File.Exists(recovery) Then File.Replace(temp, recovery, Nothing) Else File.Move(temp, recovery)
    End Sub

    Private Sub DeleteGenerated(folder As String, storage As String, prefix As String)
        Try
            ' Deletes only a direct child of storage whose name starts with the prefix, and only
            ' after ValidateTree finds no reparse point; every error is ignored, so cleanup never
            ' replaces the operation's own exception.
            If Path.GetDirectoryName(folder) <> storage OrElse Not Path.GetFileName(folder).StartsWith(prefix, StringComparison.Ordinal) Then Return
            ValidateTree(folder) : If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Catch
        End Try
    End Sub

    Private Sub ValidateTree(entryPath As String)
        ' Recurses through every entry and throws on a reparse point, so the recursive delete
        ' never runs on a tree containing links.
        NoReparse(entryPath)
        If Directory.Exists(entryPath) Then
            For Each item In Directory.GetFileSystemEntries(entryPath)
                ValidateTree(item)
            Next
        End If
    End Sub

    Private Async Function ReadMetadata(client As Net.Http.HttpClient, endpoint As Uri, token As System.Threading.CancellationToken) As Task(Of JObject)
        Using guard = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
            ' A 30-second timeout linked to the caller's token; when it fires, the
            ' OperationCanceledException is not the caller's and EnvironmentResolveAsync reports
            ' it for that item.
            guard.CancelAfter(TimeSpan.FromSeconds(30))
            Return Await ReadMetadataCore(client, endpoint, guard.Token).ConfigureAwait(False)
        End Using
    End Function

    Private Async Function ReadMetadataCore(client As Net.Http.HttpClient, endpoint As Uri, token As System.Threading.CancellationToken) As Task(Of JObject)
        Using response = Await client.GetAsync(endpoint, Net.Http.HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
            EnsureResponse(response, endpoint)
            ' Content-Length may be absent; a null length does not count as greater, which leaves
            ' the streaming limit below to enforce the cap.
            If response.Content.Headers.ContentLength > MaxMetadataBytes Then Throw New InvalidDataException("官方元数据响应过大。")
            Using content = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False), body As New IO.MemoryStream()
                Dim chunk(32767) As Byte
                Do
                    Dim count = Await content.ReadAsync(chunk, 0, chunk.Length, token).ConfigureAwait(False)
                    If count = 0 Then Exit Do
                    ' Checked before writing, so once 2 MiB has been read, any further chunk
                    ' throws.
                    If body.Length + count > MaxMetadataBytes Then Throw New InvalidDataException("官方元数据响应过大。")
                    body.Write(chunk, 0, count)
                Loop
                ' Strict UTF-8 decoding throws on invalid bytes, nesting beyond 32 levels fails,
                ' and dates stay as strings.
                Using reader As New Newtonsoft.Json.JsonTextReader(New IO.StringReader(Utf8.GetString(body.ToArray()))) With {.MaxDepth = 32, .DateParseHandling = Newtonsoft.Json.DateParseHandling.None}
                    Return JObject.Load(reader)
                End Using
            End Using
        End Using
    End Function

    Private Async Function DownloadFile(client As Net.Http.HttpClient, item As EnvironmentDownload, destination As String, token As System.Threading.CancellationToken) As Task
        Using guard = Threading.CancellationTokenSource.CreateLinkedTokenSource(token)
            ' Five-minute limit per file, linked to the caller's token.
            guard.CancelAfter(TimeSpan.FromMinutes(5))
            Await DownloadFileCore(client, item, destination, guard.Token).ConfigureAwait(False)
        End Using
    End Function

    Private Async Function DownloadFileCore(client As Net.Http.HttpClient, item As EnvironmentDownload, destination As String, token As System.Threading.CancellationToken) As Task
        Dim requestUri = ValidateUrl(item.Url)
        Using response = Await client.GetAsync(requestUri, Net.Http.HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
            EnsureResponse(response, requestUri)
            ' A declared length must equal the expected size; without one, the byte count read
            ' below is enforced instead.
            If response.Content.Headers.ContentLength.HasValue AndAlso response.Content.Headers.ContentLength.Value <> item.Size Then Throw New InvalidDataException("下载响应长度与官方文件大小不同。")
            Using source = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False), target As New IO.FileStream(destination, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None, 65536, True)
                Dim buffer(65535) As Byte, read As Long = 0
                Do
                    Dim count = Await source.ReadAsync(buffer, 0, buffer.Length, token).ConfigureAwait(False)
                    If count = 0 Then Exit Do
                    read += count
                    ' Stops as soon as more bytes arrive than expected, before they are written.
                    If read > item.Size OrElse read > MaxFileBytes Then Throw New InvalidDataException("下载内容超过声明大小。")
                    Await target.WriteAsync(buffer, 0, count, token).ConfigureAwait(False)
                Loop
                ' A short body fails here; a complete one then gets full size and hash
                ' verification.
                target.Flush(True) : If read <> item.Size Then Throw New InvalidDataException("下载未完成，文件大小不匹配。")
            End Using
        End Using
        VerifyFile(destination, item)
    End Function
End Module
