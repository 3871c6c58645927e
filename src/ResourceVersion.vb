''' <summary>
''' 社区资源的一个版本文件。
''' </summary>
Public Class ResourceVersion

    ''' <summary>
    ''' CurseForge 官方下载使用的 HTTPS CDN 主机。
    ''' </summary>
    Private Shared ReadOnly CurseForgeDownloadHosts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "edge.forgecdn.net", "mediafilez.forgecdn.net", "media.forgecdn.net"}

    ''' <summary>
    ''' The address in its absolute, escaped form when it is an HTTPS address on a CurseForge CDN host,
    ''' else an empty list. The repair download tries each address of a file in turn and refuses a
    ''' redirect unless its target gives exactly one address here.
    ''' </summary>
    Public Shared Function HandleCurseForgeDownloadUrls(Url As String) As List(Of String)
        Dim Address As Uri = Nothing
        If Not Uri.TryCreate(Url, UriKind.Absolute, Address) OrElse Address.Scheme <> Uri.UriSchemeHttps OrElse
           Not CurseForgeDownloadHosts.Contains(Address.Host) Then Return New List(Of String)
        Return New List(Of String) From {Address.AbsoluteUri}
    End Function

End Class
