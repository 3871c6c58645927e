Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PCL
Imports Xunit

Public Class RoomTests

    ''' <summary>Serves room-one on a loopback port, forwarding other connections to LanPort.</summary>
    Private Shared Function Host(Json As String, LanPort As Integer, Token As CancellationToken) As (Port As Integer, Serving As Task)
        ' Port 0 lets the system pick a free loopback port, which is read back from LocalEndpoint
        ' after Start so that callers know where to connect.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        ' The listener goes to EnvironmentRoomServeAsync, and the returned task is what each test
        ' awaits after cancelling Token, to be sure the room has stopped.
        Return (CType(Listener.LocalEndpoint, IPEndPoint).Port, EnvironmentRoomServeAsync(Listener, "room-one", Json, LanPort, Token))
    End Function

    <Fact>
    Public Async Function JoinerReadsTheManifestTheRoomShares() As Task
        ' The mod jar holds plain text, and the test still expects the manifest to list it by its
        ' relative path.
        Dim Folder = InstanceTests.MakeGameFolder()
        Directory.CreateDirectory(Path.Combine(Folder, "mods"))
        File.WriteAllText(Path.Combine(Folder, "mods", "alpha.jar"), "not a zip")
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        ' The serialized inspection result is served verbatim as the room's manifest JSON.
        Dim Json = EnvironmentSerialize(ModPreflight.EnvironmentInspectInstance(Instance, True, CancellationToken.None))
        Using Closing As New CancellationTokenSource
            ' Only the query path runs in this test, so the forwarding port is simply 1.
            Dim Room = Host(Json, 1, Closing.Token)
            Dim Result = Await EnvironmentQueryAsync("127.0.0.1", Room.Port, "room-one", "localhost", CancellationToken.None)
            Assert.True(Result.Available, Result.Message)
            ' The version and the forge loader entry come from the instance folder built by
            ' InstanceTests.MakeGameFolder; Assert.Single also demands exactly one mod.
            Assert.Equal({"1.20.1", "47.2.0", "alpha.jar"}, {Result.Manifest.MinecraftVersion, Result.Manifest.Loaders("forge"), Assert.Single(Result.Manifest.Mods).RelativePath})
            ' Cancelling and then awaiting Serving ends the listener before the temporary folder
            ' is deleted.
            Closing.Cancel()
            Await Room.Serving
        End Using
        Directory.Delete(Folder, True)
    End Function

    <Fact>
    Public Sub JoinerClonesAnIsolatedRoomInstanceOrCancelsQuietly()
        Dim Folder = InstanceTests.MakeGameFolder()
        Directory.CreateDirectory(Path.Combine(Folder, "mods"))
        File.WriteAllText(Path.Combine(Folder, "mods", "alpha.jar"), "not a zip")
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        Dim Room = CloneEnvironmentRoomInstance(Instance, "room-one", CancellationToken.None)
        ' The clone's version folder doubles as its game folder, so its mods land inside it, as
        ' the next check shows.
        Assert.Equal(Room.PathVersion, Room.PathIndie)
        Assert.True(File.Exists(Path.Combine(Room.PathIndie, "mods", "alpha.jar")))
        ' A cancel during the copy stays a cancel, which the join ends quietly.
        Using Cancelled As New CancellationTokenSource
            Cancelled.Cancel()
            ' With the token already cancelled, the clone must fail with
            ' OperationCanceledException and no other error.
            Assert.Throws(Of OperationCanceledException)(Function() CloneEnvironmentRoomInstance(Instance, "room-one", Cancelled.Token))
        End Using
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Async Function OtherConnectionsReachTheGameUntilTheRoomCloses() As Task
        ' A listener on another free port plays the game server that non-query connections are
        ' relayed to.
        Dim Game As New TcpListener(IPAddress.Loopback, 0)
        Game.Start()
        ' The 10000 ms timeout bounds every await, so a relay that hangs fails the test instead of
        ' blocking it.
        Using Closing As New CancellationTokenSource, Timeout As New CancellationTokenSource(10000), Player As New TcpClient
            Dim Room = Host(Nothing, CType(Game.LocalEndpoint, IPEndPoint).Port, Closing.Token)
            ' A 3-byte first packet that is no environment query, then more bytes of the session.
            Dim Sent As Byte() = {3, 0, 1, 2, 9, 8, 7}
            Await Player.ConnectAsync(IPAddress.Loopback, Room.Port)
            Await Player.GetStream().WriteAsync(Sent, Timeout.Token)
            Using Server = Await Game.AcceptTcpClientAsync(Timeout.Token)
                Dim Received(Sent.Length - 1) As Byte
                Await Server.GetStream().ReadExactlyAsync(Received, Timeout.Token)
                ' All seven bytes arrive unchanged, including the first packet the room had to
                ' inspect before forwarding.
                Assert.Equal(Sent, Received)
                Await Server.GetStream().WriteAsync(New Byte() {42}, Timeout.Token)
                ' One byte read back into Received(0) checks the game-to-player direction.
                Await Player.GetStream().ReadExactlyAsync(Received, 0, 1, Timeout.Token)
                Assert.Equal(42, Received(0))
                ' Closing the room stops the listener and ends both sides of the relayed connection.
                Closing.Cancel()
                Await Room.Serving
                ' A read that returns 0 is an orderly end of stream, seen on both the player and
                ' the game side.
                Assert.Equal(0, Await Player.GetStream().ReadAsync(Received, Timeout.Token))
                Assert.Equal(0, Await Server.GetStream().ReadAsync(Received, Timeout.Token))
                Using Late As New TcpClient
                    ' The connection is refused because the listener stopped with the room.
                    Await Assert.ThrowsAsync(Of SocketException)(Function() Late.ConnectAsync(IPAddress.Loopback, Room.Port))
                End Using
            End Using
        End Using
        Game.Stop()
    End Function

End Class
