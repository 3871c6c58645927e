''' <summary>
''' 监视由启动器启动的游戏进程。
''' </summary>
Public Module ModWatcher

    ''' <summary>
    ''' 启动器启动的游戏进程。
    ''' </summary>
    Public ReadOnly GameProcesses As New List(Of Process)

    ''' <summary>
    ''' 是否有由启动器启动的游戏仍在运行。
    ''' </summary>
    Public ReadOnly Property HasRunningMinecraft As Boolean
        Get
            SyncLock GameProcesses
                Return GameProcesses.Any(Function(p) Not p.HasExited)
            End SyncLock
        End Get
    End Property

End Module
