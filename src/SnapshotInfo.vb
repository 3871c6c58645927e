''' <summary>
''' 快照元数据
''' </summary>
Public Class SnapshotInfo
    ''' <summary>
    ''' 快照 ID
    ''' </summary>
    Public Property Id As String

    ''' <summary>
    ''' 创建时间（UTC）
    ''' </summary>
    Public Property CreatedUtc As Date

    ''' <summary>
    ''' 快照创建原因
    ''' </summary>
    Public Property Reason As String

    ''' <summary>
    ''' 快照总大小（字节）
    ''' </summary>
    Public Property TotalBytes As Long
End Class
