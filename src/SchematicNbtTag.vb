''' <summary>
''' Represents one typed NBT node.
''' </summary>
Public Class SchematicNbtTag
    ''' <summary>Gets or sets the NBT payload type.</summary>
    Public Property Type As SchematicNbtType

    ''' <summary>
    ''' Gets or sets the runtime payload.
    ''' </summary>
    Public Property Value As Object

    ''' <summary>
    ''' Initializes a typed NBT node.
    ''' </summary>
    ''' <param name="kind">Initial NBT payload type.</param>
    ''' <param name="data">Initial runtime payload.</param>
    Public Sub New(kind As SchematicNbtType, data As Object)
        ' Kind and data are stored exactly as given; nothing here checks that the payload matches
        ' the NBT type.
        Me.Type = kind
        Me.Value = data
    End Sub
End Class
