' Hosts a window that waits briefly after the game crashes, reads the latest log lines, sends them
' to RainbowAi.AnalyzeCrashAsync and then shows the cause, evidence and manual steps it returns.
' Progress arrives through two callbacks that post to the dispatcher and append cards to a
' scrolling process log. From the result view the user can open the local crash report, re-check
' or run the proposed fix actions after a confirmation dialog, or request a patch source draft.
' IsWorking, IsApplyingFix, IsShowingLegacyReport and a non-null PatchCancelSource keep these
' operations from overlapping, and each operation recomputes button states in its Finally block.
' Once the window has closed, IsClosed makes late continuations return without touching controls.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports MeloongCore.Extensions

Partial Public Class FormAiCrash
    ''' <summary>
    ''' May be Nothing; the fix button is then disabled, and both the refresh and patch paths return
    ''' early.
    ''' </summary>
    Private ReadOnly TargetVersion As McInstance
    ''' <summary>
    ''' Invoked once, after the two-second wait in the Loaded handler; the constructor substitutes
    ''' an empty list when none is given.
    ''' </summary>
    Private ReadOnly LatestLogProvider As Func(Of IList(Of String))
    ''' <summary>
    ''' Checked before fixing and passed into the fix run; the constructor defaults it to a function
    ''' returning False, so without a provider the pre-fix check always blocks.
    ''' </summary>
    Private ReadOnly TargetProcessExitedProvider As Func(Of Boolean)
    ''' <summary>
    ''' Covers the initial wait and analysis; it is cancelled only from the Closed handler.
    ''' </summary>
    Private ReadOnly CancelSource As New CancellationTokenSource
    ''' <summary>
    ''' Holds the token of the running fix; the Close button and the Closing handler cancel it while
    ''' IsApplyingFix is True.
    ''' </summary>
    Private RepairCancelSource As CancellationTokenSource
    ''' <summary>
    ''' Shared by patch-draft generation and the repair-candidate refresh; a non-null value means
    ''' one of them is running and blocks the fix, patch and refresh entry points.
    ''' </summary>
    Private PatchCancelSource As CancellationTokenSource
    ''' <summary>
    ''' Suffix that makes this window's animation names distinct, so AniStop in the Closed handler
    ''' stops only this window's enter and result animations.
    ''' </summary>
    Private ReadOnly FormUuid As Integer = ModBase.GetUuid()
    ''' <summary>
    ''' Replaced when a refresh returns new repair candidates; the report, fix and patch handlers
    ''' return early while it is Nothing.
    ''' </summary>
    Private AnalyzeResult As DeepSeekCrashResult
    ''' <summary>
    ''' Makes the Loaded handler start the analysis only once, even if Loaded is raised again.
    ''' </summary>
    Private IsStarted As Boolean = False
    ''' <summary>
    ''' Set first in the Closed handler; queued dispatcher callbacks and awaited continuations check
    ''' it before writing to controls.
    ''' </summary>
    Private IsClosed As Boolean = False
    ''' <summary>
    ''' True during the initial analysis, a refresh and a fix; the report, fix and patch handlers
    ''' refuse to start while it is set.
    ''' </summary>
    Private IsWorking As Boolean = False
    ''' <summary>
    ''' Distinguishes a running fix from other work for the Close button and the Closing handler.
    ''' </summary>
    Private IsApplyingFix As Boolean = False
    ''' <summary>
    ''' Stops the local report from being opened again while its Output call is still in progress.
    ''' </summary>
    Private IsShowingLegacyReport As Boolean = False
    ''' <summary>
    ''' Last text appended to the process log, used to drop an entry identical to the one just
    ''' before it.
    ''' </summary>
    Private LastProcessMessage As String = Nothing
    ''' <summary>
    ''' Guards LastReasoningUiAt, which reasoning callbacks read and write.
    ''' </summary>
    Private ReadOnly ReasoningUiLock As New Object()
    ''' <summary>
    ''' Counts every non-blank reasoning chunk, whether posted or not, and is updated with
    ''' Interlocked.
    ''' </summary>
    Private ReasoningChunkCount As Integer = 0
    ''' <summary>
    ''' Starts at Date.MinValue so the first chunk always passes the 650 ms check.
    ''' </summary>
    Private LastReasoningUiAt As Date = Date.MinValue
    '推理流后台回调，节流到每 0.65 秒最多向 UI 输出一条，
    '避免小段 reasoning 直接刷满动画队列。
    Private Sub QueueReasoning(ByVal Message As String)
        ' Blank chunks and chunks after closing are dropped before counting, so the displayed
        ' number only counts chunks received while open.
        If String.IsNullOrWhiteSpace(Message) OrElse IsClosed Then Return
        ' Example: chunks arriving at 0, 300 and 700 ms get numbers 1, 2 and 3; only the first and
        ' third pass the 650 ms gate, so the log shows counts 1 and then 3.
        Dim MessageNumber = Interlocked.Increment(ReasoningChunkCount)
        Dim ShouldPost As Boolean
        SyncLock ReasoningUiLock
            ' Check and update happen under one lock, so two callbacks cannot both pass for the
            ' same time window.
            ShouldPost = (Date.UtcNow - LastReasoningUiAt).TotalMilliseconds >= 650
            If ShouldPost Then LastReasoningUiAt = Date.UtcNow
        End SyncLock
        If ShouldPost Then
            ' BeginInvoke queues the entry without blocking the caller; IsClosed is checked again
            ' because the window may close before the queued call runs.
            Dispatcher.BeginInvoke(New Action(Sub()
                                                   If IsClosed Then Return
                                                   AppendProcessEntry($"彩虹之城 AI 正在核对日志线索（已处理 {MessageNumber} 个分析片段）……", False)
                                               End Sub))
        End If
    End Sub
    ''' <summary>
    ''' Nothing providers are replaced with defaults so later code can invoke the fields directly.
    ''' </summary>
    Public Sub New(ByVal Version As McInstance, ByVal LogProvider As Func(Of IList(Of String)), ByVal ProcessExitedProvider As Func(Of Boolean))
        InitializeComponent()
        TargetVersion = Version
        LatestLogProvider = If(LogProvider, Function() New List(Of String))
        TargetProcessExitedProvider = If(ProcessExitedProvider, Function() False)
    End Sub

    ''' <summary>
    ''' Status callback for the analysis; each message updates both status labels and becomes a
    ''' highlighted log entry, posted through the dispatcher so the calling thread does not matter.
    ''' </summary>
    Private Sub QueueStatus(ByVal Message As String)
        If String.IsNullOrWhiteSpace(Message) OrElse IsClosed Then Return
        Dispatcher.BeginInvoke(New Action(Sub()
                                              If IsClosed Then Return
                                              SetStatus(Message)
                                              AppendProcessEntry(Message, True)
                                          End Sub))
    End Sub

    ''' <summary>
    ''' Writes the trimmed text to both the status label and the loading control; blank input leaves
    ''' both unchanged.
    ''' </summary>
    Private Sub SetStatus(ByVal Message As String)
        If String.IsNullOrWhiteSpace(Message) Then Return
        LabStatus.Text = Message.Trim()
        LoadingMain.Text = Message.Trim()
    End Sub

    Private Sub AppendProcessEntry(ByVal Message As String, ByVal IsStatus As Boolean)
        If String.IsNullOrWhiteSpace(Message) Then Return
        Message = Message.Trim()
        ' Only the immediately previous message is compared, ordinally after trimming, so the same
        ' text can appear again once another entry has been logged in between.
        If String.Equals(LastProcessMessage, Message, StringComparison.Ordinal) Then Return
        LastProcessMessage = Message
        ' Hides the empty-state label as soon as any entry exists.
        LabProcessEmpty.Visibility = Visibility.Collapsed

        ' Each entry starts transparent and 6 units lower; the animation or the fallback below
        ' brings it to full opacity and zero offset.
        Dim EntryPanel As New Border With {
            .Margin = New Thickness(0, 0, 5, 10),
            .Padding = New Thickness(12, 10, 12, 10),
            .CornerRadius = New CornerRadius(7),
            .BorderThickness = New Thickness(1),
            .Background = New SolidColorBrush(Color.FromRgb(25, 28, 34)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(43, 48, 57)),
            .Opacity = 0,
            .RenderTransform = New TranslateTransform(0, 6)
        }
        Dim EntryContent As New Grid
        ' Three columns: 9 units for the dot, 10 as a gap, and the remaining width for the text.
        EntryContent.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(9)})
        EntryContent.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(10)})
        EntryContent.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' Status entries get the violet dot and reasoning entries the grey one.
        Dim EntryDot As New Ellipse With {
            .Width = 7,
            .Height = 7,
            .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 5, 0, 0),
            .Fill = New SolidColorBrush(If(IsStatus, Color.FromRgb(165, 155, 250), Color.FromRgb(155, 164, 180)))
        }
        Grid.SetColumn(EntryDot, 0)
        EntryContent.Children.Add(EntryDot)

        Dim EntryText As New StackPanel
        Grid.SetColumn(EntryText, 2)
        EntryText.Children.Add(New TextBlock With {
                               .Text = Message,
                               .Foreground = New SolidColorBrush(Color.FromRgb(235, 237, 243)),
                               .FontSize = 12.5,
                               .TextWrapping = TextWrapping.Wrap,
                               .TextTrimming = TextTrimming.None,
                               .LineHeight = 18
                           })
        ' The timestamp is local time when the entry is appended, not when the message was
        ' produced.
        EntryText.Children.Add(New TextBlock With {
                               .Text = Date.Now.ToString("HH:mm:ss"),
                               .Foreground = New SolidColorBrush(Color.FromRgb(155, 164, 180)),
                               .FontSize = 10.5,
                               .Margin = New Thickness(0, 5, 0, 0)
                           })
        EntryContent.Children.Add(EntryText)
        EntryPanel.Child = EntryContent
        PanReasoning.Children.Add(EntryPanel)
        ' Caps the panel at 151 children by removing the child at index 1, so the oldest entry
        ' goes while the first child stays in place.
        If PanReasoning.Children.Count > 151 Then PanReasoning.Children.RemoveAt(1)
        If SystemParameters.ClientAreaAnimation Then
            ' Each name includes a fresh GetUuid, so entry animations that run at the same time do
            ' not share a name.
            AniStart({
                AaOpacity(EntryPanel, 1, 160, , New AniEaseOutFluent(AniEasePower.Weak)),
                AaTranslateY(EntryPanel, -6, 200, , New AniEaseOutFluent(AniEasePower.Weak))
            }, $"FormAiCrash Process {FormUuid}/{GetUuid()}", False)
        Else
            ' Without client-area animation the entry jumps straight to the state the animation
            ' would reach.
            EntryPanel.Opacity = 1
            CType(EntryPanel.RenderTransform, TranslateTransform).Y = 0
        End If
        ' Scrolling at Background priority runs after the new entry has been laid out, so the end
        ' includes it.
        Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub() PanReasoningScroll.ScrollToEnd()))
    End Sub

    ''' <summary>
    ''' Renders a full or fallback analysis and decides which actions to offer; it also runs again
    ''' after a repair refresh returns new candidates.
    ''' </summary>
    Private Sub ShowAnalysisResult(ByVal Result As DeepSeekCrashResult)
        IsWorking = False
        LoadingMain.State.LoadingState = MyLoading.MyLoadingState.Stop
        LabResultTitle.Text = FirstNonEmpty(Result.Title, "崩溃分析完成")
        LabSummary.Text = FirstNonEmpty(Result.Summary, "已完成对本次崩溃日志的分析。")
        LabCause.Text = FirstNonEmpty(Result.Cause, "暂时无法确定唯一原因，请结合关键证据继续排查。")
        ' The confidence line also shows whether the AI or the local fallback produced the result,
        ' based on UsedAi.
        LabConfidence.Text = "分析置信度：" & FormatConfidence(Result.Confidence) & If(Result.UsedAi, "  ·  彩虹之城 AI", "  ·  本地分析降级结果")
        PopulateList(PanEvidence, Result.Evidence, "未提取到足够的关键证据。")
        PopulateList(PanManual, Result.ManualSteps, "暂无额外的手动处理建议。", True)
        If String.IsNullOrWhiteSpace(Result.ApiError) Then
            PanApiWarning.Visibility = Visibility.Collapsed
        Else
            PanApiWarning.Visibility = Visibility.Visible
            LabApiWarning.Text = "AI 服务提示：" & Result.ApiError.Trim()
        End If
        ' Fix actions set the Fix and Close button texts; with none, the Fix button becomes a
        ' re-check that calls RefreshAutomaticRepairsAsync.
        Dim HasFixActions = Result.FixActions IsNot Nothing AndAlso Result.FixActions.Count > 0
        ' A patch draft needs repair context and is withheld whenever missing-dependency evidence
        ' exists; the tooltip then tells the user to add the dependency first.
        Dim CanOfferPatch = Not String.IsNullOrWhiteSpace(Result.RepairContext) AndAlso Not Result.HasMissingDependencyEvidence
        BtnReport.Visibility = If(Result.LocalAnalyzer Is Nothing, Visibility.Collapsed, Visibility.Visible)
        BtnReport.IsEnabled = Result.LocalAnalyzer IsNot Nothing
        BtnFix.Visibility = Visibility.Visible
        BtnFix.Text = If(HasFixActions, "查看并执行自动修复", "重新检查自动修复")
        ' Fix stays visible but needs a target version, because both the refresh and fix paths use
        ' it.
        BtnFix.IsEnabled = TargetVersion IsNot Nothing
        BtnPatch.Visibility = Visibility.Visible
        BtnPatch.IsEnabled = CanOfferPatch
        BtnPatch.ToolTip = If(Result.HasMissingDependencyEvidence, "请先补齐缺失前置；补丁不能代替必需的模组。", "根据本次诊断生成待审查的补丁源码")
        BtnClose.IsEnabled = True
        BtnClose.Text = If(HasFixActions, "暂不修复 / 关闭", "关闭")
        LabStatus.Text = If(HasFixActions, "分析完成：优先补全依赖与修复文件，请确认修复清单。", If(Result.UsedAi, "分析完成，请按建议检查依赖与兼容性。", "已显示本地分析结果，请按建议检查依赖与兼容性。"))
        ' With no fix actions the warning panel is shown even without an API error and gets
        ' guidance text; when an API error exists, its text comes first and the guidance follows
        ' on a new line.
        If Not HasFixActions Then
            PanApiWarning.Visibility = Visibility.Visible
            LabApiWarning.Text = If(String.IsNullOrWhiteSpace(Result.ApiError),
                                    "尚未找到可执行的自动修复方案。可重新检查官方依赖文件，或按上方建议处理。" & If(Result.HasMissingDependencyEvidence, " 当前缺少必需前置，请先补齐依赖。", " 对于 Mod 冲突或缺陷，也可以尝试生成补丁源码草稿。"),
                                    Result.ApiError.Trim() & vbCrLf & "尚未找到可执行的自动修复方案；可重新检查依赖文件，或按上方建议处理。")
        End If
        AppendProcessEntry("分析完成：已生成精简原因、关键证据和处理建议。", True)
        SwitchToResult()
    End Sub

    ''' <summary>
    ''' Error view for a failed, cancelled or empty analysis; the Fix and Report buttons are hidden
    ''' and the cause text states that no game files were changed.
    ''' </summary>
    Private Sub ShowAnalysisFailure(ByVal Title As String, ByVal Detail As String)
        IsWorking = False
        LoadingMain.State.LoadingState = MyLoading.MyLoadingState.Error
        LabResultTitle.Text = Title
        LabSummary.Text = FirstNonEmpty(Detail, "请稍后重试。")
        LabCause.Text = "本次 AI 分析未完成，未对游戏文件进行任何修改。"
        LabConfidence.Text = "分析置信度：不可用"
        PopulateList(PanEvidence, Nothing, "没有可用的 AI 分析证据。")
        ' The detail also becomes the single numbered manual step; the empty text is blank because
        ' this list always has one item.
        PopulateList(PanManual, New List(Of String) From {FirstNonEmpty(Detail, "请稍后重试。")}, "", True)
        PanApiWarning.Visibility = Visibility.Collapsed
        BtnReport.Visibility = Visibility.Collapsed
        BtnFix.Visibility = Visibility.Collapsed
        BtnClose.IsEnabled = True
        BtnClose.Text = "关闭"
        LabStatus.Text = Title
        AppendProcessEntry(Title, True)
        SwitchToResult()
    End Sub

    ''' <summary>
    ''' Without animation the swap is instant; otherwise the analyzing panel fades by its own
    ''' current opacity to zero and is collapsed while the result panel fades in, all under one
    ''' per-window name.
    ''' </summary>
    Private Sub SwitchToResult()
        PanResult.Visibility = Visibility.Visible
        If Not SystemParameters.ClientAreaAnimation Then
            PanAnalyzing.Visibility = Visibility.Collapsed
            PanResult.Opacity = 1
            Return
        End If
        ' The result panel is made visible but transparent first, so it can fade in.
        PanResult.Opacity = 0
        AniStart({
            AaOpacity(PanAnalyzing, -PanAnalyzing.Opacity, 90),
            AaCode(Sub() PanAnalyzing.Visibility = Visibility.Collapsed, 90),
            AaOpacity(PanResult, 1, 150, 70, New AniEaseOutFluent(AniEasePower.Weak))
        }, $"FormAiCrash Result {FormUuid}", True)
    End Sub

    ''' <summary>
    ''' Rebuilds the panel from scratch on each call, so a refresh replaces earlier rows instead of
    ''' adding to them.
    ''' </summary>
    Private Sub PopulateList(ByVal Panel As StackPanel, ByVal Items As IEnumerable(Of String), ByVal EmptyText As String, Optional ByVal Numbered As Boolean = False)
        Panel.Children.Clear()
        Dim DisplayItems As New List(Of String)
        ' Blank items are dropped and the rest trimmed; if nothing is left, the single row shows
        ' EmptyText.
        If Items IsNot Nothing Then DisplayItems.AddRange(Items.Where(Function(Item) Not String.IsNullOrWhiteSpace(Item)).Select(Function(Item) Item.Trim()))
        If Not DisplayItems.Any() Then DisplayItems.Add(EmptyText)
        For Index = 0 To DisplayItems.Count - 1
            ' Every row except the last gets an 8-unit bottom gap.
            Dim Row As New Grid With {.Margin = New Thickness(0, 0, 0, If(Index = DisplayItems.Count - 1, 0, 8))}
            Row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(24)})
            Row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            Dim Marker As New Border With {.Width = 18, .Height = 18, .CornerRadius = New CornerRadius(9), .HorizontalAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(0, 1, 0, 0), .Background = New SolidColorBrush(Color.FromRgb(42, 39, 61))}
            ' Numbered lists show 1-based indices at size 10; other lists show a bullet at size
            ' 15.
            Marker.Child = New TextBlock With {.Text = If(Numbered, (Index + 1).ToString(), "·"), .Foreground = New SolidColorBrush(Color.FromRgb(165, 155, 250)), .FontSize = If(Numbered, 10, 15), .TextAlignment = TextAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .TextTrimming = TextTrimming.None}
            Grid.SetColumn(Marker, 0)
            Row.Children.Add(Marker)
            Dim Text As New TextBlock With {.Text = DisplayItems(Index), .Foreground = New SolidColorBrush(Color.FromRgb(235, 237, 243)), .FontSize = 13, .TextWrapping = TextWrapping.Wrap, .TextTrimming = TextTrimming.None, .LineHeight = 19}
            Grid.SetColumn(Text, 1)
            Row.Children.Add(Text)
            Panel.Children.Add(Row)
        Next
    End Sub

    ''' <summary>
    ''' A throwing provider counts as not exited, which keeps the fix path blocked.
    ''' </summary>
    Private Function HasTargetProcessExited() As Boolean
        Try
            Return TargetProcessExitedProvider IsNot Nothing AndAlso TargetProcessExitedProvider()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a readable list of the proposed actions and asks the user to allow them; returns True
    ''' only when the dialog returns 1.
    ''' </summary>
    Private Function ConfirmAutomaticFix(ByVal Actions As IEnumerable(Of AiProposedAction)) As Boolean
        ' Nothing entries are removed before the count limits and the listing.
        Dim VerifiedActions = If(Actions, Enumerable.Empty(Of AiProposedAction)()).
                              Where(Function(Item) Item IsNot Nothing).ToList()
        If Not VerifiedActions.Any() Then Return False
        ' AndAlso binds tighter than OrElse: more than 128 actions, or more than 5 when any is not
        ' add_missing_mod, returns False with no dialog. Example: six add_missing_mod actions
        ' pass, six with one disable_mod fail, and 129 of any kind fail.
        If VerifiedActions.Count > 128 OrElse VerifiedActions.Count > 5 AndAlso VerifiedActions.Any(Function(Item) Item.ActionType <> "add_missing_mod") Then
            Return False
        End If
        ' Targets are cut to 160 characters keeping both ends, reasons to 220 keeping the start;
        ' an empty reason leaves out its line.
        Dim ActionList = String.Join(vbCrLf, VerifiedActions.Select(Function(Item)
                                                                        Dim Action = GetLocalActionName(Item.ActionType)
                                                                        Dim Target = SanitizePreviewText(Item.Target, 160, "未提供目标", True)
                                                                        Dim Reason = SanitizePreviewText(Item.Reason, 220, "", False)
                                                                        Dim Line = $"• {Action}：{Target}"
                                                                        If Reason <> "" Then Line &= vbCrLf & "  原因：" & Reason
                                                                        Return Line
                                                                    End Function))
        ' Records whether the main window was hidden or minimized, so the Finally block can put it
        ' back after the dialog.
        Dim ShouldShowLauncher = ModMain.FrmMain IsNot Nothing AndAlso ModMain.FrmMain.Hidden
        Dim PreviousWindowState = If(ModMain.FrmMain Is Nothing, WindowState.Normal, ModMain.FrmMain.WindowState)
        Try
            Topmost = False
            ' This form is hidden and the main window brought forward, so the message box appears
            ' with the main window in front.
            Hide()
            If ModMain.FrmMain IsNot Nothing Then ModMain.FrmMain.ShowWindowToTop()
            Return ModMain.MyMsgBox($"建议按以下 {VerifiedActions.Count} 项清单执行修复：{vbCrLf}{vbCrLf}{ActionList}{vbCrLf}{vbCrLf}" &
                                   "优先补全缺失的 Mod：仅从 CurseForge 官方元数据指定的地址下载，校验大小与哈希后添加，不覆盖已有 Mod。补全由本机核验，无需等待 AI 再次回答。" & vbCrLf &
                                   "其他操作会再次交由 AI 核验，只能选择以上清单中的项目；停用或重置会保留备份。所有操作均记录恢复清单。是否允许继续？",
                                   "确认自动修复", "允许修复", "取消", "", True, True, True, Nothing, Nothing, Nothing) = 1
        Finally
            ' Restores the main window's hidden or minimized state; a main window that was shown
            ' normally stays in front.
            If ModMain.FrmMain IsNot Nothing Then
                If ShouldShowLauncher Then
                    ModMain.FrmMain.Hidden = True
                ElseIf PreviousWindowState = WindowState.Minimized Then
                    ModMain.FrmMain.WindowState = WindowState.Minimized
                End If
            End If
            ' Unless it was closed meanwhile, the form comes back maximized and topmost, whatever
            ' its state was before.
            If Not IsClosed Then
                Show()
                WindowState = WindowState.Maximized
                Topmost = True
                Activate()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Matching is case-insensitive after trimming; unknown or Nothing types still get a label, so
    ''' they still appear in the confirmation list.
    ''' </summary>
    Private Shared Function GetLocalActionName(ByVal ActionType As String) As String
        Select Case (If(ActionType, "")).Trim().ToLowerInvariant
            Case "add_missing_mod"
                Return "下载并补全缺失的 Mod"
            Case "quarantine_mod"
                Return "隔离模组"
            Case "disable_mod"
                Return "停用模组"
            Case "remove_duplicate_mod"
                Return "隔离重复模组"
            Case "reset_config"
                Return "重置配置（保留备份）"
            Case Else
                Return "不支持的操作"
        End Select
    End Function

    ''' <summary>
    ''' Replaces every run of control, whitespace, format and separator characters with one space,
    ''' drops such characters at the start, and shortens the result to MaxLength.
    ''' </summary>
    Private Shared Function SanitizePreviewText(ByVal Value As String, ByVal MaxLength As Integer, ByVal Fallback As String, ByVal PreserveTail As Boolean) As String
        Dim SourceText = If(Value, "")
        Dim Builder As New System.Text.StringBuilder()
        Dim PendingSpace = False
        For Each Ch In SourceText
            Dim Category = Char.GetUnicodeCategory(Ch)
            If Char.IsControl(Ch) OrElse Char.IsWhiteSpace(Ch) OrElse Category = Globalization.UnicodeCategory.Format OrElse Category = Globalization.UnicodeCategory.LineSeparator OrElse Category = Globalization.UnicodeCategory.ParagraphSeparator Then
                ' The flag is only set once visible text exists, which drops leading separators;
                ' trailing ones add nothing because the space is written only before the next
                ' visible character.
                PendingSpace = Builder.Length > 0
                Continue For
            End If
            If PendingSpace Then
                Builder.Append(" "c)
                PendingSpace = False
            End If
            Builder.Append(Ch)
        Next
        Dim DisplayText = Builder.ToString().Trim()
        ' An empty cleaned text returns Fallback before the length checks, so Fallback is never
        ' shortened.
        If DisplayText = "" Then Return Fallback
        If MaxLength <= 0 Then Return ""
        If DisplayText.Length <= MaxLength Then Return DisplayText
        ' A length of 1 leaves room for the ellipsis alone.
        If MaxLength = 1 Then Return "…"
        ' Without tail preservation, or below 12 characters, only the start is kept plus an
        ' ellipsis: MaxLength 220 keeps 219 characters.
        If Not PreserveTail OrElse MaxLength < 12 Then Return DisplayText.Substring(0, MaxLength - 1) & "…"
        ' With tail preservation the ellipsis goes in the middle: for 160 the prefix is 159 \ 2 =
        ' 79 and the suffix 80, totalling 160 with the ellipsis.
        Dim PrefixLength = (MaxLength - 1) \ 2
        Dim SuffixLength = MaxLength - 1 - PrefixLength
        Return DisplayText.Substring(0, PrefixLength) & "…" & DisplayText.Substring(DisplayText.Length - SuffixLength)
    End Function

    ''' <summary>
    ''' Same hide, raise and restore sequence as ConfirmAutomaticFix, except that the form's
    ''' previous Topmost value is restored instead of being forced on.
    ''' </summary>
    Private Function ConfirmPatchDraft() As Boolean
        Dim ShouldShowLauncher = ModMain.FrmMain IsNot Nothing AndAlso ModMain.FrmMain.Hidden
        Dim PreviousWindowState = If(ModMain.FrmMain Is Nothing, WindowState.Normal, ModMain.FrmMain.WindowState)
        Dim PreviousTopmost = Topmost
        Try
            Topmost = False
            Hide()
            ModMain.FrmMain?.ShowWindowToTop()
            Return ModMain.MyMsgBox("AI 将根据本次日志生成待审查的补丁模组源码。生成结果保存到独立工作区，并附文件校验清单。" & vbCrLf &
                                   "源码与构建文件都需要审查；本功能不执行构建或安装，不代表已解决崩溃。是否继续？",
                                   "生成补丁源码草稿", "继续生成", "取消", "", True, True, True, Nothing, Nothing, Nothing) = 1
        Finally
            If ModMain.FrmMain IsNot Nothing Then
                If ShouldShowLauncher Then
                    ModMain.FrmMain.Hidden = True
                ElseIf PreviousWindowState = WindowState.Minimized Then
                    ModMain.FrmMain.WindowState = WindowState.Minimized
                End If
            End If
            If Not IsClosed Then
                Show()
                WindowState = WindowState.Maximized
                Topmost = PreviousTopmost
                Activate()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens the local analyzer's report with the instance json and two launcher files attached,
    ''' and hides this form while doing so.
    ''' </summary>
    Private Sub BtnReport_Click() Handles BtnReport.Click
        If AnalyzeResult Is Nothing OrElse AnalyzeResult.LocalAnalyzer Is Nothing OrElse IsWorking OrElse IsApplyingFix OrElse IsShowingLegacyReport Then Return
        ' Set before any window change, so a second click during Output returns at the guard.
        IsShowingLegacyReport = True
        BtnReport.IsEnabled = False
        Dim ShouldShowLauncher = ModMain.FrmMain IsNot Nothing AndAlso ModMain.FrmMain.Hidden
        Dim PreviousWindowState = If(ModMain.FrmMain Is Nothing, WindowState.Normal, ModMain.FrmMain.WindowState)
        Dim PreviousTopmost = Topmost
        Dim PreviousFormState = WindowState
        ' Captured before Hide, so the Finally block shows the form again only if it was visible.
        Dim PreviousVisibility = IsVisible
        Dim FailureMessage As String = Nothing
        Try
            Topmost = False
            Hide()
            If ModMain.FrmMain IsNot Nothing Then ModMain.FrmMain.ShowWindowToTop()
            Dim ExtraFiles As New List(Of String)
            If TargetVersion IsNot Nothing Then
                Dim TargetJson = $"{TargetVersion.PathVersion}{TargetVersion.Name}.json"
                ' The instance json is added only when it exists; the two launcher files below are
                ' added without that check.
                If IO.File.Exists(TargetJson) Then ExtraFiles.Add(TargetJson)
            End If
            ExtraFiles.Add(MeloongCore.Paths.Base & "PCL\Log1.txt")
            ExtraFiles.Add(MeloongCore.Paths.Base & "PCL\LatestLaunch.bat")
            AnalyzeResult.LocalAnalyzer.Output(False, ExtraFiles)
        Catch ex As Exception
            ' The message is reported after the Finally block, once the form is visible again.
            FailureMessage = "打开原有错误报告失败：" & ex.GetDisplay(False)
            RainbowCompatibility.Log(ex, "打开原有崩溃报告失败", LegacyLogLevel.Feedback, "出现错误")
        Finally
            If ModMain.FrmMain IsNot Nothing Then
                If ShouldShowLauncher Then ModMain.FrmMain.Hidden = True
                If Not ShouldShowLauncher AndAlso PreviousWindowState = WindowState.Minimized Then ModMain.FrmMain.WindowState = WindowState.Minimized
            End If
            ' Restores the form's previous window state and Topmost instead of maximizing it.
            If Not IsClosed Then
                If PreviousVisibility Then
                    Show()
                    WindowState = PreviousFormState
                    Topmost = PreviousTopmost
                    Activate()
                End If
            End If
            IsShowingLegacyReport = False
            If Not IsClosed Then
                ' Re-enabled only while a local analyzer is still present.
                BtnReport.IsEnabled = AnalyzeResult IsNot Nothing AndAlso AnalyzeResult.LocalAnalyzer IsNot Nothing
            End If
        End Try
        If Not String.IsNullOrWhiteSpace(FailureMessage) AndAlso Not IsClosed Then
            AppendProcessEntry(FailureMessage, True)
            Hint(FailureMessage, HintType.Red, True)
        End If
    End Sub

    ''' <summary>
    ''' Blank or Nothing yields Fallback as given; any other value is returned trimmed.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ByVal Value As String, ByVal Fallback As String) As String
        If Not String.IsNullOrWhiteSpace(Value) Then Return Value.Trim()
        Return Fallback
    End Function

    ''' <summary>
    ''' Accepts words, percent strings or numbers. Example: "High" gives the high label, "80%" is
    ''' returned unchanged, 72.46 becomes "72.5%", and 150 falls through as "150".
    ''' </summary>
    Private Shared Function FormatConfidence(ByVal Value As Object) As String
        If Value Is Nothing Then Return "未知"
        Dim Token = Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture).Trim()
        If Token = "" Then Return "未知"
        Select Case Token.ToLowerInvariant
            Case "high"
                Return "高"
            Case "medium"
                Return "中"
            Case "low"
                Return "低"
        End Select
        If Token.EndsWith("%", StringComparison.Ordinal) Then Return Token
        Dim Number As Double
        ' Values from 0 to 1 are read as fractions and formatted with P0, so 1 means 100 percent,
        ' not 1 percent; values above 1 up to 100 are taken as percentages already.
        If Double.TryParse(Token, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) Then
            If Number >= 0 AndAlso Number <= 1 Then Return Number.ToString("P0", Globalization.CultureInfo.InvariantCulture)
            If Number >= 0 AndAlso Number <= 100 Then Return Number.ToString("0.#", Globalization.CultureInfo.InvariantCulture) & "%"
        End If
        Return Token
    End Function

    ''' <summary>
    ''' Strings are trimmed, other enumerables become one trimmed item per line with Nothing and
    ''' blank items skipped, and anything else uses ToString.
    ''' </summary>
    Private Shared Function FormatDetails(ByVal Value As Object) As String
        If Value Is Nothing Then Return ""
        If TypeOf Value Is String Then Return CStr(Value).Trim()
        If TypeOf Value Is IEnumerable AndAlso Not TypeOf Value Is String Then
            Dim Items As New List(Of String)
            For Each Item In CType(Value, IEnumerable)
                If Item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Item.ToString()) Then Items.Add(Item.ToString().Trim())
            Next
            Return String.Join(vbCrLf, Items)
        End If
        Return Value.ToString().Trim()
    End Function

    ''' <summary>
    ''' During a fix the button cancels the fix, during a patch draft or refresh it cancels that,
    ''' and otherwise it closes the window; after a cancel request it is disabled so the request is
    ''' not repeated.
    ''' </summary>
    Private Sub BtnClose_Click() Handles BtnClose.Click
        If IsApplyingFix Then
            Try
                RepairCancelSource?.Cancel()
                BtnClose.IsEnabled = False
                BtnClose.Text = "正在取消……"
                LabStatus.Text = "正在安全取消修复请求……"
            Catch
            End Try
        ElseIf PatchCancelSource IsNot Nothing Then
            Try
                PatchCancelSource.Cancel()
                BtnClose.IsEnabled = False
                BtnClose.Text = "正在取消……"
                LabStatus.Text = "正在取消补丁草稿生成……"
            Catch
            End Try
        Else
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Closing is refused while a fix, refresh or patch draft runs and becomes a cancel request;
    ''' once that operation's Finally block has cleared its state, closing works again.
    ''' </summary>
    Private Sub FormAiCrash_Closing(ByVal sender As Object, ByVal e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If IsApplyingFix Then
            e.Cancel = True
            Try
                RepairCancelSource?.Cancel()
            Catch
            End Try
            LabStatus.Text = "正在安全取消修复请求……"
        ElseIf PatchCancelSource IsNot Nothing Then
            e.Cancel = True
            Try
                PatchCancelSource.Cancel()
            Catch
            End Try
            LabStatus.Text = "正在取消补丁草稿生成……"
        End If
    End Sub

    Private Sub FormAiCrash_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        ' IsClosed is set before cancelling, so continuations resumed by the cancellation already
        ' see the window as closed.
        IsClosed = True
        Try
            CancelSource.Cancel()
            RepairCancelSource?.Cancel()
            PatchCancelSource?.Cancel()
        Catch
        End Try
        ' Stops only the two per-window named animations; per-entry animations have unique names
        ' and are not stopped here.
        AniStop($"FormAiCrash Enter {FormUuid}")
        AniStop($"FormAiCrash Result {FormUuid}")
    End Sub

    ''' <summary>
    ''' Async Sub with nothing awaiting it, so every exception is caught inside and turned into the
    ''' failure view.
    ''' </summary>
    Private Async Sub FormAiCrash_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        If IsStarted Then Return
        IsStarted = True
        IsWorking = True
        If SystemParameters.ClientAreaAnimation Then
            ' The shell fades in while TransformMove.Y moves by its negative current value, ending
            ' at zero.
            AniStart({
                AaOpacity(PanShell, 1, 180, , New AniEaseOutFluent(AniEasePower.Weak)),
                AaDouble(Sub(Value) TransformMove.Y += Value, -TransformMove.Y, 240, , New AniEaseOutFluent(AniEasePower.Weak))
            }, $"FormAiCrash Enter {FormUuid}", True)
        Else
            PanShell.Opacity = 1
            TransformMove.Y = 0
        End If
        AppendProcessEntry("已检测到 Minecraft 进程异常结束，开始收集本次启动的日志。", True)
        ' This check only changes the log text; AnalyzeCrashAsync is called either way.
        If RainbowAi.IsRelayServiceConfigured() Then
            AppendProcessEntry("正在连接彩虹之城 AI 中转服务。", True)
        Else
            AppendProcessEntry("彩虹之城 AI 中转服务尚未部署，将先使用 PCL 本地规则完成分析。", True)
        End If
        Try
            SetStatus("正在等待崩溃日志写入……")
            AppendProcessEntry("正在等待 crash-report 与 latest.log 完成落盘。", True)
            ' Two-second delay before reading the logs; closing the window cancels it and lands in
            ' the OperationCanceledException branch.
            Await Task.Delay(2000, CancelSource.Token)
            Dim Logs = LatestLogProvider.Invoke()
            SetStatus("正在分析错误……")
            ' The reasoning and status callbacks post to the dispatcher, so it does not matter
            ' which thread AnalyzeCrashAsync uses to invoke them.
            AnalyzeResult = Await RainbowAi.AnalyzeCrashAsync(TargetVersion, Logs, AddressOf QueueReasoning, AddressOf QueueStatus, CancelSource.Token, False)
            ' A close during the await returns silently instead of writing to a closed window.
            If IsClosed Then Return
            If AnalyzeResult Is Nothing Then
                ShowAnalysisFailure("AI 分析未返回有效结果。", "请稍后重试，或按现有 PCL 错误报告中的线索手动排查。")
                Return
            End If
            ShowAnalysisResult(AnalyzeResult)
        Catch ex As OperationCanceledException
            If Not IsClosed Then ShowAnalysisFailure("分析已取消。", "本次分析没有修改任何游戏文件。")
        Catch ex As Exception
            RainbowCompatibility.Log(ex, "彩虹之城 AI 崩溃分析失败", LegacyLogLevel.Feedback, "出现错误")
            If Not IsClosed Then ShowAnalysisFailure("AI 崩溃分析失败。", ex.GetDisplay(False))
        Finally
            ' Cleared here as well for the paths that return before reaching the display methods,
            ' which also clear it.
            IsWorking = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs the proposed fixes, or re-checks candidates when there are none; does nothing while any
    ''' other operation is active.
    ''' </summary>
    Private Async Sub BtnFix_Click() Handles BtnFix.Click
        If AnalyzeResult Is Nothing OrElse IsWorking OrElse IsApplyingFix OrElse PatchCancelSource IsNot Nothing Then Return
        If AnalyzeResult.FixActions Is Nothing OrElse AnalyzeResult.FixActions.Count = 0 Then
            Await RefreshAutomaticRepairsAsync()
            Return
        End If
        ' Files are not changed while the game may still run; the form is minimized so the user
        ' can close the game and then come back to it.
        If Not HasTargetProcessExited() Then
            LabStatus.Text = "Minecraft 仍在运行，尚不能修改文件。"
            PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(49, 42, 32))
            PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(101, 84, 57))
            LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(213, 187, 146))
            LabApiWarning.Text = "检测到 Minecraft / Forge 错误界面或 JVM 仍未退出。请先关闭游戏进程，再从任务栏恢复此窗口并重新点击修复；启动器不会移动仍被游戏使用的 Mod 或配置。"
            PanApiWarning.Visibility = Visibility.Visible
            AppendProcessEntry("已阻止修复：目标 Minecraft 进程仍在运行。", True)
            Topmost = False
            WindowState = WindowState.Minimized
            Return
        End If
        ' Declining the dialog, or exceeding its action limits, returns before any state changes.
        If Not ConfirmAutomaticFix(AnalyzeResult.FixActions) Then Return
        IsWorking = True
        IsApplyingFix = True
        ' A local reference lets the Finally block dispose exactly this run's source, even if the
        ' field has changed.
        Dim FixCancelSource As New CancellationTokenSource
        RepairCancelSource = FixCancelSource
        BtnReport.IsEnabled = False
        BtnFix.IsEnabled = False
        BtnPatch.IsEnabled = False
        ' Close stays enabled and becomes the cancel button for the fix.
        BtnClose.IsEnabled = True
        BtnClose.Text = "取消修复"
        LabStatus.Text = "正在生成并执行安全修复方案……"
        AppendProcessEntry("玩家已确认修复，正在生成最终白名单修复计划。", True)
        Try
            ' Runs on the thread pool so the UI stays responsive; the exit provider and token are
            ' passed so the run can stop partway.
            Dim FixResult = Await Task.Run(Function() RainbowAi.ExecuteCrashFixes(AnalyzeResult, TargetVersion, TargetProcessExitedProvider, FixCancelSource.Token))
            If IsClosed Then Return
            Dim Details = FormatDetails(FixResult.Details)
            ' Order matters: a stop because the game is running is reported before a cancel, and
            ' both before plain success; in those two cases Success means some operations were
            ' already done, so the Fix button is hidden.
            If FixResult.StoppedForRunningProcess Then
                LabStatus.Text = "检测到 Minecraft 运行，修复已停止。"
                LabResultTitle.Text = "修复已在进程安全边界停止"
                LabSummary.Text = FirstNonEmpty(FixResult.Summary, "目标版本正在运行，启动器没有继续修改文件。")
                PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(49, 42, 32))
                PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(101, 84, 57))
                LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(213, 187, 146))
                LabApiWarning.Text = FirstNonEmpty(Details, If(FixResult.Success, "停止前完成的单项操作均已写入恢复清单。", "本次没有修改游戏文件。"))
                PanApiWarning.Visibility = Visibility.Visible
                BtnFix.Visibility = If(FixResult.Success, Visibility.Collapsed, Visibility.Visible)
                BtnFix.IsEnabled = Not FixResult.Success
                AppendProcessEntry("检测到同一版本的 Minecraft 仍在运行或已重新启动，已停止后续文件操作。", True)
            ElseIf FixResult.Cancelled Then
                LabStatus.Text = "自动修复已安全停止。"
                LabResultTitle.Text = If(FixResult.Success, "修复已在安全边界停止", "自动修复已取消")
                LabSummary.Text = FirstNonEmpty(FixResult.Summary, "取消请求已生效。")
                PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(49, 42, 32))
                PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(101, 84, 57))
                LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(213, 187, 146))
                LabApiWarning.Text = FirstNonEmpty(Details, If(FixResult.Success, "已完成的单项操作均已写入恢复清单。", "本次没有修改游戏文件。"))
                PanApiWarning.Visibility = Visibility.Visible
                BtnFix.Visibility = If(FixResult.Success, Visibility.Collapsed, Visibility.Visible)
                BtnFix.IsEnabled = Not FixResult.Success
                AppendProcessEntry(If(FixResult.Success, "取消已在两个文件操作之间生效；已完成的操作保留备份与恢复清单。", "取消请求已生效，本次没有执行本地文件操作。"), True)
            ElseIf FixResult.Success Then
                LabStatus.Text = "自动修复已完成。"
                LabResultTitle.Text = "安全修复已完成"
                LabSummary.Text = FirstNonEmpty(FixResult.Summary, "已执行完经过白名单校验的修复操作。")
                PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(29, 44, 37))
                PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(56, 87, 70))
                LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(158, 201, 178))
                LabApiWarning.Text = FirstNonEmpty(Details, "修复任务已成功完成。")
                PanApiWarning.Visibility = Visibility.Visible
                BtnFix.Visibility = Visibility.Collapsed
                AppendProcessEntry("清单中的文件操作已完成。需要重新启动 Minecraft 验证是否解决崩溃。", True)
            Else
                LabStatus.Text = "自动修复未完成。"
                PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(49, 42, 32))
                PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(101, 84, 57))
                LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(213, 187, 146))
                LabApiWarning.Text = FirstNonEmpty(FixResult.Summary, "修复未完成。") & If(String.IsNullOrWhiteSpace(Details), "", vbCrLf & Details)
                PanApiWarning.Visibility = Visibility.Visible
                BtnFix.IsEnabled = True
                AppendProcessEntry("自动修复未完成，未执行的操作已停止。", True)
            End If
        Catch ex As Exception
            RainbowCompatibility.Log(ex, "执行 AI 崩溃修复失败", LegacyLogLevel.Feedback, "出现错误")
            If Not IsClosed Then
                LabStatus.Text = "自动修复失败。"
                PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(50, 35, 41))
                PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(102, 66, 75))
                LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(210, 144, 153))
                LabApiWarning.Text = "修复执行失败：" & ex.GetDisplay(False)
                PanApiWarning.Visibility = Visibility.Visible
                BtnFix.IsEnabled = True
                AppendProcessEntry("修复执行失败，请按手动建议处理或重试。", True)
            End If
        Finally
            IsWorking = False
            IsApplyingFix = False
            ' Clears the field only if it still refers to this run's source.
            If RepairCancelSource Is FixCancelSource Then RepairCancelSource = Nothing
            FixCancelSource.Dispose()
            If Not IsClosed Then
                ' Report and Patch states are recomputed from AnalyzeResult using the same rules
                ' as ShowAnalysisResult.
                BtnReport.IsEnabled = AnalyzeResult.LocalAnalyzer IsNot Nothing
                BtnPatch.IsEnabled = Not AnalyzeResult.HasMissingDependencyEvidence AndAlso Not String.IsNullOrWhiteSpace(AnalyzeResult.RepairContext)
                BtnClose.IsEnabled = True
                BtnClose.Text = "关闭"
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Asks RainbowAi for fresh repair candidates without modifying files and, on success, replaces
    ''' AnalyzeResult and redraws the result view.
    ''' </summary>
    Private Async Function RefreshAutomaticRepairsAsync() As Task
        If TargetVersion Is Nothing Then Return
        Dim CheckCancelSource As New CancellationTokenSource
        ' Uses the PatchCancelSource slot, so the Close button and the Closing handler treat a
        ' running check like a patch draft.
        PatchCancelSource = CheckCancelSource
        IsWorking = True
        BtnFix.IsEnabled = False
        BtnPatch.IsEnabled = False
        BtnReport.IsEnabled = False
        BtnClose.Text = "取消检查"
        LabStatus.Text = "正在重新核验官方依赖文件……"
        AppendProcessEntry("重新查询缺失文件的官方元数据；本次检查不会修改游戏文件。", True)
        Try
            Dim Refreshed = Await RainbowAi.RefreshCrashRepairCandidatesAsync(AnalyzeResult, TargetVersion, CheckCancelSource.Token)
            ' A cancel that arrives just as the result comes back still discards the result.
            CheckCancelSource.Token.ThrowIfCancellationRequested()
            If IsClosed Then Return
            AnalyzeResult = Refreshed
            ShowAnalysisResult(Refreshed)
        Catch ex As OperationCanceledException When CheckCancelSource.IsCancellationRequested
            LabStatus.Text = "修复检查已取消。"
        Catch ex As Exception
            RainbowCompatibility.Log(ex, "重新核验修复方案失败", LegacyLogLevel.Debug, "出现错误")
            LabStatus.Text = "修复检查未完成，请查看处理建议或稍后重试。"
        Finally
            PatchCancelSource = Nothing
            CheckCancelSource.Dispose()
            IsWorking = False
            If Not IsClosed Then
                ' Fix is re-enabled whatever the outcome, so the user can check again.
                BtnFix.IsEnabled = True
                BtnPatch.IsEnabled = Not AnalyzeResult.HasMissingDependencyEvidence AndAlso Not String.IsNullOrWhiteSpace(AnalyzeResult.RepairContext)
                BtnReport.IsEnabled = AnalyzeResult.LocalAnalyzer IsNot Nothing
                BtnClose.IsEnabled = True
                BtnClose.Text = "关闭"
            End If
        End Try
    End Function

    Private Async Sub BtnPatch_Click() Handles BtnPatch.Click
        ' ConfirmPatchDraft is last in the OrElse chain, so the dialog appears only after every
        ' other guard, including the missing-dependency check, has passed.
        If AnalyzeResult Is Nothing OrElse IsWorking OrElse IsApplyingFix OrElse PatchCancelSource IsNot Nothing OrElse TargetVersion Is Nothing OrElse AnalyzeResult.HasMissingDependencyEvidence OrElse Not ConfirmPatchDraft() Then Return
        Dim DraftCancelSource As New CancellationTokenSource
        PatchCancelSource = DraftCancelSource
        BtnPatch.IsEnabled = False
        BtnFix.IsEnabled = False
        BtnReport.IsEnabled = False
        BtnClose.IsEnabled = True
        ' Close becomes the cancel button for the draft and is handled through the
        ' PatchCancelSource branch.
        BtnClose.Text = "取消生成"
        LabStatus.Text = "正在生成隔离的补丁源代码草稿……"
        ' Warning colours are set to amber before the call, so failure text written later appears
        ' in that style.
        PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(49, 42, 32))
        PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(101, 84, 57))
        LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(213, 187, 146))
        AppendProcessEntry("已确认生成补丁草稿；仅允许 source-only 文件写入隔离工作区。", True)
        Try
            Dim PatchResult = Await RainbowAi.GeneratePatchWorkspaceAsync(AnalyzeResult, TargetVersion, DraftCancelSource.Token)
            If IsClosed Then Return
            ' A Nothing or unsuccessful result only reports a message; no folder is opened.
            If PatchResult Is Nothing OrElse Not PatchResult.Success Then
                LabStatus.Text = "补丁草稿未生成。"
                PanApiWarning.Visibility = Visibility.Visible
                LabApiWarning.Text = If(PatchResult Is Nothing, "补丁草稿生成器没有返回结果。", FirstNonEmpty(PatchResult.Summary, "AI 未生成可审查的补丁源代码。"))
                AppendProcessEntry(If(PatchResult Is Nothing, "补丁草稿生成器没有返回结果。", PatchResult.Summary), True)
                Return
            End If
            LabStatus.Text = "补丁草稿已生成（未安装）。"
            PanApiWarning.Visibility = Visibility.Visible
            PanApiWarning.Background = New SolidColorBrush(Color.FromRgb(29, 44, 37))
            PanApiWarning.BorderBrush = New SolidColorBrush(Color.FromRgb(56, 87, 70))
            LabApiWarning.Foreground = New SolidColorBrush(Color.FromRgb(158, 201, 178))
            ' Details follow the summary, one per line.
            LabApiWarning.Text = FirstNonEmpty(PatchResult.Summary, "补丁源代码草稿已生成。") & vbCrLf & String.Join(vbCrLf, PatchResult.Details)
            AppendProcessEntry("补丁草稿已写入隔离工作区，未编译、未安装。", True)
            ' With a workspace path the form is minimized and the folder opened in the system file
            ' browser.
            If Not String.IsNullOrWhiteSpace(PatchResult.WorkspacePath) Then
                Topmost = False
                WindowState = WindowState.Minimized
                ModBase.OpenExplorer(PatchResult.WorkspacePath)
            End If
        Catch ex As OperationCanceledException
            If Not IsClosed Then
                LabStatus.Text = "补丁草稿生成已取消。"
                AppendProcessEntry("补丁草稿生成已取消，未安装任何文件。", True)
            End If
        Catch ex As Exception
            RainbowCompatibility.Log(ex, "生成 AI 补丁草稿失败", LegacyLogLevel.Feedback, "出现错误")
            If Not IsClosed Then
                LabStatus.Text = "补丁草稿生成失败。"
                PanApiWarning.Visibility = Visibility.Visible
                LabApiWarning.Text = "补丁草稿生成失败：" & ex.GetDisplay(False)
                AppendProcessEntry("补丁草稿生成失败，未安装任何文件。", True)
            End If
        Finally
            ' Clears the field only if it still refers to this draft's source.
            If PatchCancelSource Is DraftCancelSource Then PatchCancelSource = Nothing
            DraftCancelSource.Dispose()
            If Not IsClosed Then
                ' Enabled states are recomputed with Nothing checks on AnalyzeResult before its
                ' members are read.
                BtnPatch.IsEnabled = AnalyzeResult IsNot Nothing AndAlso Not AnalyzeResult.HasMissingDependencyEvidence AndAlso Not String.IsNullOrWhiteSpace(AnalyzeResult.RepairContext)
                BtnFix.IsEnabled = AnalyzeResult IsNot Nothing
                BtnReport.IsEnabled = AnalyzeResult IsNot Nothing AndAlso AnalyzeResult.LocalAnalyzer IsNot Nothing
                BtnClose.IsEnabled = True
                BtnClose.Text = "关闭"
            End If
        End Try
    End Sub
End Class
