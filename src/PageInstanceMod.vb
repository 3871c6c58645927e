Imports System.IO

''' <summary>
''' 列出实例游戏文件夹下某个文件夹中的文件，如模组与资源包。
''' </summary>
Public Class PageInstanceFileList
    Inherits MyPageRight
    Implements IRefreshable

    Private ReadOnly FolderName As String
    Private ReadOnly Card As New MyCard
    Private ReadOnly PanFiles As New StackPanel

    Public Sub New(FolderName As String, Title As String)
        Me.FolderName = FolderName
        Card.Title = Title
        Card.Content = PanFiles
        Content = New MyScrollViewer With {.Content = Card}
        ' Refreshing on every Loaded event re-reads the folder each time the page enters the
        ' visual tree.
        AddHandler Loaded, Sub() Refresh()
    End Sub

    Public Sub Refresh() Implements IRefreshable.Refresh
        ' The list is cleared first, so with no instance selected the page stays empty.
        PanFiles.Children.Clear()
        If PageInstanceLeft.Instance Is Nothing Then Return
        Dim Folder = Path.Combine(PageInstanceLeft.Instance.PathIndie, FolderName)
        ' A missing folder counts as empty rather than as an error. Files and subfolders are
        ' listed together, sorted by name ignoring case.
        Dim Files = If(Directory.Exists(Folder), New DirectoryInfo(Folder).GetFileSystemInfos().OrderBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToList(), New List(Of FileSystemInfo))
        PanFiles.Children.Add(New TextBlock With {.Text = $"{Folder}：共 {Files.Count} 项", .Opacity = 0.6, .Margin = New Thickness(0, 0, 0, 6)})
        For Each Item In Files
            ' Sizes are shown in KiB with at most one decimal, for example 1536 bytes gives 1.5
            ' KiB and 2048 bytes gives 2. Folders show a label instead of a size.
            PanFiles.Children.Add(New MyListItem With {
                .Title = Item.Name, .Height = 42, .IsScaleAnimationEnabled = False,
                .Info = If(TypeOf Item Is FileInfo, $"{CType(Item, FileInfo).Length / 1024:0.#} KiB · ", "文件夹 · ") & Item.LastWriteTime.ToString("yyyy-MM-dd HH:mm")})
        Next
    End Sub
End Class

''' <summary>
''' 实例的模组列表。
''' </summary>
Public Class PageInstanceMod
    Inherits PageInstanceFileList

    Public Sub New()
        MyBase.New("mods", "模组")
    End Sub

    ''' <summary>
    ''' 重新读取模组列表。
    ''' </summary>
    Public Sub ReloadModList(Optional ForceReload As Boolean = False)
        Refresh()
    End Sub
End Class
