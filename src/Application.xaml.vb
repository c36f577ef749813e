Imports MeloongCore

Class Application

    ''' <summary>
    ''' 启动：选定 .minecraft 文件夹，后台恢复账户并检查更新。
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' The .minecraft folder beside the executable wins. The one under the roaming application
        ' data folder is used only when the beside folder is missing and the roaming one exists.
        Dim Beside = IO.Path.Combine(IO.Path.GetDirectoryName(PathExe), ".minecraft")
        Dim Roaming = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".minecraft")
        ' The trailing separator matches the McFolderSelected contract of ending with a path
        ' separator.
        ModMinecraft.McFolderSelected = If(Not IO.Directory.Exists(Beside) AndAlso IO.Directory.Exists(Roaming), Roaming, Beside) & IO.Path.DirectorySeparatorChar
        ' Both tasks run on the thread pool, so startup does not wait for account loading or the
        ' update check.
        Task.Run(Sub() ModPCLX.LoadAccount())
        Task.Run(Sub() ModPCLXUpdate.CheckAtStartup())
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ModPCLXUpdate.ApplyPendingUpdate()
    End Sub

End Class
