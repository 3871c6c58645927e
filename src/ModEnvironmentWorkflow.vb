' Aligns the selected game instance's mods with a host's environment manifest before joining a
' room. RunEnvironmentAlignmentAsync inspects the local instance, compares it with the host, and
' resolves what must be downloaded. If nothing needs downloading it returns the original instance.
' Otherwise it clones the instance into a new sibling folder with CloneEnvironmentRoomInstance and
' applies the downloads there. Every copy goes through CopyEnvironmentTree and
' CopyEnvironmentFile, which check each path with AssertEnvironmentNormalPath.
' SameLocalEnvironment runs after later inspections to confirm the mods did not change between
' checking and copying or joining.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Public Module ModEnvironmentWorkflow

    ''' <summary>
    ''' Two manifests match when the Minecraft version agrees, each loader key maps to the same
    ''' value, and each mod of first has a counterpart in second with the same relative path, size
    ''' and both hashes. The counts are checked first, so matching each entry of first stands in for
    ''' a two-way comparison.
    ''' </summary>
    Public Function SameLocalEnvironment(first As GameEnvironmentManifest, second As GameEnvironmentManifest) As Boolean
        If first.MinecraftVersion <> second.MinecraftVersion OrElse
           first.Loaders.Count <> second.Loaders.Count OrElse
           first.Mods.Count <> second.Mods.Count Then Return False
        If first.Loaders.Any(Function(item) Not second.Loaders.ContainsKey(item.Key) OrElse second.Loaders(item.Key) <> item.Value) Then Return False

        ' Paths are keyed case-insensitively, so ToDictionary throws if second holds two mods
        ' whose paths differ only in letter case.
        Dim secondByPath = second.Mods.ToDictionary(Function(item) item.RelativePath, StringComparer.OrdinalIgnoreCase)
        For Each source In first.Mods
            Dim localMod As EnvironmentMod = Nothing
            ' Hashes are compared ignoring case, so uppercase and lowercase hex digests of the
            ' same file still match.
            If Not secondByPath.TryGetValue(source.RelativePath, localMod) OrElse
               source.Size <> localMod.Size OrElse
               Not String.Equals(source.Sha512, localMod.Sha512, StringComparison.OrdinalIgnoreCase) OrElse
               Not String.Equals(source.Sha1, localMod.Sha1, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the copy in a staging folder next to the version folder and renames it to the final
    ''' name only after every copy and write has finished. A failure therefore leaves a staging
    ''' folder behind, never a half-built instance under the final name.
    ''' </summary>
    Public Function CloneEnvironmentRoomInstance(source As McInstance, room As String, token As CancellationToken) As McInstance
        Dim sourceIndie = Path.GetFullPath(source.PathIndie).TrimEnd(Path.DirectorySeparatorChar)
        Dim versionRoot = Directory.GetParent(source.PathVersion.TrimEnd(Path.DirectorySeparatorChar)).FullName
        AssertEnvironmentNormalPath(sourceIndie)
        AssertEnvironmentNormalPath(versionRoot)
        ' The first 8 hex characters of a fresh GUID make both the staging name and the final name
        ' unique to this call.
        Dim suffix = Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim roomHash As String
        Using hasher = SHA256.Create
            ' The room string, or "room" when it is Nothing, is hashed with SHA-256 as UTF-8. The
            ' hash is written as hex without dashes, cut to 10 characters and lowercased, giving a
            ' name of the form RainbowRoom-<10 hex>-<8 hex>.
            roomHash = BitConverter.ToString(hasher.ComputeHash(Encoding.UTF8.GetBytes(If(room, "room")))).Replace("-", "").Substring(0, 10).ToLowerInvariant
        End Using
        Dim newName = "RainbowRoom-" & roomHash & "-" & suffix
        Dim newIndie = Path.Combine(versionRoot, newName)
        Dim staging = Path.Combine(versionRoot, ".rainbow-room-staging-" & suffix)
        ' Existing folders are never overwritten; the caller must retry, which draws a new suffix.
        If Directory.Exists(newIndie) OrElse Directory.Exists(staging) Then Throw New IOException("房间实例目录已存在，请重试。")

        ' All reading of the source happens inside this snapshot operation scope for the source
        ' folder, which ends at End Using.
        Using ModSnapshotIntegration.SnapshotOperation(sourceIndie)
            Directory.CreateDirectory(staging)
            Try
                Dim jsonPath = Path.GetFullPath(source.GetJsonPath())
                AssertEnvironmentNormalPath(jsonPath)
                Dim json = JObject.Parse(File.ReadAllText(jsonPath, Encoding.UTF8))
                ' The id in the version JSON has to equal the new folder name, or the new instance
                ' would not match its own folder.
                json("id") = newName
                ' Only these folders are copied when present, so worlds and any other folders stay
                ' out of the room instance.
                For Each folder In {"mods", "config", "defaultconfigs", "kubejs", "scripts", "resourcepacks", "shaderpacks", "resources", "global_packs", "global_data_packs", "datapacks"}
                    Dim sourceFolder = Path.Combine(sourceIndie, folder)
                    If Directory.Exists(sourceFolder) Then CopyEnvironmentTree(sourceFolder, Path.Combine(staging, folder), token)
                Next
                For Each fileName In {"options.txt", "optionsof.txt", "optionsshaders.txt", "servers.dat"}
                    Dim sourceFile = Path.Combine(sourceIndie, fileName)
                    If File.Exists(sourceFile) Then CopyEnvironmentFile(sourceFile, Path.Combine(staging, fileName), token)
                Next
                Dim sourceJar = Path.Combine(source.PathVersion, source.Name & ".jar")
                If File.Exists(sourceJar) Then
                    CopyEnvironmentFile(sourceJar, Path.Combine(staging, newName & ".jar"), token)
                    ' The jar field is renamed only when it named the source's own jar. Any other
                    ' value refers to a different jar and is left as is.
                    If CStr(json("jar")) = source.Name Then json("jar") = newName
                End If
                Directory.CreateDirectory(Path.Combine(staging, "PCL"))
                ' Setup.ini turns on the independent-directory flag, which the PathIndie check
                ' after loading relies on.
                File.WriteAllText(Path.Combine(staging, "PCL", "Setup.ini"), "VersionArgumentIndieV2:True" & vbCrLf, New UTF8Encoding(False))
                File.WriteAllText(Path.Combine(staging, newName & ".json"), json.ToString(), New UTF8Encoding(False))
                ' This is the last cancellation point, because once the move succeeds the new
                ' instance exists under its final name.
                token.ThrowIfCancellationRequested()
                AssertEnvironmentNormalPath(newIndie)
                Directory.Move(staging, newIndie)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                Throw New IOException("创建房间实例失败。未修改原实例；临时副本位于：" & staging & vbCrLf & ex.Message, ex)
            End Try
        End Using

        Dim created As New McInstance(newIndie)
        created.Load()
        ' Loading the moved folder validates it, so a broken JSON or layout is reported before the
        ' instance is used.
        If created.State = McInstanceState.Error Then Throw New InvalidDataException("新实例校验失败：" & created.Info & vbCrLf & newIndie)
        If Not String.Equals(Path.GetFullPath(created.PathIndie).TrimEnd(Path.DirectorySeparatorChar), newIndie, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("房间实例未启用独立目录，已停止对齐。")
        End If
        ' Clears the InstanceCache key in PCL.ini under the selected game folder after the new
        ' instance is created.
        WriteIni(McFolderSelected & "PCL.ini", "InstanceCache", "")
        Return created
    End Function

    ''' <summary>
    ''' Recursive depth-first copy. Each level checks the token and both paths again, so a reparse
    ''' point at any depth stops the copy.
    ''' </summary>
    Private Sub CopyEnvironmentTree(source As String, destination As String, token As CancellationToken)
        token.ThrowIfCancellationRequested()
        AssertEnvironmentNormalPath(source)
        AssertEnvironmentNormalPath(destination)
        Directory.CreateDirectory(destination)
        For Each filePath In Directory.GetFiles(source)
            CopyEnvironmentFile(filePath, Path.Combine(destination, Path.GetFileName(filePath)), token)
        Next
        For Each directoryPath In Directory.GetDirectories(source)
            CopyEnvironmentTree(directoryPath, Path.Combine(destination, Path.GetFileName(directoryPath)), token)
        Next
    End Sub

    Private Sub CopyEnvironmentFile(source As String, destination As String, token As CancellationToken)
        token.ThrowIfCancellationRequested()
        AssertEnvironmentNormalPath(source)
        AssertEnvironmentNormalPath(destination)
        Using input As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' CreateNew throws if the destination already exists, so no file is ever overwritten.
            Using output As New FileStream(destination, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                ' A 1 MiB buffer is used, with the token checked before every chunk, so cancelling
                ' a large jar copy takes effect within one chunk.
                Dim buffer(1024 * 1024 - 1) As Byte
                Do
                    token.ThrowIfCancellationRequested()
                    Dim read = input.Read(buffer, 0, buffer.Length)
                    If read = 0 Then Exit Do
                    output.Write(buffer, 0, read)
                Loop
                ' Flush(True) pushes the data to disk before the staging folder is renamed into
                ' place.
                output.Flush(True)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Walks from the full path up to the root and throws on the first existing component marked
    ''' ReparsePoint. Missing components are skipped, so destinations that are not yet created pass.
    ''' GetDirectoryName returns Nothing at the root, which ends the loop.
    ''' </summary>
    Private Sub AssertEnvironmentNormalPath(pathValue As String)
        Dim current = Path.GetFullPath(pathValue)
        Do Until String.IsNullOrEmpty(current)
            Try
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then
                    Throw New IOException("房间实例不复制符号链接或目录联接：" & current)
                End If
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            current = Path.GetDirectoryName(current)
        Loop
    End Sub

    ''' <summary>
    ''' Returns the instance to launch: the original when no download is needed, or the aligned room
    ''' instance. It returns Nothing on cancellation, when the user declines, or on failure, showing
    ''' a message box in the last case.
    ''' </summary>
    Public Async Function RunEnvironmentAlignmentAsync(host As GameEnvironmentManifest, room As String,
                                                       Optional token As CancellationToken = Nothing,
                                                       Optional progress As Action(Of String) = Nothing) As Task(Of McInstance)
        Dim source = McInstanceSelected
        If source Is Nothing Then
            MyMsgBox("请先选择已安装的游戏实例，然后重新加入房间。", "联机环境对齐")
            Return Nothing
        End If

        Try
            progress?.Invoke("正在核对本地模组…")
            ' Inspection runs on the thread pool so the caller's context stays free.
            Dim localManifest = Await Task.Run(Function() ModPreflight.EnvironmentInspectInstance(source, True, token), token)
            Dim plan = EnvironmentCompare(host, localManifest)
            If plan.Blockers.Count > 0 Then
                MyMsgBox(String.Join(vbCrLf, plan.Blockers) & vbCrLf & vbCrLf & "请先安装并选择相同 Minecraft 和加载器版本的实例，再重新加入。", "基础版本不匹配")
                Return Nothing
            End If

            progress?.Invoke("正在核验官方下载来源…")
            Dim preview = Await ModEnvironmentAlignment.EnvironmentResolveAsync(plan, token)
            ' Item messages come first, then resolver notices, and the list is capped at 24. For
            ' example, with 30 plan items, 24 messages are shown plus a line counting the other 6.
            Dim visibleNotices = plan.Items.Select(Function(item) item.Message).Concat(preview.Notices).Take(24).ToList()
            If plan.Items.Count > 24 Then visibleNotices.Add($"另有 {plan.Items.Count - 24} 项差异。")
            If preview.UnsupportedItems.Count > 0 Then
                MyMsgBox(String.Join(vbCrLf, (visibleNotices.Concat(preview.UnsupportedItems).Take(30))) & vbCrLf & vbCrLf &
                         "部分必需模组无法从已核验的官方来源自动获取。请向房主索取项目页面或整合包，手动准备后重新检查。", "环境尚未对齐")
                Return Nothing
            End If
            If preview.Downloads.Count = 0 Then
                ' MyMsgBox returns 1 for the first button, so any other answer cancels.
                If visibleNotices.Count > 0 AndAlso
                   MyMsgBox(String.Join(vbCrLf, visibleNotices) & vbCrLf & vbCrLf & "没有需要下载的必需模组；保留本地额外模组并继续加入？", "联机环境检查",
                            "继续加入", "取消") <> 1 Then Return Nothing
                ' The instance is inspected again before the original is returned, so any change
                ' made while the dialog was open is caught.
                Dim verified = Await Task.Run(Function() ModPreflight.EnvironmentInspectInstance(source, True, token), token)
                If Not ModEnvironmentWorkflow.SameLocalEnvironment(localManifest, verified) Then Throw New InvalidDataException("检查期间本地模组发生变化，请重新加入并核对环境。")
                Return source
            End If

            If MyMsgBox(String.Join(vbCrLf, visibleNotices) & vbCrLf & vbCrLf &
                        $"将从 Modrinth 下载 {preview.Downloads.Count} 个已核验文件，并基于当前实例创建独立的房间实例。" & vbCrLf &
                        "保留个人客户端模组和本地配置，不复制存档。应用前会在新实例中创建快照。", "确认联机环境对齐",
                        "创建房间实例并对齐", "取消") <> 1 Then Return Nothing

            token.ThrowIfCancellationRequested()
            progress?.Invoke("正在创建独立房间实例…")
            Dim created As McInstance
            created = Await Task.Run(Function() ModEnvironmentWorkflow.CloneEnvironmentRoomInstance(source, room, token), token)

            Try
                ' Comparison and resolution are repeated against the clone, because the plan used
                ' for the dialog came from the source.
                Dim createdManifest = Await Task.Run(Function() ModPreflight.EnvironmentInspectInstance(created, True, token), token)
                If Not ModEnvironmentWorkflow.SameLocalEnvironment(localManifest, createdManifest) Then Throw New InvalidDataException("复制期间本地模组发生变化，请重新检查；本次未应用下载文件。")
                Dim environmentPlan = EnvironmentCompare(host, createdManifest)
                If environmentPlan.Blockers.Count > 0 Then Throw New InvalidDataException(String.Join(vbCrLf, environmentPlan.Blockers))
                Dim createdPreview = Await ModEnvironmentAlignment.EnvironmentResolveAsync(environmentPlan, token)
                If createdPreview.UnsupportedItems.Count > 0 Then Throw New InvalidDataException(String.Join(vbCrLf, createdPreview.UnsupportedItems))

                progress?.Invoke("正在下载、校验并备份新实例…")
                Dim applied = 0
                If createdPreview.Downloads.Count > 0 Then
                    ' Downloads go only into the clone's independent folder; the source instance
                    ' is not touched.
                    Dim result = Await Task.Run(Function() EnvironmentApplyAsync(created.PathIndie, createdPreview, token), token)
                    applied = result.AppliedCount
                End If
                Dim verifiedManifest = Await Task.Run(Function() ModPreflight.EnvironmentInspectInstance(created, True, token), token)
                Dim verifiedPlan = EnvironmentCompare(host, verifiedManifest)
                Dim verifiedPreview = Await ModEnvironmentAlignment.EnvironmentResolveAsync(verifiedPlan, token)
                ' Any remaining blocker, pending download or unsupported item after applying means
                ' alignment did not complete.
                If verifiedPlan.Blockers.Count > 0 OrElse verifiedPreview.Downloads.Count > 0 OrElse verifiedPreview.UnsupportedItems.Count > 0 Then
                    Throw New InvalidDataException("复查仍发现必需差异，请打开新实例的模组管理检查。")
                End If

                progress?.Invoke("环境对齐完成，即将启动房间实例。")
                Hint("已创建房间实例：" & created.Name & "，对齐 " & applied & " 个模组。", HintType.Green)
                Return created
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                ' The clone is not deleted on failure, so the message tells the user where it
                ' remains.
                Throw New IOException("新建实例保留在：" & created.PathVersion & vbCrLf & "原实例未修改。" & vbCrLf & ex.Message, ex)
            End Try

        Catch ex As OperationCanceledException
            ' Cancellation at any stage only reports through progress and returns Nothing, with no
            ' log entry or message box.
            progress?.Invoke("已取消环境对齐。")
            Return Nothing
        Catch ex As Exception
            ' All other failures, including wrapped IOExceptions, are logged and then shown to the
            ' user.
            Logger.Error(ex, "联机环境对齐失败", LogBehavior.AlertThenFeedback)
            MyMsgBox(ex.Message, "联机环境对齐未完成")
            Return Nothing
        End Try
    End Function

End Module
