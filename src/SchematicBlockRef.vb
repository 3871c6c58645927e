''' <summary>
''' 一个投影原理图列表中的方块可被唯一标识。
''' </summary>
Public Structure SchematicBlockRef
    Implements IEquatable(Of SchematicBlockRef)

    ''' <summary>
    ''' 方块所在的分区键
    ''' </summary>
    Public Property RegionKey As String

    ''' <summary>
    ''' 方块原理图列表的位置
    ''' </summary>
    Public Property Index As Integer

    ''' <summary>
    ''' 初始化 <see cref="SchematicBlockRef"/> 类新实例。
    ''' </summary>
    Public Sub New(region As String, blockIndex As Integer)
        Me.RegionKey = region
        Me.Index = blockIndex
    End Sub

    ''' <summary>
    ''' Equal only when the region keys match by ordinal, case-sensitive comparison and the indexes
    ''' match; two Nothing keys also count as equal.
    ''' </summary>
    Public Overloads Function Equals(other As SchematicBlockRef) As Boolean Implements IEquatable(Of SchematicBlockRef).Equals
        Return String.Equals(RegionKey, other.RegionKey, StringComparison.Ordinal) AndAlso
               Index = other.Index
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
        ' Any other type or Nothing gives False; a boxed ref is unboxed and compared by the typed
        ' overload.
        Return TypeOf other Is SchematicBlockRef AndAlso Equals(CType(other, SchematicBlockRef))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash uses the same ordinal comparer as Equals, so equal refs hash alike; a Nothing
        ' key adds 0.
        Dim hashCode = If(RegionKey Is Nothing, 0, StringComparer.Ordinal.GetHashCode(RegionKey))
        hashCode = hashCode Xor Index
        Return hashCode
    End Function

End Structure
