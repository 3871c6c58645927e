' Logic-free data classes: a library entry, a page of entries with a count and paging flags, and
' an opened document bundled with its Sha256 string and entry.
Imports Newtonsoft.Json.Linq

Public Class SchematicLibraryEntry
Public Property Name As String
''' <summary>
''' Path below the schematics folder, with / separators.
''' </summary>
Public Property RelativePath As String
Public Property Size As Long
Public Property ModifiedUtc As Date
End Class

Public Class SchematicLibraryPage
''' <summary>
''' Starts as an empty list rather than Nothing, so callers can add items to a new page right away.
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
