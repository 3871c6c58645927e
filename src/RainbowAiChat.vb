' Runs one chat turn through the relay. ChatAsync builds a prompt from the selected instance's
' stored history, the new request and a version snapshot, then hands it to AiToolLoop. The loop
' calls StreamJsonCompletionAsync for each model round and AiWorkspaceTools.Execute for tool calls
' against the instance root. The final JSON becomes a DeepSeekChatResult whose actions are
' filtered, and the turn is written back into the shared history. StreamJsonCompletionAsync sends
' a streaming JSON-mode request and retries once with a renewed access token after a 401.
Imports System.Threading
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Partial Public Module RainbowAi

    Public Async Function ChatAsync(Prompt As String, Reasoning As Action(Of String), Token As CancellationToken,
                 Optional Progress As Action(Of String) = Nothing) As Task(Of DeepSeekChatResult)
        ' A blank prompt or an unconfigured relay returns an error result instead of throwing.
        If String.IsNullOrWhiteSpace(Prompt) Then Return New DeepSeekChatResult With {.ErrorMessage = "请先输入任务。"}
        If Not IsRelayServiceConfigured() Then
            Return New DeepSeekChatResult With {.ErrorMessage = "彩虹之城 AI 中转服务尚未部署，暂时无法使用。"}
        End If

        ' These are declared outside the Try so the cancellation handler can store the partial
        ' turn under the same target.
        Dim Root As String = ""
        Dim VersionPath As String = ""

        Try
            Dim History As New StringBuilder()
            Dim McInstance = ModMinecraft.McInstanceSelected
            ' With no selected instance, both paths are empty strings, and that empty pair still
            ' acts as a history target.
            Root = If(McInstance Is Nothing, "", IO.Path.GetFullPath(McInstance.PathIndie))
            VersionPath = If(McInstance Is Nothing, "", IO.Path.GetFullPath(McInstance.PathVersion))
            SyncLock ChatHistoryLock
                ' History belongs to one root and version pair, so switching instance discards it.
                ' The check, the reset and the read all happen inside one lock, so the history
                ' cannot change between them.
                If Not IsChatHistoryTarget(Root, VersionPath) Then
                    ChatHistory.Clear()
                    ChatHistoryRoot = Root
                    ChatHistoryVersionPath = VersionPath
                End If
                ' Only the newest MaxChatHistoryItems entries are sent; with 12 stored and a limit
                ' of 8, Skip(4) keeps the last 8.
                For Each Item In ChatHistory.Skip(Math.Max(0, ChatHistory.Count - MaxChatHistoryItems))
                    History.AppendLine(Item.Key & "：" & Item.Value)
                Next
            End SyncLock
            History.AppendLine("玩家：" & Prompt.Trim())
            History.AppendLine()
            History.AppendLine(BuildCurrentVersionSnapshot())

            Dim LoopResult = Await AiToolLoop.RunAsync(
                History.ToString(),
                Function(PromptValue, Cancel) StreamJsonCompletionAsync(ChatSystemPrompt(), PromptValue, Reasoning, Progress, Cancel),
                Function(ToolName, Arguments, Cancel) AiWorkspaceTools.Execute(ToolName, Arguments, Root, Cancel),
                Function(Value) SanitizeForCloud(Value, 70000),
                Progress,
                Token).ConfigureAwait(False)

            Dim Result = ParseChatResult(LoopResult.FinalJson)
            Result.TargetRoot = Root
            Result.TargetVersionPath = VersionPath
            Result.ToolReadReceipts = LoopResult.ReadReceipts
            Result.ToolCount = LoopResult.ToolCount
            ' Null or unknown action types are dropped and at most five remain. IsNew then filters
            ' only those five, so the result can hold fewer than five even when later actions were
            ' new.
            Result.Actions = Result.Actions.Where(Function(Item) Item IsNot Nothing AndAlso AssistantActionTypes.Contains(Item.ActionType)).Take(5).ToList()
            Result.Actions = Result.Actions.Where(Function(Item) IsNew(Item, Root)).ToList()
            ' Tool observations are stored with the reply so later turns can build on them.
            StoreChatTurn(Root, VersionPath, Prompt, Result.Reply, LoopResult.Observations)
            Return Result
        Catch ex As AiToolLoop.CancellationException When Token.IsCancellationRequested
            StoreChatTurn(Root, VersionPath, Prompt, "任务已取消，已保留完成的只读工具观测；尚未应用更改。", ex.PartialResult.Observations)
            Throw
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Throw
        Catch ex As OperationCanceledException
            Log(ex, "[AI] 彩虹之城 AI 聊天请求超时", Nothing, "出现错误")
            Return New DeepSeekChatResult With {.ErrorMessage = "彩虹之城 AI 中转服务请求超时，请稍后重试。"}
        Catch ex As Exception
            Log(ex, "[AI] 彩虹之城 AI 聊天请求失败", Nothing, "出现错误")
            Return New DeepSeekChatResult With {.ErrorMessage = RelayFailureMessage(ex, "请求")}
        End Try
    End Function

    Private Async Function StreamJsonCompletionAsync(SystemPrompt As String, UserPrompt As String,
                                                     Reasoning As Action(Of String), Status As Action(Of String),
                                                     Token As CancellationToken) As Task(Of String)
        Dim Endpoint = ResolveRelayCompletionEndpoint()
        ' The same Timeout and already started Stopwatch are passed to both attempts rather than
        ' restarted for each one.
        Dim Timeout = TimeSpan.FromMinutes(4)
        Dim Watch = Stopwatch.StartNew()
        Dim Payload As New JObject From {
            {"model", RelayModel},
            {"messages", New JArray From {
                New JObject From {{"role", "system"}, {"content", SystemPrompt}},
                New JObject From {{"role", "user"}, {"content", UserPrompt}}
            }},
            {"stream", True},
            {"thinking", New JObject From {{"type", "enabled"}}},
            {"response_format", New JObject From {{"type", "json_object"}}},
            {"max_tokens", 8192}
        }
        ' A single request id is generated, so the retry after a 401 carries the same id.
        Dim ClientRequestId = Guid.NewGuid().ToString("D")
        Dim AccessToken = Await GetRelayAccessTokenAsync(Token).ConfigureAwait(False)

        For AuthAttempt = 0 To 1
            Dim Renew As Boolean = False
            Try
                Return Await StreamJsonCompletionAttemptAsync(
                    Endpoint, Payload, AccessToken, ClientRequestId, Reasoning, Status, Token, Timeout, Watch).ConfigureAwait(False)
            Catch ex As RainbowAi.RelayRequestException When ex.StatusCode = HttpStatusCode.Unauthorized AndAlso AuthAttempt = 0
                Renew = True
            End Try
            If Renew Then
                AccessToken = Await RenewRelayAccessTokenAfterUnauthorizedAsync(AccessToken, Token).ConfigureAwait(False)
            End If
        Next

        ' Each pass of the loop either returns or throws, so this throw only gives the function an
        ' ending path.
        Throw New RainbowAi.RelayRequestException(HttpStatusCode.Unauthorized, Nothing)
    End Function

End Module
