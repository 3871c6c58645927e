' Lists, creates and restores snapshots for the instance selected in the launcher, with backup
' points shown newest first as radio items. Refresh reads the list on a background task and is the
' only place that sets CurrentRoot, which later creates, restores and folder opens compare against
' the launcher's selection through IsCurrentInstance. SetWorking locks the page around each
' background job, and Refresh returns early while IsWorking is set. Because of that, the create
' and restore handlers call SetWorking(False) before Refresh. SelectedSnapshot and the category
' checkboxes together decide whether the restore button is enabled.
Imports MeloongCore

Public Class PageInstanceSnapshots
    Implements IRefreshable

    ''' <summary>
    ''' Holds the PathIndie value of the instance last shown, and stays empty until the first
    ''' Refresh. An empty value never counts as the current instance.
    ''' </summary>
    Private CurrentRoot As String = ""
    Private CurrentName As String = ""
    Private SelectedSnapshot As SnapshotInfo = Nothing
    Private IsWorking As Boolean = False
    ''' <summary>
    ''' Bumped on every Refresh that gets past its early returns. A read result is applied only if
    ''' its captured generation still matches this value.
    ''' </summary>
    Private RefreshGeneration As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PageLoaded() Handles Me.Loaded
        If Not IsWorking Then Refresh()
    End Sub

    ''' <summary>
    ''' 选中恢复点时，同步更新详情与恢复按钮。
    ''' </summary>
    Private Sub SnapshotSelected(sender As Object, e As ModBase.RouteEventArgs)
        ' The list item's Tag holds the SnapshotInfo that Refresh attached to it.
        SelectedSnapshot = TryCast(CType(sender, MyListItem).Tag, SnapshotInfo)
        If SelectedSnapshot IsNot Nothing Then
            LabSelected.Text = SelectedSnapshot.CreatedUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss") & " · " & SelectedSnapshot.Reason
        End If
        UpdateRestoreButton()
    End Sub

    ''' <summary>
    ''' 类别开关变动时，刷新恢复按钮。
    ''' </summary>
    Private Sub CategoriesChanged(sender As Object, user As Boolean) Handles CheckSaves.Change, CheckMods.Change, CheckConfig.Change
        UpdateRestoreButton()
    End Sub

    ''' <summary>
    ''' 获取用户勾选的快照类别。
    ''' </summary>
    Private Function GetCategories() As SnapshotCategories
        ' Nothing is the zero value of the flags enum, so an unticked set gives 0.
        ' UpdateRestoreButton and RestoreClicked both treat 0 as "nothing to restore".
        Dim Result As SnapshotCategories = Nothing
        If CheckSaves.Checked Then Result = Result Or SnapshotCategories.Saves
        If CheckMods.Checked Then Result = Result Or SnapshotCategories.Mods
        If CheckConfig.Checked Then Result = Result Or SnapshotCategories.Configs
        Return Result
    End Function

    ''' <summary>
    ''' 根据工作状态、选中恢复点与类别，刷新恢复按钮的可用性。
    ''' </summary>
    Private Sub UpdateRestoreButton()
        ' The checkbox Change handlers can call this before every control exists, so it returns
        ' quietly until all four are present.
        If BtnRestore Is Nothing OrElse CheckSaves Is Nothing OrElse CheckMods Is Nothing OrElse CheckConfig Is Nothing Then Return
        BtnRestore.IsEnabled = Not IsWorking AndAlso SelectedSnapshot IsNot Nothing AndAlso GetCategories() <> CType(Nothing, SnapshotCategories)
    End Sub

    ''' <summary>
    ''' 锁定或解锁页面操作，并更新进度指示与状态文字。
    ''' </summary>
    Private Sub SetWorking(Value As Boolean, Optional Message As String = Nothing)
        IsWorking = Value
        BtnCreate.IsEnabled = Not Value
        BtnRefresh.IsEnabled = Not Value
        BtnOpen.IsEnabled = Not Value
        TextReason.IsEnabled = Not Value
        PanCategories.IsEnabled = Not Value
        PanHistory.IsEnabled = Not Value
        ProgressWork.Visibility = If(Value, Visibility.Visible, Visibility.Collapsed)
        ' Passing no message keeps the current status text. That lets the Refresh that follows set
        ' the final status.
        If Message IsNot Nothing Then LabStatus.Text = Message
        UpdateRestoreButton()
    End Sub

    Private Sub RefreshClicked() Handles BtnRefresh.Click
        Refresh()
    End Sub

    Private Sub OpenClicked() Handles BtnOpen.Click
        If IsWorking OrElse Not IsCurrentInstance() Then Return
        Try
            Dim Path = ModSnapshots.SnapshotStoragePath(CurrentRoot)
            If Not IO.Directory.Exists(Path) Then
                Hint("创建第一份快照后，即可打开备份文件夹。")
                Return
            End If
            OpenExplorer(Path)
        Catch ex As Exception
            Logger.Error(ex, "打开快照文件夹失败", LogBehavior.AlertThenFeedback)
            MyMsgBox(ex.Message, "无法打开备份文件夹")
        End Try
    End Sub

    ''' <summary>
    ''' 确认当前展示的实例仍是启动器中的实例选择。
    ''' </summary>
    Private Function IsCurrentInstance() As Boolean
        ' The path comparison ignores case. A mismatch starts a Refresh onto the new selection, so
        ' callers just abandon their action.
        If String.Equals(CurrentRoot, PageInstanceLeft.Instance?.PathIndie, StringComparison.OrdinalIgnoreCase) AndAlso CurrentRoot <> "" Then
            Return True
        Else
            Refresh()
            Return False
        End If
    End Function

    Private Shared Function FormatBytes(Value As Long) As String
        ' Uses binary units with up to two decimals. For example, 1536 gives 1536/1024 = "1.5
        ' KiB", and 1073741824 gives "1 GiB".
        If Value >= 1073741824 Then Return (Value / 1073741824#).ToString("0.##") & " GiB"
        If Value >= 1048576 Then Return (Value / 1048576#).ToString("0.##") & " MiB"
        If Value >= 1024 Then Return (Value / 1024#).ToString("0.##") & " KiB"
        Return Value & " B"
    End Function

    Private Async Sub CreateClicked() Handles BtnCreate.Click
        If IsWorking OrElse Not IsCurrentInstance() Then Return
        ' The path is captured before any await, so a later Refresh that changes CurrentRoot
        ' cannot redirect the background job.
        Dim InstancePath = CurrentRoot
        Dim Reason = If(String.IsNullOrWhiteSpace(TextReason.Text), "手动创建快照", "手动快照：" & TextReason.Text.Trim())
        SetWorking(True, "正在为""" & CurrentName & """创建快照，请保持游戏关闭…")
        Try
            Await Task.Run(Function()
                               ' The operation scope is held for the whole background create. The
                               ' guard function is passed in so that SnapshotCreate can call it
                               ' itself.
                               Using ModSnapshotIntegration.SnapshotOperation(InstancePath)
                                   Return ModSnapshots.SnapshotCreate(InstancePath, Reason, Function() ModSnapshotIntegration.SnapshotGameGuard(InstancePath))
                               End Using
                           End Function)
            Hint("快照已创建。", HintType.Green)
            TextReason.Text = ""
        Catch ex As Exception
            Logger.Error(ex, "创建快照失败", LogBehavior.AlertThenFeedback)
            MyMsgBox("未能创建快照：" & vbCrLf & ex.Message, "创建快照失败")
        Finally
            ' SetWorking(False) must come first, because Refresh returns immediately while
            ' IsWorking is still true.
            SetWorking(False)
            Refresh()
        End Try
    End Sub

    Private Async Sub RestoreClicked() Handles BtnRestore.Click
        If IsWorking OrElse SelectedSnapshot Is Nothing OrElse Not IsCurrentInstance() Then Return
        Dim InstancePath = CurrentRoot
        ' The snapshot and categories are copied now, because the confirmation dialog lets the
        ' selection and checkboxes change before the work starts.
        Dim Snapshot = SelectedSnapshot
        Dim Categories = GetCategories()
        If Categories = CType(Nothing, SnapshotCategories) Then Return

        Dim Names As New List(Of String)
        If (Categories And SnapshotCategories.Saves) <> 0 Then Names.Add("存档（游戏进度将回退）")
        If (Categories And SnapshotCategories.Mods) <> 0 Then Names.Add("模组")
        If (Categories And SnapshotCategories.Configs) <> 0 Then Names.Add("配置")

        ' Each ticked category adds its label to the list of what will be replaced. Unticked
        ' categories are named only as staying unchanged.
        Dim Confirm = MyMsgBox(
            "实例：" & CurrentName & vbCrLf &
            "恢复点：" & Snapshot.CreatedUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf &
            Snapshot.Reason & vbCrLf & vbCrLf &
            "将替换：" & String.Join("、", Names) & "。" & vbCrLf &
            "所选类别中，快照之后新增的内容也会被移走；未选类别保持不变。恢复前会自动创建一份当前状态的快照。" & vbCrLf & vbCrLf &
            "请先关闭游戏，再继续恢复。",
            "确认恢复快照", "恢复", "取消", IsWarn:=True)
        ' Only result 1, the "恢复" button, continues. The instance is checked again because the
        ' selection may have changed while the dialog was open.
        If Confirm <> 1 OrElse Not IsCurrentInstance() Then Return

        SetWorking(True, "正在备份""" & CurrentName & """的当前状态并恢复所选内容，请保持游戏关闭…")
        Try
            Await Task.Run(Function()
                               Using ModSnapshotIntegration.SnapshotOperation(InstancePath)
                                   Dim Result = ModSnapshots.SnapshotRestore(InstancePath, Snapshot.Id, Categories, Function() ModSnapshotIntegration.SnapshotGameGuard(InstancePath))
                                   ' The INI directory cache for the instance is cleared inside
                                   ' the operation scope, but only when configs were restored.
                                   If (Categories And SnapshotCategories.Configs) <> 0 Then IniClearDirectoryCache(InstancePath)
                                   Return Result
                               End Using
                           End Function)
            Hint("所选内容已恢复，恢复前的状态已保存为新快照。", HintType.Green)
            ' The mod list is reloaded only if mods were restored and the restored instance is
            ' still the one selected.
            If (Categories And SnapshotCategories.Mods) <> 0 AndAlso String.Equals(PageInstanceLeft.Instance?.PathIndie, InstancePath, StringComparison.OrdinalIgnoreCase) Then
                FrmInstanceMod?.ReloadModList(True)
            End If
        Catch ex As Exception
            Logger.Error(ex, "恢复快照失败", LogBehavior.AlertThenFeedback)
            MyMsgBox("未能完成恢复：" & vbCrLf & ex.Message & vbCrLf & vbCrLf & "备份仍保留在快照文件夹中。", "恢复快照失败", IsWarn:=True)
        Finally
            SetWorking(False)
            Refresh()
        End Try
    End Sub

    Public Async Sub Refresh() Implements IRefreshable.Refresh
        If IsWorking Then Return
        Dim Instance = PageInstanceLeft.Instance
        If Instance Is Nothing Then Return

        ' The generation and path are taken before any await, so later checks can tell whether
        ' this read is still the latest one.
        RefreshGeneration += 1
        Dim Generation = RefreshGeneration
        Dim InstancePath = Instance.PathIndie
        ' The selection is kept only when the same instance is shown again. Switching instances
        ' also resets the reason text and sets the default categories: mods and configs ticked,
        ' saves unticked.
        Dim PreservedSelectionId = If(String.Equals(CurrentRoot, InstancePath, StringComparison.OrdinalIgnoreCase), SelectedSnapshot?.Id, Nothing) ' CurrentRoot 记录上一次展示的实例
        If Not String.Equals(CurrentRoot, InstancePath, StringComparison.OrdinalIgnoreCase) Then
            TextReason.Text = ""
            CheckSaves.Checked = False
            CheckMods.Checked = True
            CheckConfig.Checked = True
        End If
        CurrentRoot = InstancePath
        CurrentName = Instance.Name
        LabInstance.Text = CurrentName
        LabInstance.ToolTip = InstancePath
        SelectedSnapshot = Nothing
        PanHistory.Children.Clear()
        LabEmpty.Text = "还没有恢复点。创建第一份快照，为接下来的修改留一份备份。"
        LabEmpty.Visibility = Visibility.Collapsed
        LabSelected.Text = "请先在下方选择一个恢复点。"
        ' This locks the page during the read, so overlapping Refresh calls return early.
        SetWorking(True, "正在读取恢复点…")

        Try
            Dim Snapshots As List(Of SnapshotInfo) = Await Task.Run(Function() ModSnapshots.SnapshotList(InstancePath))
            ' A stale result is dropped if the generation moved on or the launcher's selection
            ' changed. The Finally block still runs.
            If Generation <> RefreshGeneration OrElse Not String.Equals(PageInstanceLeft.Instance?.PathIndie, InstancePath, StringComparison.OrdinalIgnoreCase) Then Return
            For Each Snapshot In Snapshots.OrderByDescending(Function(Value) Value.CreatedUtc)
                Dim Item As New MyListItem With {
                    .Title = Snapshot.Reason,
                    .Info = Snapshot.CreatedUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss") & "  ·  " & FormatBytes(Snapshot.TotalBytes),
                    .Tag = Snapshot,
                    .Height = 62,
                    .Type = MyListItem.CheckType.RadioBox,
                    .IsScaleAnimationEnabled = False,
                    .ToolTip = Snapshot.Reason & vbCrLf & Snapshot.Id
                }
                AddHandler Item.Check, AddressOf SnapshotSelected
                PanHistory.Children.Add(Item)
                ' Checking happens after the handler is attached, so a Check raised here reaches
                ' SnapshotSelected and restores SelectedSnapshot.
                If Snapshot.Id = PreservedSelectionId Then Item.Checked = True
            Next
            LabEmpty.Visibility = If(Snapshots.Count = 0, Visibility.Visible, Visibility.Collapsed)
            LabStatus.Text = If(Snapshots.Count <> 0, String.Format("共 {0} 个恢复点，备份数据 {1}。", Snapshots.Count, FormatBytes(Snapshots.Sum(Function(Value) Value.TotalBytes))), "暂无快照。")
        Catch ex As Exception
            LabStatus.Text = "读取快照失败：" & ex.Message
            LabEmpty.Text = "未能读取恢复点，请检查备份文件夹后重试。"
            LabEmpty.Visibility = Visibility.Visible
            Logger.Error(ex, "读取快照列表失败", LogBehavior.AlertThenFeedback)
        Finally
            ' Only the latest generation unlocks the page. If the selection moved during the read,
            ' this calls Refresh again, which is now allowed because IsWorking has just been
            ' cleared.
            If Generation = RefreshGeneration Then
                SetWorking(False)
                If Not String.Equals(PageInstanceLeft.Instance?.PathIndie, InstancePath, StringComparison.OrdinalIgnoreCase) Then Refresh()
            End If
        End Try
    End Sub
End Class
