' Stand-in for the AI relay service (RainbowAi.vb: ProductionRelayEndpoint), which cannot be reached
' from here: sessions, a streamed chat/completions whose answers are built from the request (see
' Answers.vb), and the CurseForge gateway. HTTPS on 127.0.0.1 with a certificate made at start.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json.Nodes
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Features
Imports Microsoft.Extensions.Logging
Imports Relay.Answers

Public Module Relay

    ' The client accepts expires_in 30..86400 and refresh_expires_in 300..31622400 (RainbowAi.vb).
    Private Const AccessLifetime As Integer = 900, RefreshLifetime As Integer = 30 * 86400
    ' Token -> (install id, expiry), kept in memory only.
    Private ReadOnly AccessTokens As New Dictionary(Of String, (String, DateTimeOffset)), RefreshTokens As New Dictionary(Of String, (String, DateTimeOffset))
    ' The handler's default proxy takes HTTPS_PROXY and NO_PROXY when set (on Windows, else the system's).
    Private ReadOnly Upstream As New HttpClient(New HttpClientHandler() With {
        .AllowAutoRedirect = False, .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate}) With {.Timeout = TimeSpan.FromSeconds(25)}

    Public Sub Main(Args As String())
        Dim PortText = If(Args.Length > 0, Args(0), Environment.GetEnvironmentVariable("PCL_RELAY_PORT"))
        Dim Port = If(String.IsNullOrWhiteSpace(PortText), 7443, Integer.Parse(PortText))
        Dim CerPath = Path.Combine(AppContext.BaseDirectory, "relay.cer")
        Dim Certificate = CreateCertificate(CerPath, "CN=PCL relay stand-in", {"127.0.0.1", "localhost"})
        Dim Builder = WebApplication.CreateBuilder(New String() {})
        Builder.Logging.SetMinimumLevel(LogLevel.Warning)
        Builder.WebHost.ConfigureKestrel(Sub(Options) Options.Listen(IPAddress.Loopback, Port, Sub(Listen) Listen.UseHttps(Certificate)))
        Dim App = Builder.Build()
        App.Use(Function(Context As HttpContext, NextStep As RequestDelegate) As Task
                    Context.Response.OnCompleted(Function()
                                                     System.Console.WriteLine($"{DateTime.Now:HH:mm:ss} {Context.Request.Method} {Context.Request.Path} -> {Context.Response.StatusCode}")
                                                     Return Task.CompletedTask
                                                 End Function)
                    Return NextStep(Context)
                End Function)
        App.MapPost("/v1/session/register", New RequestDelegate(AddressOf Register))
        App.MapPost("/v1/session/refresh", New RequestDelegate(AddressOf Refresh))
        App.MapPost("/v1/chat/completions", New RequestDelegate(AddressOf Completions))
        App.Map("/v1/curseforge/{**rest}", New RequestDelegate(AddressOf CurseForge))
        System.Console.WriteLine($"Relay stand-in: PCL_RAINBOW_AI_ENDPOINT=https://127.0.0.1:{Port}/v1{vbLf}Certificate to trust: {CerPath}{vbLf}CurseForge gateway: forwards to api.curseforge.com " &
                                 If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("CURSEFORGE_API_KEY")), "without a key", "with CURSEFORGE_API_KEY") &
                                 If(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("HTTPS_PROXY")), "", " through HTTPS_PROXY"))
        App.Run()
    End Sub

    ''' <summary>
    ''' Body {install_id, client_version} (RainbowAiRelayTokens.vb).
    ''' </summary>
    Private Async Function Register(Context As HttpContext) As Task
        Dim InstallId As Guid
        If Not Guid.TryParse(Str((Await ReadJson(Context))?("install_id")), InstallId) Then
            Await WriteError(Context, 400, "invalid_request", "install_id must be a GUID.")
        Else
            Await IssueTokens(Context, InstallId.ToString("D"))
        End If
    End Function

    ''' <summary>
    ''' Body {refresh_token}; single use, a new pair replaces it. On 401 the client clears its
    ''' session and registers again (RainbowAiRelayTokens.vb).
    ''' </summary>
    Private Async Function Refresh(Context As HttpContext) As Task
        Dim Token = Str((Await ReadJson(Context))?("refresh_token")), Entry As (InstallId As String, Expires As DateTimeOffset) = Nothing
        SyncLock RefreshTokens
            If Not RefreshTokens.Remove(Token, Entry) OrElse Entry.Expires <= DateTimeOffset.UtcNow Then Entry = Nothing
        End SyncLock
        If Entry.InstallId Is Nothing Then
            Await WriteError(Context, 401, "invalid_refresh_token", "Unknown or expired refresh token.")
        Else
            Await IssueTokens(Context, Entry.InstallId)
        End If
    End Function

    ''' <summary>
    ''' The fields ParseRelayTokenBundle (RainbowAi.vb) reads.
    ''' </summary>
    Private Function IssueTokens(Context As HttpContext, InstallId As String) As Task
        Dim Access = "rat_" & NewToken(), RefreshToken = "rrt_" & NewToken()
        SyncLock AccessTokens
            AccessTokens(Access) = (InstallId, DateTimeOffset.UtcNow.AddSeconds(AccessLifetime))
        End SyncLock
        SyncLock RefreshTokens
            RefreshTokens(RefreshToken) = (InstallId, DateTimeOffset.UtcNow.AddSeconds(RefreshLifetime))
        End SyncLock
        Return WriteJson(Context, 200, New JsonObject From {
            {"access_token", Access}, {"token_type", "Bearer"}, {"expires_in", AccessLifetime},
            {"refresh_token", RefreshToken}, {"refresh_expires_in", RefreshLifetime}})
    End Function

    Private Function NewToken() As String
        Return Convert.ToBase64String(RandomNumberGenerator.GetBytes(32)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' The chat and gateway routes want a live access token; the client renews once on 401.
    ''' </summary>
    Private Function Authorized(Context As HttpContext) As Boolean
        Dim Header = Context.Request.Headers.Authorization.ToString(), Entry As (String, Expires As DateTimeOffset) = Nothing
        SyncLock AccessTokens
            Return Header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) AndAlso
                   AccessTokens.TryGetValue(Header.Substring(7).Trim(), Entry) AndAlso Entry.Expires > DateTimeOffset.UtcNow
        End SyncLock
    End Function

    ''' <summary>
    ''' Streams the built answer the way StreamJsonCompletionAttemptAsync (RainbowAiCompletionStream.vb) reads
    ''' it: SSE "data:" lines with choices[0].delta.reasoning_content / content, then
    ''' finish_reason "stop" and [DONE].
    ''' </summary>
    Private Async Function Completions(Context As HttpContext) As Task
        If Not Authorized(Context) Then
            Await WriteError(Context, 401, "invalid_access_token", "Unknown or expired access token.")
            Return
        End If
        Dim Messages = TryCast((Await ReadJson(Context))?("messages"), JsonArray)
        If Messages Is Nothing Then
            Await WriteError(Context, 400, "invalid_request", "messages must be an array.")
            Return
        End If
        Dim SystemText = String.Join(vbLf, Messages.Where(Function(Item) Str(Item?("role")) = "system").Select(Function(Item) Str(Item("content"))))
        Dim UserText = String.Join(vbLf, Messages.Where(Function(Item) Str(Item?("role")) <> "system").Select(Function(Item) Str(Item?("content"))))
        Dim Answer = Answers.Build(SystemText, UserText), Json = Answer.Json.ToJsonString(JsonOptions), Id = "chatcmpl-" & Guid.NewGuid().ToString("N")
        Context.Response.ContentType = "text/event-stream; charset=utf-8"
        Context.Response.Headers.CacheControl = "no-cache"
        Await SendChunk(Context, Id, New JsonObject From {{"reasoning_content", Answer.Reasoning}}, Nothing)
        Dim Index = 0
        While Index < Json.Length
            ' Pieces of about 64 characters; a surrogate pair is never cut.
            Dim Size = Math.Min(64, Json.Length - Index)
            If Char.IsHighSurrogate(Json(Index + Size - 1)) AndAlso Index + Size < Json.Length Then Size += 1
            Await SendChunk(Context, Id, New JsonObject From {{"content", Json.Substring(Index, Size)}}, Nothing)
            Index += Size
        End While
        Await SendChunk(Context, Id, New JsonObject(), "stop")
        Await Context.Response.WriteAsync("data: [DONE]" & vbLf & vbLf)
    End Function

    Private Async Function SendChunk(Context As HttpContext, Id As String, Delta As JsonObject, FinishReason As String) As Task
        Dim Chunk As New JsonObject From {{"id", Id}, {"object", "chat.completion.chunk"}, {"model", "deepseek-flash"},
            {"choices", New JsonArray(New JsonObject From {{"index", 0}, {"delta", Delta}, {"finish_reason", FinishReason}})}}
        Await Context.Response.WriteAsync("data: " & Chunk.ToJsonString(JsonOptions) & vbLf & vbLf)
        Await Context.Response.Body.FlushAsync()
    End Function

    ''' <summary>
    ''' Hands /v1/curseforge/* on to https://api.curseforge.com/v1/*, with the x-api-key header when
    ''' CURSEFORGE_API_KEY is set (the mod sites stand-in, reached through HTTPS_PROXY, needs none). The
    ''' error codes are the ones CurseForgeGatewayFailureMessage (RainbowAi.vb) tells apart.
    ''' </summary>
    Private Async Function CurseForge(Context As HttpContext) As Task
        Dim ApiKey = Environment.GetEnvironmentVariable("CURSEFORGE_API_KEY"), Response As HttpResponseMessage = Nothing, Failure = ""
        If Not Authorized(Context) Then
            Await WriteError(Context, 401, "invalid_access_token", "Unknown or expired access token.")
            Return
        End If
        ' The raw target keeps the path and query exactly as the client escaped them.
        Dim RawTarget = Context.Features.Get(Of IHttpRequestFeature)().RawTarget
        Using Request As New HttpRequestMessage(New HttpMethod(Context.Request.Method), "https://api.curseforge.com/v1/" & RawTarget.Substring(RawTarget.IndexOf("/curseforge/") + 12))
            If Not String.IsNullOrWhiteSpace(ApiKey) Then Request.Headers.TryAddWithoutValidation("x-api-key", ApiKey)
            Request.Headers.TryAddWithoutValidation("Accept", "application/json")
            If HttpMethods.IsPost(Context.Request.Method) Then
                Request.Content = New StreamContent(Context.Request.Body)
                Request.Content.Headers.TryAddWithoutValidation("Content-Type", If(Context.Request.ContentType, "application/json"))
            End If
            Try
                Response = Await Upstream.SendAsync(Request)
            Catch Ex As Exception When TypeOf Ex Is HttpRequestException OrElse TypeOf Ex Is TaskCanceledException
                Failure = Ex.Message
            End Try
        End Using
        If Response Is Nothing Then
            Await WriteError(Context, 502, "CF_UNREACHABLE", "CurseForge could not be reached: " & Failure)
        ElseIf Response.StatusCode = HttpStatusCode.Forbidden OrElse Response.StatusCode = HttpStatusCode.NotFound Then
            Await WriteError(Context, CInt(Response.StatusCode), If(Response.StatusCode = HttpStatusCode.Forbidden, "CF_FORBIDDEN", "CF_NOT_FOUND"), "CurseForge answered " & CInt(Response.StatusCode) & ".")
        Else
            Context.Response.StatusCode = CInt(Response.StatusCode)
            If Response.Headers.RetryAfter IsNot Nothing Then Context.Response.Headers.RetryAfter = Response.Headers.RetryAfter.ToString()
            Context.Response.ContentType = If(Response.Content.Headers.ContentType?.ToString(), "application/json")
            Await Response.Content.CopyToAsync(Context.Response.Body)
        End If
        Response?.Dispose()
    End Function

    Private Async Function ReadJson(Context As HttpContext) As Task(Of JsonObject)
        Try
            Return TryCast(Await JsonNode.ParseAsync(Context.Request.Body), JsonObject)
        Catch Ex As System.Text.Json.JsonException
            Return Nothing
        End Try
    End Function

    Private Function WriteJson(Context As HttpContext, Status As Integer, Body As JsonNode) As Task
        Context.Response.StatusCode = Status
        Context.Response.ContentType = "application/json; charset=utf-8"
        Return Context.Response.WriteAsync(Body.ToJsonString(JsonOptions))
    End Function

    ''' <summary>
    ''' Errors are {"error":{"code","message"}}; the gateway client reads error.code (RainbowAiCrashAnalysis.vb).
    ''' </summary>
    Private Function WriteError(Context As HttpContext, Status As Integer, Code As String, Message As String) As Task
        Return WriteJson(Context, Status, New JsonObject From {{"error", New JsonObject From {{"code", Code}, {"message", Message}}}})
    End Function

End Module
