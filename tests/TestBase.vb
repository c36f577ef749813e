Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the data folders (%APPDATA%) and the selected .minecraft folder at a temp folder
''' before any test runs. Every test class inherits it.
''' </summary>
Public MustInherit Class TestBase

    Public Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "pclx-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly McFolder As String = IO.Path.Combine(Root, ".minecraft") & IO.Path.DirectorySeparatorChar

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(Root, "appdata"))
        IO.Directory.CreateDirectory(IO.Path.Combine(McFolder, "versions", "1.20.1"))
        IO.File.WriteAllText(IO.Path.Combine(McFolder, "versions", "1.20.1", "1.20.1.json"), "{""id"":""1.20.1""}")
        ModMinecraft.McFolderSelected = McFolder
    End Sub

    ''' <summary>Runs a tool the way the agent does.</summary>
    Protected Shared Function Tool(Name As String, Args As Object) As String
        Return ModPCLXTool.ExecuteTool(Name, Newtonsoft.Json.JsonConvert.SerializeObject(Args))
    End Function

End Class
