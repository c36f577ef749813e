' Stand-in for the other hosts the client calls: the launcher update feed and its files (with a first mirror that
' answers 404), plain file downloads, the Minecraft version manifest and version JSON, the direct web search
' result page and the web pages that search and web_fetch lead to.
Imports System.IO.Compression
Imports System.Text
Imports Newtonsoft.Json.Linq

Partial Public Class StandInServer

    Public Const LatestVersion As String = "0.1.5"
    Public Shared ReadOnly UpdateFile As String = $"PCL-X-{LatestVersion}.exe"

    ''' <summary>When set, the feed names this sha256 instead of the file's own (a test sets it).</summary>
    Public Property UpdateSha256 As String = ""
    ''' <summary>Paths of the file downloads in the order they were asked for.</summary>
    Public ReadOnly DownloadLog As New Concurrent.ConcurrentQueue(Of String)

    Private ReadOnly _Files As New Dictionary(Of String, Byte())
    Private ReadOnly _Versions As String() = {"1.21", "1.20.1"}

    Private Sub SeedFiles()
        _Files(UpdateFile) = Encoding.UTF8.GetBytes("MZ stand-in launcher build " & LatestVersion)
        _Files("hello.txt") = Encoding.UTF8.GetBytes("Hello from the PCL-X stand-in server.")
        _Files("mods/not-a-jar.jar") = Encoding.UTF8.GetBytes("this is not a zip file")
        _Files("mods/standin-mod-1.0.jar") = ZipOf("fabric.mod.json", "{""schemaVersion"":1,""id"":""standin_mod"",""version"":""1.0""}")
    End Sub

    ''' <summary>A real zip file holding one text entry.</summary>
    Public Shared Function ZipOf(EntryName As String, Text As String) As Byte()
        Using Memory As New IO.MemoryStream()
            Using Archive As New ZipArchive(Memory, ZipArchiveMode.Create, True)
                Using Writer As New IO.StreamWriter(Archive.CreateEntry(EntryName).Open())
                    Writer.Write(Text)
                End Using
            End Using
            Return Memory.ToArray()
        End Using
    End Function

    Private Sub WriteHtml(C As RequestContext, Html As String)
        WriteBytes(C.Http, 200, "text/html; charset=utf-8", Encoding.UTF8.GetBytes(Html))
    End Sub

    Private Sub MapHosts()
        Map("GET", "/api/launcher/latest",
            Function(C)
                Dim Sha = If(UpdateSha256 <> "", UpdateSha256, Convert.ToHexString(Security.Cryptography.SHA256.HashData(_Files(UpdateFile))).ToLowerInvariant())
                Return New JObject(New JProperty("version", LatestVersion), New JProperty("assets", New JArray(New JObject(
                    New JProperty("platform", "win-x64"), New JProperty("url", $"{BaseUrl}/files/{UpdateFile}"), New JProperty("sha256", Sha),
                    New JProperty("mirrors", New JArray($"{BaseUrl}/mirror404/{UpdateFile}", $"{BaseUrl}/mirror/{UpdateFile}"))))))
            End Function)
        Map("GET", "/(files|mirror|mirror404)/(.+)",
            Function(C)
                DownloadLog.Enqueue(C.Http.Request.Url.AbsolutePath)
                Dim Bytes As Byte() = Nothing
                If C.Arg(1) = "mirror404" OrElse Not _Files.TryGetValue(C.Arg(2), Bytes) Then
                    WriteBytes(C.Http, 404, "text/plain", Encoding.UTF8.GetBytes("not found"))
                Else
                    WriteBytes(C.Http, 200, If(C.Arg(2).EndsWith(".svg"), "image/svg+xml", "application/octet-stream"), Bytes)
                End If
                Return Nothing
            End Function, Raw:=True)
        Map("GET", "/mc/version_manifest_v2.json",
            Function(C)
                ' Mojang's version_manifest_v2.json also gives every entry time, releaseTime, sha1
                ' and complianceLevel, and gives latest a snapshot id; this stub sends only id,
                ' type and url, and only a release id under latest.
                WriteJson(C.Http, 200, New JObject(New JProperty("latest", New JObject(New JProperty("release", _Versions(0)))),
                    New JProperty("versions", New JArray(_Versions.Select(Function(V) New JObject(New JProperty("id", V), New JProperty("type", "release"), New JProperty("url", $"{BaseUrl}/mc/v1/{V}.json")))))))
                Return Nothing
            End Function, Raw:=True)
        Map("GET", "/mc/v1/([^/]+)\.json",
            Function(C)
                If Not _Versions.Contains(C.Arg(1)) Then Throw New ApiError("NOT_FOUND", "no such version", 404)
                ' A real Minecraft version JSON also carries downloads, libraries, assetIndex,
                ' arguments and more; this stub sends only id, type and mainClass.
                WriteJson(C.Http, 200, New JObject(New JProperty("id", C.Arg(1)), New JProperty("type", "release"), New JProperty("mainClass", "net.minecraft.client.main.Main")))
                Return Nothing
            End Function, Raw:=True)
        Map("GET", "/html/",
            Function(C)
                Dim Html As New StringBuilder("<html><body>")
                For Each Thread In SearchThreads(C.Query("q").Trim()).Take(10)
                    Dim Target = $"{BaseUrl}/web/threads/{Thread.Id}?from=search&q={Uri.EscapeDataString(C.Query("q"))}"
                    Dim Href = Net.WebUtility.HtmlEncode($"/l/?uddg={Uri.EscapeDataString(Target)}&rut={Thread.Id}")
                    Html.Append($"<div class=""result""><a rel=""nofollow"" class=""result__a"" href=""{Href}"">{Net.WebUtility.HtmlEncode(Thread.Title)}</a>")
                    Html.Append($"<a class=""result__snippet"" href=""{Href}"">{Net.WebUtility.HtmlEncode(Thread.Content)}</a></div>")
                Next
                WriteHtml(C, Html.Append("</body></html>").ToString())
                Return Nothing
            End Function, Raw:=True)
        Map("GET", "/web/threads/([^/]+)",
            Function(C)
                Dim Thread = _Threads.FirstOrDefault(Function(T) T.Id = C.Arg(1))
                If Thread Is Nothing Then Throw New ApiError("NOT_FOUND", "no such page", 404)
                WriteHtml(C, $"<html><head><title>{Net.WebUtility.HtmlEncode(Thread.Title)}</title><script>var x = 1;</script></head><body><h1>{Net.WebUtility.HtmlEncode(Thread.Title)}</h1><p>{Net.WebUtility.HtmlEncode(Thread.Content)}</p></body></html>")
                Return Nothing
            End Function, Raw:=True)
    End Sub

End Class
