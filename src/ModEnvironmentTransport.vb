' Shares a host's mod environment manifest with another client over the game's status-ping
' handshake. On the host side, EnvironmentSerialize turns a GameEnvironmentManifest into compact
' JSON and checks its own output with EnvironmentParseManifest. EnvironmentTryReplyAsync then
' answers any connection whose first packet carries the QueryMarker and a nonce in the
' server-address string. On the querying side, EnvironmentQueryAsync builds that handshake with
' EnvironmentBuildQueryHandshake, sends a status request, checks that the reply echoes its room
' and nonce, and parses the manifest under the same strict field, length and count rules. Both
' sides frame packets with VarInt length prefixes and the strict UTF-8 WireEncoding, and
' EnvironmentPortOwnedByProcess separately reads the Windows TCP listener tables.
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module ModEnvironmentTransport
    ''' <summary>
    ''' Upper bound of 2 MiB on a framed response body. Serialized manifests are kept 1024 bytes
    ''' below it and reply JSON 16 bytes below it, so the packet id and length prefix still fit.
    ''' </summary>
    Public Const EnvironmentMaximumBytes As Integer = 2097152
    ''' <summary>
    ''' Total budget for one query, covering the connect, the send and the response read. The reply
    ''' side uses its own 5-second limit.
    ''' </summary>
    Private Const QueryTimeoutMs As Integer = 8000
    ''' <summary>
    ''' Appended after a NUL in the handshake's host string. QueryNonce treats a connection as an
    ''' environment query only when the text after the first NUL starts with this marker followed by
    ''' a nonce.
    ''' </summary>
    Private Const QueryMarker As String = "rainbow-env-v1:"

    ''' <summary>
    ''' Windows IP Helper call. EnvironmentPortOwnedByProcess calls it first with a null buffer to
    ''' learn the size, then again to fill the table, using table class 3, the owner-PID listener
    ''' table.
    ''' </summary>
    <DllImport("iphlpapi.dll", SetLastError:=True)>
    Private Function GetExtendedTcpTable(table As IntPtr, ByRef size As Integer, order As Boolean,
                                         family As Integer, tableClass As Integer, reserved As UInteger) As UInteger
    End Function
    ''' <summary>
    ''' Writes no byte-order mark and sets throwOnInvalidBytes. Malformed UTF-8 in ReadWireString
    ''' therefore raises DecoderFallbackException, and an unpaired surrogate raises an encoder
    ''' exception, instead of either being replaced silently.
    ''' </summary>
    Private ReadOnly WireEncoding As New UTF8Encoding(False, True)
    ''' <summary>
    ''' Room names are 4 to 64 lowercase letters, digits and hyphens, and cannot start with a
    ''' hyphen. Both query sides check the room against this pattern before using it.
    ''' </summary>
    Friend ReadOnly RoomPattern As New Regex("^[a-z0-9][a-z0-9-]{3,63}$", RegexOptions.CultureInvariant)
    ''' <summary>
    ''' Exactly 32 lowercase hex digits, the shape that Guid.ToString("N") produces for the nonce in
    ''' EnvironmentQueryAsync.
    ''' </summary>
    Private ReadOnly NoncePattern As New Regex("^[a-f0-9]{32}$", RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Returns Nothing for a null manifest. Otherwise it returns compact JSON, or throws
    ''' InvalidDataException when a count or the byte budget is exceeded or when the result would
    ''' fail EnvironmentParseManifest.
    ''' </summary>
    Public Function EnvironmentSerialize(manifest As GameEnvironmentManifest) As String
        If manifest Is Nothing Then Return Nothing
        ' These caps match the parser: 4096 mods and 16 loaders. A null Mods or Loaders collection
        ' is rejected here rather than producing JSON the parser would refuse.
        If manifest.Mods Is Nothing OrElse manifest.Mods.Count > 4096 OrElse
           manifest.Loaders Is Nothing OrElse manifest.Loaders.Count > 16 _
           Then Throw New InvalidDataException("环境清单条目过多。")
        ' Starts at 1024 so the running total includes an allowance for the outer object. With the
        ' check below, all mod entries together may use at most 2097152 - 2048 = 2095104 bytes.
        Dim encodedBytes = 1024
        Dim mods As New JArray()
        For Each item In manifest.Mods
            ' Null entries and null or oversized dependency lists are rejected before any JSON is
            ' built for them. 512 is the parser's dependency cap.
            If item Is Nothing OrElse item.Dependencies Is Nothing OrElse item.Dependencies.Count > 512 _
                Then Throw New InvalidDataException("模组依赖条目过多。")
            Dim dependencies As New JArray()
            For Each dependency In item.Dependencies
                dependencies.Add(New JObject() From {
                    {"Id", dependency.Id},
                    {"VersionRange", dependency.VersionRange},
                    {"Required", dependency.Required},
                    {"Incompatible", dependency.Incompatible},
                    {"Side", dependency.Side},
                    {"OwnerId", dependency.OwnerId},
                    {"OwnerSide", dependency.OwnerSide},
                    {"Syntax", dependency.Syntax},
                    {"Complex", dependency.Complex},
                    {"Soft", dependency.Soft}
                })
            Next
            ' The property names must match exactly the set EnvironmentParseManifest requires,
            ' because RequireFields rejects any extra or missing property.
            Dim metadata = New JObject() From {
                {"RelativePath", item.RelativePath},
                {"Id", item.Id},
                {"Name", item.Name},
                {"Version", item.Version},
                {"Side", item.Side},
                {"Sha512", item.Sha512},
                {"Sha1", item.Sha1},
                {"Size", item.Size},
                {"Dependencies", dependencies},
                {"ProvidedIds", New JArray(item.ProvidedIds)},
                {"DeclaredIds", New JArray(item.DeclaredIds)},
                {"ProvidedVersions", JObject.FromObject(item.ProvidedVersions)},
                {"ProvidedSides", JObject.FromObject(item.ProvidedSides)},
                {"MetadataKinds", New JArray(item.MetadataKinds)},
                {"MetadataComplete", item.MetadataComplete},
                {"HasUnresolvedNestedMods", item.HasUnresolvedNestedMods}
            }
            ' Counts UTF-8 bytes of the compact form, not characters, so non-ASCII names use more
            ' of the budget. Failing here stops the loop before a huge array is built only to be
            ' rejected.
            encodedBytes += WireEncoding.GetByteCount(metadata.ToString(Formatting.None))
            If encodedBytes > EnvironmentMaximumBytes - 1024 Then _
                Throw New InvalidDataException("模组清单过大，无法通过房间共享。")
            mods.Add(metadata)
        Next
        Dim wire = New JObject() From {
            {"FormatVersion", manifest.FormatVersion},
            {"MinecraftVersion", manifest.MinecraftVersion},
            {"Loaders", JObject.FromObject(manifest.Loaders)},
            {"Mods", mods}
        }
        Dim result = wire.ToString(Formatting.None)
        ' The whole document is measured again because the wrapper fields and separators are not
        ' part of the running total.
        If WireEncoding.GetByteCount(result) > EnvironmentMaximumBytes - 1024 Then _
            Throw New InvalidDataException("模组清单过大，无法通过房间共享。")
        ' Runs the wire object through the parser so that a bad path, hash, side, over-long string
        ' or control character throws here on the host rather than at every peer. The parsed
        ' result is discarded.
        EnvironmentParseManifest(wire)
        Return result
    End Function

    ''' <summary>
    ''' Builds a status-ping handshake: packet id 0, protocol number 763, the server-address string,
    ''' the port as two big-endian bytes and next state 1. The whole body is then prefixed with its
    ''' VarInt length.
    ''' </summary>
    Public Function EnvironmentBuildQueryHandshake(roomHost As String, port As Integer, nonce As String) As Byte()
        ' Accepting only 32 lowercase hex digits keeps the marker text parseable by QueryNonce on
        ' the other side.
        If Not NoncePattern.IsMatch(nonce) Then Throw New ArgumentException("Invalid nonce.")
        Using body As New MemoryStream()
            WriteVarInt(body, 0)
            WriteVarInt(body, 763)
            ' The NUL separates the real host name from the marker and nonce. QueryNonce splits at
            ' the first NUL and requires at least one character before it.
            WriteWireString(body, roomHost & Chr(0) & QueryMarker & nonce)
            ' Example: port 8080 (0x1F90) is written as 0x1F then 0x90. Only the low 16 bits of
            ' port are sent.
            body.WriteByte(CByte((port >> 8) And 255))
            body.WriteByte(CByte(port And 255))
            WriteVarInt(body, 1)
            Return Frame(body.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Decodes a complete framed handshake and returns its nonce, or Nothing for any other packet,
    ''' including a plain handshake. The catches turn malformed VarInts and invalid UTF-8 into
    ''' Nothing rather than letting them throw.
    ''' </summary>
    Private Function QueryNonce(packet As Byte()) As String
        Try
            If packet Is Nothing OrElse packet.Length > 4096 Then Return Nothing
            Dim offset As Integer = 0
            ' VB evaluates the left operand first, so the length prefix is read and offset
            ' advanced before packet.Length - offset is computed. The prefix must therefore equal
            ' exactly the number of bytes after it, and the packet id that follows must be 0.
            If ReadVarInt(packet, offset) <> packet.Length - offset OrElse ReadVarInt(packet, offset) <> 0 Then Return Nothing
            ' The protocol number is read only to move past it; any value is accepted.
            ReadVarInt(packet, offset)
            Dim rawHost = ReadWireString(packet, offset, 1024)
            ' Skips the two port bytes without reading them. If they are missing, offset reaches
            ' the end and the check below returns Nothing.
            offset += 2
            ' Next state must be 1 and must be the last byte, so trailing data rejects the packet.
            If offset >= packet.Length OrElse ReadVarInt(packet, offset) <> 1 OrElse offset <> packet.Length Then Return Nothing
            Dim nullIndex = rawHost.IndexOf(Chr(0))
            ' Both a missing NUL and an empty host before the NUL (index 0) are refused.
            If nullIndex <= 0 Then Return Nothing
            Dim marker = rawHost.Substring(nullIndex + 1)
            If Not marker.StartsWith(QueryMarker, StringComparison.Ordinal) Then Return Nothing
            ' Everything after the marker must be the nonce alone; for example, 33 hex digits fail
            ' NoncePattern.
            Dim nonce = marker.Substring(QueryMarker.Length)
            Return If(NoncePattern.IsMatch(nonce), nonce, Nothing)
        Catch ex As InvalidDataException
            Return Nothing
        Catch ex As DecoderFallbackException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Validates received JSON into a GameEnvironmentManifest and throws InvalidDataException on
    ''' the first violation. It checks peers' manifests and also the serializer's own output.
    ''' </summary>
    Public Function EnvironmentParseManifest(wire As JObject) As GameEnvironmentManifest
        If wire Is Nothing Then Throw New InvalidDataException("缺少环境清单。")
        ' Requires exactly these four properties, no more and no fewer.
        RequireFields(wire, "FormatVersion", "MinecraftVersion", "Loaders", "Mods")
        ' FormatVersion must be the integer 1, and MinecraftVersion must be a string of at most
        ' 100 characters.
        Dim result As New GameEnvironmentManifest() With {.FormatVersion = CInt(RequireInteger(wire, "FormatVersion", 1, 1)), .MinecraftVersion = RequireString(wire, "MinecraftVersion", 100)}
        If String.IsNullOrWhiteSpace(result.MinecraftVersion) Then Throw New InvalidDataException("游戏版本为空。")
        ' Allows at most 16 loaders, with names up to 80 characters and versions up to 100.
        result.Loaders = ReadDictionary(wire("Loaders"), 16, 80, 100)
        Dim mods = RequireArray(wire("Mods"), 4096)
        ' The set compares names case-insensitively, so "A.jar" and "a.jar" count as the same file
        ' and the second one is rejected.
        Dim files As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each token In mods
            ' A non-object entry yields Nothing, which RequireFields then rejects.
            Dim modEntry = TryCast(token, JObject)
            RequireFields(modEntry, "RelativePath", "Id", "Name", "Version", "Side", "Sha512", "Sha1", "Size", "Dependencies", "ProvidedIds", "DeclaredIds", "ProvidedVersions", "ProvidedSides", "MetadataKinds", "MetadataComplete", "HasUnresolvedNestedMods")
            ' The path is checked for traversal and reserved names before anything else uses it.
            Dim relative = RequireString(modEntry, "RelativePath", 180)
            If Not IsSafeRelativeModName(relative) OrElse Not files.Add(relative) Then Throw New InvalidDataException("模组文件名无效或重复。")
            ' Hashes are lower-cased and must be exactly 128 or 40 hex digits. Size may be 0
            ' through 2147483648, one past Int32.MaxValue. Sides must be client, server, both or
            ' unknown.
            Dim item As New EnvironmentMod() With {
                .RelativePath = relative,
                .Id = RequireString(modEntry, "Id", 256),
                .Name = RequireString(modEntry, "Name", 256),
                .Version = RequireString(modEntry, "Version", 256),
                .Side = RequireSide(modEntry, "Side"),
                .Sha512 = RequireHash(modEntry, "Sha512", 128),
                .Sha1 = RequireHash(modEntry, "Sha1", 40),
                .Size = RequireInteger(modEntry, "Size", 0, 2147483648L),
                .MetadataComplete = RequireBoolean(modEntry, "MetadataComplete"),
                .HasUnresolvedNestedMods = RequireBoolean(modEntry, "HasUnresolvedNestedMods")
            }
            ' Each list holds up to 256 ids, each a string of at most 256 characters; non-string
            ' elements throw.
            For Each id In RequireArray(modEntry("ProvidedIds"), 256) : item.ProvidedIds.Add(TokenString(id, 256)) : Next
            For Each id In RequireArray(modEntry("DeclaredIds"), 256) : item.DeclaredIds.Add(TokenString(id, 256)) : Next
            ' Dictionary keys compare case-insensitively, so two ids differing only in case are
            ' rejected even though the JSON parser accepted them as distinct properties.
            item.ProvidedVersions = ReadDictionary(modEntry("ProvidedVersions"), 256, 256, 256)
            item.ProvidedSides = ReadDictionary(modEntry("ProvidedSides"), 256, 256, 16)
            ' ProvidedSides values get the same four-value check as RequireSide, which
            ' ReadDictionary does not apply on its own.
            For Each value In item.ProvidedSides.Values
                If Not {"client", "server", "both", "unknown"}.Contains(value) Then Throw New InvalidDataException("未知模组环境。")
            Next
            For Each kind In RequireArray(modEntry("MetadataKinds"), 16) : item.MetadataKinds.Add(TokenString(kind, 80)) : Next
            ' Dependencies are capped at 512, matching EnvironmentSerialize, and each must carry
            ' exactly the ten listed properties.
            For Each dependencyToken In RequireArray(modEntry("Dependencies"), 512)
                Dim dependency = TryCast(dependencyToken, JObject)
                RequireFields(dependency, "Id", "VersionRange", "Required", "Incompatible", "Side", "OwnerId", "OwnerSide", "Syntax", "Complex", "Soft")
                item.Dependencies.Add(New EnvironmentDependency() With {
                    .Id = RequireString(dependency, "Id", 256),
                    .VersionRange = RequireString(dependency, "VersionRange", 1024),
                    .Required = RequireBoolean(dependency, "Required"),
                    .Incompatible = RequireBoolean(dependency, "Incompatible"),
                    .Side = RequireSide(dependency, "Side"),
                    .OwnerId = RequireString(dependency, "OwnerId", 256),
                    .OwnerSide = RequireSide(dependency, "OwnerSide"),
                    .Syntax = RequireString(dependency, "Syntax", 40),
                    .Complex = RequireBoolean(dependency, "Complex"),
                    .Soft = RequireBoolean(dependency, "Soft")
                })
            Next
            result.Mods.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Accepts a forward-slash relative path ending in .jar, such as "sub/a.jar". It rejects
    ''' "../a.jar", "a/./b.jar", "sub//a.jar", "sub\a.jar", "nul.jar" and "com1.txt/a.jar".
    ''' </summary>
    Private Function IsSafeRelativeModName(name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) OrElse name.Contains("\") OrElse Path.IsPathRooted(name) _
            OrElse Not name.EndsWith(".jar", StringComparison.OrdinalIgnoreCase) Then Return False
        ' Empty segments catch leading, trailing and doubled slashes.
        For Each segment In name.Split("/"c)
            ' Trailing dots and spaces are refused because Windows trims them from file names,
            ' which would let two different strings name the same file. Reserved device names
            ' match with or without an extension.
            If segment = "" OrElse segment = "." OrElse segment = ".." OrElse
               segment.EndsWith(".", StringComparison.Ordinal) OrElse
               segment.EndsWith(" ", StringComparison.Ordinal) OrElse
               segment.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
               Regex.IsMatch(segment, "\A(CON|PRN|AUX|NUL|COM[1-9]|LPT[1-9])(?:\.|\z)", RegexOptions.IgnoreCase) _
                Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Parses exactly one JSON object, with depth capped at 12 and duplicate property names treated
    ''' as errors.
    ''' </summary>
    Private Function ParseObject(json As String) As JObject
        ' DateParseHandling.None keeps date-looking text as strings. Without it, TokenString would
        ' see a Date token and reject a valid string field.
        Using reader As New StringReader(json), jsonReader As New JsonTextReader(reader) With {.MaxDepth = 12, .DateParseHandling = DateParseHandling.None}
            Dim result = JObject.Load(jsonReader, New JsonLoadSettings() With {.DuplicatePropertyNameHandling = DuplicatePropertyNameHandling.Error})
            ' Content after the object is rejected; trailing whitespace alone is not.
            If jsonReader.Read() Then Throw New InvalidDataException("Trailing JSON.")
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Requires value to be a JObject with exactly the named properties; a missing name, an extra
    ''' property or a Nothing object all throw. A JSON null counts as present here, and the typed
    ''' readers reject it afterwards.
    ''' </summary>
    Private Sub RequireFields(value As JObject, ParamArray fields As String())
        If value Is Nothing OrElse value.Properties().Count() <> fields.Length OrElse fields.Any(Function([field]) value([field]) Is Nothing) _
            Then Throw New InvalidDataException("环境清单字段不受支持。")
    End Sub

    Private Function RequireString(value As JObject, [field] As String, limit As Integer) As String
        Return TokenString(value([field]), limit)
    End Function

    ''' <summary>
    ''' Length is measured in UTF-16 characters, not bytes. Control characters include NUL, tab and
    ''' newline.
    ''' </summary>
    Private Function TokenString(value As JToken, limit As Integer) As String
        If value Is Nothing OrElse value.Type <> JTokenType.String Then Throw New InvalidDataException("Invalid string.")
        Dim result = value.Value(Of String)()
        If result.Length > limit OrElse result.Any(AddressOf Char.IsControl) Then Throw New InvalidDataException("Invalid string length or control character.")
        Return result
    End Function

    ''' <summary>
    ''' Only a JSON integer token is accepted, so 1.0 or "1" fail. Both bounds are inclusive.
    ''' </summary>
    Private Function RequireInteger(value As JObject, [field] As String, minimum As Long, maximum As Long) As Long
        If value([field]) Is Nothing OrElse value([field]).Type <> JTokenType.Integer Then Throw New InvalidDataException("Invalid integer.")
        Dim result = value([field]).Value(Of Long)()
        If result < minimum OrElse result > maximum Then Throw New InvalidDataException("Integer out of range.")
        Return result
    End Function

    Private Function RequireBoolean(value As JObject, [field] As String) As Boolean
        If value([field]) Is Nothing OrElse value([field]).Type <> JTokenType.Boolean Then Throw New InvalidDataException("Invalid boolean.")
        Return value([field]).Value(Of Boolean)()
    End Function

    ''' <summary>
    ''' Side values are case-sensitive, so "Client" is rejected.
    ''' </summary>
    Private Function RequireSide(value As JObject, [field] As String) As String
        Dim result = RequireString(value, [field], 16)
        If Not {"client", "server", "both", "unknown"}.Contains(result) Then Throw New InvalidDataException("未知模组环境。")
        Return result
    End Function

    ''' <summary>
    ''' Reads the string with the target length as its limit, then lower-cases it, so upper-case hex
    ''' is accepted and stored in lower case. The length must match exactly.
    ''' </summary>
    Private Function RequireHash(value As JObject, [field] As String, length As Integer) As String
        Dim result = RequireString(value, [field], length).ToLowerInvariant()
        If result.Length <> length OrElse result.Any(Function(ch) Not "0123456789abcdef".Contains(ch)) Then Throw New InvalidDataException("模组哈希无效。")
        Return result
    End Function

    ''' <summary>
    ''' Throws for Nothing, a non-array token or more than maximum elements.
    ''' </summary>
    Private Function RequireArray(value As JToken, maximum As Integer) As JArray
        Dim result = TryCast(value, JArray)
        If result Is Nothing OrElse result.Count > maximum Then Throw New InvalidDataException("Invalid collection.")
        Return result
    End Function

    ''' <summary>
    ''' Every key and value goes through the TokenString limits. The result ignores key case, which
    ''' is why duplicates are checked here as well as in the JSON parser.
    ''' </summary>
    Private Function ReadDictionary(value As JToken, maximum As Integer, keyLimit As Integer, valueLimit As Integer) As Dictionary(Of String, String)
        Dim source = TryCast(value, JObject)
        If source Is Nothing OrElse source.Count > maximum Then Throw New InvalidDataException("Invalid dictionary.")
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each item In source.Properties()
            ' Wrapping the name in a JValue turns it into a string token, so TokenString can apply
            ' its length and control-character checks.
            Dim key = TokenString(New JValue(item.Name), keyLimit)
            If result.ContainsKey(key) Then Throw New InvalidDataException("Duplicate dictionary key.")
            result.Add(key, TokenString(item.Value, valueLimit))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds the result for cases where no usable manifest was obtained and the reason is reported
    ''' to the user instead of thrown.
    ''' </summary>
    Private Function Unavailable(message As String) As EnvironmentQueryResult
        Return New EnvironmentQueryResult() With {.Available = False, .Message = message}
    End Function

    ''' <summary>
    ''' Reads Exception on a faulted task so its failure counts as observed. Successful and
    ''' cancelled tasks skip the continuation. Used for the connect task that is abandoned after a
    ''' timeout.
    ''' </summary>
    Private Sub ObserveFault(task As Task)
        task.ContinueWith(Sub(failed As Task)
                              Dim ignored = failed.Exception
                          End Sub, TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously)
    End Sub

    ''' <summary>
    ''' Prefixes body with its VarInt length; for example, a 300-byte body gets 0xAC 0x02 in front.
    ''' </summary>
    Private Function Frame(body As Byte()) As Byte()
        Using result As New MemoryStream()
            WriteVarInt(result, body.Length)
            result.Write(body, 0, body.Length)
            Return result.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The length prefix counts UTF-8 bytes, not characters.
    ''' </summary>
    Private Sub WriteWireString(stream As Stream, value As String)
        Dim data = WireEncoding.GetBytes(value)
        WriteVarInt(stream, data.Length)
        stream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Writes seven bits per byte, low group first, with the high bit set when more bytes follow.
    ''' 300 becomes 0xAC 0x02, and 0 becomes a single 0x00.
    ''' </summary>
    Private Sub WriteVarInt(stream As Stream, value As Integer)
        If value < 0 Then Throw New InvalidDataException("Negative length.")
        Do
            Dim part As Integer = value And 127
            value = value >> 7
            stream.WriteByte(CByte(part Or If(value > 0, 128, 0)))
        Loop While value > 0
    End Sub

    ''' <summary>
    ''' Reads at most five bytes and advances offset past them; 0xAC 0x02 decodes to 44 + 2 * 128 =
    ''' 300.
    ''' </summary>
    Private Function ReadVarInt(bytes As Byte(), ByRef offset As Integer) As Integer
        Dim result As UInteger = 0UI
        Dim shift As Integer = 0
        Do
            If offset >= bytes.Length Then Throw New InvalidDataException("Truncated VarInt.")
            Dim current = bytes(offset)
            offset += 1
            ' On the fifth byte only the low three bits may be set. This caps the value at 2^31 -
            ' 1, so CInt never sees a negative or overflowing number, and it also rules out a
            ' continuation bit on that byte.
            If shift = 4 AndAlso current > 7 Then Throw New InvalidDataException("VarInt overflow.")
            result = result Or (CUInt(current And 127) << (7 * shift))
            If (current And 128) = 0 Then Return CInt(result)
            shift += 1
        Loop While shift <= 4
        Throw New InvalidDataException("Invalid VarInt.")
    End Function

    ''' <summary>
    ''' Rejects a declared length above maximum or beyond the buffer before decoding, and leaves
    ''' offset just after the string.
    ''' </summary>
    Private Function ReadWireString(bytes As Byte(), ByRef offset As Integer, maximum As Integer) As String
        Dim count = ReadVarInt(bytes, offset)
        If count > maximum OrElse count > bytes.Length - offset Then Throw New InvalidDataException("Invalid string length.")
        Dim result = WireEncoding.GetString(bytes, offset, count)
        offset += count
        Return result
    End Function

    ''' <summary>
    ''' Returns True when an IPv4 or IPv6 TCP listener on port belongs to processId. Any failure to
    ''' read the tables gives False.
    ''' </summary>
    Public Function EnvironmentPortOwnedByProcess(port As Integer, processId As Integer) As Boolean
        If port < 1 OrElse port > 65535 OrElse processId <= 0 Then Return False
        Try
            ' 2 and 23 are AF_INET and AF_INET6.
            For Each family In {2, 23}
                Dim required As Integer = 0
                GetExtendedTcpTable(IntPtr.Zero, required, False, family, 3, 0)
                ' The first call only reports the size needed. A size below the 4-byte count
                ' header or above 16 MiB skips this family.
                If required < 4 OrElse required > 16777216 Then Continue For
                Dim table = Marshal.AllocHGlobal(required)
                Try
                    ' A non-zero result, such as when the table grows between the two calls, skips
                    ' the family. Finally still frees the buffer.
                    If GetExtendedTcpTable(table, required, False, family, 3, 0) <> 0 Then Continue For
                    Dim count = Marshal.ReadInt32(table)
                    ' The IPv4 owner-PID row is six 4-byte fields (24 bytes), with the local port
                    ' at offset 8 and the PID at 20. The IPv6 row is 56 bytes, with the local port
                    ' at 20 and the PID at 52.
                    Dim rowSize = If(family = 2, 24, 56)
                    ' A count larger than the number of rows the buffer can hold is treated as
                    ' unreadable, so the loop never reads past the allocation.
                    If count < 0 OrElse count > (required - 4) \ rowSize Then Continue For
                    For index = 0 To count - 1
                        Dim row = IntPtr.Add(table, 4 + index * rowSize)
                        Dim portOffset = If(family = 2, 8, 20)
                        Dim processOffset = If(family = 2, 20, 52)
                        ' The port sits in network byte order in the first two bytes of its field,
                        ' so byte 0 is the high byte: 0x1F, 0x90 gives 8080.
                        Dim localPort = Marshal.ReadByte(row, portOffset) * 256 + Marshal.ReadByte(row, portOffset + 1)
                        If localPort = port AndAlso Marshal.ReadInt32(row, processOffset) = processId Then Return True
                    Next
                Finally
                    Marshal.FreeHGlobal(table)
                End Try
            Next
        Catch ex As DllNotFoundException
            Return False
        Catch ex As EntryPointNotFoundException
            Return False
        Catch ex As ArgumentException
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Host side. Returns False without touching the stream when initialPacket is not an
    ''' environment query. Otherwise it reads the status request and writes one status reply
    ''' carrying this room, the echoed nonce and the manifest. Failures after that point throw.
    ''' </summary>
    Public Async Function EnvironmentTryReplyAsync(stream As Stream, initialPacket As Byte(), room As String, manifestJson As String, token As CancellationToken) As Task(Of Boolean)
        Dim nonce = QueryNonce(initialPacket)
        If nonce Is Nothing Then Return False
        If Not RoomPattern.IsMatch(room) Then Throw New InvalidDataException("Invalid room.")
        Using timeout = CancellationTokenSource.CreateLinkedTokenSource(token)
            ' Allows five seconds for the whole exchange. Closing the stream on cancellation makes
            ' a blocked read or write fail instead of waiting.
            timeout.CancelAfter(5000)
            Using timeout.Token.Register(Sub() stream.Close())
                Dim request = Await ReadPacketAsync(stream, 16, timeout.Token).ConfigureAwait(False)
                ' Expects the one-byte status request body, packet id 0 with no payload, which
                ' EnvironmentQueryAsync sends as {1, 0}.
                If request.Length <> 1 OrElse request(0) <> 0 Then Throw New InvalidDataException("Invalid environment request.")
                ' A null manifestJson becomes JSON null, which the querier reports as the host
                ' being unable to confirm its environment. Otherwise the text is parsed so it is
                ' embedded as an object rather than a string.
                Dim environment As JToken = If(manifestJson Is Nothing, DirectCast(JValue.CreateNull(), JToken), ParseObject(manifestJson))
                ' Keeps the ordinary status-reply fields alongside the rainbowEnvironment
                ' envelope; the querier reads only the envelope.
                Dim response = (New JObject() From {
                    {"version", New JObject() From {{"name", "RainbowCity environment"}, {"protocol", 763}}},
                    {"players", New JObject() From {{"max", 0}, {"online", 0}}},
                    {"description", New JObject() From {{"text", "RainbowCity environment manifest"}}},
                    {"rainbowEnvironment", New JObject() From {{"protocol", 1}, {"room", room}, {"nonce", nonce}, {"manifest", environment}}}
                }).ToString(Formatting.None)
                ' Leaves 16 bytes of the frame budget for the packet id and the string length
                ' prefix, so the reply stays within the querier's ReadPacketAsync limit of
                ' EnvironmentMaximumBytes.
                If WireEncoding.GetByteCount(response) > EnvironmentMaximumBytes - 16 Then Throw New InvalidDataException("环境清单过大。")
                Using body As New MemoryStream()
                    WriteVarInt(body, 0)
                    WriteWireString(body, response)
                    Dim packet = Frame(body.ToArray())
                    Await stream.WriteAsync(packet, 0, packet.Length, timeout.Token).ConfigureAwait(False)
                End Using
                Await stream.FlushAsync(timeout.Token).ConfigureAwait(False)
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads the VarInt frame length one byte at a time, allowing at most five bytes. It then reads
    ''' exactly that many bytes, looping because ReadAsync may return fewer than requested.
    ''' </summary>
    Private Async Function ReadPacketAsync(stream As Stream, maximum As Integer, token As CancellationToken) As Task(Of Byte())
        Dim header As New List(Of Byte)()
        Dim current(0) As Byte
        Do
            If Await stream.ReadAsync(current, 0, 1, token).ConfigureAwait(False) <> 1 Then Throw New EndOfStreamException()
            header.Add(current(0))
            If header.Count > 5 Then Throw New InvalidDataException("Invalid frame.")
        Loop While (current(0) And 128) <> 0

        Dim offset As Integer = 0
        Dim length = ReadVarInt(header.ToArray(), offset)
        ' Zero-length frames are rejected, as well as frames above maximum.
        If length < 1 OrElse length > maximum Then Throw New InvalidDataException("Frame too large.")
        Dim result(length - 1) As Byte
        Dim received As Integer = 0
        Do While received < length
            Dim readCount = Await stream.ReadAsync(result, received, length - received, token).ConfigureAwait(False)
            ' A zero-byte read means the peer closed the connection before the frame was complete.
            If readCount = 0 Then Throw New EndOfStreamException()
            received += readCount
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Querier side. Exceptions of the caught types become an Unavailable result with a message,
    ''' and a missing envelope or a null manifest is also reported as unavailable. An invalid room
    ''' or roomHost throws before connecting, and cancellation of the caller's own token propagates.
    ''' </summary>
    Public Async Function EnvironmentQueryAsync(connectHost As String, port As Integer, room As String, roomHost As String, token As CancellationToken) As Task(Of EnvironmentQueryResult)
        ' roomHost must fit a 253-character host name and contain no NUL, space or slash. A NUL
        ' would move the split point QueryNonce uses to find the marker.
        If Not RoomPattern.IsMatch(room) OrElse roomHost.Length > 253 OrElse roomHost.IndexOfAny({Chr(0), " "c, "/"c, "\"c}) >= 0 Then Throw New ArgumentException("房间地址格式不正确。")
        ' Generated fresh for each query. The host must echo it back, which ties the reply to this
        ' request.
        Dim nonce = Guid.NewGuid().ToString("N")
        Using timeoutSource = CancellationTokenSource.CreateLinkedTokenSource(token)
            timeoutSource.CancelAfter(QueryTimeoutMs)
            Using client As New TcpClient()
                ' Closing the client on timeout aborts whichever connect, write or read is
                ' pending.
                Using timeoutSource.Token.Register(Sub() client.Close())
                    Try
                        Dim connect = client.ConnectAsync(connectHost, port)
                        ' Task.Delay with an infinite time completes only when the timeout token
                        ' cancels, so whichever task finishes first decides between connected and
                        ' timed out.
                        Dim completed = Await Task.WhenAny(connect, Task.Delay(Timeout.Infinite, timeoutSource.Token)).ConfigureAwait(False)
                        ' The abandoned connect task may still fault later, so ObserveFault marks
                        ' that failure as observed before the cancellation is thrown.
                        If completed IsNot connect Then ObserveFault(connect) : timeoutSource.Token.ThrowIfCancellationRequested()
                        ' Rethrows a connect failure such as SocketException so the catch below
                        ' handles it.
                        Await connect.ConfigureAwait(False)
                        Dim stream = client.GetStream()
                        Dim handshake = EnvironmentBuildQueryHandshake(roomHost, port, nonce)
                        ' Status request frame: length 1, packet id 0.
                        Dim request() As Byte = {1, 0}
                        Await stream.WriteAsync(handshake, 0, handshake.Length, timeoutSource.Token).ConfigureAwait(False)
                        Await stream.WriteAsync(request, 0, request.Length, timeoutSource.Token).ConfigureAwait(False)
                        Dim response = Await ReadPacketAsync(stream, EnvironmentMaximumBytes, timeoutSource.Token).ConfigureAwait(False)
                        Dim offset As Integer = 0
                        ' The packet id must be 0, and the string must end exactly at the end of
                        ' the frame.
                        If ReadVarInt(response, offset) <> 0 Then Throw New InvalidDataException("不是环境清单响应。")
                        Dim json = ReadWireString(response, offset, EnvironmentMaximumBytes)
                        If offset <> response.Length Then Throw New InvalidDataException("环境清单响应格式不正确。")
                        ' A reply without a rainbowEnvironment object, such as an ordinary game
                        ' server's status, means the host does not share a manifest.
                        Dim envelope = TryCast(ParseObject(json)("rainbowEnvironment"), JObject)
                        If envelope Is Nothing Then Return Unavailable("房主使用的启动器未提供环境清单，无法检查是否匹配。")
                        RequireFields(envelope, "protocol", "room", "nonce", "manifest")
                        ' Room and nonce must match what was sent, so a stale or foreign reply is
                        ' rejected as invalid data.
                        If CInt(RequireInteger(envelope, "protocol", 1, 1)) <> 1 OrElse RequireString(envelope, "room", 64) <> room OrElse RequireString(envelope, "nonce", 32) <> nonce _
                            Then Throw New InvalidDataException("环境清单与当前房间或请求不匹配。")
                        ' JSON null is the host's explicit "no manifest" signal, kept distinct
                        ' from a malformed manifest.
                        If envelope("manifest").Type = JTokenType.Null Then Return Unavailable("房主当前无法确认游戏环境，未共享模组清单。")
                        ' A non-object manifest becomes Nothing and fails inside
                        ' EnvironmentParseManifest.
                        Dim manifest = EnvironmentParseManifest(TryCast(envelope("manifest"), JObject))
                        Return New EnvironmentQueryResult() With {.Available = True, .Manifest = manifest, .Message = "已取得房主环境清单。"}
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse
                                               TypeOf ex Is SocketException OrElse TypeOf ex Is OperationCanceledException OrElse
                                               TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is JsonException OrElse
                                               TypeOf ex Is ArgumentException OrElse TypeOf ex Is OverflowException
                        ' Cancellation by the caller takes precedence over the fallback result.
                        ' After this check, a cancelled timeoutSource points to the 8-second
                        ' limit.
                        token.ThrowIfCancellationRequested()
                        Return Unavailable(If(timeoutSource.IsCancellationRequested, "获取房主环境超时，无法检查是否匹配。", "未能获取有效的房主环境清单，无法检查是否匹配。"))
                    End Try
                End Using
            End Using
        End Using
    End Function
End Module
