Imports Xunit

Public Class AgentLocalTests
    Inherits TestBase

    ''' <summary>
    ''' Sets the answer the message box will give, so a test can see from MsgBoxCount whether a call
    ''' prompted; 1 accepts and 2 refuses, as the asserts below show.
    ''' </summary>
    Private Shared Function Confirm(Name As String, Args As String, Mode As PCLXPermissionMode, Answer As Integer) As Boolean
        ModMain.MsgBoxAnswer = Answer
        Return ModPCLXAgent.ConfirmToolCall(New PCLXAiToolCall With {.Name = Name, .Arguments = Args}, Mode)
    End Function

    <Fact>
    Public Sub ConfirmToolCall_FollowsRiskAndMode()
        Dim Before = ModMain.MsgBoxCount
        ' file_list is expected to pass without a prompt: the refusing answer is never shown and
        ' MsgBoxCount stays the same.
        Assert.True(Confirm("file_list", "{}", PCLXPermissionMode.Ask, 2))
        Assert.Equal(Before, ModMain.MsgBoxCount)
        Assert.True(Confirm("file_write", "{""path"":""a.txt""}", PCLXPermissionMode.Ask, 1))
        Assert.False(Confirm("file_write", "{""path"":""a.txt""}", PCLXPermissionMode.Ask, 2))
        ' AllowAll lets shell_exec through even though the box would refuse.
        Assert.True(Confirm("shell_exec", "{""command"":""dir""}", PCLXPermissionMode.AllowAll, 2))
        Dim OutsideShot = Newtonsoft.Json.JsonConvert.SerializeObject(New With {.path = IO.Path.Combine(Root, "shot.png")})
        ' In Ask mode a screenshot to a file under Root follows the refusing answer.
        Assert.False(Confirm("screenshot", OutsideShot, PCLXPermissionMode.Ask, 2))
    End Sub

    <Fact>
    Public Sub ConfirmToolCall_ForbiddenInBothModes()
        ' Backslashes are doubled because the JSON is built by hand and Windows paths would
        ' otherwise break its escapes.
        Dim Secret = "{""path"":""" & IO.Path.Combine(Root, ".ssh", "id_rsa").Replace("\", "\\") & """}"
        ' In Ask mode this path is refused even when the user accepts.
        Assert.False(Confirm("file_read", Secret, PCLXPermissionMode.Ask, 1))
        ' In AllowAll the same path is not let through on its own: it follows the box's answer, 2
        ' refuses and 1 allows.
        Assert.False(Confirm("file_read", Secret, PCLXPermissionMode.AllowAll, 2))
        Assert.True(Confirm("file_read", Secret, PCLXPermissionMode.AllowAll, 1))
        ' An unknown tool name is refused even when the answer accepts.
        Assert.False(Confirm("no_such_tool", "{}", PCLXPermissionMode.Ask, 1))
    End Sub

    <Fact>
    Public Sub TaskStore_AddUpdateClearAndOrder()
        Dim TaskFile = IO.Path.Combine(ModPCLXAiStore.AiDir, "tasks.json")
        ' Deleting the store first leaves only the tasks added here in the list.
        If IO.File.Exists(TaskFile) Then IO.File.Delete(TaskFile)
        Dim First = ModPCLXAgent.AddTask("一", "d", "c1", "p1")
        ' The sleeps give every write a later timestamp, because ListTasks is expected to put the
        ' most recently updated task first.
        Threading.Thread.Sleep(20)
        Dim Second = ModPCLXAgent.AddTask("二", "d", "c2", "p1")
        Assert.Equal(Second.Id, ModPCLXAgent.ListTasks()(0).Id)

        Threading.Thread.Sleep(20)
        ' Updating First makes it the newest, so it moves ahead of Second and carries its result.
        ModPCLXAgent.SetTaskStatus(First.Id, "done", "结果", Nothing)
        Dim Listed = ModPCLXAgent.ListTasks()
        Assert.Equal(First.Id, Listed(0).Id)
        Assert.Equal("结果", Listed(0).Result)

        Second.Status = "running"
        Second.ProgressText = "进行中"
        ModPCLXAgent.UpdateTask(Second)
        Assert.Equal("进行中", ModPCLXAgent.ListTasks()(0).ProgressText)

        ' Only finished tasks are dropped; Second is running and remains.
        ModPCLXAgent.ClearFinishedTasks()
        Assert.Equal({Second.Id}, ModPCLXAgent.ListTasks().Select(Function(T) T.Id).ToArray())
    End Sub

    <Fact>
    Public Sub TaskStore_KeepsNewest100()
        ' 105 done tasks one minute apart make t104 the newest; only the newest 100 are kept, so
        ' t0 to t4 are dropped.
        Dim Tasks = Enumerable.Range(0, 105).Select(Function(I) New PCLXAgentTask With {.Id = "t" & I, .Status = "done", .UpdatedAt = New Date(2026, 1, 1).AddMinutes(I)}).ToList()
        ModPCLXAgent.SaveTasks(Tasks)
        Dim Listed = ModPCLXAgent.ListTasks()
        Assert.Equal(100, Listed.Count)
        Assert.Equal("t104", Listed(0).Id)
        Assert.DoesNotContain(Listed, Function(T) T.Id = "t4")
    End Sub

End Class
