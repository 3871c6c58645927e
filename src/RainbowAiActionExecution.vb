' Carries out confirmed AI repairs for a crashed Minecraft instance, and launcher-side actions
' proposed by the chat assistant. ExecuteCrashFixes starts from the player-confirmed preview. It
' either uses that preview directly or asks the relay model for repair actions and keeps only
' those matching a confirmed item. It then hands the list to the missing-mod downloader or to
' ApplySafeCrashActions, which holds a per-instance lock and wraps the work in a snapshot. The
' target process is checked again before each stage that could touch files, and failures come back
' as summary text instead of exceptions.
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Threading
Imports Newtonsoft.Json

Partial Public Module RainbowAi

    ''' <summary>
    ''' Each exit path returns an AiExecutionResult. The relay completion is awaited synchronously
    ''' with GetAwaiter().GetResult(), so the calling thread blocks for the whole model request.
    ''' </summary>
    Public Function ExecuteCrashFixes(Result As DeepSeekCrashResult,
                                      Version As ModMinecraft.McInstance,
                                      TargetProcessExited As Func(Of Boolean),
                                      Optional Token As CancellationToken = Nothing) As AiExecutionResult
        If Result Is Nothing OrElse Version Is Nothing Then
            Return New AiExecutionResult With {.Summary = "缺少崩溃信息或目标版本，无法修复。"}
        End If
        ' The process check runs before any network work, again after verification, and again
        ' under the repair lock, because the game can be started while the model request is
        ' running.
        If Not CanModifyTargetVersion(TargetProcessExited) Then
            Return New AiExecutionResult With {
                .StoppedForRunningProcess = True,
                .Summary = "目标 Minecraft 进程仍在运行或状态未知，未修改任何文件。"
            }
        End If
        ' A missing relay configuration stops the repair only when there are no repair downloads,
        ' so download-only fixes can still proceed.
        If Not IsRelayServiceConfigured() AndAlso Result.RepairDownloads.Count = 0 Then
            Return New AiExecutionResult With {.Summary = "彩虹之城 AI 中转服务尚未部署，未执行任何改动。"}
        End If
        Try
            Token.ThrowIfCancellationRequested()
            ' Only items that survive this filter can ever be executed; everything the model
            ' returns later is matched against this set.
            Dim ConfirmedPreview = FilterConfirmedRepairPreview(Result)
            If Not ConfirmedPreview.Any Then
                Return New AiExecutionResult With {.Summary = "没有经过玩家确认的候选修复，未执行任何改动。"}
            End If
            ' Downloads were chosen for the instance as it was analysed. If the folder root,
            ' vanilla version or loader has changed since, for example from Forge to Fabric, the
            ' additions are refused instead of being written into a different setup.
            If ConfirmedPreview.Any(Function(Item) Item.ActionType = "add_missing_mod") Then
                If Not Version.IsLoaded Then Version.Load()
                ' The root is made a full path with a trailing separator, the same form
                ' ApplySafeCrashActions uses, so equal folders compare equal regardless of how the
                ' path was written.
                If Not String.Equals(EnsureTrailingSeparator(Path.GetFullPath(Version.PathIndie)), Result.RepairVersionRoot, StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(Version.Version.VanillaName, Result.RepairMinecraftVersion, StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(GetLoaderName(Version), Result.RepairLoaderName, StringComparison.OrdinalIgnoreCase) Then
                    Return New AiExecutionResult With {.Summary = "目标版本与分析时不一致，请重新分析并确认补全清单。"}
                End If
            End If
            ' When every confirmed item is a missing-mod addition, no model call is made.
            ' Otherwise the model's reply is parsed and passed through ApplyRepairFirstPolicy with
            ' the allowed targets and the missing-dependency flag.
            Dim RepairActions = If(
                ConfirmedPreview.All(Function(Item) Item.ActionType = "add_missing_mod"),
                ConfirmedPreview,
                ApplyRepairFirstPolicy(
                    ParseRepairActions(StreamJsonCompletionAsync(RepairSystemPrompt(), BuildRepairPrompt(Result, ConfirmedPreview), Nothing, Nothing, Token).GetAwaiter().GetResult()),
                    Result.AllowedRepairTargets,
                    Nothing,
                    Result.HasMissingDependencyEvidence))

            ' An action whose key cannot be computed is skipped here, so no model action can match
            ' it.
            Dim ConfirmedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each ConfirmedAction In ConfirmedPreview
                Try
                    ConfirmedKeys.Add(GetCrashActionKey(ConfirmedAction))
                Catch
                End Try
            Next
            Dim RepairList As New List(Of AiProposedAction)
            Dim RejectedCount As Integer = 0
            ' The model output only verifies, it never adds. For example, if the model returns
            ' three actions and two keys match confirmed items, two run and one is counted as
            ' rejected and reported in Details.
            For Each VerifiedAction In RepairActions
                Try
                    If ConfirmedKeys.Contains(GetCrashActionKey(VerifiedAction)) Then
                        RepairList.Add(VerifiedAction)
                    Else
                        RejectedCount += 1
                    End If
                Catch
                    RejectedCount += 1
                End Try
            Next

            Token.ThrowIfCancellationRequested()
            If Not CanModifyTargetVersion(TargetProcessExited) Then
                Return New AiExecutionResult With {
                    .StoppedForRunningProcess = True,
                    .Summary = "最终核验完成时 Minecraft 进程仍在运行或状态未知，未修改任何文件。"
                }
            End If
            ' If any item is a missing-mod addition, the whole list goes to ApplyMissingModRepairs
            ' together with the prepared downloads. Otherwise it goes to ApplySafeCrashActions.
            Dim RepairResult = If(
                RepairList.Any(Function(Item) Item.ActionType = "add_missing_mod"),
                ApplyMissingModRepairs(RepairList, Result.RepairDownloads, Version, TargetProcessExited, Token),
                ApplySafeCrashActions(RepairList, Version, TargetProcessExited, Token))
            If RejectedCount > 0 Then
                RepairResult.Details.Add($"已拒绝 {RejectedCount} 项未出现在玩家确认清单中的新增操作。")
            End If
            Return RepairResult
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Return New AiExecutionResult With {.Cancelled = True, .Summary = "自动修复已取消，未开始执行本地文件操作。"}
        Catch ex As OperationCanceledException
            RainbowCompatibility.Log(ex, "[AI] 自动修复核验请求超时", Nothing, "出现错误")
            Return New AiExecutionResult With {.Summary = "彩虹之城 AI 修复核验请求超时，未执行任何本地文件操作。"}
        Catch ex As Exception
            RainbowCompatibility.Log(ex, "[AI] 自动修复失败", Nothing, "出现错误")
            Return New AiExecutionResult With {.Summary = RelayFailureMessage(ex, "修复核验") & " 未执行任何本地文件操作。"}
        End Try
    End Function
    ''' <summary>
    ''' A missing callback, or one that throws, counts as "still running", so files are modified
    ''' only on a positive answer that the process exited.
    ''' </summary>
    Private Function CanModifyTargetVersion(TargetProcessExited As Func(Of Boolean)) As Boolean
        If TargetProcessExited Is Nothing Then Return False
        Try
            Return TargetProcessExited.Invoke()
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs launcher-side actions proposed by the assistant: page navigation, folder opening,
    ''' patch workspaces and config edits. Plan is the chat result the actions came from; a config
    ''' edit needs its read receipts.
    ''' </summary>
    Public Function ExecuteAssistantActions(Actions As IEnumerable(Of AiProposedAction), Optional Plan As DeepSeekChatResult = Nothing) As AiExecutionResult
        Dim Result As New AiExecutionResult
        If Actions Is Nothing Then
            Result.Summary = "没有可执行的操作。"
            Return Result
        End If

        Try
            ' Only the first five actions are considered; any further ones are ignored without a
            ' detail line.
            For Each OneAction In Actions.Take(5)
                ' A null type becomes an empty string, and matching is trimmed and
                ' case-insensitive; unmatched types fall through to the rejection branch.
                Dim Type = If(OneAction.ActionType, "").Trim.ToLowerInvariant
                Select Case Type
                    Case "search_mod"
                        Dim Query = CleanModelText(OneAction.Query, 160, False).Trim
                        If Query = "" Then Throw New InvalidDataException("AI 未提供 Mod 搜索词。")
                        ' The resource page's target instance and search text are set before
                        ' PageChange, so the download page opens with them already filled.
                        PageResource.TargetInstance = ModMinecraft.McInstanceSelected
                        PageResource.TargetName = Query
                        FrmMain.PageChange(FormMain.PageType.Download, FormMain.PageSubType.DownloadMod)
                        Result.Details.Add("已打开 Mod 搜索：" & Query)

                    Case "search_modpack"
                        Dim Query = CleanModelText(OneAction.Query, 160, False).Trim
                        If Query = "" Then Throw New InvalidDataException("AI 未提供整合包搜索词。")
                        PageResource.TargetInstance = ModMinecraft.McInstanceSelected
                        PageResource.TargetName = Query
                        FrmMain.PageChange(FormMain.PageType.Download, FormMain.PageSubType.DownloadPack)
                        Result.Details.Add("已打开整合包搜索：" & Query)

                    Case "open_mod_folder"
                        If McInstanceSelected Is Nothing Then Throw New InvalidOperationException("尚未选择 Minecraft 版本。")
                        Dim ModFolder = Path.Combine(McInstanceSelected.PathIndie, "mods")
                        ' Creating the folder first lets explorer open it even on an instance that
                        ' has never produced it.
                        Directory.CreateDirectory(ModFolder)
                        OpenExplorer(ModFolder)
                        Result.Details.Add("已打开当前版本的 mods 文件夹。")

                    Case "open_crash_reports"
                        If McInstanceSelected Is Nothing Then Throw New InvalidOperationException("尚未选择 Minecraft 版本。")
                        Dim ReportFolder = Path.Combine(McInstanceSelected.PathIndie, "crash-reports")
                        Directory.CreateDirectory(ReportFolder)
                        OpenExplorer(ReportFolder)
                        Result.Details.Add("已打开崩溃报告文件夹。")

                    Case "open_version_settings"
                        If McInstanceSelected Is Nothing Then Throw New InvalidOperationException("尚未选择 Minecraft 版本。")
                        PageInstanceLeft.Instance = McInstanceSelected
                        FrmMain.PageChange(FormMain.PageType.InstanceSetup, FormMain.PageSubType.SetupLink)
                        Result.Details.Add("已打开当前版本设置。")

                    Case "open_download_manager"
                        FrmMain.PageChange(FormMain.PageType.TaskManager, FormMain.PageSubType.Default)
                        Result.Details.Add("已打开下载管理。")

                    ' A missing payload rejects only this action; the loop moves on. The instance
                    ' is loaded so its vanilla name and loader can be recorded, and the text "未选择"
                    ' stands in when no instance is selected.
                    Case "create_patch_workspace"
                        If String.IsNullOrWhiteSpace(OneAction.PatchPayload) Then
                            Result.Details.Add("已拒绝缺少结构化源码的补丁请求。")
                            Continue For
                        End If
                        If McInstanceSelected IsNot Nothing AndAlso Not McInstanceSelected.IsLoaded Then McInstanceSelected.Load()
                        Dim PatchResult = AiPatchWorkspace.TryWrite(
                            OneAction.PatchPayload, Nothing, Nothing, If(McInstanceSelected Is Nothing, "未选择", McInstanceSelected.Version.VanillaName), If(McInstanceSelected Is Nothing, "未选择", GetLoaderName(McInstanceSelected)))
                        If Not PatchResult.Success Then
                            Result.Details.Add("补丁工作区写入失败：" & PatchResult.ErrorMessage)
                            Continue For
                        End If
                        Result.Success = True
                        Result.Details.Add("已生成补丁源码工作区：" & PatchResult.WorkspacePath)
                        OpenExplorer(PatchResult.WorkspacePath)

                    Case "update_config"
                        ' The chat plan is passed along because the config edit depends on its
                        ' read receipts; one successful edit marks the whole run successful.
                        Dim EditResult = ApplyConfigAction(Plan, OneAction)
                        Result.Success = Result.Success OrElse EditResult.Success
                        Result.Details.Add(EditResult.Summary)

                    Case Else
                        Result.Details.Add("已拒绝未授权操作：" & Type)
                End Select
            Next

            ' Navigation cases never set Success directly. They count through their detail lines
            ' starting with "已打开", while rejection lines starting with "已拒绝" do not.
            Result.Success = Result.Success OrElse Result.Details.Any(Function(Line) Line.StartsWith("已打开"))
            Result.Summary = If(Result.Success, "已执行确认的启动器操作。", "没有执行任何操作。")
        Catch ex As Exception
            RainbowCompatibility.Log(ex, "[AI] 执行助手操作失败", Nothing, "出现错误")
            Result.Success = False
            Result.Summary = "执行失败：" & ex.Message
        End Try

        Return Result
    End Function

    Private Function ApplySafeCrashActions(Actions As IEnumerable(Of AiProposedAction),
                                           Version As ModMinecraft.McInstance,
                                           TargetProcessExited As Func(Of Boolean),
                                           Token As CancellationToken) As AiExecutionResult
        ' This normalised root serves both as the lock key and as the snapshot root.
        Dim Root = EnsureTrailingSeparator(Path.GetFullPath(Version.PathIndie))
        ' Holding a lock per root serialises repairs on the same instance, and the process check
        ' is repeated inside it so nothing can start between the check and the file changes.
        SyncLock GetRepairLock(Root)
            Token.ThrowIfCancellationRequested()
            If Not CanModifyTargetVersion(TargetProcessExited) Then
                Return New AiExecutionResult With {
                    .StoppedForRunningProcess = True,
                    .Summary = "开始本地修复前检测到目标版本正在运行，未修改任何文件。"
                }
            End If
            ' The core repair runs as a delegate inside the snapshot call, and the process check
            ' is passed along as a second delegate so it can be consulted again during that call.
            Return ModSnapshotIntegration.SnapshotWithBackup(Root, "AI 崩溃修复前", Function() ApplySafeCrashActionsCore(Actions, Version, Root, Token, TargetProcessExited), Function() CanModifyTargetVersion(TargetProcessExited))
        End SyncLock
    End Function

    ''' <summary>
    ''' This forwards unchanged to the guarded implementation; its optional parameters default to no
    ''' cancellation token and no process callback.
    ''' </summary>
    Private Function ApplySafeCrashActionsCore(Actions As IEnumerable(Of AiProposedAction),
                                               Version As ModMinecraft.McInstance,
                                               Root As String,
                                               Optional Token As CancellationToken = Nothing,
                                               Optional TargetProcessExited As Func(Of Boolean) = Nothing) As AiExecutionResult
        Return ApplySafeCrashActionsCoreGuarded(Actions, Version, Root, Token, TargetProcessExited)
    End Function

End Module
