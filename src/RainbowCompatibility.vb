' Adapts old-style logging and helper calls onto MeloongCore. Both Log overloads feed
' WriteLegacyLog, which works out a LogLevel and a LogBehavior from the optional Level object and
' then calls Logger.Log once. The Title argument is accepted but never passed on. Two small
' helpers cover JSON parsing and exception display text.
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json.Linq

Public Module RainbowCompatibility
    Public Sub Log(Message As String, Optional Level As Object = Nothing, Optional Title As String = "出现错误")
        WriteLegacyLog(Nothing, Message, Level)
    End Sub
    Public Sub Log(Exception As Exception, Optional Message As String = Nothing, Optional Level As Object = Nothing, Optional Title As String = "出现错误")
        WriteLegacyLog(Exception, Message, Level)
    End Sub
    
    Private Sub WriteLegacyLog(Exception As Exception, Message As String, Level As Object)
        ' The default level is the enum value 1 without an exception and 2 with one.
        Dim TargetLevel = CType(If(Exception Is Nothing, 1, 2), LogLevel)
        Dim TargetBehavior = LogBehavior.None
        
        ' A LogLevel is used as given. A LegacyLogLevel changes only the behavior, except
        ' Developer, which changes only the level. For example, Hint with an exception gives level
        ' 2 and Toast. Nothing or any other type keeps both defaults.
        If TypeOf Level Is LogLevel Then
            TargetLevel = Level
        ElseIf TypeOf Level Is LegacyLogLevel Then
            Select Case DirectCast(Level, LegacyLogLevel)
                Case LegacyLogLevel.Developer
                    TargetLevel = LogLevel.Trace
                Case LegacyLogLevel.Debug
                    TargetBehavior = LogBehavior.ToastIfDebug
                Case LegacyLogLevel.Hint
                    TargetBehavior = LogBehavior.Toast
                Case LegacyLogLevel.Msgbox, LegacyLogLevel.Feedback
                    TargetBehavior = LogBehavior.Alert
                Case LegacyLogLevel.Critical
                    TargetBehavior = LogBehavior.AlertThenCrash
            End Select
        End If
        
        Logger.Log(Exception, Message, TargetLevel, TargetBehavior)
    End Sub

    Public Function GetJson(Text As String) As JToken
        ' Malformed text makes JToken.Parse throw instead of returning Nothing.
        Return JToken.Parse(Text)
    End Function

    Public Function GetExceptionSummary(Exception As Exception) As String
        Return Exception.GetDisplay(True)
    End Function
End Module
