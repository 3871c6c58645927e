''' <summary>
''' Adds textured-render counts, a truncation flag and lookups from drawn meshes and block
''' references to pick data onto the schematic preview result.
''' </summary>
Public Class SchematicTexturedPreviewResult
    Inherits SchematicPreviewResult

    Public Property TexturedBlocks As Long
    Public Property MissingModelBlocks As Long
    Public Property MissingTextureBlocks As Long
    Public Property TexturesUsed As Integer
    Public Property AnimatedTextures As Integer
    Public Property InvisibleBlocks As Long

    Public Property Truncated As Boolean

    ''' <summary>
    ''' Each result creates its own dictionary here; callers can fill it but not replace it.
    ''' </summary>
    Public ReadOnly Property PickMeshes As New Dictionary(Of System.Windows.Media.Media3D.MeshGeometry3D, SchematicPickMesh)
    Public ReadOnly Property DrawnBlocks As New Dictionary(Of SchematicBlockRef, SchematicPickBlock)

End Class
