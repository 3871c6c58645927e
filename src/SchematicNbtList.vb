''' <summary>
''' Represents an NBT list payload with a uniform element type.
''' </summary>
Public Class SchematicNbtList
    ''' <summary>Gets or sets the element type shared by every item.</summary>
    Public Property ElementType As SchematicNbtType

    ''' <summary>Gets the list items.</summary>
    Public Property Items As New List(Of SchematicNbtTag)
End Class
