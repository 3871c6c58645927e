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
        Return Interlocked.Increment(UuidLast)
    End Function

    ''' <summary>
    ''' 在资源管理器中打开文件夹。
    ''' </summary>
    Public Sub OpenExplorer(Location As String)
        Process.Start(New ProcessStartInfo(Location) With {.UseShellExecute = True})
    End Sub

    ''' <summary>
    ''' 在 UI 线程执行代码；已在 UI 线程时直接执行。
    ''' </summary>
    Public Sub RunInUi(Action As Action, Optional ForceWaitUntilFinished As Boolean = False)
        Dim Dispatcher = Application.Current?.Dispatcher
        If Dispatcher Is Nothing OrElse Dispatcher.CheckAccess() Then
            Action()
        ElseIf ForceWaitUntilFinished Then
            Dispatcher.Invoke(Action)
        Else
            Dispatcher.BeginInvoke(Action)
        End If
    End Sub

End Module
