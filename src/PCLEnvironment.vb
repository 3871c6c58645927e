''' <summary>
''' Holds the data for aligning a host game environment with a local one. A plan pairs the two
''' manifests with their differences and any blockers. A resolution wraps a plan with the downloads,
''' unsupported items, notices and optional host files. A result records a count and a snapshot id.
''' </summary>
Public Class EnvironmentDifference
    Public Property Kind As String
    Public Property HostMod As EnvironmentMod
    Public Property LocalMod As EnvironmentMod
    Public Property Message As String
End Class

Public Class EnvironmentAlignmentPlan
    Public Property HostManifest As GameEnvironmentManifest
    Public Property LocalManifest As GameEnvironmentManifest
    Public Property Items As New List(Of EnvironmentDifference)
    Public Property Blockers As New List(Of String)
    ''' <summary>
    ''' This is true exactly when Blockers is empty; the number of Items has no effect on it.
    ''' </summary>
    Public ReadOnly Property CanApplyBase As Boolean
        Get
            Return Blockers.Count = 0
        End Get
    End Property
End Class

Public Class EnvironmentDownload
    Public Property Difference As EnvironmentDifference
    Public Property Url As String
    Public Property FileName As String
    Public Property ProjectId As String
    Public Property VersionId As String
    Public Property Sha512 As String
    Public Property Sha1 As String
    Public Property Size As Long
End Class

Public Class EnvironmentAlignmentResolution
    Public Property Plan As EnvironmentAlignmentPlan
    Public Property Downloads As New List(Of EnvironmentDownload)
    Public Property UnsupportedItems As New List(Of String)
    Public Property Notices As New List(Of String)
    Public Property OptionalHostFiles As New List(Of String)
    Public ReadOnly Property CanApply As Boolean
        Get
            ' A resolution with no downloads is never applicable, even if its plan has no blockers
            ' and it has no unsupported items.
            Return Plan IsNot Nothing AndAlso Plan.CanApplyBase AndAlso UnsupportedItems.Count = 0 AndAlso Downloads.Count > 0
        End Get
    End Property
End Class

Public Class EnvironmentAlignmentResult
    Public Property AppliedCount As Integer
    Public Property SnapshotId As String
End Class
