Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class SnapshotTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit gives each test its own class instance, so each test works in a fresh temporary
    ''' folder.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateTempSubdirectory("snap-").FullName
    ''' <summary>
    ''' Always is the guard that lets every operation proceed.
    ''' </summary>
    Private ReadOnly Always As Func(Of Boolean) = Function() True

    Public Sub New()
        ' One file for each category the restore can select: saves, mods and configs.
        Write("saves/World/level.dat", "v1")
        Write("mods/a.jar", "a")
        Write("config/a.toml", "x=1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    Private Sub Write(relative As String, text As String)
        Dim full = Path.Combine(Root, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllText(full, text)
    End Sub

    Private Function Read(relative As String) As String
        Dim full = Path.Combine(Root, relative)
        ' Nothing stands for a missing file, which lets the tests check that a file was moved
        ' away.
        Return If(File.Exists(full), File.ReadAllText(full), Nothing)
    End Function

    ''' <summary>The player's changes after the snapshot: a save edited, a mod swapped, a config edited.</summary>
    Private Sub ChangeAll()
        Write("saves/World/level.dat", "v2")
        File.Delete(Path.Combine(Root, "mods/a.jar"))
        Write("mods/b.jar", "b")
        Write("config/a.toml", "x=2")
    End Sub

    <Fact>
    Public Sub CreateListAndRestoreByCategory()
        Dim taken = SnapshotCreate(Root, "手动快照：测试", Always)
        Dim listed = Assert.Single(SnapshotList(Root))
        Assert.Equal(taken.Id, listed.Id)
        Assert.Equal("手动快照：测试", listed.Reason)
        ' 6 is the byte count of "v1", "a" and "x=1", 2 + 1 + 3.
        Assert.Equal(6, listed.TotalBytes)

        ChangeAll()
        ' The restore returns the safety snapshot it took before touching any files.
        Dim safety = SnapshotRestore(Root, taken.Id, SnapshotCategories.Mods, Always)
        ' Mods only: b.jar is moved away and a.jar is back, saves and config stay changed.
        Assert.Equal("a", Read("mods/a.jar"))
        Assert.Null(Read("mods/b.jar"))
        Assert.Equal("v2", Read("saves/World/level.dat"))
        Assert.Equal("x=2", Read("config/a.toml"))
        ' The safety snapshot taken before the restore is listed too.
        Assert.StartsWith("恢复前自动备份", safety.Reason)
        ' The list now holds the original snapshot and that safety snapshot.
        Assert.Equal(2, SnapshotList(Root).Count)
        ' Categories combine with Or; mods/a.jar stays from the earlier restore.
        SnapshotRestore(Root, taken.Id, SnapshotCategories.Saves Or SnapshotCategories.Configs, Always)
        Assert.Equal("v1", Read("saves/World/level.dat"))
        Assert.Equal("x=1", Read("config/a.toml"))
        Assert.Equal("a", Read("mods/a.jar"))
    End Sub

    <Fact>
    Public Sub BadCategoriesIdsAndFalseGuardAreRefused()
        Dim taken = SnapshotCreate(Root, "", Always)
        ' An empty reason is replaced with the default reason text.
        Assert.Equal("手动快照", taken.Reason)
        ' 0 selects no category and 8 lies outside the defined flags, so both are refused, as is
        ' an id that climbs out with "../".
        Assert.Throws(Of ArgumentException)(Function() SnapshotRestore(Root, taken.Id, 0, Always))
        Assert.Throws(Of ArgumentException)(Function() SnapshotRestore(Root, taken.Id, CType(8, SnapshotCategories), Always))
        Assert.Throws(Of ArgumentException)(Function() SnapshotRestore(Root, "../" & taken.Id, SnapshotCategories.Mods, Always))
        ChangeAll()
        ' A guard returning False stops both create and restore with an IOException before
        ' anything changes.
        Assert.Throws(Of IOException)(Function() SnapshotCreate(Root, "x", Function() False))
        Assert.Throws(Of IOException)(Function() SnapshotRestore(Root, taken.Id, SnapshotCategories.Mods, Function() False))
        Assert.Single(SnapshotList(Root))
        Assert.Equal("b", Read("mods/b.jar"))
    End Sub

    <Fact>
    Public Sub GuardTurningFalseMidRestoreRollsBack()
        Dim taken = SnapshotCreate(Root, "x", Always)
        ChangeAll()
        ' The guard fails once, at the first check after the mods step put a.jar back.
        Dim tripped = False
        ' The guard passes until mods/a.jar is back, fails once, and then passes again.
        Dim guard = Function()
                        If tripped OrElse Not File.Exists(Path.Combine(Root, "mods/a.jar")) Then Return True
                        tripped = True
                        Return False
                    End Function
        ' Mods and Configs are both chosen; the failure comes after the mods step and before
        ' configs is done.
        Dim ex = Assert.Throws(Of IOException)(Function() SnapshotRestore(Root, taken.Id, SnapshotCategories.Mods Or SnapshotCategories.Configs, guard))
        Assert.StartsWith("恢复未完成", ex.Message)
        Assert.True(tripped)
        ' The rollback brings back b.jar, removes a.jar again and leaves the config unchanged.
        Assert.Equal("b", Read("mods/b.jar"))
        Assert.Null(Read("mods/a.jar"))
        Assert.Equal("x=2", Read("config/a.toml"))
        ' The rolled-back transaction does not block the next operation.
        SnapshotRestore(Root, taken.Id, SnapshotCategories.Mods, Always)
        Assert.Equal("a", Read("mods/a.jar"))
    End Sub

    <Fact>
    Public Sub TamperedOrForeignSnapshotsAreRefused()
        Dim taken = SnapshotCreate(Root, "x", Always)
        Dim folder = Path.Combine(SnapshotStoragePath(Root), taken.Id)
        ChangeAll()
        ' Same length, other bytes: the payload check stops the restore before any game file moves.
        File.WriteAllText(Path.Combine(folder, "payload/mods/a.jar"), "z")
        Assert.Throws(Of InvalidDataException)(Function() SnapshotRestore(Root, taken.Id, SnapshotCategories.Mods, Always))
        Assert.Equal("b", Read("mods/b.jar"))
        ' A manifest naming another instance root is left out of the list and cannot be restored.
        Dim manifest = JObject.Parse(File.ReadAllText(Path.Combine(folder, "manifest.json")))
        ' Pointing InstanceRoot at another root makes the snapshot foreign to this instance.
        manifest("InstanceRoot") = Root & "2"
        File.WriteAllText(Path.Combine(folder, "manifest.json"), manifest.ToString)
        Assert.Empty(SnapshotList(Root))
        Assert.Throws(Of InvalidDataException)(Function() SnapshotRestore(Root, taken.Id, SnapshotCategories.Mods, Always))
    End Sub

    <Fact>
    Public Sub UnfinishedRestoreOrHeldLockBlocksOperations()
        Dim storage = SnapshotStoragePath(Root)
        ' A hand-made transaction folder imitates a restore that stopped partway through.
        Dim transaction = Path.Combine(storage, "restore-1")
        Directory.CreateDirectory(transaction)
        File.WriteAllText(Path.Combine(transaction, "recovery.json"), "{""status"":""installing:mods""}")
        ' While recovery.json shows an installing status, creating a snapshot is refused; once it
        ' says rolled_back, creating works.
        Assert.Throws(Of IOException)(Function() SnapshotCreate(Root, "x", Always))
        File.WriteAllText(Path.Combine(transaction, "recovery.json"), "{""status"":""rolled_back""}")
        SnapshotCreate(Root, "x", Always)
        ' FileShare.None holds the operation lock open, so another create cannot take it.
        Using held As New FileStream(Path.Combine(storage, "operation.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Assert.Throws(Of IOException)(Function() SnapshotCreate(Root, "x", Always))
        End Using
        ' Only the snapshot created while the transaction was rolled back exists.
        Assert.Single(SnapshotList(Root))
    End Sub
End Class
