Imports Xunit

''' <summary>
''' Runs the file, log, crash report and launch tools through ModPCLXTool.ExecuteTool, the same path
''' the agent takes. It also tests the forbidden-path check and BuildMirrorUrls directly. Relative
''' paths and instance names resolve against McFolder and its versions folder, where TestBase
''' creates 1.20.1. Each result is a string checked by prefix or content.
''' </summary>
Public Class ToolTests
    Inherits TestBase

    <Fact>
    Public Sub FileTools_WriteReadListDelete()
        Assert.StartsWith("已写入", Tool("file_write", New With {.path = "notes/a.txt", .content = "你好 PCL"}))
        Assert.Contains("你好 PCL", Tool("file_read", New With {.path = "notes/a.txt"}))
        Assert.Contains("[文件] a.txt", Tool("file_list", New With {.path = "notes"}))
        Assert.StartsWith("已删除文件", Tool("file_delete", New With {.path = "notes/a.txt"}))
        Assert.StartsWith("错误：文件不存在", Tool("file_read", New With {.path = "notes/a.txt"}))
    End Sub

    <Fact>
    Public Sub FileTools_RefuseForbiddenPaths()
        ' The key sits under the temporary Root, not a home folder, so the refusal must come from
        ' the shape of the path itself.
        Dim Key = IO.Path.Combine(Root, ".ssh", "id_rsa")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Key))
        IO.File.WriteAllText(Key, "secret")
        Assert.Contains("受保护", Tool("file_read", New With {.path = Key}))
        Assert.Contains("受保护", Tool("file_delete", New With {.path = Key}))
        ' The refused delete must leave the file in place.
        Assert.True(IO.File.Exists(Key))
        ' An empty reason means the path is allowed; ordinary files in the game folder must pass.
        Assert.Equal("", ModPCLXTool.GetForbiddenReason(IO.Path.Combine(McFolder, "options.txt")))
    End Sub

    <Fact>
    Public Sub FileDelete_KeepsNonEmptyFolder()
        IO.Directory.CreateDirectory(IO.Path.Combine(McFolder, "keep", "inner"))
        ' A folder counts as non-empty even when it holds only an empty subfolder.
        Assert.StartsWith("错误：目录非空", Tool("file_delete", New With {.path = "keep"}))
    End Sub

    <Fact>
    Public Sub McLogRead_ReturnsTailOfLatestLog()
        Dim Logs = IO.Path.Combine(McFolder, "versions", "1.20.1", "logs")
        IO.Directory.CreateDirectory(Logs)
        IO.File.WriteAllLines(IO.Path.Combine(Logs, "latest.log"), {"line1", "line2", "line3"})
        ' Asking for 2 of the 3 lines must return the last two, line2 and line3, and drop line1.
        Dim Result = Tool("mc_log_read", New With {.instance = "1.20.1", .lines = 2})
        Assert.Contains("line3", Result)
        Assert.DoesNotContain("line1", Result)
    End Sub

    <Fact>
    Public Sub CrashReportScan_ReadsReports()
        Dim Dir = IO.Path.Combine(McFolder, "versions", "1.20.1", "crash-reports")
        IO.Directory.CreateDirectory(Dir)
        IO.File.WriteAllText(IO.Path.Combine(Dir, "crash-1.txt"), "java.lang.NullPointerException")
        Assert.Contains("NullPointerException", Tool("crash_report_scan", New With {.instance = "1.20.1"}))
    End Sub

    <Fact>
    Public Sub LaunchGame_GivenSelectedAndMissingInstance()
        Assert.StartsWith("已开始启动", Tool("launch_game", New With {.instance = "1.20.1"}))
        ' An empty instance name still starts a launch, using whatever instance is available.
        Assert.StartsWith("已开始启动", Tool("launch_game", New With {.instance = ""}))
        Dim Missing = Tool("launch_game", New With {.instance = "9.9.9"})
        ' A named instance that does not exist fails at launch time with its name in the message.
        Assert.StartsWith("错误：启动失败：无法启动 9.9.9", Missing)
    End Sub

    <Fact>
    Public Sub LaunchGame_FailsWithoutAnyInstance()
        Dim Saved = ModMinecraft.McFolderSelected
        Try
            ModMinecraft.McFolderSelected = IO.Path.Combine(Root, "empty") & IO.Path.DirectorySeparatorChar
            ' Pointing the selection at a folder with no instances gives a different error than a
            ' missing named instance. The Finally restores McFolderSelected because every test
            ' shares it.
            Assert.StartsWith("错误：启动未开始", Tool("launch_game", New With {.instance = ""}))
        Finally
            ModMinecraft.McFolderSelected = Saved
        End Try
    End Sub

    <Fact>
    Public Sub UnknownToolAndBadArguments_AreErrors()
        Assert.StartsWith("错误：未知工具", ModPCLXTool.ExecuteTool("no_such_tool", "{}"))
        ' Malformed argument JSON is reported before the tool runs.
        Assert.StartsWith("错误：工具参数不是合法 JSON", ModPCLXTool.ExecuteTool("file_list", "{oops"))
    End Sub

    <Fact>
    Public Sub BuildMirrorUrls_ProxiesFirstOriginalLast()
        Dim Urls = ModPCLX.BuildMirrorUrls("https://github.com/a/b.exe")
        ' One GitHub URL yields four candidates, with a proxy first and the original last, while
        ' empty input yields none.
        Assert.Equal(4, Urls.Count)
        Assert.Equal("https://gh-proxy.com/https://github.com/a/b.exe", Urls(0))
        Assert.Equal("https://github.com/a/b.exe", Urls(3))
        Assert.Empty(ModPCLX.BuildMirrorUrls(""))
    End Sub

End Class
