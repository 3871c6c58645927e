' Downloads CurseForge files for a repair, checks them against the recorded size and hash, and
' installs a checked staged file into the instance. It also refuses mods whose declared IDs clash
' with mods already present, and supports chat history and a few action guards. The stage path
' written by DownloadRepairFile is the same file that InstallVerifiedRepairFile checks again
' before moving it into place. VerifyNoDuplicateRepairMods and the install step both read JAR
' metadata through ReadRepairModIds or the zip reader. StoreChatTurn and TrimChatHistory share
' ChatHistory, and all changes to it happen under ChatHistoryLock.
Imports System.IO
Imports System.Net
Imports System.Net.Http

Partial Public Module RainbowAi

#Region "彩虹 AI · 对话 · 执行"

    ''' <summary>
    ''' Tries each distinct download URL in order and returns at the first one that passes every
    ''' check. Any failure other than cancellation is recorded, the staged file is removed and the
    ''' next URL is tried. When every URL fails, it throws an IOException that wraps the last error.
    ''' </summary>
    Private Sub DownloadRepairFile(Entry As ModCurseForgePack.CurseForgePackFile, Stage As String, Token As System.Threading.CancellationToken)
        ValidateRepairDownload(Entry)
        ' Refusing an existing path, together with FileMode.CreateNew below, means the cleanup in
        ' the catch block can only delete a file that this call created.
        If File.Exists(Stage) OrElse Directory.Exists(Stage) Then Throw New IOException("临时下载目标已存在，未覆盖已有文件。")
        Using Handler As New HttpClientHandler()
            With Handler
                ' Automatic redirects are off so every hop must pass through ResolveRepairRedirect
                ' and its hop limit and loop checks. Cookies and credentials are never sent.
                .AllowAutoRedirect = False
                .UseCookies = False
                .UseDefaultCredentials = False
            End With
            Using Client As New HttpClient(Handler)
                Client.Timeout = TimeSpan.FromMinutes(3)
                Using CancelSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(Token)
                    ' The linked source sets one three-minute budget for the whole method, across
                    ' all URLs. Caller cancellation or an HttpClient timeout surfaces as
                    ' OperationCanceledException, which is rethrown below and not retried.
                    CancelSource.CancelAfter(TimeSpan.FromMinutes(3))
                    Dim LastError As Exception = Nothing
                    ' Distinct keeps the first occurrence of each URL, so the original order of
                    ' the sources is kept.
                    For Each Source In Entry.DownloadUrls.Distinct(StringComparer.Ordinal)
                        CancelSource.Token.ThrowIfCancellationRequested()
                        ' This becomes True only after the FileStream has been created, so an
                        ' error that happens earlier never deletes a stage file this attempt did
                        ' not make.
                        Dim StageMayExist = False
                        Try
                            ' Only the first handled URL is used. An empty result throws on index
                            ' 0, and that counts as a failure of this source only.
                            Dim Current = ResourceVersion.HandleCurseForgeDownloadUrls(Source)(0)
                            Dim Visited As New HashSet(Of String)(StringComparer.Ordinal) From {Current}
                            Dim Redirects = 0
                            Do
                                CancelSource.Token.ThrowIfCancellationRequested()
                                ' ResponseHeadersRead lets the status and Content-Length be
                                ' checked before any of the body is read.
                                Using Response = Client.GetAsync(Current, HttpCompletionOption.ResponseHeadersRead, CancelSource.Token).GetAwaiter().GetResult()
                                    Select Case Response.StatusCode
                                        ' 308 is written as a cast number, and it is handled the
                                        ' same way as the named redirect codes.
                                        Case HttpStatusCode.MovedPermanently, HttpStatusCode.Found, HttpStatusCode.SeeOther, HttpStatusCode.TemporaryRedirect, CType(308, HttpStatusCode)
                                            ' The count is passed before it is increased, so
                                            ' redirects 0 to 4 are followed and a sixth one throws
                                            ' when the count reaches 5.
                                            Current = ResolveRepairRedirect(Current, Response.Headers.Location, Redirects, Visited)
                                            Redirects += 1
                                            Continue Do
                                    End Select
                                    Response.EnsureSuccessStatusCode()
                                    ' A header that is present must match exactly. A missing
                                    ' header is allowed because the read loop counts bytes anyway.
                                    If Response.Content.Headers.ContentLength.HasValue AndAlso
                                       Response.Content.Headers.ContentLength.Value <> Entry.Size Then Throw New InvalidDataException("下载大小与官方记录不一致。")
                                    Using Body = Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult(),
                                        Target = New FileStream(Stage, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                                        StageMayExist = True
                                        Dim Buffer(65535) As Byte
                                        Dim ReceivedBytes As Long = 0
                                        Do
                                            Dim Count = Body.ReadAsync(Buffer, 0, Buffer.Length, CancelSource.Token).GetAwaiter().GetResult()
                                            If Count = 0 Then Exit Do
                                            ReceivedBytes += Count
                                            ' The limit is checked before writing, so the stage
                                            ' never holds more than Entry.Size bytes.
                                            If ReceivedBytes > Entry.Size Then Throw New InvalidDataException("下载文件超过官方大小。")
                                            Target.Write(Buffer, 0, Count)
                                        Loop
                                        If ReceivedBytes <> Entry.Size Then Throw New InvalidDataException("下载文件不完整。")
                                    End Using
                                    ' Leaves the redirect loop after a complete body. A redirect
                                    ' instead uses Continue Do and sends a new request.
                                    Exit Do
                                End Using
                            Loop
                            ' A hash mismatch throws inside the Try, so the catch deletes the
                            ' stage and the next URL is tried.
                            If Not ComputeRepairHash(Stage, Entry.Hash.Length).Equals(Entry.Hash, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("下载文件哈希校验失败，未安装。")
                            Return
                        Catch ex As OperationCanceledException
                            Throw
                        Catch ex As Exception
                            LastError = ex
                            If StageMayExist AndAlso File.Exists(Stage) Then
                                ' If the stage has become a link, no deletion happens through it
                                ' and all remaining URLs are abandoned.
                                If (File.GetAttributes(Stage) And FileAttributes.ReparsePoint) <> 0 Then Throw New InvalidDataException("临时下载文件变为链接，停止重试。")
                                File.Delete(Stage)
                            End If
                        End Try
                    Next
                    ' LastError is Nothing only when there were no URLs to try. Otherwise its
                    ' message is cut to 240 characters.
                    Throw New IOException("CurseForge 官方下载未完成：" & If(LastError Is Nothing, "没有可用的下载地址。", CleanModelText(LastError.Message, 240, False)), LastError)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the next absolute URL and allows it only if the handler returns exactly one URL for
    ''' it. Example: A redirects to B, then B redirects back to A. Visited then holds {A, B}, adding
    ''' A fails and a loop error is thrown.
    ''' </summary>
    Private Function ResolveRepairRedirect(CurrentAddress As String, Location As Uri, RedirectCount As Integer,
                                           Visited As HashSet(Of String)) As String
        If RedirectCount < 0 OrElse RedirectCount >= 5 Then Throw New InvalidDataException("CurseForge 下载重定向超过 5 次，已停止。")
        Dim CurrentUrls = ResourceVersion.HandleCurseForgeDownloadUrls(CurrentAddress)
        If CurrentUrls.Count <> 1 OrElse Location Is Nothing OrElse Visited Is Nothing Then Throw New InvalidDataException("CurseForge 下载重定向无效。")
        ' A relative Location is resolved against the current handled URL. For example, "/f.jar"
        ' keeps the current scheme and host.
        Dim NextAddress = If(Location.IsAbsoluteUri, Location, New Uri(New Uri(CurrentUrls(0)), Location)).AbsoluteUri
        Dim NextUrls = ResourceVersion.HandleCurseForgeDownloadUrls(NextAddress)
        If NextUrls.Count <> 1 Then Throw New InvalidDataException("CurseForge 下载重定向离开了允许的官方 HTTPS CDN。")
        Visited.Add(CurrentUrls(0))
        If Not Visited.Add(NextUrls(0)) Then Throw New InvalidDataException("CurseForge 下载出现循环重定向，已停止。")
        Return NextUrls(0)
    End Function

    ''' <summary>
    ''' Checks the staged file again just before the move, so a file changed after the download is
    ''' not installed. The order is: stage location, hash format, size and hash, zip structure,
    ''' cancellation and run guard, disabled or old copies, and finally the move.
    ''' </summary>
    Private Sub InstallVerifiedRepairFile(Root As String, Relative As String, Stage As String, ExpectedHash As String, ExpectedSize As Long, Guard As Func(Of Boolean), Token As System.Threading.CancellationToken)
        Relative = NormalizeCrashActionTarget("add_missing_mod", Relative)
        Dim Target = ModCurseForgePack.CurseForgePackSafePath(Root, Relative)
        Dim FullStage = Path.GetFullPath(Stage)
        ' The trailing separator stops a sibling folder such as ".rainbow-ai-backups2" from
        ' passing the prefix check.
        Dim BackupRoot = EnsureTrailingSeparator(Path.GetFullPath(Path.Combine(Root, ".rainbow-ai-backups")))
        If Not FullStage.StartsWith(BackupRoot, StringComparison.OrdinalIgnoreCase) OrElse HasReparsePointInPath(Root, FullStage) Then Throw New InvalidDataException("临时补全文件不在受控目录中。")
        ' The expected hash must be 40 or 32 hex characters, and its length tells
        ' ComputeRepairHash which kind to produce.
        If Not Text.RegularExpressions.Regex.IsMatch(If(ExpectedHash, ""), "\A(?:[a-fA-F0-9]{40}|[a-fA-F0-9]{32})\z") _
           OrElse ExpectedSize <= 0 OrElse Not File.Exists(FullStage) OrElse New FileInfo(FullStage).Length <> ExpectedSize _
           OrElse Not ComputeRepairHash(FullStage, ExpectedHash.Length).Equals(ExpectedHash, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("补全文件复核失败。")
        ' Opening the file as a zip with at least one entry rejects a payload that passes the hash
        ' check but is not an archive.
        Using Archive = System.IO.Compression.ZipFile.OpenRead(FullStage)
            If Archive.Entries.Count = 0 Then Throw New InvalidDataException("补全文件不是有效的 Mod JAR。")
        End Using
        Token.ThrowIfCancellationRequested()
        If Not CanModifyTargetVersion(Guard) Then Throw New InvalidOperationException("Minecraft 已重新运行，未安装补全文件。")
        ' A .disabled or .old copy counts as a user choice, so nothing is installed next to it.
        If File.Exists(Target & ".disabled") OrElse File.Exists(Target & ".old") Then Throw New IOException("目标存在停用版本，已保留原状。")
        Directory.CreateDirectory(Path.GetDirectoryName(Target))
        ' The safe path is worked out again after the directory has been created. File.Move does
        ' not overwrite, so an existing target makes the install fail.
        Target = ModCurseForgePack.CurseForgePackSafePath(Root, Relative)
        File.Move(FullStage, Target)
    End Sub

    ''' <summary>
    ''' Collects the IDs of every JAR in the top level of mods, including .jar.disabled and .jar.old
    ''' files. It then requires each staged file to add only new IDs, which also catches clashes
    ''' between two staged files. Any existing JAR that cannot be read stops the whole repair.
    ''' </summary>
    Private Sub VerifyNoDuplicateRepairMods(Root As String, Stages As IEnumerable(Of String), Token As System.Threading.CancellationToken)
        Dim ModIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim ModsFolder = ModCurseForgePack.CurseForgePackSafePath(Root, "mods")
        If Directory.Exists(ModsFolder) Then
            For Each ExistingFile In Directory.EnumerateFiles(ModsFolder).Where(
                Function(Name) Name.EndsWith(".jar", StringComparison.OrdinalIgnoreCase) OrElse
                Name.EndsWith(".jar.disabled", StringComparison.OrdinalIgnoreCase) OrElse
                Name.EndsWith(".jar.old", StringComparison.OrdinalIgnoreCase))
                Token.ThrowIfCancellationRequested()
                If HasReparsePointInPath(Root, ExistingFile) Then Throw New InvalidDataException("已有 Mod 包含符号链接，无法安全补全。")
                For Each ModId In ReadRepairModIds(ExistingFile)
                    ModIds.Add(ModId)
                Next
            Next
        End If
        For Each Stage In Stages
            Token.ThrowIfCancellationRequested()
            For Each ModId In ReadRepairModIds(Stage)
                If Not ModIds.Add(ModId) Then Throw New InvalidDataException("已存在同一 Mod ID，保留用户版本并停止自动补全：" & ModId)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Merges the IDs from the Fabric, Quilt, Forge or NeoForge TOML, and mcmod.info metadata. Any
    ''' parse or validation error is wrapped in one InvalidDataException that names the file. A file
    ''' with no accepted ID also fails.
    ''' </summary>
    Private Function ReadRepairModIds(FilePath As String) As HashSet(Of String)
        Dim ModIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim AddModId As Action(Of String) = Sub(ModId As String)
                                                ' An ID is kept only if it starts with a letter and
                                                ' is 2 to 64 characters long. Other values, such as
                                                ' "a" or a 70-character ID, are dropped without an
                                                ' error.
                                                If ModId IsNot Nothing AndAlso Text.RegularExpressions.Regex.IsMatch(ModId, "\A[a-z][a-z0-9_-]{1,63}\z", Text.RegularExpressions.RegexOptions.IgnoreCase) Then ModIds.Add(ModId)
                                            End Sub
        Try
            Using Archive = System.IO.Compression.ZipFile.OpenRead(FilePath)
                Dim FabricEntry = Archive.GetEntry("fabric.mod.json")
                If FabricEntry IsNot Nothing Then
                    Dim FabricJson = Newtonsoft.Json.Linq.JObject.Parse(ReadRepairMetadata(FabricEntry))
                    AddModId(FabricJson("id")?.ToString())
                    For Each Provider In If(TryCast(FabricJson("provides"), Newtonsoft.Json.Linq.JArray), New Newtonsoft.Json.Linq.JArray())
                        AddModId(Provider.ToString())
                    Next
                End If
                Dim QuiltEntry = Archive.GetEntry("quilt.mod.json")
                If QuiltEntry IsNot Nothing Then
                    Dim LoaderJson As Newtonsoft.Json.Linq.JObject = TryCast(Newtonsoft.Json.Linq.JObject.Parse(ReadRepairMetadata(QuiltEntry))("quilt_loader"), Newtonsoft.Json.Linq.JObject)
                    If LoaderJson Is Nothing Then Throw New InvalidDataException("Quilt 元数据缺少加载器信息。")
                    AddModId(LoaderJson("id")?.ToString())
                    For Each Provider In If(TryCast(LoaderJson("provides"), Newtonsoft.Json.Linq.JArray), New Newtonsoft.Json.Linq.JArray())
                        ' A Quilt provides entry can be a plain string or an object that carries
                        ' an id.
                        AddModId(If(Provider.Type = Newtonsoft.Json.Linq.JTokenType.[String], Provider.ToString(), Provider("id")?.ToString()))
                    Next
                End If
                For Each MetadataPath In {"META-INF/mods.toml", "META-INF/neoforge.mods.toml"}
                    Dim Entry = Archive.GetEntry(MetadataPath)
                    If Entry Is Nothing Then Continue For
                    Dim InModTable = False, AnyModTableHasModId = False, ModTableHasModId = False, StringKind As String = Nothing
                    ' The TOML is scanned line by line and not fully parsed. StringKind remembers
                    ' an open multi-line string, so a "[[mods]]" written inside such a string is
                    ' not read as a header.
                    For Each Raw In ReadRepairMetadata(Entry).Split({vbCrLf, vbLf}, StringSplitOptions.None)
                        If StringKind IsNot Nothing Then
                            If FindTomlStringEnd(Raw, StringKind, 0) >= 0 Then StringKind = Nothing
                            Continue For
                        End If
                        ' A key whose value opens a """ or ''' string starts string mode, unless
                        ' the closing delimiter appears later on the same line.
                        Dim StringStart = System.Text.RegularExpressions.Regex.Match(Raw, "^\s*[A-Za-z0-9_.-]+\s*=\s*(""{3}|'{3})")
                        If StringStart.Success Then
                            Dim Delimiter = StringStart.Groups(1).Value
                            If FindTomlStringEnd(Raw, Delimiter, StringStart.Length) < 0 Then StringKind = Delimiter
                            Continue For
                        End If
                        ' A [[mods]] header starts a new mod table, and the table before it must
                        ' already have had a modId.
                        If System.Text.RegularExpressions.Regex.IsMatch(Raw, "^\s*\[\[\s*mods\s*\]\]\s*(?:#.*)?$") Then
                            If InModTable AndAlso Not ModTableHasModId Then Throw New InvalidDataException("Mod 表缺少标识。")
                            InModTable = True
                            ModTableHasModId = False
                        ElseIf System.Text.RegularExpressions.Regex.IsMatch(Raw, "^\s*\[") Then
                            If InModTable AndAlso Not ModTableHasModId Then Throw New InvalidDataException("Mod 表缺少标识。")
                            InModTable = False
                        ElseIf InModTable Then
                            ' Only a quoted literal is accepted here. A line such as
                            ' modId="${file.jarVersion}" fails this match, hits the next check and
                            ' throws. A literal longer than 64 characters sets the flags but is
                            ' not added as an ID.
                            Dim ModIdMatch = System.Text.RegularExpressions.Regex.Match(Raw, "^\s*modId\s*=\s*[""']([A-Za-z][A-Za-z0-9_-]{1,127})[""']\s*(?:#.*)?$")
                            If ModIdMatch.Success Then
                                If ModTableHasModId Then Throw New InvalidDataException("Mod 表包含重复标识字段。")
                                AddModId(ModIdMatch.Groups(1).Value)
                                AnyModTableHasModId = True
                                ModTableHasModId = True
                            ElseIf System.Text.RegularExpressions.Regex.IsMatch(Raw, "^\s*modId\s*=") Then
                                Throw New InvalidDataException("Mod 标识使用了无法核验的表达式。")
                            End If
                        End If
                    Next
                    ' At the end of the file, an unclosed string or a final table without a modId
                    ' means the metadata is incomplete.
                    If StringKind IsNot Nothing OrElse (InModTable AndAlso Not ModTableHasModId) Then Throw New InvalidDataException("Mod 元数据不完整。")
                    If Not AnyModTableHasModId Then Throw New InvalidDataException("Forge / NeoForge 元数据缺少可核验的 Mod 标识。")
                Next
                Dim LegacyEntry = Archive.GetEntry("mcmod.info")
                If LegacyEntry IsNot Nothing Then
                    Dim LegacyJson = Newtonsoft.Json.Linq.JToken.Parse(ReadRepairMetadata(LegacyEntry))
                    Dim LegacyList As Newtonsoft.Json.Linq.JArray =
                        If(TryCast(LegacyJson, Newtonsoft.Json.Linq.JArray), TryCast(LegacyJson("modList"), Newtonsoft.Json.Linq.JArray))
                    If LegacyList Is Nothing OrElse LegacyList.Count = 0 Then Throw New InvalidDataException("旧版 Mod 元数据缺少模组清单。")
                    For Each LegacyMod In LegacyList
                        AddModId(LegacyMod("modid")?.ToString())
                    Next
                End If
            End Using
            If ModIds.Count = 0 Then Throw New InvalidDataException("没有受支持的声明式 Mod 标识元数据。")
            Return ModIds
        Catch ex As Exception
            Throw New InvalidDataException("无法安全核验 Mod 身份，已停止补全并保留原文件：" & Path.GetFileName(FilePath) & "。请检查文件是否完整或被独占锁定；旧版无标识元数据的 Mod 需要手动检查。", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first closing delimiter at or after Start that is not escaped, or
    ''' -1 if there is none. A ''' literal string has no escapes. For """, an even number of
    ''' backslashes before it means it closes the string: \""" is escaped, but \\""" closes.
    ''' </summary>
    Private Function FindTomlStringEnd(Line As String, Delimiter As String, Start As Integer) As Integer
        Dim Position = Line.IndexOf(Delimiter, Start, StringComparison.Ordinal)
        Do While Position >= 0
            If Delimiter = "'''" Then Return Position
            Dim Slashes = 0
            For Backslash = Position - 1 To 0 Step -1
                If Line(Backslash) <> "\"c Then Exit For
                Slashes += 1
            Next
            If Slashes Mod 2 = 0 Then Return Position
            Position = Line.IndexOf(Delimiter, Position + Delimiter.Length, StringComparison.Ordinal)
        Loop
        Return -1
    End Function

    ''' <summary>
    ''' Besides the declared length, it limits the bytes actually decompressed to 1 MiB. The strict
    ''' UTF-8 decoder throws on invalid bytes, and a leading BOM is removed.
    ''' </summary>
    Private Function ReadRepairMetadata(Entry As System.IO.Compression.ZipArchiveEntry) As String
        If Entry.Length < 1 OrElse Entry.Length > 1048576 Then Throw New InvalidDataException("Mod 元数据长度不受支持。")
        Using Stream = Entry.Open(), Output As New MemoryStream()
            Dim Buffer(8191) As Byte
            Dim Read As Integer
            Do
                Read = Stream.Read(Buffer, 0, Buffer.Length)
                If Read = 0 Then Exit Do
                If Output.Length + Read > 1048576 Then Throw New InvalidDataException("Mod 元数据超过读取上限。")
                Output.Write(Buffer, 0, Read)
            Loop
            Return New Text.UTF8Encoding(False, True).GetString(Output.ToArray()).TrimStart(ChrW(&HFEFF))
        End Using
    End Function

    ''' <summary>
    ''' Tells whether a reply still belongs to the instance that the chat history currently tracks,
    ''' comparing both paths without regard to case.
    ''' </summary>
    Private Function IsChatHistoryTarget(TargetRoot As String, TargetVersionPath As String) As Boolean
        Return String.Equals(ChatHistoryRoot, TargetRoot, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(ChatHistoryVersionPath, TargetVersionPath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The observation log is built outside the lock and capped at MaxToolObservationHistoryChars.
    ''' Each observation is cleaned with only the budget that is left, and a newline is added only
    ''' while there is still room.
    ''' </summary>
    Private Sub StoreChatTurn(TargetRoot As String, TargetVersionPath As String, Prompt As String, Reply As String,
                              Observations As IEnumerable(Of String))
        Dim ObservationLog As New Text.StringBuilder()
        For Each Observation In Observations
            Dim Remaining = MaxToolObservationHistoryChars - ObservationLog.Length
            If Remaining <= 0 Then Exit For
            Dim Clean = SanitizeForCloud(If(Observation, ""), Remaining)
            ObservationLog.Append(Clean, 0, Math.Min(Clean.Length, Remaining))
            If ObservationLog.Length < MaxToolObservationHistoryChars Then ObservationLog.Append(vbLf)
        Next
        SyncLock ChatHistoryLock
            '异步回复完成前用户可能已切换实例，旧回复不得污染新实例的记忆上下文。
            If Not IsChatHistoryTarget(TargetRoot, TargetVersionPath) Then Return
            ChatHistory.Add(New KeyValuePair(Of String, String)("玩家", Prompt.Trim()))
            If ObservationLog.Length > 0 Then ChatHistory.Add(New KeyValuePair(Of String, String)(ToolObservationHistoryRole, ObservationLog.ToString()))
            ChatHistory.Add(New KeyValuePair(Of String, String)("彩虹 AI", Reply))
            TrimChatHistory()
        End SyncLock
    End Sub

    ''' <summary>
    ''' First removes the oldest entries until the count limit is met. It then walks from newest to
    ''' oldest and shares one character budget among observation entries. Example: with a budget of
    ''' 1000 and observations of 700 then 500 characters, the newer one stays, the older one is cut
    ''' to 300, and any earlier observations are removed.
    ''' </summary>
    Private Sub TrimChatHistory()
        Do While ChatHistory.Count > MaxChatHistoryItems
            ChatHistory.RemoveAt(0)
        Loop
        Dim RemainingChars = MaxToolObservationHistoryChars
        For Index = ChatHistory.Count - 1 To 0 Step -1
            If ChatHistory(Index).Key <> ToolObservationHistoryRole Then Continue For
            Dim Value = ChatHistory(Index).Value
            If RemainingChars <= 0 Then
                ChatHistory.RemoveAt(Index)
            ElseIf Value.Length > RemainingChars Then
                ChatHistory(Index) = New KeyValuePair(Of String, String)(ToolObservationHistoryRole, Value.Substring(0, RemainingChars))
                RemainingChars = 0
            Else
                RemainingChars -= Value.Length
            End If
        Next
    End Sub

    Private Function HasConfigReadReceipt(Plan As DeepSeekChatResult, Item As AiProposedAction) As Boolean
        Dim ReceiptHash As String = Nothing
        ' Backslashes in the target are turned into forward slashes to match the receipt keys. A
        ' null target becomes an empty key.
        If Plan.ToolReadReceipts.TryGetValue(If(Item.Target, "").Replace("\", "/"), ReceiptHash) AndAlso
           String.Equals(ReceiptHash, Item.ExpectedSha256, StringComparison.OrdinalIgnoreCase) Then
            ' The matching receipt must also be exactly 64 hex characters.
            Return Text.RegularExpressions.Regex.IsMatch(If(ReceiptHash, ""), "\A[a-fA-F0-9]{64}\z")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False if the watcher reports a running game or if any java or javaw process has not
    ''' exited. Any exception also gives False, so an error counts as the game still running.
    ''' </summary>
    Private Function AreGameProcessesStopped() As Boolean
        Try
            If ModWatcher.HasRunningMinecraft Then Return False
            For Each ProcessName In {"java", "javaw"}
                For Each GameProcess In Process.GetProcessesByName(ProcessName)
                    Using GameProcess
                        If Not GameProcess.HasExited Then Return False
                    End Using
                Next
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Module
