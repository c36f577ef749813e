Imports Xunit

Public Class AiTests
    Inherits TestBase

    ''' <summary>
    ''' Seeds a conversation with one user message and runs the agent on it; the tuple also returns
    ''' the conversation so tests can inspect the messages the run added.
    ''' </summary>
    Private Shared Function RunAgent(Text As String, Optional MaxRounds As Integer = 12, Optional Deltas As List(Of String) = Nothing) As Tuple(Of PCLXAiConversation, PCLXAgentResult)
        Dim Conversation = ModPCLXAiStore.NewConversation("standin-chat", Text)
        Conversation.Messages.Add(New PCLXAiMessage With {.Role = "user", .Content = Text})
        ' Deltas?.Add does nothing when no list is passed, so only tests that supply a list
        ' collect the streamed pieces.
        Dim Callbacks As New PCLXAgentCallbacks With {.OnDelta = Sub(D) Deltas?.Add(D)}
        Dim Result = ModPCLXAgent.Run(Conversation, New PCLXAgentOptions With {.Model = "standin-chat", .MaxRounds = MaxRounds}, Callbacks)
        Return Tuple.Create(Conversation, Result)
    End Function

    <Fact>
    Public Sub GetModels_ListsTheChatModelWithTools()
        Dim Models = ModPCLXAi.GetModels(True)
        Dim Chat = Models.Single(Function(M) M.Id = "standin-chat")
        ' The chat model must report chat and tools support, while the image model must not report
        ' chat.
        Assert.True(Chat.SupportsChat AndAlso Chat.Supports("tools"))
        Assert.False(Models.Single(Function(M) M.Id = "standin-image").SupportsChat)
    End Sub

    <Fact>
    Public Sub Chat_StreamsChargesAndSyncs()
        LoginNewUser()
        Dim Deltas As New List(Of String)
        Dim Run = RunAgent("你好，介绍一下你自己", Deltas:=Deltas)
        ' The chat model is expected to echo the prompt, which lets the test check the content by
        ' substring.
        Assert.Contains("你好，介绍一下你自己", Run.Item2.Content)
        Assert.True(Deltas.Count > 1)
        ' Joining every delta must give the final content exactly, so no piece is lost or
        ' repeated, and more than one delta proves the reply was streamed.
        Assert.Equal(String.Concat(Deltas), Run.Item2.Content)
        Assert.True(Run.Item2.Credits >= 1)
        ' A new account starts at 100 points, so the balance must be 100 minus the credits
        ' charged, e.g. 100 - 1 = 99.
        Assert.Equal(100 - Run.Item2.Credits, Run.Item2.Balance)
        ' The cloud copy is awaited by polling until it holds the user and assistant messages and
        ' its source is chat.
        WaitFor(Function() If(Server.CloudConversation(Run.Item1.Id)?("messages")?.Count(), 0) = 2)
        WaitFor(Function() Server.CloudConversation(Run.Item1.Id).Value(Of String)("source") = "chat")
        Assert.Contains(ModPCLXAi.TryGetCloudConversations(), Function(C) C.Value(Of String)("id") = Run.Item1.Id)

        Dim Canceler As New Threading.CancellationTokenSource()
        ' With StallStreamMs at 3000 and a cancel 300 ms after the first delta, the run is
        ' expected to end canceled instead of completing.
        Server.StallStreamMs = 3000
        Dim Stopped = ModPCLXAgent.Run(Run.Item1, New PCLXAgentOptions With {.Model = "standin-chat", .CancellationToken = Canceler.Token},
                                       New PCLXAgentCallbacks With {.OnDelta = Sub(D) Canceler.CancelAfter(300)})
        Assert.True(Stopped.IsCanceled)

        ' The Finally resets WholeReplies so the other tests on this server are not affected; the
        ' run must still return the whole content.
        Server.WholeReplies = True
        Try
            Assert.Contains("整段回答", RunAgent("整段回答").Item2.Content)
        Finally
            Server.WholeReplies = False
        End Try
    End Sub

    <Fact>
    Public Sub Agent_ToolRoundTrip()
        LoginNewUser()
        ' A tool name followed by JSON arguments is expected to make the model call that tool,
        ' giving one call, two rounds and the roles user, assistant, tool, assistant.
        Dim Run = RunAgent("file_list {""path"":""versions""}")
        Assert.Equal("file_list", Run.Item2.ToolCalls.Single().Name)
        Assert.Equal("done", Run.Item2.ToolCalls(0).Status)
        Assert.Equal(2, Run.Item2.Rounds)
        Assert.Contains("[目录] 1.20.1", Run.Item2.Content)
        Assert.Equal({"user", "assistant", "tool", "assistant"}, Run.Item1.Messages.Select(Function(M) M.Role).ToArray())
    End Sub

    <Fact>
    Public Sub Agent_RefusedToolCallFedBackToTheModel()
        LoginNewUser()
        Dim Target = IO.Path.Combine(Root, "keep.txt")
        IO.File.WriteAllText(Target, "留下")
        ' Answer 2 refuses the file_delete prompt, so the file must survive, the call is marked
        ' denied and the refusal text sent back to the model turns up in its answer.
        ModMain.MsgBoxAnswer = 2
        Dim Run = RunAgent("file_delete " & Newtonsoft.Json.JsonConvert.SerializeObject(New With {.path = Target}))
        Assert.True(IO.File.Exists(Target))
        Assert.Equal("denied", Run.Item2.ToolCalls.Single().Status)
        Assert.Contains("用户拒绝执行该工具调用", Run.Item2.Content)
    End Sub

    <Fact>
    Public Sub Agent_StopsAtRoundLimit()
        LoginNewUser()
        ' With MaxRounds 1 the run is expected to return rather than throw, with Rounds 2 and the
        ' round-limit text in ErrorMessage.
        Dim Run = RunAgent("file_list {""path"":"".""}", MaxRounds:=1)
        Assert.Contains("最大工具轮数", Run.Item2.ErrorMessage)
        Assert.Equal(2, Run.Item2.Rounds)
    End Sub

    <Fact>
    Public Sub Agent_RetriesOnceAfterServerError()
        LoginNewUser()
        ' One failed chat is retried and succeeds; two failures exceed the single retry and
        ' surface as HTTP_503, and FailNextChats is reset so later tests are unaffected.
        Server.FailNextChats = 1
        Assert.Contains("重试", RunAgent("重试一次").Item2.Content)
        Server.FailNextChats = 2
        Assert.Equal("HTTP_503", ApiCode(Sub() RunAgent("再试一次")))
        Server.FailNextChats = 0
    End Sub

    <Fact>
    Public Sub Agent_RefusedWithoutLoginOrModel()
        ModPCLX.Logout()
        Assert.Equal("UNAUTHORIZED", ApiCode(Sub() RunAgent("你好")))
        LoginNewUser()
        ' Even when logged in an unknown model is refused with MODEL_NOT_FOUND, and the run is
        ' expected to fail before it needs callbacks, so Nothing is passed.
        Assert.Equal("MODEL_NOT_FOUND", ApiCode(Sub() ModPCLXAgent.Run(New PCLXAiConversation With {.Id = "x"}, New PCLXAgentOptions With {.Model = "no-model"}, Nothing)))
    End Sub

    <Fact>
    Public Sub SubAgent_RecordsTaskAndParentNote()
        LoginNewUser()
        Dim Parent = ModPCLXAiStore.NewConversation("standin-chat")
        Dim Result = ModPCLXAgent.CreateSubAgent(Parent, "整理模组", "列出需要的模组", New PCLXAgentOptions With {.Model = "standin-chat"}, Nothing)
        ' The sub-agent must record a task under its sub-conversation id, finish it as done with
        ' the instruction in its result, and post a note in the parent.
        Dim Task = ModPCLXAgent.ListTasks().First(Function(T) T.ConversationId = Result.SubConversationId)
        Assert.Equal("done", Task.Status)
        Assert.Contains("列出需要的模组", Task.Result)
        Assert.StartsWith("【子对话「整理模组」完成】", Parent.Messages.Last().Content)
        WaitFor(Function() Server.CloudConversation(Result.SubConversationId)?.Value(Of String)("source") = "subagent")
        ' An empty title together with a blank instruction is rejected with VALIDATION.
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLXAgent.CreateSubAgent(Parent, "", " ", Nothing, Nothing)))
    End Sub

    <Fact>
    Public Sub Workshop_PlansFromTheModel()
        LoginNewUser()
        ' UsedOffline starts True so the assertion proves WorkshopGeneratePlans set it False and
        ' the plans came from the model.
        Dim UsedOffline As Boolean = True
        Dim Plans = ModPCLXAiWorkshop.WorkshopGeneratePlans("会发光的剑", "standin-chat", UsedOffline)
        Assert.False(UsedOffline)
        Assert.Equal(3, Plans.Count)
        Assert.All(Plans, Sub(P) Assert.Equal("ai", P.Source))
        Assert.Equal("轻量方案：会发光的剑", Plans(0).Title)
        Assert.Equal(700, Plans(2).EstimatedCredits)
    End Sub

    <Fact>
    Public Sub ServiceCalls_ChatImagesVideosTasksPricing()
        LoginNewUser()
        Dim Messages As New Newtonsoft.Json.Linq.JArray(New Newtonsoft.Json.Linq.JObject From {{"role", "user"}, {"content", "一句话"}})
        Assert.Contains("一句话", ModPCLX.AiChat("standin-chat", Messages).Value(Of String)("content"))
        Assert.Equal("standin-chat", ModPCLX.GetAiModels()(0).Value(Of String)("id"))
        Assert.Equal(90, ModPCLX.GetPricing().Value(Of Integer)("creditsPerYuan"))
        Dim Image = ModPCLX.AiGenerateImage("一只猫", "1:1", 2)
        ' Asking for 2 images must give a task with 2 results.
        Assert.Equal(2, ModPCLX.GetAiTask(Image.Value(Of String)("id"))("results").Count())
        Dim Left = ModPCLX.Points
        ' Left \ 10 is used as the second argument, and the points left must be Left Mod 10, which
        ' means 10 points each; e.g. 105 points buy 10 and leave 5, too few for another image.
        ModPCLX.AiGenerateVideo("日落", Left \ 10)
        ModPCLX.RefreshUser()
        Assert.Equal(Left Mod 10, ModPCLX.Points)
        Assert.Equal("INSUFFICIENT_POINTS", ApiCode(Sub() ModPCLX.AiGenerateImage("再来一张")))
        Assert.Equal("NOT_FOUND", ApiCode(Sub() ModPCLX.GetAiTask("task_999")))
        ' A direct read of /api/me must agree with the balance after RefreshUser.
        Assert.Equal(Left Mod 10, ModPCLX.PclxApiAsync("/api/me").Result.Value(Of Integer)("points"))
    End Sub

End Class
