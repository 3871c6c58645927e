Imports Newtonsoft.Json.Linq

Public Class SchematicLibraryPage
''' <summary>
''' Starts as an empty list, so a page with no entries needs no Nothing check.
''' </summary>
Public Property Items As New List(Of SchematicLibraryEntry)
Public Property TotalCount As Integer
Public Property HasMore As Boolean
Public Property IsTruncated As Boolean
Public Property SkippedCount As Integer
End Class

Public Class SchematicLibraryOpened
Public Property Document As SchematicDocument
Public Property Sha256 As String
Public Property Entry As SchematicLibraryEntry
End Class
