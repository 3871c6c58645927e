''' <summary>
''' Static wrappers that forward setting reads, writes and resets to Settings, passing the optional
''' instance along; Load can first evict a cached value so that the following Get reloads it.
''' </summary>
Public NotInheritable Class Setup
    Public Shared Function [Get](Key As String, Optional Version As ModMinecraft.McInstance = Nothing) As Object
        Return Settings.Get(Key, Version)
    End Function

    Public Shared Sub [Set](Key As String, Value As Object, Optional Force As Boolean = False, Optional Version As ModMinecraft.McInstance = Nothing)
        Settings.Set(Key, Value, Version)
    End Sub

    Public Shared Sub Reset(Key As String, Optional Version As ModMinecraft.McInstance = Nothing)
        Settings.Reset(Key, Version)
    End Sub

    Public Shared Function Load(Key As String, Optional ForceReload As Boolean = False, Optional Version As ModMinecraft.McInstance = Nothing)
        ' Unknown keys skip eviction. Instance-sourced entries are cached under
        ' Version.PathVersion, so Version must be set for them. Other entries use the empty-string
        ' slot.
        If ForceReload AndAlso Settings.Entries.ContainsKey(Key) Then
            Dim DiscardedValue As Object = Nothing
            Settings.Entries(Key).ValueCache.TryRemove(If(Settings.Entries(Key).Source = Settings.Sources.Instance, Version.PathVersion, ""), DiscardedValue)
        End If
        Return Settings.Get(Key, Version)
    End Function

    Public Shared Function GetDefault(Key As String) As String
        Return Settings.GetDefault(Key)
    End Function
End Class
