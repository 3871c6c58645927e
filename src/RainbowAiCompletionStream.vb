' Sends one streamed completion request and returns the assembled reply text after passing it
' through NormalizeJsonText. The body is posted as compact JSON with a bearer token and an
' idempotency key. The reply is read as server-sent events through BoundedSseLineReader, and each
' data line is parsed for choices[0] and its delta. Reasoning deltas only raise a fixed signal on
' the Reasoning callback, while content deltas are buffered. The caller's stopwatch is only read
' here, never restarted, so time already spent counts against RequestLimit before the request and
' before every line read.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading

Partial Public Module RainbowAi

    ''' <summary>
    ''' Returns only after a [DONE] marker or a finish_reason of stop has been seen and non-empty
    ''' content has been collected. Every other outcome throws, so callers never receive a partial
    ''' reply. A non-success HTTP status surfaces as RelayRequestException, carrying the status and
    ''' any Retry-After seconds.
    ''' </summary>
    Private Async Function StreamJsonCompletionAttemptAsync(Endpoint As String, Body As JObject, AccessToken As String, IdempotencyKey As String, Reasoning As Action(Of String), Status As Action(Of String), Token As CancellationToken, RequestLimit As TimeSpan, RequestTimer As Stopwatch) As Task(Of String)
        Dim RemainingTime = RequestLimit - RequestTimer.Elapsed
        ' An exhausted budget fails here, before any connection is opened.
        If RemainingTime <= TimeSpan.Zero Then Throw New TimeoutException("彩虹之城 AI 请求超过 4 分钟安全上限。")

        Dim Handler As HttpClientHandler = Nothing
        Try
        ' Redirects are not followed. A 3xx reply is not a success status, so it throws at the status check below.
        Handler = New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
            .AllowAutoRedirect = False
        }
        Dim Client As HttpClient = Nothing
        Try
        Client = New HttpClient(Handler)
        ' The remaining budget bounds the SendAsync call. Reads of the body below are limited by
        ' their own idle and budget checks.
        Client.Timeout = RemainingTime
        Client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/event-stream"))
        Client.DefaultRequestHeaders.UserAgent.ParseAdd("RainbowCity-PCL/1.0")
        Client.DefaultRequestHeaders.TryAddWithoutValidation("X-Rainbow-Launcher-Version", RelayClientVersion)
        ' Cancelling the token also aborts any in-flight send on this client, alongside the token
        ' passed to SendAsync.
        Using RequestCancellation = Token.Register(AddressOf Client.CancelPendingRequests)
            Using Request As New HttpRequestMessage(HttpMethod.Post, Endpoint)
                Request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                Request.Headers.TryAddWithoutValidation("Idempotency-Key", IdempotencyKey)
                Request.Content = New StringContent(Body.ToString(Formatting.None), Encoding.UTF8, "application/json")
                ' ResponseHeadersRead returns as soon as the headers arrive, so the body can be
                ' consumed line by line instead of being buffered whole.
                Using Response = Await Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead, Token).ConfigureAwait(False)
                    If Not Response.IsSuccessStatusCode Then Throw New RelayRequestException(Response.StatusCode, ReadRetryAfterSeconds(Response))
                    SafeCallback(Status, "彩虹之城 AI 正在分析……")

                    Dim BufferedContent As New StringBuilder()
                    Dim SawDone As Boolean = False, SawStop As Boolean = False
                    Dim ParsedSseEvents As Integer = 0, ParsedContentChunks As Integer = 0, InvalidPayloadChunks = 0
                    Using ContentStream As Stream = Await Response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                        ' Closing the stream on cancellation unblocks a pending read that might
                        ' not observe the token itself.
                        Using Cancellation As CancellationTokenRegistration = Token.Register(AddressOf ContentStream.Close)
                            ' The reader gets a per-line cap of 512 KiB and a second bound of 4
                            ' MiB. The line-length checks below repeat the 512 KiB value.
                            Dim Reader As New BoundedSseLineReader(ContentStream, 512 * 1024, 4L * 1024 * 1024)
                            Do
                                Token.ThrowIfCancellationRequested()
                                RemainingTime = RequestLimit - RequestTimer.Elapsed
                                If RemainingTime <= TimeSpan.Zero Then Throw New TimeoutException("彩虹之城 AI 请求超过 4 分钟安全上限。")
                                ' Each read races an idle timer. The linked source lets the timer
                                ' be cancelled once the read wins, so no delay outlives its
                                ' iteration. The timer also ends when Token is cancelled.
                                Dim ReadLineTask = Reader.ReadLineAsync(Token)
                                Dim CompletedTask As Task
                                Using TimeoutSource = CancellationTokenSource.CreateLinkedTokenSource(Token)
                                    ' The idle wait is the smaller of 45 seconds and the remaining
                                    ' budget. For example, with 20 seconds left it waits 20
                                    ' seconds, so the overall limit is reported when that wait runs out.
                                    Dim TimeoutTask = Task.Delay(If(RemainingTime < TimeSpan.FromSeconds(45), RemainingTime, TimeSpan.FromSeconds(45)), TimeoutSource.Token)
                                    CompletedTask = Await Task.WhenAny(ReadLineTask, TimeoutTask).ConfigureAwait(False)
                                    If ReferenceEquals(CompletedTask, ReadLineTask) Then TimeoutSource.Cancel()
                                End Using
                                ' The timer won. Cancellation takes precedence over a timeout
                                ' report. Otherwise the stream is disposed so the stranded read
                                ' ends, and the continuation observes that read's exception so it
                                ' is not left unobserved.
                                If Not ReferenceEquals(CompletedTask, ReadLineTask) Then
                                    Token.ThrowIfCancellationRequested()
                                    Try : ContentStream.Dispose() : Catch : End Try
                                    Dim AbandonedReadTask As Task = ReadLineTask
                                    AbandonedReadTask.ContinueWith(Sub(FaultedTask)
                                                                     Dim Ignored = FaultedTask.Exception
                                                                 End Sub, CancellationToken.None, TaskContinuationOptions.NotOnRanToCompletion Or TaskContinuationOptions.NotOnCanceled Or TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default)
                                    ' This separates running out of the overall budget from 45
                                    ' seconds without data. When the wait was shortened to the
                                    ' remaining budget, elapsed time has now reached the limit.
                                    If RequestTimer.Elapsed >= RequestLimit Then Throw New TimeoutException("彩虹之城 AI 请求超过 4 分钟安全上限。")
                                    Throw New TimeoutException("彩虹之城 AI 流式响应超过 45 秒没有新数据。")
                                End If
                                Dim Line As String = Nothing
                                Try
                                    Line = Await ReadLineTask.ConfigureAwait(False)
                                Catch Ex As Exception
                                    ' A read that fails because cancellation closed the stream is
                                    ' reported as a cancellation, not as the I/O error it raised.
                                    If Token.IsCancellationRequested Then Throw New OperationCanceledException(Token)
                                    Throw
                                End Try
                                Token.ThrowIfCancellationRequested()
                                ' A null line marks the end of the stream. Whether the reply
                                ' completed is judged after the loop.
                                If Line Is Nothing Then Exit Do
                                ParsedSseEvents += 1
                                ' ParsedSseEvents counts every line, including blank and non-data
                                ' lines, so 50,000 caps total lines. The 20,000 limit below caps
                                ' data lines only.
                                If ParsedSseEvents > 50000 Then Throw New InvalidDataException("彩虹之城 AI 流式响应事件过多。")
                                If Line.Length > 512 * 1024 Then Throw New InvalidDataException("彩虹之城 AI 单个流式片段超过安全上限。")
                                ' Only data: lines carry a payload, and the prefix match ignores
                                ' case. All other lines, including the blank separators, are
                                ' skipped.
                                If String.IsNullOrWhiteSpace(Line) OrElse Not Line.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Continue Do
                                ParsedContentChunks += 1
                                If ParsedContentChunks > 20000 Then Throw New InvalidDataException("彩虹之城 AI 流式数据事件过多。")
                                ' Substring(5) drops the five characters of "data:", and Trim
                                ' removes the optional space after the colon, so "data: {..}"
                                ' becomes "{..}".
                                Dim Data = Line.Substring(5).Trim()
                                If Data.Length > 512 * 1024 Then Throw New InvalidDataException("彩虹之城 AI 单个流式数据片段超过安全上限。")
                                ' [DONE] ends reading at once. Either this marker or a stop finish
                                ' satisfies the completion check after the loop.
                                If Data = "[DONE]" Then SawDone = True : Exit Do
                                Dim ReasoningContent As String = Nothing, ContentPart As String = Nothing
                                Try
                                    ' A payload without choices[0] is skipped and is not counted
                                    ' as invalid.
                                    Dim Choice = JObject.Parse(Data).SelectToken("choices[0]")
                                    If Choice Is Nothing Then Continue Do
                                    Dim FinishReason = CType(Choice("finish_reason"), String)
                                    ' A length finish means the reply was truncated, so the whole
                                    ' attempt fails rather than returning cut-off JSON.
                                    If String.Equals(FinishReason, "length", StringComparison.Ordinal) Then Throw New InvalidDataException("AI 输出达到长度上限，结果不完整；未执行任何操作。请缩小问题范围后重试。")
                                    ' Stop only sets the flag. Reading continues until [DONE]
                                    ' arrives or the stream ends.
                                    If String.Equals(FinishReason, "stop", StringComparison.Ordinal) Then SawStop = True
                                    Dim Delta = Choice("delta")
                                    If Delta Is Nothing Then Continue Do
                                    ReasoningContent = CType(Delta("reasoning_content"), String)
                                    ContentPart = CType(Delta("content"), String)
                                Catch Ex As JsonException
                                    InvalidPayloadChunks += 1
                                    ' Malformed payloads are tolerated up to a point. Only the
                                    ' first three are logged, at trace level, and the 21st makes
                                    ' the attempt fail.
                                    If InvalidPayloadChunks <= 3 Then RainbowCompatibility.Log(Ex, "[AI] 忽略无法解析的彩虹之城 AI 流式片段", MeloongCore.LogLevel.Trace, "出现错误")
                                    If InvalidPayloadChunks > 20 Then Throw New InvalidDataException("彩虹之城 AI 流式响应包含过多无效数据。")
                                    Continue Do
                                End Try
                                ' Only the fact that reasoning arrived is reported, as the fixed
                                ' text "analysis-chunk". The reasoning text itself is discarded.
                                If Not String.IsNullOrEmpty(ReasoningContent) Then SafeCallback(Reasoning, "analysis-chunk")
                                If String.IsNullOrEmpty(ContentPart) Then Continue Do
                                ' Total content is capped at 262,144 characters. For example, with
                                ' 262,000 already buffered, a 200-character part reaches 262,200
                                ' and fails.
                                If BufferedContent.Length + ContentPart.Length > 256 * 1024 Then Throw New InvalidDataException("彩虹之城 AI 返回内容超过安全上限。")
                                BufferedContent.Append(ContentPart)
                            Loop
                        End Using
                    End Using
                    ' A stream that ends without [DONE] or stop is treated as interrupted, even if
                    ' content was collected.
                    If Not SawDone AndAlso Not SawStop Then Throw New InvalidDataException("彩虹之城 AI 流式响应在完成标记前中断。")
                    Dim Result = BufferedContent.ToString().Trim()
                    If String.IsNullOrWhiteSpace(Result) Then Throw New InvalidDataException("彩虹之城 AI 返回了空结果。")
                    ' Only trimmed, non-blank content reaches NormalizeJsonText.
                    Return NormalizeJsonText(Result)
                End Using
            End Using
        End Using
        Finally
            ' Client and handler are disposed in separate Finally blocks, so the handler is still
            ' released if creating the client throws.
            If Client IsNot Nothing Then Client.Dispose()
        End Try
        Finally
            If Handler IsNot Nothing Then Handler.Dispose()
        End Try
    End Function

End Module
