Imports System.Windows.Threading

''' <summary>
''' Main window: the instance list for the chosen game folder, a frame showing one page at a time,
''' the assistant panel and a hint bar that hides itself after a delay.
''' </summary>
Public Class FormMain

    ''' <summary>
    ''' 主窗口右侧显示的页面类型。
    ''' </summary>
    Public Enum PageType
        InstanceSetup
        Download
        TaskManager
        Room
    End Enum

    ''' <summary>
    ''' 页面中的子页面。
    ''' </summary>
    Public Enum PageSubType
        [Default]
        SetupLink
        InstanceMod
        InstanceResourcePack
        InstancePreflight
        InstancePerformance
        InstanceSnapshots
        InstanceGallery
        InstanceSchematics
        DownloadMod
        DownloadPack
    End Enum

    ''' <summary>
    ''' Each page is created on its first visit and then kept, so it keeps its state when the player
    ''' switches away and back.
    ''' </summary>
    Private FrmResource As PageResource
    Private FrmTaskManager As PageTaskManager
    Private FrmRoom As PageRoom
    ''' <summary>
    ''' ShowHint restarts this timer, so the 3.5 seconds count from the latest hint.
    ''' </summary>
    Private ReadOnly HintTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(3.5)}

    Public Sub New()
        InitializeComponent()
        FrmMain = Me
        AddHandler HintTimer.Tick, Sub()
                                       HintTimer.Stop()
                                       PanHint.Visibility = Visibility.Collapsed
                                   End Sub
        ' The list is filled first, so the selection handler can set PageInstanceLeft.Instance
        ' before the instance page opens. With no instances, PageChange falls back to
        ' McInstanceSelected.
        RefreshInstances()
        PageChange(PageType.InstanceSetup)
    End Sub

    ''' <summary>
    ''' 重新读取游戏文件夹中的实例，并选中设置中保存的实例。
    ''' </summary>
    Friend Sub RefreshInstances()
        LabFolder.Text = McFolderSelected
        ' Read before the list is rebuilt, because the selection set below raises
        ' ListInstances_SelectionChanged, which writes McInstanceSelected.
        Dim Selected = McInstanceSelected
        ListInstances.ItemsSource = McInstanceListGet()
        ' 没有保存的选择时选中第一个实例。
        ListInstances.SelectedItem = If(ListInstances.Items.Cast(Of McInstance)().FirstOrDefault(Function(i) i.Name = Selected?.Name), ListInstances.Items.Cast(Of McInstance)().FirstOrDefault())
    End Sub

    Private Sub BtnFolder_Click() Handles BtnFolder.Click
        Dim Dialog As New Microsoft.Win32.OpenFolderDialog With {.Title = "选择 .minecraft 文件夹", .InitialDirectory = McFolderSelected}
        If Dialog.ShowDialog(Me) <> True Then Return
        ' The chosen folder is saved as LaunchFolderSelect, and RefreshInstances then reads
        ' McFolderSelected again.
        Setup.Set("LaunchFolderSelect", Dialog.FolderName)
        RefreshInstances()
    End Sub

    Private Sub ListInstances_SelectionChanged() Handles ListInstances.SelectionChanged
        Dim Instance = TryCast(ListInstances.SelectedItem, McInstance)
        ' 没有实例时各实例页面也随之清空。
        If Instance IsNot Nothing Then McInstanceSelected = Instance
        ' The reference check avoids refreshing when the same object is selected again.
        ' FrmInstanceLeft is Nothing until that page is first opened, and ?. then skips the
        ' refresh.
        If PageInstanceLeft.Instance IsNot Instance Then
            PageInstanceLeft.Instance = Instance
            FrmInstanceLeft?.RefreshCurrent()
        End If
    End Sub

    Private Sub BtnLaunch_Click() Handles BtnLaunch.Click
        ' The launch button toggles: while the loader is running, a click aborts it instead of
        ' starting another launch.
        If McLaunchLoader.State = LoadState.Loading Then
            McLaunchLoader.Abort()
            Hint("已取消启动。")
            Return
        End If
        Dim Instance = McInstanceSelected
        If Instance Is Nothing Then
            Hint("请先选择一个实例。", HintType.Red)
            Return
        End If
        ' The instance is captured at click time, so a later change of selection does not change
        ' which instance launches.
        McLaunchLoader.Start(Sub() McLaunchStart(Instance))
    End Sub

    Private Sub BtnAssistant_Click() Handles BtnAssistant.Click
        PanAiAssistant.Visibility = If(PanAiAssistant.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Sub

    Private Sub BtnInstance_Click() Handles BtnInstance.Click
        PageChange(PageType.InstanceSetup)
    End Sub

    Private Sub BtnDownload_Click() Handles BtnDownload.Click
        ' The target is set on the PageResource type before the page opens, so downloads go to the
        ' instance selected now.
        PageResource.TargetInstance = McInstanceSelected
        PageChange(PageType.Download, PageSubType.DownloadMod)
    End Sub

    Private Sub BtnTasks_Click() Handles BtnTasks.Click
        PageChange(PageType.TaskManager)
    End Sub

    Private Sub BtnRoom_Click() Handles BtnRoom.Click
        PageChange(PageType.Room)
    End Sub

    ''' <summary>
    ''' 切换主窗口右侧的页面。
    ''' </summary>
    Public Sub PageChange(Type As PageType, Optional SubType As PageSubType = PageSubType.Default)
        Select Case Type
            Case PageType.InstanceSetup
                ' Filled only when empty, so an instance the page already shows is kept.
                If PageInstanceLeft.Instance Is Nothing Then PageInstanceLeft.Instance = McInstanceSelected
                If FrmInstanceLeft Is Nothing Then FrmInstanceLeft = New PageInstanceLeft
                FrameMain.Content = FrmInstanceLeft
                FrmInstanceLeft.PageChange(SubType)
            Case PageType.Download
                If FrmResource Is Nothing Then FrmResource = New PageResource
                FrameMain.Content = FrmResource
                FrmResource.Open(SubType)
            Case PageType.TaskManager
                If FrmTaskManager Is Nothing Then FrmTaskManager = New PageTaskManager
                FrameMain.Content = FrmTaskManager
            Case PageType.Room
                If FrmRoom Is Nothing Then FrmRoom = New PageRoom
                FrameMain.Content = FrmRoom
        End Select
    End Sub

    ''' <summary>
    ''' 主窗口是否已隐藏。
    ''' </summary>
    Public Property Hidden As Boolean
        Get
            ' Both Hidden and Collapsed count as hidden.
            Return Visibility <> Visibility.Visible
        End Get
        Set(Value As Boolean)
            If Value Then Hide() Else Show()
        End Set
    End Property

    ''' <summary>
    ''' 显示主窗口并将其置于最前。
    ''' </summary>
    Public Sub ShowWindowToTop()
        Show()
        If WindowState = WindowState.Minimized Then WindowState = WindowState.Normal
        Activate()
        ' Setting Topmost and then clearing it brings the window above others without leaving it
        ' pinned there.
        Topmost = True
        Topmost = False
    End Sub

    Friend Sub ShowHint(Text As String, Type As HintType)
        LabHint.Text = Text
        ' Red and Green each get their own background colour, and every other HintType shares the
        ' third one.
        PanHint.Background = New SolidColorBrush(If(Type = HintType.Red, Color.FromRgb(&HD3, &H2F, &H2F),
                                                  If(Type = HintType.Green, Color.FromRgb(&H2E, &H7D, &H32), Color.FromRgb(&H19, &H76, &HD2))))
        PanHint.Visibility = Visibility.Visible
        ' Stopping first restarts the countdown, so a hint shown while another is visible still
        ' stays the full interval.
        HintTimer.Stop()
        HintTimer.Start()
    End Sub

End Class
