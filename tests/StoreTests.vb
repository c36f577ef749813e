Imports Xunit

''' <summary>
''' Round-trips AI conversations and settings through ModPCLXAiStore. Its files live under the
''' temporary appdata folder that TestBase sets as XDG_CONFIG_HOME. The settings test reads
''' settings.json directly to prove the values reached disk.
''' </summary>
Public Class StoreTests
    Inherits TestBase

    <Fact>
    Public Sub Conversations_SaveListLoadDelete()
        Dim Conv = ModPCLXAiStore.NewConversation("standin-chat", "测试对话")
        Conv.Messages.Add(New PCLXAiMessage With {.Role = "user", .Content = "你好"})
        ModPCLXAiStore.SaveConversation(Conv)
        Assert.Contains(ModPCLXAiStore.ListConversations(), Function(C) C.Id = Conv.Id)
        Dim Loaded = ModPCLXAiStore.LoadConversation(Conv.Id)
        Assert.Equal("你好", Loaded.Messages.Single().Content)
        ' ToolCalls must be non-null after loading, even though the saved message never set it.
        Assert.NotNull(Loaded.Messages(0).ToolCalls)
        ModPCLXAiStore.DeleteConversation(Conv.Id)
        ' LoadConversation returns Nothing for a deleted id instead of throwing.
        Assert.Null(ModPCLXAiStore.LoadConversation(Conv.Id))
    End Sub

    <Fact>
    Public Sub Settings_SavedToFile()
        Dim Settings = ModPCLXAiStore.GetSettings()
        Settings.PermissionMode = "allow_all"
        Settings.LastModel = "standin-chat"
        ModPCLXAiStore.SaveSettings(Settings)
        Dim Json = IO.File.ReadAllText(IO.Path.Combine(ModPCLXAiStore.AiDir, "settings.json"))
        Dim Saved = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PCLXAiSettings)(Json)
        Assert.Equal("allow_all", Saved.PermissionMode)
        Assert.Equal("standin-chat", Saved.LastModel)
        ' Writing "ask" back keeps the shared settings file from staying at allow_all for other
        ' tests using the same folder.
        Settings.PermissionMode = "ask"
        ModPCLXAiStore.SaveSettings(Settings)
    End Sub

End Class
