Imports System.IO
Imports Xunit

Public Class GalleryTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder for each test; Now is read once, so every Shot age is measured from the same
    ''' instant.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateTempSubdirectory("gallery-").FullName
    Private ReadOnly Now As Date = Date.UtcNow

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Writes a one-byte file under screenshots and sets its UTC write time back by age; ordering
    ''' and day filters use that time.
    ''' </summary>
    Private Sub Shot(name As String, age As TimeSpan)
        Dim full = Path.Combine(Root, "screenshots", name)
        Directory.CreateDirectory(Path.GetDirectoryName(full))
        File.WriteAllBytes(full, {1})
        File.SetLastWriteTimeUtc(full, Now - age)
    End Sub

    Private Function Names(page As ScreenshotGalleryPage) As String
        Return String.Join(",", page.Items.Select(Function(item) item.FileName))
    End Function

    <Fact>
    Public Sub ListFilterPageAndFavorite()
        Shot("new.png", TimeSpan.FromHours(1))
        Shot("mid.jpg", TimeSpan.FromDays(3))
        Shot("old.png", TimeSpan.FromDays(10))
        ' Items come newest first. The second argument is a day window (0 for all), then
        ' favourites-only, page index and page size.
        Assert.Equal("new.png,mid.jpg,old.png", Names(GalleryList(Root, 0, False, 0, 60)))
        ' The 7-day window keeps the 1-hour and 3-day shots and drops the 10-day one.
        Assert.Equal("new.png,mid.jpg", Names(GalleryList(Root, 7, False, 0, 60)))
        Dim second = GalleryList(Root, 0, False, 1, 1)
        ' TotalCount counts every match, not just the one item on page 1.
        Assert.Equal(3, second.TotalCount)
        Assert.Equal("mid.jpg", Names(second))

        GallerySetFavorite(Root, "old.png", True)
        Dim favorite = Assert.Single(GalleryList(Root, 0, True, 0, 60).Items)
        Assert.Equal("old.png", favorite.FileName)
        Assert.True(favorite.IsFavorite)
        ' The favourites filter and the day filter combine: old.png is 10 days old, so it falls
        ' outside 7.
        Assert.Empty(GalleryList(Root, 7, True, 0, 60).Items)
        GallerySetFavorite(Root, "old.png", False)
        Assert.Equal(0, GalleryList(Root, 0, True, 0, 60).TotalCount)
    End Sub

    <Fact>
    Public Sub ListArgumentsAndSkippedFiles()
        Assert.Equal(0, GalleryList(Root, 30, False, 0, 60).TotalCount)
        ' The window 1 is refused while 0 and 30 are accepted; page index must be at least 0, and
        ' page size must be from 1 to 60.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GalleryList(Root, 1, False, 0, 60))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GalleryList(Root, 0, False, -1, 60))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GalleryList(Root, 0, False, 0, 0))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() GalleryList(Root, 0, False, 0, 61))
        ' Same time: ordered by name. Other types, reserved device names and subfolders are left out.
        For Each name In {"b.png", "a.PNG", "c.jpeg", "notes.txt", "CON.png", "sub/d.png"}
            Shot(name, TimeSpan.FromHours(1))
        Next
        ' Extensions match regardless of case, and a.PNG comes before b.png because equal times
        ' are ordered by name.
        Assert.Equal("a.PNG,b.png,c.jpeg", Names(GalleryList(Root, 0, False, 0, 60)))
    End Sub

    <Fact>
    Public Sub FavoriteRules()
        Shot("a.png", TimeSpan.Zero)
        ' A missing file and an unsupported type fail with different exceptions.
        Assert.Throws(Of FileNotFoundException)(Sub() GallerySetFavorite(Root, "gone.png", True))
        Assert.Throws(Of InvalidDataException)(Sub() GallerySetFavorite(Root, "notes.txt", True))
        ' A damaged favourites file: the list still shows the screenshots with a warning, and a
        ' new favourite is refused rather than overwriting it.
        Dim record = Path.Combine(Root, ".rainbow-gallery", "favorites.json")
        Directory.CreateDirectory(Path.GetDirectoryName(record))
        ' The unknown "extra" key is what makes this favourites file damaged.
        File.WriteAllText(record, "{""format"":1,""files"":[""a.png""],""extra"":0}")
        Dim page = GalleryList(Root, 0, False, 0, 60)
        Assert.NotNull(page.Warning)
        Assert.False(Assert.Single(page.Items).IsFavorite)
        Assert.Throws(Of InvalidDataException)(Sub() GallerySetFavorite(Root, "a.png", True))
        ' The damaged record is left on disk as it was.
        Assert.Contains("extra", File.ReadAllText(record))
    End Sub
End Class
