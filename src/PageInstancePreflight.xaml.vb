''' <summary>
''' Shows a preflight report for the instance selected in PageInstanceLeft. On load it reuses a
''' report cached by ModPreflight for that instance's PathIndie, and otherwise runs the check on a
''' background task. Refresh bumps a generation counter and replaces the shared cancellation source,
''' so only the newest run may update labels or re-enable controls. Unloading the page cancels any
''' run in flight. ShowReport renders the findings, sorted by severity, and enables copying the
''' report as text.
''' </summary>
Public Class PageInstancePreflight
    Implements IRefreshable

    Private CurrentReport As InstancePreflightReport
    Private CheckCancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Incremented by each Refresh; a run keeps its own copy and treats itself as stale once the
    ''' two differ.
    ''' </summary>
    Private Generation As Integer

    Private Sub PageLoaded() Handles Me.Loaded
        Dim target = PageInstanceLeft.Instance
        If target Is Nothing Then Exit Sub
        ' A cached report is shown as is, so no check runs until the user asks for one.
        Dim cached = ModPreflight.GetInstancePreflightReport(target.PathIndie)
        If cached IsNot Nothing Then
            ShowReport(cached)
            Exit Sub
        End If
        Refresh()
    End Sub

    Private Sub PageUnloaded() Handles Me.Unloaded
        CheckCancellation?.Cancel()
    End Sub

    Public Sub ShowReport(report As InstancePreflightReport)
        CurrentReport = report
        LabInstance.Text = report.InstanceName
        ' Severities are matched as exact strings, so findings of any other severity count toward
        ' neither total, and the page reads as passed when only such findings exist.
        Dim errorCount = report.Findings.Where(Function(f) f.Severity = "error").Count
        Dim warningCount = report.Findings.Where(Function(f) f.Severity = "warning").Count
        LabSummary.Text = If(errorCount = 0 AndAlso warningCount = 0, "体检通过，未发现声明层面的阻断问题。", $"{errorCount} 项需要处理 · {warningCount} 项建议检查") & "  ·  " & report.CheckedUtc.ToLocalTime.ToString("HH:mm:ss")
        PanResults.Children.Clear()
        ' Ranks are error 0, warning 1, anything else 2; OrderBy is stable, so findings keep their
        ' original order within a rank.
        For Each finding In report.Findings.OrderBy(Function(f) If(f.Severity = "error", 0, If(f.Severity = "warning", 1, 2)))
            Dim panel As New StackPanel With {.Margin = New Thickness(0, 0, 0, 16)}
            panel.Children.Add(New TextBlock With {.Text = ModPreflight.PreflightSeverityName(finding.Severity), .FontWeight = FontWeights.SemiBold, .Opacity = If(finding.Severity = "info", 0.65, 1)})
            panel.Children.Add(New TextBlock With {.Text = finding.Message, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 5, 0, 0), .Opacity = 0.85})
            PanResults.Children.Add(panel)
        Next
        BtnCopy.IsEnabled = True
    End Sub

    Private Sub CheckClicked() Handles BtnCheck.Click
        Refresh()
    End Sub

    Private Sub ModsClicked() Handles BtnMods.Click
        If PageInstanceLeft.Instance IsNot Nothing Then FrmInstanceLeft.PageChange(If(PageInstanceLeft.Instance.Modable, FormMain.PageSubType.InstanceMod, FormMain.PageSubType.InstanceResourcePack))
    End Sub

    Private Sub SetupClicked() Handles BtnSetup.Click
        FrmInstanceLeft.PageChange(FormMain.PageSubType.SetupLink)
    End Sub

    Private Sub CopyClicked() Handles BtnCopy.Click
        ' CurrentReport stays Nothing until ShowReport has run once.
        If CurrentReport Is Nothing Then Exit Sub
        ClipboardSet(ModPreflight.PreflightReportText(CurrentReport), False)
    End Sub

    Public Async Sub Refresh() Implements IRefreshable.Refresh
        Dim target = PageInstanceLeft.Instance
        If target Is Nothing Then Exit Sub
        Generation += 1
        Dim currentGeneration = Generation
        ' Cancels the previous run before its source is replaced, so the old task sees the
        ' cancellation.
        CheckCancellation?.Cancel()
        Dim cancellation As New Threading.CancellationTokenSource
        CheckCancellation = cancellation
        LabInstance.Text = target.Name
        LabSummary.Text = "正在读取模组声明并检查资源…"
        PanResults.Children.Clear()
        BtnCheck.IsEnabled = False
        BtnCopy.IsEnabled = False
        ProgressCheck.Visibility = Visibility.Visible
        Try
            Dim report = Await Task.Run(Function() ModPreflight.RunInstancePreflight(target, cancellation.Token))
            ' The result is dropped if a newer Refresh started or the selected instance changed
            ' during the check.
            If currentGeneration <> Generation OrElse PageInstanceLeft.Instance IsNot target Then Exit Sub
            ShowReport(report)
        Catch ex As OperationCanceledException
            If currentGeneration = Generation Then LabSummary.Text = "检查已取消。"
        Catch ex As Exception
            If currentGeneration = Generation Then LabSummary.Text = "体检失败：" & ex.Message
            ' Errors are logged even from a stale run; only the label update is limited to the
            ' current run.
            MeloongCore.Logger.Error(ex, "启动体检失败", MeloongCore.LogBehavior.AlertThenFeedback)
        Finally
            If currentGeneration = Generation Then
                BtnCheck.IsEnabled = True
                ProgressCheck.Visibility = Visibility.Collapsed
            End If
            ' Each run disposes its own source, but clears the shared field only when no newer run
            ' has replaced it.
            cancellation.Dispose()
            If CheckCancellation Is cancellation Then CheckCancellation = Nothing
        End Try
    End Sub
End Class
