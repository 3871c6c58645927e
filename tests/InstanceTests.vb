Imports System.IO
Imports System.Threading
Imports Xunit

' Settings, the selected folder and the snapshot gate are process-wide, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds its own game folder with MakeGameFolder, which also points the process-wide
''' LaunchFolderSelect setting at it.
''' </summary>
Public Class InstanceTests

    ''' <summary>
    ''' A game folder with a vanilla 1.20.1 version and a Forge instance that inherits from it.
    ''' </summary>
    Friend Shared Function MakeGameFolder() As String
        Dim Folder = Path.Combine(Path.GetTempPath(), "pcl-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "versions", "1.20.1"))
        ' The vanilla JSON has one library with an explicit artifact path and one macOS-only
        ' natives library, used to check the OS rules.
        File.WriteAllText(Path.Combine(Folder, "versions", "1.20.1", "1.20.1.json"),
            "{""id"":""1.20.1"",""mainClass"":""net.minecraft.client.main.Main"",""libraries"":[" &
            "{""name"":""com.mojang:brigadier:1.1.8"",""downloads"":{""artifact"":{""path"":""com/mojang/brigadier/1.1.8/brigadier-1.1.8.jar""}}}," &
            "{""name"":""org.lwjgl:lwjgl:3.3.1:natives-macos"",""rules"":[{""action"":""allow"",""os"":{""name"":""osx""}}]}]}")
        Directory.CreateDirectory(Path.Combine(Folder, "versions", "Pack"))
        ' The Forge library has no download path, so its file location must come from its Maven
        ' coordinate.
        File.WriteAllText(Path.Combine(Folder, "versions", "Pack", "Pack.json"),
            "{""id"":""Pack"",""inheritsFrom"":""1.20.1"",""mainClass"":""cpw.mods.bootstraplauncher.BootstrapLauncher""," &
            """libraries"":[{""name"":""net.minecraftforge:forge:1.20.1-47.2.0""}]}")
        Setup.Set("LaunchFolderSelect", Folder)
        Return Folder
    End Function

    <Fact>
    Public Sub InstanceLoadsVersionFolderWithInheritanceAndIsolation()
        Dim Folder = MakeGameFolder()
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        Assert.Equal(McInstanceState.Normal, Instance.State)
        Assert.Equal("1.20.1", Instance.Version.VanillaName)
        ' The loader and its version are read from the forge library coordinate 1.20.1-47.2.0,
        ' with the game-version prefix removed.
        Assert.Equal(PCLCS.ModLoaders.Forge, Instance.Version.ModLoaders)
        Assert.Equal("47.2.0", Instance.Version.ModLoaderVersions(PCLCS.ModLoaders.Forge))
        Assert.True(Instance.Modable)
        Assert.Equal(Path.Combine(Folder, "versions", "Pack", "Pack.json"), Instance.GetJsonPath())
        ' Not isolated: the game folder; isolated: the version folder.
        Assert.Equal(Folder & Path.DirectorySeparatorChar, Instance.PathIndie)
        Setup.Set("VersionArgumentIndieV2", True, Version:=Instance)
        Assert.Equal(Instance.PathVersion, Instance.PathIndie)
        ' A version-scoped setting is stored in the version folder's PCL/Setup.ini.
        Assert.Contains("VersionArgumentIndieV2:True", File.ReadAllText(Path.Combine(Instance.PathVersion, "PCL", "Setup.ini")))
        ' Libraries of both JSON files for this system, the main jar of the vanilla version last.
        Dim Libraries = McLibListGet(Instance, True)
        Dim LibraryFolder = Path.Combine(Folder, "libraries", "")
        Assert.Equal({Path.Combine(LibraryFolder, "net", "minecraftforge", "forge", "1.20.1-47.2.0", "forge-1.20.1-47.2.0.jar"),
                      Path.Combine(LibraryFolder, "com", "mojang", "brigadier", "1.1.8", "brigadier-1.1.8.jar"),
                      Path.Combine(Folder, "versions", "1.20.1", "1.20.1.jar")}, Libraries.Select(Function(l) l.LocalPath))
        ' Both version folders are listed as instances.
        Assert.Equal({"1.20.1", "Pack"}, McInstanceListGet().Select(Function(i) i.Name))
    End Sub

    <Fact>
    Public Sub InstanceWithBrokenInheritanceIsInErrorState()
        Dim Folder = MakeGameFolder()
        ' The parent 1.19 does not exist, so inheritance cannot resolve.
        File.WriteAllText(Path.Combine(Folder, "versions", "Pack", "Pack.json"), "{""id"":""Pack"",""inheritsFrom"":""1.19""}")
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        ' Loading still completes: the failure becomes the Error state with the missing parent
        ' named in Info, instead of an exception.
        Assert.True(Instance.IsLoaded)
        Assert.Equal(McInstanceState.Error, Instance.State)
        Assert.Contains("1.19", Instance.Info)
    End Sub

    <Fact>
    Public Sub SettingsRoundTripAndForceReload()
        Dim Folder = MakeGameFolder()
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Setup.Set("VersionRam", 6.5, Version:=Instance)
        ' Changed on disk behind the cache: seen only once the folder's cache is dropped and the value reloaded.
        File.WriteAllText(Path.Combine(Instance.PathVersion, "PCL", "Setup.ini"), "VersionRam:3" & vbLf)
        ' With the second argument False the cached 6.5 is returned, not the value now on disk.
        Assert.Equal(6.5, Setup.Load("VersionRam", False, Instance))
        IniClearDirectoryCache(Folder)
        ' After IniClearDirectoryCache, a forced load reads 3 back from the file.
        Assert.Equal(3.0, Setup.Load("VersionRam", True, Instance))
    End Sub

    <Fact>
    Public Sub PresetPreviewApplyHistoryRestore()
        Dim Root = Path.Combine(MakeGameFolder(), "versions", "Pack")
        Dim Original = "version:3465" & vbLf & "renderDistance:32" & vbLf & "simulationDistance:32" & vbLf & "maxFps:260" & vbLf
        File.WriteAllText(Path.Combine(Root, "options.txt"), Original)
        Dim Plan = PerformancePresetPreview(Root, "1.20.1", "smooth")
        ' The preview lists each option it would change together with its current value.
        Assert.Contains(Plan.Changes, Function(c) c.Key = "renderDistance" AndAlso c.Before = "32")
        Dim Receipt = PerformancePresetApply(Plan)
        Assert.NotEqual(Original, File.ReadAllText(Path.Combine(Root, "options.txt")))
        ' Applying records a receipt that becomes the folder's active preset and a history entry.
        Assert.Equal(Receipt.Id, PerformancePresetActive(Root).Id)
        Assert.Equal("applied", PerformancePresetHistory(Root).Single().Status)
        PerformancePresetRestore(Root, Receipt.Id)
        ' Restoring brings back options.txt byte for byte, clears the active preset and marks the
        ' history entry restored.
        Assert.Equal(Original, File.ReadAllText(Path.Combine(Root, "options.txt")))
        Assert.Null(PerformancePresetActive(Root))
        Assert.Equal("restored", PerformancePresetHistory(Root).Single().Status)
    End Sub

    <Fact>
    Public Sub PreflightInspectsTheInstancesLoaderAndMods()
        Dim Folder = MakeGameFolder()
        File.WriteAllText(Path.Combine(Folder, "versions", "Pack", "Pack.json"),
            "{""id"":""Pack"",""inheritsFrom"":""1.20.1"",""libraries"":[{""name"":""net.fabricmc:fabric-loader:0.15.0""}]}")
        Directory.CreateDirectory(Path.Combine(Folder, "mods"))
        Using Zip = Compression.ZipFile.Open(Path.Combine(Folder, "mods", "alpha.jar"), Compression.ZipArchiveMode.Create)
            Using Writer As New StreamWriter(Zip.CreateEntry("fabric.mod.json").Open())
                Writer.Write("{""schemaVersion"":1,""id"":""alpha"",""version"":""1.0.0"",""depends"":{""beta"":""*"",""minecraft"":""1.20.x"",""fabricloader"":"">=0.14""}}")
            End Using
        End Using
        Dim Instance As New McInstance(Path.Combine(Folder, "versions", "Pack"))
        Instance.Load()
        Dim Manifest = ModPreflight.EnvironmentInspectInstance(Instance, False, CancellationToken.None)
        Assert.Equal("1.20.1", Manifest.MinecraftVersion)
        Assert.Equal("0.15.0", Manifest.Loaders("fabric"))
        ' Only the missing mod is reported: the game and loader versions satisfy the others.
        Dim Finding = Assert.Single(EnvironmentPreflight(Manifest))
        ' Minecraft 1.20.1 meets 1.20.x and loader 0.15.0 meets >=0.14, so only beta is reported
        ' missing.
        Assert.Equal({"dependency_missing", "alpha"}, {Finding.Code, Finding.ModId})
        Assert.Contains("beta", Finding.Message)
    End Sub

    <Fact>
    Public Sub SnapshotOperationRefusesASecondOperationOnTheSameRoot()
        Dim Root = MakeGameFolder()
        ' While this operation is held, the gate for this root stays closed to other threads and
        ' to launches.
        Using ModSnapshotIntegration.SnapshotOperation(Root)
            ' The same thread may nest; another thread is refused at once.
            ModSnapshotIntegration.SnapshotOperation(Root).Dispose()
            Dim Refused As Exception = Nothing
            Dim Other As New Thread(Sub()
                                        Try
                                            ' The trailing separator still names the same root, so
                                            ' this second thread is refused.
                                            ModSnapshotIntegration.SnapshotOperation(Root & Path.DirectorySeparatorChar)
                                        Catch ex As Exception
                                            Refused = ex
                                        End Try
                                    End Sub)
            Other.Start()
            Other.Join()
            Assert.IsType(Of InvalidOperationException)(Refused)
            ' A refused launch returns False without running its callback.
            Assert.False(ModSnapshotIntegration.SnapshotTryStartLaunch(Sub() Throw New Exception("launch must not start")))
        End Using
        Dim Launched = False
        ' Once the operation is disposed, the launch is allowed and its callback has run before
        ' the call returns.
        Assert.True(ModSnapshotIntegration.SnapshotTryStartLaunch(Sub() Launched = True))
        Assert.True(Launched)
    End Sub

End Class
