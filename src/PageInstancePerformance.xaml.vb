' Shows the performance presets and recorded game runs for the instance selected in
' PageInstanceLeft, and lets the user preview, apply or undo a preset and compare two runs.
' Refresh loads preset history, the active preset and the run list on a background task, then
' fills the history combo and hands the runs to ShowSessions, which drives CompareSelected.
' Preview, apply and restore each run one ModPerformancePresets call off the UI thread, and apply
' and restore end by calling Refresh. IsWorking blocks overlapping work and locks the controls
' through SetWorking. Generation, CurrentInstance and CurrentRoot let an async handler notice
' after its await that the page has moved on, and then drop its result.
Imports MeloongCore

Public Class PageInstancePerformance
    Implements IRefreshable

    ''' <summary>
    ''' PathIndie captured at the last Refresh; IsCurrent compares it case-insensitively with the
    ''' instance's present path, so a changed path makes the page stale.
    ''' </summary>
    Private CurrentRoot As String
    Private CurrentInstance As ModMinecraft.McInstance
    ''' <summary>
    ''' Plan from the last preview. It is cleared on preset change, preview start, refresh and after
    ''' apply, so Apply only acts on a preview of the current selection.
    ''' </summary>
    Private CurrentPlan As PerformancePresetPlan
    ''' <summary>
    ''' True while a background read or write runs; every handler, Refresh included, returns early
    ''' while it is set.
    ''' </summary>
    Private IsWorking As Boolean
    ''' <summary>
    ''' Raised by each Refresh and by Unload; handlers capture it before awaiting and discard their
    ''' results if it has moved.
    ''' </summary>
    Private Generation As Integer

    Private Sub PageLoaded() Handles Me.Loaded
        Refresh()
    End Sub
    Private Sub PageUnloaded() Handles Me.Unloaded
        ' Invalidates in-flight work; their Finally blocks then skip the re-Refresh because
        ' IsLoaded is false.
        Generation += 1
    End Sub

    ''' <summary>
    ''' True only when the data on this page still belongs to the instance selected on the left and
    ''' that instance's path has not changed.
    ''' </summary>
    Private Function IsCurrent() As Boolean
        Return CurrentInstance IsNot Nothing AndAlso PageInstanceLeft.Instance Is CurrentInstance AndAlso String.Equals(CurrentRoot, CurrentInstance.PathIndie, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' IsWorking is assigned first because UpdateRestore reads it. Apply also needs a plan with
    ''' changes. A Nothing message leaves the status text as it is.
    ''' </summary>
    Private Sub SetWorking(value As Boolean, Optional message As String = Nothing)
        IsWorking = value
        BtnPreview.IsEnabled = Not value
        ComboPreset.IsEnabled = Not value
        BtnRefresh.IsEnabled = Not value
        ComboHistory.IsEnabled = Not value
        BtnApply.IsEnabled = Not value AndAlso CurrentPlan IsNot Nothing AndAlso CurrentPlan.Changes.Count > 0
        UpdateRestore()
        ProgressWork.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        If message IsNot Nothing Then LabStatus.Text = message
    End Sub

    Private Sub PresetChanged() Handles ComboPreset.SelectionChanged
        CurrentPlan = Nothing
        ' SelectionChanged can fire during XAML initialisation before PanChanges exists.
        If PanChanges Is Nothing Then Return
        PanChanges.Children.Clear()
        LabPreset.Text = "点击「预览改动」查看这个方案会调整什么。"
        BtnApply.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Each change becomes a two-column row, with the label (key as tooltip) on the left and
    ''' "before → after" on the right; an empty Before shows 未设置. Warnings follow as plain lines,
    ''' and a plan with no changes only reports that nothing needs applying.
    ''' </summary>
    Public Sub ShowPlan(plan As PerformancePresetPlan)
        CurrentPlan = plan
        PanChanges.Children.Clear()
        LabPreset.Text = plan.Name & " · " & If(plan.Changes.Count = 0, "当前设置已一致，无需应用。", $"将调整 {plan.Changes.Count} 项游戏选项。")
        For Each change In plan.Changes
            Dim row As New Grid With {.Margin = New Thickness(0, 5, 0, 5)}
            row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            row.Children.Add(New TextBlock With {.Text = change.Label, .TextWrapping = TextWrapping.Wrap, .ToolTip = change.Key})
            Dim after = New TextBlock With {
                .Text = $"{If(String.IsNullOrEmpty(change.Before), "未设置", change.Before)}  →  {change.After}",
                .TextWrapping = TextWrapping.Wrap,
                .Opacity = 0.8
            }
            Grid.SetColumn(after, 1)
            row.Children.Add(after)
            PanChanges.Children.Add(row)
        Next

        For Each warning In plan.Warnings
            PanChanges.Children.Add(New TextBlock With {.Text = warning, .TextWrapping = TextWrapping.Wrap, .Opacity = 0.7, .Margin = New Thickness(0, 8, 0, 0)})
        Next

        BtnApply.IsEnabled = Not IsWorking AndAlso plan.Changes.Count > 0
    End Sub
    ''' <summary>
    ''' Only receipts with Status "applied" can be undone; restored ones still appear in the
    ''' history, marked 已撤销, but leave the button disabled.
    ''' </summary>
    Private Sub UpdateRestore() Handles ComboHistory.SelectionChanged
        If BtnRestore Is Nothing Then Return
        Dim selected = TryCast(TryCast(ComboHistory.SelectedItem, ComboBoxItem)?.Tag, PerformancePresetReceipt)
        BtnRestore.IsEnabled = Not IsWorking AndAlso selected IsNot Nothing AndAlso selected.Status = "applied"
    End Sub

    ''' <summary>
    ''' Both combos get the same records, newest first, each carrying its record in Tag. The newest
    ''' becomes the candidate and the second newest the baseline, so a single record shows the
    ''' single-run view. Setting SelectedIndex already raises CompareSelected; the final call
    ''' rebuilds the panel even when no selection changes.
    ''' </summary>
    Public Sub ShowSessions(sessions As IEnumerable(Of PerformanceSessionRecord))
        ComboBaseline.Items.Clear()
        ComboCandidate.Items.Clear()
        Dim list = sessions.OrderByDescending(Function(x) x.StartedUtc).ToList()
        For Each item In list
            Dim text = $"{item.StartedUtc.ToLocalTime():MM-dd HH:mm:ss} · {If(String.IsNullOrEmpty(item.PlanName), "自定义选项", item.PlanName)} · {SessionStatus(item.Status)}"
            ComboBaseline.Items.Add(New ComboBoxItem With {.Content = text, .Tag = item})
            ComboCandidate.Items.Add(New ComboBoxItem With {.Content = text, .Tag = item})
        Next
        LabSessions.Text = If(list.Count = 0, "暂无运行记录。通过启动器运行一次游戏后，返回这里刷新。", $"共有 {list.Count} 次运行记录，选择两次运行查看数值变化。")
        If list.Count > 0 Then ComboCandidate.SelectedIndex = 0
        If list.Count > 1 Then ComboBaseline.SelectedIndex = 1
        CompareSelected()
    End Sub
    ''' <summary>
    ''' Any unknown or missing status falls back to 未完整采集.
    ''' </summary>
    Private Shared Function SessionStatus(status As String) As String
        Select Case status
            Case "completed" : Return "已结束"
            Case "crashed" : Return "异常退出"
            Case "cancelled" : Return "已取消"
            Case "collecting" : Return "采集中"
            Case Else : Return "未完整采集"
        End Select
    End Function

    ''' <summary>
    ''' Handles four cases: no candidate shows a hint, the same run on both sides is refused, no
    ''' baseline gives a single-run table, and otherwise a full comparison with warnings.
    ''' </summary>
    Private Sub CompareSelected() Handles ComboBaseline.SelectionChanged, ComboCandidate.SelectionChanged
        If PanComparison Is Nothing Then Return
        PanComparison.Children.Clear()
        Dim baseline = TryCast(TryCast(ComboBaseline.SelectedItem, ComboBoxItem)?.Tag, PerformanceSessionRecord)
        Dim candidate = TryCast(TryCast(ComboCandidate.SelectedItem, ComboBoxItem)?.Tag, PerformanceSessionRecord)
        If candidate Is Nothing Then
            LabComparison.Text = "选择一次运行查看采样；选择两次不同运行比较效果。"
            Return
        End If
        If baseline IsNot Nothing AndAlso baseline.Id = candidate.Id Then
            LabComparison.Text = "请选择两次不同的运行。"
            Return
        End If

        If baseline Is Nothing Then
            AddMetric("指标", "基准", "本次运行", "变化", True)
            ' Milliseconds divided by 1000 give seconds, and bytes divided by 1024×1024 give MiB,
            ' e.g. 536870912 bytes → 512.0 MiB. A Nothing baseline leaves base and delta as —.
            AddMeasurement("窗口启动耗时", Nothing, candidate.StartupMilliseconds, 1000.0, "秒")
            AddMeasurement("平均内存", Nothing, candidate.AverageWorkingSetBytes, 1024 * 1024, "MiB")
            AddMeasurement("采样峰值内存", Nothing, candidate.PeakWorkingSetBytes, 1024 * 1024, "MiB")
            ' CPU is already a percentage, so its absolute delta is labelled 百分点 rather than %.
            AddMeasurement("平均 CPU", Nothing, candidate.AverageCpuPercent, 1.0, "%", True)
            AddMetric("采样时长", "—", $"{candidate.SampledWallSeconds:0.0} 秒", "—")
            AddMetric("窗口后样本", "—", candidate.PostReadySampleCount.ToString(), "—")
            LabComparison.Text = "再次运行游戏后，选择基准记录即可比较。— 表示没有可用采样。" &
                If(candidate.Status <> "completed", vbCrLf & "本次记录为" & SessionStatus(candidate.Status) & "，数据仅供参考。", "") &
                If(String.IsNullOrEmpty(candidate.CollectionWarning), "", vbCrLf & "采集提示：" & candidate.CollectionWarning)
            Return
        End If

        AddMetric("指标", "基准", "对比", "变化", True)
        AddMeasurement("窗口启动耗时", baseline.StartupMilliseconds, candidate.StartupMilliseconds, 1000.0, "秒")
        AddMeasurement("平均内存", baseline.AverageWorkingSetBytes, candidate.AverageWorkingSetBytes, 1024 * 1024, "MiB")
        AddMeasurement("采样峰值内存", baseline.PeakWorkingSetBytes, candidate.PeakWorkingSetBytes, 1024 * 1024, "MiB")
        AddMeasurement("平均 CPU", baseline.AverageCpuPercent, candidate.AverageCpuPercent, 1.0, "%", True)
        AddMetric("采样时长", $"{baseline.SampledWallSeconds:0.0} 秒", $"{candidate.SampledWallSeconds:0.0} 秒", "—")
        AddMetric("窗口后样本", baseline.PostReadySampleCount.ToString(), candidate.PostReadySampleCount.ToString(), "—")

        Dim warnings As New List(Of String)
        If baseline.Status <> "completed" OrElse candidate.Status <> "completed" Then warnings.Add("含采集中、异常或未完整记录，仅供参考。")
        ' Flags either run having fewer than 6 samples after its window appeared.
        If baseline.PostReadySampleCount < 6 OrElse candidate.PostReadySampleCount < 6 Then warnings.Add("窗口后样本较少，建议各运行至少 30 秒再比较。")
        ' An empty baseline hash skips the check, so two runs with no hash are not reported as
        ' identical options.
        If Not String.IsNullOrEmpty(baseline.OptionsSha256) AndAlso baseline.OptionsSha256 = candidate.OptionsSha256 Then warnings.Add("两次启动时的游戏选项相同。")
        If baseline.LogicalProcessorCount <> candidate.LogicalProcessorCount Then warnings.Add("两次可用逻辑处理器数量不同，CPU 数值不宜直接比较。")
        If Not String.IsNullOrEmpty(baseline.CollectionWarning) Then warnings.Add("基准采集提示：" & baseline.CollectionWarning)
        If Not String.IsNullOrEmpty(candidate.CollectionWarning) Then warnings.Add("对比采集提示：" & candidate.CollectionWarning)
        ' Warns when the longer run exceeds twice the shorter one, with the shorter floored at 1
        ' s. For 10 s vs 25 s, 25 > 20 warns; for 0.3 s vs 1.5 s, 1.5 > 2.0 fails, so there is no
        ' warning.
        If Math.Max(baseline.SampledWallSeconds, candidate.SampledWallSeconds) > 2.0 * Math.Max(1.0, Math.Min(baseline.SampledWallSeconds, candidate.SampledWallSeconds)) Then warnings.Add("两次采样时长差异较大。")
        ' The sign note is always the last line.
        warnings.Add("变化为「对比 − 基准」；正负只表示数值变化。— 表示没有可用采样。")
        LabComparison.Text = String.Join(vbCrLf, warnings)
    End Sub
    ''' <summary>
    ''' Missing values print —. The relative change is added only when before is positive, which
    ''' avoids dividing by zero. Example: 2000 and 1500 ms with divisor 1000 give "2.0 秒", "1.5 秒",
    ''' "-0.5 秒 (-25.0%)".
    ''' </summary>
    Private Sub AddMeasurement(label As String, before As Double?, after As Double?, divisor As Double, unit As String, Optional percentage As Boolean = False)
        Dim beforeText = If(before.HasValue, (before.Value / divisor).ToString("0.0") & " " & unit, "—")
        Dim afterText = If(after.HasValue, (after.Value / divisor).ToString("0.0") & " " & unit, "—")
        Dim deltaText = "—"
        If before.HasValue AndAlso after.HasValue Then
            ' The three format sections handle positive, negative and zero, so zero prints without
            ' a sign.
            deltaText = ((after.Value - before.Value) / divisor).ToString("+0.0;-0.0;0.0") & " " & If(percentage, "百分点", unit)
            If before.Value > 0 Then deltaText &= " (" & ((after.Value - before.Value) / before.Value * 100.0).ToString("+0.0;-0.0;0.0") & "%)"
        End If
        AddMetric(label, beforeText, afterText, deltaText)
    End Sub
    Private Sub AddMetric(label As String, before As String, after As String, delta As String, Optional heading As Boolean = False)
        Dim row As New Grid With {.Margin = New Thickness(0, 5, 0, 5)}
        ' Star widths 1.2:1:1:1.6 give the delta column the most room for its percentage suffix.
        For Each width As Double In {1.2, 1.0, 1.0, 1.6}
            row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(width, GridUnitType.Star)})
        Next
        Dim values = {label, before, after, delta}
        For index = 0 To 3
            Dim text As New TextBlock With {
                .Text = values(index),
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 0, 8, 0),
                .FontWeight = If(heading, FontWeights.SemiBold, FontWeights.Normal),
                .Opacity = If(heading, 1, 0.85)
            }
            Grid.SetColumn(text, index)
            row.Children.Add(text)
        Next
        PanComparison.Children.Add(row)
    End Sub

    Private Sub RefreshClicked() Handles BtnRefresh.Click
        Refresh()
    End Sub
    Private Sub SnapshotsClicked() Handles BtnSnapshots.Click
        ' Navigates only when the page still matches the selected instance.
        If Not IsCurrent() Then Return
        FrmInstanceLeft.PageChange(FormMain.PageSubType.InstanceSnapshots)
    End Sub

    ''' <summary>
    ''' Clears every per-instance view before awaiting, so old data never shows under a new name.
    ''' The three reads run in one Task.Run using the captured root, not the field.
    ''' </summary>
    Public Async Sub Refresh() Implements IRefreshable.Refresh
        Dim instance = PageInstanceLeft.Instance
        If IsWorking OrElse instance Is Nothing Then Return
        Dim myGeneration = 0
        Dim root As String = Nothing
        Generation += 1
        myGeneration = Generation
        CurrentInstance = instance
        CurrentRoot = instance.PathIndie
        root = CurrentRoot
        LabInstance.Text = instance.Name
        LabInstance.ToolTip = root
        CurrentPlan = Nothing
        PanChanges.Children.Clear()
        LabPreset.Text = "点击「预览改动」查看这个方案会调整什么。"
        ComboHistory.Items.Clear()
        ComboBaseline.Items.Clear()
        ComboCandidate.Items.Clear()
        LabActive.Text = "正在读取方案记录…"
        LabSessions.Text = "正在读取运行记录…"
        SetWorking(True, "正在读取记录…")
        Try
            Dim data = Await Task.Run(Function() Tuple.Create(ModPerformancePresets.PerformancePresetHistory(root), ModPerformancePresets.PerformancePresetActive(root), ModPerformanceMetrics.PerformanceSessionList(root)))
            ' Drops the results if another Refresh or Unload moved Generation, or if the instance
            ' changed during the read.
            If myGeneration <> Generation OrElse Not IsCurrent() Then Return
            LabActive.Text = If(data.Item2 Is Nothing, "当前选项：自定义或尚未应用方案。", "当前选项匹配：" & data.Item2?.PresetName)
            For Each item In data.Item1.OrderByDescending(Function(x) x.AppliedUtc)
                ComboHistory.Items.Add(New ComboBoxItem With {.Content = $"{item.AppliedUtc.ToLocalTime():MM-dd HH:mm:ss} · {item.PresetName}{If(item.Status = "restored", "（已撤销）", "")}", .Tag = item})
            Next
            If ComboHistory.Items.Count > 0 Then ComboHistory.SelectedIndex = 0
            ShowSessions(data.Item3)
            LabStatus.Text = "记录已更新。"
        Catch ex As Exception
            ' Stale runs do not overwrite the status text, but the error is logged either way.
            If myGeneration = Generation Then LabStatus.Text = "读取失败：" & ex.Message
            Logger.Error(ex, "读取性能记录失败", LogBehavior.AlertThenFeedback)
        Finally
            ' SetWorking(False) must come first because Refresh returns early while IsWorking is
            ' set. A Refresh requested during the read was ignored, so if the page is still loaded
            ' and stale, it reloads here for the now-selected instance.
            SetWorking(False)
            If IsLoaded AndAlso (myGeneration <> Generation OrElse Not IsCurrent()) Then Refresh()
        End Try
    End Sub
    Private Async Sub PreviewClicked() Handles BtnPreview.Click
        If IsWorking OrElse Not IsCurrent() Then Return
        ' Instance, root, generation and preset id (Tag of the selected preset item) are captured
        ' before the await, so later UI changes cannot affect this preview.
        Dim instance = CurrentInstance, root = CurrentRoot, myGeneration = Generation, presetId = CStr(CType(ComboPreset.SelectedItem, ComboBoxItem).Tag)
        CurrentPlan = Nothing
        PanChanges.Children.Clear()
        SetWorking(True, "正在生成改动预览…")
        Try
            Dim plan = Await Task.Run(Function() ModPerformancePresets.PerformancePresetPreview(root, instance.Version.VanillaName, presetId))
            If myGeneration <> Generation OrElse Not IsCurrent() Then Return
            ShowPlan(plan)
            LabStatus.Text = "预览不会写入设置。"
        Catch ex As Exception
            If myGeneration = Generation Then LabStatus.Text = "无法预览：" & ex.Message
            Logger.Error(ex, "预览性能方案失败", LogBehavior.AlertThenFeedback)
        Finally
            SetWorking(False)
            If IsLoaded AndAlso (myGeneration <> Generation OrElse Not IsCurrent()) Then Refresh()
        End Try
    End Sub

    Private Async Sub ApplyClicked() Handles BtnApply.Click
        If IsWorking OrElse Not IsCurrent() OrElse CurrentPlan Is Nothing OrElse CurrentPlan.Changes.Count = 0 Then Return
        Dim plan = CurrentPlan
        SetWorking(True, "正在创建快照并应用方案，请保持游戏关闭…")
        Try
            ' The captured plan is written as it is; the closing Refresh reloads history and the
            ' active preset whatever the outcome.
            Await Task.Run(Function() ModPerformancePresets.PerformancePresetApply(plan))
            Hint("性能方案已应用，原有设置已备份。", HintType.Green, True)
        Catch ex As Exception
            Logger.Error(ex, "应用性能方案失败", LogBehavior.AlertThenFeedback)
            MyMsgBox("未能应用方案：" & vbCrLf & ex.Message, "性能方案", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
        Finally
            ' Clearing the plan makes a second apply require a fresh preview; SetWorking(False)
            ' has to come before Refresh, or Refresh would return immediately.
            CurrentPlan = Nothing
            SetWorking(False)
            Refresh()
        End Try
    End Sub
    Private Async Sub RestoreClicked() Handles BtnRestore.Click
        If IsWorking OrElse Not IsCurrent() Then Return
        Dim selected = TryCast(TryCast(ComboHistory.SelectedItem, ComboBoxItem)?.Tag, PerformancePresetReceipt)
        If selected Is Nothing Then Return
        Dim root = CurrentRoot, instance = CurrentInstance, myGeneration = Generation
        ' The page can change while the dialog is open, so the state is checked again afterwards;
        ' the restore goes ahead only if the dialog returns 1 and nothing has moved.
        If MyMsgBox("将恢复「" & selected.PresetName & "」调整前的游戏选项。撤销前会自动创建快照；请先关闭游戏。", "撤销性能方案", "撤销调整", "取消", "", False, True, False, Nothing, Nothing, Nothing) <> 1 OrElse IsWorking OrElse myGeneration <> Generation OrElse CurrentInstance IsNot instance OrElse CurrentRoot <> root OrElse Not IsCurrent() Then Return
        SetWorking(True, "正在备份并恢复游戏选项…")
        Try
            ' Identifies the restore by the receipt Id captured from the selected history item.
            Await Task.Run(Function() ModPerformancePresets.PerformancePresetRestore(root, selected.Id))
            Hint("游戏选项已恢复。", HintType.Green, True)
        Catch ex As Exception
            Logger.Error(ex, "撤销性能方案失败", LogBehavior.AlertThenFeedback)
            MyMsgBox("未能撤销调整：" & vbCrLf & ex.Message, "性能方案", "确定", "", "", False, True, False, Nothing, Nothing, Nothing)
        Finally
            SetWorking(False)
            Refresh()
        End Try
    End Sub
End Class
