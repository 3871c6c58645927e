Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' 下载页：在 Modrinth 上搜索模组或整合包，点击结果打开其项目页面。
''' </summary>
Public Class PageResource
    Inherits MyPageRight

    ''' <summary>
    ''' 搜索结果要适配的实例；为 Nothing 时不限版本与加载器。
    ''' </summary>
    Public Shared Property TargetInstance As McInstance
    ''' <summary>
    ''' 打开页面时的搜索词。
    ''' </summary>
    Public Shared Property TargetName As String = ""

    ''' <summary>
    ''' One client is shared by every page and search, with a 25-second timeout per request.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(25)}
    Private ProjectType As String = "mod"
    ''' <summary>
    ''' Each search increments this, and a search whose number is no longer current drops its
    ''' outcome, so only the latest search writes the list and the status.
    ''' </summary>
    Private Generation As Integer
    Private ReadOnly TextSearch As New MyTextBox With {.Hint = "搜索", .Height = 32, .VerticalContentAlignment = VerticalAlignment.Center}
    Private ReadOnly BtnSearch As New MyButton With {.Text = "搜索", .Width = 80, .Height = 32, .Margin = New Thickness(8, 0, 0, 0), .ColorType = MyButton.ColorState.Highlight}
    Private ReadOnly LabStatus As New TextBlock With {.Opacity = 0.6, .Margin = New Thickness(0, 10, 0, 6), .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly PanResults As New StackPanel

    Shared Sub New()
        Client.DefaultRequestHeaders.UserAgent.ParseAdd("DalneRex-Launcher/3.1 (Download)")
    End Sub

    Public Sub New()
        Dim Bar As New DockPanel
        DockPanel.SetDock(BtnSearch, Dock.Right)
        Bar.Children.Add(BtnSearch)
        Bar.Children.Add(TextSearch)
        Dim Panel As New StackPanel
        Panel.Children.Add(Bar)
        Panel.Children.Add(LabStatus)
        Panel.Children.Add(PanResults)
        Content = New MyScrollViewer With {.Content = New MyCard With {.Title = "下载", .Content = Panel}}
        AddHandler BtnSearch.Click, Sub() Search()
    End Sub

    ''' <summary>
    ''' 以 TargetName 为搜索词打开某一类资源的搜索。
    ''' </summary>
    Public Sub Open(SubType As FormMain.PageSubType)
        ' Only DownloadPack searches modpacks, and every other sub-page type searches mods.
        ProjectType = If(SubType = FormMain.PageSubType.DownloadPack, "modpack", "mod")
        TextSearch.Text = If(TargetName, "")
        Search()
    End Sub

    Private Async Sub Search()
        Generation += 1
        Dim MyGeneration = Generation
        Dim TypeName = If(ProjectType = "modpack", "整合包", "模组")
        ' 控件与属性只能在界面线程读取。
        Dim Query = TextSearch.Text.Trim(), Type = ProjectType, Instance = TargetInstance
        PanResults.Children.Clear()
        LabStatus.Text = $"正在搜索{TypeName}…"
        Try
            ' The blocking request runs on a pool thread, and after Await the code continues on
            ' the UI thread, where it can touch controls.
            Dim Hits = Await Task.Run(Function() SearchModrinth(Query, Type, Instance))
            ' For example, searching twice quickly makes Generation 2, so the first search,
            ' holding 1, returns here without touching the page.
            If MyGeneration <> Generation Then Return
            LabStatus.Text = $"{TypeName}：找到 {Hits.Count} 个结果" & If(Instance Is Nothing, "", $"（适用于 {Instance.Name}）")
            For Each Hit In Hits
                Dim Url = $"https://modrinth.com/{Type}/{Hit("slug")}"
                Dim Item As New MyListItem With {.Title = CStr(Hit("title")), .Info = CStr(Hit("description")), .Height = 52, .ToolTip = Url}
                ' Each item opens its project page through the shell, and the tooltip shows the
                ' same address.
                AddHandler Item.Click, Sub() Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
                PanResults.Children.Add(Item)
            Next
        Catch ex As Exception
            ' A superseded search's error is dropped too. Otherwise a timeout, network failure or
            ' bad response shows its message.
            If MyGeneration = Generation Then LabStatus.Text = "搜索失败：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Modrinth 的项目搜索；有目标实例时只要支持其 Minecraft 版本（模组还需支持其加载器）的项目。
    ''' </summary>
    Public Shared Function SearchModrinth(Query As String, ProjectType As String, Instance As McInstance) As List(Of JObject)
        ' For example, a mod search for an instance with one loader sends
        ' [["project_type:mod"],["versions:<name>"],["categories:<loader>"]], with the loader name
        ' lower-cased.
        Dim Facets As New JArray From {New JArray("project_type:" & ProjectType)}
        If Instance IsNot Nothing Then
            ' The instance is loaded on demand because its version and loaders are read next, and
            ' this runs on Search's pool thread.
            If Not Instance.IsLoaded Then Instance.Load()
            Facets.Add(New JArray("versions:" & Instance.Version.VanillaName))
            Dim Loaders = Instance.Version.ModLoaderVersions.Keys.Select(Function(l) "categories:" & l.ToString().ToLowerInvariant()).ToArray()
            ' Loaders filter only mod searches and only when the instance has any, so modpacks
            ' filter by game version alone.
            If ProjectType = "mod" AndAlso Loaders.Any() Then Facets.Add(New JArray(Loaders))
        End If
        Dim Url = "https://api.modrinth.com/v2/search?limit=20&query=" & Uri.EscapeDataString(If(Query, "")) & "&facets=" & Uri.EscapeDataString(Facets.ToString(Newtonsoft.Json.Formatting.None))
        ' The request is waited on synchronously, but Search calls this through Task.Run, so the
        ' UI thread is not held.
        Dim Result = JObject.Parse(Client.GetStringAsync(Url).GetAwaiter().GetResult())
        Return Result("hits").OfType(Of JObject)().ToList()
    End Function

End Class
