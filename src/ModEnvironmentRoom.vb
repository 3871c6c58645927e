Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports MeloongCore

''' <summary>
''' 联机房间：房主共享实例的模组清单并把其余连接转发给游戏的局域网端口；加入者先对齐模组再启动游戏。
''' </summary>
Public Module ModEnvironmentRoom

    ''' <summary>
    ''' 加入房间的任务：查询房主环境、对齐模组、启动实例。
    ''' </summary>
    Public ReadOnly EnvironmentJoinLoader As New LoaderTask("联机环境对齐")

    ''' <summary>
    ''' 正在开设的房间，关闭房间时取消；未开设时为 Nothing。
    ''' </summary>
    Private HostCancel As CancellationTokenSource

#Region "房主"
    ''' <summary>
    ''' 开设房间：LanPort 须由启动器为该实例启动的游戏进程监听。读取该实例的模组清单后在 ListenPort 上接受连接。
    ''' </summary>
    Public Async Function EnvironmentRoomHostAsync(Instance As McInstance, Room As String, ListenPort As Integer, LanPort As Integer) As Task
        ' Candidates are live processes from GameProcesses, which McLaunchStart fills under the
        ' same lock. Each must have a working directory equal to the instance's PathIndie, the
        ' directory McLaunchStart starts the game in.
        Dim Games As Process()
        SyncLock GameProcesses
            Games = GameProcesses.Where(Function(p) Not p.HasExited AndAlso p.StartInfo.WorkingDirectory = Instance.PathIndie).ToArray()
        End SyncLock
        ' Hosting is refused unless one of those processes owns LanPort, so connections are
        ' relayed only to a game this launcher started for this instance.
        If Not Games.Any(Function(p) EnvironmentPortOwnedByProcess(LanPort, p.Id)) Then
            Throw New InvalidOperationException($"端口 {LanPort} 不是由启动器启动的 {Instance.Name} 在监听。请先启动该实例，在游戏中对局域网开放，再填写游戏显示的端口。")
        End If
        ' The manifest is built and serialized once, off the calling thread, and every environment
        ' query to this room gets the same string.
        Dim Json = Await Task.Run(Function() EnvironmentSerialize(ModPreflight.EnvironmentInspectInstance(Instance, True, CancellationToken.None)))
        Dim Listener = TcpListener.Create(ListenPort)
        Listener.Start()
        ' The token source is kept for EnvironmentRoomStop. The serving task is not awaited, so
        ' this method completes as soon as the port is listening.
        HostCancel = New CancellationTokenSource
        Dim Serving = EnvironmentRoomServeAsync(Listener, Room, Json, LanPort, HostCancel.Token)
    End Function

    ''' <summary>
    ''' 关闭房间：停止监听并断开所有连接。
    ''' </summary>
    Public Sub EnvironmentRoomStop()
        ' Cancelling ends the accept loop, which stops the listener, and every relay sharing the
        ' token. With no room open this does nothing.
        HostCancel?.Cancel()
        HostCancel = Nothing
    End Sub

    ''' <summary>
    ''' 在已开始监听的 Listener 上接受连接，直到 Token 取消；取消时停止监听，各连接随之断开。
    ''' </summary>
    Public Async Function EnvironmentRoomServeAsync(Listener As TcpListener, Room As String, ManifestJson As String, LanPort As Integer, Token As CancellationToken) As Task
        Try
            Do
                Dim Client = Await Listener.AcceptTcpClientAsync(Token)
                ' The relay is not awaited, so each connection runs on its own while the loop goes
                ' straight back to accepting.
                Dim Relay = EnvironmentRoomRelayAsync(Client, Room, ManifestJson, LanPort, Token)
            Loop
        Catch ex As OperationCanceledException
        Finally
            ' Cancellation is the normal way out of the loop. Finally stops the listener on that
            ' path and on any other failure.
            Listener.Stop()
        End Try
    End Function

    ''' <summary>
    ''' 处理一个连接：环境查询由 EnvironmentTryReplyAsync 回答，其余连接连同已读取的首个数据包转发给 127.0.0.1 的游戏局域网端口。
    ''' </summary>
    Private Async Function EnvironmentRoomRelayAsync(Client As TcpClient, Room As String, ManifestJson As String, LanPort As Integer, Token As CancellationToken) As Task
        Dim Game As New TcpClient
        Try
            Dim Stream = Client.GetStream()
            Dim First = Await ReadFirstPacketAsync(Stream, Token)
            If Await EnvironmentTryReplyAsync(Stream, First, Room, ManifestJson, Token) Then Return
            Await Game.ConnectAsync(IPAddress.Loopback, LanPort, Token)
            Dim GameStream = Game.GetStream()
            ' The first packet was already taken from the client, so it is sent to the game before
            ' copying starts, which keeps the byte stream intact.
            Await GameStream.WriteAsync(First, Token)
            ' 任一方向结束即断开两端，另一方向随之结束；关闭房间时两个方向都因 Token 取消而结束。
            Dim Copies = {Stream.CopyToAsync(GameStream, Token), GameStream.CopyToAsync(Stream, Token)}
            Await Task.WhenAny(Copies)
            Client.Close()
            Game.Close()
            ' After both sockets close, the remaining copy ends or fails. Awaiting both surfaces
            ' that, and any resulting exception is logged in Catch.
            Await Task.WhenAll(Copies)
        Catch ex As Exception
            Logger.Log(ex, "房间连接已断开", LogLevel.Trace, LogBehavior.None)
        Finally
            Client.Close()
            Game.Close()
        End Try
    End Function

    ''' <summary>
    ''' 读取连接的首个数据包，连同长度前缀一起返回，即 EnvironmentTryReplyAsync 所需的形式。
    ''' </summary>
    Private Async Function ReadFirstPacketAsync(Stream As Stream, Token As CancellationToken) As Task(Of Byte())
        Dim Packet As New List(Of Byte)
        Dim Current(0) As Byte
        Dim Length = 0
        Do
            ' This is checked before each read, so a fifth prefix byte that still has its
            ' continuation bit set is refused.
            If Packet.Count = 5 Then Throw New InvalidDataException("首个数据包的长度前缀无效。")
            If Await Stream.ReadAsync(Current, 0, 1, Token) <> 1 Then Throw New EndOfStreamException()
            ' The length prefix is a VarInt: 7 bits per byte, lowest group first, with the high
            ' bit meaning more bytes follow. Bytes &H8F &H01 give 15 Or (1 << 7) = 143.
            Length = Length Or ((Current(0) And 127) << (7 * Packet.Count))
            Packet.Add(Current(0))
        Loop While (Current(0) And 128) <> 0
        ' 首个数据包是握手包，远短于 4096 字节；更长的也不会是环境查询。
        If Length < 1 OrElse Length > 4096 Then Throw New InvalidDataException("首个数据包的长度无效。")
        Dim Body(Length - 1) As Byte
        Await Stream.ReadExactlyAsync(Body, Token)
        Packet.AddRange(Body)
        Return Packet.ToArray()
    End Function
#End Region

#Region "加入者"
    ''' <summary>
    ''' 加入房间：查询房主的模组清单，对齐当前实例的模组，然后选中并启动对齐后的实例。Progress 在任务线程中收到进度文字。
    ''' </summary>
    Public Sub EnvironmentRoomJoin(Host As String, Port As Integer, Room As String, Progress As Action(Of String))
        EnvironmentJoinLoader.Start(
        Sub()
            ' This is captured so the checks below can tell whether this run was aborted or
            ' replaced by a later Start.
            Dim JoinThread = Thread.CurrentThread
            Progress("正在获取房主的模组清单…")
            ' Blocking waits are acceptable because the work runs on the loader's own background
            ' thread.
            Dim Result = EnvironmentQueryAsync(Host, Port, Room, Host, CancellationToken.None).GetAwaiter().GetResult()
            If EnvironmentJoinLoader.IsCanceledWithThread(JoinThread) Then Return
            If Not Result.Available Then
                Progress(Result.Message)
                MyMsgBox(Result.Message, "无法加入房间")
                Return
            End If
            Dim Instance = RunEnvironmentAlignmentAsync(Result.Manifest, Room, CancellationToken.None, Progress).GetAwaiter().GetResult()
            If EnvironmentJoinLoader.IsCanceledWithThread(JoinThread) Then Return
            If Instance Is Nothing Then
                Progress("未加入房间。")
                Return
            End If
            McInstanceSelected = Instance
            RunInUi(Sub() FrmMain?.RefreshInstances())
            Progress($"正在启动 {Instance.Name}。进入游戏后，在多人游戏中直接连接 {Host}:{Port}。")
            ' The launch runs as McLaunchLoader's own task, so this join task ends while the game
            ' starts. Starting it supersedes any launch already in progress.
            McLaunchLoader.Start(Sub() McLaunchStart(Instance))
        End Sub)
    End Sub
#End Region

End Module
