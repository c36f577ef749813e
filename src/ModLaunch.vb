' 替身（stand-in）：Minecraft 本体无法在这里运行，本文件只校验实例并记录启动。
Imports MeloongCore

''' <summary>
''' 启动游戏的简易替身：Minecraft 本体无法在这里运行，只校验实例并记录启动。
''' </summary>
Public Module ModLaunch

    Public Class McLaunchOptions
        ''' <summary>要启动的实例；为 Nothing 时使用当前选中的实例。</summary>
        Public Property Instance As ModMinecraft.McInstance
    End Class

    ''' <summary>开始启动；没有可用实例或实例加载失败时返回 False。</summary>
    Public Function McLaunchStart(Options As McLaunchOptions) As Boolean
        ' An explicit Instance takes priority. Otherwise McInstanceSelected scans the versions
        ' folder and returns only an instance that already loaded.
        Dim Instance = If(Options.Instance, McInstanceSelected)
        If Instance Is Nothing Then Return False
        ' Loading again refreshes State from the JSON file on disk before the Error check.
        Instance.Load()
        If Instance.State = McInstanceState.Error Then Return False
        Logger.Info("开始启动 Minecraft 实例：" & Instance.Name)
        Return True
    End Function

End Module
