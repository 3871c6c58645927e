''' <summary>
''' Holds a list of faces, two flags, and warning strings; both lists start empty.
''' </summary>
Public Class SchematicBakedModel
    Public Property Faces As New List(Of SchematicModelFace)
    Public Property OccludesFullCube As Boolean
    Public Property Unsupported As Boolean
    Public Property Warnings As New List(Of String)
End Class
