Imports Newtonsoft.Json.Linq

''' <summary>
''' 下载页面的网络部分：在 Modrinth 搜索整合包、数据包、资源包与光影包，并下载到当前实例。
''' </summary>
Public Module ModResourceDownload

    ''' <summary>Modrinth API 根地址。</summary>
    Private ReadOnly ModrinthBase As String = If(Environment.GetEnvironmentVariable("PCLX_MODRINTH_BASE"), "https://api.modrinth.com")

    ''' <summary>搜索某类资源（modpack / datapack / resourcepack / shader），关键词为空时按下载量列出。</summary>
    Public Function SearchResources(Kind As String, Query As String) As List(Of JObject)
        ' The facet filter is a JSON array of arrays, for example [["project_type:shader"]],
        ' escaped as a whole for the query string.
        Dim Facets = Uri.EscapeDataString($"[[""project_type:{Kind}""]]")
        ' The query is trimmed and escaped. A null or blank query adds index=downloads, so the
        ' results are ordered by download count.
        Dim Url = $"{ModrinthBase}/v2/search?query={Uri.EscapeDataString(If(Query, "").Trim())}&facets={Facets}" & If(String.IsNullOrWhiteSpace(Query), "&index=downloads", "")
        Return JObject.Parse(ModPCLXTool.HttpGetText(Url, Integer.MaxValue))("hits").OfType(Of JObject)().ToList()
    End Function

    ''' <summary>下载资源最新版本的主文件到当前实例对应的文件夹，返回文件路径。</summary>
    Public Function DownloadResource(Kind As String, ProjectId As String) As String
        ' The first entry of the project's version list is taken as the newest. An empty list
        ' leads to the exception below.
        Dim Newest = JArray.Parse(ModPCLXTool.HttpGetText($"{ModrinthBase}/v2/project/{Uri.EscapeDataString(ProjectId)}/version", Integer.MaxValue)).FirstOrDefault()
        If Newest Is Nothing Then Throw New Exception("该资源没有可下载的版本")
        Dim Files = Newest("files").OfType(Of JObject)()
        ' Prefers the file flagged primary, otherwise the first file. A version with no files
        ' makes First throw.
        Dim Primary = If(Files.FirstOrDefault(Function(F) F.Value(Of Boolean)("primary")), Files.First())
        ' "shader" maps to shaderpacks, and any other kind just gets an s appended, so datapack
        ' becomes datapacks under the instance folder.
        Dim Folder = IO.Path.Combine(ModPCLXTool.GetInstanceFolder(""), If(Kind = "shader", "shaderpacks", Kind & "s"))
        IO.Directory.CreateDirectory(Folder)
        ' GetFileName drops any directory part of the server-supplied name, so the file is written
        ' directly inside Folder.
        Dim Target = IO.Path.Combine(Folder, IO.Path.GetFileName(Primary.Value(Of String)("filename")))
        ' Blocks on the async download, so this must be called off the UI thread, as PageResource
        ' does.
        Dim Bytes = ModPCLXTool.GetHttpClient().GetByteArrayAsync(Primary.Value(Of String)("url")).GetAwaiter().GetResult()
        ' An existing file with the same name is overwritten.
        IO.File.WriteAllBytes(Target, Bytes)
        Return Target
    End Function

End Module
