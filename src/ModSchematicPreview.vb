' Turns a schematic's regions into a WPF 3D model of flat-coloured boxes for preview.
' SchematicBuildPreview validates and snapshots the chosen regions, then picks a sampling stride
' that keeps both the sample count and the visible face count under fixed caps. SampleCells builds
' a grid of solid cells keyed by world position. FaceVisible decides which of each cell's six
' sides are exposed, and AddFace writes those sides into one mesh per colour; the frozen meshes
' form the returned model. BlockColor maps block state strings to category colours, with a hashed
' fallback so unknown ids still get a stable colour.
Imports System.IO
Imports System.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Module ModSchematicPreview
    ''' <summary>
    ''' World position of a sampled cell's minimum corner; Long keeps region offset plus in-region
    ''' position from overflowing, and IEquatable lets the dictionary compare keys without boxing.
    ''' </summary>
    Private Structure CellKey
        Implements IEquatable(Of CellKey)
        Public X As Long
        Public Y As Long
        Public Z As Long

        Public Sub New(xValue As Long, yValue As Long, zValue As Long)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub

        Public Overloads Function Equals(other As CellKey) As Boolean Implements IEquatable(Of CellKey).Equals
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is CellKey AndAlso Equals(CType(obj, CellKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Shifting Y and Z before the Xor keeps swapped coordinates such as (1,2,0) and
            ' (2,1,0) from hashing alike; any collisions that remain are resolved by Equals.
            Return X.GetHashCode() Xor (Y.GetHashCode() << 7) Xor (Z.GetHashCode() << 13)
        End Function
    End Structure

    ''' <summary>
    ''' A sampled box whose extent is the stride, trimmed at region edges; Height is 1 in
    ''' single-layer mode.
    ''' </summary>
    Private Class Cell
        Public Key As CellKey
        Public Width, Height, Length As Integer
        Public Color As Color
    End Class

    ''' <summary>
    ''' Snapshot of one region taken before sampling: Blocks is a cloned array, and Colors is the
    ''' palette already mapped through BlockColor, where Nothing marks air.
    ''' </summary>
    Private Class RegionCopy
        Public Key As String
        Public X, Y, Z As Integer
        Public Width, Height, Length As Integer
        Public Blocks As Integer()
        Public Colors As Color?()
    End Class

    ''' <summary>
    ''' Caps on samples before the face check, on faces in the final model, on the total block
    ''' volume across the selection, and on how many regions are previewed.
    ''' </summary>
    Private Const MaxCandidateCells = 250000L
    Private Const MaxFaces = 60000L
    Private Const MaxDocumentCells = 8000000L
    Private Const MaxPreviewRegions = 8192

    ''' <summary>
    ''' An empty regionKey selects every region; layer is a Y index measured inside each region.
    ''' Null or malformed input and cancellation raise exceptions.
    ''' </summary>
    Public Function SchematicBuildPreview(document As SchematicDocument, regionKey As String,
                                          layer As Integer?, Optional token As CancellationToken = Nothing) As SchematicPreviewResult
        If document Is Nothing OrElse document.Regions Is Nothing Then Throw New ArgumentNullException("document")
        If layer IsNot Nothing AndAlso layer < 0 Then Throw New ArgumentOutOfRangeException("layer")
        token.ThrowIfCancellationRequested()
        If document.Regions.Any(Function(region) region Is Nothing) Then Throw New InvalidDataException("区域不能为空。")
        Dim selected = document.Regions.Where(Function(region) String.IsNullOrEmpty(regionKey) OrElse region.Key = regionKey).ToList()
        If Not String.IsNullOrEmpty(regionKey) AndAlso selected.Count = 0 Then Throw New ArgumentException("找不到所选区域。")
        Dim result As New SchematicPreviewResult
        result.Warnings.Add("预览使用方块分类颜色，不是 Minecraft 游戏材质。")
        If selected.Count > MaxPreviewRegions Then
            result.Warnings.Add("区域过多，仅预览前 " & MaxPreviewRegions & " 个区域；此预览不完整。请选择单个区域查看其内容。")
            selected = selected.Take(MaxPreviewRegions).ToList()
        End If
        Dim copies As New List(Of RegionCopy), total As Long
        For Each region In selected
            token.ThrowIfCancellationRequested()
            If region Is Nothing OrElse region.Width <= 0 OrElse region.Height <= 0 OrElse region.Length <= 0 Then _
                Throw New InvalidDataException("区域尺寸无效。")
            ' With each dimension and Width*Height at most 8,000,000, multiplying by Length stays
            ' well inside Long, so the volume below cannot overflow.
            If region.Width > MaxDocumentCells OrElse region.Height > MaxDocumentCells OrElse region.Length > MaxDocumentCells OrElse
               CLng(region.Width) * region.Height > MaxDocumentCells Then Throw New InvalidDataException("区域体积超过预览上限。")
            Dim volume = CLng(region.Width) * region.Height * region.Length
            total += volume
            ' total is a running sum, so the cap applies to the whole selection; the block array
            ' must hold exactly one palette index per cell.
            If total > MaxDocumentCells OrElse region.Blocks Is Nothing OrElse region.Blocks.Length <> volume OrElse
               region.Palette Is Nothing OrElse region.Palette.Count = 0 Then Throw New InvalidDataException("区域方块数组、调色板或体积无效。")
            If layer IsNot Nothing AndAlso layer >= region.Height Then
                result.Warnings.Add("区域「" & region.Key & "」不包含所选 Y 层，已跳过。")
                Continue For
            End If
            Dim colors(region.Palette.Count - 1) As Color?
            For i = 0 To colors.Length - 1
                colors(i) = BlockColor(region.Palette(i))
            Next
            copies.Add(New RegionCopy With {.Key = region.Key, .X = region.OffsetX, .Y = region.OffsetY, .Z = region.OffsetZ,
                                            .Width = region.Width, .Height = region.Height, .Length = region.Length,
                                            .Blocks = CType(region.Blocks.Clone(), Integer()), .Colors = colors})
        Next
        ' Example: one 1000×1000×1 region has 1,000,000 candidates at stride 1 and 500×500×1 =
        ' 250,000 at stride 2, which meets the cap, so the loop stops at 2.
        Dim stride = 1
        While CandidateCount(copies, stride, layer IsNot Nothing) > MaxCandidateCells
            stride += 1
        End While
        Dim cells As Dictionary(Of CellKey, Cell), overlaps As Integer
        ' The face count cannot be predicted from the sample count, so each attempt builds the
        ' cells and counts their visible faces, doubling the stride until the count fits.
        Do
            cells = SampleCells(copies, stride, layer, token, overlaps)
            If VisibleFaceCount(cells, token) <= MaxFaces Then Exit Do
            stride *= 2
        Loop
        result.SampleStride = stride : result.SampledSolidBlocks = cells.Count
        If stride > 1 Then result.Warnings.Add("为保持交互流畅，本预览按每 " & stride & " 格采样；细节可能缺失，不能视为完整方块预览。")
        If overlaps > 0 Then result.Warnings.Add("区域存在重叠体素，重叠处采用后一个区域的非空气方块颜色。")
        Dim byColor As New Dictionary(Of Color, MeshGeometry3D)
        ' Sorting by Y, then Z, then X fixes the order of faces in each mesh, so the same document
        ' always yields the same geometry.
        For Each cell In cells.Values.OrderBy(Function(item) item.Key.Y).ThenBy(Function(item) item.Key.Z).ThenBy(Function(item) item.Key.X)
            token.ThrowIfCancellationRequested()
            Dim visible = False
            For side = 0 To 5
                If FaceVisible(cells, cell, side) Then
                    Dim mesh As MeshGeometry3D = Nothing
                    ' Faces are grouped by colour, giving one mesh and one material per distinct
                    ' colour rather than one per block.
                    If Not byColor.TryGetValue(cell.Color, mesh) Then
                        mesh = New MeshGeometry3D
                        byColor.Add(cell.Color, mesh)
                    End If
                    AddFace(mesh, cell, side) : result.Faces += 1 : visible = True
                End If
            Next
            ' Only cells with at least one exposed side count as rendered, but enclosed cells
            ' still widen the bounds.
            If visible Then result.RenderedBlocks += 1
            Dim box = New Rect3D(cell.Key.X, cell.Key.Y, cell.Key.Z, cell.Width, cell.Height, cell.Length)
            ' Rect3D is a structure, so the property returns a copy; the union is applied to a
            ' local and then written back.
            Dim bounds = result.Bounds : bounds.Union(box) : result.Bounds = bounds
        Next
        Dim model As New Model3DGroup
        For Each pair In byColor
            ' Freezing makes each part read-only and usable from a thread other than the one that
            ' built it.
            token.ThrowIfCancellationRequested() : pair.Value.Freeze()
            Dim brush As New SolidColorBrush(pair.Key) : brush.Freeze()
            Dim material As New DiffuseMaterial(brush) : material.Freeze()
            Dim geometry As New GeometryModel3D(pair.Value, material) : geometry.Freeze() : model.Children.Add(geometry)
        Next
        model.Freeze() : result.Model = model : Return result
    End Function

    ''' <summary>
    ''' Ceiling division gives samples per axis: width 10 at stride 3 yields (10+2)\3 = 4 samples,
    ''' at 0, 3, 6 and 9; in single-layer mode the height factor is 1.
    ''' </summary>
    Private Function CandidateCount(regions As List(Of RegionCopy), stride As Integer, singleLayer As Boolean) As Long
        Dim total As Long
        For Each item In regions
            total += ((CLng(item.Width) + stride - 1) \ stride) * ((CLng(item.Length) + stride - 1) \ stride) *
                     If(singleLayer, 1L, (CLng(item.Height) + stride - 1) \ stride)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Walks each region's sample grid in list order and keeps only non-air samples, so a later
    ''' region's cell replaces an earlier one at the same key; overlaps counts those replacements.
    ''' </summary>
    Private Function SampleCells(regions As List(Of RegionCopy), stride As Integer, layer As Integer?, token As CancellationToken, ByRef overlaps As Integer) As Dictionary(Of CellKey, Cell)
        Dim result As New Dictionary(Of CellKey, Cell) : overlaps = 0
        For Each region In regions
            Dim startY = If(layer Is Nothing, 0, CInt(layer)), endY = If(layer Is Nothing, region.Height - 1, CInt(layer))
            For sampleY = startY To endY Step stride
                token.ThrowIfCancellationRequested()
                For sampleZ = 0 To region.Length - 1 Step stride
                    For sampleX = 0 To region.Width - 1 Step stride
                        ' Blocks is laid out with X fastest, then Z, then Y; the index stays below
                        ' the checked volume, so Integer arithmetic fits.
                        Dim idx = sampleX + sampleZ * region.Width + sampleY * region.Width * region.Length, paletteIndex = region.Blocks(idx)
                        If paletteIndex < 0 OrElse paletteIndex >= region.Colors.Length Then Throw New InvalidDataException("区域方块索引超出调色板范围。")
                        If region.Colors(paletteIndex) Is Nothing Then Continue For
                        Dim key = New CellKey(CLng(region.X) + sampleX, CLng(region.Y) + sampleY, CLng(region.Z) + sampleZ)
                        If result.ContainsKey(key) Then overlaps += 1
                        ' Edge cells are trimmed: width 10 at stride 3 gives the sample at x = 9 a
                        ' width of Math.Min(3, 1) = 1, so no box extends past its region.
                        result(key) = New Cell With {.Key = key, .Width = Math.Min(stride, region.Width - sampleX),
                                                     .Height = If(layer Is Nothing, Math.Min(stride, region.Height - sampleY), 1),
                                                     .Length = Math.Min(stride, region.Length - sampleZ), .Color = region.Colors(paletteIndex).Value}
                    Next
                Next
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Stops as soon as the count passes MaxFaces, because the caller only needs to know whether it
    ''' fits.
    ''' </summary>
    Private Function VisibleFaceCount(cells As Dictionary(Of CellKey, Cell), token As CancellationToken) As Long
        Dim count As Long, scanned As Integer
        For Each cell In cells.Values
            ' Cancellation is checked only every 1024 cells, which keeps the check cheap inside
            ' this tight loop.
            scanned += 1 : If scanned Mod 1024 = 0 Then token.ThrowIfCancellationRequested()
            For side = 0 To 5
                If FaceVisible(cells, cell, side) Then count += 1
                If count > MaxFaces Then Return count
            Next
        Next
        Return count
    End Function

    ''' <summary>
    ''' Sides 0–1 are X, 2–3 are Y and 4–5 are Z. The neighbour is looked up one cell extent away
    ''' along the side's axis. A face is hidden only when that neighbour has the same cross-section
    ''' on the shared plane, so a trimmed edge cell next to a full one keeps both faces and leaves
    ''' no uncovered gap.
    ''' </summary>
    Private Function FaceVisible(cells As Dictionary(Of CellKey, Cell), cell As Cell, side As Integer) As Boolean
        Dim key = cell.Key
        Select Case side
            Case 0 : key.X -= cell.Width
            Case 1 : key.X += cell.Width
            Case 2 : key.Y -= cell.Height
            Case 3 : key.Y += cell.Height
            Case 4 : key.Z -= cell.Length
            Case 5 : key.Z += cell.Length
        End Select
        Dim neighbor As Cell = Nothing
        If Not cells.TryGetValue(key, neighbor) Then Return True
        If side <= 1 Then Return neighbor.Height <> cell.Height OrElse neighbor.Length <> cell.Length
        If side <= 3 Then Return neighbor.Width <> cell.Width OrElse neighbor.Length <> cell.Length
        Return neighbor.Width <> cell.Width OrElse neighbor.Height <> cell.Height
    End Function

    ''' <summary>
    ''' Emits one axis-aligned quad as the triangles (0,1,2) and (0,2,3). The corners are ordered so
    ''' the winding agrees with the outward normal. Each face adds its own four vertices, so shading
    ''' stays flat per face.
    ''' </summary>
    Private Sub AddFace(mesh As MeshGeometry3D, cell As Cell, side As Integer)
        Dim a = CDbl(cell.Key.X), b = CDbl(cell.Key.Y), c = CDbl(cell.Key.Z), d = a + cell.Width, e = b + cell.Height, f = c + cell.Length
        Dim quad As Point3D(), normal As Vector3D
        Select Case side
            Case 0
                quad = {New Point3D(a, b, c), New Point3D(a, b, f), New Point3D(a, e, f), New Point3D(a, e, c)}
                normal = New Vector3D(-1, 0, 0)
            Case 1
                quad = {New Point3D(d, b, f), New Point3D(d, b, c), New Point3D(d, e, c), New Point3D(d, e, f)}
                normal = New Vector3D(1, 0, 0)
            Case 2
                quad = {New Point3D(a, b, f), New Point3D(a, b, c), New Point3D(d, b, c), New Point3D(d, b, f)}
                normal = New Vector3D(0, -1, 0)
            Case 3
                quad = {New Point3D(a, e, c), New Point3D(a, e, f), New Point3D(d, e, f), New Point3D(d, e, c)}
                normal = New Vector3D(0, 1, 0)
            Case 4
                quad = {New Point3D(d, b, c), New Point3D(a, b, c), New Point3D(a, e, c), New Point3D(d, e, c)}
                normal = New Vector3D(0, 0, -1)
            Case Else
                quad = {New Point3D(a, b, f), New Point3D(d, b, f), New Point3D(d, e, f), New Point3D(a, e, f)}
                normal = New Vector3D(0, 0, 1)
        End Select
        Dim start = mesh.Positions.Count
        For Each point In quad
            mesh.Positions.Add(point) : mesh.Normals.Add(normal)
        Next
        For Each i In {0, 1, 2, 0, 2, 3}
            mesh.TriangleIndices.Add(start + i)
        Next
    End Sub

    ''' <summary>
    ''' Public entry to the same colour mapping that the preview uses.
    ''' </summary>
    Public Function SchematicBlockPreviewColor(canonicalState As String) As Color?
        Return BlockColor(canonicalState)
    End Function

    Private Function BlockColor(state As String) As Color?
        ' Only the id before any bracketed state properties matters, compared in lower case;
        ' Nothing becomes an empty id.
        Dim id = If(state, "").Split("["c)(0).Trim().ToLowerInvariant()
        ' Returning Nothing marks the block as empty, so SampleCells never creates a cell for it.
        If {"minecraft:air", "minecraft:cave_air", "minecraft:void_air", "minecraft:structure_void", "air"}.Contains(id) Then Return Nothing
        If id.StartsWith("minecraft:", StringComparison.Ordinal) Then
            Dim nameValue = id.Substring(10)
            ' dyed and rgb are parallel arrays; each rgb entry is a packed red-green-blue integer
            ' that the shifts below split into bytes.
            Dim dyed = {"white", "orange", "magenta", "light_blue", "yellow", "lime", "pink", "gray", "light_gray", "cyan", "purple", "blue", "brown", "green", "red", "black"}
            Dim rgb = {15066587, 14056233, 11948732, 7252945, 15452994, 8631362, 14257061, 5330779, 10263700, 3575192, 7947950, 4279978, 7951674, 6256437, 11485752, 2632496}
            For i = 0 To dyed.Length - 1
                Dim prefix = dyed(i) & "_"
                ' A match needs both the colour prefix and an exact suffix, so light_blue_wool
                ' matches only light_blue and not blue, and blue_ice matches nothing here.
                If nameValue.StartsWith(prefix, StringComparison.Ordinal) AndAlso
                   {"wool", "concrete", "concrete_powder", "terracotta", "glazed_terracotta", "stained_glass",
                    "stained_glass_pane", "carpet", "bed", "shulker_box"}.Contains(nameValue.Substring(prefix.Length)) Then _
                    Return Color.FromRgb(CByte(rgb(i) >> 16 And 255), CByte(rgb(i) >> 8 And 255), CByte(rgb(i) And 255))
            Next
            Select Case nameValue
                Case "gold_block", "raw_gold_block" : Return Color.FromRgb(233, 198, 61)
                Case "diamond_block" : Return Color.FromRgb(87, 216, 208)
                Case "emerald_block" : Return Color.FromRgb(55, 181, 107)
                Case "redstone_block" : Return Color.FromRgb(170, 34, 28)
                Case "iron_block", "raw_iron_block" : Return Color.FromRgb(204, 200, 187)
                Case "lapis_block" : Return Color.FromRgb(44, 78, 151)
                Case "coal_block", "obsidian", "crying_obsidian" : Return Color.FromRgb(42, 37, 52)
                Case "netherrack", "nether_bricks" : Return Color.FromRgb(111, 59, 62)
            End Select
        End If
        If id = "minecraft:water" Then Return Color.FromRgb(73, 144, 207)
        If id = "minecraft:lava" Then Return Color.FromRgb(237, 110, 45)
        ' These substring checks run in order and the first hit wins: minecraft:sandstone contains
        ' "stone" and gets the stone colour before "sand" is tested. Ids from other namespaces
        ' skip the tables above but still reach these checks.
        If id.Contains("glass") Then Return Color.FromRgb(161, 210, 217)
        If id.Contains("grass") OrElse id.Contains("leaves") OrElse id.Contains("moss") Then Return Color.FromRgb(98, 150, 76)
        If id.Contains("dirt") OrElse id.Contains("mud") Then Return Color.FromRgb(134, 98, 69)
        If id.Contains("snow") OrElse id.Contains("quartz") Then Return Color.FromRgb(226, 227, 218)
        If id.Contains("stone") OrElse id.Contains("andesite") OrElse id.Contains("tuff") Then Return Color.FromRgb(137, 143, 145)
        If id.Contains("sand") Then Return Color.FromRgb(211, 192, 133)
        If id.Contains("oak") OrElse id.Contains("log") OrElse id.Contains("planks") Then Return Color.FromRgb(164, 128, 82)
        If id.Contains("brick") Then Return Color.FromRgb(171, 103, 85)
        ' Fallback: a 32-bit hash of the id (xor in each character code, multiply, keep the low 32
        ' bits) gives each unknown id the same colour on every run.
        Dim h As ULong = 2166136261UL
        For Each c In id : h = (h Xor CULng(AscW(c))) * 16777619UL And 4294967295UL : Next
        ' Bits 0–4 choose one of 32 hues spread over six sectors, bit 5 sets the saturation and
        ' bit 6 the brightness; a standard HSV-to-RGB conversion follows.
        Dim hue = CDbl(h Mod 32UL) / 32 * 6.0, sat = If(((h >> 5) And 1UL) = 0UL, 0.42, 0.64), val = If(((h >> 6) And 1UL) = 0UL, 0.68, 0.86)
        Dim chroma = val * sat, x = chroma * (1 - Math.Abs(hue Mod 2 - 1)), m = val - chroma
        Dim r = 0.0, g = 0.0, b = 0.0
        ' Example: with h Mod 32 = 8, hue is 1.5, which is sector 1. At saturation 0.42 and value
        ' 0.68, chroma is 0.2856, x is 0.1428 and m is 0.3944, giving about (137, 173, 101).
        Select Case CInt(Math.Floor(hue))
            Case 0 : r = chroma : g = x
            Case 1 : r = x : g = chroma
            Case 2 : g = chroma : b = x
            Case 3 : g = x : b = chroma
            Case 4 : r = x : b = chroma
            Case Else : r = chroma : b = x
        End Select
        Return Color.FromRgb(CByte(Math.Round((r + m) * 255)), CByte(Math.Round((g + m) * 255)), CByte(Math.Round((b + m) * 255)))
    End Function
End Module
