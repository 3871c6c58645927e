' Stand-in for the MeloongCore library (logging, program paths, path and enum helpers), which no
' package registry serves. Only the members the launcher calls are here.
Imports System.IO

Namespace MeloongCore

    Public Enum LogLevel
        Trace = 0
        Info = 1
        Warn = 2
        [Error] = 3
    End Enum

    ''' <summary>
    ''' How a log entry is shown to the player besides being written to the log file.
    ''' </summary>
    Public Enum LogBehavior
        None
        Toast
        ToastIfDebug
        Alert
        AlertThenFeedback
        AlertThenCrash
    End Enum

    Public NotInheritable Class Paths
        ''' <summary>
        ''' The program's folder, ending with a separator.
        ''' </summary>
        Public Shared ReadOnly Property Base As String = AppContext.BaseDirectory
    End Class

    Public NotInheritable Class Logger
        Private Shared ReadOnly WriteLock As New Object

        ''' <summary>
        ''' Shows an entry whose behavior asks for it. The program sets it when it starts; without it
        ''' entries are only written to the log file.
        ''' </summary>
        Public Shared Property Notify As Action(Of String, LogBehavior)

        Public Shared Sub Log(Ex As Exception, Message As String, Level As LogLevel, Behavior As LogBehavior)
            Dim Text = If(Message, "")
            If Ex IsNot Nothing Then Text = If(Text = "", "", Text & "：") & Ex.ToString()
            Try
                Dim FilePath = Path.Combine(Paths.Base, "PCL", "Log1.txt")
                SyncLock WriteLock
                    Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
                    File.AppendAllText(FilePath, $"[{Date.Now:HH:mm:ss.fff}] [{Level}] {Text}{Environment.NewLine}")
                End SyncLock
            Catch
                ' A log that cannot be written must not stop the caller.
            End Try
            If Behavior = LogBehavior.None Then Return
#If Not DEBUG Then
            If Behavior = LogBehavior.ToastIfDebug Then Return
#End If
            Dim Shown = If(Ex Is Nothing OrElse Behavior = LogBehavior.Toast OrElse Behavior = LogBehavior.ToastIfDebug,
                           If(Message, ""), If(Message Is Nothing, "", Message & Environment.NewLine & Environment.NewLine) & Ex.Message)
            Notify?.Invoke(Shown, Behavior)
            If Behavior = LogBehavior.AlertThenCrash Then Environment.Exit(1)
        End Sub

        Public Shared Sub Warn(Ex As Exception, Message As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Log(Ex, Message, LogLevel.Warn, Behavior)
        End Sub

        Public Shared Sub [Error](Ex As Exception, Message As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Log(Ex, Message, LogLevel.Error, Behavior)
        End Sub
    End Class

    Public NotInheritable Class PathUtils
        Private Const ExtendedPrefix As String = "\\?\"

        ''' <summary>
        ''' Turns a full Windows path into its extended-length form (\\?\C:\… or \\?\UNC\server\…).
        ''' </summary>
        Public Shared Function ToExtendedFormat(FilePath As String) As String
            If String.IsNullOrEmpty(FilePath) OrElse FilePath.StartsWith(ExtendedPrefix) Then Return FilePath
            If FilePath.StartsWith("\\") Then Return ExtendedPrefix & "UNC\" & FilePath.Substring(2)
            If FilePath.Length >= 2 AndAlso FilePath(1) = ":"c Then Return ExtendedPrefix & FilePath
            Return FilePath
        End Function

        Public Shared Function RemoveExtendedPrefix(FilePath As String) As String
            If String.IsNullOrEmpty(FilePath) OrElse Not FilePath.StartsWith(ExtendedPrefix) Then Return FilePath
            If FilePath.StartsWith(ExtendedPrefix & "UNC\", StringComparison.OrdinalIgnoreCase) Then Return "\\" & FilePath.Substring(8)
            Return FilePath.Substring(ExtendedPrefix.Length)
        End Function
    End Class

    Public NotInheritable Class EnumUtils
        Public Shared Function HasFlagF(Of T As Structure)(Value As T, Flag As T) As Boolean
            Dim FlagBits = Convert.ToInt64(Flag)
            Return (Convert.ToInt64(Value) And FlagBits) = FlagBits
        End Function
    End Class

End Namespace

Namespace MeloongCore.Extensions

    Public Module Extensions
        <Runtime.CompilerServices.Extension>
        Public Function Join(Items As IEnumerable(Of String), Separator As String) As String
            Return String.Join(Separator, Items)
        End Function

        ''' <summary>
        ''' The exception's messages from the outermost to the innermost; detailed adds the type names
        ''' and stack traces.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function GetDisplay(Ex As Exception, Optional Detailed As Boolean = False) As String
            If Ex Is Nothing Then Return ""
            If Detailed Then Return Ex.ToString()
            Dim Messages As New List(Of String)
            Dim Current = Ex
            While Current IsNot Nothing
                If Not Messages.Contains(Current.Message) Then Messages.Add(Current.Message)
                Current = Current.InnerException
            End While
            Return String.Join(Environment.NewLine, Messages)
        End Function
    End Module

End Namespace
