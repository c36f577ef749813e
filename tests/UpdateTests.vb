Imports Xunit

''' <summary>
''' Drives ModPCLXUpdate.CheckAtStartup against the local server. The tests check the pending update
''' path and version, the order in which mirrors were tried, the hint shown, and the rejection of a
''' file whose hash does not match. PendingUpdatePath is shared static state, so each test clears it
''' first.
''' </summary>
Public Class UpdateTests
    Inherits TestBase

    <Fact>
    Public Sub CheckAtStartup_DownloadsFromMirrorsInOrderAndVerifies()
        ModPCLXUpdate.PendingUpdatePath = ""
        Server.DownloadLog.Clear()
        ModPCLXUpdate.CheckAtStartup()
        Assert.Equal("0.1.5", ModPCLXUpdate.PendingUpdateVersion)
        Assert.Equal("MZ stand-in launcher build 0.1.5", IO.File.ReadAllText(ModPCLXUpdate.PendingUpdatePath))
        ' The first mirror answers 404, so the download moves on to the next one, and the log
        ' records both attempts in that order.
        Assert.Equal({"/mirror404/PCL-X-0.1.5.exe", "/mirror/PCL-X-0.1.5.exe"}, Server.DownloadLog.ToArray())
        Assert.Contains("PCL-X 新版本 0.1.5 已下载完成，退出启动器后自动更新。", ModMain.Hints)
    End Sub

    <Fact>
    Public Sub CheckAtStartup_DropsFileWithWrongHash()
        ModPCLXUpdate.PendingUpdatePath = ""
        ' A hash that does not match the served file must make the check discard the download. The
        ' Finally puts back the empty value for the other test.
        Server.UpdateSha256 = New String("0"c, 64)
        Try
            ModPCLXUpdate.CheckAtStartup()
        Finally
            Server.UpdateSha256 = ""
        End Try
        Assert.Equal("", ModPCLXUpdate.PendingUpdatePath)
        ' The rejected file must also be removed from the temp folder.
        Assert.False(IO.File.Exists(IO.Path.Combine(IO.Path.GetTempPath(), "PCL-X-update-0.1.5.exe")))
    End Sub

End Class
