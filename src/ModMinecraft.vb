Imports System.IO.Compression
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Class GameEnvironmentManifest
    ''' <summary>
    ''' New manifests start at format 1.
    ''' </summary>
    Public Property FormatVersion As Integer = 1
    Public Property MinecraftVersion As String = ""
    ''' <summary>
    ''' Keys compare ignoring case, so loader names that differ only in case share one entry.
    ''' </summary>
    Public Property Loaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Mods As New List(Of EnvironmentMod)
    Public Property Warnings As New List(Of String)
    Public Property InspectionFindings As New List(Of PreflightFinding)
End Class

Public Class EnvironmentMod
    Public Property RelativePath As String = ""
    Public Property Id As String = ""
    Public Property Name As String = ""
    Public Property Version As String = ""
    ''' <summary>
    ''' Defaults to "unknown", unlike dependency sides, which default to "both".
    ''' </summary>
    Public Property Side As String = "unknown"
    Public Property Sha512 As String = ""
    Public Property Sha1 As String = ""
    Public Property Size As Long
    Public Property Dependencies As New List(Of EnvironmentDependency)
    Public Property ProvidedIds As New List(Of String)
    Public Property DeclaredIds As New List(Of String)
    ''' <summary>
    ''' Keyed by provided id, ignoring case, so ids differing only in case map to one version.
    ''' </summary>
    Public Property ProvidedVersions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property ProvidedSides As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property MetadataKinds As New List(Of String)
    ''' <summary>
    ''' Starts True, so metadata counts as complete unless something sets this to False.
    ''' </summary>
    Public Property MetadataComplete As Boolean = True
    Public Property HasUnresolvedNestedMods As Boolean
End Class

Public Class EnvironmentDependency
    Public Property Id As String = ""
    Public Property VersionRange As String = ""
    Public Property Required As Boolean
    Public Property Incompatible As Boolean
    Public Property Side As String = "both"
    Public Property OwnerId As String = ""
    Public Property OwnerSide As String = "both"
    Public Property Syntax As String = "unknown"
    Public Property Complex As Boolean
    Public Property Soft As Boolean
End Class

Public Class PreflightFinding
    Public Property Severity As String = "warning"
    Public Property Code As String = ""
    Public Property Message As String = ""
    Public Property ModId As String = ""
    Public Property RequiredRange As String = ""
End Class
