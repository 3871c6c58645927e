Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

''' <summary>
''' 社区资源的下载源与 API 请求。
''' </summary>
Public Module ModDownload

    ''' <summary>
    ''' The launcher has one source for the CurseForge API, its official address, which RainbowAi
    ''' turns into the relay gateway address. So the address is handed back as it is.
    ''' </summary>
    Public Function DlSourceModGet(Url As String) As String
        Return Url
    End Function

    ''' <summary>
    ''' 以 GET 请求 CurseForge API，返回响应的 JSON 对象。
    ''' </summary>
    Public Function DlSourceLooseRequest(Url As String) As JObject
        Return CType(DlModRequest(Url, HttpMethod.Get, Nothing, Nothing), JObject)
    End Function

    ''' <summary>
    ''' 请求 CurseForge API：经彩虹之城中转的 CurseForge 网关发送，返回解析后的 JSON。
    ''' </summary>
    Public Function DlModRequest(Url As String, Method As HttpMethod, Content As String, ContentType As String) As JToken
        Return RainbowAi.RequestCurseForgeMetadataAsync(Url, Method, Content, ContentType, CancellationToken.None).GetAwaiter().GetResult()
    End Function

End Module
