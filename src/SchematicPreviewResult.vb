' Plain data holder for one 3D preview: model group, bounds empty until set, warnings, counters,
' and a stride that defaults to 1.
Imports System.Windows.Media.Media3D

Public Class SchematicPreviewResult
    Public Property Model As Model3DGroup
    Public Property Bounds As Rect3D = Rect3D.Empty
    Public Property Warnings As New List(Of String)()
    Public Property RenderedBlocks As Long
    Public Property Faces As Long
    Public Property SampledSolidBlocks As Long
    Public Property SampleStride As Integer = 1
End Class
