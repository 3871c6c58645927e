' Maps pick geometry back to schematic blocks and describes each block's pickable box.
' SchematicPickMesh gets one AddFace call per quad face: each call appends the face's block
' reference once for each of the face's two triangles and once for each of its four vertices, so a
' hit triangle's vertex indices lead back to one block. Seal makes further AddFace calls throw.
' SchematicPickBlock pairs a reference with its axis-aligned bounds and a placeholder flag, and
' derives the box center from them.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D

Public NotInheritable Class SchematicPickMesh
    Private ReadOnly TriangleValues As New List(Of SchematicBlockRef)()
    Private ReadOnly VertexValues As New List(Of SchematicBlockRef)()
    ''' <summary>
    ''' AsReadOnly wraps the live lists without copying them, so these views show entries added
    ''' later.
    ''' </summary>
    Private ReadOnly TrianglesView As ReadOnlyCollection(Of SchematicBlockRef) = TriangleValues.AsReadOnly()
    Private ReadOnly VerticesView As ReadOnlyCollection(Of SchematicBlockRef) = VertexValues.AsReadOnly()
    Private IsSealed As Boolean

    Public ReadOnly Property TriangleBlocks As IReadOnlyList(Of SchematicBlockRef)
        Get
            Return TrianglesView
        End Get
    End Property

    Public ReadOnly Property VertexBlocks As IReadOnlyList(Of SchematicBlockRef)
        Get
            Return VerticesView
        End Get
    End Property

    ''' <summary>
    ''' Each face is a quad with four vertices and two triangles. Face k therefore owns vertex
    ''' entries 4k to 4k+3 and triangle entries 2k and 2k+1; for example, the third face (k=2) owns
    ''' vertices 8–11 and triangles 4–5.
    ''' </summary>
    Friend Sub AddFace(reference As SchematicBlockRef)
        If IsSealed Then Throw New InvalidOperationException("拾取映射已冻结。")
        TriangleValues.Add(reference)
        TriangleValues.Add(reference)
        For i = 0 To 3
            VertexValues.Add(reference)
        Next
    End Sub

    ''' <summary>
    ''' Sealing only goes one way, because no member clears IsSealed.
    ''' </summary>
    Friend Sub Seal()
        IsSealed = True
    End Sub
End Class

Public NotInheritable Class SchematicPickBlock
    Public ReadOnly Property Reference As SchematicBlockRef
    Public ReadOnly Property Bounds As Rect3D
    Public ReadOnly Property IsPlaceholder As Boolean
    Public ReadOnly Property Center As Media3D.Point3D
        Get
            ' The center is the box origin plus half of each size. For example, bounds at (1,2,3)
            ' with size 1 give (1.5,2.5,3.5).
            Return New Media3D.Point3D(Bounds.X + Bounds.SizeX / 2, Bounds.Y + Bounds.SizeY / 2, Bounds.Z + Bounds.SizeZ / 2)
        End Get
    End Property

    Public Sub New(blockReference As SchematicBlockRef, blockBounds As Rect3D, placeholder As Boolean)
        Reference = blockReference
        Bounds = blockBounds
        IsPlaceholder = placeholder
    End Sub
End Class
