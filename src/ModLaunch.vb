Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports MeloongCore

Public Enum LoadState
    Waiting
    Loading
    Finished
    Failed
    Aborted
End Enum

''' <summary>
''' 在独立线程中执行的任务，记录其状态。
''' </summary>
Public Class LoaderTask
    Public ReadOnly Property Name As String
    Public Property State As LoadState = LoadState.Waiting
    ''' <summary>
    ''' 上次失败的原因。
    ''' </summary>
    Public Property [Error] As Exception
    Private CurrentThread As Thread

    Public Sub New(Name As String)
        Me.Name = Name
    End Sub

    ''' <summary>
    ''' 在新线程中开始执行 Work；之前的执行视为已取消。
    ''' </summary>
    Public Sub Start(Work As Action)
        Dim WorkThread As New Thread(
            Sub()
                Try
                    Work()
                    If Not IsCanceledWithThread(Thread.CurrentThread) Then State = LoadState.Finished
                Catch ex As OperationCanceledException
                    If Not IsCanceledWithThread(Thread.CurrentThread) Then State = LoadState.Aborted
                Catch ex As Exception
                    If IsCanceledWithThread(Thread.CurrentThread) Then Return
                    [Error] = ex
                    State = LoadState.Failed
                    Logger.Error(ex, Name & "失败", LogBehavior.AlertThenFeedback)
                End Try
            End Sub) With {.IsBackground = True, .Name = Name}
        SyncLock Me
            CurrentThread = WorkThread
            [Error] = Nothing
            State = LoadState.Loading
        End SyncLock
        WorkThread.Start()
    End Sub

    ''' <summary>
    ''' 取消当前执行；执行中的线程通过 IsCanceledWithThread 得知。
    ''' </summary>
    Public Sub Abort()
        SyncLock Me
            If State <> LoadState.Loading Then Return
            CurrentThread = Nothing
            State = LoadState.Aborted
        End SyncLock
    End Sub

    ''' <summary>
    ''' 该线程的执行是否已被取消或被新的执行取代。
    ''' </summary>
    Public Function IsCanceledWithThread(Thread As Thread) As Boolean
        SyncLock Me
            Return Thread IsNot CurrentThread
        End SyncLock
    End Function
End Class

Public Module ModLaunch

    ''' <summary>
    ''' 启动游戏的任务。
    ''' </summary>
    Public ReadOnly McLaunchLoader As New LoaderTask("Minecraft 启动")

    ''' <summary>
    ''' 写入启动日志。
    ''' </summary>
    Public Sub McLaunchLog(Text As String, Optional Level As LogLevel = LogLevel.Info)
        Logger.Log(Nothing, "[Launch] " & Text, Level, LogBehavior.None)
    End Sub

#Region "离线登录"
    Public Class McLoginResult
        Public Property Name As String
        Public Property Uuid As String
        Public Property AccessToken As String
        Public Property ClientToken As String
    End Class

    ''' <summary>
    ''' 离线登录：正版验证服务不在此重建，玩家名来自设置，UUID 由玩家名算出，令牌每次新生成。
    ''' </summary>
    Public Class McLoginOfflineLoader
        Public Property Output As McLoginResult
        Public Sub Run()
            Dim Name = McLoginName()
            Output = New McLoginResult With {.Name = Name, .Uuid = McLoginOfflineUuid(Name),
                .AccessToken = Guid.NewGuid().ToString("N"), .ClientToken = Guid.NewGuid().ToString("N")}
        End Sub
    End Class
    Public ReadOnly McLoginLoader As New McLoginOfflineLoader

    ''' <summary>
    ''' 当前设置的玩家名。
    ''' </summary>
    Public Function McLoginName() As String
        Return Setup.Get("LoginOfflineName")
    End Function

    ''' <summary>
    ''' 离线玩家的 UUID：OfflinePlayer:玩家名 的 MD5，按第 3 版 UUID 设置版本位，不带连字符。
    ''' </summary>
    Public Function McLoginOfflineUuid(Name As String) As String
        Dim Hash = MD5.HashData(Encoding.UTF8.GetBytes("OfflinePlayer:" & Name))
        Hash(6) = CByte((Hash(6) And &HF) Or &H30)
        Hash(8) = CByte((Hash(8) And &H3F) Or &H80)
        Return Convert.ToHexString(Hash).ToLowerInvariant()
    End Function
#End Region

End Module
