Imports System.IO.Compression
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

''' <summary>
''' Plain data holder for the game version, loader names and versions, mods, warnings and findings;
''' every collection is created with the object, so a new manifest never has a null list or
''' dictionary.
''' </summary>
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

''' <summary>
''' Per-mod record; its lists and dictionaries start empty rather than Nothing, so code can add ids,
''' dependencies or sides without null checks.
''' </summary>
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
    ''' <summary>
    ''' Uses the same case-insensitive keying as ProvidedVersions, so side lookups for a provided id
    ''' match regardless of case.
    ''' </summary>
    Public Property ProvidedSides As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property MetadataKinds As New List(Of String)
    ''' <summary>
    ''' Starts True, so metadata counts as complete unless something sets this to False.
    ''' </summary>
    Public Property MetadataComplete As Boolean = True
    Public Property HasUnresolvedNestedMods As Boolean
End Class

''' <summary>
''' Unless a caller sets them, Side and OwnerSide read "both" and Syntax reads "unknown", so an
''' unset value still compares as a known string.
''' </summary>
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

''' <summary>
''' Severity is "warning" unless a caller overrides it.
''' </summary>
Public Class PreflightFinding
    Public Property Severity As String = "warning"
    Public Property Code As String = ""
    Public Property Message As String = ""
    Public Property ModId As String = ""
    Public Property RequiredRange As String = ""
End Class

Public Module ModMinecraft

    ''' <summary>
    ''' 当前选择的游戏文件夹（.minecraft），以分隔符结尾。
    ''' </summary>
    Public ReadOnly Property McFolderSelected As String
        Get
            ' An empty setting falls back to a .minecraft folder under the launcher's base path.
            Dim Folder As String = Setup.Get("LaunchFolderSelect")
            If Folder = "" Then Folder = IO.Path.Combine(MeloongCore.Paths.Base, ".minecraft")
            ' Any trailing separator is trimmed and exactly one is added back, so "D:\mc" and
            ' "D:\mc\" both become "D:\mc\"; other paths in this module are built by appending to
            ' this value.
            Return IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(Folder)) & IO.Path.DirectorySeparatorChar
        End Get
    End Property

    ''' <summary>
    ''' Backing field for McInstanceSelected. The setter writes it directly, and the getter replaces
    ''' it only when the selected folder changes.
    ''' </summary>
    Private McInstanceSelectedCache As McInstance
    ''' <summary>
    ''' 当前选择的实例；实例名保存在启动器设置中。游戏文件夹里没有该实例时为 Nothing。
    ''' </summary>
    Public Property McInstanceSelected As McInstance
        Get
            Dim Name As String = Setup.Get("LaunchInstanceSelect")
            If Name = "" Then Return Nothing
            Dim Folder = IO.Path.Combine(McFolderSelected, "versions", Name)
            If Not IO.Directory.Exists(Folder) Then Return Nothing
            ' PathVersion always ends with a separator, so the separator is appended before
            ' comparing. The cache is rebuilt only when the selection points to a different
            ' folder, so JSON edits on disk are not re-read while the same instance stays
            ' selected.
            If McInstanceSelectedCache Is Nothing OrElse McInstanceSelectedCache.PathVersion <> Folder & IO.Path.DirectorySeparatorChar Then
                McInstanceSelectedCache = New McInstance(Folder)
                McInstanceSelectedCache.Load()
            End If
            Return McInstanceSelectedCache
        End Get
        Set(Value As McInstance)
            McInstanceSelectedCache = Value
            ' A Nothing value stores "", which makes the getter return Nothing on its next call.
            Setup.Set("LaunchInstanceSelect", If(Value?.Name, ""))
        End Set
    End Property

    ''' <summary>
    ''' 游戏文件夹中的全部实例，按名称排序。
    ''' </summary>
    Public Function McInstanceListGet() As List(Of McInstance)
        Dim Result As New List(Of McInstance)
        Dim Folder = IO.Path.Combine(McFolderSelected, "versions")
        If Not IO.Directory.Exists(Folder) Then Return Result
        ' Folders are visited in case-insensitive name order, so the returned list is already
        ' sorted.
        For Each InstanceFolder In IO.Directory.GetDirectories(Folder).OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase)
            Dim Instance As New McInstance(InstanceFolder)
            ' Folders without their own Name.json are skipped. Folders whose JSON fails to load
            ' are still added, with State set to Error and the reason in Info.
            If Not IO.File.Exists(Instance.GetJsonPath()) Then Continue For
            Instance.Load()
            Result.Add(Instance)
        Next
        Return Result
    End Function

    Public Enum McInstanceState
        Normal
        [Error]
    End Enum

    ''' <summary>
    ''' 由版本 JSON 得到的版本信息。
    ''' </summary>
    Public Class McInstanceVersion
        Public Property VanillaName As String = ""
        ''' <summary>
        ''' Holds a combination of loaders: ReadVersion ORs each detected loader in, while
        ''' ModLoaderVersions keeps one version per single loader.
        ''' </summary>
        Public Property ModLoaders As PCLCS.ModLoaders = PCLCS.ModLoaders.None
        Public Property ModLoaderVersions As New Dictionary(Of PCLCS.ModLoaders, String)
    End Class

    ''' <summary>
    ''' 一个游戏实例，即 versions 下的一个版本文件夹。
    ''' </summary>
    Public Class McInstance
        ''' <summary>
        ''' 版本文件夹，以分隔符结尾。
        ''' </summary>
        Public ReadOnly Property PathVersion As String
        Public ReadOnly Property Name As String
        Public Property State As McInstanceState = McInstanceState.Normal
        ''' <summary>
        ''' 加载失败时的原因。
        ''' </summary>
        Public Property Info As String = ""
        Public Property IsLoaded As Boolean
        ''' <summary>
        ''' 版本 JSON；有 inheritsFrom 时已并入被继承版本的内容。
        ''' </summary>
        Public Property JsonObject As JObject
        Public Property Version As New McInstanceVersion

        Public Sub New(Path As String)
            ' For "C:\mc\versions\1.20.1\", Full is "C:\mc\versions\1.20.1", PathVersion gets the
            ' separator back, and Name is "1.20.1".
            Dim Full = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(Path))
            PathVersion = Full & IO.Path.DirectorySeparatorChar
            Name = IO.Path.GetFileName(Full)
        End Sub

        ''' <summary>
        ''' 游戏文件夹：开启版本隔离时为版本文件夹，否则为该实例所在的 .minecraft 文件夹。
        ''' </summary>
        Public ReadOnly Property PathIndie As String
            Get
                ' The isolation setting is read per instance. When it is true, game files live in
                ' the version folder itself.
                Return If(Setup.Get("VersionArgumentIndieV2", Version:=Me), PathVersion, PathMinecraft)
            End Get
        End Property

        ''' <summary>
        ''' 实例所在的 .minecraft 文件夹，以分隔符结尾。
        ''' </summary>
        Public ReadOnly Property PathMinecraft As String
            Get
                ' "C:\mc\versions\1.20.1\" is trimmed to "C:\mc\versions\1.20.1". GetDirectoryName
                ' gives "C:\mc\versions", and its parent gives "C:\mc", returned as "C:\mc\".
                Return IO.Directory.GetParent(IO.Path.GetDirectoryName(PathVersion.TrimEnd(IO.Path.DirectorySeparatorChar))).FullName & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        Public ReadOnly Property Modable As Boolean
            Get
                Return Version.ModLoaders <> PCLCS.ModLoaders.None
            End Get
        End Property

        Public Function GetJsonPath() As String
            Return PathVersion & Name & ".json"
        End Function

        Public Sub Load()
            Try
                ' State and Info are reset first, so a reload after an earlier failure can clear
                ' the error.
                State = McInstanceState.Normal
                Info = ""
                ' A new case-insensitive visited set per load means cycle detection covers only
                ' this one inheritance chain.
                JsonObject = ReadJson(Name, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                Version = ReadVersion(JsonObject)
            Catch ex As Exception
                State = McInstanceState.Error
                Info = ex.Message
            End Try
            ' Set even after a failure, so McLibListGet does not retry a failed load; it throws
            ' the stored reason instead.
            IsLoaded = True
        End Sub

        ''' <summary>
        ''' 读取 versions/Id/Id.json，并把 inheritsFrom 指向的版本并入：自身的字段优先，依赖库排在前面，启动参数接在后面。
        ''' </summary>
        Private Function ReadJson(Id As String, Visited As HashSet(Of String)) As JObject
            ' Add returns False for an id already on the chain, so A inheriting B inheriting A
            ' stops here instead of recursing forever.
            If Not Visited.Add(Id) Then Throw New InvalidDataException("版本 JSON 的 inheritsFrom 出现循环：" & Id)
            Dim JsonPath = IO.Path.Combine(PathMinecraft, "versions", Id, Id & ".json")
            If Not File.Exists(JsonPath) Then Throw New FileNotFoundException("找不到版本 JSON：" & JsonPath, JsonPath)
            Dim Json = JObject.Parse(File.ReadAllText(JsonPath))
            Dim Parent As String = Json("inheritsFrom")?.ToString()
            If String.IsNullOrEmpty(Parent) Then Return Json
            ' Merged is the parent's fully merged JSON, built recursively, so a chain of any depth
            ' collapses into one object.
            Dim Merged = ReadJson(Parent, Visited)
            ' Both library lists are captured before the property loop overwrites "libraries" with
            ' the child's own. The child's entries come first, so later first-match scans prefer
            ' the child's libraries.
            Dim Libraries As New JArray(If(TryCast(Json("libraries"), JArray), New JArray).Concat(If(TryCast(Merged("libraries"), JArray), New JArray)))
            ' The parent's arguments are captured before the loop replaces them with the child's,
            ' so the two can be combined afterwards.
            Dim Arguments = TryCast(Merged("arguments"), JObject)
            For Each Item In Json.Properties()
                ' Every top-level field of the child replaces the parent's. Cloning leaves the
                ' child's parsed tokens untouched.
                Merged(Item.Name) = Item.Value.DeepClone()
            Next
            Merged("libraries") = Libraries
            ' 加载器的 arguments 只含它自己的几项，接在原版的后面。
            If Arguments IsNot Nothing AndAlso TypeOf Json("arguments") Is JObject Then
                For Each Kind In {"game", "jvm"}
                    ' For each kind, the parent's list comes first and the child's items are
                    ' appended. For example, a vanilla game list [a, b] plus a loader's [c]
                    ' becomes [a, b, c].
                    Arguments(Kind) = New JArray(If(TryCast(Arguments(Kind), JArray), New JArray).Concat(If(TryCast(Json("arguments")(Kind), JArray), New JArray)))
                Next
                Merged("arguments") = Arguments
            End If
            ' 主 JAR 属于最底层的原版，除非 JSON 另有指定。
            If Merged("jar") Is Nothing Then Merged("jar") = Parent
            ' Set the same way as jar. Because of this, clientVersion is always present once
            ' inheritsFrom is used, which gives it priority in ReadVersion.
            If Merged("clientVersion") Is Nothing Then Merged("clientVersion") = Parent
            Return Merged
        End Function

        Private Shared Function ReadVersion(Json As JObject) As McInstanceVersion
            Dim Result As New McInstanceVersion
            Dim GameVersion As String = Nothing
            For Each Library In If(TryCast(Json("libraries"), JArray), New JArray).OfType(Of JObject)()
                ' Library names are Maven-style coordinates, group:artifact:version[:classifier].
                ' Names with fewer than three parts carry no version and are skipped.
                Dim Parts = If(Library("name")?.ToString(), "").Split(":"c)
                If Parts.Length < 3 Then Continue For
                Dim Loader = PCLCS.ModLoaders.None
                Select Case Parts(0) & ":" & Parts(1)
                    Case "net.minecraftforge:forge", "net.minecraftforge:fmlloader"
                        Loader = PCLCS.ModLoaders.Forge
                    Case "net.neoforged:neoforge", "net.neoforged:forge", "net.neoforged.fancymodloader:loader"
                        Loader = PCLCS.ModLoaders.NeoForge
                    Case "net.fabricmc:fabric-loader"
                        Loader = PCLCS.ModLoaders.Fabric
                    Case "org.quiltmc:quilt-loader"
                        Loader = PCLCS.ModLoaders.Quilt
                    Case "com.mumfrey:liteloader"
                        Loader = PCLCS.ModLoaders.LiteLoader
                    Case "net.fabricmc:intermediary"
                        ' Intermediary only supplies the game version. Loader stays None, so the
                        ' next check moves on without recording a loader.
                        GameVersion = Parts(2)
                End Select
                ' Only the first library for each loader counts. Since child libraries precede the
                ' parent's, the most derived JSON decides the loader version.
                If Loader = PCLCS.ModLoaders.None OrElse Result.ModLoaderVersions.ContainsKey(Loader) Then Continue For
                Dim LoaderVersion = Parts(2)
                ' Forge 与 LiteLoader 的坐标形如 1.20.1-47.2.0，前半段是游戏版本。
                If (Loader = PCLCS.ModLoaders.Forge OrElse Loader = PCLCS.ModLoaders.LiteLoader OrElse Parts(1) = "forge") AndAlso LoaderVersion.Contains("-"c) Then
                    GameVersion = LoaderVersion.Substring(0, LoaderVersion.IndexOf("-"c))
                    LoaderVersion = LoaderVersion.Substring(LoaderVersion.IndexOf("-"c) + 1)
                End If
                Result.ModLoaders = Result.ModLoaders Or Loader
                Result.ModLoaderVersions(Loader) = LoaderVersion
            Next
            ' Priority is clientVersion, then the game version found in library coordinates, then
            ' the JSON id, then "".
            Result.VanillaName = If(Json("clientVersion")?.ToString(), If(GameVersion, If(Json("id")?.ToString(), "")))
            Return Result
        End Function
    End Class

    ''' <summary>
    ''' McLibListGet 返回的一个依赖库文件。
    ''' </summary>
    Public Class McLibToken
        Public Property LocalPath As String
    End Class

    ''' <summary>
    ''' 获取实例需要的依赖库文件（只含适用于当前系统的库），IncludeMainJar 时最后一项为主 JAR。
    ''' </summary>
    Public Function McLibListGet(Instance As McInstance, IncludeMainJar As Boolean) As List(Of McLibToken)
        ' Loads on demand. A failed load surfaces here as an exception carrying the recorded
        ' reason.
        If Not Instance.IsLoaded Then Instance.Load()
        If Instance.State = McInstanceState.Error Then Throw New InvalidDataException(Instance.Info)
        Dim LibraryFolder = IO.Path.Combine(Instance.PathMinecraft, "libraries")
        Dim Result As New List(Of McLibToken)
        For Each Library In If(TryCast(Instance.JsonObject("libraries"), JArray), New JArray).OfType(Of JObject)()
            If Not McJsonRuleCheck(Library("rules")) Then Continue For
            Dim Name = Library("name")?.ToString()
            ' An explicit download path is preferred. The path is rebuilt from the coordinates
            ' only when it is missing.
            Dim ArtifactPath = Library("downloads")?("artifact")?("path")?.ToString()
            If ArtifactPath Is Nothing Then
                ' 只有 natives 的库不进入类路径。
                If Name Is Nothing OrElse Library("downloads")?("classifiers") IsNot Nothing Then Continue For
                Dim Parts = Name.Split(":"c)
                If Parts.Length < 3 Then Continue For
                ' "a.b:c:1.0" gives "a/b/c/1.0/c-1.0.jar", and "a.b:c:1.0:x" gives
                ' "a/b/c/1.0/c-1.0-x.jar".
                ArtifactPath = $"{Parts(0).Replace("."c, "/"c)}/{Parts(1)}/{Parts(2)}/{Parts(1)}-{Parts(2)}{If(Parts.Length > 3, "-" & Parts(3), "")}.jar"
            End If
            Dim LocalPath = IO.Path.GetFullPath(IO.Path.Combine(LibraryFolder, ArtifactPath))
            ' Paths are compared as exact strings. The first occurrence is kept, which is the
            ' child's copy when both levels list the same file.
            If Result.Any(Function(l) l.LocalPath = LocalPath) Then Continue For
            Result.Add(New McLibToken With {.LocalPath = LocalPath})
        Next
        If IncludeMainJar Then
            ' Uses the merged jar field, which names the bottom version in an inheritance chain.
            ' Without it, the instance's own name is used.
            Dim Jar As String = If(Instance.JsonObject("jar")?.ToString(), Instance.Name)
            Result.Add(New McLibToken With {.LocalPath = IO.Path.Combine(Instance.PathMinecraft, "versions", Jar, Jar & ".jar")})
        End If
        Return Result
    End Function

    ''' <summary>
    ''' 判断版本 JSON 中的 rules 是否允许当前系统。
    ''' </summary>
    Public Function McJsonRuleCheck(Rules As JToken) As Boolean
        ' A missing or non-array rules value means the library applies everywhere.
        If TryCast(Rules, JArray) Is Nothing Then Return True
        ' Any system that is neither Windows nor macOS is treated as "linux".
        Dim OsName = If(OperatingSystem.IsWindows(), "windows", If(OperatingSystem.IsMacOS(), "osx", "linux"))
        ' Rules are applied in order and the last matching one wins. If no rule matches, the
        ' result stays False.
        Dim Allowed = False
        For Each Rule In Rules.OfType(Of JObject)()
            ' Feature-gated rules are ignored, so they neither allow nor deny.
            If Rule("features") IsNot Nothing Then Continue For
            Dim RuleOs = Rule("os")?("name")?.ToString()
            If RuleOs IsNot Nothing AndAlso RuleOs <> OsName Then Continue For
            ' For [allow, disallow with os osx], the result is False on macOS and True on Windows.
            Allowed = Rule("action")?.ToString() = "allow"
        Next
        Return Allowed
    End Function

    ''' <summary>
    ''' 版本安装的锁：安装任务进行时，快照与启动需要等待。
    ''' </summary>
    Public Class McInstanceLockState
        Private Workers As Integer
        Public ReadOnly Property HasInstallWorkers As Boolean
            Get
                ' Volatile.Read makes the current count visible across threads. Any count above
                ' zero means an install is running.
                Return Threading.Volatile.Read(Workers) > 0
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One shared lock state for the whole module.
    ''' </summary>
    Public ReadOnly McInstanceLock As New McInstanceLockState

    ''' <summary>
    ''' 把文本中出现的系统用户名替换为同样长度的 Replacement 字符。
    ''' </summary>
    Public Function FilterUserName(Text As String, Replacement As Char) As String
        Dim UserName = Environment.UserName
        ' Names shorter than two characters are left alone, so a single letter is not masked
        ' throughout the text.
        If String.IsNullOrEmpty(Text) OrElse String.IsNullOrWhiteSpace(UserName) OrElse UserName.Length < 2 Then Return Text
        ' Matching ignores case and the mask has the same length as the name, so the text length
        ' is unchanged. With user "abc" and '*', "C:\Users\ABC\x" becomes "C:\Users\***\x".
        Return Text.Replace(UserName, New String(Replacement, UserName.Length), StringComparison.OrdinalIgnoreCase)
    End Function

End Module
