Imports MeloongCore

Public Module ModMain

    ''' <summary>
    ''' 主窗口。
    ''' </summary>
    Public FrmMain As FormMain
    ''' <summary>
    ''' 实例页面的左侧菜单。
    ''' </summary>
    Public FrmInstanceLeft As PageInstanceLeft
    ''' <summary>
    ''' 实例的模组管理页面，尚未打开过时为 Nothing。
    ''' </summary>
    Public FrmInstanceMod As PageInstanceMod

#Region "提示"
    ''' <summary>
    ''' Green is used for a successful game start; Blue is the default.
    ''' </summary>
    Public Enum HintType
        Blue
        Green
        Red
    End Enum

    ''' <summary>
    ''' 在主窗口底部显示一条短暂的提示。可在任意线程调用。
    ''' </summary>
    Public Sub Hint(Text As String, Optional Type As HintType = HintType.Blue, Optional Log As Boolean = True)
        ' The hint is logged first, on the caller's thread. If there is no main window, the hint
        ' is not shown and only the log entry remains.
        If Log Then Logger.Log(Nothing, "[Hint] " & Text, LogLevel.Info, LogBehavior.None)
        RunInUi(Sub() FrmMain?.ShowHint(Text, Type))
    End Sub

    ''' <summary>
    ''' 显示一个模态对话框，返回按下的按钮序号（从 1 开始）；直接关闭对话框时返回 0。可在任意线程调用。
    ''' </summary>
    ''' <param name="IsWarn">以警告的红色显示标题。</param>
    ''' <param name="ForceWait">为 False 时不等待选择，立即返回 0。</param>
    ''' <param name="IsTopmost">对话框置于所有窗口之上。</param>
    Public Function MyMsgBox(Caption As String, Optional Title As String = "提示",
                             Optional Button1 As String = "确定", Optional Button2 As String = "", Optional Button3 As String = "",
                             Optional IsWarn As Boolean = False, Optional ForceWait As Boolean = True, Optional IsTopmost As Boolean = False,
                             Optional Button1Action As Action = Nothing, Optional Button2Action As Action = Nothing, Optional Button3Action As Action = Nothing) As Integer
        ' This stays 0 unless a button click sets it, so closing the window any other way returns
        ' 0.
        Dim Result As Integer = 0
        RunInUi(
        Sub()
            Dim Box As New Window With {
                .Title = Title, .SizeToContent = SizeToContent.WidthAndHeight, .MaxWidth = 640, .MinWidth = 320,
                .ResizeMode = ResizeMode.NoResize, .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .Topmost = IsTopmost, .ShowInTaskbar = FrmMain Is Nothing OrElse Not FrmMain.IsVisible}
            If FrmMain IsNot Nothing AndAlso FrmMain.IsVisible Then Box.Owner = FrmMain
            Dim Panel As New StackPanel With {.Margin = New Thickness(24, 18, 24, 18)}
            Dim LabTitle As New TextBlock With {.Text = Title, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 10)}
            If IsWarn Then LabTitle.Foreground = Brushes.Firebrick Else LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush2")
            Panel.Children.Add(LabTitle)
            Panel.Children.Add(New TextBlock With {.Text = Caption, .TextWrapping = TextWrapping.Wrap})
            Dim Buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 16, 0, 0)}
            Dim Index = 0
            ' Index counts every slot, including empty ones, so button numbers keep their
            ' position: with Button2 empty, Button3 still returns 3.
            For Each Item In {(Button1, Button1Action), (Button2, Button2Action), (Button3, Button3Action)}
                Index += 1
                If String.IsNullOrEmpty(Item.Item1) Then Continue For
                ' These are per-iteration copies, so each click handler keeps its own index and
                ' action.
                Dim ButtonIndex = Index, ButtonAction = Item.Item2
                Dim Button As New MyButton With {.Text = Item.Item1, .MinWidth = 90, .Height = 32, .Margin = New Thickness(8, 0, 0, 0)}
                If ButtonIndex = 1 Then Button.ColorType = MyButton.ColorState.Highlight
                AddHandler Button.Click, Sub()
                                             ' The result is set before the action runs and the
                                             ' box closes, so the action cannot affect which
                                             ' number is returned.
                                             Result = ButtonIndex
                                             ButtonAction?.Invoke()
                                             Box.Close()
                                         End Sub
                Buttons.Children.Add(Button)
            Next
            Panel.Children.Add(Buttons)
            Box.Content = Panel
            ' Without ForceWait the box is non-modal. It opens and the function returns 0 at once,
            ' even if a button is clicked later.
            If ForceWait Then Box.ShowDialog() Else Box.Show()
        End Sub, True)
        Return Result
    End Function
#End Region

    ''' <summary>
    ''' 启动器当前没有进行中的启动或安装任务。
    ''' </summary>
    Public Function NotBusy() As Boolean
        ' Only the launch step counts as busy. The game's running time does not, because
        ' McLaunchStart returns and the task finishes while a separate thread watches the game.
        Return McLaunchLoader.State <> LoadState.Loading AndAlso Not McInstanceLock.HasInstallWorkers
    End Function

End Module
