''' <summary>
''' Plain data holders for AI-assisted Minecraft crash analysis and chat, covering a config flag,
''' proposed actions, and results for crash analysis, chat replies, action execution and patch
''' workspaces. The only logic is the text formatting of a proposed action. Strings default to empty
''' text and lists to empty collections, so callers can read or append without null checks. Friend
''' members keep repair and tool-read state visible only inside the assembly.
''' </summary>
Public Class DeepSeekConfig
    Public Property AutoAnalyze As Boolean = True
End Class

Public Class AiProposedAction
    Public Property ActionType As String = ""
    Public Property Target As String = ""
    Public Property Query As String = ""
    Public Property Reason As String = ""
    Public Property DisplayName As String = ""
    Public Property PatchPayload As String = ""
    Public Property ExpectedSha256 As String = ""
    Public Property NewContent As String = ""

    ''' <summary>
    ''' Builds a label from the first non-blank value of each pair: DisplayName over ActionType, and
    ''' Target over Query. For example, with DisplayName blank, ActionType "x", Target blank and
    ''' Query "q", it returns "x：q", joined by a full-width colon. If both Target and Query are
    ''' blank, only the action text is returned.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim ActionText = If(String.IsNullOrWhiteSpace(DisplayName), ActionType, DisplayName)
        Dim TargetText = If(String.IsNullOrWhiteSpace(Target), Query, Target)
        Return If(String.IsNullOrWhiteSpace(TargetText), ActionText, $"{ActionText}：{TargetText}")
    End Function
End Class

Public Class DeepSeekCrashResult
    Public Property Title As String = "Minecraft 崩溃分析"
    Public Property Summary As String = ""
    Public Property Cause As String = ""
    ''' <summary>
    ''' Starts as "low" until an analysis sets another level.
    ''' </summary>
    Public Property Confidence As String = "low"
    Public Property Evidence As New List(Of String)
    Public Property ManualSteps As New List(Of String)
    Public Property FixActions As New List(Of AiProposedAction)
    Public Property UsedAi As Boolean = False
    Public Property ApiError As String = ""
    Friend Property RepairContext As String = ""
    Friend Property LocalAnalyzer As CrashAnalyzer
    ''' <summary>
    ''' Uses a case-insensitive comparer, so targets that differ only in letter case count as one
    ''' entry.
    ''' </summary>
    Friend Property AllowedRepairTargets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keys are compared ignoring case, so lookups match however the key is capitalised.
    ''' </summary>
    Friend Property RepairDownloads As Dictionary(Of String, ModCurseForgePack.CurseForgePackFile) = New Dictionary(Of String, ModCurseForgePack.CurseForgePackFile)(StringComparer.OrdinalIgnoreCase)
    Friend Property HasMissingDependencyEvidence As Boolean
    Friend Property RepairVersionRoot As String = ""
    Friend Property RepairMinecraftVersion As String = ""
    Friend Property RepairLoaderName As String = ""
End Class

Public Class DeepSeekChatResult
    Public Property Reply As String = ""
    Public Property Actions As New List(Of AiProposedAction)
    Public Property ErrorMessage As String = ""
    Friend Property TargetRoot As String = ""
    Friend Property TargetVersionPath As String = ""
    ''' <summary>
    ''' Keys are compared ignoring case, so two keys differing only in case share one receipt.
    ''' </summary>
    Friend Property ToolReadReceipts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property ToolCount As Integer
End Class

Public Class AiExecutionResult
    Public Property Success As Boolean
    Public Property Cancelled As Boolean
    Public Property StoppedForRunningProcess As Boolean
    Public Property Summary As String = ""
    Public Property Details As New List(Of String)
End Class

Public Class AiPatchWorkspaceResult
    Public Property Success As Boolean
    Public Property Summary As String = ""
    Public Property ErrorMessage As String = ""
    Public Property WorkspacePath As String = ""
    Public Property ManifestPath As String = ""
    Public Property Files As New List(Of String)
    Public Property Details As New List(Of String)
End Class
