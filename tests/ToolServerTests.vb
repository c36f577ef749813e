Imports Xunit

''' <summary>
''' Runs the network-facing agent tools through TestBase.Tool against the local server: plain
''' downloads, web search and fetch, vanilla version install and mod install. Every tool returns
''' text. Success starts with a fixed phrase and failure with "错误：", and the assertions match these
''' prefixes. Search and fetch go through the backend when a user is logged in and straight to the
''' URL otherwise, so the tests switch between the two with LoginNewUser and ModPCLX.Logout.
''' </summary>
Public Class ToolServerTests
    Inherits TestBase

    <Fact>
    Public Sub DownloadUrl_SavesIntoFolder()
        ' A relative path ending in "/" names a folder under McFolder, and the saved file keeps
        ' its name from the URL.
        Dim Result = Tool("download_url", New With {.url = Server.BaseUrl & "/files/hello.txt", .path = "downloads/"})
        Assert.StartsWith("已下载", Result)
        Assert.Equal("Hello from the PCL-X stand-in server.", IO.File.ReadAllText(IO.Path.Combine(McFolder, "downloads", "hello.txt")))
        ' A missing remote file becomes an error string, not an exception.
        Assert.StartsWith("错误：", Tool("download_url", New With {.url = Server.BaseUrl & "/files/missing.bin"}))
    End Sub

    <Fact>
    Public Sub WebSearch_BackendWhenLoggedInElseDirect()
        LoginNewUser()
        Dim Backend = Tool("web_search", New With {.query = "Fabric"})
        Assert.StartsWith("（后端搜索）", Backend)
        Assert.Contains(Server.BaseUrl & "/web/threads/t2", Backend)
        ModPCLX.Logout()
        Dim Direct = Tool("web_search", New With {.query = "Fabric"})
        Assert.StartsWith("（直连搜索）", Direct)
        ' Direct results keep the search query string on each link and end each result with a line
        ' break, which is why Environment.NewLine is part of the expected text.
        Assert.Contains(Server.BaseUrl & "/web/threads/t2?from=search&q=Fabric" & Environment.NewLine, Direct)
        ' A query with no matches is reported as an error rather than an empty result.
        Assert.StartsWith("错误：", Tool("web_search", New With {.query = "没有这种内容"}))
    End Sub

    <Fact>
    Public Sub WebFetch_BackendWhenLoggedInElseDirect()
        Dim Url = Server.BaseUrl & "/web/threads/t3"
        ModPCLX.Logout()
        Dim Direct = Tool("web_fetch", New With {.url = Url})
        Assert.StartsWith("网页（直连）：", Direct)
        Assert.Contains("NoClassDefFoundError", Direct)
        ' The returned page text must keep the error name but leave out "var x".
        Assert.DoesNotContain("var x", Direct)
        LoginNewUser()
        Assert.StartsWith("网页：", Tool("web_fetch", New With {.url = Url}))
        ' Only web URLs are fetched, so an ftp address is an error.
        Assert.StartsWith("错误：", Tool("web_fetch", New With {.url = "ftp://127.0.0.1/x"}))
    End Sub

    <Fact>
    Public Sub InstallVersion_FromManifestThenLoads()
        Assert.StartsWith("已开始安装原版 Minecraft 1.21", Tool("install_version", New With {.version = "1.21"}))
        ' The tool names the folder with a trailing "\", a separator on Windows only.
        Dim Json = IO.Path.Combine(IO.Path.Combine(McFolder, "versions", "1.21") & "\", "1.21.json")
        ' The install continues in the background after the tool returns, so WaitFor polls for the
        ' version json for up to ten seconds.
        WaitFor(Function() IO.File.Exists(Json))
        Assert.Equal("1.21", Newtonsoft.Json.Linq.JObject.Parse(IO.File.ReadAllText(Json)).Value(Of String)("id"))
        Assert.StartsWith("错误：Minecraft 版本清单中找不到版本 9.9", Tool("install_version", New With {.version = "9.9"}))
    End Sub

    <Fact>
    Public Sub InstallMod_OnlyZipFiles()
        Assert.StartsWith("已安装", Tool("install_mod", New With {.url = Server.BaseUrl & "/files/mods/standin-mod-1.0.jar", .instance = "1.20.1"}))
        Dim Jar = IO.Path.Combine(McFolder, "versions", "1.20.1", "mods", "standin-mod-1.0.jar")
        Using Archive = IO.Compression.ZipFile.OpenRead(Jar)
            Assert.Equal("fabric.mod.json", Archive.Entries.Single().Name)
        End Using
        Assert.StartsWith("错误：下载到的内容不是有效的 jar/zip 文件", Tool("install_mod", New With {.url = Server.BaseUrl & "/files/mods/not-a-jar.jar", .instance = "1.20.1"}))
        ' Content that fails the zip check must not be left behind in the mods folder.
        Assert.False(IO.File.Exists(IO.Path.Combine(McFolder, "versions", "1.20.1", "mods", "not-a-jar.jar")))
    End Sub

End Class
