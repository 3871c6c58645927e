' Layers resource sources, each a directory or a ZIP archive, so that a resource path resolves
' against the most recently added source that holds it. SchematicResourceSet keeps its sources in
' the order Add is called. ReadResource searches them from last to first and stores hits and
' misses in a bounded first-in-first-out cache, while VisitResources walks every source from first
' to last and hands every hit to a callback. SchematicResourceSource indexes a ZIP's entries once,
' in its constructor, but checks a directory's files on disk at each call; both apply size limits
' when reading. Reads, visits, warnings and Dispose take the single Gate lock, so they run one at
' a time.
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Threading

Public NotInheritable Class SchematicResourceSet : Implements IDisposable

#Region "属性"

    ''' <summary>
    ''' 汇总资源读取工作期间收到的警告。
    ''' </summary>
    Public ReadOnly Property Warnings As New List(Of String)
    ''' <summary>
    ''' 汇总分层资源候选的描述。
    ''' </summary>
    Public ReadOnly Property SourceDescriptions As New List(Of String)
    ''' <summary>
    ''' 汇总分层资源候选的描述。
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            ' Joins the descriptions in add order, so two sources named a and b give "a → b",
            ' lowest layer first.
            Return String.Join(" → ", SourceDescriptions)
        End Get
    End Property

#End Region

#Region "内存缓存"

    ''' <summary>
    ''' Later entries take precedence in ReadResource; VisitResources walks them first to last.
    ''' </summary>
    Private ReadOnly Sources As New List(Of SchematicResourceSource)
    ''' <summary>
    ''' A Nothing value records a miss, so repeating a lookup for a missing path skips the source
    ''' search.
    ''' </summary>
    Private ReadOnly Cache As New Dictionary(Of String, Byte()) (StringComparer.Ordinal)
    ''' <summary>
    ''' Holds each cached key exactly once, oldest first. A key is enqueued only after TryGetValue
    ''' missed under the lock, so Cache.Add never sees a duplicate.
    ''' </summary>
    Private ReadOnly CacheOrder As New Queue(Of String)
    ''' <summary>
    ''' Sum of the lengths of the non-Nothing arrays in Cache.
    ''' </summary>
    Private CacheBytes As Long
    Private Disposed As Boolean
    Private ReadOnly Gate As New Object

    ''' <summary>
    ''' Places the new source above every earlier one and records its description for Description.
    ''' </summary>
    Friend Sub Add(Source As SchematicResourceSource)
        Sources.Add(Source)
        SourceDescriptions.Add(Source.Description)
    End Sub
    Friend Sub Warn(Message As String)
        SyncLock Gate
            ' Keeps at most 128 distinct messages; duplicates and any message beyond the cap are
            ' dropped.
            If Warnings.Count < 128 AndAlso Not Warnings.Contains(Message) Then Warnings.Add(Message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Per-resource limit passed to every source read.
    ''' </summary>
    Friend Const MaxResourceBytes As Integer = 16 * 1024 * 1024
    ''' <summary>
    ''' Byte budget for the cache, and also the total-bytes cap for one VisitResources call.
    ''' </summary>
    Private Const MaxCacheBytes As Long = 64 * 1024 * 1024

#End Region

#Region "公共接口"

    Public Function ReadResource(resourcePath As String, Optional token As CancellationToken = Nothing) As Byte()
        ModSchematicResources.ValidateResourcePath(resourcePath)
        token.ThrowIfCancellationRequested()
        SyncLock Gate
            If Disposed Then Throw New ObjectDisposedException("SchematicResourceSet")
            Dim cached As Byte() = Nothing
            ' Callers get a copy, so changing the returned array cannot alter the cached one.
            If Cache.TryGetValue(resourcePath, cached) Then Return If(cached Is Nothing, Nothing, DirectCast(cached.Clone, Byte()))
            ' For "a/b.png.mcmeta" this yields "a/b.png", the path without its last 7 characters.
            Dim metadataResource As String = If(resourcePath.EndsWith(".mcmeta", StringComparison.Ordinal), resourcePath.Substring(0, resourcePath.Length - 7), Nothing)
            For index = Sources.Count - 1 To 0 Step -1
                token.ThrowIfCancellationRequested()
                Try
                    ' Metadata is only looked up in a source that also holds the base resource.
                    If metadataResource IsNot Nothing AndAlso Not Sources(index).Contains(metadataResource) Then Continue For
                    cached = Sources(index).Read(resourcePath, MaxResourceBytes, token)
                Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is NotSupportedException
                    Warn($"{Sources(index).Description} 无法读取资源 {resourcePath}：{ex.Message}")
                    cached = Nothing
                    ' A read failure ends the search and caches Nothing, so lower sources are not
                    ' consulted for this path again.
                    Exit For
                End Try
                ' For metadata the search stops at the first source holding the base resource,
                ' even when that source has no .mcmeta, so metadata never comes from a different
                ' layer than its resource.
                If cached IsNot Nothing OrElse metadataResource IsNot Nothing Then Exit For
            Next
            ' Evicts oldest entries until there are fewer than 4096 and the new bytes fit. With 60
            ' MiB cached and an 8 MiB result, entries go until at most 56 MiB remain. A result
            ' never exceeds 16 MiB, so the loop ends before the queue empties only if the budget
            ' is met.
            While CacheOrder.Count >= 4096 OrElse (CacheOrder.Count > 0 AndAlso CacheBytes + If(cached Is Nothing, 0, cached.Length) > MaxCacheBytes)
                Dim removedPath = CacheOrder.Dequeue()
                Dim removed = Cache(removedPath)
                If removed IsNot Nothing Then CacheBytes -= removed.Length
                Cache.Remove(removedPath)
            End While
            ' Misses are cached too, and they count against the 4096-entry limit.
            Cache.Add(resourcePath, cached)
            CacheOrder.Enqueue(resourcePath)
            If cached IsNot Nothing Then CacheBytes += cached.Length
            Return If(cached Is Nothing, Nothing, DirectCast(cached.Clone, Byte()))
        End SyncLock
    End Function
    ''' <summary>
    ''' Appending ".mcmeta" routes the request through the metadata rule in ReadResource.
    ''' </summary>
    Public Function ReadMetadataForResource(resourcePath As String, Optional token As CancellationToken = Nothing) As Byte()
        Return ReadResource(resourcePath & ".mcmeta", token)
    End Function
    Public Sub VisitResources(resourcePath As String, visitor As Action(Of Byte()), Optional token As CancellationToken = Nothing)
        If visitor Is Nothing Then Throw New ArgumentNullException(NameOf(visitor))
        VisitResources({resourcePath}, Sub(path, bytes) visitor(bytes), token)
    End Sub

    ''' <summary>
    ''' 按调用方给定顺序访问所有自定义分层中的原始资源，不替换同名结果。
    ''' </summary>
    Public Sub VisitResources(resourcePaths As IEnumerable(Of String), visitor As Action(Of String, Byte()), Optional token As CancellationToken = Nothing)
        If resourcePaths Is Nothing OrElse visitor Is Nothing Then Throw New ArgumentNullException(NameOf(visitor))
        ' Taking 17 reads at most one item past the limit, so an unbounded sequence is never fully
        ' enumerated.
        Dim paths = resourcePaths.Take(17).ToArray()
        If paths.Length > 16 Then Throw New InvalidDataException("分层资源查询超过 16 个路径。")
        Dim totalBytes As Long
        For Each path In paths
            ModSchematicResources.ValidateResourcePath(path)
        Next
        SyncLock Gate
            If Disposed Then Throw New ObjectDisposedException("SchematicResourceSet")
            ' Sources run first to last and paths in caller order inside each source; nothing is
            ' cached and same-named results are all passed on. The visitor runs while the lock is
            ' held.
            For Each source In Sources
                For Each path In paths
                    token.ThrowIfCancellationRequested()
                    Dim bytes As Byte() = Nothing
                    Try
                        bytes = source.Read(path, MaxResourceBytes, token)
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is NotSupportedException
                        ' A failed read is warned about and skipped, and the walk continues with
                        ' the next path.
                        Warn($"{source.Description} 无法读取分层资源 {path}：{ex.Message}")
                    End Try
                    If bytes Is Nothing Then Continue For
                    totalBytes += bytes.Length
                    ' The cap counts every byte visited so far, so this can throw after earlier
                    ' results were already passed to the visitor.
                    If totalBytes > MaxCacheBytes Then Throw New InvalidDataException("分层资源读取超过 64 MiB。")
                    visitor(path, bytes)
                Next
            Next
        End SyncLock
    End Sub

#End Region

#Region "资源释放"

    ''' <summary>
    ''' A second call returns at once; afterwards ReadResource and VisitResources throw
    ''' ObjectDisposedException.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Gate
            If Disposed Then Return
            Disposed = True
            For Each source In Sources
                source.Dispose()
            Next
            Sources.Clear()
            Cache.Clear()
            CacheOrder.Clear()
            CacheBytes = 0
        End SyncLock
    End Sub

#End Region

End Class

Friend NotInheritable Class SchematicResourceSource : Implements IDisposable

#Region "属性"

    Friend ReadOnly Description As String
    ''' <summary>
    ''' For a directory, the names of the folders under assets that match the lowercase pattern; for
    ''' an archive, the second path segment of each accepted entry.
    ''' </summary>
    Friend ReadOnly Namespaces As New HashSet(Of String)(StringComparer.Ordinal)
    Friend ReadOnly Warnings As New List(Of String)
    ''' <summary>
    ''' EntryCount and IndexCost are set only for archives. Each entry adds 256 plus two per
    ''' character, so "assets/x/a.png" adds 284.
    ''' </summary>
    Friend ReadOnly EntryCount As Integer
    Friend ReadOnly IndexCost As Long

#End Region

#Region "内存缓存"

    Private ReadOnly Root As String
    Private ReadOnly Archive As ZipArchive
    Private ReadOnly Stream As FileStream
    Private ReadOnly Entries As Dictionary(Of String, ZipArchiveEntry)
    Friend Sub New(pathValue As String, token As CancellationToken)
        Root = ModSchematicResources.ResourceFullPath(pathValue)
        Description = Path.GetFileName(Root)
        Try
            If Directory.Exists(Root) Then
                Dim assetsRoot = Path.Combine(Root, "assets")
                ModSchematicResources.ResourceAssertRegular(assetsRoot)
                If Directory.Exists(assetsRoot) Then
                    Dim namespaceCount As Integer
                    For Each directoryPath In Directory.EnumerateDirectories(assetsRoot)
                        token.ThrowIfCancellationRequested()
                        namespaceCount += 1
                        If namespaceCount > 4096 Then Throw New InvalidDataException("资源命名空间数量超过限制。")
                        ModSchematicResources.ResourceAssertRegular(directoryPath)
                        Dim candidate = Path.GetFileName(directoryPath)
                        If Regex.IsMatch(candidate, "\A[a-z0-9_.-]+\z") Then Namespaces.Add(candidate)
                    Next
                End If
            Else
                Stream = New FileStream(Root, FileMode.Open, FileAccess.Read, FileShare.Read)
                ModSchematicResources.ResourceVerifyFileLocation(Stream, Root)
                If Stream.Length > 2L * 1024 * 1024 * 1024 Then Throw New InvalidDataException("资源归档超过 2 GiB。")
                Dim centralDirectoryEntries = ModSchematicResources.ResourceZipEntryCount(Stream)
                Archive = New ZipArchive(Stream, ZipArchiveMode.Read, True)
                ' Rejects an archive whose count from ResourceZipEntryCount disagrees with the
                ' entries ZipArchive parsed.
                If Archive.Entries.Count <> centralDirectoryEntries Then Throw New InvalidDataException("ZIP 中央目录数量不一致。")
                EntryCount = Archive.Entries.Count
                Entries = New Dictionary(Of String, ZipArchiveEntry)(StringComparer.Ordinal)
                ' Case-insensitive, so names that differ only in letter case count as duplicates.
                Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim declaredLength As Long
                For Each entry In Archive.Entries
                    token.ThrowIfCancellationRequested()
                    ModSchematicResources.ValidateArchivePath(entry.FullName)
                    IndexCost += 256 + entry.FullName.Length * 2L
                    If Not paths.Add(entry.FullName) Then Throw New InvalidDataException("ZIP 包含重复或大小写冲突的路径：" & entry.FullName)
                    ' The total check is written as a subtraction to avoid overflow, and caps the
                    ' declared uncompressed size of all entries at 8 GiB.
                    If entry.Length < 0 OrElse entry.CompressedLength < 0 OrElse entry.Length > 2L * 1024 * 1024 * 1024 OrElse declaredLength > 8L * 1024 * 1024 * 1024 - entry.Length Then Throw New InvalidDataException("ZIP 声明的解压数据量过大。")
                    declaredLength += entry.Length
                    ' The marker entry is counted and checked but not indexed.
                    If entry.FullName = "assets/.mcassetsroot" Then Continue For
                    If entry.FullName.StartsWith("assets/", StringComparison.Ordinal) AndAlso Not entry.FullName.EndsWith("/", StringComparison.Ordinal) Then
                        Try : ModSchematicResources.ValidateResourcePath(entry.FullName)
                        Catch ex As InvalidDataException
                            ' Only the first 8 skipped names are recorded; the entry is left out
                            ' either way.
                            If Warnings.Count < 8 Then Warnings.Add("忽略不符合 Minecraft 命名规则的资源：" & entry.FullName)
                            Continue For
                        End Try
                        Entries.Add(entry.FullName, entry)
                        Namespaces.Add(entry.FullName.Split("/"c)(1))
                    ElseIf entry.FullName = "pack.mcmeta" Then
                        ' Apart from valid asset files, pack.mcmeta is the only entry indexed;
                        ' directory entries and all other paths are dropped.
                        Entries.Add(entry.FullName, entry)
                    End If
                Next
            End If
        Catch
            ' Releases any archive or stream opened so far before the exception propagates.
            Dispose()
            Throw
        End Try
    End Sub
    Friend Function Contains(resourcePath As String) As Boolean
        ' Archives answer from the index built in the constructor; directories check the disk on
        ' each call.
        If Archive IsNot Nothing Then Return Entries.ContainsKey(resourcePath)
        Dim filePath = Path.Combine(Root, resourcePath.Replace("/"c, Path.DirectorySeparatorChar))
        ModSchematicResources.ResourceAssertRegular(filePath)
        Return File.Exists(filePath)
    End Function
    Friend Function Read(resourcePath As String, limit As Integer, token As CancellationToken) As Byte()
        If Archive Is Nothing Then
            ' The root is checked again on every read, not just at construction.
            ModSchematicResources.ResourceAssertRegular(Root)
            Dim filePath = Path.Combine(Root, resourcePath.Replace("/"c, Path.DirectorySeparatorChar))
            ModSchematicResources.ResourceAssertRegular(filePath)
            If Not File.Exists(filePath) Then Return Nothing
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                ModSchematicResources.ResourceVerifyFileLocation(stream, filePath)
                Return ModSchematicResources.ResourceReadBounded(stream, stream.Length, limit, token)
            End Using
        Else
            Dim entry As ZipArchiveEntry = Nothing
            If Not Entries.TryGetValue(resourcePath, entry) Then Return Nothing
            ' Entries over 1 MiB must have a nonzero compressed length and expand at most 1024
            ' times, so a 4 MiB entry needs at least 4096 compressed bytes.
            If entry.Length > limit OrElse (entry.Length > 1024 * 1024 AndAlso (entry.CompressedLength = 0 OrElse entry.Length > entry.CompressedLength * 1024)) Then Throw New InvalidDataException("单个资源大小或压缩比超过限制。")
            Using stream = entry.Open()
                Return ModSchematicResources.ResourceReadBounded(stream, entry.Length, limit, token)
            End Using
        End If
    End Function
    ''' <summary>
    ''' A directory source opened neither object, so this does nothing for it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Archive?.Dispose()
        Stream?.Dispose()
    End Sub

#End Region

End Class
