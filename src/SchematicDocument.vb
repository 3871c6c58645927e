' Data holder for a schematic: format, version numbers, metadata, regions and warnings, plus
' Friend fields for a source NBT file and its format details.
#Region "声明"
Public Class SchematicDocument
    Public Property Format As String
    Public Property FormatVersion As Integer
    Public Property DataVersion As Integer
    ''' <summary>
    ''' Strings and lists start non-Nothing on a new instance.
    ''' </summary>
    Public Property Name As String = ""
    Public Property Author As String = ""
    Public Property Description As String = ""
    Public Property Regions As New System.Collections.Generic.List(Of SchematicRegion)()
    Public Property Warnings As New System.Collections.Generic.List(Of String)()
    Friend Source As SchematicNbtFile
    Friend SourceFormat As String
    Friend SourceVersion As Integer
    Friend SourceDataVersion As Integer
End Class
#End Region
