' Turns screen input into schematic block selections for a WPF Viewport3D. Point picking hit-tests
' the viewport and keeps the nearest triangle whose three vertices map to one drawn block.
' Projection builds the camera's own basis to get screen coordinates, and it returns Nothing for
' degenerate cameras or for points outside the near–far range. Rectangle selection projects each
' drawn block's center through that same projection and returns the blocks that land inside the
' clipped rectangle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Public Module ModSchematicSelection
    Public Const SchematicSelectionLimit As Integer = 10000

    Public Function SchematicPickAt(viewport As Viewport3D, preview As SchematicTexturedPreviewResult, point As Point) As SchematicBlockRef?
        If viewport Is Nothing Then Throw New ArgumentNullException(NameOf(viewport))
        viewport.Dispatcher.VerifyAccess()
        If preview Is Nothing OrElse Not PointFinite(point) OrElse viewport.Camera Is Nothing Then Return Nothing
        Dim selected As SchematicBlockRef? = Nothing
        ' HitTest visits every hit, so closest keeps the smallest accepted distance and the
        ' frontmost valid block wins.
        Dim closest = Double.PositiveInfinity
        VisualTreeHelper.HitTest(viewport, Nothing,
            Function(hit)
                Dim meshHit = TryCast(hit, RayMeshGeometry3DHitTestResult)
                Dim pickMesh As SchematicPickMesh = Nothing
                ' Hits on meshes that have no entry in PickMeshes are ignored.
                If meshHit IsNot Nothing AndAlso meshHit.DistanceToRayOrigin < closest AndAlso preview.PickMeshes.TryGetValue(meshHit.MeshHit, pickMesh) Then
                    Dim vertices = pickMesh.VertexBlocks
                    If meshHit.VertexIndex1 >= 0 AndAlso meshHit.VertexIndex1 < vertices.Count AndAlso
                       meshHit.VertexIndex2 >= 0 AndAlso meshHit.VertexIndex2 < vertices.Count AndAlso
                       meshHit.VertexIndex3 >= 0 AndAlso meshHit.VertexIndex3 < vertices.Count Then
                        Dim reference = vertices(meshHit.VertexIndex1)
                        ' Requiring all three vertices to name the same block rejects triangles
                        ' that mix blocks. The DrawnBlocks check drops references that are not
                        ' currently drawn.
                        If reference.Equals(vertices(meshHit.VertexIndex2)) AndAlso reference.Equals(vertices(meshHit.VertexIndex3)) AndAlso preview.DrawnBlocks.ContainsKey(reference) Then
                            selected = reference
                            closest = meshHit.DistanceToRayOrigin
                        End If
                    End If
                End If
                Return HitTestResultBehavior.Continue
            End Function, New PointHitTestParameters(point))
        Return selected
    End Function

    Public Function SchematicProjectPoint(viewport As Viewport3D, world As Media3D.Point3D) As Point?
        If viewport Is Nothing Then Throw New ArgumentNullException(NameOf(viewport))
        viewport.Dispatcher.VerifyAccess()
        Dim camera = TryCast(viewport.Camera, ProjectionCamera)
        If camera Is Nothing OrElse viewport.ActualWidth <= 0 OrElse viewport.ActualHeight <= 0 Then Return Nothing
        ' Inverting the camera transform moves the world point into the camera's untransformed
        ' space before the basis is applied.
        If camera.Transform IsNot Nothing AndAlso Not camera.Transform.Value.IsIdentity Then
            Dim inverse = camera.Transform.Value
            If Not inverse.HasInverse Then Return Nothing
            inverse.Invert()
            world = inverse.Transform(world)
        End If
        Dim forward = camera.LookDirection
        If forward.LengthSquared = 0 Then Return Nothing
        forward.Normalize()
        ' The cross product comes out as zero when UpDirection is parallel to the look direction,
        ' so projection gives up.
        Dim right = Media3D.Vector3D.CrossProduct(forward, camera.UpDirection)
        If right.LengthSquared = 0 Then Return Nothing
        right.Normalize()
        Dim up = Media3D.Vector3D.CrossProduct(right, forward)
        Dim offset = world - camera.Position
        Dim depth = Media3D.Vector3D.DotProduct(offset, forward)
        ' Depth is measured along the normalized look direction. Points at or before the near
        ' plane, or at or beyond the far plane, are not projected.
        If depth <= Math.Max(0.0, camera.NearPlaneDistance) OrElse depth >= camera.FarPlaneDistance Then Return Nothing
        Dim halfWidth As Double
        If TypeOf camera Is PerspectiveCamera Then
            ' Here FieldOfView is treated as horizontal degrees, and FOV·π/360 gives the
            ' half-angle in radians. For example, 90° at depth 10 gives halfWidth 10·tan45° = 10.
            halfWidth = depth * Math.Tan(CType(camera, PerspectiveCamera).FieldOfView * Math.PI / 360.0)
        ElseIf TypeOf camera Is OrthographicCamera Then
            halfWidth = CType(camera, OrthographicCamera).Width / 2.0
        Else
            Return Nothing
        End If
        If halfWidth <= 0 Then Return Nothing
        Dim halfHeight = halfWidth * viewport.ActualHeight / viewport.ActualWidth
        ' This maps right offsets from −halfWidth to halfWidth onto 0 to ActualWidth, and flips y
        ' because screen y grows downward. For example, with width 800, halfWidth 10 and a right
        ' offset of 5, x = 400·1.5 = 600.
        Dim projected = New Point(viewport.ActualWidth / 2.0 * (1.0 + Media3D.Vector3D.DotProduct(offset, right) / halfWidth),
                                  viewport.ActualHeight / 2.0 * (1.0 - Media3D.Vector3D.DotProduct(offset, up) / halfHeight))
        Return If(PointFinite(projected), projected, New Point?())
    End Function

    Public Function SchematicSelectRectangle(viewport As Viewport3D, preview As SchematicTexturedPreviewResult, rectangle As Rect) As List(Of SchematicBlockRef)
        Dim selected As New List(Of SchematicBlockRef)()
        If preview Is Nothing OrElse rectangle.IsEmpty OrElse Not PointFinite(rectangle.TopLeft) OrElse Not PointFinite(rectangle.BottomRight) Then Return selected
        ' Clipping to the viewport keeps only the part of the rectangle that can hold projected
        ' points.
        rectangle.Intersect(New Rect(0, 0, viewport.ActualWidth, viewport.ActualHeight))
        If rectangle.IsEmpty Then Return selected
        ' Ordinal sorting by region key and then index gives a stable result order.
        For Each block In preview.DrawnBlocks.Values.OrderBy(Function(item) item.Reference.RegionKey, StringComparer.Ordinal).ThenBy(Function(item) item.Reference.Index)
            Dim projected = SchematicProjectPoint(viewport, block.Center)
            If projected.HasValue AndAlso rectangle.Contains(projected.Value) Then selected.Add(block.Reference)
        Next
        Return selected
    End Function

    Private Function PointFinite(value As Point) As Boolean
        ' A value equals itself unless it is NaN, so this rejects NaN and infinities.
        Return value.X = value.X AndAlso Not Double.IsInfinity(value.X) AndAlso value.Y = value.Y AndAlso Not Double.IsInfinity(value.Y)
    End Function
End Module
