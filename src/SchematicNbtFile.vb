''' <summary>
''' Represents the semantic model of a schematic NBT root.
''' </summary>
Public Class SchematicNbtFile
    ''' <summary>Gets or sets the root tag name.</summary>
    Public Property Name As String = ""

    ''' <summary>Gets or sets the root tag payload.</summary>
    Public Property Root As SchematicNbtTag

    ''' <summary>Gets or sets a value indicating whether the payload is GZip-compressed on disk.</summary>
    Public Property IsGzip As Boolean = True
End Class
