' Provides helpers for the rainbow-city AI relay: file-system checks on target paths, a callback
' wrapper, relay token and error types, a size-limited SSE line reader, patch-draft generation,
' and relay access-token retrieval. GeneratePatchWorkspaceAsync validates the crash result,
' streams a JSON completion from the model, finds a "files" array in it, and passes that object to
' AiPatchWorkspace.TryWrite. It reports expected failures as a result summary instead of throwing.
' The two token functions share RelaySessionLock and the RelayAccessToken fields. Each one loads
' the session and reads or refreshes the token only while holding that lock.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Module RainbowAi

    ''' <summary>
    ''' Returns True only for a local volume formatted FAT, FAT32 or exFAT; any exception, such as
    ''' an unready drive, yields False.
    ''' </summary>
    Private Function UsesFatFamilyFileSystem(FilePath As String) As Boolean
        Try
            FilePath = MeloongCore.PathUtils.RemoveExtendedPrefix(FilePath)
            Dim RootPath As String = Path.GetPathRoot(Path.GetFullPath(FilePath))
            ' UNC roots begin with "\\" and are not passed to DriveInfo, so network shares always
            ' count as non-FAT.
            If String.IsNullOrWhiteSpace(RootPath) OrElse RootPath.StartsWith("\\", StringComparison.Ordinal) Then Return False
            Dim DriveFormat As String = New DriveInfo(RootPath).DriveFormat
            Return DriveFormat.Equals("FAT", StringComparison.OrdinalIgnoreCase) OrElse
                   DriveFormat.Equals("FAT32", StringComparison.OrdinalIgnoreCase) OrElse
                   DriveFormat.Equals("exFAT", StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the target is outside the root, when the target file itself is a reparse
    ''' point, or when any existing ancestor directory up to the root is one. A path escaping the
    ''' root counts the same as a link.
    ''' </summary>
    Private Function HasReparsePointInPath(RootPath As String, TargetPath As String) As Boolean
        Dim Root As String = Path.GetFullPath(RootPath).TrimEnd("\"c)
        Dim Target As String = Path.GetFullPath(TargetPath)
        ' The separator blocks prefix tricks: with root C:\a, target C:\ab\x fails
        ' StartsWith("C:\a\"), so the function returns True.
        Dim RootWithSeparator As String = EnsureTrailingSeparator(Root)
        If Not Target.Equals(Root, StringComparison.OrdinalIgnoreCase) AndAlso
           Not Target.StartsWith(RootWithSeparator, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If File.Exists(Target) AndAlso
           (File.GetAttributes(Target) And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then
            Return True
        End If

        ' Walks upward from the target's directory and stops once a directory no longer lies under
        ' the root.
        Dim ParentDirectory As DirectoryInfo = New FileInfo(Target).Directory
        While ParentDirectory IsNot Nothing AndAlso
              (ParentDirectory.FullName.Equals(Root, StringComparison.OrdinalIgnoreCase) OrElse
               ParentDirectory.FullName.StartsWith(RootWithSeparator, StringComparison.OrdinalIgnoreCase))
            If ParentDirectory.Exists AndAlso
               (ParentDirectory.Attributes And FileAttributes.ReparsePoint) = FileAttributes.ReparsePoint Then
                Return True
            End If

            ' Stops at the root itself, so directories above the root are never inspected.
            If ParentDirectory.FullName.Equals(Root, StringComparison.OrdinalIgnoreCase) Then Exit While
            ParentDirectory = ParentDirectory.Parent
        End While

        Return False
    End Function

    Private Function EnsureTrailingSeparator(Value As String) As String
        ' Appends a backslash only when missing: "C:\a" becomes "C:\a\", and "C:\a\" is unchanged.
        Return If(Value.EndsWith("\"), Value, Value & "\")
    End Function

    ''' <summary>
    ''' Skips a null callback or an empty value, and swallows any exception from the callback so the
    ''' caller's work continues.
    ''' </summary>
    Private Sub SafeCallback(Callback As Action(Of String), Value As String)
        If Callback Is Nothing OrElse String.IsNullOrEmpty(Value) Then Exit Sub
        Try
            Callback(Value)
        Catch
        End Try
    End Sub

    Private Class RelayTokenBundle
        Public Property AccessToken As String
        Public Property AccessExpiresAtUtc As DateTimeOffset
        Public Property RefreshToken As String
        Public Property RefreshExpiresAtUtc As DateTimeOffset
    End Class

    ''' <summary>
    ''' Carries the HTTP status and an optional Retry-After delay in seconds; the message embeds the
    ''' numeric status code.
    ''' </summary>
    Private Class RelayRequestException
        Inherits Exception

        Public ReadOnly Property StatusCode As HttpStatusCode
        Public ReadOnly Property RetryAfterSeconds As Integer?

        Public Sub New(StatusCode As HttpStatusCode, RetryAfterSeconds As Integer?)
            MyBase.New(String.Format("彩虹之城 AI 中转服务返回 HTTP {0}。", CInt(StatusCode)))
            _StatusCode = StatusCode
            _RetryAfterSeconds = RetryAfterSeconds
        End Sub
    End Class

    '流式读取限制响应量与单片段量，防止异常中转返回无换行内容造成内存压力。
    Private Class BoundedSseLineReader

        Private ReadOnly Source As Stream
        Private ReadOnly MaxLineBytes As Integer
        Private ReadOnly MaxTotalBytes As Long
        ''' <summary>
        ''' Holds bytes already read but not yet returned as a line; it persists between
        ''' ReadLineAsync calls.
        ''' </summary>
        Private ReadOnly Pending As New List(Of Byte)
        Private ReadOnly ReadBuffer(4095) As Byte
        ''' <summary>
        ''' Counts every byte read over the reader's lifetime and is checked against MaxTotalBytes.
        ''' </summary>
        Private TotalBytesRead As Long

        Public Sub New(Source As Stream, MaxLineBytes As Integer, MaxTotalBytes As Long)
            Me.Source = Source
            Me.MaxLineBytes = MaxLineBytes
            Me.MaxTotalBytes = MaxTotalBytes
        End Sub

        ''' <summary>
        ''' Returns the next line without its LF or CRLF, or Nothing at end of stream when nothing
        ''' is left. For Pending "data: x\r\n", IndexOf(10) is 8, the CR trims the length to 7,
        ''' "data: x" is returned, and 9 bytes are removed.
        ''' </summary>
        Public Async Function ReadLineAsync(Token As CancellationToken) As Task(Of String)
            Do
                Token.ThrowIfCancellationRequested()
                Dim LineEndIndex As Integer = Pending.IndexOf(10)
                If LineEndIndex >= 0 Then
                    Dim LineLength = LineEndIndex
                    If LineLength > 0 AndAlso Pending(LineLength - 1) = 13 Then LineLength -= 1
                    ' Decoding the whole line at once keeps multi-byte UTF-8 characters intact
                    ' even when a read splits them across chunks.
                    Dim LineBytes As Byte() = Pending.GetRange(0, LineLength).ToArray()
                    Pending.RemoveRange(0, LineEndIndex + 1)
                    Token.ThrowIfCancellationRequested()
                    Return Encoding.UTF8.GetString(LineBytes)
                End If
                '服务端首个换行前的上包容量受调用方 SSE 总上限约束。
                If Pending.Count > MaxLineBytes Then Throw New InvalidDataException("彩虹之城 AI 单个流式片段超过安全上限。")
                Dim ReadCount = Await Source.ReadAsync(ReadBuffer, 0, ReadBuffer.Length, Token).ConfigureAwait(False)
                ' A zero-byte read means end of stream; any leftover bytes form a final line that
                ' has no terminating newline.
                If ReadCount = 0 Then
                    If Pending.Count = 0 Then Return Nothing
                    If Pending.Count > MaxLineBytes Then Throw New InvalidDataException("彩虹之城 AI 单个流式片段超过安全上限。")
                    Dim LastBytes As Byte() = Pending.ToArray()
                    Pending.Clear()
                    Token.ThrowIfCancellationRequested()
                    Return Encoding.UTF8.GetString(LastBytes).TrimEnd(ChrW(13))
                End If
                TotalBytesRead += ReadCount
                If TotalBytesRead > MaxTotalBytes Then Throw New InvalidDataException("彩虹之城 AI 流式响应超过安全总量。")
                ' The limit is checked before the new bytes are appended, so Pending never grows
                ' past MaxLineBytes.
                If Pending.Count + ReadCount > MaxLineBytes Then Throw New InvalidDataException("彩虹之城 AI 单个流式片段超过安全上限。")
                For Index = 0 To ReadCount - 1
                    Pending.Add(ReadBuffer(Index))
                Next
            Loop
        End Function

    End Class

    ''' <summary>
    ''' 生成补丁草案。补丁只放入隔离模板，不能修改当前实例文件。
    ''' </summary>
    Public Async Function GeneratePatchWorkspaceAsync(Result As DeepSeekCrashResult, Version As ModMinecraft.McInstance, Optional Token As CancellationToken = Nothing) As Task(Of AiPatchWorkspaceResult)
        ' Missing input or missing-dependency evidence returns a summary explaining why no draft
        ' was made, without calling the model.
        If Result Is Nothing OrElse Version Is Nothing OrElse String.IsNullOrWhiteSpace(Result.RepairContext) Then
            Return New AiPatchWorkspaceResult With {.Summary = "缺少崩溃分析或目标版本，无法生成补丁草稿。"}
        End If
        If Result.HasMissingDependencyEvidence Then
            Return New AiPatchWorkspaceResult With {.Summary = "当前日志指向缺少依赖，请先补全前置并重新启动；补丁不能代替缺失的模组。"}
        End If
        Try
            Token.ThrowIfCancellationRequested()
            If Not Version.IsLoaded Then Version.Load()
            Dim MinecraftVersion As String = Version.Version.VanillaName
            Dim LoaderName As String = GetLoaderName(Version)
            Dim PatchJson As String = Await StreamJsonCompletionAsync(PatchSystemPrompt(), BuildPatchPrompt(Result, MinecraftVersion, LoaderName), Nothing, Nothing, Token).ConfigureAwait(False)
            Token.ThrowIfCancellationRequested()
            Dim PatchRoot As JObject = JObject.Parse(NormalizeJsonText(PatchJson))
            Dim PatchObject As JObject = PatchRoot
            ' Two response shapes are accepted: "files" on the root, or an "actions" array holding
            ' one "create_patch_workspace" entry with a "patch" object. More than one such entry
            ' makes SingleOrDefault throw, which the general handler below reports.
            If PatchObject("files") Is Nothing Then
                Dim Actions As JArray = TryCast(PatchRoot("actions"), JArray)
                Dim Action As JObject = Nothing
                If Actions IsNot Nothing Then
                    Action = Actions.OfType(Of JObject)().SingleOrDefault(Function(Item) String.Equals(Item("type")?.ToString(), "create_patch_workspace", StringComparison.Ordinal))
                End If
                PatchObject = TryCast(Action?("patch"), JObject)
            End If
            If PatchObject Is Nothing OrElse Not TypeOf PatchObject("files") Is JArray Then
                ' The model's own summary, or else its reply, is appended after cleaning and
                ' truncation to 600 characters.
                Return New AiPatchWorkspaceResult With {.Summary = "AI 未提供有效补丁文件清单：" & CleanModelText(If(PatchRoot("summary")?.ToString(), PatchRoot("reply")?.ToString()), 600, True)}
            End If
            ' An empty files list is treated as the model finding too little evidence, not as an
            ' error.
            If DirectCast(PatchObject("files"), JArray).Count = 0 Then
                Return New AiPatchWorkspaceResult With {.Summary = "当前证据不足以生成补丁：" & CleanModelText(If(PatchObject("summary")?.ToString(), PatchRoot("reply")?.ToString()), 600, True)}
            End If
            Return AiPatchWorkspace.TryWrite(PatchObject.ToString(Formatting.None), Nothing, Token, MinecraftVersion, LoaderName)
        Catch ex As OperationCanceledException When Token.IsCancellationRequested
            Throw
        Catch ex As Exception
            Log(ex, "[AI] 生成补丁模组草稿失败", MeloongCore.LogLevel.Trace, "出现错误")
            Return New AiPatchWorkspaceResult With {.Summary = "补丁草稿未生成：" & RelayFailureMessage(ex, "补丁生成")}
        End Try
    End Function

    '中转会话首次加载或刷新失效访问令牌需串行等待，避免并发回收重复覆盖令牌。
    Private Async Function GetRelayAccessTokenAsync(Token As CancellationToken) As Task(Of String)
        ' Waiting on the lock honours the token, so a cancelled caller leaves without ever holding
        ' the lock.
        Await RelaySessionLock.WaitAsync(Token).ConfigureAwait(False)
        Try
            EnsureRelaySessionLoadedCore()
            Return Await GetRelayAccessTokenCoreAsync(False, Token).ConfigureAwait(False)
        Finally
            RelaySessionLock.Release()
        End Try
    End Function

    ''' <summary>
    ''' Used after a 401 for RejectedToken. If another caller has already installed a different
    ''' token that stays valid beyond the refresh skew, that token is returned. Otherwise a forced
    ''' refresh is run.
    ''' </summary>
    Private Async Function RenewRelayAccessTokenAfterUnauthorizedAsync(RejectedToken As String, Token As CancellationToken) As Task(Of String)
        Await RelaySessionLock.WaitAsync(Token).ConfigureAwait(False)
        Try
            EnsureRelaySessionLoadedCore()
            '另一请求已成功续签时复用新访问令牌，避免同一未授权响应触发多次刷新。
            If Not String.IsNullOrWhiteSpace(RelayAccessToken) AndAlso
               Not String.Equals(RelayAccessToken, RejectedToken, StringComparison.Ordinal) AndAlso
               RelayAccessExpiresAtUtc > DateTimeOffset.UtcNow.AddSeconds(RelayAccessRefreshSkewSeconds) Then
                Return RelayAccessToken
            End If
            ' Clearing the token and setting its expiry to the minimum ensures the rejected token
            ' cannot be handed out again while the forced refresh runs.
            RelayAccessToken = ""
            RelayAccessExpiresAtUtc = DateTimeOffset.MinValue
            Return Await GetRelayAccessTokenCoreAsync(True, Token).ConfigureAwait(False)
        Finally
            RelaySessionLock.Release()
        End Try
    End Function

End Module
