' Drives a WPF Viewport3D preview: it swaps in its own perspective camera and lights, and places a
' frozen schematic model in the viewport. It orbits the camera around the model's bounding sphere
' and keeps the zoom distance relative to a fit distance derived from the viewport's aspect ratio.
' It also keeps a set of selected block references, drawn as a translucent 3D shell and optionally
' as a dashed 2D drag rectangle on an overlay canvas. Mouse input flows through tunnelling preview
' handlers into gestures (click, drag, orbit), and those gestures end in Rotate, Zoom, SelectAt or
' SelectRectangle. Every public entry point checks for disposal and for the viewport's dispatcher
' thread before changing shared state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes

''' <summary>
''' 预览中的选择方式；页面把下拉框的序号直接转换为它。
''' </summary>
Public Enum SchematicSelectionMode
    ''' <summary>
    ''' Members keep default numbering 0, 1, 2, matching the combo-box index; the SelectionMode
    ''' setter rejects values outside 0 to 2, so adding a member requires widening that check.
    ''' </summary>
    [Single]
    Rectangle
    Orbit
End Enum

''' <summary>
''' 当前按下的鼠标手势。
''' </summary>
Public Enum SchematicSelectionGestureKind
    ''' <summary>
    ''' None is explicitly zero so the Integer Gesture field starts out meaning no gesture.
    ''' </summary>
    None = 0
    Click
    Drag
    Orbit
End Enum

''' <summary>
''' 管理 WPF 原理图预览 Viewport 的相机交互与预览模型切换。
''' </summary>
Public NotInheritable Class SchematicPreviewController
    Implements IDisposable

    Private ReadOnly Viewport As Viewport3D
    Private ReadOnly Input As UIElement
    ''' <summary>
    ''' Kept so Dispose can hand the viewport back the camera it had before this controller took
    ''' over.
    ''' </summary>
    Private ReadOnly PreviousCamera As Camera
    Private ReadOnly CameraValue As New PerspectiveCamera With {.FieldOfView = 45}
    Private ReadOnly Visual As New ModelVisual3D
    Private ReadOnly Lights As New ModelVisual3D
    ''' <summary>
    ''' Nothing for a structure yields the origin, which is the orbit target when there are no
    ''' bounds.
    ''' </summary>
    Private Center As Point3D = Nothing
    ''' <summary>
    ''' Radius of the bounding sphere around Center; it scales the fit distance, the zoom limits and
    ''' the far plane.
    ''' </summary>
    Private Radius As Double = 1
    Private YawValue As Double = 45
    Private PitchValue As Double = 25
    Private DistanceValue As Double = 5
    ''' <summary>
    ''' Distance at which the whole bounding sphere fits the narrower field of view; DistanceValue
    ''' is kept relative to it across resizes.
    ''' </summary>
    Private FitDistance As Double = 5
    Private Dragging As Boolean
    Private LastPointer As Point
    Private Disposed As Boolean
    Private HasPreview As Boolean
    ''' <summary>
    ''' Bounds of the most recent preview, read by ResetView; Empty means ResetView falls back to
    ''' the origin with radius 1.
    ''' </summary>
    Private LatestBounds As Rect3D = Rect3D.Empty

    Public Sub New(viewportValue As Viewport3D, Optional inputSurface As UIElement = Nothing, Optional selectionOverlay As Canvas = Nothing)
        If viewportValue Is Nothing Then Throw New ArgumentNullException(NameOf(viewportValue))
        Viewport = viewportValue
        Input = If(inputSurface, viewportValue)
        ' Construction must run on the viewport's UI thread because it mutates the viewport's
        ' camera and children.
        Viewport.Dispatcher.VerifyAccess()
        PreviousCamera = Viewport.Camera
        Viewport.Camera = CameraValue
        Dim LightGroup As New Model3DGroup
        LightGroup.Children.Add(New AmbientLight(Color.FromRgb(110, 110, 110)))
        LightGroup.Children.Add(New DirectionalLight(Color.FromRgb(215, 215, 215), New Vector3D(-1, -2, -3)))
        LightGroup.Children.Add(New DirectionalLight(Color.FromRgb(100, 100, 100), New Vector3D(1, -0.5, 1)))
        ' Frozen so the shared light group cannot change after it is attached.
        LightGroup.Freeze()
        Lights.Content = LightGroup
        ' Lights go in before the model visual; the selection highlight is appended later, after
        ' both.
        Viewport.Children.Add(Lights)
        Viewport.Children.Add(Visual)
        ' These plain handlers are removed again by InitializeSelection below, and the
        ' preview-event selection handlers take over pointer and wheel input; SizeChanged stays
        ' attached.
        AddHandler Input.MouseDown, AddressOf PointerDown
        AddHandler Input.MouseMove, AddressOf PointerMove
        AddHandler Input.MouseUp, AddressOf PointerUp
        AddHandler Input.LostMouseCapture, AddressOf CaptureLost
        AddHandler Input.MouseWheel, AddressOf Wheel
        AddHandler Viewport.SizeChanged, AddressOf ViewportSizeChanged
        ' Places the camera at the default yaw, pitch and distance before any preview exists.
        UpdateCamera()
        InitializeSelection(selectionOverlay)
    End Sub

    Public ReadOnly Property Camera As PerspectiveCamera
        Get
            Return CameraValue
        End Get
    End Property

    Public ReadOnly Property Yaw As Double
        Get
            Return YawValue
        End Get
    End Property

    Public ReadOnly Property Pitch As Double
        Get
            Return PitchValue
        End Get
    End Property

    Public ReadOnly Property Distance As Double
        Get
            Return DistanceValue
        End Get
    End Property

    ''' <summary>
    ''' 更新预览模型；通过释放上一份模型的引用完成清理，模型必须已在后台冻结。
    ''' </summary>
    Public Sub SetPreview(result As SchematicPreviewResult, Optional preserveCamera As Boolean = True)
        RequireActive()
        ' A frozen model can be built off the UI thread and then assigned here; an unfrozen or
        ' missing model is rejected before any state changes.
        If result Is Nothing OrElse result.Model Is Nothing OrElse Not result.Model.IsFrozen Then Throw New ArgumentException("预览模型必须已冻结。")
        Visual.Content = result.Model
        LatestBounds = result.Bounds
        ' The first preview always resets the view, because the camera still points at the default
        ' origin; later previews keep the user's angle and zoom unless preserveCamera is False.
        If Not preserveCamera OrElse Not HasPreview Then ResetView()
        HasPreview = True
        ' The same flag decides whether the selection survives; the old selection is filtered
        ' against the new preview's drawn blocks.
        UpdateSelectionPreview(result, preserveCamera)
    End Sub

    ''' <summary>
    ''' 按最新边界适配相机；边界为空时使用默认中心与半径。
    ''' </summary>
    Public Sub ResetView()
        RequireActive()
        If LatestBounds.IsEmpty Then
            Center = Nothing
            Radius = 1
        Else
            ' Center is the middle of the box. For bounds at (0,0,0) with size 2x2x2, Center is
            ' (1,1,1).
            Center = New Point3D(LatestBounds.X + LatestBounds.SizeX / 2, LatestBounds.Y + LatestBounds.SizeY / 2, LatestBounds.Z + LatestBounds.SizeZ / 2)
            ' Half the box diagonal gives a sphere that encloses the whole box: for 2x2x2 that is
            ' sqrt(12)/2, about 1.73. The 0.5 floor stops tiny models from producing a near-zero
            ' radius.
            Radius = Math.Max(0.5, New Vector3D(LatestBounds.SizeX, LatestBounds.SizeY, LatestBounds.SizeZ).Length / 2)
        End If
        YawValue = 45
        PitchValue = 25
        ' The fit distance must be recomputed before it is copied into DistanceValue, because
        ' Radius has just changed.
        FitDistance = CalculateFitDistance()
        DistanceValue = FitDistance
        UpdateCamera()
    End Sub

    ''' <summary>
    ''' 根据拖拽像素数调整相机方位，俯仰角限制在 ±85 度之间。
    ''' </summary>
    Public Sub Rotate(deltaX As Double, deltaY As Double)
        RequireActive()
        If Double.IsNaN(deltaX) OrElse Double.IsNaN(deltaY) OrElse Double.IsInfinity(deltaX) OrElse Double.IsInfinity(deltaY) Then Return
        ' Each pixel of horizontal drag adds 0.45 degrees, so 100 px turns 45 degrees. VB Mod
        ' keeps the dividend's sign, so yaw can be negative, which the sine and cosine in
        ' UpdateCamera handle.
        YawValue = (YawValue + deltaX * 0.45) Mod 360
        ' Dragging down lowers the pitch by 0.35 degrees per pixel. The ±85 clamp keeps the look
        ' direction from becoming parallel to the fixed world-up vector.
        PitchValue = Math.Max(-85, Math.Min(85, PitchValue - deltaY * 0.35))
        UpdateCamera()
    End Sub

    ''' <summary>
    ''' 按滚轮步数缩放相机，并将距离限制在局部交互与全局适配范围内。
    ''' </summary>
    Public Sub Zoom(wheelSteps As Double)
        RequireActive()
        If Double.IsNaN(wheelSteps) OrElse Double.IsInfinity(wheelSteps) Then Return
        ' Limiting the step count bounds the multiplier to between 0.85^20 and 0.85^-20.
        wheelSteps = Math.Max(-20, Math.Min(20, wheelSteps))
        ' Each step scales the distance by 0.85, so positive wheel steps move closer. The lower
        ' limit is max(0.3, 0.2R) and the upper limit is max(40R+10, 10*FitDistance). With R=1,
        ' fit 5 and distance 5, one step gives 4.25, inside the range 0.3 to 50.
        DistanceValue = Math.Max(Math.Max(0.3, Radius * 0.2), Math.Min(Math.Max(Radius * 40 + 10, FitDistance * 10), DistanceValue * Math.Pow(0.85, wheelSteps)))
        UpdateCamera()
    End Sub

    Private Function CalculateFitDistance() As Double
        ' Falls back to 4:3 while the viewport has no layout size yet.
        Dim Aspect = If(Viewport.ActualWidth > 0 AndAlso Viewport.ActualHeight > 0, Viewport.ActualWidth / Viewport.ActualHeight, 4 / 3)
        Dim HalfFov = CameraValue.FieldOfView * Math.PI / 360
        ' WPF's FieldOfView is horizontal, so the vertical half-angle is atan(tan(h)/aspect), and
        ' the narrower of the two must contain the sphere. For a 45-degree field of view at 4:3,
        ' this gives about 17.26 degrees vertically, against 22.5 degrees horizontally.
        Dim NarrowHalfFov = Math.Min(HalfFov, Math.Atan(Math.Tan(HalfFov) / Aspect))
        ' A sphere of radius R fits when the distance is R/sin(halfAngle). The factor 1.08 adds
        ' margin. With R=1 and 17.26 degrees: 1/0.2967*1.08 ≈ 3.64, above the floor of 3.
        Return Math.Max(3, Radius / Math.Sin(NarrowHalfFov) * 1.08)
    End Function

    Private Sub ViewportSizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' The zoom level is kept as a ratio of the fit distance. If the user was at half the fit
        ' distance, they stay at half of the new fit distance after a resize.
        Dim FitRatio = DistanceValue / FitDistance
        FitDistance = CalculateFitDistance()
        DistanceValue = FitDistance * FitRatio
        UpdateCamera()
    End Sub

    Private Sub UpdateCamera()
        Dim CameraYaw = YawValue / 180 * Math.PI
        Dim CameraPitch = PitchValue / 180 * Math.PI
        ' Spherical offset from Center. Yaw 0 with pitch 0 gives (0,0,D), placing the camera on
        ' +Z; yaw 90 gives (D,0,0).
        Dim Offset = New Vector3D(DistanceValue * Math.Cos(CameraPitch) * Math.Sin(CameraYaw), DistanceValue * Math.Sin(CameraPitch), DistanceValue * Math.Cos(CameraPitch) * Math.Cos(CameraYaw))
        CameraValue.Position = Center + Offset
        ' The camera always looks back along the offset, so Center stays in the middle of the
        ' view.
        CameraValue.LookDirection = -Offset
        CameraValue.UpDirection = New Vector3D(0, 1, 0)
        ' The near plane scales with distance, with a 0.01 floor; the far plane reaches past the
        ' far side of the sphere, with a 100 floor.
        CameraValue.NearPlaneDistance = Math.Max(0.01, DistanceValue / 1000)
        CameraValue.FarPlaneDistance = Math.Max(100, DistanceValue + Radius * 8)
        SelectionCameraChanged()
    End Sub

    Private Sub PointerDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left Then Return
        Dragging = True
        ' Coordinates are taken relative to Input so that successive moves give pixel deltas for
        ' Rotate.
        LastPointer = e.GetPosition(Input)
        ' Capture keeps moves and the release arriving even when the pointer leaves the surface
        ' mid-drag.
        Input.CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub PointerMove(sender As Object, e As MouseEventArgs)
        If Not Dragging Then Return
        Dim Pointer = e.GetPosition(Input)
        Rotate(Pointer.X - LastPointer.X, Pointer.Y - LastPointer.Y)
        LastPointer = Pointer
        e.Handled = True
    End Sub

    Private Sub PointerUp(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton <> MouseButton.Left OrElse Not Dragging Then Return
        Dragging = False
        Input.ReleaseMouseCapture()
        e.Handled = True
    End Sub

    Private Sub CaptureLost(sender As Object, e As MouseEventArgs)
        ' Capture can be lost without a button-up event, for example when focus moves away;
        ' clearing the flag stops further moves from rotating.
        Dragging = False
    End Sub

    Private Sub Wheel(sender As Object, e As MouseWheelEventArgs)
        ' One standard wheel notch reports a Delta of 120, so this passes whole notches as steps.
        Zoom(e.Delta / 120)
        e.Handled = True
    End Sub

    Private Sub RequireActive()
        If Disposed Then Throw New ObjectDisposedException(NameOf(SchematicPreviewController))
        ' Disposal is checked before the thread, so calls after Dispose fail with
        ' ObjectDisposedException even on the UI thread.
        Viewport.Dispatcher.VerifyAccess()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call returns immediately.
        If Disposed Then Return
        Viewport.Dispatcher.VerifyAccess()
        Disposed = True
        ' Selection teardown runs first: it removes the preview handlers, releases capture and
        ' removes the highlight and the rectangle.
        DisposeSelection()
        RemoveHandler Input.MouseDown, AddressOf PointerDown
        RemoveHandler Input.MouseMove, AddressOf PointerMove
        RemoveHandler Input.MouseUp, AddressOf PointerUp
        RemoveHandler Input.LostMouseCapture, AddressOf CaptureLost
        RemoveHandler Input.MouseWheel, AddressOf Wheel
        RemoveHandler Viewport.SizeChanged, AddressOf ViewportSizeChanged
        If Dragging Then Input.ReleaseMouseCapture()
        Viewport.Children.Remove(Visual)
        Viewport.Children.Remove(Lights)
        ' The previous camera is restored only if the viewport still uses this controller's
        ' camera, so a camera installed by other code is left alone.
        If Viewport.Camera Is CameraValue Then Viewport.Camera = PreviousCamera
    End Sub


#Region "方块选择"
    ''' <summary>
    ''' Upper limit applied by SetSelection; references beyond it are dropped and a notice is set.
    ''' </summary>
    Private Const MaxSelectable As Integer = 10000
    ''' <summary>
    ''' Remembered so DisposeSelection can restore the surface's original focusability.
    ''' </summary>
    Private WasFocusable As Boolean
    Private SelectionPreview As SchematicTexturedPreviewResult
    Private SelectionValues As New HashSet(Of SchematicBlockRef)
    Private ModeValue As SchematicSelectionMode = SchematicSelectionMode.Single
    Private SelectionEnabled As Boolean = True
    Private SelectionOverlay As Canvas
    Private SelectionBox As Rectangle
    Private SelectionHighlight As ModelVisual3D
    Private SelectionDragStart As Point
    Private SelectionDragLast As Point
    ''' <summary>
    ''' Holds SchematicSelectionGestureKind values as an Integer; None means no gesture is active.
    ''' </summary>
    Private Gesture As Integer
    ''' <summary>
    ''' The button that started the gesture; only that button's release ends it.
    ''' </summary>
    Private GestureButton As MouseButton
    Private SelectionNoticeValue As String = ""

    Private Sub InitializeSelection(selectionOverlay As Canvas)
        WasFocusable = Input.Focusable
        ' Input.Focus in SelectionPointerDown only works when the element is focusable.
        Input.Focusable = True
        RemoveHandler Input.MouseDown, AddressOf PointerDown
        RemoveHandler Input.MouseMove, AddressOf PointerMove
        RemoveHandler Input.MouseUp, AddressOf PointerUp
        RemoveHandler Input.LostMouseCapture, AddressOf CaptureLost
        RemoveHandler Input.MouseWheel, AddressOf Wheel
        ' Preview events tunnel from the root down, so these handlers run before children of Input
        ' and can mark the events handled first.
        AddHandler Input.PreviewMouseDown, AddressOf SelectionPointerDown
        AddHandler Input.PreviewMouseMove, AddressOf SelectionPointerMove
        AddHandler Input.PreviewMouseUp, AddressOf SelectionPointerUp
        AddHandler Input.LostMouseCapture, AddressOf SelectionCaptureLost
        AddHandler Input.PreviewMouseWheel, AddressOf SelectionWheel
        AttachSelectionOverlay(selectionOverlay)
    End Sub

    Private Sub UpdateSelectionPreview(result As SchematicPreviewResult, preserveSelection As Boolean)
        CancelSelectionGesture()
        SelectionPreview = TryCast(result, SchematicTexturedPreviewResult)
        ' Clearing happens before SetSelection, so a non-preserving update ends with an empty
        ' selection and a fresh notice.
        If Not preserveSelection Then SelectionValues.Clear()
        ' Re-applying the current set through SetSelection drops references that the new preview
        ' did not draw and rebuilds the highlight.
        SetSelection(SelectionValues.ToList)
    End Sub

    Private Sub SelectionCameraChanged()
    End Sub

    Private Sub DisposeSelection()
        ' Resets the gesture before capture is released, so the capture-lost handler sees no
        ' gesture in progress.
        Gesture = SchematicSelectionGestureKind.None
        RemoveHandler Input.PreviewMouseDown, AddressOf SelectionPointerDown
        RemoveHandler Input.PreviewMouseMove, AddressOf SelectionPointerMove
        RemoveHandler Input.PreviewMouseUp, AddressOf SelectionPointerUp
        RemoveHandler Input.LostMouseCapture, AddressOf SelectionCaptureLost
        RemoveHandler Input.PreviewMouseWheel, AddressOf SelectionWheel
        If Input.IsMouseCaptured Then Input.ReleaseMouseCapture()
        If SelectionHighlight IsNot Nothing Then Viewport.Children.Remove(SelectionHighlight)
        If SelectionOverlay IsNot Nothing AndAlso SelectionBox IsNot Nothing Then SelectionOverlay.Children.Remove(SelectionBox)
        Input.Focusable = WasFocusable
        SelectionValues.Clear()
        SelectionPreview = Nothing
    End Sub

    ''' <summary>
    ''' 当前选择集合发生变化时触发。
    ''' </summary>
    Public Event SelectionChanged As EventHandler

    ''' <summary>
    ''' 框选矩形状态变化时触发。
    ''' </summary>
    Public Event SelectionRectangleChanged As EventHandler

    ''' <summary>
    ''' 获取或设置鼠标主按键的选择方式。
    ''' </summary>
    Public Property SelectionMode As SchematicSelectionMode
        Get
            Return ModeValue
        End Get
        Set(value As SchematicSelectionMode)
            RequireActive()
            ' Rejects out-of-range integers cast into the enum, for example a combo-box index of
            ' -1.
            If CInt(value) < 0 OrElse CInt(value) > 2 Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If
            ' A gesture in progress is ended, so a drag started in one mode is never completed
            ' under another.
            CancelSelectionGesture()
            ModeValue = value
        End Set
    End Property

    ''' <summary>
    ''' 获取或设置选择交互是否启用；禁用时相机操控仍然继续生效。
    ''' </summary>
    Public Property IsInteractionEnabled As Boolean
        Get
            Return SelectionEnabled
        End Get
        Set(value As Boolean)
            RequireActive()
            SelectionEnabled = value
            ' Only selection is disabled; right-button orbit and the wheel keep working through
            ' the selection handlers.
            If Not value Then CancelSelectionGesture()
        End Set
    End Property

    ''' <summary>
    ''' 获取当前已选择的方块引用，最多记录一万个。
    ''' </summary>
    Public ReadOnly Property SelectedBlocks As IReadOnlyList(Of SchematicBlockRef)
        Get
            ' Returns a fresh, ordered snapshot (RegionKey by ordinal comparison, then Index), so
            ' callers see a stable order that does not depend on hash-set iteration.
            Return SelectionValues.OrderBy(Function(item) item.RegionKey, StringComparer.Ordinal).ThenBy(Function(item) item.Index).ToList.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' 获取最近一次选择操作的非致命提示文本。
    ''' </summary>
    Public ReadOnly Property SelectionNotice As String
        Get
            Return SelectionNoticeValue
        End Get
    End Property

    ''' <summary>
    ''' 获取当前鼠标驱动框选手势的屏幕矩形；无拖拽时返回空值。
    ''' </summary>
    Public ReadOnly Property SelectionRectangle As Rect?
        Get
            ' The rectangle is in Viewport coordinates; Rect's two-point constructor normalises
            ' it, so dragging up or left still gives a positive width and height.
            Return If(Gesture = SchematicSelectionGestureKind.Drag, New Rect?(New Rect(SelectionDragStart, SelectionDragLast)), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' 设置用于绘制框选矩形的覆盖层；传入空值时卸载当前覆盖层。
    ''' </summary>
    Public Sub AttachSelectionOverlay(overlay As Canvas)
        RequireActive()
        ' The box is detached from any previous overlay before the overlay is replaced.
        If SelectionOverlay IsNot Nothing AndAlso SelectionBox IsNot Nothing Then SelectionOverlay.Children.Remove(SelectionBox)
        SelectionOverlay = overlay
        SelectionBox = Nothing
        If overlay Is Nothing Then Return
        ' The overlay stops taking hits, so mouse events pass through to Input underneath it;
        ' clipping keeps the box inside the overlay.
        overlay.IsHitTestVisible = False
        overlay.ClipToBounds = True
        SelectionBox = New Rectangle With {
            .Stroke = New SolidColorBrush(Color.FromRgb(53, 190, 244)),
            .Fill = New SolidColorBrush(Color.FromArgb(35, 53, 190, 244)),
            .StrokeThickness = 1.5,
            .StrokeDashArray = New DoubleCollection From {4, 2},
            .Visibility = Visibility.Collapsed,
            .IsHitTestVisible = False
        }
        overlay.Children.Add(SelectionBox)
    End Sub

    ''' <summary>
    ''' 设置当前选择集合；传入空值时清空选择。
    ''' </summary>
    Public Sub SetSelection(references As IEnumerable(Of SchematicBlockRef))
        RequireActive()
        Dim Buffer As New HashSet(Of SchematicBlockRef)
        Dim HasOutsideBlock = False
        Dim Truncated = False
        If references IsNot Nothing Then
            For Each Reference In references
                ' A reference is kept only if the current preview drew it. With no textured
                ' preview, every reference counts as outside.
                If SelectionPreview Is Nothing OrElse Not SelectionPreview.DrawnBlocks.ContainsKey(Reference) Then
                    HasOutsideBlock = True
                ElseIf Buffer.Count >= MaxSelectable AndAlso Not Buffer.Contains(Reference) Then
                    Truncated = True
                    Exit For
                Else
                    Buffer.Add(Reference)
                End If
            Next
        End If
        ' The truncation notice takes priority over the outside-block notice; with neither, the
        ' notice is reset to empty.
        SelectionNoticeValue = If(Truncated, "选择最多 " & CType(MaxSelectable, String) & " 个方块，超出部分未选择。", If(HasOutsideBlock, "部分方块不在当前已绘制范围内，未保留选择。", ""))
        ' The note about a sampled or truncated preview is appended to whatever notice was chosen
        ' above.
        If SelectionPreview IsNot Nothing AndAlso SelectionPreview.Truncated Then SelectionNoticeValue &= " 当前预览经过采样或截断，只能选择已绘制的方块。"
        SelectionValues = Buffer
        UpdateSelectionHighlight()
        ' Raised on every call, even when the set is unchanged.
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' 清空当前选择集合。
    ''' </summary>
    Public Sub ClearSelection()
        SetSelection(Nothing)
    End Sub

    ''' <summary>
    ''' 根据 Viewport 屏幕坐标拾取当前预览中的方块引用。
    ''' </summary>
    Public Function PickBlock(point As Point) As SchematicBlockRef?
        RequireActive()
        Return SchematicPickAt(Viewport, SelectionPreview, point)
    End Function

    ''' <summary>
    ''' 在 Viewport 屏幕坐标处拾取方块并应用当前或切换选择方式；非切换方式下拾取空白区域时清除选择。
    ''' </summary>
    Public Sub SelectAt(point As Point, Optional toggle As Boolean = False)
        RequireActive()
        If Not SelectionEnabled Then Return
        Dim Picked = PickBlock(point)
        If Picked.HasValue Then
            ApplySelection(New List(Of SchematicBlockRef) From {Picked.Value}, toggle)
        ElseIf Not toggle Then
            ' Clicking empty space replaces the selection with nothing; in toggle mode it leaves
            ' the selection as it is.
            ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' 选择与 Viewport 屏幕矩形相交的所有方块。
    ''' </summary>
    Public Sub SelectRectangle(rectangle As Rect, Optional toggle As Boolean = False)
        RequireActive()
        If Not SelectionEnabled Then Return
        ' The helper's result goes through ApplySelection, so the rectangle either replaces the
        ' selection or toggles it.
        ApplySelection(SchematicSelectRectangle(Viewport, SelectionPreview, rectangle), toggle)
    End Sub

    Private Sub ApplySelection(references As IEnumerable(Of SchematicBlockRef), toggle As Boolean)
        If Not toggle Then
            SetSelection(references)
            Return
        End If
        Dim Buffer As New HashSet(Of SchematicBlockRef)(SelectionValues)
        For Each Reference In references
            ' Toggling is a symmetric difference. If {A,B} is selected and {B,C} is applied, the
            ' result is {A,C}.
            If Not Buffer.Remove(Reference) Then Buffer.Add(Reference)
        Next
        ' The toggled set still passes through SetSelection, so the drawn-block filter and the
        ' limit apply to it too.
        SetSelection(Buffer)
    End Sub

    Private Sub SelectionPointerDown(sender As Object, e As MouseButtonEventArgs)
        If e.ChangedButton = MouseButton.Left OrElse e.ChangedButton = MouseButton.Right Then
            Input.Focus()
            CancelSelectionGesture()
            GestureButton = e.ChangedButton
            ' The drag start is stored in Viewport coordinates for picking and the rectangle, and
            ' LastPointer in Input coordinates for rotation deltas.
            SelectionDragStart = e.GetPosition(Viewport)
            SelectionDragLast = SelectionDragStart
            LastPointer = e.GetPosition(Input)
            ' The right button always orbits. The left button orbits only in Orbit mode; otherwise
            ' it clicks or drags, but only while selection is enabled, so a disabled left press
            ' starts no gesture.
            If e.ChangedButton = MouseButton.Right OrElse ModeValue = SchematicSelectionMode.Orbit Then
                Gesture = SchematicSelectionGestureKind.Orbit
            ElseIf SelectionEnabled Then
                Gesture = If(ModeValue = SchematicSelectionMode.Rectangle, SchematicSelectionGestureKind.Drag, SchematicSelectionGestureKind.Click)
            End If
            ' Capture is taken only when a gesture started, yet the press is still marked handled
            ' below.
            If Gesture <> SchematicSelectionGestureKind.None Then Input.CaptureMouse()
            UpdateSelectionRectangle()
            e.Handled = True
        End If
    End Sub

    Private Sub SelectionPointerMove(sender As Object, e As MouseEventArgs)
        If Gesture = SchematicSelectionGestureKind.None Then Return
        Dim Pointer = e.GetPosition(Input)
        ' Only orbit gestures rotate; click gestures just follow the pointer, so a drag in Single
        ' mode still ends as a pick at the release point.
        If Gesture = SchematicSelectionGestureKind.Orbit Then Rotate(Pointer.X - LastPointer.X, Pointer.Y - LastPointer.Y)
        LastPointer = Pointer
        SelectionDragLast = e.GetPosition(Viewport)
        If Gesture = SchematicSelectionGestureKind.Drag Then UpdateSelectionRectangle()
        e.Handled = True
    End Sub

    Private Sub SelectionPointerUp(sender As Object, e As MouseButtonEventArgs)
        If Gesture = SchematicSelectionGestureKind.None OrElse e.ChangedButton <> GestureButton Then Return
        ' The gesture kind and start point are read before CancelSelectionGesture resets them.
        ' Releasing capture there raises LostMouseCapture, which also clears the gesture.
        Dim CompletedGesture = Gesture
        Dim Pointer = e.GetPosition(Viewport)
        Dim SelectionBox = New Rect(SelectionDragStart, Pointer)
        Dim DragDistance = (Pointer - SelectionDragStart).Length
        CancelSelectionGesture()
        ' Holding Ctrl turns the click or rectangle into a toggle of the current selection.
        Dim Additive = (Keyboard.Modifiers And ModifierKeys.Control) <> 0
        If SelectionEnabled Then
            ' A drag shorter than 3 pixels is treated as a click at the release point, so small
            ' jitter does not select through a tiny rectangle.
            If CompletedGesture = SchematicSelectionGestureKind.Drag AndAlso DragDistance >= 3 Then
                SelectRectangle(SelectionBox, Additive)
            ElseIf CompletedGesture = SchematicSelectionGestureKind.Click OrElse CompletedGesture = SchematicSelectionGestureKind.Drag Then
                SelectAt(Pointer, Additive)
            End If
        End If
        e.Handled = True
    End Sub

    Private Sub SelectionCaptureLost(sender As Object, e As MouseEventArgs)
        Gesture = SchematicSelectionGestureKind.None
        ' Hides the rectangle when capture is taken away, for example by another window.
        UpdateSelectionRectangle()
    End Sub

    Private Sub CancelSelectionGesture()
        ' The gesture is cleared before the capture is released, so UpdateSelectionRectangle hides
        ' the box.
        Gesture = SchematicSelectionGestureKind.None
        If Input.IsMouseCaptured Then Input.ReleaseMouseCapture()
        UpdateSelectionRectangle()
    End Sub

    Private Sub UpdateSelectionRectangle()
        If SelectionBox IsNot Nothing Then
            If Gesture = SchematicSelectionGestureKind.Drag Then
                ' Viewport points are mapped into overlay coordinates, because the overlay canvas
                ' need not share the viewport's origin.
                Dim Start = Viewport.TranslatePoint(SelectionDragStart, SelectionOverlay)
                Dim Last = Viewport.TranslatePoint(SelectionDragLast, SelectionOverlay)
                Dim Bounds = New Rect(Start, Last)
                Canvas.SetLeft(SelectionBox, Bounds.Left)
                Canvas.SetTop(SelectionBox, Bounds.Top)
                SelectionBox.Width = Bounds.Width
                SelectionBox.Height = Bounds.Height
                SelectionBox.Visibility = Visibility.Visible
            Else
                SelectionBox.Visibility = Visibility.Collapsed
            End If
        End If
        ' Raised on every update, including when the box is hidden, so listeners can redraw from
        ' SelectionRectangle.
        RaiseEvent SelectionRectangleChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub SelectionWheel(sender As Object, e As MouseWheelEventArgs)
        Zoom(e.Delta / 120)
        e.Handled = True
    End Sub

    Private Sub UpdateSelectionHighlight()
        ' The highlight is rebuilt from scratch on every selection change rather than edited in
        ' place.
        If SelectionHighlight IsNot Nothing Then Viewport.Children.Remove(SelectionHighlight)
        SelectionHighlight = Nothing
        If SelectionPreview Is Nothing OrElse SelectionValues.Count = 0 Then Return
        Dim Mesh As New MeshGeometry3D
        ' All selected blocks share one mesh, so the highlight is a single visual however many
        ' blocks are selected.
        For Each Reference In SelectionValues
            Dim Bounds = SelectionPreview.DrawnBlocks(Reference).Bounds
            If Not Bounds.IsEmpty Then AddSelectionShell(Mesh, Bounds)
        Next
        Mesh.Freeze()
        Dim HighlightBrush As New SolidColorBrush(Color.FromArgb(54, 35, 198, 255))
        HighlightBrush.Freeze()
        Dim HighlightMaterial As New EmissiveMaterial(HighlightBrush)
        HighlightMaterial.Freeze()
        Dim Model As New GeometryModel3D(Mesh, HighlightMaterial)
        Model.Freeze()
        SelectionHighlight = New ModelVisual3D With {.Content = Model}
        ' Appended last among the viewport's children, after the preview model, which is the order
        ' WPF needs to blend a translucent surface over opaque geometry.
        Viewport.Children.Add(SelectionHighlight)
    End Sub

    Private Shared Sub AddSelectionShell(mesh As MeshGeometry3D, box As Rect3D)
        ' The shell sits slightly outside each block, so its faces do not coincide with the
        ' block's own faces.
        Const Pad = 0.004
        Dim MinX = box.X - Pad, MinY = box.Y - Pad, MinZ = box.Z - Pad
        Dim MaxX = box.X + box.SizeX + Pad, MaxY = box.Y + box.SizeY + Pad, MaxZ = box.Z + box.SizeZ + Pad
        Dim Corners = {
            New Point3D(MinX, MinY, MinZ), New Point3D(MaxX, MinY, MinZ), New Point3D(MaxX, MaxY, MinZ), New Point3D(MinX, MaxY, MinZ),
            New Point3D(MinX, MinY, MaxZ), New Point3D(MaxX, MinY, MaxZ), New Point3D(MaxX, MaxY, MaxZ), New Point3D(MinX, MaxY, MaxZ)
        }
        ' Indices are offset by the positions already in the mesh, so several boxes can share one
        ' MeshGeometry3D.
        Dim Offset = mesh.Positions.Count
        For Each Corner In Corners
            mesh.Positions.Add(Corner)
        Next
        ' Thirty-six indices make twelve triangles, two per face, wound so their normals point
        ' outward: corners 0, 4 and 7 give a -X normal on the min-X face.
        Dim Faces = {0, 4, 7, 0, 7, 3, 5, 1, 2, 5, 2, 6, 4, 0, 1, 4, 1, 5, 3, 7, 6, 3, 6, 2, 1, 0, 3, 1, 3, 2, 4, 5, 6, 4, 6, 7}
        For Each Face In Faces
            mesh.TriangleIndices.Add(Offset + Face)
        Next
    End Sub

#End Region

End Class
