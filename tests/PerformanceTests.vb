Imports System.IO
Imports Xunit

Public Class PerformanceTests
    Implements IDisposable

    Private ReadOnly Root As String = Directory.CreateTempSubdirectory("perf-").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>Any program stands in for the game.</summary>
    Private Shared Function StartGame(script As String) As Process
        Return Process.Start("/bin/sh", {"-c", script})
    End Function

    <Fact>
    Public Sub SessionIsRecordedAndListed()
        File.WriteAllText(Path.Combine(Root, "options.txt"), "fov:70")
        Dim hash = PerformanceOptionsSha256(Root)
        Using game = StartGame("sleep 1")
            Dim handle = PerformanceSessionStart(Root, "测试实例", game, "balanced", "均衡", "r1", hash)
            PerformanceSessionWindowReady(handle)
            PerformanceSessionFinish(handle, "completed")
        End Using
        Dim record = Assert.Single(PerformanceSessionList(Root))
        Assert.Equal("completed", record.Status)
        Assert.Equal(0, record.ExitCode)
        Assert.Equal("测试实例", record.InstanceName)
        Assert.Equal("均衡", record.PlanName)
        Assert.Equal(hash, record.OptionsSha256)
        Assert.True(record.StartupMilliseconds > 0)
        Assert.NotNull(record.EndedUtc)
    End Sub

    <Fact>
    Public Sub CompletedIsTrustedOnlyForAZeroExit()
        ' Still running when the wait ends: interrupted, with one last sample taken.
        Using game = StartGame("exec sleep 5")
            Dim handle = PerformanceSessionStart(Root, "x", game)
            PerformanceSessionWindowReady(handle)
            Threading.Thread.Sleep(300)
            PerformanceSessionFinish(handle, "completed", 0)
            game.Kill()
            ' The status is checked even for an ended session.
            Assert.Throws(Of ArgumentException)(Sub() PerformanceSessionEnd(handle, "done"))
        End Using
        Dim live = Assert.Single(PerformanceSessionList(Root))
        Assert.Equal("interrupted", live.Status)
        Assert.NotNull(live.CollectionWarning)
        Assert.Equal(1, live.PostReadySampleCount)
        Assert.True(Assert.Single(live.Samples).WorkingSetBytes > 0)

        Using game = StartGame("sleep 0.5; exit 3")
            Dim handle = PerformanceSessionStart(Root, "x", game)
            PerformanceSessionFinish(handle, "completed")
        End Using
        Dim crashed = PerformanceSessionList(Root).Single(Function(item) item.Status <> "interrupted")
        Assert.Equal("crashed", crashed.Status)
        Assert.Equal(3, crashed.ExitCode)
    End Sub

    <Fact>
    Public Sub StartRules()
        ' No options.txt, so the expected hash cannot match and the plan fields are dropped.
        Using game = StartGame("exec sleep 5")
            Dim handle = PerformanceSessionStart(Root, "x", game, "smooth", "流畅", "r1", "abc")
            ' A repeated start for the same process returns the registered handle.
            Assert.Same(handle, PerformanceSessionStart(Root, "x", game))
            Dim record = Assert.Single(PerformanceSessionList(Root))
            Assert.Equal("collecting", record.Status)
            Assert.Null(record.PlanName)
            game.Kill() : game.WaitForExit()
            ' The game died without Finish: the list reports it interrupted, end time unknown.
            record = Assert.Single(PerformanceSessionList(Root))
            Assert.Equal("interrupted", record.Status)
            Assert.Null(record.EndedUtc)
            PerformanceSessionFinish(handle, "cancelled")
        End Using
        Assert.Equal("cancelled", Assert.Single(PerformanceSessionList(Root)).Status)

        ' Exited before collection began: recorded as crashed, with a warning.
        Using game = StartGame("sleep 0.3; exit 1")
            ' Start time read while alive; it cannot be read from /proc after the exit.
            Dim unused = game.StartTime
            game.WaitForExit()
            PerformanceSessionStart(Root, "x", game)
        End Using
        Dim early = PerformanceSessionList(Root).Single(Function(item) item.Status = "crashed")
        Assert.NotNull(early.CollectionWarning)
        Assert.Equal(1, early.ExitCode)
    End Sub

    <Fact>
    Public Sub ListSkipsForeignFiles()
        Dim sessions = Path.Combine(Root, ".rainbow-performance", "sessions")
        Directory.CreateDirectory(sessions)
        File.WriteAllText(Path.Combine(sessions, "notes.json"), "{}")
        ' The id inside must equal the file name.
        File.WriteAllText(Path.Combine(sessions, "20250101-000000-" & New String("a"c, 32) & ".json"), "{""Id"":""other"",""Status"":""completed""}")
        Assert.Empty(PerformanceSessionList(Root))
        Assert.Throws(Of DirectoryNotFoundException)(Function() PerformanceSessionList(Path.Combine(Root, "missing")))
    End Sub
End Class
