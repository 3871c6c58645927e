Imports System.IO
Imports Xunit

''' <summary>
''' The tests run real /bin/sh processes in place of the game, so they need a Unix-like system.
''' </summary>
Public Class LaunchTests

    <Fact>
    Public Sub LaunchRecordsTheGameSessionWithItsExitStatus()
        Dim Folder = InstanceTests.MakeGameFolder()
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        ' Any program stands in for the game; this one prints a line and exits with code 3.
        Dim LogLines As New List(Of String)
        ' McLaunchProcess starts the program in the instance's game folder and adds each output
        ' line to LogLines.
        Dim GameProcess = McLaunchProcess("/bin/sh", "-c ""echo game output; sleep 0.5; exit 3""", Instance.PathIndie, LogLines)
        ' McLaunchWatch waits for the exit and returns the exit code, recording a session under
        ' PathIndie.
        Assert.Equal(3, McLaunchWatch(Instance, GameProcess))
        Dim Record = Assert.Single(PerformanceSessionList(Instance.PathIndie))
        ' A non-zero exit is recorded as crashed, with the code and the instance name.
        Assert.Equal({"crashed", "3", "Pack"}, {Record.Status, CStr(Record.ExitCode), Record.InstanceName})
        Assert.Contains("game output", LogLines)
    End Sub

    <Fact>
    Public Sub LaunchArgumentsFillThePlaceholdersOfTheVersionJson()
        Dim Folder = InstanceTests.MakeGameFolder()
        ' The vanilla arguments stand in the parent; the loader's own JSON only adds to them.
        Dim ParentPath = Path.Combine(Folder, "versions", "1.20.1", "1.20.1.json")
        Dim Parent = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(ParentPath))
        ' The placeholders stand for the classpath, player name, version name, asset index and
        ' UUID, filled in at launch.
        Parent("arguments") = Newtonsoft.Json.Linq.JObject.Parse("{""jvm"":[""-cp"",""${classpath}""]," &
            """game"":[""--username"",""${auth_player_name}"",""--version"",""${version_name}"",""--assetIndex"",""${assets_index_name}"",""--uuid"",""${auth_uuid}""]}")
        File.WriteAllText(ParentPath, Parent.ToString())
        File.WriteAllText(Path.Combine(Folder, "versions", "Pack", "Pack.json"),
            "{""id"":""Pack"",""inheritsFrom"":""1.20.1"",""mainClass"":""a.Main"",""assetIndex"":{""id"":""5""},""arguments"":{" &
            """jvm"":[{""rules"":[{""action"":""allow"",""os"":{""name"":""osx""}}],""value"":""-XstartOnFirstThread""}]," &
            """game"":[{""rules"":[{""action"":""allow"",""features"":{""is_demo_user"":true}}],""value"":""--demo""},""--fml.forgeVersion"",""47.2.0""]}}")
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        Dim Login As New McLoginResult With {.Name = "Alex", .Uuid = McLoginOfflineUuid("Alex"), .AccessToken = "t", .ClientToken = "c"}
        ' The third argument is the memory in GB: 2 becomes -Xmx2048m.
        Dim Arguments = McLaunchArguments(Instance, Login, 2)
        Dim ClassPath = String.Join(Path.PathSeparator, McLibListGet(Instance, True).Select(Function(l) l.LocalPath))
        ' The rule-gated arguments are dropped on this system and for a non-demo user. The child's
        ' pair follows the parent's, ${version_name} becomes the child id Pack, and the asset
        ' index 5 comes from the child JSON.
        Assert.Equal($"-Xmx2048m -cp {ClassPath} a.Main --username Alex --version Pack --assetIndex 5 --uuid {Login.Uuid} --fml.forgeVersion 47.2.0", Arguments)
    End Sub

End Class
