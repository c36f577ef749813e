Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the data folders (%APPDATA%) and the selected .minecraft folder at a temp folder and
''' every host at the stand-in server (started here on a free port) before any test runs. Every
''' test class inherits it.
''' </summary>
Public MustInherit Class TestBase

    Public Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "pclx-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly McFolder As String = IO.Path.Combine(Root, ".minecraft") & IO.Path.DirectorySeparatorChar
    Public Shared ReadOnly Server As New Global.PclxServer.StandInServer()

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Directory.CreateDirectory(IO.Path.Combine(Root, "appdata")).FullName)
        IO.Directory.CreateDirectory(IO.Path.Combine(McFolder, "versions", "1.20.1"))
        IO.File.WriteAllText(IO.Path.Combine(McFolder, "versions", "1.20.1", "1.20.1.json"), "{""id"":""1.20.1""}")
        ModMinecraft.McFolderSelected = McFolder
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
        Server.Start(Port)
        Environment.SetEnvironmentVariable("PCLX_API_BASE", Server.BaseUrl)
        Environment.SetEnvironmentVariable("PCLX_AI_BASE", Server.BaseUrl)
        Environment.SetEnvironmentVariable("PCLX_SEARCH_URL", Server.BaseUrl & "/html/?q=")
        Environment.SetEnvironmentVariable("PCLX_VERSION_MANIFEST", Server.BaseUrl & "/mc/version_manifest_v2.json")
        Environment.SetEnvironmentVariable("PCLX_MODRINTH_BASE", Server.BaseUrl)
    End Sub

    ''' <summary>Registers and logs in a new user (100 points) through the program's own call.</summary>
    Protected Shared Function LoginNewUser() As String
        Dim Name = "u" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ModPCLX.Register(Name, "pass1234")
        Return Name
    End Function

    ''' <summary>Waits until a condition made true by a background task holds.</summary>
    Protected Shared Sub WaitFor(Condition As Func(Of Boolean))
        Dim Deadline = Date.Now.AddSeconds(10)
        Do Until Condition() OrElse Date.Now > Deadline
            Threading.Thread.Sleep(50)
        Loop
        Assert.True(Condition())
    End Sub

    ''' <summary>The code of the PCLXException that the call throws.</summary>
    Protected Shared Function ApiCode(Action As Action) As String
        Return Assert.Throws(Of ModPCLX.PCLXException)(Action).Code
    End Function

    ''' <summary>Runs a tool the way the agent does.</summary>
    Protected Shared Function Tool(Name As String, Args As Object) As String
        Return ModPCLXTool.ExecuteTool(Name, Newtonsoft.Json.JsonConvert.SerializeObject(Args))
    End Function

End Class
