''' <summary>
''' Reads and writes NBT documents, either raw or gzip-wrapped, under fixed limits on file size,
''' inflated size, tag count, nesting depth and estimated memory. SchematicNbtRead checks the path
''' and looks for the gzip magic bytes. It then hands the stream to NbtReader, which parses the root
''' compound recursively while counting consumed bytes and keeping a running CRC-32; for gzip input
''' both are compared with the gzip trailer. SchematicNbtWrite creates a new file and stacks
''' LimitedWriteStream, an optional GZipStream and a second LimitedWriteStream under NbtWriter,
''' which enforces the reader's tag and depth limits. A failed write deletes the file it created.
''' </summary>
Public Module ModSchematicNbt

    ''' <summary>
    ''' Cap of 256 MiB on uncompressed NBT, applied to the bytes the reader consumes, to the
    ''' reader's memory estimate and to the writer's uncompressed output.
    ''' </summary>
    Public Const SchematicNbtMaxInflatedBytes As Long = 268435456
    ''' <summary>
    ''' Cap of 64 MiB on the file as stored on disk, checked before reading and enforced while
    ''' writing.
    ''' </summary>
    Private Const MaxFileBytes As Long = 67108864
    ''' <summary>
    ''' Counted across the whole document, with the root tag included.
    ''' </summary>
    Private Const MaxTags As Integer = 1000000
    ''' <summary>
    ''' The root is depth 0, so depth 64 is accepted and depth 65 is rejected.
    ''' </summary>
    Private Const MaxDepth As Integer = 64
    Private ReadOnly CrcTable As UInteger() = CreateCrcTable()

    ''' <summary>
    ''' Builds the byte-wise lookup table for the reflected CRC-32 that gzip trailers use. Each
    ''' entry is its index shifted right eight times, xored with the polynomial whenever the bit
    ''' shifted out was 1.
    ''' </summary>
    Private Function CreateCrcTable() As UInteger()
        Dim Table As UInteger() = New UInteger(255) {}
        For i = 0 To 255
            Dim Value As UInteger = CUInt(i)
            For j = 0 To 7
                Value = If((Value And 1UI) <> 0UI, (Value >> 1) Xor &HEDB88320UI, Value >> 1)
            Next
            Table(i) = Value
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Assembles four bytes from offset as a little-endian value, the byte order of gzip trailer
    ''' fields; for example 01 02 00 00 gives 513.
    ''' </summary>
    Private Function LittleUInt(bytes As Byte(), offset As Integer) As UInteger
        Return bytes(offset) Or (CType(bytes(offset + 1), UInteger) << 8) Or (CType(bytes(offset + 2), UInteger) << 16) Or (CType(bytes(offset + 3), UInteger) << 24)
    End Function

    ''' <summary>
    ''' Requires an absolute path and rejects any normalized component that ends in a dot or a space
    ''' or contains a colon. It then walks from the full path up to the root and fails if any
    ''' existing component is a reparse point.
    ''' </summary>
    Friend Sub SchematicRequireSafePath(filePath As String)
        If String.IsNullOrWhiteSpace(filePath) OrElse Not System.IO.Path.IsPathRooted(filePath) Then Throw New System.IO.InvalidDataException("投影文件需要绝对路径。")
        Dim FullPath As String = System.IO.Path.GetFullPath(filePath)
        ' The root is cut off first, so a drive root such as "C:\" does not trip the colon check.
        Dim Relative As String = FullPath.Substring(System.IO.Path.GetPathRoot(FullPath).Length)
        Dim Parts As String() = Relative.Split(New Char() {System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar})
        For Each Part In Parts
            If Part.EndsWith(".", StringComparison.Ordinal) OrElse Part.EndsWith(" ", StringComparison.Ordinal) OrElse Part.Contains(":") Then Throw New System.IO.InvalidDataException("投影文件路径不安全。")
        Next
        ' The loop ends when GetDirectoryName returns Nothing for the root.
        Do While Not String.IsNullOrEmpty(FullPath)
            Try
                ' The catches below skip components that do not exist yet, so a path to a file
                ' that is about to be created still passes.
                If (System.IO.File.GetAttributes(FullPath) And System.IO.FileAttributes.ReparsePoint) <> 0 Then Throw New System.IO.InvalidDataException("不支持符号链接或目录联接中的投影文件。")
            Catch Ex As System.IO.FileNotFoundException
            Catch Ex As System.IO.DirectoryNotFoundException
            End Try
            FullPath = System.IO.Path.GetDirectoryName(FullPath)
        Loop
    End Sub

    ''' <summary>
    ''' Returns the parsed document, with IsGzip recording whether the input was gzip. It throws
    ''' InvalidDataException for a breached limit, malformed NBT or a failed gzip check.
    ''' </summary>
    Public Function SchematicNbtRead(filePath As String, Optional token As System.Threading.CancellationToken = Nothing) As SchematicNbtFile
        SchematicRequireSafePath(filePath)
        token.ThrowIfCancellationRequested()
        Using input As New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            ' The raw size is checked before any content is read.
            If input.Length > MaxFileBytes Then Throw New System.IO.InvalidDataException("投影文件超过 64 MiB。")
            Dim First As Integer = input.ReadByte()
            Dim Second As Integer = input.ReadByte()
            input.Position = 0
            ' 31 and 139 are the gzip magic bytes 1F 8B.
            If First = 31 AndAlso Second = 139 Then
                ' 18 bytes is the smallest possible gzip file: a 10-byte header plus an 8-byte
                ' trailer.
                If input.Length < 18 Then Throw New System.IO.InvalidDataException("Gzip 数据被截断。")
                Dim Trailer As Byte() = New Byte(7) {}
                ' The trailer (CRC-32, then the size) is read from the end of the file before
                ' decompressing, because GZipStream does not expose it. Position is then reset so
                ' inflation starts at the header.
                input.Position = input.Length - Trailer.Length
                If input.Read(Trailer, 0, Trailer.Length) <> Trailer.Length Then Throw New System.IO.EndOfStreamException()
                input.Position = 0
                ' leaveOpen is True, so the outer Using keeps ownership of input.
                Using gzip As New System.IO.Compression.GZipStream(input, System.IO.Compression.CompressionMode.Decompress, True)
                    Dim Bytes As Long
                    Dim crc As UInteger
                    Dim Result As SchematicNbtFile = ReadNbtStream(gzip, True, token, Bytes, crc)
                    ' Because inflation is capped at 256 MiB, the 32-bit size field (the size mod
                    ' 2^32) must equal the full byte count.
                    If crc <> LittleUInt(Trailer, 0) OrElse CULng(Bytes) <> LittleUInt(Trailer, 4) Then Throw New System.IO.InvalidDataException("Gzip 长度或 CRC 校验失败，投影文件可能已损坏。")
                    Return Result
                End Using
            End If
            ' For raw NBT the byte count and checksum that come back are ignored.
            Dim ResultBytes As Long
            Dim resultCrc As UInteger
            Return ReadNbtStream(input, False, token, ResultBytes, resultCrc)
        End Using
    End Function

    ''' <summary>
    ''' bytesRead and checksum cover every byte that NbtReader consumed while parsing the single
    ''' root tag.
    ''' </summary>
    Private Function ReadNbtStream(input As System.IO.Stream, compressed As Boolean, token As System.Threading.CancellationToken, ByRef bytesRead As Long, ByRef checksum As UInteger) As SchematicNbtFile
        Dim reader As New NbtReader(input, token)
        ' 10 is the NBT compound type id; the root's name follows and then its payload.
        If reader.ByteValue() <> 10 Then Throw New System.IO.InvalidDataException("NBT 根节点必须是 Compound。")
        Dim RootName As String = reader.StringValue()
        Dim Root As SchematicNbtTag = reader.TagPayload(SchematicNbtType.CompoundTag, 0)
        token.ThrowIfCancellationRequested()
        ' This end-of-data probe is not counted in the CRC. The gzip check can only match when the
        ' probe returns -1 and no byte is consumed.
        If input.ReadByte() <> -1 Then Throw New System.IO.InvalidDataException("NBT 根节点后存在额外数据。")
        bytesRead = reader.BytesRead
        checksum = reader.Checksum
        Return New SchematicNbtFile With {.Name = RootName, .Root = Root, .IsGzip = compressed}
    End Function

    ''' <summary>
    ''' Never overwrites anything: CreateNew throws if the file already exists.
    ''' </summary>
    Public Sub SchematicNbtWrite(value As SchematicNbtFile, filePath As String, Optional token As System.Threading.CancellationToken = Nothing)
        If value Is Nothing OrElse value.Root Is Nothing OrElse value.Root.Type <> SchematicNbtType.CompoundTag Then Throw New System.IO.InvalidDataException("NBT 根节点无效。")
        SchematicRequireSafePath(filePath)
        token.ThrowIfCancellationRequested()
        Dim FileCreated As Boolean
        Try
            Using fileStream As New System.IO.FileStream(filePath, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.None)
                ' Set only after the file opens, so the catch deletes only a file this call made,
                ' never one whose open failed.
                FileCreated = True
                ' This outer limit counts the bytes that reach the disk, which are compressed
                ' bytes when gzip is used.
                Using output As New LimitedWriteStream(fileStream, MaxFileBytes, token)
                    If value.IsGzip Then
                        ' leaveOpen is True. Ending this Using writes the final compressed block
                        ' and trailer into output before output itself is disposed.
                        Using gzip As New System.IO.Compression.GZipStream(output, System.IO.Compression.CompressionLevel.Optimal, True)
                            WriteNbtStream(value, gzip, token)
                        End Using
                    Else
                        WriteNbtStream(value, output, token)
                    End If
                End Using
                ' Flush(True) asks the OS to flush the file to the disk before it is closed.
                fileStream.Flush(True)
            End Using
        Catch ex As Exception
            If FileCreated Then
                Try
                    ' The path is checked again before deleting. If it now fails, the exception is
                    ' swallowed and the file is left in place.
                    SchematicRequireSafePath(filePath)
                    System.IO.File.Delete(filePath)
                Catch
                End Try
            End If
            ' Any failure while deleting is ignored, and the original exception is rethrown with
            ' its stack.
            Throw
        End Try
    End Sub

    Private Sub WriteNbtStream(value As SchematicNbtFile, output As System.IO.Stream, token As System.Threading.CancellationToken)
        ' The inner limit counts uncompressed NBT bytes against the 256 MiB cap, whatever
        ' compression sits below it.
        Using limited As New LimitedWriteStream(output, SchematicNbtMaxInflatedBytes, token)
            Dim writer As New NbtWriter(limited, token)
            ' The order (type byte, name, payload) mirrors ReadNbtStream.
            writer.ByteValue(CByte(value.Root.Type))
            writer.StringValue(value.Name)
            writer.TagPayload(value.Root, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Recursive-descent parser. Every byte passes through ReadExact, which counts it and folds it
    ''' into the CRC, while Charge keeps an estimate of the memory the parsed tree needs.
    ''' </summary>
    Private Class NbtReader

        Private ReadOnly Input As System.IO.Stream
        Private ReadOnly Token As System.Threading.CancellationToken
        ''' <summary>
        ''' A shared buffer for numeric fields. NumberBytes returns this same array, so each value
        ''' must be converted before the next read.
        ''' </summary>
        Private ReadOnly Scratch As Byte() = New Byte(7) {}
        Private Consumed As Long
        Private Allocated As Long
        Private Tags As Integer
        ''' <summary>
        ''' The CRC register starts at all ones, and Checksum inverts it, as CRC-32 requires.
        ''' </summary>
        Private Crc As UInteger = UInteger.MaxValue

        Public ReadOnly Property BytesRead As Long
            Get
                Return Consumed
            End Get
        End Property

        Public ReadOnly Property Checksum As UInteger
            Get
                Return Crc Xor UInteger.MaxValue
            End Get
        End Property

        Public Sub New(source As System.IO.Stream, cancellation As System.Threading.CancellationToken)
            Input = source
            Token = cancellation
        End Sub

        ''' <summary>
        ''' Adds to the running estimate and fails once the estimate exceeds 256 MiB; a negative
        ''' amount also fails.
        ''' </summary>
        Private Sub Charge(bytes As Long)
            Allocated += bytes
            If bytes < 0 OrElse Allocated > SchematicNbtMaxInflatedBytes Then Throw New System.IO.InvalidDataException("NBT 内存规模超过限制。")
        End Sub

        ''' <summary>
        ''' Reads exactly count bytes in chunks of at most 64 KiB. The bytes are counted before
        ''' reading, so an oversized request fails before any I/O, and an early end of stream throws
        ''' EndOfStreamException.
        ''' </summary>
        Private Sub ReadExact(buffer As Byte(), count As Integer)
            Token.ThrowIfCancellationRequested()
            Consumed += count
            If count < 0 OrElse Consumed > SchematicNbtMaxInflatedBytes Then Throw New System.IO.InvalidDataException("NBT 解压后超过 256 MiB。")
            Dim offset As Integer
            Do While offset < count
                Token.ThrowIfCancellationRequested()
                Dim actual As Integer = Input.Read(buffer, offset, Math.Min(count - offset, 65536))
                If actual = 0 Then Throw New System.IO.EndOfStreamException("NBT 数据被截断。")
                For Index = offset To offset + actual - 1
                    ' Table-driven CRC-32 update for one byte.
                    Crc = CrcTable(CInt((Crc Xor buffer(Index)) And &HFFUI)) Xor (Crc >> 8)
                Next
                offset += actual
            Loop
        End Sub

        Public Function ByteValue() As Byte
            ReadExact(Scratch, 1)
            Return Scratch(0)
        End Function

        ''' <summary>
        ''' NBT numbers are big-endian, so on a little-endian host the bytes are reversed in place
        ''' in Scratch.
        ''' </summary>
        Private Function NumberBytes(count As Integer) As Byte()
            ReadExact(Scratch, count)
            If BitConverter.IsLittleEndian Then Array.Reverse(Scratch, 0, count)
            Return Scratch
        End Function

        Private Function IntValue() As Integer
            Return BitConverter.ToInt32(NumberBytes(4), 0)
        End Function

        ''' <summary>
        ''' Reads a signed 4-byte element count and rejects it if it is negative or too large. It
        ''' charges the total and checks that the remaining 256 MiB data budget can hold it, all
        ''' before the caller allocates; for example 1000 ints charge 4000 bytes.
        ''' </summary>
        Private Function ArrayCount(elementBytes As Integer) As Integer
            Dim count As Integer = IntValue()
            If count < 0 OrElse CLng(count) * elementBytes > SchematicNbtMaxInflatedBytes Then Throw New System.IO.InvalidDataException("NBT 数组长度无效。")
            Charge(CLng(count) * elementBytes)
            If Consumed + CLng(count) * elementBytes > SchematicNbtMaxInflatedBytes Then Throw New System.IO.InvalidDataException("NBT 数组超出解压限制。")
            Return count
        End Function

        Public Function StringValue() As String
            ' The length is an unsigned big-endian 16-bit value from 0 to 65535. The first
            ' ByteValue call is the high byte.
            Dim byteLength As Integer = ByteValue() * 256 + ByteValue()
            ' The estimate is charged at three times the byte length.
            Charge(byteLength * 3L)
            Dim bytes As Byte() = New Byte(byteLength - 1) {}
            ReadExact(bytes, byteLength)
            Dim Result As New System.Text.StringBuilder(byteLength)
            Dim Index As Integer
            Do While Index < byteLength
                Dim LeadByte As Integer = bytes(Index)
                Index += 1
                ' Bytes 1 to 127 map directly. A raw zero byte falls through to the Else branch
                ' and is rejected, because modified UTF-8 writes NUL as C0 80.
                If LeadByte > 0 AndAlso LeadByte < 128 Then
                    Result.Append(ChrW(LeadByte))
                ElseIf (LeadByte And &HE0) = &HC0 Then
                    If Index >= byteLength OrElse (bytes(Index) And &HC0) <> &H80 Then Throw New System.IO.InvalidDataException("NBT modified UTF-8 无效。")
                    Dim ch As Integer = ((LeadByte And &H1F) << 6) Or (bytes(Index) And &H3F)
                    Index += 1
                    ' C0 80 decodes to 0 and is allowed; any other result below 128 is an overlong
                    ' form.
                    If ch <> 0 AndAlso ch < 128 Then Throw New System.IO.InvalidDataException("NBT modified UTF-8 存在非法过长编码。")
                    Result.Append(ChrW(ch))
                ElseIf (LeadByte And &HF0) = &HE0 Then
                    If Index + 1 >= byteLength OrElse (bytes(Index) And &HC0) <> &H80 OrElse (bytes(Index + 1) And &HC0) <> &H80 Then Throw New System.IO.InvalidDataException("NBT modified UTF-8 无效。")
                    Dim ch As Integer = ((LeadByte And &HF) << 12) Or ((bytes(Index) And &H3F) << 6) Or (bytes(Index + 1) And &H3F)
                    Index += 2
                    If ch < 2048 Then Throw New System.IO.InvalidDataException("NBT modified UTF-8 存在非法过长编码。")
                    Result.Append(ChrW(ch))
                Else
                    Throw New System.IO.InvalidDataException("NBT modified UTF-8 无效。")
                End If
            Loop
            Return Result.ToString()
        End Function

        ''' <summary>
        ''' Reads the payload for a type byte the caller has already consumed. Each call counts as
        ''' one tag and charges 64 bytes; depth is the nesting level.
        ''' </summary>
        Public Function TagPayload(kind As SchematicNbtType, depth As Integer) As SchematicNbtTag
            Token.ThrowIfCancellationRequested()
            Tags += 1
            Charge(64)
            If Tags > MaxTags OrElse depth > MaxDepth Then Throw New System.IO.InvalidDataException("NBT 节点数量或深度超过限制。")
            Dim Value As Object
            Select Case kind
                Case SchematicNbtType.ByteTag
                    ' ByteValue fills Scratch(0) before the If reads it. The signed result is
                    ' stored as a Short, so 200 becomes -56.
                    Value = CShort(If(ByteValue() < 128, Scratch(0), Scratch(0) - 256))
                Case SchematicNbtType.ShortTag
                    Value = BitConverter.ToInt16(NumberBytes(2), 0)
                Case SchematicNbtType.IntTag
                    Value = IntValue()
                Case SchematicNbtType.LongTag
                    Value = BitConverter.ToInt64(NumberBytes(8), 0)
                Case SchematicNbtType.FloatTag
                    Value = BitConverter.ToSingle(NumberBytes(4), 0)
                Case SchematicNbtType.DoubleTag
                    Value = BitConverter.ToDouble(NumberBytes(8), 0)
                Case SchematicNbtType.StringTag
                    Value = StringValue()
                Case SchematicNbtType.ByteArrayTag
                    ' ArrayCount runs before the array is allocated, so the declared length is
                    ' validated first.
                    Dim bytes As Byte() = New Byte(ArrayCount(1) - 1) {}
                    ReadExact(bytes, bytes.Length)
                    Value = bytes
                Case SchematicNbtType.IntArrayTag
                    Dim ints As Integer() = New Integer(ArrayCount(4) - 1) {}
                    For Index = 0 To ints.Length - 1
                        ints(Index) = IntValue()
                    Next
                    Value = ints
                Case SchematicNbtType.LongArrayTag
                    Dim longs As Long() = New Long(ArrayCount(8) - 1) {}
                    For Index = 0 To longs.Length - 1
                        longs(Index) = BitConverter.ToInt64(NumberBytes(8), 0)
                    Next
                    Value = longs
                Case SchematicNbtType.ListTag
                    Dim elementType As SchematicNbtType = CType(ByteValue(), SchematicNbtType)
                    Dim count As Integer = IntValue()
                    ' The declared count must fit in the remaining tag budget. Element types above
                    ' LongArrayTag in the enum are rejected, and so are End-typed lists that are
                    ' not empty.
                    If count < 0 OrElse count > MaxTags - Tags OrElse elementType > SchematicNbtType.LongArrayTag OrElse (elementType = SchematicNbtType.EndTag AndAlso count <> 0) Then Throw New System.IO.InvalidDataException("NBT 列表类型或长度无效。")
                    ' Eight bytes per list slot are charged before any item is read.
                    Charge(CLng(count) * 8)
                    Dim list As New SchematicNbtList With {.ElementType = elementType}
                    For Index = 0 To count - 1
                        list.Items.Add(TagPayload(elementType, depth + 1))
                    Next
                    Value = list
                Case SchematicNbtType.CompoundTag
                    ' Keys compare ordinally. Entries are read until an End type byte, and a
                    ' duplicate name is rejected rather than overwriting the earlier entry.
                    Dim Map As New System.Collections.Generic.Dictionary(Of String, SchematicNbtTag)(StringComparer.Ordinal)
                    Do
                        Dim elementType As SchematicNbtType = CType(ByteValue(), SchematicNbtType)
                        If elementType = SchematicNbtType.EndTag Then Exit Do
                        Dim name As String = StringValue()
                        If Map.ContainsKey(name) Then Throw New System.IO.InvalidDataException("NBT Compound 包含重复名称。")
                        Map.Add(name, TagPayload(elementType, depth + 1))
                    Loop
                    Value = Map
                Case Else
                    Throw New System.IO.InvalidDataException("不支持的 NBT 类型。")
            End Select
            Return New SchematicNbtTag(kind, Value)
        End Function

    End Class

    ''' <summary>
    ''' Serializes a SchematicNbtTag tree as big-endian NBT with the reader's tag and depth limits,
    ''' so its output stays readable under those limits.
    ''' </summary>
    Private Class NbtWriter

        Private ReadOnly Output As System.IO.Stream
        Private ReadOnly Token As System.Threading.CancellationToken
        Private Tags As Integer

        Public Sub New(target As System.IO.Stream, cancellation As System.Threading.CancellationToken)
            Output = target
            Token = cancellation
        End Sub

        Public Sub ByteValue(value As Byte)
            Output.WriteByte(value)
        End Sub

        Private Sub NumberBytes(bytes As Byte())
            ' GetBytes returns host order; on a little-endian host the array is reversed to
            ' big-endian before it is written.
            If BitConverter.IsLittleEndian Then Array.Reverse(bytes)
            Output.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>
        ''' Nothing is written as an empty string. The length is computed in a first pass because
        ''' the length prefix comes before the bytes.
        ''' </summary>
        Public Sub StringValue(value As String)
            If value Is Nothing Then value = ""
            Dim byteLength As Long
            For Each ch In value
                ' Each UTF-16 unit is encoded on its own: 1 to 127 take one byte, 0 and up to 2047
                ' take two, and the rest take three, so a surrogate pair takes six bytes.
                Dim unit As Integer = AscW(ch) And &HFFFF
                byteLength += If(unit >= 1 AndAlso unit <= 127, 1, If(unit <= 2047, 2, 3))
            Next
            ' 65535 is the most the 16-bit length prefix can hold.
            If byteLength > 65535 Then Throw New System.IO.InvalidDataException("NBT 字符串超过 modified UTF-8 长度限制。")
            ByteValue(CByte(byteLength >> 8))
            ByteValue(CByte(byteLength And 255))
            For Each ch In value
                Dim unit As Integer = AscW(ch) And &HFFFF
                If unit >= 1 AndAlso unit <= 127 Then
                    ByteValue(CByte(unit))
                ElseIf unit <= 2047 Then
                    ' For example 233 becomes C3 A9, and 0 becomes C0 80, which the reader
                    ' accepts.
                    ByteValue(CByte(192 Or (unit >> 6)))
                    ByteValue(CByte(128 Or (unit And 63)))
                Else
                    ByteValue(CByte(224 Or (unit >> 12)))
                    ByteValue(CByte(128 Or ((unit >> 6) And 63)))
                    ByteValue(CByte(128 Or (unit And 63)))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Writes only the payload; the caller writes the type byte and the name.
        ''' </summary>
        Public Sub TagPayload(tag As SchematicNbtTag, depth As Integer)
            Token.ThrowIfCancellationRequested()
            Tags += 1
            If tag Is Nothing OrElse Tags > MaxTags OrElse depth > MaxDepth Then Throw New System.IO.InvalidDataException("NBT 节点数量或深度超过限制。")
            Select Case tag.Type
                Case SchematicNbtType.ByteTag
                    ' Keeps the low 8 bits, so a Short of -56 is written as 200, the inverse of
                    ' the reader.
                    ByteValue(CByte(CInt(tag.Value) And 255))
                Case SchematicNbtType.ShortTag
                    NumberBytes(BitConverter.GetBytes(CShort(tag.Value)))
                Case SchematicNbtType.IntTag
                    NumberBytes(BitConverter.GetBytes(CInt(tag.Value)))
                Case SchematicNbtType.LongTag
                    NumberBytes(BitConverter.GetBytes(CLng(tag.Value)))
                Case SchematicNbtType.FloatTag
                    NumberBytes(BitConverter.GetBytes(CSng(tag.Value)))
                Case SchematicNbtType.DoubleTag
                    NumberBytes(BitConverter.GetBytes(CDbl(tag.Value)))
                Case SchematicNbtType.StringTag
                    StringValue(CStr(tag.Value))
                Case SchematicNbtType.ByteArrayTag
                    Dim bytes As Byte() = DirectCast(tag.Value, Byte())
                    NumberBytes(BitConverter.GetBytes(bytes.Length))
                    Output.Write(bytes, 0, bytes.Length)
                Case SchematicNbtType.IntArrayTag
                    Dim ints As Integer() = DirectCast(tag.Value, Integer())
                    NumberBytes(BitConverter.GetBytes(ints.Length))
                    For Each item In ints
                        NumberBytes(BitConverter.GetBytes(item))
                    Next
                Case SchematicNbtType.LongArrayTag
                    Dim longs As Long() = DirectCast(tag.Value, Long())
                    NumberBytes(BitConverter.GetBytes(longs.Length))
                    For Each item In longs
                        NumberBytes(BitConverter.GetBytes(item))
                    Next
                Case SchematicNbtType.ListTag
                    Dim list As SchematicNbtList = DirectCast(tag.Value, SchematicNbtList)
                    ' These are the same checks the reader makes, so a list written here passes
                    ' them on read.
                    If list.Items.Count > MaxTags - Tags OrElse list.ElementType > SchematicNbtType.LongArrayTag OrElse (list.ElementType = SchematicNbtType.EndTag AndAlso list.Items.Count <> 0) Then Throw New System.IO.InvalidDataException("NBT 列表无效。")
                    ByteValue(CByte(list.ElementType))
                    NumberBytes(BitConverter.GetBytes(list.Items.Count))
                    For Each item In list.Items
                        ' Every item must carry the list's element type.
                        If item.Type <> list.ElementType Then Throw New System.IO.InvalidDataException("NBT 列表元素类型不一致。")
                        TagPayload(item, depth + 1)
                    Next
                Case SchematicNbtType.CompoundTag
                    For Each pair In DirectCast(tag.Value, System.Collections.Generic.Dictionary(Of String, SchematicNbtTag))
                        ' An End entry is refused, because its type byte would terminate the
                        ' compound early on read.
                        If pair.Value.Type = SchematicNbtType.EndTag Then Throw New System.IO.InvalidDataException("NBT Compound 包含非法 End。")
                        ByteValue(CByte(pair.Value.Type))
                        StringValue(pair.Key)
                        TagPayload(pair.Value, depth + 1)
                    Next
                    ' The End byte closes the compound.
                    ByteValue(0)
                Case Else
                    Throw New System.IO.InvalidDataException("不支持的 NBT 类型。")
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Write-only pass-through that counts bytes and throws before forwarding any write that would
    ''' push the total past Limit. Length and Position report the count so far.
    ''' </summary>
    Private NotInheritable Class LimitedWriteStream
        Inherits System.IO.Stream

        Private ReadOnly Inner As System.IO.Stream
        Private ReadOnly Limit As Long
        Private ReadOnly Token As System.Threading.CancellationToken
        Private Written As Long

        Public Sub New(target As System.IO.Stream, maximum As Long, cancellation As System.Threading.CancellationToken)
            Inner = target
            Limit = maximum
            Token = cancellation
        End Sub

        Public Overrides Sub Write(buffer As Byte(), offset As Integer, size As Integer)
            Token.ThrowIfCancellationRequested()
            ' Counted before forwarding, so a chunk over the limit never reaches Inner.
            Written += size
            If Written > Limit Then Throw New System.IO.InvalidDataException("投影输出超过大小限制。")
            Inner.Write(buffer, offset, size)
        End Sub

        Public Overrides Sub WriteByte(value As Byte)
            Token.ThrowIfCancellationRequested()
            Written += 1
            If Written > Limit Then Throw New System.IO.InvalidDataException("投影输出超过大小限制。")
            Inner.WriteByte(value)
        End Sub

        Public Overrides Sub Flush()
            Inner.Flush()
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return Written
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return Written
            End Get
            Set(value As Long)
                Throw New System.NotSupportedException()
            End Set
        End Property

        Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            Throw New System.NotSupportedException()
        End Function

        Public Overrides Function Seek(offset As Long, origin As System.IO.SeekOrigin) As Long
            Throw New System.NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New System.NotSupportedException()
        End Sub
    End Class

End Module
