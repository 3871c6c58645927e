''' <summary>
''' 决定 AI 提出的崩溃修复动作中哪些可以作为修复提供给玩家。
''' </summary>
Public NotInheritable Class RepairBacklog

    ''' <summary>
    ''' Only actions the local whitelist can run from existing files count. add_missing_mod never
    ''' does here: it runs only from verified downloads, which replace every other action before
    ''' this check. With missing-dependency evidence, disabling or quarantining a mod does not count,
    ''' since a missing dependency is no reason to take away the mod that needs it.
    ''' </summary>
    Public Shared Function IsRepair(Action As AiProposedAction, MissingDependency As Boolean) As Boolean
        Select Case Action.ActionType
            Case "reset_config", "remove_duplicate_mod"
                Return True
            Case "quarantine_mod", "disable_mod"
                Return Not MissingDependency
            Case Else
                Return False
        End Select
    End Function

End Class
