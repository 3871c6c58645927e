Imports System.IO
Imports Xunit

Public Class LaunchTests

    <Fact>
    Public Sub LaunchRecordsTheGameSessionWithItsExitStatus()
        Dim Folder = InstanceTests.MakeGameFolder()
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        ' Any program stands in for the game; this one prints a line and exits with code 3.
        Dim LogLines As New List(Of String)
        Dim GameProcess = McLaunchProcess("/bin/sh", "-c ""echo game output; sleep 0.5; exit 3""", Instance.PathIndie, LogLines)
        Assert.Equal(3, McLaunchWatch(Instance, GameProcess))
        Dim Record = Assert.Single(PerformanceSessionList(Instance.PathIndie))
        Assert.Equal({"crashed", "3", "Pack"}, {Record.Status, CStr(Record.ExitCode), Record.InstanceName})
        Assert.Contains("game output", LogLines)
    End Sub

    <Fact>
    Public Sub LaunchArgumentsFillThePlaceholdersOfTheVersionJson()
        Dim Folder = InstanceTests.MakeGameFolder()
        File.WriteAllText(Path.Combine(Folder, "versions", "Pack", "Pack.json"),
            "{""id"":""Pack"",""inheritsFrom"":""1.20.1"",""mainClass"":""a.Main"",""assetIndex"":{""id"":""5""},""arguments"":{" &
            """jvm"":[""-cp"",""${classpath}"",{""rules"":[{""action"":""allow"",""os"":{""name"":""osx""}}],""value"":""-XstartOnFirstThread""}]," &
            """game"":[""--username"",""${auth_player_name}"",""--version"",""${version_name}"",""--assetIndex"",""${assets_index_name}"",""--uuid"",""${auth_uuid}""," &
            "{""rules"":[{""action"":""allow"",""features"":{""is_demo_user"":true}}],""value"":""--demo""}]}}")
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        Dim Login As New McLoginResult With {.Name = "Alex", .Uuid = McLoginOfflineUuid("Alex"), .AccessToken = "t", .ClientToken = "c"}
        Dim Arguments = McLaunchArguments(Instance, Login, 2)
        Dim ClassPath = String.Join(Path.PathSeparator, McLibListGet(Instance, True).Select(Function(l) l.LocalPath))
        Assert.Equal($"-Xmx2048m -cp {ClassPath} a.Main --username Alex --version Pack --assetIndex 5 --uuid {Login.Uuid}", Arguments)
    End Sub

End Class
