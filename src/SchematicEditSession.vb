' Records and replays reversible edits to a SchematicDocument. Each public editing method takes
' the document lock, validates the document and resolves its input, and builds one EditEntry
' holding per-cell before/after palette indices, palette snapshots, or region move/removal
' metadata. Commit then checks capacity, applies the entry forward, clears the redo stack and
' pushes the entry onto the undo stack. Undo and Redo replay the top entry through the same Apply
' routine, which checks the whole entry against the live document before writing anything. That
' way a conflict leaves both the document and the stacks untouched.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

''' <summary>
''' 基于增量的编辑器撤销会话。公共成员在内部持有 <see cref="Document"/> 的锁。
''' 编辑历史仅保存指定 Cell 的前后态，不保存完整 Region 副本。
''' </summary>
Public Class SchematicEditSession
    ''' <summary>
    ''' One edited cell, stored as a flat block index plus the palette index before and after. Its
    ''' three Integers are why EstimateCost charges 12 bytes per cell.
    ''' </summary>
    Private Structure CellChange
        Public Sub New(indexValue As Integer, beforeValue As Integer, afterValue As Integer)
            Index = indexValue
            Before = beforeValue
            After = afterValue
        End Sub

        Public Index As Integer
        Public Before As Integer
        Public After As Integer
    End Structure

    ''' <summary>
    ''' All cell changes for one region within an entry. Both palette snapshots are kept because an
    ''' edit may append a new state, and Apply must restore the exact palette as well as the
    ''' indices.
    ''' </summary>
    Private Class RegionChange
        Public Region As SchematicRegion
        Public Cells() As CellChange
        Public BeforePalette() As String
        Public AfterPalette() As String
    End Class

    ''' <summary>
    ''' 一笔撤销/重做记录。<see cref="Changes"/> 保存同事务内所有受影响区域的单元格增量；
    ''' 区域移动与移除的元数据也记录在这一笔事务中。
    ''' </summary>
    Private Class EditEntry
        Public Label As String
        Public Cost As Long
        Public Changes As New List(Of RegionChange)
        ''' <summary>
        ''' A single entry can carry cell changes, a region offset move and a region removal
        ''' together. Apply handles whichever of these fields are set.
        ''' </summary>
        Public MovedRegion As SchematicRegion
        Public BeforeOffset() As Integer
        Public AfterOffset() As Integer
        ''' <summary>
        ''' RemovedSignature is a hash of the removed region taken at commit time. Undo and redo
        ''' compare against it to detect that the detached region was altered in the meantime.
        ''' </summary>
        Public RemovedRegion As SchematicRegion
        Public RemovedSignature As String
        Public BeforeRegions() As SchematicRegion
        Public AfterRegions() As SchematicRegion
    End Class

    ''' <summary>
    ''' Both lists act as stacks with the top at the last element. Their combined count and cost are
    ''' what HistoryCount and HistoryBytes report.
    ''' </summary>
    Private ReadOnly UndoEntries As New List(Of EditEntry)(100)
    Private ReadOnly RedoEntries As New List(Of EditEntry)(100)
    Private ReadOnly MaximumBytes As Long
    Private ReadOnly MaximumEntries As Integer
    Private Const MaximumSelection As Integer = 1000000

    Public ReadOnly Property Document As SchematicDocument
    Public ReadOnly Property CanUndo As Boolean
        Get
            SyncLock Document
                Return UndoEntries.Count > 0
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            SyncLock Document
                Return RedoEntries.Count > 0
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property UndoLabel As String
        Get
            SyncLock Document
                Return If(UndoEntries.Count = 0, "", UndoEntries(UndoEntries.Count - 1).Label)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property RedoLabel As String
        Get
            SyncLock Document
                Return If(RedoEntries.Count = 0, "", RedoEntries(RedoEntries.Count - 1).Label)
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Sums the estimated costs of both stacks. CheckCapacity, by contrast, counts only undo
    ''' entries, since every commit empties the redo stack first.
    ''' </summary>
    Public ReadOnly Property HistoryBytes As Long
        Get
            SyncLock Document
                Return UndoEntries.Sum(Function(entry) entry.Cost) + RedoEntries.Sum(Function(entry) entry.Cost)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property HistoryCount As Integer
        Get
            SyncLock Document
                Return UndoEntries.Count + RedoEntries.Count
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The byte limit must fall in 1 to 64 MiB and the entry limit in 1 to 100. Anything outside
    ''' these ranges is rejected before the session is created.
    ''' </summary>
    Public Sub New(documentValue As SchematicDocument, Optional maximumHistoryBytes As Long = 64L * 1024L * 1024L, Optional maximumHistoryEntries As Integer = 100)
        If documentValue Is Nothing Then Throw New ArgumentNullException(NameOf(documentValue))
        If maximumHistoryBytes < 1 OrElse maximumHistoryBytes > 64L * 1024L * 1024L Then Throw New ArgumentOutOfRangeException(NameOf(maximumHistoryBytes))
        If maximumHistoryEntries < 1 OrElse maximumHistoryEntries > 100 Then Throw New ArgumentOutOfRangeException(NameOf(maximumHistoryEntries))
        _Document = documentValue
        MaximumBytes = maximumHistoryBytes
        MaximumEntries = maximumHistoryEntries
    End Sub

    ''' <summary>替换选区中的方块，并追加旧新 Cell 增量。</summary>
    Public Function ReplaceSelection(selection As IEnumerable(Of SchematicBlockRef), toState As String, Optional token As CancellationToken = Nothing) As Integer
        SyncLock Document
            ModSchematicDocument.ValidateDocument(Document, token)
            Dim selected = ReadSelection(selection, token)
            Return ReplaceCells(selected, ModSchematicDocument.SchematicCanonicalState(toState), "替换选中方块", token)
        End SyncLock
    End Function

    ''' <summary>删除选中方块（变为空气），并追加旧新 Cell 增量。</summary>
    Public Function DeleteSelection(selection As IEnumerable(Of SchematicBlockRef), Optional token As CancellationToken = Nothing) As Integer
        SyncLock Document
            ModSchematicDocument.ValidateDocument(Document, token)
            Return ReplaceCells(ReadSelection(selection, token), "minecraft:air", "删除选中方块", token)
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds one entry covering every selected cell whose current state string differs from
    ''' toState. The region's palette is copied, toState is appended to the copy only if absent, and
    ''' a CellChange records old index to new index. Nothing touches the live region until Commit
    ''' calls Apply. Regions where every selected cell already has toState are skipped, and a return
    ''' of 0 leaves the history unchanged.
    ''' </summary>
    Private Function ReplaceCells(selected As Dictionary(Of SchematicRegion, HashSet(Of Integer)), toState As String, label As String, token As CancellationToken) As Integer
        Dim entry As New EditEntry With {.Label = label}
        Dim total As Integer
        For Each pair In selected
            Dim region = pair.Key
            Dim indices = pair.Value.Where(Function(index) region.Palette(region.Blocks(index)) <> toState).ToArray()
            If indices.Length = 0 Then Continue For
            token.ThrowIfCancellationRequested()
            ' The predicate matches exactly the cells this edit will change: selected cells whose
            ' state differs from toState.
            ModSchematicDocument.CheckEditedCellAttachments(Document, region, Function(index) pair.Value.Contains(index) AndAlso region.Palette(region.Blocks(index)) <> toState, token)
            Dim afterPalette = region.Palette.ToList()
            Dim afterIndex = PaletteIndex(afterPalette, toState)
            Dim cells(indices.Length - 1) As CellChange
            For cellIndex = 0 To cells.Length - 1
                If (cellIndex And 4095) = 0 Then token.ThrowIfCancellationRequested()
                cells(cellIndex) = New CellChange(indices(cellIndex), region.Blocks(indices(cellIndex)), afterIndex)
            Next
            entry.Changes.Add(New RegionChange With {.Region = region, .Cells = cells, .BeforePalette = region.Palette.ToArray(), .AfterPalette = afterPalette.ToArray()})
            total += cells.Length
            ' Capacity is rechecked after each region is added. An oversized selection therefore
            ' fails before later regions are processed, and before anything has been written.
            CheckCapacity(EstimateCost(entry))
        Next
        If total > 0 Then Commit(entry, token)
        Return total
    End Function

    ''' <summary>移动选中方块，返回移动后位于目标位置的 Cell 引用。</summary>
    Public Function MoveSelection(selection As IEnumerable(Of SchematicBlockRef), dx As Integer, dy As Integer, dz As Integer, Optional token As CancellationToken = Nothing) As List(Of SchematicBlockRef)
        SyncLock Document
            ModSchematicDocument.ValidateDocument(Document, token)
            Dim selected = ReadSelection(selection, token)
            ' Each selected cell produces exactly one reference, so the list is sized by the total
            ' selection count.
            Dim moved As New List(Of SchematicBlockRef)(selected.Sum(Function(pair) pair.Value.Count))
            Dim entry As New EditEntry With {.Label = "移动选中方块"}
            For Each pair In selected
                token.ThrowIfCancellationRequested()
                Dim region = pair.Key
                Dim selectedIndices = pair.Value
                ' Converts the move into a linear index delta using the layout index = x + z*Width
                ' + y*Width*Length. For example, Width 4 and Length 3 with dx=1, dy=0, dz=0 give a
                ' delta of 1.
                Dim targetStart = dx + CLng(dz) * region.Width + CLng(dy) * region.Width * region.Length
                Dim targets As New HashSet(Of Integer)(selectedIndices)
                For Each index In selectedIndices
                    token.ThrowIfCancellationRequested()
                    ' Decomposes the index back into coordinates. With Width 4 and Length 3, index
                    ' 17 gives x = 17 mod 4 = 1, y = 17 \ 12 = 1 and z = (17 \ 4) mod 3 = 1. With
                    ' dx=1 the target is 18, which is x=2.
                    Dim x = index Mod region.Width + CLng(dx)
                    Dim y = index \ (region.Width * region.Length) + CLng(dy)
                    Dim z = (index \ region.Width) Mod region.Length + CLng(dz)
                    ' Any single cell leaving the fixed region bounds aborts the whole move before
                    ' any history or block is written.
                    If x < 0 OrElse x >= region.Width OrElse y < 0 OrElse y >= region.Height OrElse z < 0 OrElse z >= region.Length Then
                        Throw New InvalidOperationException($"选区移动超出区域「{region.Name}」的固定尺寸；整笔操作未修改。")
                    End If
                    Dim targetIndex = CInt(CLng(index) + targetStart)
                    ' 目标位置已有未选中的非空气方块时拒绝整笔移动，避免静默覆盖。
                    If Not selectedIndices.Contains(targetIndex) AndAlso Not IsAir(region.Palette(region.Blocks(targetIndex))) Then
                        Throw New InvalidOperationException("选区目标已有未选中的非空气方块；整笔移动已拒绝。")
                    End If
                    moved.Add(New SchematicBlockRef(region.Key, targetIndex))
                    ' targets ends up as the union of source cells and destination cells. Sources
                    ' not covered by a destination become air, and destinations receive their
                    ' source's block.
                    targets.Add(targetIndex)
                Next
                ' A zero move still validates the selection and returns the references, but
                ' records no history.
                If dx = 0 AndAlso dy = 0 AndAlso dz = 0 Then Continue For

                ModSchematicDocument.CheckEditedCellAttachments(Document, region, Function(index) targets.Contains(index), token)
                Dim afterPalette = region.Palette.ToList()
                Dim airIndex = PaletteIndex(afterPalette, "minecraft:air")
                Dim cells As New List(Of CellChange)(targets.Count)
                For Each index In targets
                    If (cells.Count And 4095) = 0 Then token.ThrowIfCancellationRequested()
                    Dim sourceOffset = index - targetStart
                    ' A cell's new state comes from the cell one delta behind it if that cell was
                    ' selected, otherwise air. With delta 1 and selection {17}, cell 18 gets cell
                    ' 17's block and cell 17 becomes air.
                    Dim afterStateIndex = If(sourceOffset >= 0 AndAlso sourceOffset < region.Blocks.Length AndAlso selectedIndices.Contains(CInt(sourceOffset)), region.Blocks(CInt(sourceOffset)), airIndex)
                    ' Cells whose index would not change are dropped, so moving air onto air adds
                    ' no cell record.
                    If afterStateIndex = region.Blocks(index) Then Continue For
                    cells.Add(New CellChange(index, region.Blocks(index), afterStateIndex))
                Next
                If cells.Count > 0 Then
                    entry.Changes.Add(New RegionChange With {.Region = region, .Cells = cells.ToArray(), .BeforePalette = region.Palette.ToArray(), .AfterPalette = afterPalette.ToArray()})
                    CheckCapacity(EstimateCost(entry))
                End If
            Next
            ' Only commits when some region actually changed, so a move that only shuffles
            ' identical states leaves the history untouched.
            If entry.Changes.Count > 0 Then Commit(entry, token)
            Return moved
        End SyncLock
    End Function

    ''' <summary>在区域或全部区域中，将一个标准化后的完整方块 State 替换为另一个。</summary>
    Public Function ReplaceAll(regionKey As String, fromState As String, toState As String, Optional token As CancellationToken = Nothing) As Integer
        SyncLock Document
            ModSchematicDocument.ValidateDocument(Document, token)
            fromState = ModSchematicDocument.SchematicCanonicalState(fromState)
            toState = ModSchematicDocument.SchematicCanonicalState(toState)
            ' Both states are canonicalised first, so a request that differs only in formatting
            ' from the target returns 0 with no history.
            If fromState = toState Then Return 0

            Dim regions As List(Of SchematicRegion)
            ' A null or empty key means every region in the document. Otherwise FindRegion throws
            ' for an unknown key.
            If Not String.IsNullOrEmpty(regionKey) Then
                regions = New List(Of SchematicRegion) From {FindRegion(regionKey)}
            Else
                regions = Document.Regions.ToList()
            End If
            Dim total As Integer
            Dim entry As New EditEntry With {.Label = "批量替换方块"}
            For Each region In regions
                ' Collects every palette slot whose string equals fromState. Duplicate palette
                ' entries holding the same state are therefore all replaced.
                Dim matching As New HashSet(Of Integer)(Enumerable.Range(0, region.Palette.Count).Where(Function(i) region.Palette(i) = fromState))
                If matching.Count = 0 Then Continue For
                Dim count As Integer = 0
                For index = 0 To region.Blocks.Length - 1
                    If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
                    If matching.Contains(region.Blocks(index)) Then count += 1
                Next
                If count = 0 Then Continue For
                ModSchematicDocument.CheckReplacementAttachments(Document, region, matching, token)
                Dim afterPalette = region.Palette.ToList()
                Dim replacement = PaletteIndex(afterPalette, toState)
                ' Capacity is checked with a cost projected from the counted cells and both
                ' palettes before the cells array is allocated. An oversized replacement fails
                ' without building it.
                CheckCapacity(EstimateCost(entry) + count * 12L + PaletteCost(region.Palette) + PaletteCost(afterPalette) + 128L)
                Dim cells(count - 1) As CellChange
                Dim cellIndex As Integer = 0
                For index = 0 To region.Blocks.Length - 1
                    If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
                    If Not matching.Contains(region.Blocks(index)) Then Continue For
                    cells(cellIndex) = New CellChange(index, region.Blocks(index), replacement)
                    cellIndex += 1
                Next
                entry.Changes.Add(New RegionChange With {.Region = region, .Cells = cells, .BeforePalette = region.Palette.ToArray(), .AfterPalette = afterPalette.ToArray()})
                total += count
            Next
            If total > 0 Then Commit(entry, token)
            Return total
        End SyncLock
    End Function

    ''' <summary>编辑器对区域的定位移动，记为一笔历史记录。</summary>
    Public Sub MoveRegion(key As String, dx As Integer, dy As Integer, dz As Integer, Optional token As CancellationToken = Nothing)
        SyncLock Document
            ModSchematicDocument.ValidateDocument(Document, token)
            Dim region = FindRegion(key)
            ' The new offsets are computed in Long and narrowed through CheckedInteger, so an
            ' offset beyond Integer range throws instead of wrapping.
            Dim target = {CheckedInteger(CLng(region.OffsetX) + dx), CheckedInteger(CLng(region.OffsetY) + dy), CheckedInteger(CLng(region.OffsetZ) + dz)}
            If dx = 0 AndAlso dy = 0 AndAlso dz = 0 Then Return
            ' The moved region's far corner, and the bounding box of all regions, must still fit
            ' in Integer range on each axis.
            ValidatePosition(region, target)
            Dim entry As New EditEntry With {.Label = "移动区域", .MovedRegion = region, .BeforeOffset = {region.OffsetX, region.OffsetY, region.OffsetZ}, .AfterOffset = target}
            Commit(entry, token)
        End SyncLock
    End Sub

    ''' <summary>编辑器对区域的删除；不能删除最后一个区域，可在当前会话内撤销。</summary>
    Public Sub RemoveRegion(key As String, Optional token As CancellationToken = Nothing)
        SyncLock Document
            ModSchematicDocument.ValidateDocument(Document, token)
            Dim region = FindRegion(key)
            If Document.Regions.Count <= 1 Then Throw New InvalidOperationException("不能移除最后一个区域。")
            ' Both the full region list and the list without this region are stored by reference.
            ' Apply requires the live list to match one of them element by element.
            Dim entry As New EditEntry With {.Label = "移除区域", .RemovedRegion = region, .BeforeRegions = Document.Regions.ToArray(), .AfterRegions = Document.Regions.Where(Function(value) value IsNot region).ToArray()}
            CheckCapacity(EstimateCost(entry))
            ' The signature is taken only after the capacity check has passed, so a rejected
            ' removal does not hash the region's blocks.
            entry.RemovedSignature = RegionSignature(region, token)
            Commit(entry, token)
        End SyncLock
    End Sub

    Public Sub Undo(Optional token As CancellationToken = Nothing)
        SyncLock Document
            token.ThrowIfCancellationRequested()
            If UndoEntries.Count = 0 Then Return
            ModSchematicDocument.ValidateDocument(Document, token)
            Dim entry = UndoEntries(UndoEntries.Count - 1)
            ' Apply runs before the entry moves between stacks. If it throws on a conflict, the
            ' entry stays where it was and can be retried.
            Apply(entry, False, token)
            UndoEntries.RemoveAt(UndoEntries.Count - 1)
            RedoEntries.Add(entry)
        End SyncLock
    End Sub

    Public Sub Redo(Optional token As CancellationToken = Nothing)
        SyncLock Document
            token.ThrowIfCancellationRequested()
            If RedoEntries.Count = 0 Then Return
            ModSchematicDocument.ValidateDocument(Document, token)
            Dim entry = RedoEntries(RedoEntries.Count - 1)
            Apply(entry, True, token)
            RedoEntries.RemoveAt(RedoEntries.Count - 1)
            UndoEntries.Add(entry)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Final step shared by every edit: store the cost, check it against the limits, apply forward,
    ''' then discard redo history. Any new edit after an undo makes those redo entries unreachable.
    ''' </summary>
    Private Sub Commit(entry As EditEntry, token As CancellationToken)
        entry.Cost = EstimateCost(entry)
        CheckCapacity(entry.Cost)
        Apply(entry, True, token)
        RedoEntries.Clear()
        UndoEntries.Add(entry)
    End Sub

    ''' <summary>提交前校验当前状态，并按以 Cell 为单位的冲突规则执行撤销或重做。</summary>
    Private Sub Apply(entry As EditEntry, forward As Boolean, token As CancellationToken)
        Dim afterPalettes As New List(Of List(Of String))(entry.Changes.Count)
        For Each change In entry.Changes
            token.ThrowIfCancellationRequested()
            RequireRegion(change.Region)
            Dim beforePalette = If(forward, change.BeforePalette, change.AfterPalette)
            Dim afterPalette = If(forward, change.AfterPalette, change.BeforePalette)
            ' The live palette must match the snapshot for this direction exactly under ordinal
            ' comparison. Any outside edit to the palette is treated as a conflict.
            If Not change.Region.Palette.SequenceEqual(beforePalette, StringComparer.Ordinal) Then Throw Conflict()
            Dim targetIndices As New HashSet(Of Integer)
            For Each cell In change.Cells
                If (targetIndices.Count And 4095) = 0 Then token.ThrowIfCancellationRequested()
                ' Each recorded cell must still hold the value it had on the side being left:
                ' Before when redoing, After when undoing.
                If change.Region.Blocks(cell.Index) <> If(forward, cell.Before, cell.After) Then Throw Conflict()
                targetIndices.Add(cell.Index)
            Next
            ' When switching to a shorter palette, for example undoing an edit that appended a
            ' fourth state to three, any untouched cell still using index 3 would point past the
            ' end. Such a cell is a conflict.
            If afterPalette.Length < beforePalette.Length Then
                For index = 0 To change.Region.Blocks.Length - 1
                    If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
                    If change.Region.Blocks(index) >= afterPalette.Length AndAlso Not targetIndices.Contains(index) Then Throw Conflict()
                Next
            End If
            ModSchematicDocument.CheckEditedCellAttachments(Document, change.Region, Function(index) targetIndices.Contains(index), token)
            afterPalettes.Add(New List(Of String)(afterPalette))
        Next

        Dim afterRegions As List(Of SchematicRegion) = Nothing
        If entry.RemovedRegion IsNot Nothing Then
            Dim beforeSet = If(forward, entry.BeforeRegions, entry.AfterRegions)
            Dim afterSet = If(forward, entry.AfterRegions, entry.BeforeRegions)
            ' The region list must match the expected list element by element, and the removed
            ' region must hash the same as at commit. Either difference means it changed outside
            ' this session.
            If Not Document.Regions.SequenceEqual(beforeSet) OrElse RegionSignature(entry.RemovedRegion, token) <> entry.RemovedSignature Then Throw Conflict()
            ' Re-inserting a removed region on undo rechecks that its offsets still fit alongside
            ' the current regions.
            If Not forward Then ValidatePosition(entry.RemovedRegion, {entry.RemovedRegion.OffsetX, entry.RemovedRegion.OffsetY, entry.RemovedRegion.OffsetZ})
            afterRegions = New List(Of SchematicRegion)(afterSet)
        End If
        Dim afterOffset As Integer() = Nothing
        If entry.MovedRegion IsNot Nothing Then
            RequireRegion(entry.MovedRegion)
            Dim beforeOffset = If(forward, entry.BeforeOffset, entry.AfterOffset)
            Dim target = If(forward, entry.AfterOffset, entry.BeforeOffset)
            afterOffset = target
            ' The region must still sit at the offsets this direction starts from; otherwise it
            ' was moved outside the session.
            If Not beforeOffset.SequenceEqual({entry.MovedRegion.OffsetX, entry.MovedRegion.OffsetY, entry.MovedRegion.OffsetZ}) Then Throw Conflict()
            ValidatePosition(entry.MovedRegion, target)
        End If
        token.ThrowIfCancellationRequested()
        For changeIndex = 0 To entry.Changes.Count - 1
            Dim change = entry.Changes(changeIndex)
            ' Palettes are replaced with fresh lists built in the first phase, so later edits to
            ' the region's palette never alter the stored snapshots.
            change.Region.Palette = afterPalettes(changeIndex)
            For Each cell In change.Cells
                change.Region.Blocks(cell.Index) = If(forward, cell.After, cell.Before)
            Next
        Next
        If afterOffset IsNot Nothing Then
            entry.MovedRegion.OffsetX = afterOffset(0)
            entry.MovedRegion.OffsetY = afterOffset(1)
            entry.MovedRegion.OffsetZ = afterOffset(2)
        End If
        If afterRegions IsNot Nothing Then Document.Regions = afterRegions
    End Sub

    ''' <summary>
    ''' Groups references by region into sets of block indices. Duplicate references collapse in the
    ''' sets but still count toward the one-million limit. A missing key, unknown key or
    ''' out-of-range index rejects the entire selection.
    ''' </summary>
    Private Function ReadSelection(selection As IEnumerable(Of SchematicBlockRef), token As CancellationToken) As Dictionary(Of SchematicRegion, HashSet(Of Integer))
        If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))
        ' Keys are matched with ordinal comparison. ToDictionary throws if two regions share a
        ' key.
        Dim regions = Document.Regions.ToDictionary(Function(region) region.Key, StringComparer.Ordinal)
        Dim selected As New Dictionary(Of SchematicRegion, HashSet(Of Integer))()
        Dim count As Integer
        For Each reference In selection
            token.ThrowIfCancellationRequested()
            count += 1
            If count > MaximumSelection Then Throw New InvalidOperationException("单次选区最多包含 100 万个方块引用，请缩小选区。")
            Dim region As SchematicRegion = Nothing
            If reference.RegionKey Is Nothing OrElse Not regions.TryGetValue(reference.RegionKey, region) OrElse reference.Index < 0 OrElse reference.Index >= region.Blocks.Length Then Throw New ArgumentException("选区引用无效或已过期。", NameOf(selection))
            Dim indices As HashSet(Of Integer) = Nothing
            If Not selected.TryGetValue(region, indices) Then
                indices = New HashSet(Of Integer)()
                selected.Add(region, indices)
            End If
            indices.Add(reference.Index)
        Next
        Return selected
    End Function

    Private Function FindRegion(key As String) As SchematicRegion
        Dim region = Document.Regions.FirstOrDefault(Function(value) String.Equals(value.Key, key, StringComparison.Ordinal))
        If region Is Nothing Then Throw New ArgumentException("区域不存在或已被移除。", NameOf(key))
        Return region
    End Function

    Private Sub RequireRegion(region As SchematicRegion)
        ' Region identity is checked by reference, not by key. A region replaced by an
        ' equal-looking object counts as gone.
        If Not Document.Regions.Any(Function(value) value Is region) Then Throw Conflict()
    End Sub

    ''' <summary>
    ''' Appends the state only when it is missing and returns its index. The caller's list is a copy
    ''' of the region palette, so the live palette is unaffected until Apply. The list is capped at
    ''' 65536 entries.
    ''' </summary>
    Private Shared Function PaletteIndex(palette As List(Of String), state As String) As Integer
        Dim existingIndex = palette.IndexOf(state)
        If existingIndex >= 0 Then Return existingIndex
        If palette.Count >= 65536 Then Throw New InvalidOperationException("调色板已达到 65536 项，无法添加方块。")
        palette.Add(state)
        Return palette.Count - 1
    End Function

    ''' <summary>
    ''' Compares only the block name before any "[" property list, so air with properties still
    ''' counts as air.
    ''' </summary>
    Private Shared Function IsAir(state As String) As Boolean
        Dim propertiesStart = state.IndexOf("["c)
        Dim name = If(propertiesStart < 0, state, state.Substring(0, propertiesStart))
        Return name = "minecraft:air" OrElse name = "minecraft:cave_air" OrElse name = "minecraft:void_air"
    End Function

    ''' <summary>
    ''' For each axis this checks two things. First, the region's last coordinate, offset + size -
    ''' 1, must fit in Integer. Second, the span from the lowest to the highest extent across all
    ''' regions must fit in Integer. For example, offset 10 and size 5 give max 15 and a last
    ''' coordinate of 14.
    ''' </summary>
    Private Sub ValidatePosition(region As SchematicRegion, target() As Integer)
        For axis = 0 To 2
            Dim min = CLng(target(axis))
            Dim size = ({region.Width, region.Height, region.Length})(axis)
            Dim max = min + size
            CheckedInteger(max - 1)
            For Each other In Document.Regions
                If other Is region Then Continue For
                Dim otherMin = CLng(({other.OffsetX, other.OffsetY, other.OffsetZ})(axis))
                min = Math.Min(min, otherMin)
                max = Math.Max(max, otherMin + ({other.Width, other.Height, other.Length})(axis))
            Next
            CheckedInteger(max - min)
        Next
    End Sub

    Private Shared Function CheckedInteger(value As Long) As Integer
        If value < Integer.MinValue OrElse value > Integer.MaxValue Then Throw New InvalidOperationException("区域坐标或总边界超出可保存范围。")
        Return CInt(value)
    End Function

    Private Sub CheckCapacity(cost As Long)
        ' Passes only if the undo stack has room for another entry and the cost fits in the bytes
        ' not already charged to undo entries. Redo entries are not counted here.
        If UndoEntries.Count < MaximumEntries AndAlso cost <= MaximumBytes - UndoEntries.Sum(Function(entry) entry.Cost) Then Return
        Throw New InvalidOperationException($"撤销历史已达到容量限制（最多 {MaximumEntries} 笔、{MaximumBytes} 字节）；操作未执行。请另存当前成果并重新载入后继续。")
    End Sub

    Private Shared Function PaletteCost(palette As IEnumerable(Of String)) As Long
        ' Estimated as 32 bytes plus, per state, 32 bytes and 2 bytes per character. A palette
        ' holding only "minecraft:air" (13 characters) costs 32 + 32 + 26 = 90.
        Return 32L + palette.Sum(Function(state) 32L + state.Length * 2L)
    End Function

    Private Shared Function EstimateCost(entry As EditEntry) As Long
        ' Each entry starts at 512 bytes. Each region change adds 128, 12 per cell and both
        ' palette costs.
        Dim total As Long = 512
        For Each change In entry.Changes
            total += 128 + change.Cells.Length * 12L + PaletteCost(change.BeforePalette) + PaletteCost(change.AfterPalette)
        Next
        ' A removal is charged for the whole region it keeps alive: 4 bytes per block, its palette
        ' and 8 per reference in the two region lists.
        If entry.RemovedRegion IsNot Nothing Then total += 256 + entry.RemovedRegion.Blocks.Length * 4L + PaletteCost(entry.RemovedRegion.Palette) + entry.RemovedRegion.Palette.Count * 16L + (entry.BeforeRegions.Length + entry.AfterRegions.Length) * 8L
        Return total
    End Function

    Private Shared Function Conflict() As InvalidOperationException
        Return New InvalidOperationException("文档在此编辑会话之外发生了变更，无法安全应用撤销或重做；原数据未覆盖。")
    End Function

    ''' <summary>
    ''' Hashes the region's key, name, offsets, sizes, palette and raw block data with SHA-256 and
    ''' returns the digest as Base64. The data goes through a CryptoStream to Stream.Null, so
    ''' nothing is buffered beyond 64 KiB at a time.
    ''' </summary>
    Private Shared Function RegionSignature(region As SchematicRegion, token As CancellationToken) As String
        Using sha As SHA256 = SHA256.Create()
            Using crypto As New CryptoStream(Stream.Null, sha, CryptoStreamMode.Write)
                ' The writer is created with leaveOpen True. Disposing it therefore leaves the
                ' CryptoStream open for FlushFinalBlock, which completes the hash before sha.Hash
                ' is read.
                Using writer As New BinaryWriter(crypto, System.Text.Encoding.UTF8, True)
                    writer.Write(region.Key) : writer.Write(region.Name) : writer.Write(region.OffsetX) : writer.Write(region.OffsetY) : writer.Write(region.OffsetZ)
                    writer.Write(region.Width) : writer.Write(region.Height) : writer.Write(region.Length)
                    writer.Write(region.Palette.Count)
                    For Each state In region.Palette
                        token.ThrowIfCancellationRequested()
                        writer.Write(state)
                    Next
                    writer.Write(region.Blocks.Length)
                    writer.Flush()
                    ' Blocks are copied as raw bytes at 4 per element into a 64 KiB buffer.
                    ' Cancellation is checked between chunks.
                    Dim chunkBytes(65535) As Byte, byteLength = region.Blocks.Length * 4, copied As Integer
                    While copied < byteLength
                        token.ThrowIfCancellationRequested()
                        Dim chunk = Math.Min(chunkBytes.Length, byteLength - copied)
                        Buffer.BlockCopy(region.Blocks, copied, chunkBytes, 0, chunk)
                        crypto.Write(chunkBytes, 0, chunk)
                        copied += chunk
                    End While
                End Using
                crypto.FlushFinalBlock()
                Return Convert.ToBase64String(sha.Hash)
            End Using
        End Using
    End Function
End Class
