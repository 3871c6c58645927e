' Shows one page at a time of the screenshots for the instance selected in PageInstanceLeft, with
' time and favorites filters, a large preview, and actions to favorite, copy, open the original
' file or open the folder. LoadPage reads the filter controls on the UI thread and runs ReadPage
' on the thread pool to fetch one page and its thumbnails from ModScreenshotGallery. It then
' builds a tile for each item through AddTile. Clicking a tile calls SelectImage, which loads a
' larger preview in the background. Two counters, Generation for page loads and PreviewGeneration
' for previews, plus a comparison of the instance root, let a finished task drop its result when a
' newer request or an instance switch happened after it started. UpdateButtons recomputes the
' action and paging buttons from the shared flags and is called after they change.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports MeloongCore

''' <summary>
''' Implements IRefreshable so outside code can ask for a reload; a refresh keeps the current page
''' and filters unless the selected instance changed.
''' </summary>
Public Class PageInstanceGallery
    Inherits MyPageRight
    Implements IRefreshable

    ''' <summary>
    ''' One item of a loaded page with its thumbnail; when the thumbnail could not be read, Image
    ''' stays Nothing and Failed is set, so the tile shows a placeholder and a hint in its tooltip.
    ''' </summary>
    Private Class ThumbnailEntry
        Public Item As ScreenshotGalleryItem
        Public Image As BitmapSource
        Public Failed As Boolean
    End Class

    ''' <summary>
    ''' Carries a background read back to the UI thread; PageIndex can differ from the requested
    ''' index after ReadPage clamps it.
    ''' </summary>
    Private Class LoadResult
        Public Page As ScreenshotGalleryPage
        Public PageIndex As Integer
        Public Thumbnails As New List(Of ThumbnailEntry)
    End Class

    ''' <summary>
    ''' Root of the instance whose screenshots are shown, as normalized by InstanceRoot; when it
    ''' differs from the current root, LoadPage resets the filters, the page and the selection.
    ''' </summary>
    Private CurrentRoot As String = ""
    Private PageIndex As Integer
    Private TotalCount As Integer
    ''' <summary>
    ''' Incremented by every load and on unload; a load applies its result only while its captured
    ''' copy still equals this value.
    ''' </summary>
    Private Generation As Integer
    ''' <summary>
    ''' Plays the same role as Generation for the preview, and ClearSelection bumps it too, so a
    ''' pending preview or copy for an old selection is ignored.
    ''' </summary>
    Private PreviewGeneration As Integer
    Private LoadCancellation As CancellationTokenSource
    Private PreviewCancellation As CancellationTokenSource
    Private SelectedItem As ScreenshotGalleryItem
    Private IsLoading As Boolean
    Private IsActionWorking As Boolean
    ''' <summary>
    ''' Raised while LoadPage resets the filter controls, so their change handlers do not start a
    ''' second load.
    ''' </summary>
    Private UpdatingControls As Boolean
    ''' <summary>
    ''' Maps a file name to its tile so SelectImage can restyle the selected border; it is emptied
    ''' together with the panel on every load.
    ''' </summary>
    Private ReadOnly Tiles As New Dictionary(Of String, Border)(StringComparer.OrdinalIgnoreCase)

    Private Sub PageLoaded() Handles Me.Loaded
        Refresh()
    End Sub

    Private Sub PageUnloaded() Handles Me.Unloaded
        ' Invalidating both counters and cancelling the pending work makes results that arrive
        ' after the page leaves view get discarded.
        Generation += 1
        PreviewGeneration += 1
        LoadCancellation?.Cancel()
        PreviewCancellation?.Cancel()
    End Sub

    Public Sub Refresh() Implements IRefreshable.Refresh
        LoadPage(False)
    End Sub

    Private Function InstanceRoot() As String
        ' Trailing separators are trimmed so two spellings of the same folder compare equal in the
        ' case-insensitive root checks; an empty string means no instance is selected, and
        ' LoadPage then does nothing.
        Return If(PageInstanceLeft.Instance Is Nothing, "", Path.GetFullPath(PageInstanceLeft.Instance.PathIndie).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
    End Function

    Private Async Sub LoadPage(resetPage As Boolean)
        Dim root = InstanceRoot()
        If root = "" Then Return

        Dim resetForInstance = Not String.Equals(root, CurrentRoot, StringComparison.OrdinalIgnoreCase)
        If resetForInstance Then
            ' UpdatingControls stays set around the two resets so FilterChanged and
            ' FavoritesFilterChanged do not re-enter LoadPage.
            UpdatingControls = True
            ComboTime.SelectedIndex = 0
            CheckFavoritesOnly.Checked = False
            UpdatingControls = False
            ClearSelection()
        End If
        If resetPage OrElse resetForInstance Then PageIndex = 0
        CurrentRoot = root
        LabInstance.Text = PageInstanceLeft.Instance.Name

        ' Bumping the counter and cancelling the previous token makes any earlier load that is
        ' still running stop its work or discard its result.
        Generation += 1
        Dim loadGeneration = Generation
        LoadCancellation?.Cancel()
        Dim cancellation As New CancellationTokenSource
        LoadCancellation = cancellation

        ' Index 1 maps to 7 days and index 2 to 30 days; any other index passes 0, which the
        ' empty-state text treats as no time limit.
        Dim days As Integer = If(ComboTime.SelectedIndex = 1, 7, If(ComboTime.SelectedIndex = 2, 30, 0))
        Dim favoritesOnly = CheckFavoritesOnly.Checked
        Dim requestedPage = PageIndex
        ' The file name is kept so the selection can be restored if the same file appears on the
        ' reloaded page.
        Dim selectedName = SelectedItem?.FileName
        IsLoading = True
        ProgressLoad.Visibility = Visibility.Visible
        LabStatus.Text = "正在读取截图和缩略图…"
        LabWarning.Visibility = Visibility.Collapsed
        LabEmpty.Visibility = Visibility.Collapsed
        ' Tiles are removed before the await so stale thumbnails disappear at once, while the
        ' spinner shows.
        PanImages.Children.Clear()
        Tiles.Clear()
        UpdateButtons()

        Try
            Dim result = Await Task.Run(Function() ReadPage(root, days, favoritesOnly, requestedPage, cancellation.Token), cancellation.Token)
            ' Besides a newer load replacing this one, the result is also dropped when the
            ' selected instance changed during the read.
            If loadGeneration <> Generation OrElse Not String.Equals(root, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then Return

            PageIndex = result.PageIndex
            TotalCount = result.Page.TotalCount
            For Each entry In result.Thumbnails
                AddTile(entry)
            Next

            Dim failedCount = result.Thumbnails.Where(Function(item) item.Failed).Count
            LabStatus.Text = $"共 {TotalCount} 张截图 · 按文件时间从新到旧排列" & If(failedCount > 0, $" · 本页 {failedCount} 张暂时无法预览", "")
            If Not String.IsNullOrEmpty(result.Page.Warning) Then
                LabWarning.Text = result.Page.Warning
                LabWarning.Visibility = Visibility.Visible
            End If
            LabEmpty.Text = If(favoritesOnly, "这个筛选范围内还没有收藏。选择一张截图，点击加入收藏。", If(days > 0, "这个时间范围内没有截图，试试全部时间。", "还没有截图。进入游戏后按 F2，留下你的世界。"))
            LabEmpty.Visibility = If(TotalCount = 0, Visibility.Visible, Visibility.Collapsed)
            ' The selection survives only if its file is on the new page; otherwise, for example
            ' after a deletion or a filter change, the preview is cleared.
            Dim selected = result.Page.Items.FirstOrDefault(Function(item) item.FileName = selectedName)
            If selected IsNot Nothing Then
                SelectImage(selected)
            Else
                ClearSelection()
            End If
            GalleryScroll.ScrollToHome()
        Catch ex As OperationCanceledException
            ' The cancelled message is shown only if this load is still the current one.
            If loadGeneration = Generation Then LabStatus.Text = "读取已取消。"
        Catch ex As Exception
            If loadGeneration = Generation Then
                TotalCount = 0
                LabStatus.Text = "无法读取截图相册：" & ex.Message
                LabEmpty.Text = "请检查截图文件夹后刷新。"
                LabEmpty.Visibility = Visibility.Visible
                ClearSelection()
            End If
            Logger.Warn(ex, "读取截图相册失败", LogBehavior.ToastIfDebug)
        Finally
            ' Only the current load clears the loading state, so an older load that finishes late
            ' cannot hide the spinner of the load that replaced it.
            If loadGeneration = Generation Then
                IsLoading = False
                ProgressLoad.Visibility = Visibility.Collapsed
                UpdateButtons()
            End If
            ' A newer load may already own LoadCancellation, so the field is cleared only if it
            ' still holds this source; the source is disposed in every case.
            If LoadCancellation Is cancellation Then LoadCancellation = Nothing
            cancellation.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the thread pool and touches no controls. It asks for the slice starting at index *
    ''' GalleryPageSize; if that start lies past the end, it reads again from the last valid page.
    ''' For example, with a page size of 20 and 45 screenshots, index 5 starts at 100, which is 45
    ''' or more, so index becomes (45 - 1) \ 20 = 2 and the read restarts at 40.
    ''' </summary>
    Private Shared Function ReadPage(root As String, days As Integer, favoritesOnly As Boolean, index As Integer, token As CancellationToken) As LoadResult
        Dim page = ModScreenshotGallery.GalleryList(root, days, favoritesOnly, index * GalleryPageSize, GalleryPageSize, token)
        If page.TotalCount > 0 AndAlso index * GalleryPageSize >= page.TotalCount Then
            index = (page.TotalCount - 1) \ GalleryPageSize
            page = ModScreenshotGallery.GalleryList(root, days, favoritesOnly, index * GalleryPageSize, GalleryPageSize, token)
        End If
        If page.TotalCount = 0 Then index = 0
        Dim result As New LoadResult With {.Page = page, .PageIndex = index}
        For Each item In page.Items
            ' Checked once per item so a cancelled load stops between thumbnails.
            token.ThrowIfCancellationRequested()
            Dim entry As New ThumbnailEntry With {.Item = item}
            ' A failing thumbnail only marks its own entry as Failed, while a cancellation is
            ' rethrown so the whole load ends.
            Try
                entry.Image = ModScreenshotGallery.GalleryLoadImage(root, item.FileName, 224, token)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                entry.Failed = True
            End Try
            result.Thumbnails.Add(entry)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds one fixed-size tile: a 99-pixel top row with the thumbnail or a placeholder, a star
    ''' overlay in that same row for favorites, and the trimmed file name below. Colors are bound by
    ''' resource reference, so they follow later resource changes.
    ''' </summary>
    Private Sub AddTile(entry As ThumbnailEntry)
        Dim tile As New Border With {
                .Width = 148,
                .Height = 140,
                .Margin = New Thickness(4),
                .CornerRadius = New CornerRadius(8),
                .BorderThickness = New Thickness(1),
                .Padding = New Thickness(4),
                .Cursor = Cursors.Hand,
                .Focusable = True,
                .Tag = entry.Item
        }
        tile.SetResourceReference(Border.BackgroundProperty, "RcBackground")
        tile.SetResourceReference(Border.BorderBrushProperty, "RcBorder")
        AutomationProperties.SetName(tile, entry.Item.FileName)
        tile.ToolTip = entry.Item.FileName & If(entry.Failed, vbCrLf & "暂时无法预览，可尝试打开原图。", "")

        Dim layout As New Grid
        layout.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(99)})
        layout.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        If entry.Image IsNot Nothing Then
            layout.Children.Add(New System.Windows.Controls.Image With {.Source = entry.Image, .Stretch = Media.Stretch.Uniform, .Margin = New Thickness(2)})
        Else
            layout.Children.Add(New TextBlock With {.Text = "无法预览", .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center, .Opacity = 0.55})
        End If
        If entry.Item.IsFavorite Then
            layout.Children.Add(New TextBlock With {.Text = "★", .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Top, .Margin = New Thickness(3), .FontSize = 18, .Foreground = New Media.SolidColorBrush(Media.Color.FromRgb(241, 198, 102))})
        End If
        Dim nameText As New TextBlock With {.Text = entry.Item.FileName, .TextTrimming = TextTrimming.CharacterEllipsis, .FontSize = 11, .Margin = New Thickness(5, 5, 5, 0), .VerticalAlignment = VerticalAlignment.Center}
        Grid.SetRow(nameText, 1)
        layout.Children.Add(nameText)
        tile.Child = layout
        ' A click focuses the tile so the keyboard works afterward, and Enter or Space then
        ' selects it the same way.
        AddHandler tile.MouseLeftButtonUp, Sub(sender, e)
                                               tile.Focus()
                                               SelectImage(entry.Item)
                                               e.Handled = True
                                           End Sub
        AddHandler tile.KeyDown, Sub(sender, e)
                                     If e.Key = Key.Enter OrElse e.Key = Key.Space Then
                                         SelectImage(entry.Item)
                                         e.Handled = True
                                     End If
                                 End Sub
        ' Uses assignment rather than Add, so a repeated name replaces the earlier entry instead
        ' of throwing.
        Tiles(entry.Item.FileName) = tile
        PanImages.Children.Add(tile)
    End Sub

    Private Sub ClearSelection()
        SelectedItem = Nothing
        ' Bumping the counter and cancelling the token stop a preview or copy started for the old
        ' selection from landing later.
        PreviewGeneration += 1
        PreviewCancellation?.Cancel()
        ImagePreview.Source = Nothing
        LabPreviewPlaceholder.Text = "选择一张截图"
        LabPreviewPlaceholder.Visibility = Visibility.Visible
        LabSelectedName.Text = "支持 PNG、JPG 和 BMP"
        LabSelectedDetails.Text = ""
        UpdateButtons()
    End Sub

    Private Sub UpdateButtons()
        ' Returns while the named controls are not yet assigned, so calls that come before the
        ' page content exists do nothing.
        If BtnCopy Is Nothing Then Return
        Dim actionEnabled = SelectedItem IsNot Nothing AndAlso Not IsLoading AndAlso Not IsActionWorking
        BtnFavorite.IsEnabled = actionEnabled
        BtnCopy.IsEnabled = actionEnabled
        BtnOriginal.IsEnabled = actionEnabled
        BtnFavorite.Text = If(SelectedItem IsNot Nothing AndAlso SelectedItem.IsFavorite, "取消收藏", "加入收藏")
        BtnPrevious.IsEnabled = Not IsLoading AndAlso PageIndex > 0
        ' Next is enabled while the items before the following page are fewer than TotalCount.
        BtnNext.IsEnabled = Not IsLoading AndAlso (PageIndex + 1) * GalleryPageSize < TotalCount
        ' The page count is a ceiling division by 60; for example, 61 screenshots give (61 + 59) \
        ' 60 = 2 pages.
        LabPage.Text = If(TotalCount = 0, "0 / 0", $"{PageIndex + 1} / {(TotalCount + 59) \ 60}")
    End Sub

    Private Sub FilterChanged(sender As Object, e As SelectionChangedEventArgs) Handles ComboTime.SelectionChanged
        ' A filter change reloads from page 0; events raised before Loaded, or during LoadPage's
        ' own reset, are ignored.
        If IsLoaded AndAlso Not UpdatingControls Then LoadPage(True)
    End Sub

    Private Sub FavoritesFilterChanged(sender As Object, user As Boolean) Handles CheckFavoritesOnly.Change
        If IsLoaded AndAlso Not UpdatingControls Then LoadPage(True)
    End Sub

    Private Sub RefreshClicked() Handles BtnRefresh.Click
        LoadPage(False)
    End Sub

    Private Sub PreviousClicked() Handles BtnPrevious.Click
        ' Repeats the button's enable rule. LoadPage(False) keeps the new index, and ReadPage
        ' clamps it if the count shrank in the meantime.
        If IsLoading OrElse PageIndex = 0 Then Return
        PageIndex -= 1
        LoadPage(False)
    End Sub

    Private Sub NextClicked() Handles BtnNext.Click
        If IsLoading OrElse (PageIndex + 1) * GalleryPageSize >= TotalCount Then Return
        PageIndex += 1
        LoadPage(False)
    End Sub

    Private Sub OriginalClicked() Handles BtnOriginal.Click
        ' Skipped when the selection belongs to a root that is no longer the selected instance.
        ' With UseShellExecute, the file opens in the app associated with its type.
        If SelectedItem Is Nothing OrElse Not String.Equals(CurrentRoot, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then Return
        Try
            Dim imagePath = ModScreenshotGallery.GalleryGetImagePath(CurrentRoot, SelectedItem.FileName)
            Process.Start(New ProcessStartInfo(imagePath) With {.UseShellExecute = True})
        Catch ex As Exception
            Hint("无法打开原图：" & ex.Message, HintType.Red, True)
        End Try
    End Sub

    Private Sub FolderClicked() Handles BtnFolder.Click
        Try
            ' Uses the live instance root instead of CurrentRoot; a missing folder gives an
            ' informational hint instead of an error.
            Dim target = ModScreenshotGallery.GalleryScreenshotDirectory(InstanceRoot())
            If Not Directory.Exists(target) Then
                Hint("这个实例还没有截图文件夹。进入游戏后按 F2 即可创建截图。", HintType.Blue, True)
                Return
            End If
            OpenExplorer(target)
        Catch ex As Exception
            Hint("无法打开截图文件夹：" & ex.Message, HintType.Red, True)
        End Try
    End Sub

    ''' <summary>
    ''' For example, 1536 bytes gives 1.5 KiB and 3,670,016 bytes gives 3.5 MiB.
    ''' </summary>
    Private Shared Function FormatSize(bytes As Long) As String
        If bytes >= 1024 * 1024 Then Return (bytes / (1024 * 1024)).ToString("0.##") & " MiB"
        Return (bytes / 1024).ToString("0.#") & " KiB"
    End Function

    ''' <summary>
    ''' Highlights the tile and fills in the name, local modified time and size at once, then loads
    ''' a 1600-size image in the background. The captured root and counter let the image be applied
    ''' only if it is still the selection and the instance has not changed.
    ''' </summary>
    Private Async Sub SelectImage(item As ScreenshotGalleryItem)
        If item Is Nothing Then Return
        SelectedItem = item
        Dim root = CurrentRoot
        PreviewGeneration += 1
        Dim currentPreview = PreviewGeneration
        PreviewCancellation?.Cancel()
        Dim cancellation As New CancellationTokenSource
        PreviewCancellation = cancellation

        For Each tile In Tiles
            tile.Value.BorderThickness = New Thickness(If(tile.Key = item.FileName, 2, 1))
            tile.Value.SetResourceReference(Border.BorderBrushProperty, If(tile.Key = item.FileName, "RcAccent", "RcBorder"))
        Next
        ImagePreview.Source = Nothing
        LabPreviewPlaceholder.Text = "正在读取预览…"
        LabPreviewPlaceholder.Visibility = Visibility.Visible
        LabSelectedName.Text = item.FileName
        LabSelectedDetails.Text = item.ModifiedUtc.ToLocalTime().ToString("yyyy-MM-dd HH:mm") & " · " & FormatSize(item.Length)
        UpdateButtons()
        Try
            Dim image = Await Task.Run(Function() ModScreenshotGallery.GalleryLoadImage(root, item.FileName, 1600, cancellation.Token), cancellation.Token)
            If currentPreview = PreviewGeneration AndAlso String.Equals(root, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then
                ImagePreview.Source = image
                LabPreviewPlaceholder.Visibility = Visibility.Collapsed
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If currentPreview = PreviewGeneration Then
                LabPreviewPlaceholder.Text = "暂时无法预览这张图片。" & vbCrLf & "可以尝试打开原图。"
                LabPreviewPlaceholder.Visibility = Visibility.Visible
            End If
        Finally
            If PreviewCancellation Is cancellation Then PreviewCancellation = Nothing
            cancellation.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Toggles based on the IsFavorite value at click time, then reloads the current page so the
    ''' star, and under the favorites filter the list itself, reflect the change; LoadPage restores
    ''' the selection by name.
    ''' </summary>
    Private Async Sub FavoriteClicked() Handles BtnFavorite.Click
        If SelectedItem Is Nothing OrElse IsActionWorking OrElse Not String.Equals(CurrentRoot, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then Return
        Dim root = CurrentRoot
        Dim selected = SelectedItem
        IsActionWorking = True
        UpdateButtons()
        Try
            Await Task.Run(Sub() ModScreenshotGallery.GallerySetFavorite(root, selected.FileName, Not selected.IsFavorite))
            If String.Equals(root, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then LoadPage(False)
        Catch ex As Exception
            Hint("收藏未能保存：" & ex.Message, HintType.Red, True)
        Finally
            IsActionWorking = False
            UpdateButtons()
        End Try
    End Sub

    Private Async Sub CopyClicked() Handles BtnCopy.Click
        If SelectedItem Is Nothing OrElse IsActionWorking OrElse Not String.Equals(CurrentRoot, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then Return
        Dim root = CurrentRoot
        Dim selected = SelectedItem
        Dim currentPreview = PreviewGeneration
        IsActionWorking = True
        UpdateButtons()
        Try
            ' Loads with size 0 and no cancellation token, unlike the thumbnail and preview reads.
            ' The clipboard is set only if the selection was not changed or cleared meanwhile, and
            ' after the await the code runs back on the UI thread.
            Dim image = Await Task.Run(Function() ModScreenshotGallery.GalleryLoadImage(root, selected.FileName, 0, Nothing))
            If currentPreview = PreviewGeneration AndAlso String.Equals(root, InstanceRoot(), StringComparison.OrdinalIgnoreCase) Then
                Clipboard.SetImage(image)
                Hint("已复制图片。", HintType.Green, True)
            End If
        Catch ex As Exception
            Hint("图片未能复制，请尝试打开原图。", HintType.Red, True)
            Logger.Warn(ex, "复制截图失败", LogBehavior.ToastIfDebug)
        Finally
            IsActionWorking = False
            UpdateButtons()
        End Try
    End Sub
End Class
