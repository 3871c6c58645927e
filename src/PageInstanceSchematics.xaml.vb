' Implements a page for one game instance's schematic library: it lists and searches the files,
' opens one into an in-memory edit session, builds a textured 3D preview with block counts, and
' lets the user edit blocks, regions and metadata before saving a new copy. Every long step runs
' on the thread pool between BeginWork and EndWork. These share one IsWorking flag and one
' cancellation source, so only one operation runs at a time. Each async path captures Generation
' and the current document, then checks IsCurrent and reference equality before touching the UI.
' That way results are dropped after an unload or an instance switch. When the instance changes,
' unsaved edits are parked in Drafts under the old instance root and restored when that instance
' is shown again.
Imports Threading = System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MeloongCore

Public Class PageInstanceSchematics
    Inherits MyPageRight
    Implements IRefreshable

    ''' <summary>
    ''' Path of the instance whose library is shown. It is compared with the instance's PathIndie in
    ''' IsCurrent, and it is the key for Drafts.
    ''' </summary>
    Private CurrentRoot As String
    ''' <summary>
    ''' Compared by reference with PageInstanceLeft.Instance, so switching instances on the left
    ''' makes every pending result stale.
    ''' </summary>
    Private CurrentInstance As McInstance
    Private Opened As SchematicLibraryOpened
    ''' <summary>
    ''' Edit session created over Opened.Document. Edits show up through Opened.Document when the
    ''' view is rebuilt and when the copy is saved.
    ''' </summary>
    Private Editor As SchematicEditSession
    Private PreviewController As SchematicPreviewController
    ''' <summary>
    ''' Cancellation source of the single running operation. The Cancel button and unloading cancel
    ''' it, and EndWork clears it only if it is still the same source.
    ''' </summary>
    Private WorkCancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Bumped on unload and on instance switch. Async work captures it as "request" and passes it
    ''' to IsCurrent, so older work no longer matches.
    ''' </summary>
    Private Generation As Integer
    ''' <summary>
    ''' True between BeginWork and EndWork. Handlers exit early while it is set, and Refresh queues
    ''' itself through ReloadAfterWork instead.
    ''' </summary>
    Private IsWorking As Boolean
    ''' <summary>
    ''' While true, change handlers ignore text and combo updates made by code, so filling controls
    ''' does not mark the document dirty or invalidate the preview.
    ''' </summary>
    Private UpdatingControls As Boolean
    Private ReloadAfterWork As Boolean
    Private Dirty As Boolean
    Private PageIndex As Integer
    Private HasMore As Boolean
    Private Materials As New List(Of KeyValuePair(Of String, Long))
    Private ChineseNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Passed negated to SetPreview as its second argument. It is set whenever a new document or
    ''' instance is shown and cleared after the first preview is applied.
    ''' </summary>
    Private PreviewNeedsReset As Boolean = True
    ''' <summary>
    ''' False after any region, layer or content change until ShowView runs again. Block selection
    ''' editing is allowed only while it is true.
    ''' </summary>
    Private PreviewIsCurrent As Boolean
    ''' <summary>
    ''' Unsaved edit state per instance root, compared case-insensitively. LoadDocument refuses to
    ''' open a new file while two drafts exist and nothing is open.
    ''' </summary>
    Private ReadOnly Drafts As New Dictionary(Of String, EditorDraft)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Snapshot taken in Refresh when leaving a dirty instance. The metadata text is kept
    ''' separately because it is only written into the document by SaveClicked.
    ''' </summary>
    Private Class EditorDraft
        Public Source As SchematicLibraryOpened
        Public Editor As SchematicEditSession
        Public Name As String
        Public Author As String
        Public Description As String
        Public SaveName As String
    End Class

    ''' <summary>
    ''' Built off the UI thread by BuildView and applied on the UI thread by ShowView. Its lists are
    ''' replaced wholesale rather than merged.
    ''' </summary>
    Private Class ViewResult
        Public Preview As SchematicPreviewResult
        Public Materials As List(Of KeyValuePair(Of String, Long))
        Public ResourceDescription As String
        Public ResourceDetails As String
        Public ChineseNames As New Dictionary(Of String, String)(StringComparer.Ordinal)
    End Class

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The preview controller needs the named viewport controls, so it is created here before the
    ''' first Refresh lists the library.
    ''' </summary>
    Private Sub PageLoaded() Handles Me.Loaded
        EnsurePreviewController()
        Refresh()
    End Sub

    ''' <summary>
    ''' Creates the controller lazily. ClearDocument disposes it, so ShowView calls this again and
    ''' the new controller picks up the current selection mode and interaction state.
    ''' </summary>
    Private Sub EnsurePreviewController()
        If PreviewController IsNot Nothing Then Exit Sub
        PreviewController = New SchematicPreviewController(Viewport, PreviewSurface, SelectionOverlay)
        AddHandler PreviewController.SelectionChanged, AddressOf PreviewSelectionChanged
        SelectionModeChanged()
        PreviewController.IsInteractionEnabled = Not IsWorking AndAlso PreviewIsCurrent AndAlso Opened IsNot Nothing
    End Sub

    ''' <summary>
    ''' Bumping Generation makes every in-flight continuation fail its IsCurrent(request) check, and
    ''' cancelling stops the background work itself.
    ''' </summary>
    Private Sub PageUnloaded() Handles Me.Unloaded
        Generation += 1
        WorkCancellation?.Cancel()
    End Sub

    ''' <summary>
    ''' A request of -1 skips the generation test. For example, work started with Generation 3 is
    ''' rejected once an unload raises Generation to 4, even if the instance is unchanged.
    ''' </summary>
    Private Function IsCurrent(Optional request As Integer = -1) As Boolean
        Return (request = -1 OrElse request = Generation) AndAlso
            CurrentInstance IsNot Nothing AndAlso
            ReferenceEquals(CurrentInstance, PageInstanceLeft.Instance) AndAlso
            CurrentRoot = CurrentInstance.PathIndie
    End Function

    ''' <summary>
    ''' Must be paired with EndWork in a Finally block. Otherwise IsWorking stays true and every
    ''' button stays disabled.
    ''' </summary>
    Private Function BeginWork(message As String) As Threading.CancellationTokenSource
        IsWorking = True
        WorkCancellation = New Threading.CancellationTokenSource
        LabStatus.Text = message
        ProgressWork.Visibility = Visibility.Visible
        UpdateButtons()
        Return WorkCancellation
    End Function

    ''' <summary>
    ''' A newer BeginWork may already have replaced the field, so it is cleared only when it still
    ''' holds this source. A reload is then run if one was queued during the work or the instance
    ''' changed meanwhile.
    ''' </summary>
    Private Sub EndWork(cancellation As Threading.CancellationTokenSource)
        If WorkCancellation Is cancellation Then WorkCancellation = Nothing
        cancellation.Dispose()
        IsWorking = False
        ProgressWork.Visibility = Visibility.Collapsed
        UpdateButtons()
        If IsLoaded AndAlso (ReloadAfterWork OrElse Not IsCurrent()) Then
            ReloadAfterWork = False
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Exits while named controls are still unassigned, as during construction when handlers can
    ''' already fire.
    ''' </summary>
    Private Sub UpdateButtons()
        If PanSave Is Nothing Then Exit Sub
        PanLibraryActions.IsEnabled = Not IsWorking
        PanFiles.IsEnabled = Not IsWorking
        PanViewActions.IsEnabled = Not IsWorking AndAlso Opened IsNot Nothing
        PanEdit.IsEnabled = Not IsWorking AndAlso Opened IsNot Nothing
        PanSave.IsEnabled = Not IsWorking AndAlso Opened IsNot Nothing
        PanSelectionToolbar.IsEnabled = Not IsWorking AndAlso Opened IsNot Nothing
        Dim selectedCount = If(PreviewController Is Nothing, 0, PreviewController.SelectedBlocks.Count)
        ' Block editing needs an up-to-date preview, because selections refer to the blocks shown
        ' in it.
        PanBlockEdit.IsEnabled = Not IsWorking AndAlso PreviewIsCurrent AndAlso Editor IsNot Nothing AndAlso selectedCount > 0
        BtnClearSelection.IsEnabled = selectedCount > 0
        BtnUndo.IsEnabled = Not IsWorking AndAlso Editor IsNot Nothing AndAlso Editor.CanUndo
        BtnRedo.IsEnabled = Not IsWorking AndAlso Editor IsNot Nothing AndAlso Editor.CanRedo
        BtnUndo.ToolTip = If(Editor IsNot Nothing AndAlso Editor.CanUndo, Editor?.UndoLabel, "没有可撤销的方块或区域操作")
        BtnRedo.ToolTip = If(Editor IsNot Nothing AndAlso Editor.CanRedo, Editor?.RedoLabel, "没有可重做的操作")
        ' The 100 entries and 64 MiB in this text match the limits passed to SchematicEditSession
        ' in LoadDocument and Refresh.
        LabHistory.Text = If(Editor Is Nothing, "", $"编辑历史：{Editor?.HistoryCount} 笔。最多保留 100 笔 / 64 MiB；达到上限后请另存副本继续。")
        If PreviewController IsNot Nothing Then PreviewController.IsInteractionEnabled = Not IsWorking AndAlso PreviewIsCurrent AndAlso Opened IsNot Nothing
        BtnPrevious.IsEnabled = Not IsWorking AndAlso PageIndex > 0
        BtnNext.IsEnabled = Not IsWorking AndAlso HasMore
        BtnCancel.IsEnabled = IsWorking
        ' The "all regions" item carries an empty Tag, so moving needs one specific region to be
        ' chosen.
        BtnMove.IsEnabled = Not String.IsNullOrEmpty(RegionKey())
        ' Removal also needs at least two regions, so the last region can never be removed.
        BtnRemoveRegion.IsEnabled = Opened IsNot Nothing AndAlso Opened.Document.Regions.Count > 1 AndAlso
            Not String.IsNullOrEmpty(RegionKey())
    End Sub

    Private Sub MarkDirty(value As Boolean)
        Dirty = value
        LabDirty.Text = If(value, "有未另存的编辑，原文件尚未改变。", "原文件保持不变。可以另存副本后在游戏中加载。")
    End Sub

    ''' <summary>
    ''' Controls are cleared under UpdatingControls so the clears do not count as edits. The
    ''' controller is unhooked and disposed, and it is rebuilt on the next ShowView.
    ''' </summary>
    Private Sub ClearDocument()
        Opened = Nothing : Editor = Nothing : Materials.Clear()
        ChineseNames.Clear()
        UpdatingControls = True
        ComboRegion.Items.Clear() : ComboFrom.Items.Clear()
        TextName.Text = "" : TextAuthor.Text = "" : TextDescription.Text = ""
        TextSaveName.Text = "" : UpdatingControls = False
        If PreviewController IsNot Nothing Then
            RemoveHandler PreviewController.SelectionChanged, AddressOf PreviewSelectionChanged
            PreviewController.Dispose()
        End If
        PreviewController = Nothing
        PreviewNeedsReset = True : PreviewIsCurrent = False
        Viewport.Children.Clear()
        LabFile.Text = "尚未选择文件" : LabInfo.Text = "" : LabRegion.Text = ""
        LabMaterials.Text = "" : LabPreview.Text = "" : LabResources.Text = "" : LabResources.ToolTip = Nothing
        LabSelection.Text = "尚未选择方块。"
        MarkDirty(False)
    End Sub

    ''' <summary>
    ''' The message box is modal, and other code can run while it is open, such as a finishing task
    ''' or an instance switch. The answer counts only if button 1 was chosen and the work state,
    ''' generation, instance and document are all unchanged.
    ''' </summary>
    Private Function ConfirmDiscard() As Boolean
        If Not Dirty Then Return True
        Dim request = Generation, oldInstance = CurrentInstance, document = Opened
        Dim answer = MyMsgBox("本页有尚未另存的编辑，是否丢弃并继续？原文件不会改变。", "未保存的投影编辑",
                              "丢弃编辑", "取消", "", False, True, False, Nothing, Nothing, Nothing)
        Return answer = 1 AndAlso Not IsWorking AndAlso IsCurrent(request) AndAlso
            ReferenceEquals(CurrentInstance, oldInstance) AndAlso ReferenceEquals(Opened, document)
    End Function

    ''' <summary>
    ''' Each list item's Tag holds its SchematicLibraryEntry, set when Refresh builds the list.
    ''' </summary>
    Private Sub FileClicked(sender As Object, e As MouseButtonEventArgs)
        If IsWorking OrElse Not IsCurrent() OrElse Not ConfirmDiscard() Then Exit Sub
        Dim entry = CType(CType(sender, MyListItem).Tag, SchematicLibraryEntry)
        LoadDocument(entry.RelativePath)
    End Sub

    ''' <summary>
    ''' Fills metadata and move fields under UpdatingControls. The suggested save name inserts
    ''' "-edited" before the extension, so "house.litematic" becomes "house-edited.litematic".
    ''' </summary>
    Private Sub ShowDocument()
        UpdatingControls = True
        TextName.Text = Opened.Document.Name : TextAuthor.Text = Opened.Document.Author
        TextDescription.Text = Opened.Document.Description
        TextSaveName.Text = IO.Path.GetFileNameWithoutExtension(Opened.Entry.Name) & "-edited" & IO.Path.GetExtension(Opened.Entry.Name)
        TextTo.Text = "" : TextMoveX.Text = "0" : TextMoveY.Text = "0" : TextMoveZ.Text = "0"
        TextSelectionTo.Text = "" : TextSelectionX.Text = "0" : TextSelectionY.Text = "0" : TextSelectionZ.Text = "0"
        CheckLayer.Checked = False : TextLayer.Text = "0"
        FillRegions() : UpdatingControls = False
        LabFile.Text = Opened.Entry.RelativePath
        LabInfo.Text = $"{Opened.Document.Format} · 格式版本 {Opened.Document.FormatVersion} · 游戏数据版本 {Opened.Document.DataVersion} · {Opened.Document.Regions.Count} 个区域"
        MarkDirty(False)
        ' Called with UpdatingControls already false, so the region label is filled and the
        ' preview is marked stale.
        UpdateRegionLabel()
    End Sub

    ''' <summary>
    ''' Saves and restores the caller's UpdatingControls value, so a call from ShowView does not
    ''' switch the handlers back on early. Index 0 is "all regions" with an empty key. After undo or
    ''' redo, preferredKey re-selects the earlier region if it still exists.
    ''' </summary>
    Private Sub FillRegions(Optional preferredKey As String = Nothing)
        Dim updating = UpdatingControls
        UpdatingControls = True
        ComboRegion.Items.Clear()
        ComboRegion.Items.Add(New ComboBoxItem With {.Content = "全部区域", .Tag = ""})
        For Each region In Opened.Document.Regions
            ComboRegion.Items.Add(New ComboBoxItem With {.Content = region.Name, .Tag = region.Key})
        Next
        ComboRegion.SelectedIndex = 0
        If Not String.IsNullOrEmpty(preferredKey) Then
            For Each item As ComboBoxItem In ComboRegion.Items
                If CStr(item.Tag) = preferredKey Then
                    ComboRegion.SelectedItem = item
                    Exit For
                End If
            Next
        End If
        UpdatingControls = updating
    End Sub

    ''' <summary>
    ''' Gives an empty string for "all regions" and Nothing when no item is selected. Callers treat
    ''' both as "no specific region".
    ''' </summary>
    Private Function RegionKey() As String
        Return TryCast(TryCast(ComboRegion?.SelectedItem, ComboBoxItem)?.Tag, String)
    End Function

    ''' <summary>
    ''' The block counts belonged to the previous region or layer, so they are cleared here and the
    ''' user must update the preview again.
    ''' </summary>
    Private Sub UpdateRegionLabel() Handles ComboRegion.SelectionChanged
        If UpdatingControls OrElse Opened Is Nothing Then Exit Sub
        InvalidateSelectionPreview()
        Dim key = RegionKey(), region = Opened.Document.Regions.FirstOrDefault(Function(r) r.Key = key)
        LabRegion.Text = If(region Is Nothing, "当前显示范围：全部区域。选择区域后点击更新预览。",
                            $"尺寸 {region.Width} × {region.Height} × {region.Length} · 原点 ({region.OffsetX}, {region.OffsetY}, {region.OffsetZ}) · 本地 Y 0–{region.Height - 1}")
        Materials.Clear() : LabMaterials.Text = "点击更新预览，读取当前区域的方块统计。"
        ComboFrom.Items.Clear() : LabPreview.Text = "区域或层数改变后，点击「更新预览」同步画面和统计。"
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Gives Nothing when single-layer mode is off. Bad input throws ArgumentException, which the
    ''' callers' general catch reports. The layer only has to fit one region in scope: with all
    ''' regions of heights 5 and 10, layer 7 passes.
    ''' </summary>
    Private Function ReadLayer() As Integer?
        If Not CheckLayer.Checked Then Return Nothing
        Dim layer As Integer
        If Not Integer.TryParse(TextLayer.Text, layer) OrElse layer < 0 Then Throw New ArgumentException("单层 Y 必须是从 0 开始的整数。")
        Dim key = RegionKey()
        If Not Opened.Document.Regions.Where(Function(value) String.IsNullOrEmpty(key) OrElse value.Key = key).
            Any(Function(value) layer < value.Height) Then Throw New ArgumentException("所选 Y 超出了当前区域的高度。")
        Return layer
    End Function

    ''' <summary>
    ''' Runs on the thread pool and touches no controls. Blocks holds palette indices, which are
    ''' counted per region and then summed by state string across regions. The three air states are
    ''' left out of the totals.
    ''' </summary>
    Private Shared Function BuildView(document As SchematicDocument, key As String, layer As Integer?,
                                      instance As McInstance, token As Threading.CancellationToken) As ViewResult
        Dim counts As New Dictionary(Of String, Long)(StringComparer.Ordinal)
        For Each region In document.Regions.Where(Function(r) String.IsNullOrEmpty(key) OrElse r.Key = key)
            Dim stateCounts(region.Palette.Count - 1) As Long
            For i = 0 To region.Blocks.Length - 1
                ' Checks for cancellation once every 8192 blocks, when the low 13 bits of the
                ' index are zero.
                If (i And &H1FFF) = 0 Then token.ThrowIfCancellationRequested()
                stateCounts(region.Blocks(i)) += 1
            Next
            For i = 0 To stateCounts.Length - 1
                If stateCounts(i) = 0 Then Continue For
                Dim state = region.Palette(i)
                If state = "minecraft:air" OrElse state = "minecraft:cave_air" OrElse state = "minecraft:void_air" Then Continue For
                If Not counts.ContainsKey(state) Then counts(state) = 0
                counts(state) += stateCounts(i)
            Next
        Next
        ' Sorts by count, highest first, with ties broken by ordinal key. For example, glass 80,
        ' stone 50 and dirt 50 become glass, dirt, stone.
        Dim result As New ViewResult With {.Materials = counts.OrderByDescending(Function(p) p.Value).ThenBy(Function(p) p.Key, StringComparer.Ordinal).ToList()}
        Try
            ' Any failure apart from cancellation while loading resources or building the textured
            ' preview falls back to an empty model with a warning, so the document can still be
            ' edited and saved.
            Using resources = SchematicResourcesForInstance(instance, token)
                result.ResourceDescription = If(resources.SourceDescriptions.Count = 0, "没有可用的本地资源", resources.SourceDescriptions(0))
                If resources.SourceDescriptions.Count > 1 Then result.ResourceDescription &= $" · 另有 {resources.SourceDescriptions.Count - 1} 个资源来源（悬停查看）"
                result.ResourceDetails = String.Join(vbCrLf, resources.SourceDescriptions)
                result.Preview = SchematicBuildTexturedPreview(document, key, layer, resources, token)
                ' Missing localized names are not fatal. Only a warning is added, and raw block
                ' IDs are shown instead.
                Try
                    result.ChineseNames = SchematicLoadChineseNames(instance, resources, counts.Keys, token)
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    result.Preview.Warnings.Add($"中文名称暂不可用：{ex.Message}。仍显示原始方块 ID。")
                End Try
                result.Preview.Warnings.AddRange(resources.Warnings)
            End Using
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ' Frozen because it is created on a worker thread, and only frozen Freezables can be
            ' used from the UI thread.
            Dim model As New Media3D.Model3DGroup : model.Freeze()
            result.Preview = New SchematicPreviewResult With {.Model = model}
            result.Preview.Warnings.Add($"材质预览暂不可用：{ex.Message}。投影文件仍可编辑和另存；请检查本实例游戏文件后更新预览。")
            result.ResourceDescription = "未能读取预览资源"
        End Try
        Return result
    End Function

    ''' <summary>
    ''' All inputs are read on the UI thread before Task.Run, and ReadLayer can throw here before
    ''' any work starts. The result is dropped if the page moved on meanwhile.
    ''' </summary>
    Private Async Function RefreshViewAsync(cancellation As Threading.CancellationTokenSource, request As Integer) As Task
        Dim document = Opened.Document, key = RegionKey(), layer = ReadLayer(), instance = CurrentInstance
        Dim result = Await Task.Run(Function() BuildView(document, key, layer, instance, cancellation.Token))
        If IsCurrent(request) Then ShowView(result)
    End Function

    ''' <summary>
    ''' Marks the preview current, which re-enables selection. The label lists only the first 100
    ''' materials and the replace-source combo only the first 4096. Warnings from the document and
    ''' the preview are merged and de-duplicated.
    ''' </summary>
    Private Sub ShowView(result As ViewResult)
        EnsurePreviewController()
        PreviewIsCurrent = True
        PreviewController.SetPreview(result.Preview, Not PreviewNeedsReset)
        PreviewNeedsReset = False
        LabResources.Text = "资源：" & result.ResourceDescription : LabResources.ToolTip = result.ResourceDetails
        Materials = result.Materials : ChineseNames = result.ChineseNames
        LabMaterials.Text = If(Materials.Count = 0, "所选区域没有非空气方块。",
                               String.Join(vbCrLf, Materials.Take(100).Select(Function(p) $"{p.Value:N0} × {DisplayState(p.Key)}"))) &
            If(Materials.Count > 100, vbCrLf & "仅显示前 100 种，复制统计可获得完整列表。", "")
        ComboFrom.Items.Clear()
        For Each material In Materials.Take(4096)
            ComboFrom.Items.Add(material.Key)
        Next
        If ComboFrom.Items.Count > 0 Then ComboFrom.SelectedIndex = 0
        Dim preview = $"预览 {result.Preview.RenderedBlocks:N0} 个方块 / {result.Preview.Faces:N0} 个模型面。"
        Dim texturedResult = TryCast(result.Preview, SchematicTexturedPreviewResult)
        If texturedResult IsNot Nothing Then preview &= $" 已加载 {texturedResult.TexturesUsed:N0} 张材质。"
        LabPreview.Text = preview & vbCrLf & String.Join(vbCrLf, Opened.Document.Warnings.Concat(result.Preview.Warnings).Distinct())
        SelectionChanged()
    End Sub

    ''' <summary>
    ''' Appends the localized name in full-width brackets when BuildView found one; otherwise the
    ''' raw state ID is shown alone.
    ''' </summary>
    Private Function DisplayState(state As String) As String
        Dim name As String = Nothing : Return state & If(ChineseNames.TryGetValue(state, name), $"（{name}）", "")
    End Function

    Private Sub SelectionModeChanged() Handles ComboSelectionMode.SelectionChanged
        If PreviewController Is Nothing Then Exit Sub
        ' SelectedIndex is -1 when nothing is chosen, which is clamped to the first mode.
        PreviewController.SelectionMode = CType(Math.Max(0, ComboSelectionMode.SelectedIndex), SchematicSelectionMode)
    End Sub

    Private Sub PreviewSelectionChanged(sender As Object, e As EventArgs)
        SelectionChanged()
    End Sub

    ''' <summary>
    ''' Updates the selection text. A single block also shows its local coordinates and block state,
    ''' and the controller's notice is appended if it has one.
    ''' </summary>
    Private Sub SelectionChanged()
        If LabSelection Is Nothing Then Exit Sub
        Dim selected As IReadOnlyList(Of SchematicBlockRef) = If(PreviewController?.SelectedBlocks, New List(Of SchematicBlockRef))
        If selected.Count = 0 Then
            LabSelection.Text = If(PreviewIsCurrent, "尚未选择方块。左键点选或切换框选模式。", "请更新预览后再选择方块。")
        ElseIf selected.Count = 1 AndAlso Opened IsNot Nothing Then
            Dim selectedRef = selected(0), selectedRegion = Opened.Document.Regions.FirstOrDefault(Function(r) r.Key = selectedRef.RegionKey)
            If selectedRegion IsNot Nothing AndAlso selectedRef.Index >= 0 AndAlso selectedRef.Index < selectedRegion.Blocks.Length Then
                ' Blocks are stored x-fastest, then z, then y. With Width 4 and Length 3, index 17
                ' gives x=1, z=4 mod 3=1, y=17\12=1.
                Dim x = selectedRef.Index Mod selectedRegion.Width
                Dim z = (selectedRef.Index \ selectedRegion.Width) Mod selectedRegion.Length
                Dim y = selectedRef.Index \ (selectedRegion.Width * selectedRegion.Length)
                LabSelection.Text = $"已选 1 个方块 · {selectedRegion.Name} · 本地 ({x}, {y}, {z}) · {DisplayState(selectedRegion.Palette(selectedRegion.Blocks(selectedRef.Index)))}"
            End If
        Else
            LabSelection.Text = $"已选 {selected.Count:N0} 个方块。删除、移动、替换只作用于这些高亮方块。"
        End If
        If Not String.IsNullOrWhiteSpace(PreviewController?.SelectionNotice) Then LabSelection.Text &= vbCrLf & PreviewController.SelectionNotice
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Any change to the region, layer or content makes the shown selection invalid, so it is
    ''' cleared and block editing stays disabled until the next preview.
    ''' </summary>
    Private Sub InvalidateSelectionPreview()
        PreviewIsCurrent = False
        PreviewController?.ClearSelection()
        SelectionChanged()
    End Sub

    Private Sub ViewFilterChanged() Handles CheckLayer.Change, TextLayer.TextChanged
        If UpdatingControls OrElse Opened Is Nothing Then Exit Sub
        InvalidateSelectionPreview()
    End Sub

    Private Sub ClearSelectionClicked() Handles BtnClearSelection.Click
        PreviewController?.ClearSelection()
    End Sub

    ''' <summary>
    ''' Text boxes are skipped so Ctrl+Z there still undoes text. Ctrl+Shift+Z and Ctrl+Y both redo,
    ''' and Delete removes blocks only while the preview surface has keyboard focus.
    ''' </summary>
    Private Sub EditorKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        If IsWorking OrElse TypeOf Keyboard.FocusedElement Is Primitives.TextBoxBase Then Exit Sub
        If Keyboard.Modifiers.HasFlag(ModifierKeys.Control) Then
            If e.Key = Key.Z Then
                If Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then RedoClicked() Else UndoClicked()
                e.Handled = True
            ElseIf e.Key = Key.Y Then
                RedoClicked() : e.Handled = True
            End If
        ElseIf e.Key = Key.Delete AndAlso PreviewSurface.IsKeyboardFocusWithin Then
            DeleteSelectionClicked() : e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Walks up from the event source. If PreviewSurface is an ancestor, the wheel zooms the
    ''' preview instead of scrolling the page, at one step per 120 delta units (a standard notch).
    ''' </summary>
    Private Sub PreviewWheel(sender As Object, e As MouseWheelEventArgs) Handles Me.PreviewMouseWheel
        Dim current = TryCast(e.OriginalSource, DependencyObject), parent As DependencyObject
        Do While current IsNot Nothing
            If current Is PreviewSurface Then
                PreviewController?.Zoom(e.Delta / 120.0) : e.Handled = True : Exit Sub
            End If
            ' VisualTreeHelper.GetParent only accepts visuals, so other elements, such as text
            ' content, are walked through the logical tree.
            parent = If(TypeOf current Is Media.Visual OrElse TypeOf current Is Media3D.Visual3D,
                        VisualTreeHelper.GetParent(current), LogicalTreeHelper.GetParent(current))
            current = parent
        Loop
    End Sub

    Private Sub ReportFailure(action As String, ex As Exception)
        LabStatus.Text = action & "失败：" & ex.Message
        Logger.Warn(ex, action & "失败", LogBehavior.ToastIfDebug)
    End Sub

    ''' <summary>
    ''' Metadata edits stay in the text boxes. SaveClicked writes them into the document.
    ''' </summary>
    Private Sub MetadataChanged() Handles TextName.TextChanged, TextAuthor.TextChanged, TextDescription.TextChanged
        If UpdatingControls OrElse Opened Is Nothing Then Exit Sub
        MarkDirty(True)
    End Sub

    Private Sub SearchClicked() Handles BtnSearch.Click
        PageIndex = 0 : Refresh()
    End Sub

    Private Sub PreviousClicked() Handles BtnPrevious.Click
        If IsWorking OrElse PageIndex = 0 Then Exit Sub
        PageIndex -= 1 : Refresh()
    End Sub

    Private Sub NextClicked() Handles BtnNext.Click
        If IsWorking OrElse Not HasMore Then Exit Sub
        PageIndex += 1 : Refresh()
    End Sub

    ''' <summary>
    ''' Re-reads the file from disk, which replaces the edit session and its history after the
    ''' discard check.
    ''' </summary>
    Private Sub ReloadClicked() Handles BtnReload.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() OrElse Not ConfirmDiscard() Then Exit Sub
        LoadDocument(Opened.Entry.RelativePath)
    End Sub

    Private Sub CancelClicked() Handles BtnCancel.Click
        WorkCancellation?.Cancel()
    End Sub

    Private Sub ResetViewClicked() Handles BtnResetView.Click
        PreviewController?.ResetView()
    End Sub

    ''' <summary>
    ''' Copies the full list, not just the first 100 shown, with counts printed without thousands
    ''' separators.
    ''' </summary>
    Private Sub CopyMaterialsClicked() Handles BtnCopyMaterials.Click
        ClipboardSet(String.Join(vbCrLf, Materials.Select(Function(p) $"{p.Value} × {DisplayState(p.Key)}")), False)
    End Sub

    Private Sub FolderClicked() Handles BtnFolder.Click
        If Not IsCurrent() Then Exit Sub
        Try
            Dim path = SchematicLibraryDirectory(CurrentRoot)
            If IO.Directory.Exists(path) Then OpenExplorer(path) Else LabStatus.Text = "此实例还没有 schematics 文件夹，导入首个投影后会自动创建。"
        Catch ex As Exception
            ReportFailure("打开文件夹", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Public, so it can be called from outside. With two drafts already parked and nothing open,
    ''' opening another file is refused, which keeps Drafts to a bounded size.
    ''' </summary>
    Public Async Sub LoadDocument(relativePath As String)
        If IsWorking OrElse Not IsCurrent() Then Exit Sub
        If Opened Is Nothing AndAlso Drafts.Count >= 2 Then
            LabStatus.Text = "已有两个实例保留了未保存草稿。请先返回这些实例，另存副本或重新载入原文件后，再打开新的投影。"
            Exit Sub
        End If
        Dim root = CurrentRoot, request = Generation, instance = CurrentInstance, cancellation = BeginWork("正在读取投影并构建预览…")
        Try
            ' Reading and the first view build share one Task.Run and one cancellation. Nothing is
            ' shown unless both succeed.
            Dim pair = Await Task.Run(Function()
                                          Dim document = SchematicLibraryRead(root, relativePath, cancellation.Token)
                                          Return Tuple.Create(document, BuildView(document.Document, Nothing, Nothing,
                                                                                  instance, cancellation.Token))
                                      End Function)
            If Not IsCurrent(request) Then Exit Sub
            ' 67108864 is 64 × 1024 × 1024, the 64 MiB history cap, with up to 100 history
            ' entries. Any old selection is cleared before the new document is shown.
            Opened = pair.Item1 : Editor = New SchematicEditSession(Opened.Document, 67108864L, 100) : PreviewNeedsReset = True : PreviewController?.ClearSelection() : ShowDocument()
            ShowView(pair.Item2) : LabStatus.Text = "已打开：" & Opened.Entry.RelativePath
        Catch ex As OperationCanceledException
            LabStatus.Text = "读取已取消。"
        Catch ex As Exception
            ReportFailure("打开投影", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Sub

    ''' <summary>
    ''' Also called at the end of Refresh to rebuild the view of an open document.
    ''' </summary>
    Private Async Sub PreviewClicked() Handles BtnPreview.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() Then Exit Sub
        Dim request = Generation, cancellation = BeginWork("正在更新预览…")
        Try
            Await RefreshViewAsync(cancellation, request)
            If IsCurrent(request) Then LabStatus.Text = "预览和方块统计已更新。"
        Catch ex As OperationCanceledException
            LabStatus.Text = "预览已取消。"
        Catch ex As Exception
            ReportFailure("更新预览", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Sub

    ''' <summary>
    ''' The source, target and region are captured before the work starts. The edit runs on the
    ''' session captured here, even if the page switches documents meanwhile.
    ''' </summary>
    Private Async Sub ReplaceClicked() Handles BtnReplace.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() Then Exit Sub
        Dim document = Opened.Document, openedDocument = Opened, key = RegionKey(), source = ComboFrom.Text.Trim(), target = TextTo.Text.Trim(), request = Generation, cancellation = BeginWork("正在检查并替换匹配方块…")
        Try
            Dim session = Editor
            Dim count = Await Task.Run(Function() session.ReplaceAll(key, source, target, cancellation.Token))
            ' In a single-line If, both statements after Then depend on the condition. The page is
            ' marked dirty only if the edited document is still the one shown and something was
            ' replaced.
            If ReferenceEquals(Opened, openedDocument) AndAlso count > 0 Then MarkDirty(True) : InvalidateSelectionPreview()
            If Not IsCurrent(request) Then Exit Sub
            LabStatus.Text = $"已替换 {count:N0} 个方块，原文件未改变。"
            Await RefreshViewAsync(cancellation, request)
        Catch ex As OperationCanceledException
            LabStatus.Text = "操作已取消。已经完成的编辑仍保留在本页，可更新预览或重新载入。"
        Catch ex As Exception
            ReportFailure("替换或更新预览", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Sub

    ''' <summary>
    ''' All three offsets must parse as integers. A zero offset still runs MoveRegion but does not
    ''' mark the page dirty.
    ''' </summary>
    Private Async Sub MoveClicked() Handles BtnMove.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() Then Exit Sub
        Dim offsetX = 0, offsetY = 0, offsetZ = 0
        If Not Integer.TryParse(TextMoveX.Text, offsetX) OrElse
           Not Integer.TryParse(TextMoveY.Text, offsetY) OrElse
           Not Integer.TryParse(TextMoveZ.Text, offsetZ) Then
            LabStatus.Text = "平移坐标必须是整数。" : Exit Sub
        End If
        Dim openedDocument = Opened, key = RegionKey(), request = Generation, cancellation = BeginWork("正在平移区域并更新预览…")
        Try
            Dim session = Editor
            Await Task.Run(Sub() session.MoveRegion(key, offsetX, offsetY, offsetZ, cancellation.Token))
            If ReferenceEquals(Opened, openedDocument) AndAlso (offsetX <> 0 OrElse offsetY <> 0 OrElse offsetZ <> 0) Then MarkDirty(True) : InvalidateSelectionPreview()
            If Not IsCurrent(request) Then Exit Sub
            UpdateRegionLabel()
            Await RefreshViewAsync(cancellation, request)
            LabStatus.Text = "区域已平移，原文件未改变。"
        Catch ex As OperationCanceledException
            LabStatus.Text = "预览已取消，已经完成的区域平移仍保留在本页。"
        Catch ex As Exception
            ReportFailure("移动区域", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Sub

    ''' <summary>
    ''' After the modal confirmation, the state, generation, document and selected region key are
    ''' all checked again. Then the edit runs.
    ''' </summary>
    Private Async Sub RemoveRegionClicked() Handles BtnRemoveRegion.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() OrElse String.IsNullOrEmpty(RegionKey()) Then Exit Sub
        Dim request = Generation, document = Opened, key = RegionKey()
        If MyMsgBox("将从编辑副本中移除选中区域及其中的实体等数据。原文件保持不变。",
                    "移除区域", "移除", "取消", "", True, True, False, Nothing, Nothing, Nothing) <> 1 OrElse
           IsWorking OrElse Not IsCurrent(request) OrElse Not ReferenceEquals(Opened, document) OrElse
           key <> RegionKey() Then Exit Sub
        Dim cancellation = BeginWork("正在移除区域并更新预览…")
        Try
            Dim session = Editor
            Await Task.Run(Sub() session.RemoveRegion(key, cancellation.Token))
            If ReferenceEquals(Opened, document) Then MarkDirty(True) : InvalidateSelectionPreview()
            If Not IsCurrent(request) Then Exit Sub
            ' Rebuilt without a preferred key, so the combo returns to "all regions" because the
            ' removed key no longer exists.
            FillRegions() : UpdateRegionLabel()
            Await RefreshViewAsync(cancellation, request)
            LabStatus.Text = "区域已从编辑副本移除，原文件未改变。"
        Catch ex As OperationCanceledException
            LabStatus.Text = "预览已取消，已经完成的区域移除仍保留在本页。"
        Catch ex As Exception
            ReportFailure("移除区域", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Sub

    Private Async Sub DeleteSelectionClicked() Handles BtnDeleteSelection.Click
        Await EditSelectionAsync("删除")
    End Sub

    Private Async Sub ReplaceSelectionClicked() Handles BtnReplaceSelection.Click
        Await EditSelectionAsync("替换")
    End Sub

    Private Async Sub MoveSelectionClicked() Handles BtnMoveSelection.Click
        Await EditSelectionAsync("移动")
    End Sub

    ''' <summary>
    ''' The action string chooses the operation. The selection is copied before the work starts. The
    ''' tuple holds the affected count and the selection to restore: none after delete, the same
    ''' blocks after replace, and MoveSelection's returned blocks after a move, whose count is taken
    ''' as the selection size.
    ''' </summary>
    Private Async Function EditSelectionAsync(action As String) As Task
        If IsWorking OrElse Not PreviewIsCurrent OrElse Editor Is Nothing OrElse Not IsCurrent() OrElse PreviewController Is Nothing Then Exit Function
        Dim selected = PreviewController.SelectedBlocks.ToList()
        If selected.Count = 0 Then Exit Function
        Dim moveX = 0, moveY = 0, moveZ = 0
        If action = "移动" AndAlso (Not Integer.TryParse(TextSelectionX.Text, moveX) OrElse
                                    Not Integer.TryParse(TextSelectionY.Text, moveY) OrElse
                                    Not Integer.TryParse(TextSelectionZ.Text, moveZ)) Then
            LabStatus.Text = "移动坐标必须是整数。" : Exit Function
        End If
        ' A move of (0, 0, 0) is rejected before any work is started.
        If action = "移动" AndAlso moveX = 0 AndAlso moveY = 0 AndAlso moveZ = 0 Then
            LabStatus.Text = "请输入至少一个非零的移动量。" : Exit Function
        End If
        Dim replacement = TextSelectionTo.Text.Trim(), openedDocument = Opened,
            session = Editor, request = Generation, cancellation = BeginWork("正在" & action & "选中方块…")
        Try
            Dim result = Await Task.Run(Function() As Tuple(Of Integer, List(Of SchematicBlockRef))
                                            If action = "删除" Then Return Tuple.Create(session.DeleteSelection(selected, cancellation.Token), New List(Of SchematicBlockRef))
                                            If action = "替换" Then Return Tuple.Create(session.ReplaceSelection(selected, replacement, cancellation.Token), selected)
                                            Return Tuple.Create(selected.Count, session.MoveSelection(selected, moveX, moveY, moveZ, cancellation.Token))
                                        End Function)
            If ReferenceEquals(Opened, openedDocument) AndAlso result.Item1 > 0 Then MarkDirty(True) : InvalidateSelectionPreview()
            If Not IsCurrent(request) Then Exit Function
            Await RefreshViewAsync(cancellation, request)
            If Not IsCurrent(request) Then Exit Function
            ' The selection was cleared by InvalidateSelectionPreview, so it is restored only
            ' after the refreshed preview is shown.
            PreviewController.SetSelection(result.Item2)
            LabStatus.Text = $"已{action} {result.Item1:N0} 个选中方块，可撤销。原文件未改变。"
        Catch ex As OperationCanceledException
            LabStatus.Text = "操作或预览已取消。已完成的编辑仍可撤销；更新预览后可继续选择。"
        Catch ex As Exception
            ReportFailure(action & "选中方块", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Function

    Private Async Sub UndoClicked() Handles BtnUndo.Click
        Await ApplyHistoryAsync(False)
    End Sub

    Private Async Sub RedoClicked() Handles BtnRedo.Click
        Await ApplyHistoryAsync(True)
    End Sub

    ''' <summary>
    ''' The action label is captured before running, because undo or redo changes which label the
    ''' session reports. Any completed step marks the page dirty.
    ''' </summary>
    Private Async Function ApplyHistoryAsync(redo As Boolean) As Task
        If IsWorking OrElse Editor Is Nothing OrElse Not IsCurrent() OrElse If(redo, Not Editor.CanRedo, Not Editor.CanUndo) Then Exit Function
        Dim openedDocument = Opened, session = Editor, request = Generation, selectedKey = RegionKey(),
            actionName = If(redo, session.RedoLabel, session.UndoLabel), verb = If(redo, "重做", "撤销"),
            cancellation = BeginWork("正在" & verb & actionName & "…")
        Try
            Await Task.Run(Sub()
                               If redo Then session.Redo(cancellation.Token) Else session.Undo(cancellation.Token)
                           End Sub)
            If ReferenceEquals(Opened, openedDocument) Then MarkDirty(True) : InvalidateSelectionPreview()
            If Not IsCurrent(request) Then Exit Function
            ' History can include region operations, so the region list is rebuilt, keeping the
            ' previously chosen region when it still exists.
            FillRegions(selectedKey) : UpdateRegionLabel()
            Await RefreshViewAsync(cancellation, request)
            If IsCurrent(request) Then LabStatus.Text = "已" & verb & actionName & "。原文件未改变。"
        Catch ex As OperationCanceledException
            LabStatus.Text = verb & "或预览已取消；更新预览后可继续选择。"
        Catch ex As Exception
            ReportFailure(verb, ex)
        Finally
            EndWork(cancellation)
        End Try
    End Function

    ''' <summary>
    ''' The metadata text is written into the document before the background save, together with the
    ''' SHA-256 of the opened file. After success the saved copy is opened, but only after EndWork,
    ''' since LoadDocument exits while IsWorking is set.
    ''' </summary>
    Private Async Sub SaveClicked() Handles BtnSaveCopy.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() Then Exit Sub
        Dim root = CurrentRoot, request = Generation, openedDocument = Opened, saveName = TextSaveName.Text.Trim()
        openedDocument.Document.Name = TextName.Text : openedDocument.Document.Author = TextAuthor.Text
        openedDocument.Document.Description = TextDescription.Text
        Dim cancellation = BeginWork("正在校验并另存编辑副本…"), entry As SchematicLibraryEntry = Nothing
        Try
            entry = Await Task.Run(Function() SchematicLibrarySaveCopy(root, openedDocument.Document,
                                                                       openedDocument.Entry.RelativePath,
                                                                       openedDocument.Sha256, saveName, cancellation.Token))
            If Not IsCurrent(request) Then Exit Sub
            MarkDirty(False) : LabStatus.Text = "已另存：" & entry.RelativePath & "。原件保持不变。"
            Hint("投影副本已保存：" & entry.Name, HintType.Green, True)
        Catch ex As OperationCanceledException
            LabStatus.Text = "另存已取消，原文件未改变。"
        Catch ex As Exception
            ReportFailure("另存副本", ex)
        Finally
            EndWork(cancellation)
        End Try
        If entry IsNot Nothing AndAlso IsCurrent(request) AndAlso Not IsWorking Then LoadDocument(entry.RelativePath)
    End Sub

    ''' <summary>
    ''' The file dialog is modal, so the work state, generation and root are checked again after it
    ''' closes. On completion the list is refreshed so the imported file appears.
    ''' </summary>
    Private Async Sub ImportClicked() Handles BtnImport.Click
        If IsWorking OrElse Not IsCurrent() Then Exit Sub
        Dim request = Generation, root = CurrentRoot,
            path = Dialogs.SelectFile("选择投影文件", False, Nothing,
                                      New (String(), String)() {(New String() {"litematic", "schem"}, "投影文件")}).FirstOrDefault()
        If String.IsNullOrEmpty(path) OrElse IsWorking OrElse Not IsCurrent(request) OrElse CurrentRoot <> root Then Exit Sub
        Dim cancellation = BeginWork("正在验证并导入投影文件…")
        Try
            Dim entry = Await Task.Run(Function() SchematicLibraryImport(root, path, Nothing, cancellation.Token))
            If IsCurrent(request) Then LabStatus.Text = "已导入：" & entry.RelativePath
        Catch ex As OperationCanceledException
            LabStatus.Text = "导入已取消。"
        Catch ex As Exception
            ReportFailure("导入投影", ex)
        Finally
            EndWork(cancellation)
        End Try
        If IsCurrent(request) AndAlso Not IsWorking Then Refresh()
    End Sub

    ''' <summary>
    ''' Exports the original library file, checked against its SHA-256, not the edited document.
    ''' Edits reach disk only through SaveClicked.
    ''' </summary>
    Private Async Sub ExportClicked() Handles BtnExport.Click
        If IsWorking OrElse Opened Is Nothing OrElse Not IsCurrent() Then Exit Sub
        Dim request = Generation, root = CurrentRoot, document = Opened,
            extension = IO.Path.GetExtension(document.Entry.Name).TrimStart("."c),
            path = Dialogs.SaveFile("导出原投影（选择新文件名）", document.Entry.Name, Nothing,
                                    New (String, String)() {(extension, "投影文件")})
        If String.IsNullOrEmpty(path) OrElse IsWorking OrElse Not IsCurrent(request) OrElse Not ReferenceEquals(Opened, document) Then Exit Sub
        Dim cancellation = BeginWork("正在校验并导出原投影…")
        Try
            Await Task.Run(Function() SchematicLibraryExport(root, document.Entry.RelativePath, path,
                                                             document.Sha256, cancellation.Token))
            If IsCurrent(request) Then LabStatus.Text = "原投影已导出。若需要包含编辑，请使用另存编辑副本。"
        Catch ex As OperationCanceledException
            LabStatus.Text = "导出已取消。"
        Catch ex As Exception
            ReportFailure("导出原文件", ex)
        Finally
            EndWork(cancellation)
        End Try
    End Sub

    ''' <summary>
    ''' A call during work is only queued, and EndWork reruns it. On an instance switch, a dirty
    ''' document is parked under the old root. The page is then reset for the new instance,
    ''' restoring that instance's draft if there is one.
    ''' </summary>
    Public Async Sub Refresh() Implements IRefreshable.Refresh
        Dim current = PageInstanceLeft.Instance
        If IsWorking Then
            ReloadAfterWork = True : Exit Sub
        ElseIf current Is Nothing Then
            Exit Sub
        ElseIf Not ReferenceEquals(CurrentInstance, current) OrElse CurrentRoot <> current.PathIndie Then
            If Dirty AndAlso Opened IsNot Nothing Then
                Drafts(CurrentRoot) = New EditorDraft With {.Source = Opened, .Editor = Editor, .Name = TextName.Text,
                                                            .Author = TextAuthor.Text, .Description = TextDescription.Text,
                                                            .SaveName = TextSaveName.Text}
            End If
            CurrentInstance = current : CurrentRoot = current.PathIndie : Generation += 1 : PageIndex = 0 : TextSearch.Text = "" : ClearDocument()
            Dim draft As EditorDraft = Nothing
            If Drafts.TryGetValue(CurrentRoot, draft) Then
                ' A draft without an editor gets a fresh session with the same limits as
                ' LoadDocument. The restored metadata is applied under UpdatingControls and then
                ' marked dirty.
                Drafts.Remove(CurrentRoot) : Opened = draft.Source : Editor = If(draft.Editor, New SchematicEditSession(Opened.Document, 67108864L, 100)) : ShowDocument()
                UpdatingControls = True
                TextName.Text = draft.Name : TextAuthor.Text = draft.Author : TextDescription.Text = draft.Description : TextSaveName.Text = draft.SaveName
                UpdatingControls = False : MarkDirty(True)
            End If
        End If
        ' Paging is offset-based. For example, with a page size of 50, PageIndex 2 asks for items
        ' from offset 100.
        Dim request As Integer = Generation, root = CurrentRoot, search = TextSearch.Text, offset = PageIndex * SchematicLibraryPageSize
        LabInstance.Text = current.Name : LabInstance.ToolTip = root
        Dim cancellation = BeginWork("正在读取投影文件库…")
        Try
            Dim libraryPage = Await Task.Run(Function() SchematicLibraryList(root, search, offset, SchematicLibraryPageSize, cancellation.Token))
            If Not IsCurrent(request) Then Exit Sub
            PanFiles.Children.Clear() : HasMore = libraryPage.HasMore
            For Each entry In libraryPage.Items
                Dim item As New MyListItem With {.Title = entry.Name, .Info = $"{entry.RelativePath} · {entry.Size / 1024:0.#} KiB",
                                                 .Tag = entry, .Height = 54, .Type = MyListItem.CheckType.Clickable,
                                                 .IsScaleAnimationEnabled = False}
                AddHandler item.Click, AddressOf FileClicked
                PanFiles.Children.Add(item)
            Next
            If libraryPage.Items.Count = 0 Then PanFiles.Children.Add(New TextBlock With {
                                                                      .Text = "没有匹配的投影文件。点击「导入文件」，或将投影放入本实例的 schematics 文件夹。",
                                                                      .TextWrapping = TextWrapping.Wrap, .Opacity = 0.65,
                                                                      .Margin = New Thickness(0, 12, 0, 0)})
            LabPage.Text = "第 " & CStr(PageIndex + 1) & " 页"
            LabStatus.Text = String.Format("找到 {0} 个文件。", libraryPage.TotalCount) & If(libraryPage.IsTruncated, "文件较多，当前列表已达到扫描上限。", "") &
                If(libraryPage.SkippedCount > 0, $" 跳过 {libraryPage.SkippedCount} 个无法安全访问的项目。", "")
        Catch ex As OperationCanceledException
            LabStatus.Text = "读取已取消。"
        Catch ex As Exception
            ReportFailure("读取文件库", ex)
        Finally
            EndWork(cancellation)
        End Try
        ' After listing, an open document gets its preview and counts rebuilt, including a draft
        ' just restored for this instance.
        If Not IsWorking AndAlso IsCurrent(request) AndAlso Opened IsNot Nothing Then PreviewClicked()
    End Sub
End Class
