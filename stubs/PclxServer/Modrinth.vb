' Stand-in for the Modrinth API that the download pages use: search with a project_type facet, and the version
' list of a project, over a small catalog of each kind whose files are real zip files served by this server.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Partial Public Class StandInServer

    Private ReadOnly _Projects As New List(Of JObject)

    Private Sub SeedProjects()
        Dim Catalog = {
            ("modpack", "fabulous-pack", "Fabulously Pack", "优化整合包", 9000, ".mrpack"),
            ("modpack", "sky-factory", "Sky Factory", "空岛生存整合包", 5000, ".mrpack"),
            ("datapack", "more-trades", "More Trades", "村民交易扩展数据包", 3000, ".zip"),
            ("datapack", "sky-structures", "Sky Structures", "空岛结构数据包", 1000, ".zip"),
            ("resourcepack", "faithful", "Faithful 32x", "高清材质包", 8000, ".zip"),
            ("resourcepack", "fresh-animations", "Fresh Animations", "生物动画资源包", 6000, ".zip"),
            ("shader", "complementary", "Complementary Shaders", "写实光影", 7000, ".zip"),
            ("shader", "sky-shader", "Sky Shader", "天空光影", 2000, ".zip")}
        For Each Item In Catalog
            Dim FileName = Item.Item2 & "-1.0" & Item.Item6
            _Files("modrinth/" & FileName) = ZipOf("pack.mcmeta", $"{{""pack"":{{""description"":""{Item.Item3}""}}}}")
            _Projects.Add(New JObject(New JProperty("project_id", "mr_" & Item.Item2), New JProperty("slug", Item.Item2), New JProperty("title", Item.Item3),
                New JProperty("description", Item.Item4), New JProperty("project_type", Item.Item1), New JProperty("downloads", Item.Item5), New JProperty("file", FileName)))
        Next
    End Sub

    Private Sub MapModrinth()
        Map("GET", "/v2/search",
            Function(C)
                ' Only the first project_type inside facets is read and all other facets are
                ' ignored, and hits always come sorted by downloads; Modrinth applies every facet
                ' and sorts by the index parameter.
                Dim Kind = Regex.Match(C.Query("facets"), "project_type:(\w+)").Groups(1).Value
                Dim Query = C.Query("query").Trim()
                Dim Hits = _Projects.Where(Function(P) (Kind = "" OrElse P.Value(Of String)("project_type") = Kind) AndAlso
                    (Query = "" OrElse (P.Value(Of String)("title") & " " & P.Value(Of String)("description")).IndexOf(Query, StringComparison.OrdinalIgnoreCase) >= 0)).
                    OrderByDescending(Function(P) P.Value(Of Integer)("downloads")).ToList()
                ' Modrinth truncates hits to the requested limit and echoes the requested offset;
                ' here offset and limit are fixed at 0 and 10 and every hit is returned.
                WriteJson(C.Http, 200, New JObject(New JProperty("hits", New JArray(Hits.Select(Function(P) New JObject(P.Properties().Where(Function(X) X.Name <> "file"))))),
                    New JProperty("offset", 0), New JProperty("limit", 10), New JProperty("total_hits", Hits.Count)))
                Return Nothing
            End Function, Raw:=True)
        Map("GET", "/v2/project/([^/]+)/version",
            Function(C)
                Dim Project = _Projects.FirstOrDefault(Function(P) P.Value(Of String)("project_id") = C.Arg(1) OrElse P.Value(Of String)("slug") = C.Arg(1))
                If Project Is Nothing Then Throw New ApiError("NOT_FOUND", "project not found", 404)
                Dim FileName = Project.Value(Of String)("file")
                WriteJson(C.Http, 200, New JArray(New JObject(New JProperty("id", "v_" & Project.Value(Of String)("slug")), New JProperty("version_number", "1.0"),
                    New JProperty("date_published", Stamp(DateTimeOffset.Now)), New JProperty("files", New JArray(
                        New JObject(New JProperty("url", $"{BaseUrl}/files/modrinth/{FileName}"), New JProperty("filename", FileName), New JProperty("primary", True)))))))
                Return Nothing
            End Function, Raw:=True)
    End Sub

End Class
