' Stand-in for the public mod sites, which cannot be reached from here: the Modrinth API
' (api.modrinth.com: /v2/search, /v2/version_file/{hash}) and CDN (cdn.modrinth.com/data/...), and the
' CurseForge API (api.curseforge.com: POST /v1/fingerprints/432, GET /v1/mods/{id}/files/{fileId}) and
' the CDN hosts that ResourceVersion.vb accepts (/files/...). Every answer is computed from a folder of
' mod jars read at start: ids, names, versions, loaders and required dependencies from each jar's
' fabric.mod.json / quilt.mod.json / META-INF/mods.toml / META-INF/neoforge.mods.toml; hashes, size and
' the CurseForge fingerprint from its bytes. Modrinth project ids and CurseForge mod ids are derived
' from the mod id, version and file ids from the file's SHA-1. A jar's game versions are those of the
' versions named in the folder's minecraft dependencies that its own range accepts.
' It is an HTTPS proxy on 127.0.0.1: a CONNECT to one of those hosts on port 443 is answered here over
' TLS with a certificate made at start (modsites.cer beside the program, to be trusted); any other
' target is refused with 403, so nothing leaves the machine.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Public Module ModSites

    Private ReadOnly Hosts As String() = {"api.modrinth.com", "cdn.modrinth.com", "api.curseforge.com", "edge.forgecdn.net", "mediafilez.forgecdn.net", "media.forgecdn.net"}
    Private ReadOnly Files As New List(Of ModFile)
    Private Certificate As X509Certificate2

    Private Class ModFile
        Public FileName As String, Bytes As Byte(), Sha1 As String, Sha512 As String, Md5 As String, Fingerprint As UInteger, Modified As DateTime
        Public ModId As String, Name As String, Version As String, Description As String, Side As String
        Public Loaders As New List(Of String), Requires As New List(Of String), GameVersions As New List(Of String)
        ' The jar's minecraft range: the text it names versions in, and whether it accepts a version.
        Public GameText As String = "", AcceptsGame As Func(Of String, Boolean)
        Public ProjectId As String, VersionId As String, CurseForgeModId As Long, CurseForgeFileId As Long
    End Class

    Public Sub Main(Args As String())
        If Args.Length = 0 OrElse Not Directory.Exists(Args(0)) Then
            Console.Error.WriteLine("Usage: dotnet run --project stubs/ModSites -- <folder of mod jars> [port]")
            Environment.Exit(2)
        End If
        Dim Port = If(Args.Length > 1, Integer.Parse(Args(1)), 7444)
        Load(Args(0))
        Dim CerPath = Path.Combine(AppContext.BaseDirectory, "modsites.cer")
        Certificate = CreateCertificate(CerPath, "CN=PCL mod sites stand-in", Hosts)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine($"Mod sites stand-in: HTTPS_PROXY=http://127.0.0.1:{Port} (with NO_PROXY=127.0.0.1,localhost){vbLf}Certificate to trust: {CerPath}")
        Do
            Dim Client = Listener.AcceptTcpClient()
            Task.Run(Function() Serve(Client))
        Loop
    End Sub

#Region "The folder"

    Private Sub Load(Folder As String)
        For Each FilePath In Directory.GetFiles(Folder, "*.jar").OrderBy(Function(Name) Name, StringComparer.Ordinal)
            Dim Item As ModFile = Nothing
            Try
                Item = ReadJar(FilePath)
            Catch Ex As Exception When TypeOf Ex Is InvalidDataException OrElse TypeOf Ex Is JsonException OrElse TypeOf Ex Is IOException
                Console.WriteLine($"skipped {Path.GetFileName(FilePath)}: {Ex.Message}")
                Continue For
            End Try
            If Item Is Nothing Then
                Console.WriteLine($"skipped {Path.GetFileName(FilePath)}: no mod metadata")
            ElseIf Files.Any(Function(Other) Other.Sha1 = Item.Sha1) Then
                Console.WriteLine($"skipped {Item.FileName}: same bytes as another file")
            Else
                Files.Add(Item)
            End If
        Next
        ' The game versions to offer: every version the folder's minecraft ranges name.
        Dim Candidates = Files.SelectMany(Function(Item) Regex.Matches(Item.GameText, "\d+\.\d+(?:\.\d+)?").Select(Function(M) M.Value)).Distinct().ToList()
        Candidates.Sort(AddressOf Compare)
        For Each Item In Files
            Item.GameVersions = Candidates.Where(Function(Game) Item.AcceptsGame Is Nothing OrElse Item.AcceptsGame(Game)).ToList()
            Console.WriteLine($"{Item.FileName}: {Item.ModId} {Item.Version} [{String.Join(",", Item.Loaders)}] [{String.Join(",", Item.GameVersions)}] requires [{String.Join(",", Item.Requires)}]; " &
                              $"Modrinth {Item.ProjectId}/{Item.VersionId}, CurseForge {Item.CurseForgeModId}/{Item.CurseForgeFileId}, fingerprint {Item.Fingerprint}")
        Next
    End Sub

    Private Function ReadJar(FilePath As String) As ModFile
        Dim Item As New ModFile With {.FileName = Path.GetFileName(FilePath), .Bytes = File.ReadAllBytes(FilePath), .Modified = File.GetLastWriteTimeUtc(FilePath)}
        Using Archive As New ZipArchive(New MemoryStream(Item.Bytes), ZipArchiveMode.Read)
            Dim Fabric = EntryText(Archive, "fabric.mod.json"), Quilt = EntryText(Archive, "quilt.mod.json")
            Dim NeoForge = EntryText(Archive, "META-INF/neoforge.mods.toml"), Forge = EntryText(Archive, "META-INF/mods.toml")
            ' Every format present names a loader; the first one read gives the identity.
            If Fabric IsNot Nothing Then ReadFabric(Item, ParseJson(Fabric))
            If Quilt IsNot Nothing Then ReadQuilt(Item, ParseJson(Quilt))
            If NeoForge IsNot Nothing Then ReadForge(Item, NeoForge, Archive, "neoforge")
            If Forge IsNot Nothing Then ReadForge(Item, Forge, Archive, "forge")
        End Using
        If String.IsNullOrEmpty(Item.ModId) Then Return Nothing
        Dim Sha1Bytes = SHA1.HashData(Item.Bytes)
        Item.Sha1 = Convert.ToHexStringLower(Sha1Bytes)
        Item.Sha512 = Convert.ToHexStringLower(SHA512.HashData(Item.Bytes))
        Item.Md5 = Convert.ToHexStringLower(MD5.HashData(Item.Bytes))
        Item.Fingerprint = New LocalResourceFile(FilePath).CurseForgeHash
        Item.ProjectId = ProjectId(Item.ModId)
        Item.VersionId = Base62(Sha1Bytes)
        Item.CurseForgeModId = CurseForgeModId(Item.ModId)
        Item.CurseForgeFileId = BitConverter.ToUInt32(Sha1Bytes, 0) Mod 9000000UI + 1000000
        Return Item
    End Function

    Private Function EntryText(Archive As ZipArchive, Name As String) As String
        Dim Entry = Archive.GetEntry(Name)
        If Entry Is Nothing Then Return Nothing
        Using Reader As New StreamReader(Entry.Open(), Encoding.UTF8)
            Return Reader.ReadToEnd()
        End Using
    End Function

    Private Function ParseJson(Text As String) As JsonNode
        Return JsonNode.Parse(Text, Nothing, New JsonDocumentOptions With {.CommentHandling = JsonCommentHandling.Skip, .AllowTrailingCommas = True})
    End Function

    Private Sub SetIdentity(Item As ModFile, Loader As String, Id As String, Name As String, Version As String, Description As String, Side As String)
        Item.Loaders.Add(Loader)
        If Not String.IsNullOrEmpty(Item.ModId) OrElse String.IsNullOrEmpty(Id) Then Return
        Item.ModId = Id : Item.Name = If(String.IsNullOrEmpty(Name), Id, Name) : Item.Version = If(Version, "")
        Item.Description = If(Description, "").Trim() : Item.Side = Side
    End Sub

    Private Sub SetGame(Item As ModFile, Text As String, Accepts As Func(Of String, Boolean))
        If Item.AcceptsGame IsNot Nothing Then Return
        Item.GameText = If(Text, "") : Item.AcceptsGame = Accepts
    End Sub

    Private Sub AddRequired(Item As ModFile, Id As String)
        If Not {"java", "fabricloader", "quilt_loader", "forge", "neoforge"}.Contains(Id) AndAlso Not Item.Requires.Contains(Id) Then Item.Requires.Add(Id)
    End Sub

    ''' <summary>
    ''' fabric.mod.json: id, name, version, description, environment ("client", "server" or "*") and
    ''' depends, whose values are a range or an array of ranges.
    ''' </summary>
    Private Sub ReadFabric(Item As ModFile, Root As JsonNode)
        Dim Side = Str(Root("environment"))
        SetIdentity(Item, "fabric", Str(Root("id")), Str(Root("name")), Str(Root("version")), Str(Root("description")),
                    If(Side = "client", "client_only", If(Side = "server", "server_only", "client_and_server")))
        Dim Depends = TryCast(Root("depends"), JsonObject)
        If Depends Is Nothing Then Return
        For Each Pair In Depends
            If Pair.Key = "minecraft" Then
                Dim Range = Pair.Value
                SetGame(Item, Range?.ToJsonString(), Function(Game) NodeAccepts(Game, Range, False))
            Else
                AddRequired(Item, Pair.Key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' quilt.mod.json: quilt_loader.id / version / metadata, depends as ids or {id, versions,
    ''' optional}, and minecraft.environment ("client", "dedicated_server" or "*").
    ''' </summary>
    Private Sub ReadQuilt(Item As ModFile, Root As JsonNode)
        Dim Loader = Root("quilt_loader"), Side = Str(Root("minecraft")?("environment"))
        If Loader Is Nothing Then Return
        SetIdentity(Item, "quilt", Str(Loader("id")), Str(Loader("metadata")?("name")), Str(Loader("version")), Str(Loader("metadata")?("description")),
                    If(Side = "client", "client_only", If(Side = "dedicated_server", "dedicated_server_only", "client_and_server")))
        For Each Depend In If(TryCast(Loader("depends"), JsonArray), New JsonArray())
            Dim Id = If(TypeOf Depend Is JsonObject, Str(Depend("id")), Str(Depend))
            If TypeOf Depend Is JsonObject AndAlso Str(Depend("optional")) = "true" Then Continue For
            If Id = "minecraft" AndAlso TypeOf Depend Is JsonObject Then
                Dim Range = Depend("versions")
                SetGame(Item, Range?.ToJsonString(), Function(Game) NodeAccepts(Game, Range, True))
            ElseIf Id <> "minecraft" Then
                AddRequired(Item, Id)
            End If
        Next
    End Sub

    ''' <summary>
    ''' mods.toml / neoforge.mods.toml: the first [[mods]] table, and its [[dependencies.id]] tables
    ''' (mandatory = true, or type = "required"); "${file.jarVersion}" is the manifest's
    ''' Implementation-Version. A mods.toml that depends on neoforge and not on forge is NeoForge's.
    ''' </summary>
    Private Sub ReadForge(Item As ModFile, Text As String, Archive As ZipArchive, Loader As String)
        Dim Tables = ReadToml(Text), First = Tables.FirstOrDefault(Function(Table) Table.Key = "mods").Value
        If First Is Nothing Then Return
        Dim Id = Value(First, "modId"), Version = Value(First, "version")
        Dim Depends = Tables.Where(Function(Table) Table.Key = "dependencies." & Id).Select(Function(Table) Table.Value).ToList()
        If Loader = "forge" AndAlso Depends.Any(Function(Table) Value(Table, "modId") = "neoforge") AndAlso Not Depends.Any(Function(Table) Value(Table, "modId") = "forge") Then Loader = "neoforge"
        If Version = "${file.jarVersion}" Then
            Version = Regex.Match(If(EntryText(Archive, "META-INF/MANIFEST.MF"), ""), "(?im)^Implementation-Version:\s*([^\r\n]+)").Groups(1).Value.Trim()
        End If
        SetIdentity(Item, Loader, Id, Value(First, "displayName"), Version, Value(First, "description"), "unknown")
        For Each Table In Depends
            Dim DependId = Value(Table, "modId"), Kind = Value(Table, "type")
            If DependId = "minecraft" Then
                Dim Range = Value(Table, "versionRange")
                SetGame(Item, Range, Function(Game) MavenAccepts(Game, Range))
            ElseIf If(Kind <> "", Kind.ToLowerInvariant() = "required", Value(Table, "mandatory") <> "false") Then
                AddRequired(Item, DependId)
            End If
        Next
    End Sub

    Private Function Value(Table As Dictionary(Of String, String), Key As String) As String
        Dim Result As String = Nothing
        Return If(Table.TryGetValue(Key, Result), Result, "")
    End Function

    ''' <summary>
    ''' The tables of a TOML file in order, the top level first, each with its key = value pairs as
    ''' text (strings unquoted, multi-line strings joined); enough for mods.toml.
    ''' </summary>
    Private Function ReadToml(Text As String) As List(Of KeyValuePair(Of String, Dictionary(Of String, String)))
        Dim Tables As New List(Of KeyValuePair(Of String, Dictionary(Of String, String))) From {New KeyValuePair(Of String, Dictionary(Of String, String))("", New Dictionary(Of String, String))}
        Dim Lines = Text.Replace(vbCr, "").Split(vbLf(0)), Index = 0
        While Index < Lines.Length
            Dim Line = Lines(Index).Trim()
            Index += 1
            Dim Header = Regex.Match(Line, "\A\[\[?\s*([^\]]+?)\s*\]\]?")
            If Header.Success Then
                Tables.Add(New KeyValuePair(Of String, Dictionary(Of String, String))(Header.Groups(1).Value.Replace("""", "").Replace("'", ""), New Dictionary(Of String, String)))
                Continue While
            End If
            Dim Pair = Regex.Match(Line, "\A[""']?([A-Za-z0-9_.-]+)[""']?\s*=\s*(.*)\z")
            If Not Pair.Success Then Continue While
            Dim Raw = Pair.Groups(2).Value, Result As String
            If Raw.StartsWith("'''") OrElse Raw.StartsWith("""""""") Then
                Dim Quote = Raw.Substring(0, 3)
                Raw = Raw.Substring(3)
                While Not Raw.Contains(Quote) AndAlso Index < Lines.Length
                    Raw &= vbLf & Lines(Index)
                    Index += 1
                End While
                Result = If(Raw.Contains(Quote), Raw.Substring(0, Raw.IndexOf(Quote)), Raw)
            ElseIf Raw.StartsWith("""") Then
                Result = Regex.Match(Raw, "\A""((?:[^""\\]|\\.)*)""").Groups(1).Value.Replace("\""", """").Replace("\\", "\")
            ElseIf Raw.StartsWith("'") Then
                Result = Regex.Match(Raw, "\A'([^']*)'").Groups(1).Value
            Else
                Result = Raw.Split("#"c)(0).Trim()
            End If
            Tables.Last().Value(Pair.Groups(1).Value) = Result
        End While
        Return Tables
    End Function

    Private Function Str(Node As JsonNode) As String
        If Node Is Nothing Then Return Nothing
        Return If(Node.GetValueKind() = JsonValueKind.String, Node.GetValue(Of String)(), Node.ToJsonString())
    End Function

#End Region

#Region "Version ranges"

    ''' <summary>
    ''' Numeric comparison of the dotted part before any "-" or "+", missing parts counting as 0.
    ''' </summary>
    Private Function Compare(A As String, B As String) As Integer
        Dim X = A.Split("-"c, "+"c)(0).Split("."c), Y = B.Split("-"c, "+"c)(0).Split("."c)
        For Index = 0 To Math.Max(X.Length, Y.Length) - 1
            Dim Difference = Number(If(Index < X.Length, X(Index), "0")).CompareTo(Number(If(Index < Y.Length, Y(Index), "0")))
            If Difference <> 0 Then Return Difference
        Next
        Return 0
    End Function

    Private Function Number(Text As String) As Long
        Dim Result As Long
        Return If(Long.TryParse(Text, Result), Result, 0)
    End Function

    ''' <summary>
    ''' A Fabric range is a string or an array of strings (any of them); a Quilt range may also be
    ''' {"any": [...]} or {"all": [...]}.
    ''' </summary>
    Private Function NodeAccepts(Game As String, Range As JsonNode, Quilt As Boolean) As Boolean
        If Range Is Nothing Then Return True
        If TypeOf Range Is JsonArray Then Return CType(Range, JsonArray).Any(Function(Item) NodeAccepts(Game, Item, Quilt))
        If TypeOf Range Is JsonObject Then
            If Range("all") IsNot Nothing Then Return CType(Range("all"), JsonArray).All(Function(Item) NodeAccepts(Game, Item, Quilt))
            Return If(TryCast(Range("any"), JsonArray), New JsonArray()).Any(Function(Item) NodeAccepts(Game, Item, Quilt))
        End If
        ' "a || b" is either; "a b" (">=1.20 <1.21") is both.
        For Each Alternative In Str(Range).Split("||")
            Dim Parts = Regex.Replace(Alternative.Trim(), "([<>=~^]+)\s+", "$1").Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            If Parts.All(Function(Part) PartAccepts(Game, Part, Quilt)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' One comparator: "*", "1.20.x", ">=1.20", "~1.20.1" (same minor), "^1.2" (same major) or an
    ''' exact version, which Quilt reads as "^".
    ''' </summary>
    Private Function PartAccepts(Game As String, Part As String, Quilt As Boolean) As Boolean
        If Part = "*" Then Return True
        Dim Match = Regex.Match(Part, "\A(>=|<=|>|<|=|~|\^)?(.+)\z"), Op = Match.Groups(1).Value, Version = Match.Groups(2).Value
        Dim Fields = Version.Split("-"c)(0).Split("."c), Wild = Array.FindIndex(Fields, Function(Field) Field = "x" OrElse Field = "X" OrElse Field = "*")
        If Wild >= 0 Then
            Dim Have = Game.Split("-"c)(0).Split("."c)
            Return Enumerable.Range(0, Wild).All(Function(Index) Number(If(Index < Have.Length, Have(Index), "0")) = Number(Fields(Index)))
        End If
        If Op = "" AndAlso Quilt Then Op = "^"
        Dim Order = Compare(Game, Version)
        Select Case Op
            Case ">=" : Return Order >= 0
            Case "<=" : Return Order <= 0
            Case ">" : Return Order > 0
            Case "<" : Return Order < 0
            Case "~" : Return Order >= 0 AndAlso Compare(Game, Bump(Fields, If(Fields.Length > 1, 1, 0))) < 0
            Case "^" : Return Order >= 0 AndAlso Compare(Game, Bump(Fields, 0)) < 0
            Case Else : Return Order = 0
        End Select
    End Function

    Private Function Bump(Fields As String(), Index As Integer) As String
        Return String.Join(".", Fields.Take(Index).Append((Number(Fields(Index)) + 1).ToString()))
    End Function

    ''' <summary>
    ''' A Maven range as in mods.toml: "[1.20.1,1.21)", "[1.20.1]", unions "[a,b),[c,d)"; a bare
    ''' version only recommends, so it accepts any.
    ''' </summary>
    Private Function MavenAccepts(Game As String, Range As String) As Boolean
        Dim Intervals = Regex.Matches(Range, "([\[(])([^\])]*)([\])])")
        If Intervals.Count = 0 Then Return True
        For Each Interval As Match In Intervals
            Dim Bounds = Interval.Groups(2).Value.Split(","c)
            If Bounds.Length = 1 Then
                If Compare(Game, Bounds(0).Trim()) = 0 Then Return True
                Continue For
            End If
            Dim Low = Bounds(0).Trim(), High = Bounds(1).Trim()
            If Low <> "" AndAlso Compare(Game, Low) < If(Interval.Groups(1).Value = "[", 0, 1) Then Continue For
            If High <> "" AndAlso Compare(Game, High) > If(Interval.Groups(3).Value = "]", 0, -1) Then Continue For
            Return True
        Next
        Return False
    End Function

#End Region

#Region "Ids and hashes"

    Private Function Base62(Hash As Byte()) As String
        Const Digits = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
        Dim Value = BitConverter.ToUInt64(Hash, 0), Result As New StringBuilder()
        For Index = 1 To 8
            Result.Append(Digits(CInt(Value Mod 62UL)))
            Value \= 62UL
        Next
        Return Result.ToString()
    End Function

    ''' <summary>
    ''' Modrinth's eight-character project id, the same for every file of a mod id.
    ''' </summary>
    Private Function ProjectId(ModId As String) As String
        Return Base62(SHA256.HashData(Encoding.UTF8.GetBytes(ModId)))
    End Function

    ''' <summary>
    ''' CurseForge's six-digit mod id, the same for every file of a mod id.
    ''' </summary>
    Private Function CurseForgeModId(ModId As String) As Long
        Return BitConverter.ToUInt32(SHA256.HashData(Encoding.UTF8.GetBytes(ModId)), 0) Mod 900000UI + 100000
    End Function

#End Region

#Region "Answers"

    Private Class Answer
        Public Status As Integer = 200, ContentType As String = "application/json; charset=utf-8", Body As Byte() = {}
    End Class

    Private Function Json(Node As JsonNode, Optional Status As Integer = 200) As Answer
        Return New Answer With {.Status = Status, .Body = Encoding.UTF8.GetBytes(Node.ToJsonString())}
    End Function

    Private Function Strings(Values As IEnumerable(Of String)) As JsonArray
        Return New JsonArray(Values.Select(Function(Text) CType(JsonValue.Create(Text), JsonNode)).ToArray())
    End Function

    Private Function Route(Host As String, Method As String, Target As String, Body As Byte()) As Answer
        Dim PathPart = Target.Split("?"c)(0), Query As New Dictionary(Of String, String)
        For Each Pair In If(Target.Contains("?"), Target.Substring(Target.IndexOf("?"c) + 1), "").Split("&"c, StringSplitOptions.RemoveEmptyEntries)
            Dim Parts = Pair.Split("="c, 2)
            Query(Uri.UnescapeDataString(Parts(0).Replace("+", " "))) = Uri.UnescapeDataString(If(Parts.Length > 1, Parts(1), "").Replace("+", " "))
        Next
        Dim Segments = PathPart.Trim("/"c).Split("/"c)
        Select Case Host
            Case "api.modrinth.com"
                ' Only GET on /v2/search and /v2/version_file/{hash} is answered for this host.
                ' Other query parameters such as index are ignored, and hits always come back in
                ' title order, unlike Modrinth, which orders search results by relevance unless
                ' index asks for another order.
                If Method = "GET" AndAlso PathPart = "/v2/search" Then Return Search(Query)
                If Method = "GET" AndAlso Segments.Length = 3 AndAlso Segments(0) = "v2" AndAlso Segments(1) = "version_file" Then
                    Dim Algorithm = If(Query.GetValueOrDefault("algorithm"), "sha1"), Hash = Segments(2).ToLowerInvariant()
                    Dim Item = Files.FirstOrDefault(Function(File) If(Algorithm = "sha512", File.Sha512, If(Algorithm = "sha1", File.Sha1, Nothing)) = Hash)
                    Return If(Item Is Nothing, Json(New JsonObject From {{"error", "not_found"}, {"description", "the requested route does not exist"}}, 404), Json(ModrinthVersion(Item)))
                End If
            Case "cdn.modrinth.com"
                ' /data/{project id}/versions/{version id}/{file name}
                If Method = "GET" AndAlso Segments.Length = 5 AndAlso Segments(0) = "data" AndAlso Segments(2) = "versions" Then
                    Return Download(Files.FirstOrDefault(Function(File) File.ProjectId = Segments(1) AndAlso File.VersionId = Segments(3) AndAlso File.FileName = Uri.UnescapeDataString(Segments(4))))
                End If
            Case "api.curseforge.com"
                ' No request is checked for an API key here. The CurseForge API refuses requests
                ' that lack an x-api-key header, but this code answers them all alike.
                If Method = "POST" AndAlso PathPart = "/v1/fingerprints/432" Then Return Fingerprints(Body)
                ' /v1/mods/{mod id}/files/{file id}
                If Method = "GET" AndAlso Segments.Length = 5 AndAlso Segments(0) = "v1" AndAlso Segments(1) = "mods" AndAlso Segments(3) = "files" Then
                    Dim Item = Files.FirstOrDefault(Function(File) File.CurseForgeModId.ToString() = Segments(2) AndAlso File.CurseForgeFileId.ToString() = Segments(4))
                    Return If(Item Is Nothing, New Answer With {.Status = 404}, Json(New JsonObject From {{"data", CurseForgeFile(Item)}}))
                End If
            Case Else
                ' /files/{file id \ 1000}/{file id mod 1000}/{file name}
                If Method = "GET" AndAlso Segments.Length = 4 AndAlso Segments(0) = "files" Then
                    Return Download(Files.FirstOrDefault(Function(File) (File.CurseForgeFileId \ 1000).ToString() = Segments(1) AndAlso (File.CurseForgeFileId Mod 1000).ToString() = Segments(2) AndAlso File.FileName = Uri.UnescapeDataString(Segments(3))))
                End If
        End Select
        Return New Answer With {.Status = 404}
    End Function

    Private Function Download(Item As ModFile) As Answer
        Return If(Item Is Nothing, New Answer With {.Status = 404}, New Answer With {.ContentType = "application/java-archive", .Body = Item.Bytes})
    End Function

    ''' <summary>
    ''' A Modrinth version: one file per jar, with the fields the alignment reads (game_versions,
    ''' loaders, environment, files[].hashes / url / filename / size / file_type, project_id, id).
    ''' </summary>
    Private Function ModrinthVersion(Item As ModFile) As JsonObject
        ' Every version is given as a listed release with a single primary file and only its
        ' required dependencies, each without a version_id. On Modrinth the type, status, file
        ' list and dependency kinds vary from version to version.
        Return New JsonObject From {
            {"id", Item.VersionId}, {"project_id", Item.ProjectId}, {"name", $"{Item.Name} {Item.Version}"}, {"version_number", Item.Version},
            {"game_versions", Strings(Item.GameVersions)}, {"loaders", Strings(Item.Loaders)}, {"environment", Item.Side},
            {"version_type", "release"}, {"status", "listed"}, {"date_published", Item.Modified.ToString("yyyy-MM-ddTHH:mm:ssZ")},
            {"dependencies", New JsonArray(Item.Requires.Select(Function(Id) CType(New JsonObject From {
                {"version_id", Nothing}, {"project_id", ProjectId(Id)}, {"file_name", Nothing}, {"dependency_type", "required"}}, JsonNode)).ToArray())},
            {"files", New JsonArray(New JsonObject From {
                {"hashes", New JsonObject From {{"sha1", Item.Sha1}, {"sha512", Item.Sha512}}},
                {"url", $"https://cdn.modrinth.com/data/{Item.ProjectId}/versions/{Item.VersionId}/{Uri.EscapeDataString(Item.FileName)}"},
                {"filename", Item.FileName}, {"primary", True}, {"size", Item.Bytes.LongLength}, {"file_type", Nothing}})}}
    End Function

    ''' <summary>
    ''' /v2/search: one hit per mod id, with the newest file's fields; every word of query must be in
    ''' the title, slug or description, and every facet group ([["versions:1.20.1"], [...]], each
    ''' "field:value", any of a group) must hold.
    ''' </summary>
    Private Function Search(Query As Dictionary(Of String, String)) As Answer
        ' As on the site, facets are an array of arrays of "field:value", each on a field of the hits.
        Dim Groups As New List(Of String()), Limit = 10, Offset = 0
        Dim Fields = {"project_id", "project_type", "slug", "title", "description", "categories", "versions", "client_side", "server_side", "latest_version", "date_modified"}
        Try
            For Each Group In If(Query.ContainsKey("facets"), JsonNode.Parse(Query("facets")).AsArray(), New JsonArray())
                Groups.Add(Group.AsArray().Select(Function(Item) Item.GetValue(Of String)()).ToArray())
                If Groups.Last().Any(Function(Facet) Not Fields.Contains(Facet.Split(":"c)(0)) OrElse Not Facet.Contains(":"c)) Then Throw New FormatException("Unknown facet in " & Group.ToJsonString())
            Next
            If Query.ContainsKey("limit") Then Limit = Math.Clamp(Integer.Parse(Query("limit")), 0, 100)
            If Query.ContainsKey("offset") Then Offset = Math.Max(0, Integer.Parse(Query("offset")))
        Catch Ex As Exception When TypeOf Ex Is JsonException OrElse TypeOf Ex Is InvalidOperationException OrElse TypeOf Ex Is NullReferenceException OrElse TypeOf Ex Is FormatException OrElse TypeOf Ex Is OverflowException
            Return Json(New JsonObject From {{"error", "invalid_input"}, {"description", "Invalid facets, limit or offset: " & Ex.Message}}, 400)
        End Try
        ' Each word only has to occur as a substring of the name, mod id and description run
        ' together. There is no ranking and no tolerance for misspelt words, as Modrinth's search
        ' has.
        Dim Words = If(Query.GetValueOrDefault("query"), "").ToLowerInvariant().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        Dim Hits As New List(Of JsonObject)
        For Each Project In Files.GroupBy(Function(Item) Item.ProjectId)
            Dim Newest = Project.OrderBy(Function(Item) Item.Version, Comparer(Of String).Create(AddressOf Compare)).Last()
            ' A hit carries only these fields. Modrinth's search hits also carry fields such as
            ' author, downloads and icon_url, which are absent here.
            Dim Hit As New JsonObject From {
                {"project_id", Newest.ProjectId}, {"project_type", "mod"}, {"slug", Newest.ModId}, {"title", Newest.Name}, {"description", Newest.Description},
                {"categories", Strings(Project.SelectMany(Function(Item) Item.Loaders).Distinct())},
                {"versions", Strings(Project.SelectMany(Function(Item) Item.GameVersions).Distinct().OrderBy(Function(Game) Game, Comparer(Of String).Create(AddressOf Compare)))},
                {"client_side", SideSupport(Newest.Side, "client")}, {"server_side", SideSupport(Newest.Side, "server")},
                {"latest_version", Newest.VersionId}, {"date_modified", Project.Max(Function(Item) Item.Modified).ToString("yyyy-MM-ddTHH:mm:ssZ")}}
            Dim Text = $"{Newest.Name} {Newest.ModId} {Newest.Description}".ToLowerInvariant()
            Dim Holds = Function(Facet As String)
                            Dim Field = Hit(Facet.Split(":"c)(0)), Wanted = Facet.Substring(Facet.IndexOf(":"c) + 1)
                            Return If(TypeOf Field Is JsonArray, Field.AsArray().Any(Function(Item) Str(Item) = Wanted), Str(Field) = Wanted)
                        End Function
            If Words.All(Function(Word) Text.Contains(Word)) AndAlso Groups.All(Function(Group) Group.Any(Holds)) Then Hits.Add(Hit)
        Next
        Return Json(New JsonObject From {
            {"hits", New JsonArray(Hits.OrderBy(Function(Hit) Str(Hit("title")), StringComparer.OrdinalIgnoreCase).Skip(Offset).Take(Limit).Cast(Of JsonNode)().ToArray())},
            {"offset", Offset}, {"limit", Limit}, {"total_hits", Hits.Count}})
    End Function

    ''' <summary>
    ''' Only required, unsupported or unknown come out here. Modrinth also uses optional, which this
    ''' code never gives, so a mod whose metadata names both sides or "*" reads as required on each
    ''' side.
    ''' </summary>
    Private Function SideSupport(Side As String, Which As String) As String
        If Side = "unknown" Then Return "unknown"
        If Side = "client_and_server" OrElse Side.StartsWith(Which) OrElse (Which = "server" AndAlso Side = "dedicated_server_only") Then Return "required"
        Return "unsupported"
    End Function

    ''' <summary>
    ''' A CurseForge file: the fields the repair reads (id, modId, fileName, fileLength, hashes with
    ''' algo 1 = SHA-1 and 2 = MD5, downloadUrl), with its game versions and required dependencies.
    ''' </summary>
    Private Function CurseForgeFile(Item As ModFile) As JsonObject
        Dim LoaderNames = Item.Loaders.Select(Function(Loader) If(Loader = "neoforge", "NeoForge", Char.ToUpperInvariant(Loader(0)) & Loader.Substring(1)))
        ' releaseType, fileStatus and isAvailable are fixed values here, and dependencies lists
        ' only the required ones. On CurseForge these vary per file, and other kinds of relation
        ' are listed as well.
        Return New JsonObject From {
            {"id", Item.CurseForgeFileId}, {"gameId", 432}, {"modId", Item.CurseForgeModId}, {"isAvailable", True},
            {"displayName", $"{Item.Name} {Item.Version}"}, {"fileName", Item.FileName}, {"releaseType", 1}, {"fileStatus", 4},
            {"hashes", New JsonArray(New JsonObject From {{"value", Item.Sha1}, {"algo", 1}}, New JsonObject From {{"value", Item.Md5}, {"algo", 2}})},
            {"fileDate", Item.Modified.ToString("yyyy-MM-ddTHH:mm:ssZ")}, {"fileLength", Item.Bytes.LongLength},
            {"downloadUrl", $"https://edge.forgecdn.net/files/{Item.CurseForgeFileId \ 1000}/{Item.CurseForgeFileId Mod 1000}/{Uri.EscapeDataString(Item.FileName)}"},
            {"gameVersions", Strings(Item.GameVersions.Concat(LoaderNames))},
            {"dependencies", New JsonArray(Item.Requires.Select(Function(Id) CType(New JsonObject From {{"modId", CurseForgeModId(Id)}, {"relationType", 3}}, JsonNode)).ToArray())},
            {"fileFingerprint", Item.Fingerprint}}
    End Function

    ''' <summary>
    ''' POST /v1/fingerprints/432 {"fingerprints": [...]}: the files whose fingerprint was asked for.
    ''' </summary>
    Private Function Fingerprints(Body As Byte()) As Answer
        Dim Asked As List(Of UInteger)
        Try
            Asked = JsonNode.Parse(Body)("fingerprints").AsArray().Select(Function(Item) Item.GetValue(Of UInteger)()).ToList()
        Catch Ex As Exception When TypeOf Ex Is JsonException OrElse TypeOf Ex Is InvalidOperationException OrElse TypeOf Ex Is NullReferenceException OrElse TypeOf Ex Is FormatException
            Return New Answer With {.Status = 400}
        End Try
        Dim Matched = Files.Where(Function(Item) Asked.Contains(Item.Fingerprint)).ToList()
        Dim Numbers = Function(Values As IEnumerable(Of UInteger)) New JsonArray(Values.Distinct().Select(Function(Number) CType(JsonValue.Create(Number), JsonNode)).ToArray())
        ' latestFiles holds only the matched file itself, even when the folder has a newer file of
        ' the same mod. CurseForge's latestFiles lists the mod's newest files instead.
        ' partialMatches is always empty and isCacheBuilt is always true.
        Return Json(New JsonObject From {{"data", New JsonObject From {
            {"isCacheBuilt", True},
            {"exactMatches", New JsonArray(Matched.Select(Function(Item) CType(New JsonObject From {
                {"id", Item.CurseForgeModId}, {"file", CurseForgeFile(Item)}, {"latestFiles", New JsonArray(CurseForgeFile(Item))}}, JsonNode)).ToArray())},
            {"exactFingerprints", Numbers(Matched.Select(Function(Item) Item.Fingerprint))},
            {"partialMatches", New JsonArray()}, {"partialMatchFingerprints", New JsonObject()},
            {"installedFingerprints", Numbers(Asked)},
            {"unmatchedFingerprints", Numbers(Asked.Where(Function(Print) Not Matched.Any(Function(Item) Item.Fingerprint = Print)))}}}})
    End Function

#End Region

#Region "Proxy and HTTP"

    ''' <summary>
    ''' One proxy connection: "CONNECT host:443" to one of the sites opens a TLS tunnel answered
    ''' here, HTTP/1.1 requests one after another; anything else is refused.
    ''' </summary>
    Private Async Function Serve(Client As TcpClient) As Task
        Dim Host = ""
        Try
            Using Connection = Client, Network = Client.GetStream()
                Dim Head = Await ReadHead(Network)
                If Head Is Nothing Then Return
                Dim First = Head(0).Split(" "c)
                Dim Target = If(First.Length = 3 AndAlso First(0) = "CONNECT", First(1).ToLowerInvariant(), "")
                Host = If(Target.EndsWith(":443"), Target.Substring(0, Target.Length - 4), "")
                If Not Hosts.Contains(Host) Then
                    Console.WriteLine($"{DateTime.Now:HH:mm:ss} refused {Head(0)}")
                    Await Network.WriteAsync(Encoding.ASCII.GetBytes("HTTP/1.1 403 Forbidden" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf))
                    Return
                End If
                Await Network.WriteAsync(Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection Established" & vbCrLf & vbCrLf))
                Using Tls As New SslStream(Network)
                    Await Tls.AuthenticateAsServerAsync(Certificate)
                    Do
                        Dim Request = Await ReadHead(Tls)
                        If Request Is Nothing Then Exit Do
                        Dim Line = Request(0).Split(" "c), Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For Each Header In Request.Skip(1)
                            Dim Colon = Header.IndexOf(":"c)
                            If Colon > 0 Then Headers(Header.Substring(0, Colon).Trim()) = Header.Substring(Colon + 1).Trim()
                        Next
                        Dim Body = Await ReadBody(Tls, Headers)
                        Dim Answer = Route(Host, Line(0), If(Line.Length > 1, Line(1), "/"), Body)
                        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {Line(0)} https://{Host}{If(Line.Length > 1, Line(1), "")} -> {Answer.Status}")
                        Dim Reason = If(Answer.Status = 200, "OK", If(Answer.Status = 400, "Bad Request", "Not Found"))
                        Await Tls.WriteAsync(Encoding.ASCII.GetBytes($"HTTP/1.1 {Answer.Status} {Reason}{vbCrLf}Content-Type: {Answer.ContentType}{vbCrLf}Content-Length: {Answer.Body.Length}{vbCrLf}{vbCrLf}"))
                        Await Tls.WriteAsync(Answer.Body)
                        Await Tls.FlushAsync()
                        If Headers.GetValueOrDefault("Connection", "").Equals("close", StringComparison.OrdinalIgnoreCase) Then Exit Do
                    Loop
                End Using
            End Using
        Catch Ex As Exception When TypeOf Ex Is IOException OrElse TypeOf Ex Is System.Security.Authentication.AuthenticationException OrElse TypeOf Ex Is InvalidDataException OrElse TypeOf Ex Is FormatException
            Console.WriteLine($"{DateTime.Now:HH:mm:ss} {Host}: {Ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' The request line and headers up to the empty line, or Nothing when the peer closed first.
    ''' </summary>
    Private Async Function ReadHead(Stream As Stream) As Task(Of String())
        Dim Lines As New List(Of String)
        Do
            Dim Line = Await ReadLine(Stream)
            If Line Is Nothing Then
                If Lines.Count = 0 Then Return Nothing
                Throw New IOException("The connection closed inside a request.")
            End If
            If Line = "" Then
                If Lines.Count > 0 Then Return Lines.ToArray()
            ElseIf Lines.Count > 100 Then
                Throw New InvalidDataException("Too many header lines.")
            Else
                Lines.Add(Line)
            End If
        Loop
    End Function

    Private Async Function ReadLine(Stream As Stream) As Task(Of String)
        Dim Bytes As New List(Of Byte), One(0) As Byte
        Do
            If Await Stream.ReadAsync(One, 0, 1) = 0 Then Return If(Bytes.Count = 0, Nothing, Encoding.ASCII.GetString(Bytes.ToArray()))
            If One(0) = 10 Then Return Encoding.ASCII.GetString(Bytes.ToArray()).TrimEnd(ChrW(13))
            If Bytes.Count > 16384 Then Throw New InvalidDataException("Header line too long.")
            Bytes.Add(One(0))
        Loop
    End Function

    ''' <summary>
    ''' The body by Content-Length, or chunked (as the relay forwards a POST).
    ''' </summary>
    Private Async Function ReadBody(Stream As Stream, Headers As Dictionary(Of String, String)) As Task(Of Byte())
        Dim Body As New MemoryStream()
        If Headers.GetValueOrDefault("Transfer-Encoding", "").Equals("chunked", StringComparison.OrdinalIgnoreCase) Then
            Do
                Dim Size = Convert.ToInt32(If(Await ReadLine(Stream), "0").Split(";"c)(0).Trim(), 16)
                If Size = 0 Then Exit Do
                Dim Chunk(Size - 1) As Byte
                Await Stream.ReadExactlyAsync(Chunk, 0, Size)
                Body.Write(Chunk, 0, Size)
                Await ReadLine(Stream)
            Loop
            While Not String.IsNullOrEmpty(Await ReadLine(Stream))
            End While
        ElseIf Headers.ContainsKey("Content-Length") Then
            Dim Data(Integer.Parse(Headers("Content-Length")) - 1) As Byte
            Await Stream.ReadExactlyAsync(Data, 0, Data.Length)
            Body.Write(Data, 0, Data.Length)
        End If
        Return Body.ToArray()
    End Function

#End Region

End Module
