Imports System.IO
Imports PCL.SchematicNbtType
Imports Xunit
Imports Ref = PCL.SchematicBlockRef
Imports Tag = PCL.SchematicNbtTag
Imports Tags = System.Collections.Generic.Dictionary(Of String, PCL.SchematicNbtTag)

''' <summary>
''' Each test gets a temporary instance folder with schematics/two.litematic: region a (2×2×2, a
''' stone layer, dirt at (0,1,0)) and region b (Size x -2 at Position 5, so origin x 4: a stone, then
''' a chest with its block entity).
''' </summary>
Public Class SchematicTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own temporary
    ''' folder, which Dispose removes.
    ''' </summary>
    Private ReadOnly Root As String = Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Sample As String = Path.Combine(Root, "schematics", "two.litematic")

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(Sample))
        ' T, Vec, Compounds and Region are local shorthands that keep the NBT tree below readable.
        Dim T = Function(kind As SchematicNbtType, value As Object) New Tag(kind, value)
        Dim Vec = Function(x As Integer, y As Integer, z As Integer) T(CompoundTag, New Tags From {{"x", T(IntTag, x)}, {"y", T(IntTag, y)}, {"z", T(IntTag, z)}})
        ' The list keeps ElementType CompoundTag even when items is empty, as it is for region a's
        ' TileEntities.
        Dim Compounds = Function(items As IEnumerable(Of Tag)) T(ListTag, New SchematicNbtList With {.ElementType = CompoundTag, .Items = items.ToList()})
        ' Each region packs all its cells into a single long, which is enough for 8 cells of 2
        ' bits.
        Dim Region = Function(position As Tag, size As Tag, states As Long, names As String(), entities As Tag()) T(CompoundTag, New Tags From {
            {"Position", position}, {"Size", size}, {"BlockStates", T(LongArrayTag, New Long() {states})}, {"TileEntities", Compounds(entities)},
            {"BlockStatePalette", Compounds(names.Select(Function(name) T(CompoundTag, New Tags From {{"Name", T(StringTag, name)}})))}})
        ' 2-bit cells, x fastest, then z, then y: a = 1,1,1,1,2,0,0,0 is 597; b = 1,2 is 9.
        SchematicNbtWrite(New SchematicNbtFile With {.Root = T(CompoundTag, New Tags From {
            {"Version", T(IntTag, 6)}, {"MinecraftDataVersion", T(IntTag, 3465)},
            {"Metadata", T(CompoundTag, New Tags From {{"Name", T(StringTag, "demo")}})},
            {"Regions", T(CompoundTag, New Tags From {
                {"a", Region(Vec(0, 0, 0), Vec(2, 2, 2), 597, {"air", "stone", "dirt"}, {})},
                {"b", Region(Vec(5, 0, 0), Vec(-2, 1, 1), 9, {"air", "stone", "chest"}, {Vec(1, 0, 0)})}})}})}, Sample)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    <Fact>
    Public Sub LibraryListsSearchesAndPages()
        Dim folder = Path.GetDirectoryName(Sample)
        Directory.CreateDirectory(Path.Combine(folder, "farms"))
        ' Each file is one byte long; the dot-prefixed stage file is expected to be skipped and
        ' the .txt file not listed.
        For Each name In {"farms/wheat.schem", "b.schem", "notes.txt", ".stage.schem"}
            File.WriteAllBytes(Path.Combine(folder, name), {1})
        Next
        ' A zero-length .schem counts as skipped rather than listed.
        File.WriteAllBytes(Path.Combine(folder, "empty.schem"), {})
        ' wheat.schem keeps its current write time, so the order is wheat, b (2021), then the
        ' sample (2020).
        File.SetLastWriteTimeUtc(Sample, New Date(2020, 1, 1)) : File.SetLastWriteTimeUtc(Path.Combine(folder, "b.schem"), New Date(2021, 1, 1))
        ' Newest first; the stage file and the empty file are skipped, the .txt is not listed.
        Dim first = SchematicLibraryList(Root, "", 0, 2), second = SchematicLibraryList(Root, "", 2, 2)
        Assert.Equal({"farms/wheat.schem", "b.schem"}, first.Items.Select(Function(e) e.RelativePath))
        ' Total 3 counts the listed files, skipped 2 is the stage and empty files, and the first
        ' item is 1 byte.
        Assert.Equal((3, True, 2, 1L), (first.TotalCount, first.HasMore, first.SkippedCount, first.Items(0).Size))
        Assert.Equal("two.litematic", second.Items.Single().RelativePath) : Assert.False(second.HasMore)
        ' The filter is trimmed and matched without regard to case against the relative path, so "
        ' FARMS/ " finds only the file in farms/.
        Assert.Equal({"farms/wheat.schem"}, SchematicLibraryList(Root, " FARMS/ ").Items.Select(Function(e) e.RelativePath))
        ' An instance without schematics/ lists nothing, and listing does not create the folder.
        Dim other = Directory.CreateDirectory(Path.Combine(Root, "other")).FullName
        Assert.Empty(SchematicLibraryList(other).Items) : Assert.False(Directory.Exists(Path.Combine(other, "schematics")))
    End Sub

    <Fact>
    Public Sub ReadShowsLitematicAndSpongeInfo()
        Dim doc = SchematicRead(Sample), a = doc.Regions(0), b = doc.Regions(1)
        Assert.Equal(("litematic", 6, 3465, "demo", 2), (doc.Format, doc.FormatVersion, doc.DataVersion, doc.Name, doc.Regions.Count))
        ' b's width is 2, the magnitude of Size x -2, and its OffsetX is the derived origin 4.
        Assert.Equal({2, 2, 2, 0, 0, 0, 2, 1, 1, 4, 0, 0}, {a.Width, a.Height, a.Length, a.OffsetX, a.OffsetY, a.OffsetZ, b.Width, b.Height, b.Length, b.OffsetX, b.OffsetY, b.OffsetZ})
        ' Names read back with the minecraft: prefix; stone counts 4 in a plus 1 in b.
        Assert.Equal({5, 1, 1}, {"minecraft:stone", "minecraft:dirt", "minecraft:chest"}.Select(Function(state) doc.Regions.Sum(Function(r) r.Blocks.Count(Function(i) r.Palette(i) = state))))
        ' Sponge v2, uncompressed, with palette ids 5 and 9 and a short-form state name.
        Dim schem = Path.Combine(Root, "s.schem")
        ' IsGzip False writes raw NBT, which the reader must still accept.
        SchematicNbtWrite(New SchematicNbtFile With {.IsGzip = False, .Root = New Tag(CompoundTag, New Tags From {
            {"Version", New Tag(IntTag, 2)}, {"DataVersion", New Tag(IntTag, 3465)}, {"Offset", New Tag(IntArrayTag, {1, 2, 3})},
            {"Width", New Tag(ShortTag, 3S)}, {"Height", New Tag(ShortTag, 1S)}, {"Length", New Tag(ShortTag, 1S)},
            {"Palette", New Tag(CompoundTag, New Tags From {{"minecraft:air", New Tag(IntTag, 5)}, {"stone", New Tag(IntTag, 9)}})},
            {"BlockData", New Tag(ByteArrayTag, New Byte() {9, 9, 5})}})}, schem)
        Dim sponge = SchematicRead(schem), main = sponge.Regions.Single()
        Assert.Equal(("sponge", 2, 3465), (sponge.Format, sponge.FormatVersion, sponge.DataVersion))
        Assert.Equal({3, 1, 1, 1, 2, 3}, {main.Width, main.Height, main.Length, main.OffsetX, main.OffsetY, main.OffsetZ})
        ' Palette ids 5 and 9 need not be dense, and the short name stone comes back as
        ' minecraft:stone.
        Assert.Equal({"minecraft:stone", "minecraft:stone", "minecraft:air"}, main.Blocks.Select(Function(i) main.Palette(i)))
    End Sub

    <Fact>
    Public Sub SessionDeletesReplacesAndMovesSelection()
        Dim doc = SchematicRead(Sample), a = doc.Regions(0), b = doc.Regions(1), session As New SchematicEditSession(doc)
        ' The duplicate counts once and the cell that is already air not at all.
        Assert.Equal(1, session.DeleteSelection({New Ref("a", 0), New Ref("a", 0), New Ref("a", 5)}))
        ' Both cells held stone, so each counts as replaced.
        Assert.Equal(2, session.ReplaceSelection({New Ref("a", 1), New Ref("b", 0)}, "oak_log[axis=y]"))
        ' The dirt at (0,1,0) moves one step along x, onto air.
        Assert.Equal({New Ref("a", 5)}, session.MoveSelection({New Ref("a", 4)}, 1, 0, 0))
        ' Palette: 0 air, 1 stone, 2 dirt, 3 the log.
        Assert.Equal("minecraft:oak_log[axis=y]", a.Palette(3)) : Assert.Equal({0, 3, 1, 1, 0, 2, 0, 0}, a.Blocks)
        ' b has its own palette, so its log id is looked up there; the chest at cell 1 is
        ' untouched.
        Assert.Equal("minecraft:oak_log[axis=y]", b.Palette(b.Blocks(0))) : Assert.Equal(2, b.Blocks(1))
    End Sub

    <Fact>
    Public Sub SessionReplacesStateInRegionOrEverywhere()
        Dim doc = SchematicRead(Sample), session As New SchematicEditSession(doc)
        ' Glass yields one count per region, in region order.
        Dim Glass = Function() doc.Regions.Select(Function(r) r.Blocks.Count(Function(i) r.Palette(i) = "minecraft:glass"))
        ' The short name stone matches minecraft:stone, so all four stone cells of region a turn
        ' to glass.
        Assert.Equal(4, session.ReplaceAll("a", "stone", "minecraft:glass")) : Assert.Equal({4, 0}, Glass())
        ' An empty region name covers every region, and only b's stone is left to change.
        Assert.Equal(1, session.ReplaceAll("", "minecraft:stone", "glass")) : Assert.Equal({4, 1}, Glass())
        ' Nothing also means every region; swapping glass for the same state counts no cells.
        Assert.Equal(0, session.ReplaceAll(Nothing, "glass", "minecraft:glass"))
        Assert.Equal("minecraft:dirt", doc.Regions(0).Palette(doc.Regions(0).Blocks(4)))
    End Sub

    <Fact>
    Public Sub SessionMovesAndRemovesRegionsAndTheSaveKeepsThem()
        Dim doc = SchematicRead(Sample), session As New SchematicEditSession(doc)
        ' b's offset becomes (4+1, 0−2, 0+3), and the save must keep its width.
        session.MoveRegion("b", 1, -2, 3)
        Dim moved = Path.Combine(Root, "moved.litematic") : SchematicWrite(doc, moved)
        Dim b = SchematicRead(moved).Regions(1)
        Assert.Equal({5, -2, 3, 2}, {b.OffsetX, b.OffsetY, b.OffsetZ, b.Width})
        session.RemoveRegion("b") : Assert.Equal({"a"}, doc.Regions.Select(Function(r) r.Key))
        ' The last remaining region cannot be removed.
        Assert.Throws(Of InvalidOperationException)(Sub() session.RemoveRegion("a"))
        Dim removed = Path.Combine(Root, "removed.litematic") : SchematicWrite(doc, removed)
        Assert.Equal("a", SchematicRead(removed).Regions.Single().Key)
    End Sub

    <Fact>
    Public Sub SessionUndoesAndRedoesEdits()
        Dim doc = SchematicRead(Sample), a = doc.Regions(0), b = doc.Regions(1), session As New SchematicEditSession(doc)
        session.ReplaceAll("", "stone", "glass") : session.MoveRegion("b", 0, 1, 0) : session.RemoveRegion("b")
        ' Undoing the removal puts back the very same region object, still carrying the move.
        session.Undo() : Assert.Same(b, doc.Regions(1)) : Assert.Equal(1, b.OffsetY)
        session.Undo() : Assert.Equal(0, b.OffsetY)
        session.Undo()
        ' After the third undo both palettes and both block arrays match the file as read.
        Assert.Equal({"minecraft:air", "minecraft:stone", "minecraft:dirt"}, a.Palette) : Assert.Equal({1, 1, 1, 1, 2, 0, 0, 0}, a.Blocks) : Assert.Equal({1, 2}, b.Blocks)
        ' Redo reapplies the first edit, the stone-to-glass replacement.
        session.Redo() : Assert.Equal("minecraft:glass", b.Palette(b.Blocks(0)))
        ' A new edit clears what was left to redo.
        session.DeleteSelection({New Ref("a", 4)}) : Assert.False(session.CanRedo)
        session.Undo() : Assert.Equal("minecraft:dirt", a.Palette(a.Blocks(4)))
    End Sub

    <Fact>
    Public Sub NbtReaderRejectsMalformedFiles()
        ' The sample was written without IsGzip False, so these bytes are gzip-compressed.
        Dim gzip = File.ReadAllBytes(Sample)
        ' Root compound with: a list of type 13; an End that closes the root early; a repeated name;
        ' a tag of type 13. Then a string root, and the sample short of 4 bytes of its gzip trailer.
        For Each bytes In {New Byte() {10, 0, 0, 9, 0, 1, 108, 13, 0, 0, 0, 1, 0}, New Byte() {10, 0, 0, 0, 1, 0, 1, 98, 5, 0},
                           New Byte() {10, 0, 0, 1, 0, 1, 98, 5, 1, 0, 1, 98, 6, 0}, New Byte() {10, 0, 0, 13, 0, 1, 98, 0},
                           New Byte() {8, 0, 0, 0, 0}, gzip.SkipLast(4).ToArray()}
            ' The local name file hides the File class, so the write goes through IO.File.
            Dim file = Path.Combine(Root, "bad.nbt") : IO.File.WriteAllBytes(file, bytes)
            Assert.Throws(Of InvalidDataException)(Function() SchematicNbtRead(file))
        Next
        ' Cut inside the compressed data.
        Dim cut = Path.Combine(Root, "cut.litematic") : File.WriteAllBytes(cut, gzip.SkipLast(20).ToArray())
        ' A cut inside the compressed stream fails as EndOfStreamException, not
        ' InvalidDataException.
        Assert.Throws(Of EndOfStreamException)(Function() SchematicNbtRead(cut))
    End Sub

    <Fact>
    Public Sub NbtWriterRefusesBadTreesAndNeverOverwrites()
        Dim target = Path.Combine(Root, "out.nbt"), bytes = File.ReadAllBytes(Sample)
        ' The two values are a bare End tag and a list whose item type differs from its declared
        ' ElementType.
        For Each value In {New Tag(EndTag, Nothing), New Tag(ListTag, New SchematicNbtList With {.ElementType = IntTag, .Items = {New Tag(ByteTag, 1S)}.ToList()})}
            Dim tree As New SchematicNbtFile With {.Root = New Tag(CompoundTag, New Tags From {{"v", value}})}
            ' The half-written file is removed.
            Assert.Throws(Of InvalidDataException)(Sub() SchematicNbtWrite(tree, target)) : Assert.False(File.Exists(target))
        Next
        ' ThrowsAny accepts any IOException subtype, and the next line shows the existing file is
        ' left byte for byte.
        Assert.ThrowsAny(Of IOException)(Sub() SchematicNbtWrite(SchematicNbtRead(Sample), Sample))
        Assert.Equal(bytes, File.ReadAllBytes(Sample))
    End Sub

    <Fact>
    Public Sub ReadRefusesBadVersionsSizesAndRenamedFiles()
        ' The sample with one field changed: Litematica version 3, one long too many, a cell index
        ' past the palette, a zero size.
        Dim cases As (Edit As Action(Of Object), Expected As Type)() = {
            (Sub(tree) tree("Version") = New Tag(IntTag, 3), GetType(NotSupportedException)),
            (Sub(tree) tree("Regions").Value("a").Value("BlockStates") = New Tag(LongArrayTag, New Long() {597, 0}), GetType(InvalidDataException)),
            (Sub(tree) tree("Regions").Value("a").Value("BlockStates") = New Tag(LongArrayTag, New Long() {3}), GetType(InvalidDataException)),
            (Sub(tree) tree("Regions").Value("b").Value("Size").Value("y") = New Tag(IntTag, 0), GetType(InvalidDataException))}
        ' Each case edits a freshly read copy of the sample and writes it to its own file.
        For i = 0 To cases.Length - 1
            Dim nbt = SchematicNbtRead(Sample), file = Path.Combine(Root, $"bad{i}.litematic")
            cases(i).Edit(nbt.Root.Value) : SchematicNbtWrite(nbt, file)
            ' The Type overload of Assert.Throws demands that exact exception type, not a subtype.
            Assert.Throws(cases(i).Expected, Function() SchematicRead(file))
        Next
        ' Litematica content under a .schem name.
        Dim renamed = Path.Combine(Root, "renamed.schem") : File.Copy(Sample, renamed)
        ' The extension and the content must agree, so gzip litematic data under .schem is
        ' refused.
        Assert.Throws(Of InvalidDataException)(Function() SchematicRead(renamed))
    End Sub

    <Fact>
    Public Sub LibraryRefusesPathsOutsideTheFolder()
        ' Refused are a parent escape, an absolute path, a stage name, a wrong extension, a
        ' trailing dot and a path nine folders deep.
        For Each relative In {"../two.litematic", "/tmp/two.litematic", ".stage.litematic", "notes.txt", "two.litematic.", "a/b/c/d/e/f/g/h/i/j.schem"}
            Assert.Throws(Of InvalidDataException)(Function() SchematicLibraryRead(Root, relative))
        Next
        ' The instance root must be absolute, and a path spelled with .. is refused even though it
        ' resolves to Root.
        Assert.Throws(Of InvalidDataException)(Function() SchematicLibraryList("relative/instance"))
        Assert.Throws(Of InvalidDataException)(Function() SchematicLibraryList(Path.Combine(Root, "..", Path.GetFileName(Root))))
        ' A missing instance folder raises DirectoryNotFoundException, and a 201-character filter
        ' is rejected as an argument.
        Assert.Throws(Of DirectoryNotFoundException)(Function() SchematicLibraryList(Path.Combine(Root, "missing")))
        Assert.Throws(Of ArgumentException)(Function() SchematicLibraryList(Root, New String("a"c, 201)))
    End Sub

    <Fact>
    Public Sub SessionRefusesUnsafeEditsAndUndoAfterOutsideChanges()
        ' The last constructor argument gives a history of one entry, as the later checks show.
        Dim doc = SchematicRead(Sample), a = doc.Regions(0), before = doc.Regions.SelectMany(Function(r) r.Blocks).ToArray(), session As New SchematicEditSession(doc, 67108864L, 1)
        ' No edit may touch the chest's cell; a move may not leave the region or cover unselected
        ' stone; a selection with an unknown region or index is refused whole.
        Assert.Throws(Of InvalidOperationException)(Function() session.DeleteSelection({New Ref("b", 1)}))
        Assert.Throws(Of InvalidOperationException)(Function() session.ReplaceAll("", "chest", "barrel"))
        ' Cell 1 is (1,0,0), so moving it +x leaves the 2-wide region; moving cell 4 down lands on
        ' the stone at cell 0.
        Assert.Throws(Of InvalidOperationException)(Function() session.MoveSelection({New Ref("a", 1)}, 1, 0, 0))
        Assert.Throws(Of InvalidOperationException)(Function() session.MoveSelection({New Ref("a", 4)}, 0, -1, 0))
        Assert.Throws(Of ArgumentException)(Function() session.DeleteSelection({New Ref("a", 4), New Ref("c", 0)}))
        ' Region a has cells 0–7, so index 8 is unknown.
        Assert.Throws(Of ArgumentException)(Function() session.DeleteSelection({New Ref("a", 8)}))
        ' Refused edits change no block and record nothing to undo.
        Assert.Equal(before, doc.Regions.SelectMany(Function(r) r.Blocks)) : Assert.False(session.CanUndo)
        ' The history holds one entry: a second edit is refused rather than made by dropping the first.
        Assert.Equal(1, session.ReplaceAll("a", "dirt", "glass"))
        Assert.Throws(Of InvalidOperationException)(Sub() session.MoveRegion("b", 1, 0, 0)) : Assert.Equal(4, doc.Regions(1).OffsetX)
        ' Another session on the same document changes the palette the undo entry recorded.
        Call New SchematicEditSession(doc).ReplaceSelection({New Ref("a", 5)}, "gold_block")
        ' The undo is refused, and the glass from the recorded edit stays in place.
        Assert.Throws(Of InvalidOperationException)(Sub() session.Undo()) : Assert.Equal("minecraft:glass", a.Palette(a.Blocks(4)))
    End Sub
End Class
