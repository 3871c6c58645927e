''' <summary>
''' 实例页面：左侧为子页面菜单，右侧显示所选子页面。
''' </summary>
Public Class PageInstanceLeft

    ''' <summary>
    ''' 实例页面正在显示的实例。
    ''' </summary>
    Public Shared Property Instance As McInstance

    ''' <summary>
    ''' GetPage creates sub-pages on first use and keeps them here, so switching back reuses the
    ''' same page together with its state.
    ''' </summary>
    Private ReadOnly Pages As New Dictionary(Of FormMain.PageSubType, Page)
    Private ReadOnly MenuItems As New Dictionary(Of FormMain.PageSubType, MyListItem)

    Public Sub New()
        InitializeComponent()
        ' The order of this list is the menu order. Each item is a RadioBox, so checking one
        ' unchecks the rest in PanMenu.
        For Each Entry In {(FormMain.PageSubType.InstancePreflight, "实例体检"), (FormMain.PageSubType.SetupLink, "实例设置"),
                           (FormMain.PageSubType.InstanceMod, "模组"), (FormMain.PageSubType.InstanceResourcePack, "资源包"),
                           (FormMain.PageSubType.InstancePerformance, "性能"), (FormMain.PageSubType.InstanceSnapshots, "快照"),
                           (FormMain.PageSubType.InstanceGallery, "截图"), (FormMain.PageSubType.InstanceSchematics, "投影")}
            Dim SubType = Entry.Item1
            Dim Item As New MyListItem With {.Title = Entry.Item2, .Height = 36, .Type = MyListItem.CheckType.RadioBox}
            ' The handler runs for clicks and also when PageChange checks the item. The identity
            ' test skips PageChange when the frame already shows that page.
            AddHandler Item.Check, Sub() If FrameRight.Content IsNot GetPage(SubType) Then PageChange(SubType)
            MenuItems(SubType) = Item
            PanMenu.Children.Add(Item)
        Next
    End Sub

    Private Function GetPage(SubType As FormMain.PageSubType) As Page
        Dim Result As Page = Nothing
        If Pages.TryGetValue(SubType, Result) Then Return Result
        Select Case SubType
            Case FormMain.PageSubType.SetupLink : Result = New PageInstanceSetup
            Case FormMain.PageSubType.InstanceMod
                ' The mod page is also assigned to FrmInstanceMod, which holds the same instance
                ' as this cache.
                FrmInstanceMod = New PageInstanceMod
                Result = FrmInstanceMod
            Case FormMain.PageSubType.InstanceResourcePack : Result = New PageInstanceFileList("resourcepacks", "资源包")
            Case FormMain.PageSubType.InstancePerformance : Result = New PageInstancePerformance
            Case FormMain.PageSubType.InstanceSnapshots : Result = New PageInstanceSnapshots
            Case FormMain.PageSubType.InstanceGallery : Result = New PageInstanceGallery
            Case FormMain.PageSubType.InstanceSchematics : Result = New PageInstanceSchematics
            ' Any other type, InstancePreflight included, gets the preflight page.
            Case Else : Result = New PageInstancePreflight
        End Select
        Pages(SubType) = Result
        Return Result
    End Function

    ''' <summary>
    ''' 切换到实例的某个子页面。
    ''' </summary>
    Public Sub PageChange(SubType As FormMain.PageSubType)
        If SubType = FormMain.PageSubType.Default Then
            ' Default keeps whichever page is already shown and opens the preflight page only when
            ' the frame is empty.
            If FrameRight.Content IsNot Nothing Then Return
            SubType = FormMain.PageSubType.InstancePreflight
        End If
        Dim Target = GetPage(SubType)
        If FrameRight.Content Is Target Then
            ' Asking for the page already shown refreshes it instead of setting the frame again.
            RefreshCurrent()
        Else
            FrameRight.Content = Target
        End If
        ' Checking the menu item keeps the menu in step when the change comes from code, and it
        ' unchecks the other items.
        MenuItems(SubType).Checked = True
    End Sub

    ''' <summary>
    ''' 实例改变后，刷新正在显示的子页面。
    ''' </summary>
    Public Sub RefreshCurrent()
        ' An empty frame, or a page without IRefreshable, is skipped.
        TryCast(FrameRight.Content, IRefreshable)?.Refresh()
    End Sub

End Class
