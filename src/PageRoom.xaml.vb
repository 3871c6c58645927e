''' <summary>
''' 联机房间：开设房间共享所选实例的模组清单，或加入他人的房间。
''' </summary>
Public Class PageRoom

    ''' <summary>
    ''' 检查房间名与端口；不正确时提示并返回 False。
    ''' </summary>
    Private Shared Function ReadInput(Room As String, PortText As String, ByRef Port As Integer) As Boolean
        ' The room name is matched against ModEnvironmentTransport.RoomPattern and the port text
        ' must parse as an integer from 1 to 65535, so "0" parses but is still rejected by the
        ' range check.
        If Not ModEnvironmentTransport.RoomPattern.IsMatch(Room) Then
            Hint("房间名须为 4 到 64 个小写字母、数字或连字符，且不以连字符开头。", HintType.Red)
            Return False
        End If
        If Not Integer.TryParse(PortText, Port) OrElse Port < 1 OrElse Port > 65535 Then
            Hint("请填写 1 到 65535 之间的端口。", HintType.Red)
            Return False
        End If
        Return True
    End Function

    Private Async Sub BtnHostStart_Click() Handles BtnHostStart.Click
        Dim Room = TextHostRoom.Text.Trim()
        Dim ListenPort, LanPort As Integer
        ' The room is checked once for each port, but OrElse stops after the first failure, so a
        ' bad room name shows its hint only once.
        If Not ReadInput(Room, TextHostPort.Text, ListenPort) OrElse Not ReadInput(Room, TextLanPort.Text, LanPort) Then Return
        Dim Instance = McInstanceSelected
        If Instance Is Nothing Then
            Hint("请先选择一个实例。", HintType.Red)
            Return
        End If
        ' Start stays disabled while hosting is awaited, so a second click cannot open another
        ' room; the Catch turns it back on.
        BtnHostStart.IsEnabled = False
        LabHost.Text = $"正在读取 {Instance.Name} 的模组清单…"
        Try
            Await EnvironmentRoomHostAsync(Instance, Room, ListenPort, LanPort)
            LabHost.Text = $"房间 {Room} 已开设：共享 {Instance.Name} 的模组清单，在端口 {ListenPort} 接受连接并转发到游戏端口 {LanPort}。"
            ' Stop becomes available only after the room was opened successfully.
            BtnHostStop.IsEnabled = True
        Catch ex As Exception
            LabHost.Text = "未开设房间。"
            BtnHostStart.IsEnabled = True
            MyMsgBox(ex.Message, "无法开设房间")
        End Try
    End Sub

    Private Sub BtnHostStop_Click() Handles BtnHostStop.Click
        EnvironmentRoomStop()
        LabHost.Text = "房间已关闭。"
        BtnHostStop.IsEnabled = False
        BtnHostStart.IsEnabled = True
    End Sub

    Private Sub BtnJoin_Click() Handles BtnJoin.Click
        ' Clicks are ignored while an earlier join is still loading.
        If EnvironmentJoinLoader.State = LoadState.Loading Then
            Hint("正在加入房间，请稍候。")
            Return
        End If
        Dim Host = TextJoinHost.Text.Trim()
        Dim Room = TextJoinRoom.Text.Trim()
        Dim Port As Integer
        If Host = "" Then
            Hint("请填写房主地址。", HintType.Red)
            Return
        End If
        If Not ReadInput(Room, TextJoinPort.Text, Port) Then Return
        ' Status text from the join is passed through RunInUi before it is written to LabJoin.
        EnvironmentRoomJoin(Host, Port, Room, Sub(Text) RunInUi(Sub() LabJoin.Text = Text))
    End Sub

End Class
