Imports System.Collections.Generic

Public Class SchematicRegion
    ''' <summary>
    ''' 区域的唯一标识 Key。
    ''' </summary>
    Public Property Key As String
    ''' <summary>
    ''' 区域原始名称（NBT 中的 key）。
    ''' </summary>
    Public Property Name As String
    Public Property OffsetX As Integer
    Public Property OffsetY As Integer
    Public Property OffsetZ As Integer
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property Length As Integer
    ''' <summary>
    ''' Palette starts as an empty list on each instance, so it is Nothing only if the public
    ''' setter replaces it.
    ''' </summary>
    Public Property Palette As New List(Of String)
    ''' <summary>
    ''' Unlike the palette lists, Blocks starts as Nothing until it is assigned, so callers must
    ''' check it before reading.
    ''' </summary>
    Public Property Blocks As Integer()

    ''' <summary>
    ''' 区域原始 NBT 的内部字段，不对外暴露。
    ''' </summary>
    Friend SourceTag As Dictionary(Of String, SchematicNbtTag)
    Friend SourceKey As String
    ''' <summary>
    ''' 未校正尺寸。
    ''' </summary>
    Friend SignedSize As Integer()
    ''' <summary>
    ''' These lists start empty on each instance rather than as Nothing.
    ''' </summary>
    Friend SourcePalette As New List(Of String)
    Friend PaletteTags As New List(Of SchematicNbtTag)
    Friend SpongeIds As New List(Of Integer)
    ''' <summary>
    ''' NBT 中给出的偏移是否属于 WorldEdit 规范。
    ''' </summary>
    Friend UsesWorldEditOffset As Boolean
End Class
