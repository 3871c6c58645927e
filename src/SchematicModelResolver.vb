' Turns a canonical block-state string such as "ns:name[key=value,...]" into a SchematicBakedModel
' of textured quads, reading blockstate, model and texture resources through a byte reader
' supplied by the caller. Resolve parses the state and collects matching variants or multipart
' entries through ReadState. It then picks one weighted candidate per group with a hash seeded by
' the block position, and bakes each pick by walking LoadModel's parent chain into faces measured
' in block units. All caches and running totals are instance state guarded by one lock. Every
' cache and parse step enforces size limits, so oversized or malformed resources become a failure
' model carrying a warning rather than an exception. Besides the constructor, Resolve is the only
' public member.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class SchematicModelResolver
    ''' <summary>
    ''' Face names in the order the model JSON uses them. Both face keys and cullface values are
    ''' checked against this list before any geometry is built.
    ''' </summary>
    Private Shared ReadOnly Directions As String() =
        {"down", "up", "north", "south", "west", "east"}

    ''' <summary>
    ''' Accepts only lowercase "namespace:path" identifiers. ResourceId prepends a default namespace
    ''' before testing, so bare names still pass.
    ''' </summary>
    Private Shared ReadOnly Identifier As New Regex("^[a-z0-9_.-]+:[a-z0-9_./-]+$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Maps a resource path such as "assets/ns/models/x.json" to its bytes, or to Nothing when the
    ''' resource is absent. LoadJson turns Nothing into FileNotFoundException.
    ''' </summary>
    Private ReadOnly ReadResource As Func(Of String, CancellationToken, Byte())
    ''' <summary>
    ''' Single lock object. Resolve holds it for its whole body, so every cache and counter below is
    ''' only touched while it is held.
    ''' </summary>
    Private ReadOnly Gate As New Object
    Private ReadOnly JsonCache As New Dictionary(Of String, JObject)(StringComparer.Ordinal)
    Private ReadOnly ModelCache As New Dictionary(Of String, ModelData)(StringComparer.Ordinal)
    ''' <summary>
    ''' Parsed choice groups for each canonical state string. Each inner list is one group, and
    ''' Resolve bakes exactly one choice from each group.
    ''' </summary>
    Private ReadOnly StateCache As New Dictionary(Of String, List(Of List(Of Choice)))(StringComparer.Ordinal)
    ''' <summary>
    ''' Baked geometry keyed by Choice.Key. Weight is not part of that key, so entries that differ
    ''' only in weight share one baked model.
    ''' </summary>
    Private ReadOnly GeometryCache As New Dictionary(Of String, SchematicBakedModel)(StringComparer.Ordinal)
    ''' <summary>
    ''' Failure models returned by earlier calls. A state listed here is answered at once, without
    ''' rereading or reparsing its resources.
    ''' </summary>
    Private ReadOnly Failures As New Dictionary(Of String, SchematicBakedModel)(StringComparer.Ordinal)
    ''' <summary>
    ''' Running totals across the JSON cache and the two caches below it. They are checked against
    ''' global caps and never decremented, because entries are never evicted.
    ''' </summary>
    Private JsonBytes As Long
    Private JsonTokens As Integer
    Private CachedFaces As Integer
    Private CachedChoices As Integer

    Public Sub New(reader As Func(Of String, CancellationToken, Byte()))
        If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
        ReadResource = reader
    End Sub

    ''' <summary>
    ''' The result is assembled fresh on each call from cached per-choice geometry, so callers get a
    ''' new face list every time. Cancellation is rethrown. Exceptions of the listed data, format
    ''' and IO kinds become an Unsupported model with one warning. Any other exception type
    ''' propagates to the caller.
    ''' </summary>
    Public Function Resolve(canonicalState As String, Optional x As Integer = 0, Optional y As Integer = 0, Optional z As Integer = 0, Optional token As CancellationToken = Nothing) As SchematicBakedModel
        token.ThrowIfCancellationRequested()
        SyncLock Gate
            Dim cached As SchematicBakedModel = Nothing
            ' A null state skips this lookup, then throws inside the Try so that it is reported as
            ' a failure model.
            If canonicalState IsNot Nothing AndAlso Failures.TryGetValue(canonicalState, cached) Then Return cached
            Try
                Dim rawChoices As List(Of List(Of Choice)) = Nothing
                If canonicalState Is Nothing Then Throw New InvalidDataException("方块状态为空。")
                If Not StateCache.TryGetValue(canonicalState, rawChoices) Then
                    ' Both caps are checked before the new state is stored. Once StateCache holds
                    ' 4096 entries, every unseen state fails, while states already cached keep
                    ' resolving.
                    If StateCache.Count >= 4096 Then Throw New InvalidDataException("预览方块状态超过 4096 种。")
                    rawChoices = ReadState(canonicalState, token)
                    ' Counts every candidate across all groups. For example, two multipart groups
                    ' holding 3 and 1 entries give 4, which is tested against the per-state cap of
                    ' 2048 and the cumulative cap of 32768.
                    Dim variantCount = rawChoices.Sum(Function(entries) entries.Count)
                    If variantCount > 2048 OrElse CachedChoices + variantCount > 32768 Then Throw New InvalidDataException("预览变体模型组合超过容量限制。")
                    CachedChoices += variantCount
                    StateCache.Add(canonicalState, rawChoices)
                End If
                Dim model As New SchematicBakedModel
                Dim groupIndex = 0
                For Each candidates In rawChoices
                    token.ThrowIfCancellationRequested()
                    ' groupIndex is passed in so that separate groups at the same position hash
                    ' differently and do not always pick the same slot.
                    Dim selection = SelectChoice(candidates, canonicalState, x, y, z, groupIndex)
                    groupIndex += 1
                    Dim baked As SchematicBakedModel = Nothing
                    If Not GeometryCache.TryGetValue(selection.Key, baked) Then
                        baked = Bake(selection, token)
                        ' Baking happens before this check, so a model that would overflow the
                        ' cache is built, then discarded by the throw.
                        If GeometryCache.Count >= 4096 OrElse CachedFaces + baked.Faces.Count > 65536 Then Throw New InvalidDataException("预览模型缓存超过容量限制。")
                        CachedFaces += baked.Faces.Count
                        GeometryCache.Add(selection.Key, baked)
                    End If
                    ' Caps the combined face count of one resolved block at 6144, whichever cached
                    ' pieces it is made from.
                    If model.Faces.Count + baked.Faces.Count > 6144 Then Throw New InvalidDataException("单个方块模型面数超过限制。")
                    model.Faces.AddRange(baked.Faces)
                    model.Warnings.AddRange(baked.Warnings)
                    ' Only a single-group state can report full-cube occlusion. Multipart blocks
                    ' keep the default of the new model.
                    If rawChoices.Count = 1 Then model.OccludesFullCube = baked.OccludesFullCube
                Next
                Return model
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is OverflowException
                Dim failure As New SchematicBakedModel With {.Unsupported = True}
                Dim name = If(canonicalState, "")
                ' Long states are cut to 200 characters plus an ellipsis so the warning text stays
                ' bounded.
                If name.Length > 200 Then name = name.Substring(0, 200) & "…"
                failure.Warnings.Add($"无法烘焙方块「{name}」：{ex.Message}")
                ' Failures are remembered only for states of at most 4096 characters, and only
                ' while fewer than 4096 are stored. Beyond that, each call retries the full
                ' resolution.
                If canonicalState IsNot Nothing AndAlso canonicalState.Length <= 4096 AndAlso Failures.Count < 4096 Then Failures(canonicalState) = failure
                Return failure
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' For "demo:lamp[lit=true]", the model id becomes "demo:lamp", the properties become {lit:
    ''' "true"}, and the blockstate is read from "assets/demo/blockstates/lamp.json". The result has
    ''' one group per matching variant or multipart part.
    ''' </summary>
    Private Function ReadState(state As String, token As CancellationToken) As List(Of List(Of Choice))
        If state.Length > 4096 Then Throw New InvalidDataException("方块状态过长。")
        Dim bracket = state.IndexOf("["c)
        Dim modelId = ResourceId(If(bracket < 0, state, state.Substring(0, bracket)))
        Dim properties As New Dictionary(Of String, String)(StringComparer.Ordinal)
        If bracket >= 0 Then
            If Not state.EndsWith("]", StringComparison.Ordinal) Then Throw New InvalidDataException("方块属性格式无效。")
            ' Strips the brackets and splits on commas. Empty items from inputs like "[a=b,]" are
            ' skipped, but keys without a value, missing keys and repeated keys throw.
            For Each item In state.Substring(bracket + 1, state.Length - bracket - 2).Split(","c)
                If item.Length = 0 Then Continue For
                Dim separator = item.IndexOf("="c)
                If separator <= 0 OrElse separator = item.Length - 1 OrElse properties.ContainsKey(item.Substring(0, separator)) Then Throw New InvalidDataException("方块属性重复或无效。")
                properties.Add(item.Substring(0, separator), item.Substring(separator + 1))
            Next
        End If
        Dim blockState = LoadJson(ResourcePath(modelId, "blockstates", ".json"), token)
        RejectFields(blockState, "forge_marker", "loader", "type")
        Dim result As New List(Of List(Of Choice))
        If blockState("variants") IsNot Nothing Then
            Dim variants = AsObject(blockState("variants"))
            If variants.Count > 4096 Then Throw New InvalidDataException("变体数量超过限制。")
            For Each [property] In variants.Properties()
                token.ThrowIfCancellationRequested()
                ' Every variant key is tested, so overlapping keys that both match are caught by
                ' the single-match check below rather than resolved by first match.
                If VariantMatches([property].Name, properties) Then result.Add(ParseChoices([property].Value))
            Next
            ' A variants block must yield exactly one group. A property set that matches no key
            ' fails here rather than rendering nothing.
            If result.Count <> 1 Then Throw New InvalidDataException("方块状态必须匹配且仅匹配一个变体。")
        End If
        If blockState("multipart") IsNot Nothing Then
            If blockState("variants") IsNot Nothing Then Throw New NotSupportedException("不支持混用 variants 与 multipart 的模型。")
            ' Multipart lists may hold at most 256 parts. Parts without a "when" always apply, so
            ' the result may contain many groups or none.
            Dim parts = AsArray(blockState("multipart"), 256)
            For Each partToken In parts
                token.ThrowIfCancellationRequested()
                Dim part = AsObject(partToken)
                If part("when") Is Nothing OrElse ConditionMatches(AsObject(part("when")), properties, 0) Then result.Add(ParseChoices(part("apply")))
            Next
        ElseIf blockState("variants") Is Nothing Then
            Throw New NotSupportedException("缺少受支持的 variants/multipart 方块状态。")
        End If
        Return result
    End Function

    ''' <summary>
    ''' A pattern such as "facing=north,lit=true" matches only when every comma item matches, and
    ''' the empty key "" matches any state. Items without a key before "=" throw instead of being
    ''' ignored.
    ''' </summary>
    Private Shared Function VariantMatches(pattern As String, properties As Dictionary(Of String, String)) As Boolean
        If pattern.Length = 0 Then Return True
        For Each item In pattern.Split(","c)
            Dim separator = item.IndexOf("="c)
            If separator <= 0 Then Throw New InvalidDataException("变体条件格式无效。")
            If Not PropertyMatches(item.Substring(0, separator), item.Substring(separator + 1), properties) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A key missing from the state never matches, even for a negated pattern. For example, pattern
    ''' "!north|south" against the actual value "east" strips the "!", finds no option equal to
    ''' "east", and returns True.
    ''' </summary>
    Private Shared Function PropertyMatches(key As String, pattern As String, properties As Dictionary(Of String, String)) As Boolean
        Dim actual As String = Nothing
        If Not properties.TryGetValue(key, actual) Then Return False
        Dim negative = pattern.StartsWith("!", StringComparison.Ordinal)
        If negative Then pattern = pattern.Substring(1)
        Dim options = pattern.Split("|"c)
        If options.Length > 128 OrElse options.Any(Function(value) value.Length = 0) Then Throw New InvalidDataException("属性候选值无效。")
        Dim matched = options.Contains(actual, StringComparer.Ordinal)
        Return If(negative, Not matched, matched)
    End Function

    ''' <summary>
    ''' Plain keys and "AND"/"OR" groups at the same level are all ANDed together, and an empty
    ''' clause yields True. Nesting beyond 16 levels, or more than 128 keys in one clause, throws.
    ''' </summary>
    Private Shared Function ConditionMatches(clause As JObject, properties As Dictionary(Of String, String), depth As Integer) As Boolean
        If depth > 16 OrElse clause.Count > 128 Then Throw New InvalidDataException("组合状态条件过于复杂。")
        Dim result = True
        For Each item In clause.Properties()
            If item.Name = "OR" OrElse item.Name = "AND" Then
                Dim children = AsArray(item.Value, 128)
                If children.Count = 0 Then Throw New InvalidDataException("组合条件不能为空。")
                ' The seed depends on the operator: True for AND and False for OR, so that folding
                ' the children gives the usual result. An OR over [False, True] yields True.
                Dim joined = item.Name = "AND"
                For Each child In children
                    Dim matched = ConditionMatches(AsObject(child), properties, depth + 1)
                    joined = If(item.Name = "AND", joined And matched, joined Or matched)
                Next
                result = result And joined
            Else
                result = result And PropertyMatches(item.Name, Text(item.Value), properties)
            End If
        Next
        Return result
    End Function

    Private Shared Function ParseChoices(value As JToken) As List(Of Choice)
        ' A single object is treated as a one-element list, so "apply" and variant values may be
        ' either an object or an array of up to 256 objects.
        Dim raw As IEnumerable(Of JToken) = If(TypeOf value Is JArray, DirectCast(AsArray(value, 256), IEnumerable(Of JToken)), New JToken() {value})
        Dim result As New List(Of Choice)
        For Each item In raw
            Dim entry = AsObject(item)
            RejectFields(entry, "loader", "type", "transform", "transformation")
            Dim choice As New Choice With {
                .Model = ResourceId(Text(entry("model"))),
                .X = RotationValue(entry("x")),
                .Y = RotationValue(entry("y")),
                .Z = RotationValue(entry("z")),
                .UvLock = BooleanValue(entry("uvlock"), False),
                .Weight = IntegerValue(entry("weight"), 1)
                }
            If choice.Weight < 1 OrElse choice.Weight > 1000000 Then Throw New InvalidDataException("变体权重无效。")
            ' Combines model, the three rotations and uvlock into the GeometryCache key. Identical
            ' transforms of one model therefore bake only once.
            choice.Key = choice.Model & ":" & choice.X & ":" & choice.Y & ":" & choice.Z & ":" & choice.UvLock
            result.Add(choice)
        Next
        If result.Count = 0 Then Throw New InvalidDataException("变体模型列表为空。")
        Return result
    End Function

    ''' <summary>
    ''' Uses a 32-bit FNV-1a hash of state, coordinates and group index, so the same block at the
    ''' same position always gets the same pick. Weights [3,1] give a total of 4. A hash of 2 mod 4
    ''' leaves -1 after the first weight and picks the first entry; a hash of 3 mod 4 leaves 0, then
    ''' -1, and picks the second.
    ''' </summary>
    Private Shared Function SelectChoice(choices As List(Of Choice), state As String, x As Integer, y As Integer, z As Integer, index As Integer) As Choice
        If choices.Count = 1 Then Return choices(0)
        Dim hash = 2166136261UL
        For Each ch In state & "|" & x.ToString(CultureInfo.InvariantCulture) & "|" & y.ToString(CultureInfo.InvariantCulture) & "|" & z.ToString(CultureInfo.InvariantCulture) & "|" & index
            ' The mask keeps the product within 32 bits, so the 64-bit multiply never overflows.
            hash = ((hash Xor CULng(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL
        Next
        Dim pick = CLng(hash Mod CULng(choices.Sum(Function(item) CLng(item.Weight))))
        For Each candidate In choices
            pick -= candidate.Weight
            If pick < 0 Then Return candidate
        Next
        ' Only reachable if the weights fail to cover the hash range. Weights are at least 1, so
        ' the remainder is always below their sum.
        Throw New InvalidDataException("无法选择变体。")
    End Function

    ''' <summary>
    ''' One candidate model of a blockstate entry. Rotations are multiples of 90 between 0 and 270,
    ''' and weight lies between 1 and 1000000.
    ''' </summary>
    Private Class Choice
        Public Model As String
        Public X, Y, Z As Integer
        Public UvLock As Boolean
        Public Weight As Integer
        Public Key As String
    End Class

    ''' <summary>
    ''' A model after its parent chain is merged. Textures maps variable names to raw values, which
    ''' may still be "#name" references.
    ''' </summary>
    Private Class ModelData
        Public Textures As New Dictionary(Of String, String)(StringComparer.Ordinal)
        ''' <summary>
        ''' Remains Nothing when neither the model nor any ancestor defines elements. Bake rejects
        ''' that case.
        ''' </summary>
        Public Elements As JArray
    End Class

    ''' <summary>
    ''' Walks the parent chain depth-first. A child copies its parent's textures, overrides them
    ''' with its own, and replaces the parent's elements only when it declares elements itself.
    ''' chain holds the ids currently being loaded, so a repeat means a cycle. More than 32 nested
    ''' levels throws.
    ''' </summary>
    Private Function LoadModel(id As String, chain As HashSet(Of String), token As CancellationToken) As ModelData
        token.ThrowIfCancellationRequested()
        Dim cached As ModelData = Nothing
        ' A cache hit returns before the cycle check, so a model already merged can be shared by
        ' many chains.
        If ModelCache.TryGetValue(id, cached) Then Return cached
        If chain.Count >= 32 OrElse Not chain.Add(id) Then Throw New InvalidDataException("模型继承循环或超过 32 层。")
        If id.StartsWith("minecraft:builtin/", StringComparison.Ordinal) Then Throw New NotSupportedException("内建/实体模型需要专用渲染器。")
        Try
            Dim json = LoadJson(ResourcePath(id, "models", ".json"), token)
            RejectFields(json, "loader", "type", "transform", "transformation", "forge_data")
            Dim result As New ModelData
            If json("parent") IsNot Nothing Then
                Dim parent = LoadModel(ResourceId(Text(json("parent"))), chain, token)
                result.Textures = New Dictionary(Of String, String)(parent.Textures, StringComparer.Ordinal)
                result.Elements = parent.Elements
            End If
            If json("textures") IsNot Nothing Then
                Dim texturesJson = AsObject(json("textures"))
                If texturesJson.Count > 512 Then Throw New InvalidDataException("模型纹理变量过多。")
                For Each item In texturesJson.Properties()
                    result.Textures(item.Name) = Text(item.Value)
                Next
            End If
            If json("elements") IsNot Nothing Then result.Elements = AsArray(json("elements"), 1024)
            If ModelCache.Count >= 4096 Then Throw New InvalidDataException("模型继承缓存超过限制。")
            ModelCache.Add(id, result)
            Return result
        Finally
            ' The id is removed even on failure, so the HashSet only ever reflects the current
            ' recursion path.
            chain.Remove(id)
        End Try
    End Function

    ''' <summary>
    ''' Each element face runs through element rotation, then block rotation about the centre, then
    ''' scaling from 16 model units to 1 block unit. The result holds all faces of all elements in
    ''' file order.
    ''' </summary>
    Private Function Bake(selection As Choice, token As CancellationToken) As SchematicBakedModel
        Dim model = LoadModel(selection.Model, New HashSet(Of String)(StringComparer.Ordinal), token)
        If model.Elements Is Nothing Then Throw New NotSupportedException("模型没有可显示的 elements，可能需要实体/自定义渲染器。")
        Dim result As New SchematicBakedModel
        For Each elementToken In model.Elements
            token.ThrowIfCancellationRequested()
            Dim element = AsObject(elementToken)
            RejectFields(element, "transform", "transformation", "rotations")
            ' Element corners may lie from -16 to 32 model units, which is one block of overhang
            ' on each side.
            Dim fromPoint = Vector(element("from"), -16, 32)
            Dim toPoint = Vector(element("to"), -16, 32)
            If fromPoint.X > toPoint.X OrElse fromPoint.Y > toPoint.Y OrElse fromPoint.Z > toPoint.Z Then Throw New InvalidDataException("元素起点超过终点。")
            Dim elementAxis As String = Nothing
            Dim elementAngle = 0.0
            Dim elementOrigin As New Point3D
            Dim elementRescale = False
            If element("rotation") IsNot Nothing Then
                Dim rotation = AsObject(element("rotation"))
                elementAxis = Text(rotation("axis"))
                If elementAxis <> "x" AndAlso elementAxis <> "y" AndAlso elementAxis <> "z" Then Throw New NotSupportedException("元素旋转轴无效。")
                elementAngle = Number(rotation("angle"), -45, 45)
                ' Combined with the ±45 range, this leaves only -45, -22.5, 0, 22.5 and 45.
                If elementAngle Mod 22.5 <> 0 Then Throw New NotSupportedException("元素旋转角度暂仅支持 0、±22.5、±45。")
                elementOrigin = Vector(rotation("origin"), -1024, 1024)
                elementRescale = BooleanValue(rotation("rescale"), False)
            End If
            Dim facesJson = AsObject(element("faces"))
            If facesJson.Count > 6 Then Throw New InvalidDataException("立方元素面数超过 6。")
            Dim shade = BooleanValue(element("shade"), True)
            ' A single unrotated element from 0,0,0 to 16,16,16 that defines all six faces counts
            ' as a full cube. Block rotations of 90-degree steps map the cube onto itself, so they
            ' are not checked.
            If model.Elements.Count = 1 AndAlso fromPoint = New Point3D(0, 0, 0) AndAlso toPoint = New Point3D(16, 16, 16) AndAlso elementAngle = 0 AndAlso facesJson.Count = 6 Then result.OccludesFullCube = True
            For Each faceProperty In facesJson.Properties()
                Dim direction = faceProperty.Name
                If Not Directions.Contains(direction) Then Throw New InvalidDataException("未知的面方向。")
                Dim face = AsObject(faceProperty.Value)
                RejectFields(face, "transform", "transformation")
                Dim baseVertices = FaceVertices(direction, fromPoint, toPoint)
                Dim baseUv = FaceUv(direction, fromPoint, toPoint, face)
                Dim cullDirection = If(face("cullface") Is Nothing, "", Text(face("cullface")))
                If cullDirection.Length > 0 AndAlso Not Directions.Contains(cullDirection) Then Throw New InvalidDataException("无效的剔除面方向。")
                For vertexIndex = 0 To 3
                    ' Element rotation uses the model's own axes, before the blockstate rotation
                    ' turns the whole block.
                    If elementAngle <> 0 Then baseVertices(vertexIndex) = RotateElement(baseVertices(vertexIndex), elementAxis, elementAngle, elementOrigin, elementRescale)
                    baseVertices(vertexIndex) = RotateBlock(baseVertices(vertexIndex), selection)
                    baseVertices(vertexIndex) = New Point3D(baseVertices(vertexIndex).X / 16, baseVertices(vertexIndex).Y / 16, baseVertices(vertexIndex).Z / 16)
                    ' With uvlock, each corner's UV is recomputed so that the texture keeps its
                    ' world alignment after the block rotation.
                    If selection.UvLock Then baseUv(vertexIndex) = LockUv(baseUv(vertexIndex), direction, selection)
                Next
                Dim tintIndex = IntegerValue(face("tintindex"), -1)
                If tintIndex < -1 OrElse tintIndex > 65535 Then Throw New InvalidDataException("无效的染色索引。")
                result.Faces.Add(New SchematicModelFace With {
                    .Vertices = baseVertices,
                    .UV = baseUv,
                    .Texture = ResolveTexture(Text(face("texture")), model.Textures),
                    .CullFace = If(cullDirection.Length = 0, "", RotatedDirection(cullDirection, selection)),
                    .Shade = shade,
                    .TintIndex = tintIndex
                    })
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Follows "#name" references through the model's texture map until a literal id appears. For
    ''' example, "#side" maps to "#all", which maps to "demo:block/stone", giving
    ''' "assets/demo/textures/block/stone.png". A reference that repeats, goes more than 32 levels
    ''' deep or names a missing variable throws.
    ''' </summary>
    Private Shared Function ResolveTexture(value As String, textures As Dictionary(Of String, String)) As String
        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        Do While value.StartsWith("#", StringComparison.Ordinal)
            Dim variable = value.Substring(1)
            If seen.Count >= 32 OrElse Not seen.Add(variable) Then Throw New InvalidDataException("纹理变量存在循环或超过 32 层。")
            If Not textures.TryGetValue(variable, value) Then Throw New InvalidDataException("缺少纹理变量 #" & variable & "。")
        Loop
        Return ResourcePath(ResourceId(value), "textures", ".png")
    End Function

    ''' <summary>
    ''' Returns the four corners of one face of the box between a and b, in a fixed winding per
    ''' direction. FaceUv's four points line up with these corners by index.
    ''' </summary>
    Private Shared Function FaceVertices(face As String, a As Point3D, b As Point3D) As Point3D()
        Select Case face
            Case "down" : Return {New Point3D(a.X, a.Y, b.Z), New Point3D(a.X, a.Y, a.Z), New Point3D(b.X, a.Y, a.Z), New Point3D(b.X, a.Y, b.Z)}
            Case "up" : Return {New Point3D(a.X, b.Y, a.Z), New Point3D(a.X, b.Y, b.Z), New Point3D(b.X, b.Y, b.Z), New Point3D(b.X, b.Y, a.Z)}
            Case "north" : Return {New Point3D(b.X, b.Y, a.Z), New Point3D(b.X, a.Y, a.Z), New Point3D(a.X, a.Y, a.Z), New Point3D(a.X, b.Y, a.Z)}
            Case "south" : Return {New Point3D(a.X, b.Y, b.Z), New Point3D(a.X, a.Y, b.Z), New Point3D(b.X, a.Y, b.Z), New Point3D(b.X, b.Y, b.Z)}
            Case "west" : Return {New Point3D(a.X, b.Y, a.Z), New Point3D(a.X, a.Y, a.Z), New Point3D(a.X, a.Y, b.Z), New Point3D(a.X, b.Y, b.Z)}
            Case "east" : Return {New Point3D(b.X, b.Y, b.Z), New Point3D(b.X, a.Y, b.Z), New Point3D(b.X, a.Y, a.Z), New Point3D(b.X, b.Y, a.Z)}
        End Select
        Throw New InvalidDataException("未知的面方向。")
    End Function

    ''' <summary>
    ''' An explicit "uv" holds pixel coordinates u1,v1,u2,v2. Otherwise they are taken from the
    ''' element bounds; a full north face from 0,0,0 to 16,16,16 gives {0,0,16,16}. The values are
    ''' divided by 16 into the 0..1 range and then ordered to match FaceVertices.
    ''' </summary>
    Private Shared Function FaceUv(face As String, a As Point3D, b As Point3D, source As JObject) As Point()
        Dim uv As Double()
        If source("uv") IsNot Nothing Then
            Dim values = AsArray(source("uv"), 4)
            If values.Count <> 4 Then Throw New InvalidDataException("纹理 UV 需要 4 个数值。")
            uv = values.Select(Function(value) Number(value, -4096, 4096)).ToArray
        Else
            Select Case face
                Case "down" : uv = {a.X, 16 - b.Z, b.X, 16 - a.Z}
                Case "up" : uv = {a.X, a.Z, b.X, b.Z}
                Case "north" : uv = {16 - b.X, 16 - b.Y, 16 - a.X, 16 - a.Y}
                Case "south" : uv = {a.X, 16 - b.Y, b.X, 16 - a.Y}
                Case "west" : uv = {a.Z, 16 - b.Y, b.Z, 16 - a.Y}
                Case "east" : uv = {16 - b.Z, 16 - b.Y, 16 - a.Z, 16 - a.Y}
                Case Else : Throw New InvalidDataException("无效的 UV 方向。")
            End Select
        End If
        Dim points = {New Point(uv(0) / 16, uv(1) / 16), New Point(uv(0) / 16, uv(3) / 16), New Point(uv(2) / 16, uv(3) / 16), New Point(uv(2) / 16, uv(1) / 16)}
        ' Face rotation shifts the starting corner. With 90 the order becomes points 1,2,3,0,
        ' which turns the texture a quarter turn on a fixed quad.
        Dim startIndex = RotationValue(source("rotation")) \ 90
        Return Enumerable.Range(0, 4).Select(Function(index) points((index + startIndex) Mod 4)).ToArray
    End Function

    ''' <summary>
    ''' Rotates about the element's origin. With rescale, the two axes other than the rotation axis
    ''' are stretched by 1/cos(angle), about 1.414 at 45 degrees, so a rotated face spans the
    ''' original width again.
    ''' </summary>
    Private Shared Function RotateElement(value As Point3D, axis As String, angle As Double, origin As Point3D, rescale As Boolean) As Point3D
        Dim relative = New Point3D(value.X - origin.X, value.Y - origin.Y, value.Z - origin.Z)
        relative = Rotate(relative, axis, angle)
        If rescale Then
            Dim factor = 1 / Math.Cos(angle * Math.PI / 180)
            If axis <> "x" Then relative.X *= factor
            If axis <> "y" Then relative.Y *= factor
            If axis <> "z" Then relative.Z *= factor
        End If
        Return New Point3D(relative.X + origin.X, relative.Y + origin.Y, relative.Z + origin.Z)
    End Function

    ''' <summary>
    ''' Turns about the block centre 8,8,8 in the order x, then y, then z, with the angles negated.
    ''' With Y=90, the north face centre 8,8,0 becomes relative 0,0,-8, turns to 8,0,0 and ends at
    ''' 16,8,8, the east face.
    ''' </summary>
    Private Shared Function RotateBlock(value As Point3D, selection As Choice) As Point3D
        Dim relative = New Point3D(value.X - 8, value.Y - 8, value.Z - 8)
        relative = Rotate(relative, "x", -selection.X)
        relative = Rotate(relative, "y", -selection.Y)
        relative = Rotate(relative, "z", -selection.Z)
        Return New Point3D(relative.X + 8, relative.Y + 8, relative.Z + 8)
    End Function

    Private Shared Function Rotate(value As Point3D, axis As String, degrees As Double) As Point3D
        If degrees = 0 Then Return value
        Dim cos = Math.Cos(degrees * Math.PI / 180)
        Dim sin = Math.Sin(degrees * Math.PI / 180)
        ' Values within 1e-10 of zero are snapped to zero, so quarter turns produce exact
        ' coordinates. RotatedDirection's thresholds and the full-cube checks rely on this.
        If Math.Abs(cos) < 0.0000000001 Then cos = 0
        If Math.Abs(sin) < 0.0000000001 Then sin = 0
        Select Case axis
            Case "x" : Return New Point3D(value.X, value.Y * cos - value.Z * sin, value.Y * sin + value.Z * cos)
            Case "y" : Return New Point3D(value.X * cos + value.Z * sin, value.Y, -value.X * sin + value.Z * cos)
            Case "z" : Return New Point3D(value.X * cos - value.Y * sin, value.X * sin + value.Y * cos, value.Z)
            Case Else : Throw New InvalidDataException("未知旋转轴。")
        End Select
    End Function

    ''' <summary>
    ''' Rotates the centre of the given face and classifies where it lands. Points within 1 unit of
    ''' the x or y bounds decide first, and any other point is north or south by its z.
    ''' </summary>
    Private Shared Function RotatedDirection(face As String, selection As Choice) As String
        Dim position As Point3D
        Select Case face
            Case "down" : position = New Point3D(8, 0, 8)
            Case "up" : position = New Point3D(8, 16, 8)
            Case "north" : position = New Point3D(8, 8, 0)
            Case "south" : position = New Point3D(8, 8, 16)
            Case "west" : position = New Point3D(0, 8, 8)
            Case "east" : position = New Point3D(16, 8, 8)
            Case Else : Throw New InvalidDataException("无效方向。")
        End Select
        position = RotateBlock(position, selection)
        If position.X < 1 Then Return "west"
        If position.X > 15 Then Return "east"
        If position.Y < 1 Then Return "down"
        If position.Y > 15 Then Return "up"
        Return If(position.Z < 8, "north", "south")
    End Function

    ''' <summary>
    ''' Places the UV point on the unit-cube face it belongs to, scales it to model units and
    ''' rotates it with the block. It then reads the UV back using the projection of the face it
    ''' lands on, so the texture follows world axes rather than the model.
    ''' </summary>
    Private Shared Function LockUv(uv As Point, face As String, selection As Choice) As Point
        Dim position As Point3D
        Select Case face
            Case "up" : position = New Point3D(uv.X, 1, uv.Y)
            Case "down" : position = New Point3D(uv.X, 0, 1 - uv.Y)
            Case "north" : position = New Point3D(1 - uv.X, 1 - uv.Y, 0)
            Case "south" : position = New Point3D(uv.X, 1 - uv.Y, 1)
            Case "west" : position = New Point3D(0, 1 - uv.Y, uv.X)
            Case "east" : position = New Point3D(1, 1 - uv.Y, 1 - uv.X)
            Case Else : Throw New InvalidDataException("无效方向。")
        End Select
        position = RotateBlock(New Point3D(position.X * 16, position.Y * 16, position.Z * 16), selection)
        position = New Point3D(position.X / 16, position.Y / 16, position.Z / 16)
        Select Case RotatedDirection(face, selection)
            Case "up" : Return New Point(position.X, position.Z)
            Case "down" : Return New Point(position.X, 1 - position.Z)
            Case "north" : Return New Point(1 - position.X, 1 - position.Y)
            Case "south" : Return New Point(position.X, 1 - position.Y)
            Case "west" : Return New Point(position.Z, 1 - position.Y)
            Case "east" : Return New Point(1 - position.Z, 1 - position.Y)
            Case Else : Throw New InvalidDataException("无效方向。")
        End Select
    End Function

    ''' <summary>
    ''' Results are cached by path, and failures leave the byte and token totals unchanged. A file
    ''' may hold at most 2097152 bytes, all cached files together at most 16777216, and the cache at
    ''' most 4096 entries. Decoding is strict UTF-8, so invalid bytes throw an
    ''' ArgumentException-derived error, which Resolve reports as a failure.
    ''' </summary>
    Private Function LoadJson(location As String, token As CancellationToken) As JObject
        token.ThrowIfCancellationRequested()
        Dim cached As JObject = Nothing
        If JsonCache.TryGetValue(location, cached) Then Return cached
        Dim data = ReadResource(location, token)
        If data Is Nothing Then Throw New FileNotFoundException("缺少资源 " & location)
        If data.Length > 2097152 OrElse JsonBytes + data.Length > 16777216 OrElse JsonCache.Count >= 4096 Then Throw New InvalidDataException("模型 JSON 大小或缓存超过限制。")
        Dim jsonText = New System.Text.UTF8Encoding(False, True).GetString(data).TrimStart(ChrW(&HFEFF))
        Dim tokens = 0
        ' A first streaming pass counts tokens and checks string lengths before any object tree is
        ' built. Property names are read as string values too, so they fall under the 4096 limit.
        Using source As New StringReader(jsonText)
            Using preflight As New JsonTextReader(source) With {.MaxDepth = 32, .DateParseHandling = DateParseHandling.None}
                Do While preflight.Read()
                    tokens += 1
                    ' Checks for cancellation once every 256 tokens, which keeps the per-token
                    ' cost low.
                    If (tokens And 255) = 0 Then token.ThrowIfCancellationRequested()
                    If tokens > 65536 OrElse JsonTokens + tokens > 262144 Then Throw New InvalidDataException("模型 JSON 节点超过容量限制。")
                    If TypeOf preflight.Value Is String AndAlso DirectCast(preflight.Value, String).Length > 4096 Then Throw New InvalidDataException("模型 JSON 字符串超过限制。")
                Loop
            End Using
        End Using
        token.ThrowIfCancellationRequested()
        Using input As New StringReader(jsonText)
            Using reader As New JsonTextReader(input) With {.MaxDepth = 32, .DateParseHandling = DateParseHandling.None}
                ' Duplicate keys raise an error rather than the later key silently winning.
                Dim value = JObject.Load(reader, New JsonLoadSettings With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
                ' After the root object, any further token such as a second object is rejected.
                If reader.Read() Then Throw New InvalidDataException("JSON 含额外内容。")
                JsonBytes += data.Length
                JsonTokens += tokens
                JsonCache.Add(location, value)
                Return value
            End Using
        End Using
    End Function

    ''' <summary>
    ''' "stone" becomes the default-namespace id. After the pattern check, any path segment that is
    ''' empty, "." or "..", as in "x:a/../b" or "x:a//b", throws. The namespace itself is only
    ''' checked by the pattern.
    ''' </summary>
    Private Shared Function ResourceId(value As String) As String
        If value Is Nothing OrElse value.Length > 512 Then Throw New InvalidDataException("资源标识无效。")
        If value.IndexOf(":"c) < 0 Then value = "minecraft:" & value
        If Not Identifier.IsMatch(value) Then Throw New InvalidDataException("资源标识含非法字符。")
        If value.Substring(value.IndexOf(":"c) + 1).Split("/"c).Any(Function(piece) piece.Length = 0 OrElse piece = "." OrElse piece = "..") Then Throw New InvalidDataException("资源标识含路径穿越。")
        Return value
    End Function

    ''' <summary>
    ''' For "demo:block/lamp" with "models" and ".json", this returns
    ''' "assets/demo/models/block/lamp.json". It expects an id that ResourceId has already checked
    ''' to contain a colon.
    ''' </summary>
    Private Shared Function ResourcePath(id As String, category As String, suffix As String) As String
        Dim separator = id.IndexOf(":"c)
        Return "assets/" & id.Substring(0, separator) & "/" & category & "/" & id.Substring(separator + 1) & suffix
    End Function

    ''' <summary>
    ''' Null and any non-object token throw InvalidDataException, so callers never receive Nothing.
    ''' </summary>
    Private Shared Function AsObject(value As JToken) As JObject
        Dim result = TryCast(value, JObject)
        If Not TypeOf value Is JObject Then Throw New InvalidDataException("模型需要 JSON 对象。")
        Return result
    End Function

    ''' <summary>
    ''' Null, a non-array token or more than maximum items all throw. Exact counts are left to the
    ''' callers.
    ''' </summary>
    Private Shared Function AsArray(value As JToken, maximum As Integer) As JArray
        Dim result = TryCast(value, JArray)
        If result Is Nothing OrElse result.Count > maximum Then Throw New InvalidDataException("模型数组无效或超过限制。")
        Return result
    End Function

    ''' <summary>
    ''' Only real JSON strings are accepted. Numbers or objects in places that expect a reference
    ''' throw NotSupportedException, which Resolve reports as an unsupported model.
    ''' </summary>
    Private Shared Function Text(value As JToken) As String
        If value Is Nothing OrElse value.Type <> JTokenType.String Then Throw New NotSupportedException("需要字符串资源引用；暂不支持扩展对象格式。")
        Dim result = value.Value(Of String)()
        If result.Length > 4096 Then Throw New InvalidDataException("模型字符串过长。")
        Return result
    End Function

    ''' <summary>
    ''' Accepts integer and float tokens between minimum and maximum, inclusive. NaN and infinities
    ''' are rejected.
    ''' </summary>
    Private Shared Function Number(value As JToken, minimum As Double, maximum As Double) As Double
        If value Is Nothing OrElse (value.Type <> JTokenType.Integer AndAlso value.Type <> JTokenType.Float) Then Throw New InvalidDataException("需要模型数值。")
        Dim result = value.Value(Of Double)()
        If Double.IsNaN(result) OrElse Double.IsInfinity(result) OrElse result < minimum OrElse result > maximum Then Throw New InvalidDataException("模型数值超过范围。")
        Return result
    End Function

    ''' <summary>
    ''' A missing token yields fallback, but a float such as 1.0 is rejected even when it is whole.
    ''' </summary>
    Private Shared Function IntegerValue(value As JToken, fallback As Integer) As Integer
        If value Is Nothing Then Return fallback
        If value.Type <> JTokenType.Integer Then Throw New InvalidDataException("需要模型整数。")
        Return CInt(Number(value, Integer.MinValue, Integer.MaxValue))
    End Function

    Private Shared Function BooleanValue(value As JToken, fallback As Boolean) As Boolean
        If value Is Nothing Then Return fallback
        If value.Type <> JTokenType.Boolean Then Throw New InvalidDataException("需要模型布尔值。")
        Return value.Value(Of Boolean)()
    End Function

    ''' <summary>
    ''' Missing means 0. Anything other than 0, 90, 180 or 270 throws.
    ''' </summary>
    Private Shared Function RotationValue(value As JToken) As Integer
        Dim result = IntegerValue(value, 0)
        If result < 0 OrElse result > 270 OrElse result Mod 90 <> 0 Then Throw New InvalidDataException("模型旋转必须是 0、90、180 或 270。")
        Return result
    End Function

    ''' <summary>
    ''' Requires exactly three numbers. Each one is checked against the same bounds.
    ''' </summary>
    Private Shared Function Vector(value As JToken, minimum As Double, maximum As Double) As Point3D
        Dim values = AsArray(value, 3)
        If values.Count <> 3 Then Throw New InvalidDataException("模型坐标需要 3 个数值。")
        Return New Point3D(Number(values(0), minimum, maximum), Number(values(1), minimum, maximum), Number(values(2), minimum, maximum))
    End Function

    ''' <summary>
    ''' A JSON object that contains any of the listed keys is refused outright, even when the value
    ''' is null, because the key is still present.
    ''' </summary>
    Private Shared Sub RejectFields(value As JObject, ParamArray fields As String())
        For Each field In fields
            If value(field) IsNot Nothing Then Throw New NotSupportedException("暂不支持自定义模型字段 " & field & "。")
        Next
    End Sub

End Class
