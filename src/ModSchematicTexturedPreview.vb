' Builds a frozen WPF 3D preview of a schematic from its block palette, resolved block models and
' PNG textures, with hard budgets on sampled cells, faces, textures and pixels.
' SchematicBuildTexturedPreview snapshots the selected regions under a lock and picks a sampling
' stride. It then collects non-air blocks keyed by world coordinate, resolves their models and
' drops faces hidden by opaque neighbours. Finally it groups the visible quads into one mesh per
' texture and shading mode. A single RenderContext carries the texture cache, the pixel budget and
' the deduplicated warnings, and PngSize, AnimationFrame and the CRC table serve its texture
' loading.
Imports System.IO
Imports Threading = System.Threading
Imports System.Text
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModSchematicTexturedPreview
    ''' <summary>
    ''' CandidateLimit caps sampled cells before any model work, FaceLimit caps drawn quads, and
    ''' TextureLimit caps distinct cache entries, with tinted variants counted separately.
    ''' </summary>
    Private Const CandidateLimit = 100000L, FaceLimit = 60000, TextureLimit = 256
    ''' <summary>
    ''' Pixel budgets enforced by RenderContext.ChargePixels: 4,194,304 per texture and 16,777,216
    ''' across all textures of one build.
    ''' </summary>
    Private Const TexturePixelLimit = 4096L * 1024L, TotalPixelLimit = 4096L * 4096L
    ''' <summary>
    ''' Built once per process and shared by every PngSize call for chunk CRC checks.
    ''' </summary>
    Private ReadOnly PngCrcTable As UInt32() = CreatePngCrcTable()

    ''' <summary>
    ''' Throws on null arguments, a negative layer, malformed regions or cancellation; missing
    ''' models or textures only add warnings and marker geometry. A non-null layer restricts the
    ''' preview to that Y index in every region; regionKey Nothing or empty selects all regions.
    ''' </summary>
    Public Function SchematicBuildTexturedPreview(document As SchematicDocument, regionKey As String,
                                               layer As Integer?, resources As SchematicResourceSet,
                                               Optional token As Threading.CancellationToken = Nothing) As SchematicTexturedPreviewResult
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        If resources Is Nothing Then Throw New ArgumentNullException(NameOf(resources))
        If layer IsNot Nothing AndAlso layer < 0 Then Throw New ArgumentOutOfRangeException(NameOf(layer))
        token.ThrowIfCancellationRequested()
        Dim result As New SchematicTexturedPreviewResult()
        ' The context is created before any texture is loaded so its Marker exists for missing
        ' models, and its Warn is the only path into result.Warnings.
        Dim context As New RenderContext(resources, result, token)
        context.Warn("按资源中的方块模型与 PNG 纹理预览；使用固定展示光照，不包含世界光照、环境遮蔽或模组自定义渲染器。")
        ' Resource warnings are read again at the end of the build; Warn drops repeats, so only
        ' messages added in between show up there.
        For Each warning In resources.Warnings
            context.Warn(warning)
        Next
        Dim regions As List(Of SchematicRegion)
        Dim stride As Integer
        Dim resolver As SchematicModelResolver
        Dim previewBlocks As Dictionary(Of BlockKey, PreviewBlock)
        Dim builders As Dictionary(Of String, MeshGeometry3D)
        Dim pickBuilders As Dictionary(Of String, SchematicPickMesh)
        Dim materials As Dictionary(Of String, Material)
        Dim alphaKeys As HashSet(Of String)
        Dim bounds = Rect3D.Empty
        ' Regions are validated and copied while holding the document lock, so the rest of the
        ' build works on private arrays and never touches the document again.
        SyncLock document
            If document.Regions Is Nothing OrElse document.Regions.Any(Function(item) item Is Nothing) Then _
                Throw New InvalidDataException("投影区域无效。")
            ' An empty regionKey keeps every region; otherwise keys are compared exactly, and
            ' several regions with the same key are all kept.
            Dim selected = document.Regions.Where(Function(item) String.IsNullOrEmpty(regionKey) OrElse item.Key = regionKey).ToList()
            If selected.Count > 1024 Then Throw New InvalidDataException("投影区域超过 1024。")
            If Not String.IsNullOrEmpty(regionKey) AndAlso selected.Count = 0 Then
                Throw New InvalidDataException("找不到所选区域。")
            End If
            regions = New List(Of SchematicRegion)
            Dim totalBlocks As Long
            For Each source In selected
                token.ThrowIfCancellationRequested()
                ' Each dimension must be positive and at most SchematicMaxCells, and Width*Height
                ' is checked separately so the full product below stays within Long range.
                If source.Width <= 0 OrElse source.Height <= 0 OrElse source.Length <= 0 OrElse _
                   source.Width > SchematicMaxCells OrElse source.Height > SchematicMaxCells OrElse source.Length > SchematicMaxCells OrElse _
                   CLng(source.Width) * CLng(source.Height) > SchematicMaxCells Then _
                    Throw New InvalidDataException("区域尺寸无效。")
                Dim blockCount = CLng(source.Width) * CLng(source.Height) * source.Length
                ' The running total includes regions later skipped for the layer, so the whole
                ' selection must fit SchematicMaxCells even when one layer is shown.
                totalBlocks += blockCount
                If totalBlocks > SchematicMaxCells OrElse source.Blocks Is Nothing OrElse source.Blocks.Length <> blockCount OrElse _
                   source.Palette Is Nothing OrElse source.Palette.Count = 0 OrElse source.Palette.Count > 65536 Then _
                    Throw New InvalidDataException("区域数据超过限制或不完整。")
                ' A region shorter than the chosen layer is skipped with a warning rather than
                ' failing the build.
                If layer IsNot Nothing AndAlso layer.Value >= source.Height Then
                    context.Warn($"区域「{source.Key}」没有所选 Y 层，已跳过。")
                    Continue For
                End If
                ' Blocks and palette are copied so later reads cannot see edits made to the
                ' document after the lock is released.
                regions.Add(New SchematicRegion With {
                    .Key = source.Key, .Width = source.Width, .Height = source.Height, .Length = source.Length,
                    .OffsetX = source.OffsetX, .OffsetY = source.OffsetY, .OffsetZ = source.OffsetZ,
                    .Blocks = CType(source.Blocks.Clone(), Integer()), .Palette = source.Palette.ToList()})
            Next
        End SyncLock
        '快照完成后再采样，完整投影只分配总量不变的实心方块引用
        stride = 1
        ' Raises the stride until the sampled cell count fits. Example: a 100x100x100 region gives
        ' 125,000 cells at stride 2 and 34^3 = 39,304 at stride 3, so stride ends at 3.
        Do While CountCandidates(regions, stride, layer IsNot Nothing) > CandidateLimit
            stride += 1
        Loop
        result.SampleStride = stride
        If stride > 1 Then
            result.Truncated = True
            context.Warn($"投影较大，当前每 {stride} 格采样，未显示全部方块；保留每个方块真实模型尺寸。请选区域或单层查看细节。")
        End If
        previewBlocks = New Dictionary(Of BlockKey, PreviewBlock)()
        For Each region In regions
            ' With a layer this loop runs exactly once at that Y; otherwise Y steps by stride like
            ' X and Z.
            For sourceY = If(layer, 0) To If(layer, region.Height - 1) Step stride
                For sourceZ = 0 To region.Length - 1 Step stride
                    token.ThrowIfCancellationRequested()
                    For sourceX = 0 To region.Width - 1 Step stride
                        ' Blocks are stored X fastest, then Z, then Y. Example: Width 4, Length 3,
                        ' cell (x=1, z=2, y=1) is at 1 + 2*4 + 1*12 = 21.
                        Dim paletteIndex = region.Blocks(sourceX + sourceZ * region.Width + sourceY * region.Width * region.Length)
                        If paletteIndex < 0 OrElse paletteIndex >= region.Palette.Count Then _
                            Throw New InvalidDataException("方块索引超出调色板范围。")
                        Dim state = region.Palette(paletteIndex)
                        Dim id = If(state, "").Split("["c)(0)
                        ' The block id is the state up to the first '[', so property variants of
                        ' these air-like ids are skipped as well; a Nothing state becomes an empty
                        ' id and is kept.
                        If id = "minecraft:air" OrElse id = "minecraft:cave_air" OrElse id = "minecraft:void_air" OrElse id = "minecraft:structure_void" Then Continue For
                        ' World coordinates use Long so large region offsets plus local indices
                        ' cannot overflow.
                        Dim key As New BlockKey(CLng(region.OffsetX) + sourceX, CLng(region.OffsetY) + sourceY, CLng(region.OffsetZ) + sourceZ)
                        ' When regions overlap, the region later in the list replaces the earlier
                        ' entry at that coordinate.
                        If previewBlocks.ContainsKey(key) Then context.Warn("区域含重叠方块，重叠处显示后一个区域的非空气方块。")
                        previewBlocks(key) = New PreviewBlock With {
                            .Key = key, .State = state,
                            .Reference = New SchematicBlockRef(region.Key, sourceX + sourceZ * region.Width + sourceY * region.Width * region.Length)}
                    Next
                Next
            Next
        Next
        result.SampledSolidBlocks = previewBlocks.Count
        ' The resolver reads model JSON through the same resource set the textures use.
        resolver = New SchematicModelResolver(AddressOf resources.ReadResource)
        Dim modeledBlocks As New Dictionary(Of BlockKey, PreviewBlock)
        Dim modelFaceCount As Long
        '解析器按坐标种子选择变体，因此固定处理顺序，确保同一资源集重绘结果一致
        For Each item In previewBlocks.Values.OrderBy(Function(block) block.Key.Y).ThenBy(Function(block) block.Key.Z).ThenBy(Function(block) block.Key.X)
            token.ThrowIfCancellationRequested()
            ' Each world coordinate is masked to a non-negative Int32 seed, so the same block at
            ' the same position always resolves to the same variant.
            item.Baked = resolver.Resolve(item.State, CoordinateSeed(item.Key.X), CoordinateSeed(item.Key.Y), CoordinateSeed(item.Key.Z), token)
            If item.Baked IsNot Nothing Then
                For Each warning In item.Baked.Warnings
                    context.Warn(warning)
                Next
            End If
            ' A null result, an unsupported model or a null face list are all drawn as the marker
            ' cube with one marker texture per face, matching MissingCube's six faces.
            item.MissingModel = item.Baked Is Nothing OrElse item.Baked.Unsupported OrElse item.Baked.Faces Is Nothing
            If item.MissingModel Then
                item.Baked = MissingCube()
                item.Textures = Enumerable.Repeat(context.Marker, 6).ToList()
            Else
                ' A resolved model with no faces counts as invisible but stays in the set, so it
                ' still occludes nothing and draws nothing.
                If item.Baked.Faces.Count = 0 Then result.InvisibleBlocks += 1
                ' Textures line up index for index with Baked.Faces; faces with a tint index get
                ' the tinted cache entry.
                item.Textures = item.Baked.Faces.Select(Function(face) context.Texture(face.Texture, face.TintIndex >= 0)).ToList()
                item.MissingTexture = item.Textures.Any(Function(texture) texture.Missing)
                ' Only blocks that are opaque under this rule can hide a neighbour's culled face;
                ' marker blocks keep Opaque False.
                item.Opaque = item.Baked.OccludesFullCube AndAlso Not item.MissingTexture AndAlso _
                    item.Textures.All(Function(texture) Not texture.HasAlpha)
            End If
            modelFaceCount += item.Baked.Faces.Count
            ' The model budget is 120,000 faces before culling. The block whose faces cross it is
            ' also left out, and every later block in Y, Z, X order is dropped.
            If modelFaceCount > FaceLimit * 2 Then
                result.Truncated = True
                context.Warn("模型复杂度超过预览预算，后续方块未绘制；请选区域或单层查看。")
                Exit For
            End If
            modeledBlocks.Add(item.Key, item)
        Next
        previewBlocks = modeledBlocks
        Dim visibleFaceCount As Long
        For Each block In previewBlocks.Values
            token.ThrowIfCancellationRequested()
            ' The pre-pass counts faces that would survive culling and stops counting as soon as
            ' the total passes FaceLimit, since only the comparison matters.
            visibleFaceCount += block.Baked.Faces.LongCount(Function(face) Not Occluded(previewBlocks, block, face))
            If visibleFaceCount > FaceLimit Then Exit For
        Next
        If visibleFaceCount > FaceLimit Then
            Dim reducedBlocks As New Dictionary(Of BlockKey, PreviewBlock)()
            Dim keptFaces As Long
            ' The reduced set is budgeted by all faces, not visible ones, because removing blocks
            ' can expose faces that were culled before; counting everything keeps the final draw
            ' within FaceLimit.
            For Each candidate In previewBlocks.Values.OrderBy(Function(block) block.Key.Y).ThenBy(Function(block) block.Key.Z).ThenBy(Function(block) block.Key.X)
                token.ThrowIfCancellationRequested()
                If keptFaces + candidate.Baked.Faces.Count > FaceLimit Then Exit For
                keptFaces += candidate.Baked.Faces.Count
                reducedBlocks.Add(candidate.Key, candidate)
            Next
            previewBlocks = reducedBlocks
            result.Truncated = True
            context.Warn($"可见模型面超过 {FaceLimit}，已减少绘制范围；当前预览不完整，请选区域或单层查看。")
        End If
        ' One mesh, pick mesh and material exist per texture key plus lit or unlit, so faces
        ' sharing a texture and shading merge into a single GeometryModel3D.
        builders = New Dictionary(Of String, MeshGeometry3D)(StringComparer.Ordinal)
        pickBuilders = New Dictionary(Of String, SchematicPickMesh)(StringComparer.Ordinal)
        materials = New Dictionary(Of String, Material)(StringComparer.Ordinal)
        alphaKeys = New HashSet(Of String)(StringComparer.Ordinal)
        '按最终剔除后的可见面添加几何，并在构建模型前保持整层预算
        For Each block In previewBlocks.Values.OrderBy(Function(item) item.Key.Y).ThenBy(Function(item) item.Key.Z).ThenBy(Function(item) item.Key.X)
            token.ThrowIfCancellationRequested()
            ' Guards the case where the previous block filled the budget exactly; the inner check
            ' stops partway through a block.
            If result.Faces >= FaceLimit Then
                result.Truncated = True
                context.Warn($"可见模型面达到 {FaceLimit}，后续方块未绘制；当前预览不完整，请选区域或单层查看。")
                Exit For
            End If
            Dim blockDrawn = False
            For faceIndex = 0 To block.Baked.Faces.Count - 1
                Dim source = block.Baked.Faces(faceIndex)
                If Occluded(previewBlocks, block, source) Then Continue For
                If result.Faces >= FaceLimit Then
                    result.Truncated = True
                    context.Warn($"可见模型面超过 {FaceLimit}，已停止添加几何；当前预览不完整，请选区域或单层查看。")
                    Exit For
                End If
                Dim texture = block.Textures(faceIndex)
                Dim meshKey = texture.Key & If(source.Shade, "|lit", "|unlit")
                Dim builder As MeshGeometry3D = Nothing
                If Not builders.TryGetValue(meshKey, builder) Then
                    builder = New MeshGeometry3D()
                    builders.Add(meshKey, builder)
                    pickBuilders.Add(meshKey, New SchematicPickMesh())
                    ' An absolute 0..1 viewport with tiling makes face UVs address the texture
                    ' directly and repeat outside that range; nearest-neighbour scaling keeps
                    ' pixel edges sharp.
                    Dim brush As New ImageBrush(texture.Bitmap) With {
                        .Stretch = Stretch.Fill, .TileMode = TileMode.Tile,
                        .ViewportUnits = BrushMappingMode.Absolute, .Viewport = New Rect(0, 0, 1, 1)}
                    RenderOptions.SetBitmapScalingMode(brush, BitmapScalingMode.NearestNeighbor)
                    brush.Freeze()
                    ' Shaded faces use DiffuseMaterial and react to scene lights; unshaded faces
                    ' use EmissiveMaterial so their brightness ignores lighting.
                    Dim material As Material = If(source.Shade, CType(New DiffuseMaterial(brush), Material), New EmissiveMaterial(brush))
                    material.Freeze()
                    materials.Add(meshKey, material)
                    If texture.HasAlpha Then alphaKeys.Add(meshKey)
                End If
                AppendFace(builder, source, block.Key, bounds)
                ' The block reference is recorded in the same order the quad was appended to
                ' builder, which ties each pick entry to its geometry.
                pickBuilders(meshKey).AddFace(block.Reference)
                result.Faces += 1
                blockDrawn = True
            Next
            If blockDrawn Then
                result.RenderedBlocks += 1
                ' Block bounds cover every face of the model, including culled ones, so picking
                ' matches the block's full model size.
                Dim blockBounds = Rect3D.Empty
                For Each source In block.Baked.Faces
                    For Each vertex In source.Vertices
                        blockBounds.Union(New Point3D(vertex.X + block.Key.X, vertex.Y + block.Key.Y,
                                                      vertex.Z + block.Key.Z))
                    Next
                Next
                ' Only blocks with at least one drawn face enter DrawnBlocks and the model,
                ' texture and missing counts.
                result.DrawnBlocks.Add(block.Reference, New SchematicPickBlock(block.Reference, blockBounds, block.MissingModel))
                If block.MissingModel Then
                    result.MissingModelBlocks += 1
                ElseIf block.MissingTexture Then
                    result.MissingTextureBlocks += 1
                Else
                    result.TexturedBlocks += 1
                End If
            End If
        Next
        If result.MissingModelBlocks > 0 Then
            context.Warn($"{result.MissingModelBlocks} 个已显示方块缺少可用模型，以洋红黑立方标记；该标记不代表实际形状。")
        End If
        If result.MissingTextureBlocks > 0 Then
            context.Warn($"{result.MissingTextureBlocks} 个已显示方块缺少可用纹理，对应面以洋红黑纹理标记。")
        End If
        If result.InvisibleBlocks > 0 Then
            context.Warn($"{result.InvisibleBlocks} 个方块的资源模型没有可绘制面（例如屏障或光源方块），已按资源保持不可见。")
        End If
        Dim group As New Model3DGroup()
        ' 先绘制完全不透明的面，再绘制含透明或半透明像素的面，避免叠层深度抖动
        For Each item In builders.OrderBy(Function(pair) If(alphaKeys.Contains(pair.Key), 1, 0))
            ' Geometry and models are frozen so the finished group can be used from another
            ' thread.
            item.Value.Freeze()
            pickBuilders(item.Key).Seal()
            result.PickMeshes.Add(item.Value, pickBuilders(item.Key))
            Dim model As New GeometryModel3D(item.Value, materials(item.Key))
            model.Freeze()
            group.Children.Add(model)
        Next
        group.Freeze()
        result.Model = group
        result.Bounds = bounds
        For Each warning In resources.Warnings
            context.Warn(warning)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Hash-map key for a world block position; equality compares all three coordinates.
    ''' </summary>
    Private Structure BlockKey
        Implements IEquatable(Of BlockKey)
        Public X, Y, Z As Long
        Public Sub New(px As Long, py As Long, pz As Long)
            X = px : Y = py : Z = pz
        End Sub
        Public Overloads Function Equals(other As BlockKey) As Boolean Implements IEquatable(Of BlockKey).Equals
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function
        Public Overrides Function Equals(other As Object) As Boolean
            Return TypeOf other Is BlockKey AndAlso Equals(CType(other, BlockKey))
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' The coordinate hashes are shifted by different amounts before combining, so permuted
            ' coordinates such as (1,2,3) and (3,2,1) usually hash differently.
            Return X.GetHashCode() Xor (Y.GetHashCode() << 7) Xor (Z.GetHashCode() << 13)
        End Function
    End Structure

    ''' <summary>
    ''' Per-block state carried from sampling through model resolution, culling and drawing;
    ''' Textures is parallel to Baked.Faces.
    ''' </summary>
    Private Class PreviewBlock
        Public Key As BlockKey
        Public Reference As SchematicBlockRef
        Public State As String
        Public Baked As SchematicBakedModel
        Public Textures As List(Of TextureData)
        Public Opaque, MissingModel, MissingTexture As Boolean
    End Class

    ''' <summary>
    ''' A cached texture; Missing is set only on the marker, and HasAlpha marks any pixel whose
    ''' alpha is not 255.
    ''' </summary>
    Private Class TextureData
        Public Key As String
        Public Bitmap As BitmapSource
        Public HasAlpha, Missing As Boolean
    End Class

    ''' <summary>
    ''' Sums the per-axis ceil(size/stride) counts. Example: width 10 at stride 3 gives (10+2)\3 = 4
    ''' samples at x 0, 3, 6, 9. The Y factor is 1 when a single layer is shown.
    ''' </summary>
    Private Function CountCandidates(regions As List(Of SchematicRegion), stride As Integer,
                                     singleLayer As Boolean) As Long
        Return regions.Sum(Function(region) ((CLng(region.Width) + stride - 1) \ stride) *
            ((CLng(region.Length) + stride - 1) \ stride) * If(singleLayer, 1,
            (CLng(region.Height) + stride - 1) \ stride))
    End Function

    Private Function CoordinateSeed(value As Long) As Integer
        ' Clears the sign bit, so -1 becomes 2147483647 and non-negative values below 2^31 are
        ' unchanged.
        Return CInt(value And 2147483647)
    End Function

    Private Function Occluded(blocks As Dictionary(Of BlockKey, PreviewBlock), block As PreviewBlock,
                              face As SchematicModelFace) As Boolean
        ' Marker cubes and faces without a cullface are never culled.
        If block.MissingModel OrElse String.IsNullOrEmpty(face.CullFace) Then Return False
        Dim neighbor = block.Key
        Select Case face.CullFace
            Case "west" : neighbor.X -= 1
            Case "east" : neighbor.X += 1
            Case "down" : neighbor.Y -= 1
            Case "up" : neighbor.Y += 1
            Case "north" : neighbor.Z -= 1
            Case "south" : neighbor.Z += 1
            ' Unknown cullface names leave the face visible.
            Case Else : Return False
        End Select
        ' A face is culled only if it is a quad lying in the block's own boundary plane on the
        ' cullface side, within 1e-5. Inset or protruding faces stay visible.
        If face.Vertices Is Nothing OrElse face.Vertices.Length <> 4 Then Return False
        For Each vertex In face.Vertices
            If vertex.X < -0.00001 OrElse vertex.X > 1.00001 OrElse vertex.Y < -0.00001 OrElse _
               vertex.Y > 1.00001 OrElse vertex.Z < -0.00001 OrElse vertex.Z > 1.00001 Then Return False
            Dim planePosition As Double
            Select Case face.CullFace
                Case "west" : planePosition = vertex.X
                Case "east" : planePosition = vertex.X - 1
                Case "down" : planePosition = vertex.Y
                Case "up" : planePosition = vertex.Y - 1
                Case "north" : planePosition = vertex.Z
                Case Else : planePosition = vertex.Z - 1
            End Select
            If Math.Abs(planePosition) > 0.00001 Then Return False
        Next
        Dim neighborBlock As PreviewBlock = Nothing
        ' The face is hidden only when a block exists at the neighbour position and is opaque;
        ' empty or transparent neighbours keep it visible.
        Return blocks.TryGetValue(neighbor, neighborBlock) AndAlso neighborBlock.Opaque
    End Function

    ''' <summary>
    ''' Appends one quad as four vertices and two triangles in world space and grows the shared
    ''' bounds; throws on incomplete or non-finite data.
    ''' </summary>
    Private Sub AppendFace(mesh As MeshGeometry3D, face As SchematicModelFace, key As BlockKey, ByRef bounds As Rect3D)
        If face.Vertices Is Nothing OrElse face.Vertices.Length <> 4 OrElse face.UV Is Nothing OrElse face.UV.Length <> 4 _
            Then Throw New InvalidDataException("模型面顶点或 UV 不完整。")
        ' All four vertices share the normal taken from the first three, so winding order decides
        ' which side faces out.
        Dim normal = Vector3D.CrossProduct(face.Vertices(1) - face.Vertices(0), face.Vertices(2) - face.Vertices(0))
        If normal.LengthSquared > 0 Then normal.Normalize()
        Dim firstIndex As Integer = mesh.Positions.Count
        For vertex = 0 To 3
            Dim point = face.Vertices(vertex)
            Dim u = face.UV(vertex)
            If Not Finite(point.X) OrElse Not Finite(point.Y) OrElse Not Finite(point.Z) OrElse _
               Not Finite(u.X) OrElse Not Finite(u.Y) Then _
                Throw New InvalidDataException("模型包含非有限坐标。")
            Dim worldPoint = New Point3D(point.X + key.X, point.Y + key.Y, point.Z + key.Z)
            mesh.Positions.Add(worldPoint)
            mesh.TextureCoordinates.Add(u)
            mesh.Normals.Add(normal)
            bounds.Union(worldPoint)
        Next
        ' Splits the quad 0-1-2-3 into triangles 0-1-2 and 0-2-3 with the same winding.
        For Each index In {0, 1, 2, 0, 2, 3}
            mesh.TriangleIndices.Add(firstIndex + index)
        Next
    End Sub

    Private Function Finite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Full unit cube used for blocks with no usable model: six shaded faces with UVs spanning the
    ''' whole texture, and no cullface, so these faces are never culled.
    ''' </summary>
    Private Function MissingCube() As SchematicBakedModel
        Dim faces = {
            New Point3D() {New Point3D(0, 0, 0), New Point3D(0, 0, 1), New Point3D(0, 1, 1), New Point3D(0, 1, 0)},
            New Point3D() {New Point3D(1, 0, 1), New Point3D(1, 0, 0), New Point3D(1, 1, 0), New Point3D(1, 1, 1)},
            New Point3D() {New Point3D(0, 0, 1), New Point3D(0, 0, 0), New Point3D(1, 0, 0), New Point3D(1, 0, 1)},
            New Point3D() {New Point3D(0, 1, 0), New Point3D(0, 1, 1), New Point3D(1, 1, 1), New Point3D(1, 1, 0)},
            New Point3D() {New Point3D(1, 0, 0), New Point3D(0, 0, 0), New Point3D(0, 1, 0), New Point3D(1, 1, 0)},
            New Point3D() {New Point3D(0, 0, 1), New Point3D(1, 0, 1), New Point3D(1, 1, 1), New Point3D(0, 1, 1)}}
        Dim result As New SchematicBakedModel()
        For Each face In faces
            result.Faces.Add(New SchematicModelFace() With {
                .Vertices = face, .UV = {New Point(0, 1), New Point(1, 1), New Point(1, 0),
                                         New Point(0, 0)}, .Shade = True})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Holds the state shared by one build: the texture cache, the pixel budget, the warning dedup
    ''' set and the marker texture.
    ''' </summary>
    Private Class RenderContext
        Public ReadOnly Resources As SchematicResourceSet
        Public ReadOnly Result As SchematicTexturedPreviewResult
        Public ReadOnly Token As Threading.CancellationToken
        Public ReadOnly Cache As New Dictionary(Of String, TextureData)(StringComparer.Ordinal)
        Public ReadOnly Warnings As New HashSet(Of String)(StringComparer.Ordinal)
        Public ReadOnly Marker As TextureData
        Private Pixels As Long

        Public Sub New(resourceSet As SchematicResourceSet, output As SchematicTexturedPreviewResult,
                       cancellation As Threading.CancellationToken)
            Resources = resourceSet
            Result = output
            Token = cancellation
            ' A 2x2 Bgra32 marker with 8-byte rows; it is never stored in Cache under its own key.
            Dim markerPixels As Byte() = {255, 0, 255, 255, 24, 24, 24, 255, 24, 24, 24, 255, 255, 0, 255, 255}
            Dim source = BitmapSource.Create(2, 2, 96, 96, Media.PixelFormats.Bgra32, Nothing, markerPixels, 8)
            source.Freeze()
            Marker = New TextureData() With {.Key = "!missing", .Bitmap = source, .Missing = True}
        End Sub

        Public Sub Warn(message As String)
            ' Blank and repeated messages are ignored. After 80 distinct warnings one omission
            ' notice is added, so the list tops out at 81 entries.
            If String.IsNullOrWhiteSpace(message) OrElse Not Warnings.Add(message) Then Return
            If Result.Warnings.Count < 80 Then
                Result.Warnings.Add(message)
            ElseIf Result.Warnings.Count = 80 Then
                Result.Warnings.Add("其他资源警告已省略；缺失数量仍显示在统计中。")
            End If
        End Sub

        ''' <summary>
        ''' Returns a cached or newly decoded texture, or the marker on an empty path, a full cache
        ''' or any listed read or decode failure; only cancellation escapes.
        ''' </summary>
        Public Function Texture(resourcePath As String, tint As Boolean) As TextureData
            Token.ThrowIfCancellationRequested()
            If String.IsNullOrEmpty(resourcePath) Then Return Marker
            ' Tinted and untinted versions of one path are separate cache entries, and both count
            ' toward TextureLimit.
            Dim cacheKey = resourcePath & If(tint, "|tint", "")
            Dim cached As TextureData = Nothing
            If Cache.TryGetValue(cacheKey, cached) Then Return cached
            If Cache.Count >= TextureLimit Then
                Warn("纹理数量超过 " & CStr(TextureLimit) & " 项；超限纹理显示为洋红黑标记。")
                Return Marker
            End If
            Try
                Dim source As BitmapSource
                If tint Then
                    ' The tinted entry reuses the untinted bitmap, loading and caching it first if
                    ' needed, so the PNG is read and validated once.
                    Dim baseTexture = Texture(resourcePath, False)
                    If baseTexture.Missing Then Return baseTexture
                    ' Checked again because loading the base texture may have used the last cache
                    ' slot.
                    If Cache.Count >= TextureLimit Then
                        Warn("纹理数量超过 " & CStr(TextureLimit) & " 项；超限纹理显示为洋红黑标记。")
                        Return Marker
                    End If
                    source = baseTexture.Bitmap
                Else
                    Dim bytes = Resources.ReadResource(resourcePath, Token)
                    If bytes Is Nothing Then Throw New InvalidDataException("纹理不存在。")
                    If bytes.Length > 16777216 Then Throw New InvalidDataException("PNG 超过 16 MiB。")
                    ' The header and chunks are validated before decoding, so the pixel charge and
                    ' size check do not rely on the decoder's own reading.
                    Dim size = PngSize(bytes, Token)
                    ChargePixels(CLng(size.Width) * CLng(size.Height))
                    Using stream As New MemoryStream(bytes, False)
                        Dim decoder As New PngBitmapDecoder(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad)
                        If decoder.Frames.Count <> 1 Then Throw New InvalidDataException("PNG 帧结构无效。")
                        source = decoder.Frames(0)
                        If source.PixelWidth <> size.Width OrElse source.PixelHeight <> size.Height Then Throw New InvalidDataException("PNG 尺寸不一致。")
                        ' A sibling .mcmeta file, when present, narrows the bitmap to the first
                        ' animation frame before any pixels are copied.
                        source = AnimationFrame(source, Resources.ReadResource(resourcePath & ".mcmeta", Token), Me)
                    End Using
                End If
                Dim rgba As New FormatConvertedBitmap(source, Media.PixelFormats.Bgra32, Nothing, 0)
                Dim stride = rgba.PixelWidth * 4
                Dim pixelBytes(stride * rgba.PixelHeight - 1) As Byte
                rgba.CopyPixels(pixelBytes, stride, 0)
                If tint Then
                    ' The tinted copy charges its pixels again because it becomes a second bitmap.
                    ChargePixels(CLng(rgba.PixelWidth) * CLng(rgba.PixelHeight))
                    Warn("带 tintindex 的面使用固定草叶色近似染色；预览未按生物群系或其他方块专用规则计算染色。")
                End If
                Dim hasAlpha = False, hasTranslucent = False
                For offset = 0 To pixelBytes.Length - 1 Step 4
                    ' Cancellation is checked every 16,384 pixels, that is every 65,536 bytes.
                    If (offset And 65535) = 0 Then Token.ThrowIfCancellationRequested()
                    hasAlpha = hasAlpha OrElse pixelBytes(offset + 3) <> 255
                    hasTranslucent = hasTranslucent OrElse (pixelBytes(offset + 3) > 0 AndAlso pixelBytes(offset + 3) < 255)
                    If tint Then
                        ' Tint scales blue, green and red by fixed factors; for example a blue
                        ' byte of 200 becomes 200*83\255 = 65.
                        pixelBytes(offset) = CByte(pixelBytes(offset) * 83 \ 255)
                        pixelBytes(offset + 1) = CByte(pixelBytes(offset + 1) * 178 \ 255)
                        pixelBytes(offset + 2) = CByte(pixelBytes(offset + 2) * 135 \ 255)
                    End If
                Next
                If hasTranslucent Then Warn("半透明纹理使用 WPF alpha 混合，叠层效果可能与游戏不同。")
                Dim width = rgba.PixelWidth, height = rgba.PixelHeight
                ' Small textures are enlarged by a whole number factor toward 128 pixels. Example:
                ' 16x16 gives scale 8 and 128x128, and the extra 16,128 pixels are charged. Sides
                ' of 65 or more give scale 1 and are left unscaled.
                Dim scale = 128 \ Math.Max(width, height)
                If scale > 1 Then
                    Dim scaledWidth = width * scale, scaledHeight = height * scale
                    ChargePixels(CLng(scaledWidth) * CLng(scaledHeight) - CLng(width) * CLng(height))
                    Dim scaled(scaledWidth * scaledHeight * 4 - 1) As Byte
                    For y = 0 To scaledHeight - 1
                        Token.ThrowIfCancellationRequested()
                        For x = 0 To scaledWidth - 1
                            ' Each target pixel copies the source pixel at (x\scale, y\scale), a
                            ' nearest-neighbour enlargement.
                            Buffer.BlockCopy(pixelBytes, ((y \ scale) * width + x \ scale) * 4, scaled, (y * scaledWidth + x) * 4, 4)
                        Next
                    Next
                    pixelBytes = scaled : width = scaledWidth : height = scaledHeight : stride = width * 4
                End If
                Dim output = BitmapSource.Create(width, height, 96, 96, Media.PixelFormats.Bgra32, Nothing, pixelBytes, stride)
                output.Freeze()
                cached = New TextureData() With {.Key = cacheKey, .Bitmap = output, .HasAlpha = hasAlpha}
                Cache.Add(cacheKey, cached)
                Result.TexturesUsed += 1
                Return cached
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse _
                TypeOf ex Is ArgumentException OrElse TypeOf ex Is FormatException OrElse _
                TypeOf ex Is NotSupportedException OrElse TypeOf ex Is JsonException OrElse _
                TypeOf ex Is OverflowException OrElse TypeOf ex Is Runtime.InteropServices.COMException
                ' A failure caches the marker under this key, so the same path is not read again
                ' and warns only once.
                Warn($"纹理读取失败「{resourcePath}」：{ex.Message}")
                Cache(cacheKey) = Marker
                Return Marker
            End Try
        End Function

        ''' <summary>
        ''' A single charge must be between 1 and the per-texture limit, and the running total must
        ''' stay within the build limit; a rejected charge leaves the total unchanged.
        ''' </summary>
        Private Sub ChargePixels(count As Long)
            If count <= 0 OrElse count > TexturePixelLimit OrElse Pixels + count > TotalPixelLimit Then _
                Throw New InvalidDataException("纹理像素超过单张 4M / 总计 16M 限制。")
            Pixels += count
        End Sub
    End Class

    ''' <summary>
    ''' Checks the PNG signature, requires IHDR as the first chunk with length 13, reads width and
    ''' height from bytes 16 and 20, and checks the CRC of every chunk through IEND.
    ''' </summary>
    Private Function PngSize(bytes As Byte(), token As Threading.CancellationToken) As Size
        Dim signature() As Byte = {137, 80, 78, 71, 13, 10, 26, 10}
        If bytes.Length < 33 OrElse Not bytes.Take(8).SequenceEqual(signature) OrElse _
           Encoding.ASCII.GetString(bytes, 12, 4) <> "IHDR" OrElse BigEndian(bytes, 8) <> 13 Then _
            Throw New InvalidDataException("仅支持有效 PNG 纹理。")
        Dim width = BigEndian(bytes, 16), height = BigEndian(bytes, 20)
        If width = 0 OrElse height = 0 OrElse width > 4096 OrElse height > 4096 OrElse _
           width * height > TexturePixelLimit Then _
            Throw New InvalidDataException("PNG 尺寸超过 4096 或 4M 像素。")
        Dim offset = 8
        Dim hasImage = False, hasEnd = False
        ' Each chunk has 12 bytes of overhead: length, type and CRC around the data.
        Do While offset <= bytes.Length - 12
            token.ThrowIfCancellationRequested()
            Dim chunkLength = BigEndian(bytes, offset)
            ' Rejects a declared length that would run past the buffer, before the value is
            ' narrowed to Integer.
            If chunkLength > bytes.Length - offset - 12 Then Throw New InvalidDataException("PNG 数据块被截断。")
            Dim length = CInt(chunkLength)
            Dim type = Encoding.ASCII.GetString(bytes, offset + 4, 4)
            Dim crc As UInt32 = &HFFFFFFFFUI
            ' The CRC covers the type field and the data, not the length, as PNG defines.
            For index = offset + 4 To offset + 7 + length
                If (index And 65535) = 0 Then token.ThrowIfCancellationRequested()
                crc = PngCrcTable(CInt((crc Xor bytes(index)) And 255UI)) Xor (crc >> 8)
            Next
            If (crc Xor &HFFFFFFFFUI) <> CUInt(BigEndian(bytes, offset + 8 + length)) Then Throw New InvalidDataException("PNG 数据块 CRC 校验失败。")
            If type = "IDAT" Then hasImage = True
            offset += length + 12
            If type = "IEND" Then
                ' IEND must be empty and must end the buffer exactly, so trailing bytes are
                ' rejected.
                If length <> 0 OrElse offset <> bytes.Length Then Throw New InvalidDataException("PNG 结尾数据无效。")
                hasEnd = True
                Exit Do
            End If
        Loop
        If Not hasEnd OrElse Not hasImage Then Throw New InvalidDataException("PNG 缺少图像数据或结尾。")
        Return New Size(width, height)
    End Function

    ''' <summary>
    ''' Builds the lookup table for the reflected CRC-32 that PNG chunks use.
    ''' </summary>
    Private Function CreatePngCrcTable() As UInt32()
        Dim table(255) As UInt32
        For value = 0 To 255
            Dim crc = CUInt(value)
            For bit = 0 To 7
                crc = If((crc And 1UI) = 0, crc >> 1, (crc >> 1) Xor &HEDB88320UI)
            Next
            table(value) = crc
        Next
        Return table
    End Function

    ''' <summary>
    ''' Reads an unsigned 32-bit big-endian value into a Long, so values at or above 2^31 stay
    ''' positive.
    ''' </summary>
    Private Function BigEndian(bytes As Byte(), offset As Integer) As Long
        Return CLng(bytes(offset)) * 16777216L + CLng(bytes(offset + 1)) * 65536L + _
               CLng(bytes(offset + 2)) * 256L + bytes(offset + 3)
    End Function

    ''' <summary>
    ''' Without an animation object the bitmap is returned unchanged. Malformed JSON or invalid
    ''' UTF-8 throws, which Texture turns into a marker.
    ''' </summary>
    Private Function AnimationFrame(bitmap As BitmapSource, bytes As Byte(), context As RenderContext) As BitmapSource
        If bytes Is Nothing Then Return bitmap
        If bytes.Length > 65536 Then Throw New InvalidDataException("纹理元信息超过 64 KiB。")
        Dim metadata As JObject
        Using textReader As New StringReader(New Text.UTF8Encoding(False, True).GetString(bytes)),
              jsonReader As New JsonTextReader(textReader) With {.MaxDepth = 16, .DateParseHandling = DateParseHandling.None}
            metadata = JObject.Load(jsonReader)
        End Using
        Dim animation = TryCast(metadata("animation"), JObject)
        If animation Is Nothing Then Return bitmap
        ' A missing frame width or height defaults to the full bitmap side; if both are missing
        ' the frame is a square of the shorter side. Example: a 16x64 strip gives 16x16 frames and
        ' 4 frames in total.
        Dim width = If(animation("width") IsNot Nothing, PositiveInt(animation("width")),
                      If(animation("height") IsNot Nothing, bitmap.PixelWidth, Math.Min(bitmap.PixelWidth, bitmap.PixelHeight)))
        Dim height = If(animation("height") IsNot Nothing, PositiveInt(animation("height")),
                       If(animation("width") IsNot Nothing, bitmap.PixelHeight, Math.Min(bitmap.PixelWidth, bitmap.PixelHeight)))
        If width > bitmap.PixelWidth OrElse height > bitmap.PixelHeight OrElse bitmap.PixelWidth Mod width <> 0 OrElse bitmap.PixelHeight Mod height <> 0 Then _
            Throw New InvalidDataException("动画帧尺寸不能整除 PNG。")
        Dim frameIndex = 0
        Dim frames = TryCast(animation("frames"), JArray)
        If frames IsNot Nothing AndAlso frames.Count > 0 Then
            ' The first frames entry is either a bare integer or an object with an integer index;
            ' only that first entry is used.
            Dim frameValue = If(TypeOf frames(0) Is JObject, frames(0)("index"), frames(0))
            If frameValue Is Nothing OrElse frameValue.Type <> JTokenType.Integer Then _
                Throw New InvalidDataException("动画首帧索引无效。")
            frameIndex = frameValue.Value(Of Integer)()
        End If
        Dim columns = bitmap.PixelWidth \ width, totalFrames = columns * (bitmap.PixelHeight \ height)
        If frameIndex < 0 OrElse frameIndex >= totalFrames Then Throw New InvalidDataException("动画首帧索引超出 PNG。")
        context.Result.AnimatedTextures += 1
        context.Warn("动画纹理显示动画序列的首帧，不播放动画。")
        ' Frames are numbered row by row. Example: one column of 16-pixel frames with index 2
        ' crops from y = 32.
        Return New CroppedBitmap(bitmap, New Int32Rect((frameIndex Mod columns) * width, (frameIndex \ columns) * height, width, height))
    End Function

    Private Function PositiveInt(value As JToken) As Integer
        ' Requires a JSON integer greater than zero; Value(Of Integer) throws on values outside
        ' Int32 range.
        If value.Type <> JTokenType.Integer Then Throw New InvalidDataException("动画帧尺寸必须是整数。")
        Dim result = value.Value(Of Integer)()
        If result <= 0 Then Throw New InvalidDataException("动画帧尺寸必须为正数。")
        Return result
    End Function
End Module
