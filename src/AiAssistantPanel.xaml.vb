Imports System.Threading

''' <summary>
''' 主窗口右侧的 AI 助手面板：向 AI 提问，显示回答与思考进度，确认后执行它建议的操作。
''' </summary>
Public Class AiAssistantPanel

    Private Cancel As CancellationTokenSource
    Private LastResult As DeepSeekChatResult
    ''' <summary>
    ''' Set while PanelLoaded copies the saved setting into the checkbox, so CheckAutoAnalyze_Change
    ''' skips that change instead of writing the same value straight back.
    ''' </summary>
    Private Loading As Boolean

    Private Sub PanelLoaded() Handles Me.Loaded
        Loading = True
        CheckAutoAnalyze.Checked = RainbowAi.LoadConfig().AutoAnalyze
        Loading = False
    End Sub

    ''' <summary>
    ''' 打开面板并展开偏好设置。
    ''' </summary>
    Public Sub OpenConfiguration()
        Visibility = Visibility.Visible
        CardConfig.IsSwapped = False
    End Sub

    Private Sub CheckAutoAnalyze_Change(sender As Object, user As Boolean) Handles CheckAutoAnalyze.Change
        If Loading Then Return
        ' The whole config is reloaded and saved again, so the other fields keep the values they
        ' had when loaded and only AutoAnalyze changes.
        Dim Config = RainbowAi.LoadConfig()
        Config.AutoAnalyze = CheckAutoAnalyze.Checked
        RainbowAi.SaveConfig(Config)
    End Sub

    Private Async Sub BtnSend_Click() Handles BtnSend.Click
        ' Cancel is also the "request running" flag. A second click while it is set cancels the
        ' running request instead of starting another one, and the Finally block clears it.
        If Cancel IsNot Nothing Then
            Cancel.Cancel()
            Return
        End If
        Dim Prompt = TextPrompt.Text.Trim()
        If Prompt = "" Then Return
        Cancel = New CancellationTokenSource
        BtnSend.Text = "取消"
        PanActions.Visibility = Visibility.Collapsed
        LabReply.Text = "玩家：" & Prompt
        LabReasoning.Text = ""
        LabProgress.Text = "正在请求 AI…"
        ' The counter is captured by the callback below, and RunInUi runs each increment on the UI
        ' thread.
        Dim ReasoningCount = 0
        Try
            ' 每收到一段思考内容回调一次，只显示进度。
            Dim Result = Await RainbowAi.ChatAsync(Prompt,
                Sub() RunInUi(Sub()
                                  ReasoningCount += 1
                                  LabReasoning.Text = $"AI 正在思考（已处理 {ReasoningCount} 个分析片段）……"
                              End Sub),
                Cancel.Token,
                Sub(Text) RunInUi(Sub() LabProgress.Text = Text))
            ' Kept so BtnRun_Click can pass it to ExecuteAssistantActions together with the ticked
            ' actions.
            LastResult = Result
            LabProgress.Text = ""
            LabReasoning.Text = ""
            ' A non-empty error message takes the place of the reply.
            LabReply.Text = If(Result.ErrorMessage <> "", Result.ErrorMessage, Result.Reply)
            ' 中转服务未部署、超时或不可用时错误信息都提到“中转服务”；空任务、繁忙与认证失败不提，不必打开配置。
            If Result.ErrorMessage.Contains("中转服务") Then RainbowAi.ShowConfigurationHint()
            TextPrompt.Text = ""
            PanActionList.Children.Clear()
            For Each Action In Result.Actions
                ' Each checkbox carries its action in Tag, and BtnRun_Click reads it back with
                ' CType to AiProposedAction.
                PanActionList.Children.Add(New MyCheckBox With {.Text = Action.ToString(), .Tag = Action, .Margin = New Thickness(0, 2, 0, 2)})
            Next
            PanActions.Visibility = If(Result.Actions.Any(), Visibility.Visible, Visibility.Collapsed)
        Catch ex As OperationCanceledException
            ' On cancel the prompt stays in TextPrompt and the action list stays collapsed from
            ' the start of the request.
            LabProgress.Text = "已取消。"
        Finally
            ' The source is disposed and cleared in every case, so the next click sends again
            ' rather than cancelling.
            Cancel.Dispose()
            Cancel = Nothing
            BtnSend.Text = "发送"
        End Try
    End Sub

    Private Sub BtnRun_Click() Handles BtnRun.Click
        Dim Selected = PanActionList.Children.OfType(Of MyCheckBox)().Where(Function(c) c.Checked).Select(Function(c) CType(c.Tag, AiProposedAction)).ToList()
        If Not Selected.Any() Then
            Hint("请先勾选要执行的操作。")
            Return
        End If
        Dim Result = RainbowAi.ExecuteAssistantActions(Selected, LastResult)
        ' The summary is appended below the existing reply, and the details follow one per line
        ' only when there are any.
        LabReply.Text &= vbCrLf & vbCrLf & Result.Summary & If(Result.Details.Any(), vbCrLf & String.Join(vbCrLf, Result.Details), "")
        ' The list is hidden after running, so the same checkboxes cannot be run again until a new
        ' reply rebuilds them.
        PanActions.Visibility = Visibility.Collapsed
    End Sub

End Class
