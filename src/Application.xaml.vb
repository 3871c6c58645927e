Imports MeloongCore

''' <summary>
''' 程序本身；主题资源写在 Application.xaml 中，启动后打开 FormMain。
''' </summary>
Class Application

    Private Sub Application_Startup() Handles Me.Startup
        ' 需要提示玩家的日志：提示类显示为主窗口底部的提示，其余弹出对话框。
        Logger.Notify = Sub(Text, Behavior)
                            ' Toast and ToastIfDebug both become a red hint. Every other behaviour
                            ' opens a warning message box titled 出现错误.
                            If Behavior = LogBehavior.Toast OrElse Behavior = LogBehavior.ToastIfDebug Then
                                Hint(Text, HintType.Red, False)
                            Else
                                MyMsgBox(Text, "出现错误", IsWarn:=True)
                            End If
                        End Sub
    End Sub

End Class
