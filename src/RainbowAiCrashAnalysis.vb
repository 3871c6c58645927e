' Sends CurseForge API requests through the Rainbow City relay and runs crash analysis that merges
' a local pass with a streamed AI answer. The CurseForge path fetches one session token, tries the
' request, and on a first 401 renews the token and tries once more. It maps every transport,
' status and format failure to a user-facing exception. Crash analysis always builds a local
' result first, then only contacts the AI when the relay is configured and auto-analysis is on. On
' any AI failure other than caller cancellation it falls back to that local result.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module RainbowAi

    ''' <summary>
    ''' 通过彩虹之城中转访问 CurseForge API（401 时续期会话 token 后重试一次）。
    ''' 解析后返回完整响应的 JToken，供批量等不能丢失数组形态的场景使用。
    ''' </summary>
#Disable Warning BC42105
    Friend Async Function RequestCurseForgeMetadataCoreAsync(
        OfficialUrl As String,
        Method As HttpMethod,
        Content As String,
        ContentType As String,
        Client As HttpClient,
        GetAccessToken As Func(Of Threading.CancellationToken, Task(Of String)),
        RenewAccessToken As Func(Of String, Threading.CancellationToken, Task(Of String)),
        Token As Threading.CancellationToken) As Task(Of JToken)
        ' This call sits outside the Try, so anything it throws reaches the caller untranslated
        ' and before any token is fetched.
        ResolveCurseForgeGatewayEndpoint(OfficialUrl)

#Enable Warning BC42105
        Try
            Dim SessionAccessToken = Await GetAccessToken(Token).ConfigureAwait(False)

            ' Pass 0 may end in renewal; pass 1 either returns or throws, because a second 401
            ' falls into the Else branch as a non-success status.
            For InternalRenewCount = 0 To 1
                Dim NeedRenew As Boolean = False
                ' Each attempt gets its own 30-second limit linked to the caller's token. A
                ' timeout cancels only RequestCts, which lets the filter on the outer catch tell a
                ' timeout from caller cancellation.
                Using RequestCts As Threading.CancellationTokenSource = Threading.CancellationTokenSource.CreateLinkedTokenSource(Token)
                    RequestCts.CancelAfter(TimeSpan.FromSeconds(30))
                    Using Request As HttpRequestMessage = CreateCurseForgeGatewayRequest(OfficialUrl, Method, Content, ContentType, SessionAccessToken)
                        ' Headers are read first so the body can be read below with an explicit
                        ' size cap instead of being buffered whole.
                        Using Response = Await Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead, RequestCts.Token).ConfigureAwait(False)
                            ' Renewal is deferred through NeedRenew until after the Using blocks,
                            ' so the 401 response and request are disposed before the second
                            ' attempt.
                            If Response.StatusCode = HttpStatusCode.Unauthorized AndAlso InternalRenewCount = 0 Then
                                ' 公共会话 token 可能已失效，续期后重试一次
                                NeedRenew = True
                            Else
                                If Not Response.IsSuccessStatusCode Then
                                    Dim Code As String = ""
                                    ' 错误响应体体积未知，读取时限制大小避免恶意服务端撑爆内存
                                    Try
                                        ' Error bodies are capped at 65536 bytes; a parse or size
                                        ' failure only loses the code, and a status-based error is
                                        ' still thrown.
                                        Dim ErrJson = JObject.Parse(Await ReadLimitedResponseTextAsync(Response.Content, 64 * 1024, RequestCts.Token).ConfigureAwait(False))
                                        ' Prefers error.code when "error" is an object, otherwise
                                        ' a top-level code; either may be missing, leaving Code as
                                        ' Nothing.
                                        Code = If(ErrJson("error")?.Type = JTokenType.Object, ErrJson("error")("code")?.ToString(), ErrJson("code")?.ToString())
                                    Catch ex As JsonException
                                        ' 响应体不是有效 JSON，忽略错误详情
                                    Catch ex As InvalidDataException
                                        ' 错误响应过大时忽略错误详情
                                    End Try
                                    Throw New InvalidOperationException(CurseForgeGatewayFailureMessage(Response.StatusCode, Code, ReadRetryAfterSeconds(Response)))
                                End If

                                ' Success bodies are capped at 32 × 1024 × 1024 = 33554432 bytes;
                                ' an InvalidDataException from here is replaced by the outer
                                ' handler.
                                Dim TextResult = Await ReadLimitedResponseTextAsync(Response.Content, 32 * 1024 * 1024, RequestCts.Token).ConfigureAwait(False)
                                Try
                                    ' Parsed as JToken rather than JObject so array responses keep
                                    ' their shape.
                                    Return JToken.Parse(TextResult)
                                Catch ex As JsonException
                                    Throw New InvalidDataException("公共 CurseForge 服务返回的数据格式无效，请稍后重试。")
                                End Try
                            End If
                        End Using
                    End Using
                End Using

                If NeedRenew Then
                    ' Renewal uses the caller's token, not the per-attempt 30-second one.
                    SessionAccessToken = Await RenewAccessToken(SessionAccessToken, Token).ConfigureAwait(False)
                End If
            Next

            Throw New InvalidOperationException("公共 CurseForge 服务会话认证失败，请重试，或配置个人 API Key 直连。")
        Catch ex As RelayRequestException
            ' Relay failures carry their own status and Retry-After, so they get the same message
            ' shape as HTTP errors, with an empty code.
            Throw New InvalidOperationException(CurseForgeGatewayFailureMessage(ex.StatusCode, "", ex.RetryAfterSeconds))
        Catch ex As OperationCanceledException When Not Token.IsCancellationRequested
            Throw New TimeoutException("连接公共 CurseForge 服务超时，请检查网络后重试，或配置个人 API Key 直连。")
        Catch ex As HttpRequestException
            Throw New InvalidOperationException("无法连接公共 CurseForge 服务，请检查网络后重试，或配置个人 API Key 直连。")
        Catch ex As InvalidDataException
            Throw New InvalidDataException("公共 CurseForge 服务返回的数据格式或大小无效，请稍后重试，或配置个人 API Key 直连。")
        End Try
    End Function

    ''' <summary>
    ''' Returns a result in every case except caller cancellation, which propagates.
    ''' </summary>
    Public Async Function AnalyzeCrashAsync(Version As ModMinecraft.McInstance, LatestLog As IList(Of String), Reasoning As Action(Of String), Status As Action(Of String), Token As Threading.CancellationToken, Optional WaitForLogFlush As Boolean = True) As Task(Of DeepSeekCrashResult)
        Dim LocalResult As DeepSeekCrashResult
        Try
            If WaitForLogFlush Then
                SafeCallback(Status, "正在等待崩溃日志写入……")
                ' Gives the game two seconds to finish writing its log before it is read.
                Await Task.Delay(2000, Token).ConfigureAwait(False)
            End If
            SafeCallback(Status, "正在收集崩溃日志……")
            ' Local analysis is synchronous, so it runs on the thread pool.
            LocalResult = Await Task.Run(Function() PrepareLocalCrashResult(Version, LatestLog, Token), Token).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Log(ex, "[AI] 本地崩溃分析失败")
            ' A failed local pass still yields a result, so the AI step below can proceed with an
            ' empty repair context.
            LocalResult = New DeepSeekCrashResult With {.Title = "Minecraft 崩溃分析", .Summary = "本地分析未能完成。", .Cause = ex.Message, .ApiError = ex.Message}
        End Try

        Dim Config = LoadConfig()
        If Not IsRelayServiceConfigured() Then
            LocalResult.ApiError = "彩虹之城 AI 中转服务尚未部署，已保留 PCL 本地分析结果。"
            Return LocalResult
        End If
        If Not Config.AutoAnalyze Then
            LocalResult.ApiError = "已关闭【崩溃后自动分析】，本次仅进行本地分析。"
            Return LocalResult
        End If
        Try
            Token.ThrowIfCancellationRequested()
            SafeCallback(Status, "正在脱敏并请求彩虹之城 AI 服务……")
            ' The prompt is built only from the local repair context, which the status text
            ' describes as desensitized.
            Dim UserPrompt = BuildCrashPrompt(LocalResult.RepairContext)
            Dim Result = ParseCrashResult(Await StreamJsonCompletionAsync(CrashSystemPrompt(), UserPrompt, Reasoning, Status, Token).ConfigureAwait(False))
            Result.UsedAi = True
            ' Repair data comes from the local pass, so it is copied in before
            ' ApplyRepairFirstPolicy filters the AI's FixActions against those targets and
            ' downloads.
            Result.RepairContext = LocalResult.RepairContext
            Result.LocalAnalyzer = LocalResult.LocalAnalyzer
            Result.AllowedRepairTargets = LocalResult.AllowedRepairTargets
            Result.RepairDownloads = LocalResult.RepairDownloads
            Result.HasMissingDependencyEvidence = LocalResult.HasMissingDependencyEvidence
            Result.RepairVersionRoot = LocalResult.RepairVersionRoot
            Result.RepairMinecraftVersion = LocalResult.RepairMinecraftVersion
            Result.RepairLoaderName = LocalResult.RepairLoaderName
            Result.FixActions = ApplyRepairFirstPolicy(Result.FixActions, Result.AllowedRepairTargets, Result.RepairDownloads, Result.HasMissingDependencyEvidence)
            ' Local steps with the listed prefixes go first, then duplicates are dropped and the
            ' list is capped at 8. For example, 3 matching local steps plus 7 distinct AI steps
            ' keep all 3 local steps and the first 5 AI steps.
            Result.ManualSteps = Enumerable.Take(
                Enumerable.Distinct(
                    Enumerable.Concat(
                        Enumerable.Where(LocalResult.ManualSteps,
                            Function(Text) Text.StartsWith("依赖补全") OrElse Text.StartsWith("优先检查") OrElse Text.StartsWith("缺失文件")),
                        Result.ManualSteps)),
            8).ToList()
            ' Same merge for evidence: local CurseForge-sourced lines first, at most 8 in total.
            Result.Evidence = Enumerable.Take(
                Enumerable.Distinct(
                    Enumerable.Concat(
                        Enumerable.Where(LocalResult.Evidence,
                            Function(Text) Text.StartsWith("已从 CurseForge")),
                        Result.Evidence)),
            8).ToList()
            If String.IsNullOrWhiteSpace(Result.Summary) Then Result.Summary = LocalResult.Summary
            ' Cause falls back to the summary, which itself may already have fallen back to the
            ' local summary.
            If String.IsNullOrWhiteSpace(Result.Cause) Then Result.Cause = Result.Summary
            SafeCallback(Status, "彩虹之城 AI 分析完成")
            Return Result
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Throw
        Catch ex As OperationCanceledException
            Log(ex, "[AI] 彩虹之城 AI 崩溃分析请求超时")
            LocalResult.ApiError = "彩虹之城 AI 中转服务请求超时，已保留 PCL 本地分析结果。"
            SafeCallback(Status, "彩虹之城 AI 服务请求超时，已切换到 PCL 本地分析")
            Return LocalResult
        Catch ex As Exception
            Log(ex, "[AI] 彩虹之城 AI 崩溃分析失败")
            ' Other failures keep the local result, with the relay message and a note that local
            ' analysis was kept.
            LocalResult.ApiError = RelayFailureMessage(ex, "分析") & " 已保留 PCL 本地分析结果。"
            SafeCallback(Status, "彩虹之城 AI 服务不可用，已切换到 PCL 本地分析")
            Return LocalResult
        End Try
    End Function

End Module
