Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports PCL
Imports Xunit

''' <summary>
''' xUnit builds a new instance of this class for each test, so Roots holds only the folders made
''' during that test, and Dispose removes them when the test ends.
''' </summary>
Public Class EnvironmentTests
    Implements IDisposable

    ''' <summary>
    ''' Every folder NewRoot has made, kept so that Dispose can delete each one recursively.
    ''' </summary>
    Private ReadOnly Roots As New List(Of String)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each root In Roots
            Directory.Delete(root, True)
        Next
    End Sub

    ''' <summary>
    ''' Makes a unique folder under the temp directory, named from a GUID in "N" format (32 hex
    ''' digits, no hyphens). It creates the empty mods subfolder up front because Jar, the discovery
    ''' scans and EnvironmentInspect all work below it.
    ''' </summary>
    Private Function NewRoot() As String
        Dim root = Path.Combine(Path.GetTempPath(), "pcl-env-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "mods"))
        Roots.Add(root)
        Return root
    End Function

    ''' <summary>Writes mods/relative as a zip of name/text pairs; single quotes in the text become double quotes.</summary>
    Private Shared Sub Jar(root As String, relative As String, ParamArray entries As String())
        ' Entries come in pairs: an even index is an entry name and the next index is its text.
        ' For example, ("fabric.mod.json", "{'id':'a'}") writes one entry whose text is
        ' {"id":"a"}.
        Dim file = Path.Combine(root, "mods", relative)
        ' Creates the parent folder so that a relative path such as "sub/a.jar" can be written.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Using zip = ZipFile.Open(file, ZipArchiveMode.Create)
            For i = 0 To entries.Length - 1 Step 2
                Using writer As New StreamWriter(zip.CreateEntry(entries(i)).Open())
                    ' Swapping the quotes lets the tests write JSON and TOML inline without
                    ' doubling every quote.
                    writer.Write(entries(i + 1).Replace("'"c, """"c))
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' EnvironmentInspect takes its loaders as a map from loader name to version; every test here
    ''' passes a single loader.
    ''' </summary>
    Private Shared Function Loaders(name As String, version As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {{name, version}}
    End Function

    <Fact>
    Public Sub PreflightRulesOverFabricAndForgeJars()
        Dim root = NewRoot()
        ' The 'breaks' entry with '*' matches any installed gamma, so gamma's version '1' does not
        ' matter.
        Jar(root, "alpha.jar", "fabric.mod.json", "{'schemaVersion':1,'id':'alpha','version':'1.0.0','depends':{'beta':'>=2.0'},'breaks':{'gamma':'*'}}")
        Jar(root, "beta.jar", "fabric.mod.json", "{'schemaVersion':1,'id':'beta','version':'1.5.0'}")
        ' Same id and version as beta.jar under a different file name; only the id can make this a
        ' duplicate.
        Jar(root, "beta-copy.jar", "fabric.mod.json", "{'schemaVersion':1,'id':'beta','version':'1.5.0'}")
        Jar(root, "gamma.jar", "fabric.mod.json", "{'schemaVersion':1,'id':'gamma','version':'1'}")
        ' A Forge jar whose version comes from the manifest; under Fabric it is a loader mismatch.
        Jar(root, "delta.jar", "META-INF/MANIFEST.MF", "Implementation-Version: 3.1" & vbLf,
            "META-INF/mods.toml", "[[mods]]" & vbLf & "modId='delta' # id" & vbLf & "version='${file.jarVersion}'" & vbLf &
            "[[dependencies.delta]]" & vbLf & "modId='forge'" & vbLf & "mandatory=true" & vbLf & "versionRange='[47,)'")
        ' An unreadable jar makes the scope unknown, so a missing dependency is only a warning.
        File.WriteAllText(Path.Combine(root, "mods", "broken.jar"), "this is not a zip archive at all")
        ' The scope is Minecraft 1.20.1 with Fabric 0.15.0 as the only loader, so a Forge-only jar
        ' cannot load.
        Dim manifest = EnvironmentInspect(root, "1.20.1", Loaders("fabric", "0.15.0"))
        ' The ${file.jarVersion} placeholder in mods.toml is filled from the manifest's
        ' Implementation-Version. Finding "delta" at all also shows that the trailing TOML comment
        ' after modId is ignored.
        Assert.Equal("3.1", manifest.Mods.Single(Function(m) m.Id = "delta").Version)
        ' Each finding is flattened to "severity:code:modid" and sorted, so the assertion does not
        ' depend on the order EnvironmentPreflight reports in.
        Dim found = EnvironmentPreflight(manifest).Select(Function(f) f.Severity & ":" & f.Code & ":" & f.ModId).OrderBy(Function(s) s)
        Assert.Equal({"error:dependency_incompatible:alpha", "error:dependency_version:alpha", "error:duplicate_mod:beta",
                      "error:jar_unreadable:", "error:loader_mismatch:delta", "warning:dependency_missing:delta"}, found)
    End Sub

    <Fact>
    Public Sub InspectFlagsMetadataOfTheWrongShapePerJar()
        Dim root = NewRoot()
        ' Valid JSON whose top level, entries or nested-jar list are not objects.
        Jar(root, "quilt.jar", "quilt.mod.json", "['quilt_loader']")
        Jar(root, "quilt-provides.jar", "quilt.mod.json", "{'schema_version':1,'quilt_loader':{'id':'qlt','version':'1','provides':[[1]]}}")
        Jar(root, "legacy.jar", "mcmod.info", "3")
        Jar(root, "legacy-list.jar", "mcmod.info", "[1,{'modid':'old','version':'1'}]")
        Jar(root, "fabric.jar", "fabric.mod.json", "{'schemaVersion':1,'id':'fab','version':'1','jars':['inner.jar']}")
        Jar(root, "forge.jar", "META-INF/mods.toml", "[[mods]]" & vbLf & "modId='frg'" & vbLf & "version='1'", "META-INF/jarjar/metadata.json", "[{'path':'inner.jar'}]")
        Jar(root, "forge-list.jar", "META-INF/mods.toml", "[[mods]]" & vbLf & "modId='frg2'" & vbLf & "version='1'", "META-INF/jarjar/metadata.json", "{'jars':['inner.jar']}")
        Dim manifest = EnvironmentInspect(root, "1.20.1", Loaders("forge", "47.2.0"))
        ' Empty ids come from jars whose metadata gave no usable mod and are filtered out. "old"
        ' survives even though the first element of its list is the number 1.
        Assert.Equal({"fab", "frg", "frg2", "old", "qlt"}, manifest.Mods.Select(Function(m) m.Id).Where(Function(id) id <> "").OrderBy(Function(id) id))
        Dim found = EnvironmentPreflight(manifest).Select(Function(f) f.Severity & ":" & f.Code).OrderBy(Function(s) s)
        ' Only codes containing "metadata" are compared, so other findings from this Forge scope
        ' do not change the count of five warnings.
        Assert.Equal({"warning:metadata_unknown", "warning:metadata_unreadable", "warning:metadata_unreadable", "warning:nested_metadata_unknown", "warning:nested_metadata_unknown"}, found.Where(Function(s) s.Contains("metadata")))
    End Sub

    <Fact>
    Public Sub InspectFollowsEachLoadersDiscoveryRules()
        ' Each name is written as a non-zip file because only discovery by path is under test. The
        ' paths are sorted ordinally, so '.' (46) and digits sort before 'C' (67), which sorts
        ' before 'a' (97); that is why "C.JAR" comes before "a.jar".
        Dim Scan = Function(loader As String, mc As String, names As String())
                       Dim root = NewRoot()
                       For Each name In names
                           ' Names such as "sub/e.jar" need their subfolder created before the
                           ' file can be written.
                           Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, "mods", name)))
                           File.WriteAllText(Path.Combine(root, "mods", name), "not a zip")
                       Next
                       Return EnvironmentInspect(root, mc, Loaders(loader, "1")).Mods.Select(Function(m) m.RelativePath).OrderBy(Function(s) s, StringComparer.Ordinal)
                   End Function
        ' The names cover extension case, a dot-file, a plain subfolder, a wildcard version
        ' folder, another game version's folder, a folder ending in .disabled, and a folder named
        ' exactly 1.12.2.
        Dim files = {"a.jar", "C.JAR", ".h.jar", "sub/e.jar", "1.20.x/f.jar", "1.19/g.jar", "x.disabled/h.jar", "1.12.2/i.jar"}
        ' Legacy Forge: any extension case, and only the folder named as the game version.
        Assert.Equal({".h.jar", "1.12.2/i.jar", "C.JAR", "a.jar"}, Scan("forge", "1.12.2", files))
        ' Fabric: lowercase .jar, no dot-files, no subfolders.
        Assert.Equal({"a.jar"}, Scan("fabric", "1.20.1", files))
        ' Quilt: subfolders too, version-named ones only when they match, none ending in .disabled.
        Assert.Equal({"1.20.x/f.jar", "a.jar", "sub/e.jar"}, Scan("quilt", "1.20.1", files))
    End Sub

    <Fact>
    Public Sub VersionRangesMatchForEachSyntax()
        ' Each case is (version, range, syntax) with the expected answer. Nothing means the match
        ' cannot be decided: an empty version, an unresolved placeholder, a wildcard mixed with a
        ' comparator, a prerelease against a plain range, Quilt object syntax under fabric, a bare
        ' Maven version, or an unknown syntax. The caret keeps the first non-zero part fixed:
        ' ^1.2.3 allows 1.9 but not 2.0, ^0.4.1 rejects 0.5.0, and ^0.0.3 rejects 0.0.4. A bare
        ' Quilt "1.2" accepts 1.9 but not 2.0.
        Dim cases As (String(), Boolean?)() = {
            ({"1.20.1", "*", "fabric"}, True), ({"", "1.0", "fabric"}, Nothing), ({"${file.jarVersion}", ">=1", "fabric"}, Nothing),
            ({"1.20.1", "1.20.1", "fabric"}, True), ({"1.20.2", "1.20.1", "fabric"}, False), ({"1.0+build.5", "1.0", "fabric"}, True),
            ({"1.20.1", ">= 1.20 <1.21", "fabric"}, True), ({"1.21", ">=1.20 <1.21", "fabric"}, False),
            ({"1.20.5", "1.20.x", "fabric"}, True), ({"1.21.0", "1.20.x", "fabric"}, False), ({"1.20.5", ">=1.20.x", "fabric"}, Nothing),
            ({"1.2.9", "~1.2.3", "fabric"}, True), ({"1.3.0", "~1.2.3", "fabric"}, False),
            ({"1.9", "^1.2.3", "fabric"}, True), ({"2.0", "^1.2.3", "fabric"}, False), ({"0.5.0", "^0.4.1", "fabric"}, False), ({"0.0.4", "^0.0.3", "fabric"}, False),
            ({"1.0", "<1.0 || >=2.0", "fabric"}, False), ({"2.1", "<1.0 || >=2.0", "fabric"}, True), ({"1.5", "[""<1.0"","">=1.5""]", "fabric"}, True),
            ({"1.20.1-rc1", "1.20.1-rc1", "fabric"}, True), ({"1.20.1-rc1", ">=1.20", "fabric"}, Nothing),
            ({"1.9", "1.2", "quilt"}, True), ({"2.0", "1.2", "quilt"}, False),
            ({"1.5", "{""all"":["">=1.0"",""<2.0""]}", "quilt"}, True), ({"1.5", "{""all"":["">=1.0""]}", "fabric"}, Nothing),
            ({"1.5", "[1.0,2.0)", "maven"}, True), ({"2.0", "[1.0,2.0)", "maven"}, False), ({"1.0", "(1.0,2.0)", "maven"}, False),
            ({"1.0", "(,1.0]", "maven"}, True), ({"1.2", "[1.2]", "maven"}, True), ({"3.5", "[1,2),[3,4)", "maven"}, True),
            ({"1.0", "1.0", "maven"}, Nothing), ({"1.0", ">=1.0", "unknown"}, Nothing)}
        ' Equals on the boxed values treats Nothing as equal to Nothing, so undecided cases
        ' compare correctly. Each failing case is reported as its three inputs joined by spaces,
        ' so the empty-check shows exactly which cases broke.
        Dim wrong = cases.Where(Function(c) Not Equals(EnvironmentVersionMatches(c.Item1(0), c.Item1(1), c.Item1(2)), c.Item2)).Select(Function(c) String.Join(" ", c.Item1))
        Assert.Empty(wrong)
    End Sub

    ''' <summary>
    ''' Reads one frame whose length is a VarInt: 7 bits per byte, least significant first, with the
    ''' high bit meaning another byte follows. For example, 0x81 0x01 gives 1 + (1 &lt;&lt; 7) =
    ''' 129. The prefix bytes are kept in the result, so the caller gets the packet exactly as it
    ''' was sent.
    ''' </summary>
    Private Shared Async Function FirstPacketAsync(stream As Stream) As Task(Of Byte())
        Dim packet As New List(Of Byte)
        Dim one(0) As Byte, length = 0, shift = 0
        Do
            ' A stream that ends in the middle of the prefix throws instead of returning a partial
            ' packet.
            If Await stream.ReadAsync(one, 0, 1) <> 1 Then Throw New EndOfStreamException()
            packet.Add(one(0))
            length = length Or ((one(0) And 127) << shift) : shift += 7
        Loop While (one(0) And 128) <> 0
        Dim body(length - 1) As Byte
        Await stream.ReadExactlyAsync(body, 0, length)
        packet.AddRange(body)
        Return packet.ToArray()
    End Function

    ''' <summary>Runs a one-connection loopback host that hands the first packet to reply, and queries it as room-one.</summary>
    Private Shared Async Function QueryAsync(reply As Func(Of Stream, Byte(), Task)) As Task(Of EnvironmentQueryResult)
        ' Port 0 lets the OS pick a free loopback port, which is read back from LocalEndpoint
        ' before the query connects.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            ' The host runs on its own task so the query on this thread can connect to it. Leaving
            ' the Using closes the connection once reply has finished.
            Dim host = Task.Run(Async Function()
                                    Using client = Await listener.AcceptTcpClientAsync(), stream = client.GetStream()
                                        Await reply(stream, Await FirstPacketAsync(stream))
                                    End Using
                                End Function)
            Dim result = Await EnvironmentQueryAsync("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, "room-one", "host.local", CancellationToken.None)
            ' Awaiting the host rethrows any failure inside reply, including the Assert in the
            ' oversized case.
            Await host
            Return result
        Finally
            ' Stopping the listener in Finally frees the port even when the query or the host
            ' throws.
            listener.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function JoinerRefusesWrongRoomAndOversizedReplies() As Task
        ' The lowercase 128-character hash gives a manifest that EnvironmentSerialize accepts.
        Dim json = EnvironmentSerialize(Make(New String("a"c, 128), "a.jar"))
        ' The host answers as room-two while the joiner asked for room-one, so the joiner treats
        ' the reply as invalid.
        Dim wrongRoom = Await QueryAsync(Function(stream, first) EnvironmentTryReplyAsync(stream, first, "room-two", json, CancellationToken.None))
        Assert.Equal({"False", "未能获取有效的房主环境清单，无法检查是否匹配。"}, {CStr(wrongRoom.Available), wrongRoom.Message})
        ' A host with no manifest gets a message of its own rather than the invalid-manifest one.
        Dim noManifest = Await QueryAsync(Function(stream, first) EnvironmentTryReplyAsync(stream, first, "room-one", Nothing, CancellationToken.None))
        Assert.Equal({"False", "房主当前无法确认游戏环境，未共享模组清单。"}, {CStr(noManifest.Available), noManifest.Message})
        ' A length prefix of 2097153 bytes, one over the limit.
        Dim oversized = Await QueryAsync(Async Function(stream, first)
                                             Dim request(1) As Byte
                                             ' Consumes the joiner's two-byte request frame before
                                             ' answering.
                                             Await stream.ReadExactlyAsync(request, 0, 2)
                                             ' VarInt trace: 0x81 gives 1, the two 0x80 bytes add
                                             ' 0 at shifts 7 and 14, and 0x01 at shift 21 adds
                                             ' 2097152, for 2097153 in total. No body follows.
                                             Await stream.WriteAsync(New Byte() {&H81, &H80, &H80, &H1}, 0, 4)
                                             ' Held open until the joiner closes, so only the size rule ends the query before its timeout.
                                             Assert.Equal(0, Await stream.ReadAsync(request, 0, 2))
                                         End Function)
        Assert.Equal({"False", "未能获取有效的房主环境清单，无法检查是否匹配。"}, {CStr(oversized.Available), oversized.Message})
    End Function

    <Fact>
    Public Async Function HostAnswersOnlyWellFormedQueries() As Task
        ' Builds the handshake for host.local:25565 that carries a 32-hex-digit nonce, which is
        ' the form EnvironmentTryReplyAsync answers.
        Dim query = EnvironmentBuildQueryHandshake("host.local", 25565, Guid.NewGuid().ToString("N"))
        ' The request bytes are put in the stream in advance, so the reply reads them after being
        ' handed the already-read handshake packet. The result is False for packets left to the
        ' caller, and an InvalidDataException is thrown for a query whose other parts are
        ' malformed.
        Dim Reply = Function(packet As Byte(), request As Byte(), room As String)
                        Dim stream As New MemoryStream()
                        stream.Write(request, 0, request.Length) : stream.Position = 0
                        Return EnvironmentTryReplyAsync(stream, packet, room, "{}", CancellationToken.None)
                    End Function
        ' Ordinary handshakes are left to the caller: a bad nonce, next state 2 (login), a trailing byte, a wrong length prefix.
        Dim badNonce = query.ToArray() : badNonce(badNonce.Length - 4) = AscW("g"c)
        ' The last byte is the next-state value.
        Dim login = query.ToArray() : login(login.Length - 1) = 2
        ' A trailing byte, or a first byte raised by one, makes the declared length disagree with
        ' the body. The second of these treats query(0) as the whole length prefix.
        For Each packet In {badNonce, login, query.Concat({CByte(0)}).ToArray(), {CByte(query(0) + 1)}.Concat(query.Skip(1)).ToArray()}
            Assert.False(Await Reply(packet, {1, 0}, "room-one"))
        Next
        ' A query with an invalid room, a request other than {1, 0}, or a request frame over 16 bytes is refused.
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() Reply(query, {1, 0}, "Room One"))
        ' A frame whose body is two bytes long, so it is not the one-byte request {1, 0} expects.
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() Reply(query, {2, 0, 0}, "room-one"))
        ' A length prefix of 17 is over the 16-byte request limit.
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() Reply(query, {17, 0}, "room-one"))
        Assert.True(Await Reply(query, {1, 0}, "room-one"))
    End Function

    ''' <summary>
    ''' Each path becomes a mod with id "a", the given SHA-512 text and a 40-character SHA-1, with
    ''' MinecraftVersion set to 1.20.1.
    ''' </summary>
    Private Shared Function Make(sha512 As String, ParamArray paths As String()) As GameEnvironmentManifest
        Return New GameEnvironmentManifest With {.MinecraftVersion = "1.20.1",
            .Mods = paths.Select(Function(p) New EnvironmentMod With {.RelativePath = p, .Id = "a", .Sha512 = sha512, .Sha1 = New String("b"c, 40)}).ToList()}
    End Function

    <Fact>
    Public Sub SerializeRefusesWhatTheJoinerWouldReject()
        Dim hash = New String("A"c, 128)
        Dim wire = JObject.Parse(EnvironmentSerialize(Make(hash, "sub/a.jar")))
        ' The hash was written in upper case and reads back in lower case, so serialisation
        ' normalises its case.
        Assert.Equal(New String("a"c, 128), EnvironmentParseManifest(wire).Mods(0).Sha512)
        wire("Extra") = 1
        ' The parser refuses any property it does not know.
        Assert.Throws(Of InvalidDataException)(Function() EnvironmentParseManifest(wire))
        Dim large = Make(hash, "a.jar", "b.jar", "c.jar", "d.jar")
        For Each item In large.Mods
            ' 4 mods × 512 dependencies × 1024 characters gives 2,097,152 characters of ranges
            ' before any other JSON, which is enough for EnvironmentSerialize to refuse it.
            item.Dependencies.AddRange(Enumerable.Range(0, 512).Select(Function(i) New EnvironmentDependency With {.VersionRange = New String("1"c, 1024)}))
        Next
        ' The cases are a reserved device name, a path that climbs out of mods, a non-jar
        ' extension, two paths that differ only by case, an empty hash, and the oversized
        ' manifest.
        For Each bad In {Make(hash, "CON.jar"), Make(hash, "../a.jar"), Make(hash, "a.zip"), Make(hash, "a.jar", "A.JAR"), Make("", "a.jar"), large}
            Assert.Throws(Of InvalidDataException)(Function() EnvironmentSerialize(bad))
        Next
    End Sub
End Class
