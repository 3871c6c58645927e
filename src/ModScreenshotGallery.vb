' Lists, marks as favorite and previews screenshot images kept in a "screenshots" folder under an
' instance root, with favorite names stored as JSON in a ".rainbow-gallery" folder beside it.
' Every path is built by NormalizeRoot and SafeChild, which resolve full paths, refuse anything
' outside the root and refuse reparse points anywhere up the ancestor chain. GalleryList reads the
' favorites, then filters and pages the folder's files; if the favorites record cannot be read, it
' adds a warning instead of failing. GallerySetFavorite serializes writers per root and rewrites
' the record through a temporary file. GalleryLoadImage checks size and dimensions from a decoder
' that does not yet decode pixels, then decodes a frozen bitmap that may be downscaled.
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' One listed screenshot: FileName is the bare name inside the screenshots folder, and ModifiedUtc
''' is the sort key GalleryList uses.
''' </summary>
Public Class ScreenshotGalleryItem
    Public Property FileName As String
    Public Property ModifiedUtc As Date
    Public Property Length As Long
    Public Property IsFavorite As Boolean
End Class

''' <summary>
''' TotalCount counts every match before skip and take are applied, so a caller can work out the
''' page count from it.
''' </summary>
Public Class ScreenshotGalleryPage
    Public Property Items As New List(Of ScreenshotGalleryItem)
    Public Property TotalCount As Integer
    Public Property Warning As String
End Class

Public Module ModScreenshotGallery
    ''' <summary>
    ''' Upper bound for the take argument of GalleryList.
    ''' </summary>
    Public Const GalleryPageSize As Integer = 60

    Private Const MaximumFileBytes As Long = 64 * 1024 * 1024
    ''' <summary>
    ''' Checked as width times height: 10000x4000 = 40,000,000 passes and 10000x4001 fails,
    ''' separately from the 16384-per-side cap.
    ''' </summary>
    Private Const MaximumPixels As Long = 40000000
    Private ReadOnly SupportedExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".png", ".jpg", ".jpeg", ".bmp"}
    ''' <summary>
    ''' One lock object per normalized root, compared without case, so writes to the same root
    ''' within this process run one at a time.
    ''' </summary>
    Private ReadOnly FavoriteLocks As New ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Writes no BOM, and throwOnInvalid makes malformed bytes in favorites.json raise a
    ''' DecoderFallbackException, an ArgumentException, which GalleryList's filter catches.
    ''' </summary>
    Private ReadOnly Utf8 As New System.Text.UTF8Encoding(False, True)

    Public Function GalleryScreenshotDirectory(root As String) As String
        Return SafeChild(NormalizeRoot(root), "screenshots")
    End Function

    Public Function GalleryGetImagePath(root As String, fileName As String) As String
        ValidateImageName(fileName)
        Dim result = SafeChild(GalleryScreenshotDirectory(root), fileName)
        If Not IO.File.Exists(result) Then Throw New IO.FileNotFoundException("截图已移动或删除，请刷新相册。")
        Return result
    End Function

    Public Function GalleryList(root As String, days As Integer, favoritesOnly As Boolean, skip As Integer, take As Integer, Optional token As CancellationToken = Nothing) As ScreenshotGalleryPage
        ' Only 0 (no age filter), 7 and 30 days are accepted.
        If days <> 0 AndAlso days <> 7 AndAlso days <> 30 Then Throw New ArgumentOutOfRangeException("days")
        If skip < 0 OrElse take < 1 OrElse take > GalleryPageSize Then Throw New ArgumentOutOfRangeException("take")
        root = NormalizeRoot(root)
        Dim result As New ScreenshotGalleryPage
        Dim favorites As HashSet(Of String)
        ' A bad favorites record does not block listing, and it is left untouched on disk.
        Try
            favorites = ReadFavorites(root)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
            favorites = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            result.Warning = "收藏记录暂时无法读取；原记录已保留。请检查 .rainbow-gallery 中的记录后重试。"
        End Try

        Dim directory = GalleryScreenshotDirectory(root)
        ' A missing screenshots folder gives an empty page with TotalCount 0, keeping any warning.
        If Not IO.Directory.Exists(directory) Then Return result
        ' Date.MinValue as the cutoff means no file is dropped for age.
        Dim cutoff = If(days = 0, Date.MinValue, Date.UtcNow.AddDays(-days))
        Dim items As New List(Of ScreenshotGalleryItem)
        ' Enumeration is lazy and top-level only, so cancellation is checked once per entry.
        For Each path In IO.Directory.EnumerateFiles(directory, "*", IO.SearchOption.TopDirectoryOnly)
            token.ThrowIfCancellationRequested()
            If Not SupportedExtensions.Contains(IO.Path.GetExtension(path)) Then Continue For
            Try
                Dim info As New IO.FileInfo(path)
                If (info.Attributes And IO.FileAttributes.ReparsePoint) <> 0 Then Continue For
                ' Names that fail validation, such as "CON.png", throw InvalidDataException and
                ' are skipped by the catch below.
                ValidateImageName(info.Name)
                If info.LastWriteTimeUtc < cutoff Then Continue For
                Dim favorite = favorites.Contains(info.Name)
                If favoritesOnly AndAlso Not favorite Then Continue For
                items.Add(New ScreenshotGalleryItem With {
                    .FileName = info.Name,
                    .ModifiedUtc = info.LastWriteTimeUtc,
                    .Length = info.Length,
                    .IsFavorite = favorite
                })
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidDataException
                'Ignore an item that disappeared or became temporarily inaccessible; valid siblings must remain readable.
            End Try
        Next
        token.ThrowIfCancellationRequested()
        result.TotalCount = items.Count
        ' Newest first, with equal times ordered by name; skip 60 with take 60 returns the second
        ' page.
        result.Items = items.OrderByDescending(Function(item) item.ModifiedUtc).ThenBy(Function(item) item.FileName, StringComparer.OrdinalIgnoreCase).Skip(skip).Take(take).ToList
        Return result
    End Function

    Public Sub GallerySetFavorite(root As String, fileName As String, favorite As Boolean)
        root = NormalizeRoot(root)
        ' Called only to validate the name and require the file to exist, so unmarking a deleted
        ' screenshot also fails.
        GalleryGetImagePath(root, fileName)
        Dim gate = FavoriteLocks.GetOrAdd(root, Function(key) New Object)
        SyncLock gate
            Dim galleryDirectory = SafeChild(root, ".rainbow-gallery")
            IO.Directory.CreateDirectory(galleryDirectory)
            AssertNoReparse(galleryDirectory)
            Dim lockPath = SafeChild(galleryDirectory, "favorites.lock")
            ' The lock file is opened with FileShare.None and held through read, change and write,
            ' so another process trying the same open gets an IOException.
            Using locked As New IO.FileStream(lockPath, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
                ' Re-read inside the lock so concurrent changes are not lost; unlike GalleryList,
                ' read errors propagate here, so a bad record is never overwritten.
                Dim favorites = ReadFavorites(root)
                If favorite Then
                    favorites.Add(fileName)
                Else
                    favorites.Remove(fileName)
                End If
                ' Same cap ReadFavorites enforces, so any record written can be read back;
                ' removals at the cap still succeed.
                If favorites.Count > 20000 Then Throw New InvalidDataException("收藏数量已达到上限。")
                Dim target = SafeChild(galleryDirectory, "favorites.json")
                ' A unique name plus CreateNew means an existing file is never overwritten by the
                ' temporary write.
                Dim temporary = SafeChild(galleryDirectory, "favorites-" & Guid.NewGuid.ToString("N") & ".tmp")
                ' The shape matches ReadFavorites exactly: two properties, format 1, and a sorted
                ' array of names.
                Dim bytes = Utf8.GetBytes(New JObject From {
                    {"format", 1},
                    {"files", New JArray(favorites.OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase))}
                }.ToString(Formatting.None))
                Try
                    Using replacement As New IO.FileStream(temporary, IO.FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                        replacement.Write(bytes, 0, bytes.Length)
                        replacement.Flush(True)
                    End Using
                    ' Checked again just before the swap, since links could appear after the first
                    ' check.
                    AssertNoReparse(galleryDirectory)
                    AssertNoReparse(target)
                    ' Replace covers an existing record, and Move covers the first write.
                    If IO.File.Exists(target) Then
                        IO.File.Replace(temporary, target, Nothing)
                    Else
                        IO.File.Move(temporary, target)
                    End If
                Finally
                    ' The temporary file is left over only when the swap failed or threw.
                    If IO.File.Exists(temporary) Then IO.File.Delete(temporary)
                End Try
            End Using
        End SyncLock
    End Sub

    Public Function GalleryLoadImage(root As String, fileName As String, maxPixels As Integer, Optional token As CancellationToken = Nothing) As BitmapSource
        ' 0 means decode at full size; larger values set the longest side of the decoded bitmap.
        If maxPixels < 0 OrElse maxPixels > 4096 Then Throw New ArgumentOutOfRangeException("maxPixels")
        token.ThrowIfCancellationRequested()
        Dim path = GalleryGetImagePath(root, fileName)
        Dim info As New IO.FileInfo(path)
        If info.Length = 0 OrElse info.Length > MaximumFileBytes Then Throw New InvalidDataException("图片为空或超过 64 MiB，无法在相册内预览。")
        ' Other handles may write or delete meanwhile, so the length is checked again on the open
        ' stream.
        Using stream As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read Or IO.FileShare.Write Or IO.FileShare.Delete)
            If stream.Length > MaximumFileBytes Then Throw New InvalidDataException("图片超过预览大小限制。")
            ' DelayCreation reads the header for dimensions without decoding pixels.
            Dim decoder = BitmapDecoder.Create(stream, BitmapCreateOptions.DelayCreation Or BitmapCreateOptions.IgnoreColorProfile, BitmapCacheOption.None)
            If decoder.Frames.Count = 0 Then Throw New InvalidDataException("无法读取图片。")
            Dim frame = decoder.Frames(0)
            Dim width = frame.PixelWidth
            Dim height = frame.PixelHeight
            If width < 1 OrElse height < 1 OrElse width > 16384 OrElse height > 16384 OrElse CLng(width) * height > MaximumPixels Then
                Throw New InvalidDataException("图片尺寸过大，请使用打开原图查看。")
            End If
            token.ThrowIfCancellationRequested()
            ' Rewound because the decoder has already read from the stream.
            stream.Position = 0
            Dim image As New BitmapImage
            image.BeginInit()
            ' OnLoad decodes fully inside EndInit, so the bitmap survives disposal of the stream,
            ' and Freeze lets other threads use it.
            image.CacheOption = BitmapCacheOption.OnLoad
            image.CreateOptions = BitmapCreateOptions.IgnoreColorProfile
            ' Only the longer side is set, so WPF keeps the aspect ratio: 6000x3000 with maxPixels
            ' 1024 decodes to 1024x512, while 800x600 loads unchanged.
            If maxPixels > 0 AndAlso Math.Max(width, height) > maxPixels Then
                If width >= height Then
                    image.DecodePixelWidth = maxPixels
                Else
                    image.DecodePixelHeight = maxPixels
                End If
            End If
            image.StreamSource = stream
            image.EndInit()
            image.Freeze()
            token.ThrowIfCancellationRequested()
            GalleryLoadImage = image
        End Using
    End Function

    ''' <summary>
    ''' Strict parser: any deviation throws, and each caller decides whether to warn or fail.
    ''' </summary>
    Private Function ReadFavorites(root As String) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim path = SafeChild(SafeChild(root, ".rainbow-gallery"), "favorites.json")
        If Not IO.File.Exists(path) Then Return result
        If New IO.FileInfo(path).Length > 2 * 1024 * 1024 Then Throw New InvalidDataException("收藏记录过大。")
        Using stream As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read Or IO.FileShare.Delete)
            Using streamReader As New IO.StreamReader(stream, Utf8, True)
                ' MaxDepth 4 limits nesting, and DateParseHandling None keeps date-like names as
                ' plain strings.
                Using reader As New JsonTextReader(streamReader) With {
                    .MaxDepth = 4,
                    .DateParseHandling = DateParseHandling.None
                }
                    Dim document = JObject.Load(reader, New JsonLoadSettings With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
                    ' A true result from reader.Read means content follows the object; the object
                    ' must hold exactly format (integer 1) and one other property, which must be
                    ' files.
                    If reader.Read OrElse document.Count <> 2 OrElse document("format") Is Nothing OrElse document("format").Type <> JTokenType.Integer OrElse document("format").Value(Of Integer)() <> 1 Then
                        Throw New InvalidDataException("收藏记录格式不正确。")
                    End If
                    Dim files = TryCast(document("files"), JArray)
                    If files Is Nothing OrElse files.Count > 20000 Then Throw New InvalidDataException("收藏记录格式不正确。")
                    For Each item In files
                        ' A single bad entry rejects the whole record rather than being skipped.
                        If item.Type <> JTokenType.String Then Throw New InvalidDataException("收藏文件名不正确。")
                        Dim favoriteName = item.Value(Of String)()
                        ValidateImageName(favoriteName)
                        result.Add(favoriteName)
                    Next
                End Using
            End Using
        End Using
        Return result
    End Function

    Private Sub ValidateImageName(fileName As String)
        ' Reserved device names are refused with or without an extension, so "nul.png" fails,
        ' while "CONSOLE.png" passes because a dot or the end must follow the reserved word.
        If String.IsNullOrWhiteSpace(fileName) OrElse fileName.Length > 255 OrElse fileName = "." OrElse fileName = ".." OrElse fileName.IndexOfAny(IO.Path.GetInvalidFileNameChars) >= 0 OrElse fileName.EndsWith(".", StringComparison.Ordinal) OrElse fileName.EndsWith(" ", StringComparison.Ordinal) OrElse Not SupportedExtensions.Contains(IO.Path.GetExtension(fileName)) OrElse System.Text.RegularExpressions.Regex.IsMatch(fileName, "\A(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(?:\.|\z)", Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            Throw New InvalidDataException("截图文件名不正确。")
        End If
    End Sub

    Private Function NormalizeRoot(root As String) As String
        If String.IsNullOrWhiteSpace(root) Then Throw New InvalidDataException("未选择游戏实例。")
        ' Trailing separators are trimmed so SafeChild can append exactly one.
        NormalizeRoot = IO.Path.GetFullPath(root).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        ' Rejects a drive root: "C:\" becomes "C:", whose path root is also "C:", so the lengths
        ' match.
        If NormalizeRoot.Length <= IO.Path.GetPathRoot(NormalizeRoot).Length OrElse Not IO.Directory.Exists(NormalizeRoot) Then Throw New IO.DirectoryNotFoundException("游戏目录不存在。")
        AssertNoReparse(NormalizeRoot)
    End Function

    Private Function SafeChild(root As String, relative As String) As String
        Dim result = IO.Path.GetFullPath(IO.Path.Combine(root, relative))
        ' Comparing against root plus a separator stops a sibling such as "game2" from passing as
        ' a child of "game"; "..\x" resolves outside and throws.
        If Not result.StartsWith(root.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("路径超出相册目录。")
        AssertNoReparse(result)
        Return result
    End Function

    Private Sub AssertNoReparse(path As String)
        Dim cursor = path
        ' Walks up each ancestor until GetDirectoryName returns null above the drive root.
        While Not String.IsNullOrEmpty(cursor)
            Try
                If (IO.File.GetAttributes(cursor) And IO.FileAttributes.ReparsePoint) <> 0 Then Throw New InvalidDataException("相册不读取目录联接或符号链接中的图片。")
            Catch ex As IO.FileNotFoundException
                'A missing ancestor cannot contain a reparse point yet.
            Catch ex As IO.DirectoryNotFoundException
                'A missing ancestor cannot contain a reparse point yet.
            End Try
            cursor = IO.Path.GetDirectoryName(cursor)
        End While
    End Sub
End Module
