''' <summary>
''' Plain data holders for performance presets. A plan describes per-setting before/after changes
''' for one instance root and Minecraft version, along with warnings and the original file's hash
''' and existence. A receipt records when such a preset was applied and, if it was restored later,
''' when that happened and which snapshot was used.
''' </summary>
Public Class PerformanceSettingChange
    Public Property Key As String
    Public Property Label As String
    Public Property Before As String
    Public Property After As String
End Class

Public Class PerformancePresetPlan
    Public Property Id As String
    Public Property Name As String
    Public Property Root As String
    Public Property MinecraftVersion As String
    Public Property Changes As New List(Of PerformanceSettingChange)
    Public Property OriginalHash As String
    Public Property OriginalExisted As Boolean
    Public Property Warnings As New List(Of String)
End Class

Public Class PerformancePresetReceipt
    Public Property Id As String
    Public Property PresetId As String
    Public Property PresetName As String
    Public Property MinecraftVersion As String
    Public Property AppliedUtc As Date
    Public Property SnapshotId As String
    Public Property OriginalHash As String
    Public Property OriginalExisted As Boolean
    Public Property OptionsSha256 As String
    ''' <summary>
    ''' New receipts start as "applied" unless whoever creates them sets another status.
    ''' </summary>
    Public Property Status As String = "applied"
    ''' <summary>
    ''' Nullable, so a receipt that was never restored carries no restore time.
    ''' </summary>
    Public Property RestoredUtc As Date?
    Public Property RestoreSnapshotId As String
    Public Property Changes As New List(Of PerformanceSettingChange)
End Class
