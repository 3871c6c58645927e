' Stand-in for the sign-in services, which are not rebuilt: an offline sign-in whose player name comes
' from a setting, with an offline UUID and tokens made anew for each sign-in.
Imports System.Security.Cryptography
Imports System.Text

Public Module ModLogin

    Public Class McLoginResult
        Public Property Name As String
        Public Property Uuid As String
        Public Property AccessToken As String
        Public Property ClientToken As String
    End Class

    ''' <summary>
    ''' 离线登录：正版验证服务不在此重建，玩家名来自设置，UUID 由玩家名算出，令牌每次新生成。
    ''' </summary>
    Public Class McLoginOfflineLoader
        Public Property Output As McLoginResult
        Public Sub Run()
            Dim Name = McLoginName()
            Output = New McLoginResult With {.Name = Name, .Uuid = McLoginOfflineUuid(Name),
                .AccessToken = Guid.NewGuid().ToString("N"), .ClientToken = Guid.NewGuid().ToString("N")}
        End Sub
    End Class
    Public ReadOnly McLoginLoader As New McLoginOfflineLoader

    ''' <summary>
    ''' 当前设置的玩家名。
    ''' </summary>
    Public Function McLoginName() As String
        Return Setup.Get("LoginOfflineName")
    End Function

    ''' <summary>
    ''' 离线玩家的 UUID：OfflinePlayer:玩家名 的 MD5，按第 3 版 UUID 设置版本位，不带连字符。
    ''' </summary>
    Public Function McLoginOfflineUuid(Name As String) As String
        Dim Hash = MD5.HashData(Encoding.UTF8.GetBytes("OfflinePlayer:" & Name))
        Hash(6) = CByte((Hash(6) And &HF) Or &H30)
        Hash(8) = CByte((Hash(8) And &H3F) Or &H80)
        Return Convert.ToHexString(Hash).ToLowerInvariant()
    End Function

End Module
