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

End Module
