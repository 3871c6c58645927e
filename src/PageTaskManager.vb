Imports System.Windows.Threading

''' <summary>
''' 任务管理：启动器正在进行或已结束的任务及其状态。
''' </summary>
Public Class PageTaskManager
    Inherits MyPageRight

    Private ReadOnly PanTasks As New StackPanel
    ''' <summary>
    ''' The task list is rebuilt once per second while the page is shown.
    ''' </summary>
    Private ReadOnly RefreshTimer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}

    Public Sub New()
        Content = New MyScrollViewer With {.Content = New MyCard With {.Title = "任务管理", .Content = PanTasks}}
        AddHandler RefreshTimer.Tick, Sub() RefreshTasks()
        ' The list is filled at once on Loaded rather than after the first tick, and the timer
        ' stops on Unloaded, so hidden pages do no refresh work.
        AddHandler Loaded, Sub()
                               RefreshTasks()
                               RefreshTimer.Start()
                           End Sub
        AddHandler Unloaded, Sub() RefreshTimer.Stop()
    End Sub

    Private Sub RefreshTasks()
        ' Rows are rebuilt from LoaderTask.All on every call rather than updated in place.
        PanTasks.Children.Clear()
        For Each Task In LoaderTask.All
            Dim Row As New DockPanel With {.Margin = New Thickness(0, 4, 0, 4)}
            ' Only running tasks get a cancel button.
            If Task.State = LoadState.Loading Then
                Dim BtnCancel As New MyButton With {.Text = "取消", .Width = 70, .Height = 28}
                AddHandler BtnCancel.Click, Sub()
                                                Task.Abort()
                                                ' Refreshing right after Abort shows the new state
                                                ' without waiting for the next tick.
                                                RefreshTasks()
                                            End Sub
                DockPanel.SetDock(BtnCancel, Dock.Right)
                Row.Children.Add(BtnCancel)
            End If
            Row.Children.Add(New MyListItem With {.Title = Task.Name, .Height = 44, .IsScaleAnimationEnabled = False,
                .Info = StateName(Task.State) & If(Task.State = LoadState.Failed AndAlso Task.Error IsNot Nothing, "：" & Task.Error.Message, "")})
            PanTasks.Children.Add(Row)
        Next
    End Sub

    Private Shared Function StateName(State As LoadState) As String
        Select Case State
            Case LoadState.Loading : Return "进行中"
            Case LoadState.Finished : Return "已完成"
            Case LoadState.Failed : Return "失败"
            Case LoadState.Aborted : Return "已取消"
            ' Any state not listed above, including one added later, is shown as not started.
            Case Else : Return "未开始"
        End Select
    End Function

End Class
