Imports Xunit

''' <summary>
''' Tests ModPCLXAiWorkshop. Plans are generated offline when no model is given and parsed from
''' model text. Tasks are built from a plan and run with a status callback and a cancellation token.
''' The workshop state is saved and loaded back.
''' </summary>
Public Class WorkshopTests
    Inherits TestBase

    <Fact>
    Public Sub GeneratePlans_OfflineWithoutModel()
        Dim UsedOffline As Boolean
        ' An empty second argument makes generation fall back to the offline plans and report that
        ' through the ByRef UsedOffline.
        Dim Plans = ModPCLXAiWorkshop.WorkshopGeneratePlans("一把会发光的剑", "", UsedOffline)
        Assert.True(UsedOffline)
        Assert.Equal(3, Plans.Count)
        Assert.All(Plans, Sub(P) Assert.Equal("offline", P.Source))
        ' A requirement of only spaces is rejected with VALIDATION.
        Dim Ex = Assert.Throws(Of ModPCLX.PCLXException)(Function() ModPCLXAiWorkshop.WorkshopGeneratePlans("  ", "", UsedOffline))
        Assert.Equal("VALIDATION", Ex.Code)
    End Sub

    <Fact>
    Public Sub ParsePlans_FenceAndPadding()
        ' The markdown fence is stripped, "name" is accepted as the title and the blank step is
        ' dropped. The second entry has no name or title, so it is discarded, leaving one plan.
        Dim Plans = ModPCLXAiWorkshop.WorkshopParsePlans("```json" & vbLf & "[{""name"":""甲"",""estimatedCredits"":300,""steps"":[""a"","" ""]},{""summary"":""无标题""}]" & vbLf & "```", Nothing)
        Assert.Equal("甲", Plans.Single().Title)
        Assert.Equal({"a"}, Plans(0).Steps.ToArray())
        ' Text without JSON yields an empty list rather than an exception.
        Assert.Empty(ModPCLXAiWorkshop.WorkshopParsePlans("没有 JSON", Nothing))
    End Sub

    <Fact>
    Public Sub RunTasks_WritesOutputAndSavesState()
        Dim Plan = ModPCLXAiWorkshop.WorkshopOfflinePlans("矿石")(0)
        Plan.Steps = New List(Of String) From {"分析", "打包"}
        ' One task is built per step, so two steps give two tasks.
        Dim Tasks = ModPCLXAiWorkshop.WorkshopBuildTasks(Plan)
        Assert.Equal(2, Tasks.Count)
        Dim Seen As New List(Of String)
        Dim Jar = ModPCLXAiWorkshop.WorkshopRunTasks(Plan, Tasks, Sub(T) Seen.Add(T.Status))
        ' The callback fires twice per task, "running" and then "done", in task order.
        Assert.Equal({"running", "done", "running", "done"}, Seen.ToArray())
        Assert.Contains("[done] 打包", IO.File.ReadAllText(Jar))

        ModPCLXAiWorkshop.WorkshopSaveState(New PCLXWorkshopState With {.Requirement = "矿石", .Plans = {Plan}.ToList(), .SelectedPlanId = Plan.Id, .Tasks = Tasks, .OutputJarPath = Jar})
        Dim Loaded = ModPCLXAiWorkshop.WorkshopLoadState()
        ' SelectedPlan is resolved from SelectedPlanId among the saved plans.
        Assert.Equal(Plan.Id, Loaded.SelectedPlan.Id)
        Assert.Equal(Jar, Loaded.OutputJarPath)
        Assert.Equal("done", Loaded.Tasks(1).Status)
    End Sub

    <Fact>
    Public Sub RunTasks_CancelWritesNoOutput()
        Dim Plan = ModPCLXAiWorkshop.WorkshopOfflinePlans("矿石")(1)
        Dim Tasks = ModPCLXAiWorkshop.WorkshopBuildTasks(Plan)
        Using Cts As New Threading.CancellationTokenSource()
            Cts.Cancel()
            ' With a token that is already cancelled, the run returns an empty path. The first
            ' task is marked canceled and the later ones stay pending.
            Assert.Equal("", ModPCLXAiWorkshop.WorkshopRunTasks(Plan, Tasks, Nothing, Cts.Token))
        End Using
        Assert.Equal("canceled", Tasks(0).Status)
        Assert.Equal("pending", Tasks(1).Status)
    End Sub

End Class
