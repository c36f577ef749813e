' 替身（stand-in）：不是真正的游戏安装器，本文件只下载版本 JSON。
Imports MeloongCore

''' <summary>
''' 游戏安装器的简易替身：只在后台下载版本 JSON，使新实例之后能被加载。
''' </summary>
Public Module ModDownloadLib

    Public Class McInstallRequest
        ''' <summary>
        ''' McInstallStart reads only NewInstanceName, InstanceFolder and MinecraftJson from the
        ''' request.
        ''' </summary>
        Public Property NewInstanceName As String
        Public Property InstanceFolder As String
        Public Property Components As PCLCS.McComponents
        ''' <summary>版本 JSON 的下载地址。</summary>
        Public Property MinecraftJson As String
    End Class

    ''' <summary>在后台开始安装，返回 True。</summary>
    Public Function McInstallStart(Request As McInstallRequest) As Boolean
        ' The function returns True at once. Success or failure shows up only in the log, because
        ' errors are caught inside the task.
        Task.Run(Sub()
                     Try
                         Dim Json = ModPCLXTool.HttpGetText(Request.MinecraftJson, Integer.MaxValue)
                         IO.Directory.CreateDirectory(Request.InstanceFolder)
                         ' The file is named <Name>.json. That is the path McInstance.Load looks
                         ' for when InstanceFolder is versions\<Name>.
                         IO.File.WriteAllText(IO.Path.Combine(Request.InstanceFolder, Request.NewInstanceName & ".json"), Json)
                         Logger.Info("Minecraft 版本安装完成：" & Request.NewInstanceName)
                     Catch ex As Exception
                         Logger.Warn(ex, "Minecraft 版本安装失败：" & Request.NewInstanceName, LogBehavior.ToastIfDebug)
                     End Try
                 End Sub)
        Return True
    End Function

End Module
