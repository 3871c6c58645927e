''' <summary>
''' Bundles an availability flag, a GameEnvironmentManifest and a message into one returnable
''' result.
''' </summary>
Public Class EnvironmentQueryResult
    Public Property Available As Boolean
    Public Property Manifest As GameEnvironmentManifest
    Public Property Message As String
End Class
