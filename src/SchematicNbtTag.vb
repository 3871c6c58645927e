''' <summary>
''' NBT tag kinds; each value is the tag id written in the file.
''' </summary>
Public Enum SchematicNbtType
    EndTag = 0
    ByteTag = 1
    ShortTag = 2
    IntTag = 3
    LongTag = 4
    FloatTag = 5
    DoubleTag = 6
    ByteArrayTag = 7
    StringTag = 8
    ListTag = 9
    CompoundTag = 10
    IntArrayTag = 11
    LongArrayTag = 12
End Enum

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
