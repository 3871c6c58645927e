' Manages a per-instance "schematics" folder: listing, reading, importing, exporting and saving
' edited copies of .litematic and .schem files. Every path is normalized and checked segment by
' segment, then checked for reparse points at each ancestor, and the folders in use are held open
' by DirectoryPins handles for the whole operation. File content is tied to a SHA-256 hash taken
' from an open read stream. It is re-checked after parsing and again just before commit. Writes go
' to a dot-prefixed stage file in the target folder and become visible only through File.Move onto
' a name that must not exist yet.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Win32.SafeHandles

Public Module ModSchematicLibrary
    Public Const SchematicLibraryPageSize As Integer = 100
    ''' <summary>
    ''' Caps the number of entries the listing walk visits in total, hidden and skipped ones
    ''' included, and also bounds how far skip may go.
    ''' </summary>
    Private Const MaximumEntries As Integer = 20000
    ''' <summary>
    ''' The root folder is depth 0, so a folder at depth 8 is still listed but its subfolders are
    ''' not; files can therefore sit up to 9 path segments deep, which matches the segment limit in
    ''' LibraryPath.
    ''' </summary>
    Private Const MaximumDepth As Integer = 8

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function GetFinalPathNameByHandle(handle As SafeFileHandle, result As StringBuilder, size As UInt32, flags As UInt32) As UInt32
    End Function 'Windows API：按 Handle 读取文件的稳定最终路径。

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Function CreateFile(name As String, access As UInt32, share As UInt32, security As IntPtr, creation As UInt32, flags As UInt32, template As IntPtr) As SafeFileHandle
    End Function 'Windows API：打开已有文件或目录，不创建缺失路径。
    ''' <summary>
    ''' \A and \z require exactly 64 hex digits with no trailing newline; either case passes because
    ''' RequireHash compares without case.
    ''' </summary>
    Private ReadOnly HashPattern As New Regex("\A[a-fA-F0-9]{64}\z", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Matches a device name alone or followed by an extension, so "nul" and "nul.schem" are both
    ''' refused.
    ''' </summary>
    Private ReadOnly ReservedName As New Regex("\A(CON|PRN|AUX|NUL|CONIN\$|CONOUT\$|COM[1-9¹²³]|LPT[1-9¹²³])(?:\.|\z)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Only the instance folder must exist; the schematics folder may be missing, and callers that
    ''' write create it themselves.
    ''' </summary>
    Public Function SchematicLibraryDirectory(root As String) As String
        root = NormalizeAbsolute(root)
        If Not Directory.Exists(root) Then Throw New DirectoryNotFoundException("游戏实例目录不存在。")
        Return SafeChild(root, "schematics")
    End Function 'Compute the only legal schematic root for the selected instance.
    ''' <summary>
    ''' Walks the whole tree depth-first with an explicit stack, collects every match, then sorts
    ''' and pages, so TotalCount counts matches found before any truncation, not just one page.
    ''' </summary>
    Public Function SchematicLibraryList(root As String, Optional query As String = "", Optional skip As Integer = 0, Optional take As Integer = SchematicLibraryPageSize, Optional token As System.Threading.CancellationToken = Nothing) As SchematicLibraryPage
        If skip < 0 OrElse skip > MaximumEntries OrElse take < 1 OrElse take > 200 Then Throw New ArgumentOutOfRangeException(NameOf(take))
        query = If(query, "").Trim()
        If query.Length > 200 Then Throw New ArgumentException("搜索内容过长。", NameOf(query))
        token.ThrowIfCancellationRequested()
        Dim folder = SchematicLibraryDirectory(root)
        Dim page As New SchematicLibraryPage()
        ' A missing library folder yields an empty page rather than being created, so listing
        ' never writes.
        If Not Directory.Exists(folder) Then Return page
        Dim pending As New Stack(Of KeyValuePair(Of String, Integer))()
        pending.Push(New KeyValuePair(Of String, Integer)(folder, 0))
        Dim matches As New List(Of SchematicLibraryEntry)()
        Dim seen As Integer
        ' Once IsTruncated is set, both the inner For and this loop stop, leaving unvisited
        ' folders out of the result.
        While pending.Count > 0 AndAlso Not page.IsTruncated
            token.ThrowIfCancellationRequested()
            Dim item = pending.Pop()
            Try
                ' The folder may have been swapped for a link after it was pushed, so it is
                ' rechecked right before enumeration.
                AssertNoReparse(item.Key)
                For Each child In Directory.EnumerateFileSystemEntries(item.Key)
                    token.ThrowIfCancellationRequested()
                    seen += 1
                    If seen > MaximumEntries Then page.IsTruncated = True : Exit For
                    Try
                        Dim name = Path.GetFileName(child)
                        Dim attributes = File.GetAttributes(child)
                        ' Dot-prefixed names also cover this module's own stage files, and reparse
                        ' entries are skipped instead of followed.
                        If name.StartsWith(".", StringComparison.Ordinal) OrElse (attributes And (FileAttributes.Hidden Or FileAttributes.System Or FileAttributes.ReparsePoint)) <> 0 Then
                            page.SkippedCount += 1
                            Continue For
                        End If
                        ' A bad name throws InvalidDataException, which the inner Catch turns into
                        ' one more skipped entry.
                        ValidateSegment(name)
                        If (attributes And FileAttributes.Directory) <> 0 Then
                            ' Example: a folder popped at depth 8 has its subfolders counted as
                            ' skipped instead of pushed as depth 9.
                            If item.Value < MaximumDepth Then
                                pending.Push(New KeyValuePair(Of String, Integer)(child, item.Value + 1))
                            Else
                                page.SkippedCount += 1
                            End If
                        ElseIf SupportedExtension(Path.GetExtension(name)) Then
                            ' Example: folder C:\g\schematics and child C:\g\schematics\a\b.schem
                            ' give "a/b.schem"; the query matches any part of this, folder names
                            ' included, and non-matching files are not counted as skipped.
                            Dim relative = child.Substring(folder.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c)
                            If query.Length > 0 AndAlso relative.IndexOf(query, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                            Dim entry = MakeEntry(folder, child)
                            If entry.Size <= 0 OrElse entry.Size > SchematicMaxFileBytes Then
                                page.SkippedCount += 1
                            Else
                                matches.Add(entry)
                            End If
                        End If
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ArgumentException
                        page.SkippedCount += 1
                    End Try
                Next
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is InvalidDataException
                ' A failure for the folder as a whole counts once; entries already added from it
                ' stay in the result.
                page.SkippedCount += 1
            End Try
        End While
        token.ThrowIfCancellationRequested()
        page.TotalCount = matches.Count
        ' Newest first, ties broken by path without case; with skip 100 and take 100 this returns
        ' the 101st to 200th match.
        page.Items = matches.OrderByDescending(Function(item) item.ModifiedUtc).ThenBy(Function(item) item.RelativePath, StringComparer.OrdinalIgnoreCase).Skip(skip).Take(take).ToList()
        ' Example: 250 matches, skip 200, take 100 gives 50 items and 250 < 250 is false, so
        ' HasMore is False.
        page.HasMore = skip + page.Items.Count < matches.Count
        Return page
    End Function 'List saved schematics without changing anything on disk.
    ''' <summary>
    ''' The returned hash is the token a caller must later pass as expectedHash to Export or
    ''' SaveCopy.
    ''' </summary>
    Public Function SchematicLibraryRead(root As String, relativePath As String, Optional token As System.Threading.CancellationToken = Nothing) As SchematicLibraryOpened
        token.ThrowIfCancellationRequested()
        Dim folder = SchematicLibraryDirectory(root)
        Dim filePath = LibraryPath(folder, relativePath)
        ' Pins are opened before the stream and released after it, so the parent folders cannot be
        ' renamed while the file is read.
        Using pins As New DirectoryPins(Path.GetDirectoryName(filePath)), stream = OpenSource(filePath)
            Dim hash = FileHash(stream, token)
            ' The parser opens the file by path on its own, so the hash is taken again afterwards
            ' to show the parsed bytes are the hashed ones.
            Dim document = ModSchematicDocument.SchematicRead(filePath, token)
            RequireHash(stream, hash, token)
            Return New SchematicLibraryOpened With {.Document = document, .Sha256 = hash, .Entry = MakeEntry(folder, filePath)}
        End Using
    End Function 'Read one file into a regular editable document.
    Public Function SchematicLibraryImport(root As String, sourcePath As String, Optional requestedName As String = Nothing, Optional token As System.Threading.CancellationToken = Nothing) As SchematicLibraryEntry
        token.ThrowIfCancellationRequested()
        sourcePath = NormalizeAbsolute(sourcePath)
        Dim extension = Path.GetExtension(sourcePath)
        If Not SupportedExtension(extension) Then Throw New InvalidDataException("仅支持 .litematic 和 .schem 文件。")
        ' The name defaults to the source's own file name and must keep the source's extension.
        Dim name = OutputName(If(String.IsNullOrWhiteSpace(requestedName), Path.GetFileName(sourcePath), requestedName), extension)
        Dim folder = SchematicLibraryDirectory(root)
        Using sourcePins As New DirectoryPins(Path.GetDirectoryName(sourcePath)), source = OpenSource(sourcePath)
            Dim hash = FileHash(source, token)
            ' The parsed result is discarded; parsing only proves the source is a readable
            ' schematic before anything is copied.
            ModSchematicDocument.SchematicRead(sourcePath, token)
            RequireHash(source, hash, token)
            ' The parent of the library folder is pinned first so the folder is created inside a
            ' location that cannot move, then checked and pinned itself.
            Using folderPins As New DirectoryPins(Path.GetDirectoryName(folder))
                Directory.CreateDirectory(folder)
                AssertNoReparse(folder)
                Using pins As New DirectoryPins(folder)
                    Dim destination = SafeChild(folder, name)
                    ' Existing files are never replaced; a clash throws before any stage file is
                    ' made.
                    RequireNewDestination(destination)
                    CopyAndCommit(source, hash, folder, destination, token)
                    Return MakeEntry(folder, destination)
                End Using
            End Using
        End Using
    End Function 'Copy an external schematic through a same-checkpoint hash gate.
    Public Function SchematicLibraryExport(root As String, relativePath As String, destinationPath As String, expectedHash As String, Optional token As System.Threading.CancellationToken = Nothing) As String
        token.ThrowIfCancellationRequested()
        ' expectedHash comes from an earlier SchematicLibraryRead, so export fails if the file
        ' changed since it was opened.
        ValidateHash(expectedHash)
        Dim source = LibraryPath(SchematicLibraryDirectory(root), relativePath)
        destinationPath = NormalizeAbsolute(destinationPath)
        ' Example: "C:\out\castle" with a .litematic source becomes "C:\out\castle.litematic";
        ' "castle.schem" with that source throws.
        destinationPath = Path.Combine(Path.GetDirectoryName(destinationPath), OutputName(Path.GetFileName(destinationPath), Path.GetExtension(source)))
        Dim folder = Path.GetDirectoryName(destinationPath)
        ' The export folder is not created; it must already exist.
        If Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException("导出目标文件夹不存在，请选择已有文件夹。")
        Using sourcePins As New DirectoryPins(Path.GetDirectoryName(source)), targetPins As New DirectoryPins(folder)
            RequireNewDestination(destinationPath)
            Using stream = OpenSource(source)
                ' Unlike Read, the hash is checked before parsing because the expected value is
                ' already known.
                RequireHash(stream, expectedHash, token)
                ModSchematicDocument.SchematicRead(source, token)
                CopyAndCommit(stream, expectedHash, folder, destinationPath, token)
                Return destinationPath
            End Using
        End Using
    End Function 'Export an unchanged version-confirmed source through the copy gate.
    Public Function SchematicLibrarySaveCopy(root As String, document As SchematicDocument, sourceRelativePath As String, expectedHash As String, newName As String, Optional token As System.Threading.CancellationToken = Nothing) As SchematicLibraryEntry
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        token.ThrowIfCancellationRequested()
        ValidateHash(expectedHash)
        Dim folder = SchematicLibraryDirectory(root)
        Dim source = LibraryPath(folder, sourceRelativePath)
        ' The copy is placed at the library root, not in the source's subfolder, under the
        ' source's extension.
        Dim destination = SafeChild(folder, OutputName(newName, Path.GetExtension(source)))
        Using sourcePins As New DirectoryPins(Path.GetDirectoryName(source)), folderPins As New DirectoryPins(folder)
            RequireNewDestination(destination)
            Using stream = OpenSource(source)
                RequireHash(stream, expectedHash, token)
                ' The dot-prefixed stage name keeps it out of listings and out of reach of
                ' LibraryPath.
                Dim stage = NewStagePath(folder, Path.GetExtension(destination))
                Dim written As Boolean
                Try
                    ModSchematicDocument.SchematicWrite(document, stage, token)
                    written = True : Checkpoint("written-copy")
                    token.ThrowIfCancellationRequested()
                    ' Reopening through OpenSource applies the size limit and final-path check to
                    ' the written file before it is parsed.
                    Using staged = OpenSource(stage)
                        ModSchematicDocument.SchematicRead(stage, token)
                    End Using
                    ' The source is hashed again right before commit, so a change made during the
                    ' write stops the save.
                    RequireHash(stream, expectedHash, token) : CommitStage(stage, destination, token)
                    Return MakeEntry(folder, destination)
                Finally
                    ' After a successful Move the stage is gone and cleanup finds nothing; on any
                    ' exception after writing, the stage is deleted.
                    If written Then CleanupStage(stage)
                End Try
            End Using
        End Using
    End Function 'Write the modified bytes to a new file and prove them before commit.
    ''' <summary>
    ''' Copies from the stream that was already hashed rather than reopening by path, hashes the
    ''' stage, re-hashes the source, then commits.
    ''' </summary>
    Private Sub CopyAndCommit(source As FileStream, expectedHash As String, ByVal folder As String, destination As String, token As System.Threading.CancellationToken)
        Dim stage = NewStagePath(folder, Path.GetExtension(destination))
        Dim created As Boolean
        Try
            ' Earlier hashing left the stream at its end, so it is rewound before copying.
            source.Position = 0
            ' CreateNew fails if the stage name already exists, and created is set only after
            ' opening succeeds, so cleanup only deletes a file this call made.
            Using output As New FileStream(stage, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                created = True
                Dim bytes(65535) As Byte
                While True
                    token.ThrowIfCancellationRequested()
                    Dim read = source.Read(bytes, 0, bytes.Length)
                    If read = 0 Then Exit While
                    output.Write(bytes, 0, read)
                End While
                ' Flushed through to disk before the stage is reopened and hashed.
                output.Flush(True)
            End Using
            Checkpoint("copied-bytes") : token.ThrowIfCancellationRequested()
            Using staged = OpenSource(stage) : RequireHash(staged, expectedHash, token) : End Using
            RequireHash(source, expectedHash, token) : CommitStage(stage, destination, token)
        Finally
            If created Then CleanupStage(stage)
        End Try
    End Sub
    Private Sub CommitStage(staged As String, destination As String, token As System.Threading.CancellationToken)
        token.ThrowIfCancellationRequested() : AssertNoReparse(staged) : RequireNewDestination(destination) : Checkpoint("before-commit")
        ' File.Move with two arguments throws if the destination appeared after the check above,
        ' so even a late clash does not overwrite.
        token.ThrowIfCancellationRequested() : File.Move(staged, destination)
    End Sub
    Private Sub CleanupStage(staged As String)
        ' Checked for a reparse point first so that Delete removes the stage file itself.
        If File.Exists(staged) Then AssertNoReparse(staged) : File.Delete(staged)
    End Sub
    Private Function NewStagePath(folder As String, extension As String) As String
        Return SafeChild(folder, ".rainbow-schematic-" & Guid.NewGuid().ToString("N") & extension)
    End Function
    Private Sub Checkpoint(stage As String)
    End Sub
    Private Function MakeEntry(folder As String, pathValue As String) As SchematicLibraryEntry
        Dim info As New FileInfo(pathValue)
        ' Requires pathValue to lie under folder, which SafeChild and LibraryPath ensure; size and
        ' time are read from disk at call time.
        Return New SchematicLibraryEntry With {.RelativePath = pathValue.Substring(folder.Length + 1).Replace(Path.DirectorySeparatorChar, "/"c), .Name = info.Name, .Size = info.Length, .ModifiedUtc = info.LastWriteTimeUtc}
    End Function
    Private Function LibraryPath(folder As String, relative As String) As String
        If String.IsNullOrWhiteSpace(relative) OrElse Path.IsPathRooted(relative) Then Throw New InvalidDataException("投影路径必须在当前实例的 schematics 目录内。")
        ' Example: "sub\castle.schem" gives ["sub", "castle.schem"]; empty segments such as in
        ' "a//b" fail ValidateSegment.
        Dim segments = relative.Replace("\"c, "/"c).Split("/"c)
        If segments.Length > 9 Then Throw New InvalidDataException("投影子目录层级过深。")
        For Each segment In segments
            ValidateSegment(segment)
            If segment.StartsWith(".", StringComparison.Ordinal) Then Throw New InvalidDataException("投影库不读取隐藏目录或临时文件。")
        Next
        If Not SupportedExtension(Path.GetExtension(segments.Last())) Then Throw New InvalidDataException("仅支持 .litematic 和 .schem 文件。")
        Dim fullPath = SafeChild(folder, String.Join(Path.DirectorySeparatorChar.ToString(), segments))
        Dim probe = fullPath
        ' Walks from the file up to, but not including, the library folder, checking only the
        ' parts that exist; a missing file is not an error here.
        While probe.Length > folder.Length
            If File.Exists(probe) OrElse Directory.Exists(probe) Then
                If (File.GetAttributes(probe) And (FileAttributes.Hidden Or FileAttributes.System)) <> 0 Then
                    Throw New InvalidDataException("投影库不读取隐藏或系统文件。")
                End If
            End If
            probe = Path.GetDirectoryName(probe)
        End While
        Return fullPath
    End Function
    Private Function OutputName(name As String, expectedExtension As String) As String
        If String.IsNullOrWhiteSpace(name) Then Throw New InvalidDataException("请输入副本文件名。")
        ' Example with ".schem": "copy" becomes "copy.schem"; "my.design" keeps its extension
        ' ".design" and is then refused.
        If Path.GetExtension(name).Length = 0 Then name &= expectedExtension
        ValidateSegment(name)
        If name.StartsWith(".", StringComparison.Ordinal) OrElse Not SupportedExtension(Path.GetExtension(name)) OrElse Not String.Equals(Path.GetExtension(name), expectedExtension, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("副本必须使用与原投影相同的文件格式和扩展名。")
        Return name
    End Function
    Private Sub ValidateSegment(value As String)
        ' Trailing dots and spaces are refused, and so are "." and "..", so no segment can move up
        ' a level.
        If String.IsNullOrEmpty(value) OrElse value.Length > 180 OrElse value = "." OrElse value = ".." OrElse value.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse value.EndsWith(".", StringComparison.Ordinal) OrElse value.EndsWith(" ", StringComparison.Ordinal) OrElse ReservedName.IsMatch(value) Then Throw New InvalidDataException("文件名包含不安全或不支持的字符。")
    End Sub
    Private Function SupportedExtension(extension As String) As Boolean
        Return String.Equals(extension, ".litematic", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(extension, ".schem", StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function NormalizeAbsolute(pathValue As String) As String
        ' Device and long-path prefixes are refused up front.
        If String.IsNullOrWhiteSpace(pathValue) OrElse Not Path.IsPathRooted(pathValue) OrElse pathValue.StartsWith("\\?\", StringComparison.Ordinal) OrElse pathValue.StartsWith("\\.\", StringComparison.Ordinal) Then Throw New InvalidDataException("请选择普通的绝对文件路径。")
        Dim root = Path.GetPathRoot(pathValue)
        ' Each segment is checked before GetFullPath, so ".." segments are refused instead of
        ' resolved.
        For Each segment In pathValue.Substring(root.Length).Split({Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar})
            If segment.Length > 0 Then ValidateSegment(segment)
        Next
        Dim value = Path.GetFullPath(pathValue)
        ' Example: "C:\games\" becomes "C:\games", while "C:\" keeps its separator.
        If value.Length > Path.GetPathRoot(value).Length Then value = value.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        AssertNoReparse(value)
        Return value
    End Function
    Private Function SafeChild(folder As String, relative As String) As String
        ' The trailing separator stops "C:\lib" from accepting "C:\library\x"; the comparison
        ' ignores case.
        Dim prefix = folder.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim value = Path.GetFullPath(Path.Combine(folder, relative))
        If Not value.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("投影路径超出目标目录。")
        AssertNoReparse(value)
        Return value
    End Function
    Private Sub AssertNoReparse(pathValue As String)
        Dim current = pathValue
        ' Checks every ancestor up to the root; parts that do not exist are ignored so unborn
        ' paths can be checked, but other errors propagate.
        While Not String.IsNullOrEmpty(current)
            Try
                If (File.GetAttributes(current) And FileAttributes.ReparsePoint) <> 0 Then Throw New InvalidDataException("投影文件路径包含符号链接或目录联接。")
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            End Try
            current = Path.GetDirectoryName(current)
        End While
    End Sub
    ''' <summary>
    ''' Holds one handle per folder from the root down to the given folder until disposed, so none
    ''' of them can be renamed or deleted meanwhile.
    ''' </summary>
    Private NotInheritable Class DirectoryPins
        Implements IDisposable
        Private ReadOnly PinnedHandles As New List(Of SafeFileHandle)()
        Public Sub New(folder As String)
            Try
                ' The stack reverses the walk up, so handles are opened root first.
                Dim folders As New Stack(Of String)()
                Dim value = folder
                While Not String.IsNullOrEmpty(value)
                    folders.Push(value) : value = Path.GetDirectoryName(value)
                End While
                While folders.Count > 0
                    value = folders.Pop()
                    AssertNoReparse(value)
                    ' Access 1 lists the folder, a data right that takes part in sharing checks. Share
                    ' 3 allows others to read and write but not delete, so a pinned folder cannot be
                    ' renamed or removed. Creation 3
                    ' opens only an existing path. Flag 0x2200000 is backup semantics plus
                    ' open-reparse-point, which yields a directory handle without following a
                    ' link.
                    Dim handle = CreateFile(value, 1UI, 3UI, IntPtr.Zero, 3UI, &H2200000UI, IntPtr.Zero)
                    If handle.IsInvalid Then handle.Dispose() : Throw New IOException("无法锁定投影目录，请关闭占用它的程序后重试。", New Win32Exception(Marshal.GetLastWin32Error()))
                    ' After opening, the path is checked again and the handle's real path must
                    ' equal the name, showing the handle is the folder that was named.
                    PinnedHandles.Add(handle) : AssertNoReparse(value) : RequireFinalPath(handle, value)
                End While
            Catch
                ' A failure part-way releases the handles already opened before rethrowing.
                Dispose()
                Throw
            End Try
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each handle In PinnedHandles
                handle.Dispose()
            Next
            PinnedHandles.Clear()
        End Sub
    End Class
    Private Sub RequireNewDestination(pathValue As String)
        AssertNoReparse(pathValue)
        ' Directories count too, so a folder with the target name also blocks the write.
        If File.Exists(pathValue) OrElse Directory.Exists(pathValue) Then Throw New IOException("目标名称已经存在，请换一个名字；原文件不会被覆盖。")
    End Sub
    Private Function OpenSource(pathValue As String) As FileStream
        AssertNoReparse(pathValue)
        ' FileShare.Read lets others read but not open for writing while this stream is open; the
        ' caller owns and disposes it.
        Dim stream As New FileStream(pathValue, FileMode.Open, FileAccess.Read, FileShare.Read)
        Try
            If stream.Length <= 0 OrElse stream.Length > SchematicMaxFileBytes Then Throw New InvalidDataException("投影文件为空或超过 64 MiB 限制。")
            RequireFinalPath(stream.SafeFileHandle, pathValue)
            Return stream
        Catch
            stream.Dispose() : Throw
        End Try
    End Function
    Private Function FileHash(stream As FileStream, token As System.Threading.CancellationToken) As String
        ' Rewinds first and leaves the stream at its end, so later readers must reposition.
        token.ThrowIfCancellationRequested() : stream.Position = 0
        Using algorithm = SHA256.Create()
            Dim bytes(65535) As Byte
            While True
                token.ThrowIfCancellationRequested()
                Dim read = stream.Read(bytes, 0, bytes.Length)
                If read = 0 Then Exit While
                algorithm.TransformBlock(bytes, 0, read, Nothing, 0)
            End While
            algorithm.TransformFinalBlock(New Byte() {}, 0, 0)
            ' Produces 64 lowercase hex characters, the form HashPattern accepts.
            Return BitConverter.ToString(algorithm.Hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
    Private Sub ValidateHash(expected As String)
        If expected Is Nothing OrElse Not HashPattern.IsMatch(expected) Then Throw New InvalidDataException("原投影校验信息缺失，请重新打开文件。")
    End Sub
    Private Sub RequireHash(stream As FileStream, expected As String, token As System.Threading.CancellationToken)
        If Not String.Equals(FileHash(stream, token), expected, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("原投影已在其他程序中改变，请重新打开后再操作；当前文件未被覆盖。")
    End Sub
    Private Sub RequireFinalPath(handle As SafeFileHandle, expected As String)
        Dim buffer As New StringBuilder(32768)
        Dim length = GetFinalPathNameByHandle(handle, buffer, CType(buffer.Capacity, UInt32), 0UI)
        ' A zero result is a failure, and a length at or above capacity means the path did not
        ' fit.
        If length = 0UI OrElse CLng(length) >= buffer.Capacity Then Throw New IOException("无法确认投影文件的实际路径。")
        Dim actual = buffer.ToString()
        ' Example: "\\?\UNC\host\share\x" becomes "\\host\share\x", and "\\?\C:\x" becomes "C:\x".
        If actual.StartsWith("\\?\UNC\", StringComparison.OrdinalIgnoreCase) Then
            actual = "\\" & actual.Substring(8)
        ElseIf actual.StartsWith("\\?\", StringComparison.Ordinal) Then
            actual = actual.Substring(4)
        End If
        ' Compared without case or trailing backslash against the expected path made full.
        If Not String.Equals(actual.TrimEnd("\"c), Path.GetFullPath(expected).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("投影文件的实际路径发生变化，操作已停止。")
    End Sub
End Module
