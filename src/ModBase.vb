Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

Public Module ModBase

    ''' <summary>
    ''' 旧版日志等级，由 RainbowCompatibility.Log 转换为新的日志等级与提示方式。
    ''' </summary>
    Public Enum LegacyLogLevel
        Developer
        Debug
        Hint
        Msgbox
        Feedback
        Critical
    End Enum

    ''' <summary>
    ''' 控件自定义事件的参数。
    ''' </summary>
    Public Class RouteEventArgs
        Inherits EventArgs
    End Class

    Private UuidLast As Integer = 0
    ''' <summary>
    ''' 获取一个进程内不重复的编号。
    ''' </summary>
    Public Function GetUuid() As Integer
        ' Interlocked gives concurrent callers distinct numbers; the first call returns 1.
        Return Interlocked.Increment(UuidLast)
    End Function

    ''' <summary>
    ''' 在资源管理器中打开文件夹。
    ''' </summary>
    Public Sub OpenExplorer(Location As String)
        ' UseShellExecute makes the shell open the path, which a folder needs because it cannot be
        ' started as a program.
        Process.Start(New ProcessStartInfo(Location) With {.UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' 把文本复制到剪贴板。
    ''' </summary>
    Public Sub ClipboardSet(Text As String, Optional ShowSuccessHint As Boolean = True)
        ' WPF's Clipboard has to be used on an STA thread, so the call is sent to the UI thread.
        RunInUi(Sub()
                    Clipboard.SetText(Text)
                    If ShowSuccessHint Then Hint("已成功复制！", HintType.Green)
                End Sub)
    End Sub

    ''' <summary>
    ''' 在 UI 线程执行代码；已在 UI 线程时直接执行。
    ''' </summary>
    Public Sub RunInUi(Action As Action, Optional ForceWaitUntilFinished As Boolean = False)
        Dim Dispatcher = Application.Current?.Dispatcher
        ' With no application dispatcher, the action runs at once on the calling thread.
        If Dispatcher Is Nothing OrElse Dispatcher.CheckAccess() Then
            Action()
        ElseIf ForceWaitUntilFinished Then
            Dispatcher.Invoke(Action)
        Else
            ' BeginInvoke returns immediately, so the action's effect is not yet visible when
            ' RunInUi returns.
            Dispatcher.BeginInvoke(Action)
        End If
    End Sub

#Region "Ini"
    ''' <summary>
    ''' 已读取的 ini 文件内容，以完整路径为键。
    ''' </summary>
    Private ReadOnly IniCache As New ConcurrentDictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly IniWriteLock As New Object

    Private Function IniGet(FilePath As String) As Dictionary(Of String, String)
        ' GetOrAdd may run the reader more than once when called concurrently, but only one
        ' dictionary is kept.
        Return IniCache.GetOrAdd(Path.GetFullPath(FilePath),
            Function(Full)
                Dim Result As New Dictionary(Of String, String)
                ' A missing file is cached as an empty dictionary until IniClearDirectoryCache
                ' drops it.
                If Not File.Exists(Full) Then Return Result
                For Each Line In File.ReadAllLines(Full)
                    ' Lines are split at the first colon, so "a:b:c" gives key "a" and value
                    ' "b:c". Lines with no colon or a leading colon are skipped, and a repeated
                    ' key keeps its last value.
                    Dim Index = Line.IndexOf(":"c)
                    If Index > 0 Then Result(Line.Substring(0, Index)) = Line.Substring(Index + 1)
                Next
                Return Result
            End Function)
    End Function

    ''' <summary>
    ''' 读取 ini 文件（每行一项 Key:Value）中的一项，不存在时返回 DefaultValue。
    ''' </summary>
    Public Function ReadIni(FilePath As String, Key As String, Optional DefaultValue As String = "") As String
        Dim Value As String = Nothing
        Return If(IniGet(FilePath).TryGetValue(Key, Value), Value, DefaultValue)
    End Function

    ''' <summary>
    ''' 写入 ini 文件中的一项，并更新缓存。
    ''' </summary>
    Public Sub WriteIni(FilePath As String, Key As String, Value As String)
        SyncLock IniWriteLock
            Dim Content = IniGet(FilePath)
            SyncLock Content
                ' The cached dictionary is changed in place, so ReadIni sees the new value without
                ' rereading the file.
                Content(Key) = Value
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FilePath)))
                ' The whole file is rewritten from the cache, so lines that were not parsed as
                ' Key:Value are not written back.
                File.WriteAllLines(FilePath, Content.Select(Function(p) p.Key & ":" & p.Value))
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' 文件夹中的 ini 文件被外部修改（如恢复快照、改写 options.txt）后，丢弃其中文件的缓存与对应实例的设置缓存。
    ''' </summary>
    Public Sub IniClearDirectoryCache(Folder As String)
        ' The trailing separator stops a sibling folder such as "abc2" from matching "abc".
        Dim Prefix = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Folder)) & Path.DirectorySeparatorChar
        ' ConcurrentDictionary.Keys is a snapshot, so entries can be removed while it is
        ' enumerated.
        For Each Key In IniCache.Keys
            If Key.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then IniCache.TryRemove(Key, Nothing)
        Next
        For Each Entry In Settings.Entries.Values
            For Each Key In Entry.ValueCache.Keys
                If Key <> "" AndAlso Key.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase) Then Entry.ValueCache.TryRemove(Key, Nothing)
            Next
        Next
    End Sub
#End Region

End Module
