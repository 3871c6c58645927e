Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Formatting
Imports Newtonsoft.Json.Linq

Partial Public Module RainbowAi
#Region "彩虹之城中转站"
    ''' <summary>
    ''' Called only while RelaySessionLock is held. Unless ForceRefresh is set, a cached token is
    ''' returned. Otherwise it tries the refresh token, falls back to registering this install when
    ''' no bundle comes back, and then stores the new bundle.
    ''' </summary>
    Private Async Function GetRelayAccessTokenCoreAsync(ForceRefresh As Boolean, Token As CancellationToken) _
        As Task(Of String)
        ' A cached access token is reused only while it has more than 60 seconds left, so it
        ' cannot expire during the request that uses it.
        If Not ForceRefresh AndAlso
           Not String.IsNullOrWhiteSpace(RelayAccessToken) AndAlso
           RelayAccessExpiresAtUtc > DateTimeOffset.UtcNow.AddSeconds(RelayAccessRefreshSkewSeconds) Then
            Return RelayAccessToken
        End If

        Dim Bundle As RelayTokenBundle = Nothing
        ' A refresh token with 60 seconds or less left is not sent, because it could lapse in
        ' transit. The ElseIf branch discards it instead, so registration runs.
        If Not String.IsNullOrWhiteSpace(RelayRefreshToken) AndAlso
           RelayRefreshExpiresAtUtc > DateTimeOffset.UtcNow.AddSeconds(60) Then
            Try
                Bundle = Await RequestRelayTokensAsync(
                    "session/refresh",
                    New JObject From {
                        {"refresh_token", RelayRefreshToken}
                    },
                    Token).ConfigureAwait(False)
            Catch ex As RelayRequestException When ex.StatusCode = HttpStatusCode.Unauthorized OrElse
                                                  ex.StatusCode = HttpStatusCode.Forbidden
                ' A 401 or 403 on refresh means the session was rejected. Credentials are cleared
                ' and Bundle stays Nothing, so registration follows. Other status codes and
                ' network errors propagate to the caller.
                ClearRelaySessionCredentialsCore()
            End Try
        ElseIf Not String.IsNullOrWhiteSpace(RelayRefreshToken) Then
            ClearRelaySessionCredentialsCore()
        End If

        If Bundle Is Nothing Then
            ' Registration sends the install id and client version to get a fresh token pair. If
            ' it fails, the exception reaches the caller with no further retry.
            Bundle = Await RequestRelayTokensAsync(
                "session/register",
                New JObject From {
                    {"install_id", RelayInstallId},
                    {"client_version", RelayClientVersion}
                },
                Token).ConfigureAwait(False)
        End If

        ' The result is read back from RelayAccessToken after the bundle is applied, so callers
        ' get whatever the apply step stored there.
        ApplyRelayTokenBundleCore(Bundle)
        Return RelayAccessToken
    End Function

    ''' <summary>
    ''' Each call builds its own handler and client and posts Body as compact JSON to the resolved
    ''' route. Only a 2xx response whose body fits in 64 KiB is parsed into a bundle.
    ''' </summary>
    Private Async Function RequestRelayTokensAsync(Route As String, Body As JObject, Token As CancellationToken) _
        As Task(Of RelayTokenBundle)
        Dim EndpointUrl = ResolveRelayRoute(Route)

        ' With redirects turned off, a 3xx answer is not a success status and is raised as a
        ' RelayRequestException.
        Using Handler As New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
            .AllowAutoRedirect = False
        }
            Using Client As New HttpClient(Handler)
                Client.Timeout = TimeSpan.FromSeconds(30)
                Client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                Client.DefaultRequestHeaders.UserAgent.ParseAdd("RainbowCity-PCL/1.0")
                Client.DefaultRequestHeaders.TryAddWithoutValidation("X-Rainbow-Launcher-Version", RelayClientVersion)
                Using LinkedTokenSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
                    ' Client.Timeout may not cover reading the body after headers arrive. This
                    ' linked 30-second limit also covers that read and still honours the caller's
                    ' token.
                    LinkedTokenSource.CancelAfter(TimeSpan.FromSeconds(30))
                    Using Request As New HttpRequestMessage(HttpMethod.Post, EndpointUrl)
                        ' A new GUID is generated per call, so two calls never share an
                        ' Idempotency-Key, even for the same route and body.
                        Request.Headers.TryAddWithoutValidation("Idempotency-Key", Guid.NewGuid().ToString("D"))
                        Request.Content = New StringContent(Body.ToString(None), Encoding.UTF8, "application/json")
                        ' ResponseHeadersRead leaves the body unread so the size limit applies
                        ' before it is buffered.
                        Using Response = Await Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead,
                                                                LinkedTokenSource.Token).ConfigureAwait(False)
                            If Not Response.IsSuccessStatusCode Then
                                ' The status code and any Retry-After seconds travel on the
                                ' exception. This lets GetRelayAccessTokenCoreAsync tell rejected
                                ' credentials (401/403) from other failures.
                                Throw New RelayRequestException(Response.StatusCode, ReadRetryAfterSeconds(Response))
                            End If
                            Dim Text = Await ReadLimitedResponseTextAsync(
                                Response.Content, 64 * 1024, LinkedTokenSource.Token).ConfigureAwait(False)
                            Return ParseRelayTokenBundle(Text)
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads the whole body under a byte cap and decodes it as UTF-8. Cancellation through Token
    ''' stops the read between chunks.
    ''' </summary>
    Private Async Function ReadLimitedResponseTextAsync(Content As HttpContent, MaxBytes As Integer, Token As CancellationToken) _
        As Task(Of String)
        If Content Is Nothing Then
            Throw New InvalidDataException("彩虹之城 AI 会话响应为空。")
        End If
        ' A declared Content-Length above the cap fails before any body bytes are read. A missing
        ' length falls through to the running check in the loop.
        If Content.Headers.ContentLength.HasValue AndAlso Content.Headers.ContentLength.Value > MaxBytes Then
            Throw New InvalidDataException("彩虹之城 AI 会话响应超过安全上限。")
        End If
        Using Stream = Await Content.ReadAsStreamAsync().ConfigureAwait(False)
            Using Buffer As New MemoryStream()
                Dim Bytes(4095) As Byte
                While True
                    Dim Count = Await Stream.ReadAsync(Bytes, 0, Bytes.Length, Token).ConfigureAwait(False)
                    If Count = 0 Then Exit While
                    ' This covers bodies with no Content-Length or a wrong one. With MaxBytes =
                    ' 65536, a body of exactly 65536 bytes is accepted and 65537 throws.
                    If Buffer.Length + Count > MaxBytes Then
                        Throw New InvalidDataException("彩虹之城 AI 会话响应超过安全上限。")
                    End If
                    Buffer.Write(Bytes, 0, Count)
                End While
                ' The bytes are decoded only after the whole body is read, so a multi-byte
                ' character split across 4096-byte chunks is not corrupted.
                Return Encoding.UTF8.GetString(Buffer.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Passes the shared gateway client and both token delegates to the core helper. Both delegates
    ''' take RelaySessionLock before they touch the cached session.
    ''' </summary>
    Friend Async Function RequestCurseForgeMetadataAsync(OfficialUrl As String, Method As HttpMethod, Content As String,
                                                         ContentType As String, Token As CancellationToken) _
        As Task(Of JToken)
        Return Await RequestCurseForgeMetadataCoreAsync(OfficialUrl, Method, Content, ContentType,
                                                        CurseForgeGatewayClient.Value,
                                                        AddressOf GetRelayAccessTokenAsync,
                                                        AddressOf RenewRelayAccessTokenAfterUnauthorizedAsync, Token).ConfigureAwait(False)
    End Function

#End Region

End Module
