Imports System.Collections.Concurrent
Imports System.Globalization

''' <summary>
''' 设置项的定义与读写。启动器设置保存在程序目录的 PCL/Setup.ini，实例设置保存在实例的 PCL/Setup.ini，
''' 每行一项，格式为 Key:Value。
''' </summary>
Public NotInheritable Class Settings

    ''' <summary>
    ''' Launcher is the enum's zero value, so an Entry whose Source is not set reads and writes the
    ''' program's own Setup.ini.
    ''' </summary>
    Public Enum Sources
        Launcher
        Instance
    End Enum

    Public Class Entry
        Public Property Source As Sources
        ''' <summary>
        ''' 默认值；读取到的文本按默认值的类型转换。
        ''' </summary>
        Public Property DefaultValue As Object
        ''' <summary>
        ''' 已读取的值：实例设置以实例的 PathVersion 为键，启动器设置以空字符串为键。
        ''' </summary>
        Public Property ValueCache As New ConcurrentDictionary(Of String, Object)
    End Class

    ''' <summary>
    ''' Every public method looks its key up here, so an unknown key throws KeyNotFoundException.
    ''' DefaultValue must not be Nothing, because its type drives every conversion in Get and Set.
    ''' </summary>
    Public Shared Property Entries As New Dictionary(Of String, Entry) From {
        {"LaunchFolderSelect", New Entry With {.DefaultValue = ""}},
        {"LaunchInstanceSelect", New Entry With {.DefaultValue = ""}},
        {"LoginOfflineName", New Entry With {.DefaultValue = "Player"}},
        {"LaunchJavaPath", New Entry With {.DefaultValue = ""}},
        {"VersionArgumentIndieV2", New Entry With {.DefaultValue = False, .Source = Sources.Instance}},
        {"VersionRam", New Entry With {.DefaultValue = 4.0, .Source = Sources.Instance}}
    }

    Private Shared Function FilePath(Entry As Entry, Version As ModMinecraft.McInstance) As String
        ' An Instance entry needs a Version: with Nothing this throws, and so does CacheKey. A
        ' Launcher entry ignores any Version passed.
        If Entry.Source = Sources.Instance Then Return IO.Path.Combine(Version.PathVersion, "PCL", "Setup.ini")
        Return IO.Path.Combine(MeloongCore.Paths.Base, "PCL", "Setup.ini")
    End Function

    Private Shared Function CacheKey(Entry As Entry, Version As ModMinecraft.McInstance) As String
        Return If(Entry.Source = Sources.Instance, Version.PathVersion, "")
    End Function

    Public Shared Function [Get](Key As String, Optional Version As ModMinecraft.McInstance = Nothing) As Object
        Dim Entry = Entries(Key)
        ' The file is read only on the first Get for each cache key, and later calls return the
        ' cached value, so later edits made to Setup.ini by other means are not seen. The default
        ' goes to ReadIni as invariant text, so 4.0 becomes "4", and the text that comes back is
        ' converted to a Double.
        Return Entry.ValueCache.GetOrAdd(CacheKey(Entry, Version),
            Function() Convert.ChangeType(ReadIni(FilePath(Entry, Version), Key, Convert.ToString(Entry.DefaultValue, CultureInfo.InvariantCulture)), Entry.DefaultValue.GetType(), CultureInfo.InvariantCulture))
    End Function

    Public Shared Sub [Set](Key As String, Value As Object, Optional Version As ModMinecraft.McInstance = Nothing)
        Dim Entry = Entries(Key)
        ' Converting first means that a value which cannot take the default's type throws before
        ' the file or the cache changes. For example, Set("VersionRam", "6") caches the Double 6
        ' and writes "6".
        Dim Typed = Convert.ChangeType(Value, Entry.DefaultValue.GetType(), CultureInfo.InvariantCulture)
        WriteIni(FilePath(Entry, Version), Key, Convert.ToString(Typed, CultureInfo.InvariantCulture))
        Entry.ValueCache(CacheKey(Entry, Version)) = Typed
    End Sub

    Public Shared Sub Reset(Key As String, Optional Version As ModMinecraft.McInstance = Nothing)
        [Set](Key, Entries(Key).DefaultValue, Version)
    End Sub

    Public Shared Function GetDefault(Key As String) As String
        Return Convert.ToString(Entries(Key).DefaultValue, CultureInfo.InvariantCulture)
    End Function

End Class
