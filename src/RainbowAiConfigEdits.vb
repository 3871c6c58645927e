Imports System.IO

Partial Public Module RainbowAi

    ''' <summary>
    ''' An update_config whose content already equals the file under Root would change nothing, so
    ''' it is not offered. Every other action, and any edit whose file cannot be read, counts as new.
    ''' </summary>
    Private Function IsNew(Item As AiProposedAction, Root As String) As Boolean
        If Item.ActionType <> "update_config" Then Return True
        Try
            Return File.ReadAllText(ModCurseForgePack.CurseForgePackSafePath(Root, Item.Target)) <> Item.NewContent
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Runs a confirmed update_config. The file must have been read in the same chat turn, with the
    ''' hash the edit expects; otherwise the edit is refused.
    ''' </summary>
    Friend Function ApplyConfigAction(Plan As DeepSeekChatResult, Item As AiProposedAction) As AiExecutionResult
        If Plan Is Nothing OrElse Not HasConfigReadReceipt(Plan, Item) Then
            Return New AiExecutionResult With {.Summary = "已拒绝未在本轮读取核验的配置修改：" & Item.Target}
        End If
        Return AiWorkspaceTools.ApplyConfigEdit(Plan.TargetRoot, Item.Target, Item.ExpectedSha256, Item.NewContent, AddressOf AreGameProcessesStopped, Threading.CancellationToken.None)
    End Function

End Module
