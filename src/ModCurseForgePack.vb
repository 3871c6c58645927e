Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' CurseForge 整合包清单：按清单中的文件向 CurseForge API 查询文件信息，得出需要的文件及其大小、哈希与下载地址。
''' </summary>
Public Module ModCurseForgePack

    ''' <summary>
    ''' 计划中的一个文件。
    ''' </summary>
    Public Class CurseForgePackFile
        Public Property ProjectId As Long
        Public Property FileId As Long
        ''' <summary>
        ''' Relative to the instance root with "/" separators, always "mods/" plus the file name the
        ''' API reports.
        ''' </summary>
        Public Property RelativePath As String = ""
        Public Property Size As Long
        ''' <summary>
        ''' The SHA-1 (40 hex digits) when the API lists one, else the MD5 (32), else "".
        ''' </summary>
        Public Property Hash As String = ""
        ''' <summary>
        ''' Empty when the author does not allow third-party downloads (the API gives no downloadUrl).
        ''' </summary>
        Public Property DownloadUrls As New List(Of String)
    End Class

    Public Class CurseForgePackPlan
        Public Property MinecraftVersion As String = ""
        ''' <summary>
        ''' The primary loader's id up to its first "-", e.g. "forge" for "forge-47.2.0".
        ''' </summary>
        Public Property LoaderName As String = ""
        Public Property Files As New List(Of CurseForgePackFile)
    End Class

    ''' <summary>
    ''' 整合包安装时保存在实例根目录中的 CurseForge 清单。
    ''' </summary>
    Private Const RepairManifestName As String = ".rainbow-curseforge-manifest.json"

    ''' <summary>
    ''' Optional files (required false) and files of projects in InstalledProjects are left out
    ''' without asking the API. A file the API returns no data for stops the whole plan.
    ''' </summary>
    Public Function CurseForgePackBuildPlan(Manifest As JObject, Request As Func(Of String, JObject),
                                            InstalledProjects As HashSet(Of Long)) As CurseForgePackPlan
        Dim Minecraft = TryCast(Manifest("minecraft"), JObject)
        Dim PrimaryLoader = If(TryCast(Minecraft?("modLoaders"), JArray), New JArray()).
            FirstOrDefault(Function(Loader) If(Loader.Value(Of Boolean?)("primary"), False))
        Dim Plan As New CurseForgePackPlan With {
            .MinecraftVersion = If(Minecraft?.Value(Of String)("version"), ""),
            .LoaderName = If(PrimaryLoader?.Value(Of String)("id"), "").Split("-"c)(0)
        }
        For Each Item In If(TryCast(Manifest("files"), JArray), New JArray())
            If Not If(Item.Value(Of Boolean?)("required"), True) Then Continue For
            Dim ProjectId = Item.Value(Of Long)("projectID")
            Dim FileId = Item.Value(Of Long)("fileID")
            If InstalledProjects.Contains(ProjectId) Then Continue For
            Dim Data = TryCast(Request($"https://api.curseforge.com/v1/mods/{ProjectId}/files/{FileId}")?("data"), JObject)
            If Data Is Nothing Then Throw New InvalidDataException($"CurseForge 未返回文件信息（项目 {ProjectId}，文件 {FileId}）。")
            ' algo 1 is SHA-1 and algo 2 is MD5.
            Dim Hashes = If(TryCast(Data("hashes"), JArray), New JArray())
            Dim Hash = If(Hashes.FirstOrDefault(Function(Value) Value.Value(Of Integer)("algo") = 1),
                          Hashes.FirstOrDefault(Function(Value) Value.Value(Of Integer)("algo") = 2))
            Dim DownloadUrl = Data.Value(Of String)("downloadUrl")
            Plan.Files.Add(New CurseForgePackFile With {
                .ProjectId = ProjectId,
                .FileId = FileId,
                .RelativePath = "mods/" & Data.Value(Of String)("fileName"),
                .Size = Data.Value(Of Long)("fileLength"),
                .Hash = If(Hash?.Value(Of String)("value"), ""),
                .DownloadUrls = If(String.IsNullOrEmpty(DownloadUrl), New List(Of String), New List(Of String) From {DownloadUrl})
            })
        Next
        Return Plan
    End Function

    ''' <summary>
    ''' 按实例根目录中保存的整合包清单生成计划，清单中的全部文件都会被查询。
    ''' </summary>
    Public Function CurseForgePackBuildRepairPlan(Root As String, Request As Func(Of String, JObject)) As CurseForgePackPlan
        Dim Manifest = JObject.Parse(File.ReadAllText(Path.Combine(Root, RepairManifestName)))
        Return CurseForgePackBuildPlan(Manifest, Request, New HashSet(Of Long))
    End Function

    ''' <summary>
    ''' Full path of Relative inside Root. "/" and "\" both separate; a rooted path, a ".." segment
    ''' or a result outside Root throws.
    ''' </summary>
    Public Function CurseForgePackSafePath(Root As String, Relative As String) As String
        Dim Normalized = If(Relative, "").Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        If Path.IsPathRooted(Normalized) OrElse Normalized.Split(Path.DirectorySeparatorChar).Contains("..") Then
            Throw New InvalidDataException("文件路径越过实例目录：" & Relative)
        End If
        Dim RootFull = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Root)) & Path.DirectorySeparatorChar
        Dim Full = Path.GetFullPath(Path.Combine(RootFull, Normalized))
        ' The appended separator keeps a sibling such as "<root>2" from passing as inside the root.
        If Not Full.StartsWith(RootFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("文件路径越过实例目录：" & Relative)
        End If
        Return Full
    End Function

End Module
