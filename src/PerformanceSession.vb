''' <summary>
''' Plain data types for a session that watches one process: a timestamped sample, a record that
''' holds session identity, timing, plan details, aggregate figures and a list of samples, a raw
''' memory and processor-time reading, and a handle that holds the mutable tracking state. The
''' handle's fields are Friend, so only code in the same assembly can use them. The handle also
''' carries a lock object that its users can share.
''' </summary>
Public Class PerformanceSample

    Public Property SecondsAfterReady As Double

    Public Property WorkingSetBytes As Long

    ''' <summary>
    ''' Nullable, so a sample can exist with no processor figure.
    ''' </summary>
    Public Property CpuPercent As Double?

End Class

Public Class PerformanceSessionRecord

    Public Property FormatVersion As Integer = 1
    Public Property Id As String
    Public Property InstanceName As String
    ''' <summary>
    ''' A new record starts as "collecting", with a format version of 1 and a five-second sample
    ''' interval.
    ''' </summary>
    Public Property Status As String = "collecting"
    Public Property ProcessId As Integer
    Public Property ProcessStartUtc As Date
    Public Property CollectorProcessId As Integer
    Public Property CollectorProcessStartUtc As Date
    Public Property StartedUtc As Date
    Public Property LastUpdatedUtc As Date
    ''' <summary>
    ''' These nullable fields stay Nothing until code assigns them.
    ''' </summary>
    Public Property EndedUtc As Date?
    Public Property ExitCode As Integer?
    Public Property WindowReadyUtc As Date?
    Public Property StartupMilliseconds As Double?
    Public Property PlanId As String
    Public Property PlanName As String
    Public Property PresetReceiptId As String
    Public Property OptionsSha256 As String
    Public Property LogicalProcessorCount As Integer
    Public Property SampleIntervalSeconds As Integer = 5

    Public Property PostReadySampleCount As Integer

    Public Property SampledWallSeconds As Double

    Public Property AverageWorkingSetBytes As Double?

    Public Property PeakWorkingSetBytes As Long?

    Public Property AverageCpuPercent As Double?

    Public Property CpuMeasuredSeconds As Double
    Public Property CollectionWarning As String
    Public Property Samples As New List(Of PerformanceSample)

End Class

Public Class PerformanceProcessReading

    Public Property WorkingSetBytes As Long
    Public Property TotalProcessorSeconds As Double

End Class

Public NotInheritable Class PerformanceSessionHandle

    ''' <summary>
    ''' ReadOnly, so the handle keeps one lock object for its whole life.
    ''' </summary>
    Friend ReadOnly Gate As New Object
    Friend Root As String
    Friend Key As String
    Friend TrackedProcess As Process
    Friend OwnsProcess As Boolean
    Friend Record As PerformanceSessionRecord
    Friend StartTimestamp As Long
    Friend StartOffsetMilliseconds As Double
    Friend LastTickTimestamp As Long
    Friend ReadyTimestamp As Long?
    Friend LastReadingTimestamp As Long
    Friend LastCpuSeconds As Double?
    Friend SumWorkingSet As Double
    Friend CpuSeconds As Double
    Friend Ended As Boolean

End Class
