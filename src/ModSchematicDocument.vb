' Reads, checks, edits and writes block schematics stored as NBT in two layouts: a multi-region
' "litematic" layout whose block indices are bit-packed into long arrays, and a single-region
' "sponge" layout (versions 1 to 3) whose indices are varints in a byte array. SchematicRead
' parses the file with SchematicNbtRead and builds a SchematicDocument in which each region holds
' a canonical block-state palette and a flat array of palette indices. It also snapshots the
' source format and versions so that later calls cannot convert between them. Each public edit and
' SchematicWrite locks the document and calls ValidateDocument before changing anything. Writing
' starts from copies of the original compounds and overwrites only the fields this module derives,
' so other tags are carried through.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Threading

Public Module ModSchematicDocument
    Public Const SchematicMaxFileBytes As Long = 64L * 1024L * 1024L
    ''' <summary>
    ''' Cap on the summed cell count of all regions in one document. It is enforced while reading
    ''' and again in ValidateDocument, so no later edit can push a document past it.
    ''' </summary>
    Public Const SchematicMaxCells As Long = 8000000L
    ''' <summary>
    ''' Applies to the litematic region compound only; a sponge document is held to exactly one
    ''' region.
    ''' </summary>
    Private Const MaxRegions As Integer = 1024
    ''' <summary>
    ''' Per-region palette limit. It is also checked before SchematicReplaceBlocks appends a state.
    ''' At 65536 entries Bits yields 16 bits per packed cell.
    ''' </summary>
    Private Const MaxPalette As Integer = 65536
    ''' <summary>
    ''' Matches a lowercase id, optionally "namespace:path" where the path may also contain "/",
    ''' followed by an optional bracketed property list without nested brackets. There is no
    ''' IgnoreCase option, so uppercase is rejected. "stone[]" matches with an empty props group,
    ''' which CanonicalState drops.
    ''' </summary>
    Private ReadOnly StatePattern As New Regex("^(?<id>[a-z0-9_.-]+(?::[a-z0-9_./-]+)?)(?:\[(?<props>[^\[\]]*)\])?$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Each comma-separated property must be exactly key=value with no spaces; keys allow only
    ''' [a-z0-9_], while values also allow "." and "-".
    ''' </summary>
    Private ReadOnly PropertyPattern As New Regex("^[a-z0-9_]+=[a-z0-9_.-]+$", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' The format is chosen by content: a root "Regions" key means litematic, and anything else is
    ''' parsed as sponge. The extension is checked only after parsing, so a file whose content and
    ''' extension disagree is rejected even when it parses cleanly.
    ''' </summary>
    Public Function SchematicRead(path As String, Optional token As CancellationToken = Nothing) As SchematicDocument
        Dim nbt = SchematicNbtRead(path, token)
        Dim root = Compound(nbt.Root)
        Dim document = New SchematicDocument With {.Source = nbt}
        If root.ContainsKey("Regions") Then
            ' IntValue without a fallback makes "Version" mandatory; a missing or non-Int tag
            ' throws InvalidDataException before the range check.
            document.Format = "litematic" : document.FormatVersion = IntValue(root, "Version")
            If document.FormatVersion < 4 OrElse document.FormatVersion > 7 Then Throw New NotSupportedException("仅支持 Litematica 格式版本 4–7。")
            ' SubVersion is optional, but when it is present it must be 0 or 1.
            If root.ContainsKey("SubVersion") AndAlso (IntValue(root, "SubVersion") < 0 OrElse IntValue(root, "SubVersion") > 1) Then Throw New NotSupportedException("不支持此 Litematica 子版本，已保留原文件。")
            ' A missing MinecraftDataVersion defaults to 0, which later adds the warning about
            ' unknown data versions.
            document.DataVersion = IntValue(root, "MinecraftDataVersion", 0) : ReadMetadata(document, OptionalCompound(root, "Metadata"))
            Dim regions = RequiredCompound(root, "Regions")
            If regions.Count = 0 OrElse regions.Count > MaxRegions Then Throw New InvalidDataException("投影区域数量无效或超过 1024。")
            ' Passed ByRef so each region adds its volume to a running sum. The cap therefore
            ' applies to all regions together, and reading stops at the first region that crosses
            ' it, before its blocks are decoded.
            Dim totalCells As Long = 0
            ' Regions are added in the enumeration order of the parsed compound. SchematicWrite
            ' later rebuilds the compound in document.Regions order.
            For Each item In regions
                token.ThrowIfCancellationRequested()
                document.Regions.Add(ReadLitematicRegion(item.Key, Compound(item.Value), totalCells, token))
            Next
        Else
            document.Format = "sponge"
            ' Version 3 nests everything under a "Schematic" compound; versions 1 and 2 keep it at
            ' the root.
            Dim hasWrapper = root.ContainsKey("Schematic")
            Dim value = If(hasWrapper, RequiredCompound(root, "Schematic"), root)
            document.FormatVersion = IntValue(value, "Version")
            ' The wrapper must be present exactly when the version is 3. For example, a
            ' "Schematic" wrapper holding Version 2 gives True <> False and throws.
            If document.FormatVersion < 1 OrElse document.FormatVersion > 3 OrElse hasWrapper <> (document.FormatVersion = 3) Then Throw New NotSupportedException("仅支持 Sponge v1/v2 根结构及 v3 Schematic 子结构。")
            ' DataVersion may be absent only in version 1, where it defaults to 0; versions 2 and
            ' 3 require an Int.
            document.DataVersion = If(document.FormatVersion = 1, IntValue(value, "DataVersion", 0), IntValue(value, "DataVersion")) : ReadMetadata(document, OptionalCompound(value, "Metadata"))
            document.Regions.Add(ReadSpongeRegion(value, document.FormatVersion, token))
        End If
        RequireExtension(path, document.Format)
        ' Snapshot of what was read. ValidateDocument compares Format, FormatVersion and
        ' DataVersion against these, so if a caller changes any of them, every later edit and
        ' write fails instead of converting.
        document.SourceFormat = document.Format
        document.SourceVersion = document.FormatVersion
        document.SourceDataVersion = document.DataVersion
        If document.DataVersion <= 0 Then document.Warnings.Add("文件未提供可用的 Minecraft 数据版本；不会自动升级或转换方块数据。")
        ' This entity and tick notice is added on every read, whichever format was detected.
        document.Warnings.Add("预览不包含实体外观；实体、方块实体、刻数据及未知 NBT 会保留。替换命中方块实体或含待执行刻的区域时会拒绝修改。")
        If document.Regions.Any(Function(region) region.UsesWorldEditOffset) Then document.Warnings.Add("已识别旧版 WorldEdit 粘贴偏移；区域位置显示该粘贴偏移，原始世界坐标会保留。")
        ' Rechecks what the region readers leave open, such as duplicate keys and whether each
        ' region's far corner still fits in Int32.
        ValidateDocument(document, token)
        Return document
    End Function

    Public Sub SchematicWrite(document As SchematicDocument, path As String, Optional token As CancellationToken = Nothing)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        ' Every public mutator in this module locks the same document instance, so writes and
        ' edits on one document run one at a time.
        SyncLock document
            ValidateDocument(document, token) : RequireExtension(path, document.Format)
            ' CopyCompound is a shallow copy, so assigning new tags below leaves document.Source
            ' unchanged, while nested tags that are not replaced stay shared with the source.
            Dim rootTag = CopyCompound(Compound(document.Source.Root))
            If document.Format = "litematic" Then
                ' Rebuilt from scratch with region.Key as the name, so a region removed through
                ' SchematicRemoveRegion is absent from the output.
                Dim regionsTag As New Dictionary(Of String, SchematicNbtTag)(StringComparer.Ordinal)
                For Each region In document.Regions
                    token.ThrowIfCancellationRequested()
                    Dim regionTag = CopyCompound(region.SourceTag)
                    ' Litematic Position is the corner from which a possibly negative size
                    ' extends, so the stored minimum corner is converted back. Example: OffsetX 10
                    ' with signed size -3 writes 12, and reading gives 12 + min(0, -3 + 1) = 10
                    ' again.
                    regionTag("Position") = CompoundTag(WriteVector(OptionalCompound(regionTag, "Position"), OriginForSize(region.OffsetX, region.SignedSize(0)), OriginForSize(region.OffsetY, region.SignedSize(1)), OriginForSize(region.OffsetZ, region.SignedSize(2))))
                    Dim palette As New SchematicNbtList With {.ElementType = SchematicNbtType.CompoundTag}
                    For i = 0 To region.Palette.Count - 1
                        ' An entry unchanged at the same index reuses its original compound, which
                        ' keeps any extra fields. Entries appended by replacement lie beyond
                        ' PaletteTags.Count; AndAlso then skips SourcePalette(i) and builds a
                        ' fresh tag.
                        If i < region.PaletteTags.Count AndAlso region.Palette(i) = region.SourcePalette(i) Then palette.Items.Add(region.PaletteTags(i)) Else palette.Items.Add(StateToTag(region.Palette(i)))
                    Next
                    regionTag("BlockStatePalette") = New SchematicNbtTag(SchematicNbtType.ListTag, palette)
                    ' The bit width is recomputed from the current palette size, so a palette that
                    ' grew past a power of two widens every packed entry.
                    regionTag("BlockStates") = New SchematicNbtTag(SchematicNbtType.LongArrayTag, EncodePacked(region.Blocks, region.Palette.Count, token))
                    regionsTag.Add(region.Key, CompoundTag(regionTag))
                Next
                rootTag("Regions") = CompoundTag(regionsTag)
                Dim metadata = WriteMetadata(document, OptionalCompound(rootTag, "Metadata")) : metadata("RegionCount") = IntTag(document.Regions.Count)
                ' The sum stays within Int32 because the total volume is capped at
                ' SchematicMaxCells.
                metadata("TotalVolume") = IntTag(CInt(document.Regions.Sum(Function(region) CType(region.Blocks.Length, Long))))
                ' Counts cells whose state id is not one of the three air ids; block properties do
                ' not affect the test.
                metadata("TotalBlocks") = IntTag(document.Regions.Sum(Function(region) region.Blocks.Count(Function(index) Not IsAir(region.Palette(index)))))
                ' Enclosing box across regions: minimum offset and maximum offset + size per axis.
                ' Example: regions at x 0 with width 5 and at x 10 with width 2 give left 0, right
                ' 12 and EnclosingSize x 12.
                Dim left = document.Regions.Min(Function(region) CType(region.OffsetX, Long)), bottom = document.Regions.Min(Function(region) CType(region.OffsetY, Long)), back = document.Regions.Min(Function(region) CType(region.OffsetZ, Long))
                Dim right = document.Regions.Max(Function(region) CType(region.OffsetX, Long) + region.Width), top = document.Regions.Max(Function(region) CType(region.OffsetY, Long) + region.Height), front = document.Regions.Max(Function(region) CType(region.OffsetZ, Long) + region.Length)
                metadata("EnclosingSize") = CompoundTag(WriteVector(OptionalCompound(metadata, "EnclosingSize"), CheckedInt(right - left), CheckedInt(top - bottom), CheckedInt(front - back)))
                metadata("TimeModified") = New SchematicNbtTag(SchematicNbtType.LongTag, DateTimeOffset.UtcNow.ToUnixTimeMilliseconds()) : rootTag("Metadata") = CompoundTag(metadata)
            Else
                ' Version 3 works on a copy of the "Schematic" compound; versions 1 and 2 work on
                ' a copy of the root itself.
                Dim target = CopyCompound(If(document.FormatVersion = 3, RequiredCompound(rootTag, "Schematic"), rootTag)), region = document.Regions(0)
                Dim metadata = WriteMetadata(document, OptionalCompound(target, "Metadata"))
                ' The offset goes back where it was read from. A legacy metadata offset is written
                ' to WEOffsetX/Y/Z and leaves the top-level "Offset" tag as it was; otherwise the
                ' top-level "Offset" array is set.
                If region.UsesWorldEditOffset Then
                    metadata("WEOffsetX") = IntTag(region.OffsetX) : metadata("WEOffsetY") = IntTag(region.OffsetY) : metadata("WEOffsetZ") = IntTag(region.OffsetZ)
                    Dim weEdit = OptionalCompound(metadata, "WorldEdit")
                    ' In this single-line If, all the colon-separated statements run only when the
                    ' nested compound already has "Offset"; no WorldEdit compound is created when
                    ' it is absent.
                    If weEdit.ContainsKey("Offset") Then weEdit = CopyCompound(weEdit) : weEdit("Offset") = New SchematicNbtTag(SchematicNbtType.IntArrayTag, New Integer() {region.OffsetX, region.OffsetY, region.OffsetZ}) : metadata("WorldEdit") = CompoundTag(weEdit)
                Else
                    target("Offset") = New SchematicNbtTag(SchematicNbtType.IntArrayTag, New Integer() {region.OffsetX, region.OffsetY, region.OffsetZ})
                End If
                target("Metadata") = CompoundTag(metadata)
                ' For versions 1 and 2 the container is the same dictionary as target, so palette
                ' and data land directly in it.
                Dim blockContainer = If(document.FormatVersion = 3, CopyCompound(RequiredCompound(target, "Blocks")), target)
                ' Ids are written densely as 0..n-1 in palette order; the ids originally read into
                ' SpongeIds are not used here.
                Dim ids = SpongeWriteIds(region), palette As New Dictionary(Of String, SchematicNbtTag)(StringComparer.Ordinal)
                For i = 0 To region.Palette.Count - 1
                    ' Sponge stores the palette keyed by state, so two indices with the same state
                    ' cannot be written and the write is refused.
                    If palette.ContainsKey(region.Palette(i)) Then Throw New InvalidDataException("Sponge 调色板包含重复方块状态。")
                    palette.Add(region.Palette(i), IntTag(ids(i)))
                Next
                blockContainer("Palette") = CompoundTag(palette)
                blockContainer(If(document.FormatVersion = 3, "Data", "BlockData")) = New SchematicNbtTag(SchematicNbtType.ByteArrayTag, EncodeVarints(region.Blocks, ids, token))
                ' Single-line If/Else: version 3 puts the updated Blocks and Schematic compounds
                ' back into the root; versions 1 and 2 set PaletteMax and make target, which
                ' already holds the new metadata and offset, the root.
                If document.FormatVersion = 3 Then target("Blocks") = CompoundTag(blockContainer) : rootTag("Schematic") = CompoundTag(target) Else target("PaletteMax") = IntTag(region.Palette.Count) : rootTag = target
            End If
            token.ThrowIfCancellationRequested()
            ' Output is gzip-compressed whether or not the source was, and it keeps the source
            ' root name.
            SchematicNbtWrite(New SchematicNbtFile With {.Name = document.Source.Name, .IsGzip = True, .Root = CompoundTag(rootTag)}, path, token)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Works in two phases: every target region is checked and planned first, and only then are the
    ''' cells rewritten. A failure from attachments, a full palette or cancellation therefore leaves
    ''' all regions unchanged. An empty or null key targets every region. The result is the number
    ''' of changed cells.
    ''' </summary>
    Public Function SchematicReplaceBlocks(document As SchematicDocument, regionKey As String, fromState As String, toState As String, Optional token As CancellationToken = Nothing) As Integer
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        SyncLock document
            ' Both states are canonicalized, so "stone" and "minecraft:stone" compare equal; a
            ' malformed state throws before anything is scanned.
            ValidateDocument(document, token) : fromState = CanonicalState(fromState) : toState = CanonicalState(toState)
            If fromState = toState Then Return 0
            Dim targets = If(String.IsNullOrEmpty(regionKey), document.Regions.ToList(), New List(Of SchematicRegion) From {FindRegion(document, regionKey)})
            Dim plan As New List(Of Tuple(Of SchematicRegion, HashSet(Of Integer), Integer, List(Of String)))
            Dim total As Integer = 0
            For Each region In targets
                token.ThrowIfCancellationRequested()
                ' A set, because a palette may list the same state at more than one index; every
                ' such index is replaced.
                Dim matches = New HashSet(Of Integer)(Enumerable.Range(0, region.Palette.Count).Where(Function(index) region.Palette(index) = fromState))
                If matches.Count = 0 Then Continue For
                Dim count As Integer = 0
                For index = 0 To region.Blocks.Length - 1
                    ' Cancellation is polled once every 4096 cells to keep the scan cheap.
                    If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
                    If matches.Contains(region.Blocks(index)) Then count += 1
                Next
                If count = 0 Then Continue For
                ' Throws if the region has pending ticks or a block entity sits on a matching
                ' cell, which stops the whole replacement.
                CheckReplacementAttachments(document, region, matches, token)
                ' Works on a copy of the palette. An existing toState entry is reused, and the
                ' fromState entry stays in the palette even when no cell uses it any more.
                Dim palette = New List(Of String)(region.Palette), targetIndex = palette.IndexOf(toState)
                If targetIndex < 0 Then
                    If palette.Count >= MaxPalette Then Throw New InvalidDataException("调色板已达到 65536 项，无法添加方块。")
                    targetIndex = palette.Count : palette.Add(toState)
                End If
                plan.Add(Tuple.Create(region, matches, targetIndex, palette)) : total += count
            Next
            ' Last cancellation point; past here the apply loop runs to the end without checks, so
            ' regions are never left half-rewritten.
            token.ThrowIfCancellationRequested()
            For Each work In plan
                work.Item1.Palette = work.Item4
                For index = 0 To work.Item1.Blocks.Length - 1
                    If work.Item2.Contains(work.Item1.Blocks(index)) Then work.Item1.Blocks(index) = work.Item3
                Next
            Next
            Return total
        End SyncLock
    End Function

    ''' <summary>
    ''' New offsets are computed in Long and must fit Int32, as must the far corner of the moved
    ''' region and the enclosing extent of all regions on each axis. Only then are the offsets
    ''' assigned. Example: OffsetX 2147483640 with width 10 and dx 0 fails because x + 9 overflows.
    ''' </summary>
    Public Sub SchematicMoveRegion(document As SchematicDocument, regionKey As String, dx As Integer, dy As Integer, dz As Integer)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        SyncLock document
            ValidateDocument(document, Nothing) : Dim region = FindRegion(document, regionKey), x = CheckedInt(CType(region.OffsetX, Long) + dx), y = CheckedInt(CType(region.OffsetY, Long) + dy), z = CheckedInt(CType(region.OffsetZ, Long) + dz)
            CheckedInt(CType(x, Long) + region.Width - 1) : CheckedInt(CType(y, Long) + region.Height - 1) : CheckedInt(CType(z, Long) + region.Length - 1)
            Dim minimum = {CType(x, Long), CType(y, Long), CType(z, Long)}, maximum = {minimum(0) + region.Width, minimum(1) + region.Height, minimum(2) + region.Length}
            For axis = 0 To 2
                For Each other In document.Regions
                    If other Is region Then Continue For
                    ' The array literal selects the component for the current axis from the other
                    ' region's offsets and sizes.
                    minimum(axis) = Math.Min(minimum(axis), CType({other.OffsetX, other.OffsetY, other.OffsetZ}(axis), Long))
                    maximum(axis) = Math.Max(maximum(axis), CType({other.OffsetX, other.OffsetY, other.OffsetZ}(axis), Long) + {other.Width, other.Height, other.Length}(axis))
                Next
                CheckedInt(maximum(axis) - minimum(axis))
            Next
            region.OffsetX = x : region.OffsetY = y : region.OffsetZ = z
        End SyncLock
    End Sub

    Public Sub SchematicRemoveRegion(document As SchematicDocument, regionKey As String)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        SyncLock document
            ValidateDocument(document, Nothing) : Dim region = FindRegion(document, regionKey)
            ' Checked after FindRegion, so an unknown key reports a missing region first. Because
            ' sponge documents must hold exactly one region, they can never lose one here.
            If document.Regions.Count <= 1 Then Throw New InvalidOperationException("不能移除最后一个区域。")
            document.Regions.Remove(region)
        End SyncLock
    End Sub

    Private Function ReadLitematicRegion(key As String, tag As Dictionary(Of String, SchematicNbtTag), ByRef total As Long, token As CancellationToken) As SchematicRegion
        Dim position = ReadVector(RequiredCompound(tag, "Position")), size = ReadVector(RequiredCompound(tag, "Size"))
        ' A negative size extends from Position toward smaller coordinates, so the minimum corner
        ' is position + size + 1. Example: x 5 with size -3 gives 3 and covers 3..5; a positive
        ' size adds 0. A zero size throws in AbsSize.
        Dim region As New SchematicRegion With {.Key = key, .Name = key, .SourceKey = key, .SourceTag = tag, .SignedSize = size, .Width = AbsSize(size(0)), .Height = AbsSize(size(1)), .Length = AbsSize(size(2)),
            .OffsetX = CheckedInt(CType(position(0), Long) + Math.Min(0, CType(size(0), Long) + 1)), .OffsetY = CheckedInt(CType(position(1), Long) + Math.Min(0, CType(size(1), Long) + 1)), .OffsetZ = CheckedInt(CType(position(2), Long) + Math.Min(0, CType(size(2), Long) + 1))}
        ' Volume rejects a single oversized region, and the running total rejects the document as
        ' a whole.
        Dim cellCount = Volume(region) : total += cellCount : If total > SchematicMaxCells Then Throw New InvalidDataException("投影总方块体积超过 800 万。")
        Dim palette = ListValue(tag, "BlockStatePalette", SchematicNbtType.CompoundTag)
        If palette.Count = 0 OrElse palette.Count > MaxPalette Then Throw New InvalidDataException("方块调色板大小无效。")
        For Each item In palette
            token.ThrowIfCancellationRequested()
            ' The original compound is kept beside its canonical string so the writer can reuse it
            ' unchanged.
            region.Palette.Add(StateFromTag(Compound(item))) : region.PaletteTags.Add(item)
        Next
        ' SourcePalette is the snapshot that SchematicWrite compares against to decide which
        ' palette tags to rebuild.
        region.SourcePalette = region.Palette.ToList() : Dim data As Long() = RequireTag(tag, "BlockStates", SchematicNbtType.LongArrayTag).Value
        region.Blocks = DecodePacked(data, cellCount, region.Palette.Count, token) : Return region
    End Function

    Private Function ReadSpongeRegion(tag As Dictionary(Of String, SchematicNbtTag), version As Integer, token As CancellationToken) As SchematicRegion
        ' A missing Offset means the region starts at the origin.
        Dim offset = ReadIntVector(tag, "Offset", {0, 0, 0})
        Dim region As New SchematicRegion With {.Key = "main", .Name = "主区域", .SourceKey = "main", .SourceTag = tag,
            .Width = CInt(RequireTag(tag, "Width", SchematicNbtType.ShortTag).Value) And 65535, .Height = CInt(RequireTag(tag, "Height", SchematicNbtType.ShortTag).Value) And 65535, .Length = CInt(RequireTag(tag, "Length", SchematicNbtType.ShortTag).Value) And 65535}
        Dim metadata = OptionalCompound(tag, "Metadata")
        ' Only versions 1 and 2 honor legacy metadata offsets. WEOffsetX alone triggers this
        ' branch, and then Y and Z become required.
        If version < 3 AndAlso metadata.ContainsKey("WEOffsetX") Then offset = {IntValue(metadata, "WEOffsetX"), IntValue(metadata, "WEOffsetY"), IntValue(metadata, "WEOffsetZ")} : region.UsesWorldEditOffset = True
        region.OffsetX = offset(0) : region.OffsetY = offset(1) : region.OffsetZ = offset(2) : region.SignedSize = {region.Width, region.Height, region.Length} : Dim cellCount = Volume(region)
        Dim blockContainer = If(version = 3, RequiredCompound(tag, "Blocks"), tag), paletteTag = RequiredCompound(blockContainer, "Palette")
        If paletteTag.Count = 0 OrElse paletteTag.Count > MaxPalette Then Throw New InvalidDataException("缺少可用的本地方块调色板；不支持全局数字 ID 投影。")
        Dim ids As New Dictionary(Of Integer, Integer), states As New HashSet(Of String)(StringComparer.Ordinal)
        For Each item In paletteTag
            token.ThrowIfCancellationRequested() : If item.Value.Type <> SchematicNbtType.IntTag Then Throw New InvalidDataException("Sponge 调色板 ID 必须为 Int。")
            ' Keys are canonicalized, so "stone" and "minecraft:stone" count as the same state and
            ' are rejected together as duplicates.
            Dim id = CInt(item.Value.Value), state = CanonicalState(item.Key)
            If id < 0 OrElse ids.ContainsKey(id) OrElse Not states.Add(state) Then Throw New InvalidDataException("Sponge 调色板 ID 或状态重复/无效。")
            ' ids maps each stored id to the local index in file order; DecodeVarints uses it to
            ' translate every cell.
            ids.Add(id, region.Palette.Count) : region.SpongeIds.Add(id) : region.Palette.Add(state)
        Next
        region.SourcePalette = region.Palette.ToList()
        Dim data As Byte() = RequireTag(blockContainer, If(version = 3, "Data", "BlockData"), SchematicNbtType.ByteArrayTag).Value
        region.Blocks = DecodeVarints(data, cellCount, ids, token) : Return region
    End Function

    Friend Sub CheckReplacementAttachments(document As SchematicDocument, region As SchematicRegion, matches As HashSet(Of Integer), token As CancellationToken)
        ' A cell is edited when its current palette index is one of the matched indices.
        CheckEditedCellAttachments(document, region, Function(index) matches.Contains(region.Blocks(index)), token)
    End Sub

    ''' <summary>
    ''' Refuses edits that could separate a cell from its attached data. isEdited receives the flat
    ''' cell index computed below.
    ''' </summary>
    Friend Sub CheckEditedCellAttachments(document As SchematicDocument, region As SchematicRegion, isEdited As Func(Of Integer, Boolean), token As CancellationToken)
        ' Sponge version 3 keeps block entities inside "Blocks"; other layouts keep them on the
        ' region compound. Tick lists are always looked up on the region compound itself.
        Dim blockContainer = If(document.Format = "sponge" AndAlso document.FormatVersion = 3, RequiredCompound(region.SourceTag, "Blocks"), region.SourceTag)
        For Each key In {"PendingBlockTicks", "PendingFluidTicks", "block_ticks", "fluid_ticks"}
            If region.SourceTag.ContainsKey(key) Then
                Dim value = region.SourceTag(key)
                ' Any non-list value or non-empty tick list blocks every edit in the region,
                ' whichever cells are affected.
                If value.Type <> SchematicNbtType.ListTag OrElse DirectCast(value.Value, SchematicNbtList).Items.Count > 0 Then Throw New InvalidOperationException("区域「" + region.Name + "」含待执行刻数据，无法安全替换方块；原数据未修改。")
            End If
        Next
        For Each key In {"TileEntities", "BlockEntities"}
            If blockContainer.ContainsKey(key) Then
                For Each entry In ListValue(blockContainer, key, SchematicNbtType.CompoundTag)
                    token.ThrowIfCancellationRequested() : Dim data = Compound(entry), position As Integer()
                    Try
                        ' Litematic entries carry x, y and z Int fields; sponge entries need a
                        ' three-item "Pos" array, because a fallback of Nothing makes it required.
                        position = If(document.Format = "litematic", ReadVector(data), ReadIntVector(data, "Pos", Nothing))
                    Catch ex As InvalidDataException
                        ' A missing or malformed position is turned into
                        ' InvalidOperationException, so callers see a refused edit rather than a
                        ' corrupt file.
                        Throw New InvalidOperationException("区域包含无法定位的方块实体，无法安全替换；原数据未修改。", ex)
                    End Try
                    ' Positions are relative to the region; one outside it cannot be mapped to a
                    ' cell, so the edit is refused.
                    If position(0) < 0 OrElse position(0) >= region.Width OrElse position(1) < 0 OrElse position(1) >= region.Height OrElse position(2) < 0 OrElse position(2) >= region.Length Then Throw New InvalidOperationException("区域包含越界方块实体，无法安全替换；原数据未修改。")
                    ' Flat index with x fastest, then z, then y: x + z*W + y*W*L. Example: W 4, L
                    ' 3 and (1, 2, 2) give 1 + 8 + 24 = 33.
                    Dim flat = position(0) + (position(2) * region.Width) + (position(1) * region.Width * region.Length)
                    If isEdited(flat) Then Throw New InvalidOperationException("编辑目标包含箱子、告示牌等方块实体，已拒绝修改以保留其数据。")
                Next
            End If
        Next
    End Sub

    Friend Sub ValidateDocument(document As SchematicDocument, token As CancellationToken)
        ' Rejects documents not produced by SchematicRead and any change to the snapshot taken
        ' when reading.
        If document.Source Is Nothing OrElse document.Format <> document.SourceFormat OrElse document.FormatVersion <> document.SourceVersion OrElse document.DataVersion <> document.SourceDataVersion Then Throw New InvalidDataException("只能在原格式和数据版本中编辑已读取的投影，不能直接转换版本。")
        If document.Regions Is Nothing OrElse document.Regions.Count = 0 OrElse document.Regions.Count > MaxRegions OrElse (document.Format = "sponge" AndAlso document.Regions.Count <> 1) Then Throw New InvalidDataException("投影区域数量无效。")
        Dim total As Long, names As New HashSet(Of String)(StringComparer.Ordinal)
        For Each region In document.Regions
            ' Keys must be unique under ordinal comparison and must still equal SourceKey, so
            ' renaming a region is refused.
            token.ThrowIfCancellationRequested() : If region Is Nothing OrElse region.SourceTag Is Nothing OrElse region.Key <> region.SourceKey OrElse Not names.Add(region.Key) Then Throw New InvalidDataException("区域来源无效或名称重复。")
            ' Sizes must still equal the absolute values of the signed sizes that were read, so
            ' dimensions cannot change.
            If region.SignedSize Is Nothing OrElse region.Width <> AbsSize(region.SignedSize(0)) OrElse region.Height <> AbsSize(region.SignedSize(1)) OrElse region.Length <> AbsSize(region.SignedSize(2)) Then Throw New InvalidDataException("不支持直接改变区域尺寸。")
            ' Blocks must hold exactly one index per cell, and the running total keeps the
            ' document within the cell cap.
            total += Volume(region) : If total > SchematicMaxCells OrElse region.Blocks Is Nothing OrElse region.Blocks.Length <> Volume(region) Then Throw New InvalidDataException("投影方块数量无效或超过 800 万。")
            ' The far corner on each axis must still fit in Int32 after any offset change.
            CheckedInt(CType(region.OffsetX, Long) + region.Width - 1) : CheckedInt(CType(region.OffsetY, Long) + region.Height - 1) : CheckedInt(CType(region.OffsetZ, Long) + region.Length - 1)
            If region.Palette Is Nothing OrElse region.Palette.Count = 0 OrElse region.Palette.Count > MaxPalette Then Throw New InvalidDataException("方块调色板大小无效。")
            For Each state In region.Palette
                ' Each palette entry must already be in canonical form, since edits and writing
                ' compare states as plain strings.
                If state <> CanonicalState(state) Then Throw New InvalidDataException("方块状态必须为规范化格式。")
            Next
            For index = 0 To region.Blocks.Length - 1
                If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
                ' Each index must address an existing palette entry; both encoders rely on this.
                If region.Blocks(index) < 0 OrElse region.Blocks(index) >= region.Palette.Count Then Throw New InvalidDataException("方块索引超出调色板范围。")
            Next
        Next
    End Sub

    Public Function SchematicCanonicalState(value As String) As String
        Return CanonicalState(value)
    End Function

    ''' <summary>
    ''' Throws on null or on more than 4096 characters. It adds the default "minecraft:" namespace
    ''' and sorts properties by key. Example: "stone[waterlogged=false,facing=north]" becomes
    ''' "minecraft:stone[facing=north,waterlogged=false]", and "stone[]" becomes "minecraft:stone".
    ''' </summary>
    Private Function CanonicalState(value As String) As String
        If value Is Nothing OrElse value.Length > 4096 Then Throw New InvalidDataException("方块状态为空或过长。")
        Dim match = StatePattern.Match(value) : If Not match.Success Then Throw New InvalidDataException("无效方块状态：" + value)
        Dim id = match.Groups("id").Value : If Not id.Contains(":") Then id = "minecraft:" + id
        ' Ordinal key sorting makes the result independent of the order in which properties were
        ' written.
        Dim properties As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
        ' The length test handles "[]", which matches the group with an empty value.
        If match.Groups("props").Success AndAlso match.Groups("props").Value.Length > 0 Then
            For Each [property] In match.Groups("props").Value.Split(","c)
                If Not PropertyPattern.IsMatch([property]) Then Throw New InvalidDataException("无效方块属性：" + [property])
                Dim index = [property].IndexOf("="c), key = [property].Substring(0, index)
                If properties.ContainsKey(key) Then Throw New InvalidDataException("方块属性重复：" + key)
                properties.Add(key, [property].Substring(index + 1))
            Next
        End If
        Return id + If(properties.Count <> 0, "[" + String.Join(",", properties.Select(Function(pair) pair.Key + "=" + pair.Value)) + "]", "")
    End Function

    ''' <summary>
    ''' Name must be a string tag and every property value must be a string tag. The joined text
    ''' then goes through CanonicalState, which validates the keys and values and fixes their order.
    ''' </summary>
    Private Function StateFromTag(tag As Dictionary(Of String, SchematicNbtTag)) As String
        Dim name = TextValue(tag, "Name"), properties = OptionalCompound(tag, "Properties")
        Return CanonicalState(name + If(properties.Count = 0, "", "[" + String.Join(",", properties.Select(Function(pair) pair.Key + "=" + CStr(RequireTag(properties, pair.Key, SchematicNbtType.StringTag).Value))) + "]"))
    End Function

    Private Function StateToTag(state As String) As SchematicNbtTag
        ' Re-canonicalizing guarantees the bracket and "=" layout that the splits below depend on.
        state = CanonicalState(state) : Dim index = state.IndexOf("["c)
        Dim values As New Dictionary(Of String, SchematicNbtTag)(StringComparer.Ordinal) From {{"Name", New SchematicNbtTag(SchematicNbtType.StringTag, If(index < 0, state, state.Substring(0, index)))}}
        If index >= 0 Then
            Dim properties As New Dictionary(Of String, SchematicNbtTag)(StringComparer.Ordinal)
            ' Takes the text between the brackets: it starts after "[" and its length leaves out
            ' the trailing "]".
            For Each item In state.Substring(index + 1, state.Length - index - 2).Split(","c)
                Dim separator = item.IndexOf("="c) : properties.Add(item.Substring(0, separator), New SchematicNbtTag(SchematicNbtType.StringTag, item.Substring(separator + 1)))
            Next
            values("Properties") = CompoundTag(properties)
        End If
        Return CompoundTag(values)
    End Function

    Private Function IsAir(state As String) As Boolean
        ' Only the id before "[" is compared, so properties are ignored. This relies on canonical
        ' ids that already carry the namespace.
        Dim id = state.Split("["c)(0)
        Return id = "minecraft:air" OrElse id = "minecraft:cave_air" OrElse id = "minecraft:void_air"
    End Function

    ''' <summary>
    ''' Bits needed to store the value paletteCount - 1, with a floor of 2. Examples: 1 entry gives
    ''' 2, 5 gives 3, 16 gives 4, 17 gives 5 and 65536 gives 16.
    ''' </summary>
    Private Function Bits(paletteCount As Integer) As Integer
        Dim value = paletteCount - 1, result As Integer
        While value > 0 : result += 1 : value >>= 1 : End While
        Return Math.Max(2, result)
    End Function

    Private Function Unsigned(value As Long) As ULong
        ' Reinterprets the bits of a signed long as unsigned by moving the sign bit separately; a
        ' direct CULng of a negative value would overflow. Signed performs the reverse.
        Return CULng(value And Long.MaxValue) Or If(value < 0, &H8000000000000000UL, 0UL)
    End Function

    Private Function Signed(value As ULong) As Long
        Return CLng(value And &H7FFFFFFFFFFFFFFFUL) Or (If(value >= &H8000000000000000UL, Long.MinValue, 0L))
    End Function

    ''' <summary>
    ''' The array length must be ceil(count*bits/64). For example, 27 cells at 2 bits need 54 bits,
    ''' which is one long.
    ''' </summary>
    Private Function DecodePacked(data As Long(), count As Integer, paletteCount As Integer, token As CancellationToken) As Integer()
        Dim bitCount = Bits(paletteCount), expected = ((CLng(count) * bitCount) + 63) \ 64 : If data.Length <> expected Then Throw New InvalidDataException("Litematica 方块长数组长度与尺寸/调色板不符。")
        Dim result(count - 1) As Integer, mask = (1UL << bitCount) - 1UL
        For index = 0 To count - 1
            If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
            ' Example with 5 bits: index 12 starts at bit 60, so item is 0, offset is 60, and the
            ' low 4 bits come from long 0.
            Dim bit = CLng(index) * bitCount, item = CInt(bit >> 6), offset = CInt(bit And 63), value = Unsigned(data(item)) >> offset
            ' An entry that crosses a long boundary takes its high bits from the start of the next
            ' long.
            If offset + bitCount > 64 Then value = value Or (Unsigned(data(item + 1)) << (64 - offset))
            ' Values that fit the mask but reach past the palette are still rejected.
            result(index) = CInt(value And mask) : If result(index) >= paletteCount Then Throw New InvalidDataException("Litematica 方块索引超出调色板范围。")
        Next
        Return result
    End Function

    Private Function EncodePacked(data As Integer(), paletteCount As Integer, token As CancellationToken) As Long()
        ' Starts from a zeroed array and ORs each entry in place. The part of a straddling value
        ' shifted beyond bit 63 is dropped here and written to the next long below.
        Dim bitCount = Bits(paletteCount), result(CInt(((CLng(data.Length) * bitCount) + 63) \ 64) - 1) As Long
        For index = 0 To data.Length - 1
            If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
            Dim bit = CLng(index) * bitCount, item = CInt(bit >> 6), offset = CInt(bit And 63), value = CULng(data(index))
            result(item) = Signed(Unsigned(result(item)) Or (value << offset))
            If offset + bitCount > 64 Then result(item + 1) = Signed(Unsigned(result(item + 1)) Or (value >> (64 - offset)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each value is read in 7-bit groups, low group first, with bit 128 meaning another byte
    ''' follows. Example: bytes 0x96 0x01 give 22 + 1*128 = 150. Each value is then mapped through
    ''' palette, and leftover bytes after the last cell are rejected.
    ''' </summary>
    Private Function DecodeVarints(data As Byte(), count As Integer, palette As Dictionary(Of Integer, Integer), token As CancellationToken) As Integer()
        Dim result(count - 1) As Integer, cursor As Integer
        For index = 0 To count - 1
            If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
            Dim value As Long = 0, shift As Integer = 0, complete As Boolean = False
            Do
                ' Allows at most five bytes per value: the check fires when a sixth byte would be
                ' needed, and also when the data runs out mid-value.
                If cursor >= data.Length OrElse shift >= 35 Then Throw New InvalidDataException("Sponge 方块 VarInt 截断或过长。")
                Dim item = data(cursor) : cursor += 1 : value = value Or (CLng(item And 127) << shift)
                If item < 128 Then complete = True : Exit Do
                shift += 7
            Loop
            Dim paletteIndex As Integer
            ' The value is accumulated in Long so oversized five-byte encodings can be detected
            ' before narrowing; values above Int32 range or missing from the palette throw.
            If Not complete OrElse value > Integer.MaxValue OrElse Not palette.TryGetValue(CInt(value), paletteIndex) Then Throw New InvalidDataException("Sponge 方块索引超出调色板范围。")
            result(index) = paletteIndex
        Next
        If cursor <> data.Length Then Throw New InvalidDataException("Sponge 方块数组包含多余的 VarInt 数据。")
        Return result
    End Function

    Private Function SpongeWriteIds(region As SchematicRegion) As Integer()
        ' Identity mapping: each palette index is written as its own id.
        Return Enumerable.Range(0, region.Palette.Count).ToArray()
    End Function

    ''' <summary>
    ''' Emits each id in 7-bit groups with the continuation bit on every group but the last.
    ''' Example: 300 becomes 0xAC then 0x02. The ids here are non-negative palette positions.
    ''' </summary>
    Private Function EncodeVarints(data As Integer(), ids As Integer(), token As CancellationToken) As Byte()
        Using stream As New MemoryStream()
            For index = 0 To data.Length - 1
                If (index And 4095) = 0 Then token.ThrowIfCancellationRequested()
                Dim value As Integer = ids(data(index))
                While (value And Not 127) <> 0 : stream.WriteByte(CByte(value And 127 Or 128)) : value >>= 7 : End While
                stream.WriteByte(CByte(value))
            Next
            Return stream.ToArray()
        End Using
    End Function

    Private Sub ReadMetadata(document As SchematicDocument, metadata As Dictionary(Of String, SchematicNbtTag))
        ' Missing fields read as empty strings; a present field with a non-string type throws.
        document.Name = TextValue(metadata, "Name", "") : document.Author = TextValue(metadata, "Author", "") : document.Description = TextValue(metadata, "Description", "")
    End Sub

    Private Function WriteMetadata(document As SchematicDocument, source As Dictionary(Of String, SchematicNbtTag)) As Dictionary(Of String, SchematicNbtTag)
        ' Copies the existing metadata compound so other keys survive, and writes Nothing values
        ' as empty strings.
        Dim result = CopyCompound(source) : result("Name") = New SchematicNbtTag(SchematicNbtType.StringTag, If(document.Name, "")) : result("Author") = New SchematicNbtTag(SchematicNbtType.StringTag, If(document.Author, "")) : result("Description") = New SchematicNbtTag(SchematicNbtType.StringTag, If(document.Description, "")) : Return result
    End Function

    Private Function RequireTag(source As Dictionary(Of String, SchematicNbtTag), key As String, kind As SchematicNbtType) As SchematicNbtTag
        Dim result As SchematicNbtTag = Nothing
        ' A missing key, a Nothing value and a wrong tag type all raise the same
        ' InvalidDataException naming the key.
        If Not source.TryGetValue(key, result) OrElse result Is Nothing OrElse result.Type <> kind Then Throw New InvalidDataException("缺少或类型错误的 NBT 字段：" + key)
        Return result
    End Function

    Private Function Compound(tag As SchematicNbtTag) As Dictionary(Of String, SchematicNbtTag)
        If tag Is Nothing OrElse tag.Type <> SchematicNbtType.CompoundTag Then Throw New InvalidDataException("NBT Compound 类型错误。")
        Return tag.Value
    End Function

    Private Function CompoundTag(value As Dictionary(Of String, SchematicNbtTag)) As SchematicNbtTag
        Return New SchematicNbtTag(SchematicNbtType.CompoundTag, value)
    End Function

    Private Function RequiredCompound(source As Dictionary(Of String, SchematicNbtTag), key As String) As Dictionary(Of String, SchematicNbtTag)
        Return Compound(RequireTag(source, key, SchematicNbtType.CompoundTag))
    End Function

    Private Function OptionalCompound(source As Dictionary(Of String, SchematicNbtTag), key As String) As Dictionary(Of String, SchematicNbtTag)
        ' An absent key yields a new empty compound that callers can add fields to; a present key
        ' of the wrong type still throws.
        If Not source.ContainsKey(key) Then Return New Dictionary(Of String, SchematicNbtTag)(StringComparer.Ordinal)
        Return RequiredCompound(source, key)
    End Function

    Private Function CopyCompound(source As Dictionary(Of String, SchematicNbtTag)) As Dictionary(Of String, SchematicNbtTag)
        ' Shallow copy: a new dictionary with ordinal keys that holds the same tag objects.
        Return New Dictionary(Of String, SchematicNbtTag)(source, StringComparer.Ordinal)
    End Function

    Private Function IntTag(value As Integer) As SchematicNbtTag
        Return New SchematicNbtTag(SchematicNbtType.IntTag, value)
    End Function

    Private Function IntValue(source As Dictionary(Of String, SchematicNbtTag), key As String, Optional fallback As Integer? = Nothing) As Integer
        ' The fallback applies only when the key is absent; a present tag of another type still
        ' throws.
        If Not source.ContainsKey(key) AndAlso fallback.HasValue Then Return fallback.Value
        Return CInt(RequireTag(source, key, SchematicNbtType.IntTag).Value)
    End Function

    Private Function TextValue(source As Dictionary(Of String, SchematicNbtTag), key As String, Optional fallback As String = Nothing) As String
        If Not source.ContainsKey(key) AndAlso fallback IsNot Nothing Then Return fallback
        Return CStr(RequireTag(source, key, SchematicNbtType.StringTag).Value)
    End Function

    Private Function ListValue(source As Dictionary(Of String, SchematicNbtTag), key As String, kind As SchematicNbtType) As List(Of SchematicNbtTag)
        Dim result = DirectCast(RequireTag(source, key, SchematicNbtType.ListTag).Value, SchematicNbtList)
        ' An empty list whose element type is 0 is accepted for any requested kind; any other
        ' element-type mismatch throws.
        If result.ElementType <> kind AndAlso (result.ElementType <> 0 OrElse result.Items.Count > 0) Then Throw New InvalidDataException("NBT 列表元素类型错误：" + key)
        Return result.Items
    End Function

    Private Function ReadVector(source As Dictionary(Of String, SchematicNbtTag)) As Integer()
        Return {IntValue(source, "x"), IntValue(source, "y"), IntValue(source, "z")}
    End Function

    Private Function ReadIntVector(source As Dictionary(Of String, SchematicNbtTag), key As String, fallback As Integer()) As Integer()
        If Not source.ContainsKey(key) AndAlso fallback IsNot Nothing Then Return fallback
        ' With a fallback of Nothing the array is required. Its length must be exactly three, in
        ' x, y, z order.
        Dim result As Integer() = RequireTag(source, key, SchematicNbtType.IntArrayTag).Value
        If result.Length <> 3 Then Throw New InvalidDataException("NBT 坐标数组必须有三项。")
        Return result
    End Function

    Private Function WriteVector(source As Dictionary(Of String, SchematicNbtTag), x As Integer, y As Integer, z As Integer) As Dictionary(Of String, SchematicNbtTag)
        ' Works on a copy so that other fields in the vector compound are preserved.
        Dim result = CopyCompound(source) : result("x") = IntTag(x) : result("y") = IntTag(y) : result("z") = IntTag(z) : Return result
    End Function

    Private Function CheckedInt(value As Long) As Integer
        If value < Integer.MinValue OrElse value > Integer.MaxValue Then Throw New InvalidDataException("区域坐标或范围超出整数限制。")
        Return CInt(value)
    End Function

    Private Function AbsSize(value As Integer) As Integer
        ' Int32.MinValue is rejected because Math.Abs would overflow on it; zero is not a usable
        ' dimension.
        If value = 0 OrElse value = Integer.MinValue Then Throw New InvalidDataException("区域尺寸为零或无效。")
        Return Math.Abs(value)
    End Function

    Private Function Volume(region As SchematicRegion) As Integer
        ' Each dimension is bounded before multiplying, and the product is formed in Long.
        ' Example: 200 x 200 x 201 = 8,040,000, which exceeds the cap and throws.
        If region.Width <= 0 OrElse region.Height <= 0 OrElse region.Length <= 0 OrElse region.Width > SchematicMaxCells OrElse region.Height > SchematicMaxCells OrElse region.Length > SchematicMaxCells Then Throw New InvalidDataException("区域尺寸无效或过大。")
        Dim plane As Long = CLng(region.Width) * region.Height
        If plane > SchematicMaxCells OrElse plane * region.Length > SchematicMaxCells Then Throw New InvalidDataException("区域方块体积超过 800 万。")
        Return CInt(plane * region.Length)
    End Function

    Private Function OriginForSize(minimum As Integer, signedSize As Integer) As Integer
        ' Inverse of the read-side offset rule: for a negative size the original corner is the
        ' minimum plus |size| - 1, computed in Long and checked to fit in Int32.
        Return CheckedInt(minimum + If(signedSize < 0, AbsSize(signedSize) - 1L, 0L))
    End Function

    Private Function FindRegion(document As SchematicDocument, key As String) As SchematicRegion
        ' Keys are matched exactly and case-sensitively.
        Dim result = document.Regions.FirstOrDefault(Function(region) String.Equals(region.Key, key, StringComparison.Ordinal))
        If result Is Nothing Then Throw New InvalidOperationException("未选择有效的投影区域。")
        Return result
    End Function

    Private Sub RequireExtension(path As String, format As String)
        ' Litematic content requires ".litematic" and every other format ".schem", compared
        ' ignoring case.
        Dim required = If(format = "litematic", ".litematic", ".schem")
        If Not String.Equals(System.IO.Path.GetExtension(path), required, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("文件内容与扩展名不符；不能通过改名转换投影格式。")
    End Sub
End Module
