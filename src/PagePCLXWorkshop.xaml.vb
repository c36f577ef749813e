' Turns a free-text mod description into AI plans, and a chosen plan into a task run that yields a
' jar path. Only the button handlers start work, in the order generate, select, run. Generation
' and task runs go to background threads and report back through RunInUi. The _Busy flag keeps a
' second operation from starting while one is running. All progress lives in one
' PCLXWorkshopState. It is saved through ModPCLXAiWorkshop after plans arrive, after a plan is
' picked, after a jar is produced and after clearing, and it is restored the first time the page
' loads.
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
''' <summary>
''' PCL-X 工坊页（模组工坊）：用 AI 生成模组方案，选择方案后执行任务队列并产出 jar。
''' </summary>
Public Class PagePCLXWorkshop

    ''' <summary>
    ''' Current session. ApplyPlans and BtnClear replace it whole, SelectPlan and a finished run
    ''' change it in place, and after the first Loaded it is never Nothing.
    ''' </summary>
    Private _State As PCLXWorkshopState = Nothing
    ''' <summary>
    ''' Created fresh for each task run and reset to Nothing when that run reports back. Only the
    ''' unload handler and the cancel button signal it.
    ''' </summary>
    Private _Cts As CancellationTokenSource = Nothing
    ''' <summary>
    ''' Set on the UI thread before background work starts and cleared only inside the RunInUi
    ''' callback. Every button handler checks it first.
    ''' </summary>
    Private _Busy As Boolean = False
    ''' <summary>
    ''' WPF can raise Loaded again whenever the page re-enters the visual tree. This flag makes
    ''' state restore and combo setup happen once only.
    ''' </summary>
    Private _LoadedOnce As Boolean = False
    ' 模型下拉框选项对应的模型 Id（第 1 项为“跟随 AI 助手设置”，对应空字符串）。
    Private _ModelIds As New List(Of String) From {""}

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If _LoadedOnce Then Exit Sub
        _LoadedOnce = True
        ' 恢复已有状态。
        Try
            ' A load that throws is treated the same as having no saved session.
            _State = ModPCLXAiWorkshop.WorkshopLoadState()
        Catch
            _State = Nothing
        End Try
        ' Combos must have their items before RestoreQuickOptions can select anything in them.
        InitQuickOptions()
        If _State Is Nothing Then
            _State = New PCLXWorkshopState
            ' With a fresh state every saved value is empty, so this just leaves each combo on its
            ' first item.
            RestoreQuickOptions()
            Exit Sub
        End If
        ' The model list may still be loading at this point, so a saved model may not be found
        ' yet. InitQuickOptions calls this again once the real list is in.
        RestoreQuickOptions()
        ' _State.Requirement holds the user's own text; the loader and version go back to their
        ' combos, and the 【目标环境】 line is added again on the next generate.
        TextRequirement.Text = If(_State.Requirement, "")
        ' Each card is shown only if the saved session reached that stage.
        If _State.Plans IsNot Nothing AndAlso _State.Plans.Count > 0 Then
            CardPlans.Visibility = Visibility.Visible
            RenderPlans()
        End If
        If _State.Tasks IsNot Nothing AndAlso _State.Tasks.Count > 0 Then
            CardTasks.Visibility = Visibility.Visible
            RenderTaskList()
            LabTaskSummary.Text = BuildTaskSummary()
        End If
        If Not String.IsNullOrEmpty(_State.OutputJarPath) Then
            ShowOutput(_State.OutputJarPath)
        End If
        SetStatus("就绪。")
    End Sub

    Private Sub Page_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' 退出页面时顺便取消任何在执行任务。
        Try
            ' The run's own continuation still clears _Busy once the executor returns. Any
            ' exception from Cancel is ignored.
            If _Cts IsNot Nothing Then _Cts.Cancel()
        Catch
        End Try
    End Sub

#Region "生成方案"

    Private Sub BtnGenerate_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnGenerate.Click
        If _Busy Then Exit Sub
        ' The trimmed text is what gets stored, without the environment prefix added below.
        Dim requirement As String = TextRequirement.Text.Trim()
        If requirement = "" Then
            Hint("请先描述你想要的模组。", ModMain.HintType.Red, True)
            Exit Sub
        End If
        ' 快捷选项（加载器 / 版本 / 模型）合并进 AI 提示词（仅当用户指定时）。
        Dim loaderChoice As String = GetComboChoice(ComboLoader)
        Dim versionChoice As String = GetComboChoice(ComboVersion)
        Dim modelIdChoice As String = GetSelectedModelId()
        Dim fullRequirement As String = BuildFullRequirement(requirement, loaderChoice, versionChoice)
        _Busy = True
        UpdateBusyState()
        SetStatus("正在生成方案…（如果服务器不可用会自动回退到离线示例方案）")
        HideInfo()
        Task.Run(
            Sub()
                Dim plans As List(Of PCLXWorkshopPlan) = Nothing
                Dim usedOffline As Boolean = False
                Dim errMsg As String = Nothing
                Try
                    ' Model lookup runs off the UI thread as well. An empty model id is passed
                    ' through when no model can be found.
                    Dim model = GetPreferredModel(modelIdChoice)
                    Dim modelId As String = If(model Is Nothing, "", model.Id)
                    ' ApplyPlans receives usedOffline as it stands after this call.
                    plans = ModPCLXAiWorkshop.WorkshopGeneratePlans(fullRequirement, modelId, usedOffline)
                Catch ex As Exception
                    errMsg = ex.Message
                End Try
                RunInUi(
                    Sub()
                        _Busy = False
                        UpdateBusyState()
                        ' A null list and an empty list both count as failure. When nothing was
                        ' thrown, errMsg stays Nothing and the fallback text "没有返回方案" is shown.
                        If plans Is Nothing OrElse plans.Count = 0 Then
                            SetStatus("方案生成失败：" & If(errMsg, "没有返回方案"))
                            Hint("方案生成失败：" & If(errMsg, "没有返回方案"), ModMain.HintType.Red, True)
                            Exit Sub
                        End If
                        ' The plain requirement is passed here, not fullRequirement, so the saved
                        ' state never contains the 【目标环境】 line.
                        ApplyPlans(requirement, plans, usedOffline, loaderChoice, versionChoice, modelIdChoice)
                    End Sub, False)
            End Sub)
    End Sub

    ''' <summary>
    ''' 取首选联机大模型（复用 AI 助手设置），用户未选则返回默认工具模型。
    ''' </summary>
    Private Function GetPreferredModel(chosenId As String) As PCLXAiModel
        ' Not being logged in, a null model list and any exception all give Nothing. The caller
        ' then sends an empty model id.
        If Not ModPCLX.IsLoggedIn Then Return Nothing
        Try
            Dim models = ModPCLXAi.GetModels(False)
            If models Is Nothing Then Return Nothing
            ' 快捷选项里用户选择的模型优先。
            If chosenId <> "" Then
                ' The quick-option choice does not need a SupportsChat check, because
                ' InitQuickOptions only lists chat models.
                Dim chosen = models.FirstOrDefault(Function(m) String.Equals(m.Id, chosenId, StringComparison.OrdinalIgnoreCase))
                If chosen IsNot Nothing Then Return chosen
            End If
            ' 退回到 AI 助手设置的最近模型。
            Dim s = ModPCLXAiStore.GetSettings()
            Dim remembered As PCLXAiModel = Nothing
            If s IsNot Nothing AndAlso Not String.IsNullOrEmpty(s.LastModel) Then
                ' The remembered model is only used if it still exists in the current list and
                ' supports chat.
                remembered = models.FirstOrDefault(Function(m) String.Equals(m.Id, s.LastModel, StringComparison.OrdinalIgnoreCase) AndAlso m.SupportsChat)
            End If
            If remembered IsNot Nothing Then Return remembered
            ' 退回到首选工具模型（带工具调用能力）。
            Return models.FirstOrDefault(Function(m) m.SupportsChat AndAlso
                m.Supports("tools"))
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#Region "快捷选项（加载器 / 版本 / 模型）"

    ''' <summary>
    ''' 初始化快捷选项下拉框的可选项。（后台异步填充模型列表，避免阻塞 UI）
    ''' </summary>
    Private Sub InitQuickOptions()
        ' 加载器 / 版本：静态选项。
        ComboLoader.ItemsSource = New List(Of String) From {"自动（由 AI 决定）", "Fabric", "Forge", "NeoForge", "Quilt", "原版 Vanilla"}
        ' Index 0 of each combo is the automatic option, which GetComboChoice turns into an empty
        ' string.
        ComboLoader.SelectedIndex = 0
        ComboVersion.ItemsSource = New List(Of String) From {"自动（最新稳定版）",
            "1.21.4", "1.21.1", "1.20.6", "1.20.4", "1.20.1",
            "1.19.2", "1.18.2", "1.16.5"}
        ComboVersion.SelectedIndex = 0
        ' 模型：先放默认项，再异步加载真实列表。
        ComboModel.ItemsSource = New List(Of String) From {"跟随 AI 助手设置"}
        ComboModel.SelectedIndex = 0
        ' Without login only the default item stays, and _ModelIds stays as {""}.
        If Not ModPCLX.IsLoggedIn Then Return
        Task.Run(
            Sub()
                Try
                    Dim models = ModPCLXAi.GetModels(False)
                    If models Is Nothing Then Exit Sub
                    Dim names As New List(Of String) From {"跟随 AI 助手设置"}
                    Dim ids As New List(Of String) From {""}
                    ' Only chat-capable models are listed. names and ids grow in step, so position
                    ' i in each refers to the same model.
                    For Each m In models
                        If m Is Nothing Then Continue For
                        If m.SupportsChat Then
                            ' A model named "X" with Multiplier 2 shows as "X（×2）". A multiplier
                            ' of 1 or less adds nothing.
                            names.Add(m.Name & If(m.Multiplier > 1, $"（×{m.Multiplier}）", ""))
                            ids.Add(m.Id)
                        End If
                    Next
                    RunInUi(
                        Sub()
                            _ModelIds = ids
                            ComboModel.ItemsSource = names
                            ComboModel.SelectedIndex = 0
                            ' Runs the restore again so a saved model id can now be found in the
                            ' loaded list.
                            RestoreQuickOptions()
                        End Sub, False)
                Catch
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' 把恢复的状态灌回快捷选项。
    ''' </summary>
    Private Sub RestoreQuickOptions()
        If _State Is Nothing Then Exit Sub
        Try
            SetComboChoice(ComboLoader, _State.Loader)
            SetComboChoice(ComboVersion, _State.GameVersion)
            If Not String.IsNullOrEmpty(_State.ModelId) AndAlso _ModelIds IsNot Nothing Then
                Dim idx As Integer = _ModelIds.IndexOf(_State.ModelId)
                ' An index of 0 is the follow-settings entry. An index of -1 means the id is not
                ' in the list, for example before loading finishes or after a model is gone. In
                ' both cases the current selection is kept.
                If idx > 0 Then
                    ComboModel.SelectedIndex = idx
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 取下拉框当前选项的实际值；“自动…”之类返回空字符串。
    ''' </summary>
    Private Function GetComboChoice(Combo As MyComboBox) As String
        If Combo Is Nothing Then Return ""
        ' Selection -1, meaning nothing selected, and 0, the automatic entry, both give "".
        If Combo.SelectedIndex <= 0 Then Return ""  ' 0 = “自动（…）”
        Dim choiceText As String = If(Combo.SelectedItem, "").ToString().Trim()
        Dim paren As Integer = choiceText.IndexOf("（"c)
        ' Text from the first full-width parenthesis onward is dropped. A parenthesis at position
        ' 0 is left alone because paren must be greater than 0. Items such as "Fabric" or "1.20.1"
        ' have no parenthesis and come back unchanged.
        If paren > 0 Then choiceText = choiceText.Substring(0, paren).Trim()
        Return choiceText
    End Function

    ''' <summary>
    ''' 在 ComboBox 中按值查找对应选项并选中（用于恢复状态）。
    ''' </summary>
    Private Sub SetComboChoice(Combo As MyComboBox, Value As String)
        If Combo Is Nothing Then Exit Sub
        ' An empty saved value means the automatic entry was chosen, so index 0 is selected.
        If String.IsNullOrEmpty(Value) Then
            Combo.SelectedIndex = 0
            Exit Sub
        End If
        ' Matching starts at 1 so the automatic entry can never match. The first item that starts
        ' with the value wins: "1.21" would select "1.21.4", the earlier of the two 1.21 entries.
        For i = 1 To Combo.Items.Count - 1
            Dim itemText As String = If(Combo.Items(i), "").ToString().Trim()
            If itemText.StartsWith(Value, StringComparison.OrdinalIgnoreCase) Then
                Combo.SelectedIndex = i
                Exit Sub
            End If
        Next
        ' A value that matches no item falls back to the automatic entry.
        Combo.SelectedIndex = 0
    End Sub

    Private Function GetSelectedModelId() As String
        If ComboModel Is Nothing Then Return ""
        Dim idx As Integer = ComboModel.SelectedIndex
        ' The bounds check covers the case where the selection and _ModelIds differ in length,
        ' which then gives "" (follow settings).
        If idx <= 0 OrElse _ModelIds Is Nothing OrElse idx >= _ModelIds.Count Then Return ""
        Return _ModelIds(idx)
    End Function

    ''' <summary>
    ''' 把用户输入与快捷选项合并成发给 AI 的最终提示词。
    ''' </summary>
    Private Shared Function BuildFullRequirement(Requirement As String,
                                                 Loader As String, Version As String) As String
        Dim hints As New List(Of String)
        If Not String.IsNullOrEmpty(Version) Then hints.Add("Minecraft " & Version)
        If Not String.IsNullOrEmpty(Loader) Then hints.Add(Loader & " 加载器")
        ' With loader "Fabric" and version "1.20.1" the result is "【目标环境】Minecraft 1.20.1 / Fabric
        ' 加载器", then CRLF, then the user's text. With both empty the user's text is returned
        ' unchanged.
        If hints.Count = 0 Then Return Requirement
        Return "【目标环境】" & String.Join(" / ", hints) & vbCrLf & Requirement
    End Function

    Private Sub ApplyPlans(Requirement As String, Plans As List(Of PCLXWorkshopPlan), UsedOffline As Boolean,
                           Optional Loader As String = "", Optional GameVersion As String = "",
                           Optional ModelId As String = "")
        ' Building a new state drops any earlier selected plan, tasks and output path, so the task
        ' and output cards are hidden to match.
        _State = New PCLXWorkshopState With {
            .Requirement = Requirement,
            .Plans = Plans,
            .UsedOffline = UsedOffline,
            .Loader = Loader,
            .GameVersion = GameVersion,
            .ModelId = ModelId,
            .SelectedPlanId = "",
            .Tasks = New List(Of PCLXWorkshopTask),
            .OutputJarPath = ""}
        CardPlans.Visibility = Visibility.Visible
        CardTasks.Visibility = Visibility.Collapsed
        CardOutput.Visibility = Visibility.Collapsed
        PanTaskList.Children.Clear()
        RenderPlans()
        ' Saved right away so the new plans survive leaving the page before one is picked.
        ModPCLXAiWorkshop.WorkshopSaveState(_State)
        If UsedOffline Then
            ShowInfo("服务器未连接或 AI 生成失败，以下为离线示例方案；流程仍可完整跑通（产出为占位 jar）。")
            SetStatus("已生成 3 个离线示例方案。")
        Else
            SetStatus("已生成 3 个 AI 方案，请选择其中一个。")
        End If
    End Sub

    Private Sub RenderPlans()
        ' The whole list is rebuilt from _State.Plans each time, and null entries are skipped.
        PanPlans.Children.Clear()
        If _State Is Nothing OrElse _State.Plans Is Nothing Then Exit Sub
        For Each plan In _State.Plans
            If plan Is Nothing Then Continue For
            ' —— 卡片容器。
            Dim panelMain As New StackPanel
            Dim card As New Border With {
                .Margin = New Thickness(0, 0, 0, 10),
                .Padding = New Thickness(14, 12, 14, 12),
                .CornerRadius = New CornerRadius(6),
                .Background = ResBrush("ColorBrushGray8"),
                .BorderBrush = ResBrush("ColorBrushGray6"),
                .BorderThickness = New Thickness(1)
            }
            ' —— 顶部：标题 + 预计积分。
            Dim gridHeader As New Grid
            ' The star column lets a long title wrap, while the auto column keeps the estimate at
            ' its natural width on the right.
            gridHeader.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            gridHeader.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Dim labTitle As New TextBlock With {
                .Text = plan.Title,
                .FontSize = 15,
                .FontWeight = FontWeights.Bold,
                .Foreground = ResBrush("ColorBrush1"),
                .TextWrapping = TextWrapping.Wrap
            }
            Grid.SetColumn(labTitle, 0)
            Dim labEstimate As New TextBlock With {
                .Text = plan.EstimateText,
                .FontSize = 12,
                .Foreground = ResBrush("ColorBrush2"),
                .VerticalAlignment = VerticalAlignment.Center,
                .Margin = New Thickness(10, 0, 0, 0)
            }
            Grid.SetColumn(labEstimate, 1)
            gridHeader.Children.Add(labTitle)
            gridHeader.Children.Add(labEstimate)
            panelMain.Children.Add(gridHeader)
            ' —— 摘要。
            panelMain.Children.Add(New TextBlock With {
                .Text = plan.Summary,
                .FontSize = 12.5,
                .TextWrapping = TextWrapping.Wrap,
                .LineHeight = 20,
                .Foreground = ResBrush("ColorBrushGray1"),
                .Margin = New Thickness(0, 6, 0, 0)
            })
            ' —— 附加行：是否离线 + 步骤数。
            panelMain.Children.Add(New TextBlock With {
                .Text = $"{plan.SourceText} · {plan.Steps.Count} 个步骤",
                .FontSize = 11,
                .Foreground = ResBrush("ColorBrushGray3"),
                .Margin = New Thickness(0, 5, 0, 0)
            })
            ' —— “选择此方案”按钮：用一个简单 Border + TextBlock（点击处理在代码后台）。
            Dim btnSelect = CreatePlanSelectButton(plan)
            ' VB gives each iteration its own plan variable, so each handler keeps its own plan.
            AddHandler btnSelect.MouseLeftButtonUp, Sub(s2, e2)
                                                       SelectPlan(plan)
                                                       e2.Handled = True
                                                   End Sub
            panelMain.Children.Add(btnSelect)
            card.Child = panelMain
            PanPlans.Children.Add(card)
        Next
    End Sub

    Private Function CreatePlanSelectButton(Plan As PCLXWorkshopPlan) As Border
        Return New Border With {
            .CornerRadius = New CornerRadius(3),
            .Padding = New Thickness(14, 5, 14, 5),
            .Margin = New Thickness(0, 10, 0, 0),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .Cursor = Cursors.Hand,
            .Background = ResBrush("ColorBrush6"),
            .BorderBrush = ResBrush("ColorBrush2"),
            .BorderThickness = New Thickness(1),
            .Child = New TextBlock With {
                .Text = "选择此方案",
                .FontSize = 12.5,
                .Foreground = ResBrush("ColorBrush2"),
                .HorizontalAlignment = HorizontalAlignment.Center
            }
        }
    End Function

    Private Sub SelectPlan(Plan As PCLXWorkshopPlan)
        If Plan Is Nothing Then Exit Sub
        If _Busy Then Exit Sub
        ' No null check on _State is needed here: from the first Loaded onward _State is never
        ' Nothing.
        _State.SelectedPlanId = Plan.Id
        ' Picking a plan, even the same one again, rebuilds the task list from scratch. This
        ' resets all progress and clears any earlier output path.
        _State.Tasks = ModPCLXAiWorkshop.WorkshopBuildTasks(Plan)
        _State.OutputJarPath = ""
        CardTasks.Visibility = Visibility.Visible
        CardOutput.Visibility = Visibility.Collapsed
        LabTaskSummary.Text = BuildTaskSummary()
        RenderTaskList()
        ModPCLXAiWorkshop.WorkshopSaveState(_State)
        SetStatus($"已选择方案「{Plan.Title}」，共 {_State.Tasks.Count} 个步骤。点击「开始执行」。")
        ' 把焦点移到“开始执行”按钮附近。
        Try
            BtnRunTasks.Focus()
        Catch
        End Try
    End Sub

    Private Function BuildTaskSummary() As String
        If _State Is Nothing OrElse _State.SelectedPlan Is Nothing Then Return "尚未选择方案。"
        ' Only tasks whose Status is exactly "done" are counted. Five tasks with two done show as
        ' "进度 2/5". A null task list counts as 0/0.
        Dim doneCount As Integer = If(_State.Tasks, New List(Of PCLXWorkshopTask)).Where(
            Function(t) t.Status = "done").Count()
        Dim total As Integer = If(_State.Tasks IsNot Nothing, _State.Tasks.Count, 0)
        Return $"方案：{_State.SelectedPlan.Title} · 预计 {_State.SelectedPlan.EstimatedCredits} 积分 · 进度 {doneCount}/{total}"
    End Function

    ''' <summary>
    ''' Called for every progress change during a run. It redraws every card from _State.Tasks and
    ''' refreshes the summary, so the done count stays current.
    ''' </summary>
    Private Sub RenderTaskList()
        PanTaskList.Children.Clear()
        If _State Is Nothing OrElse _State.Tasks Is Nothing Then Exit Sub
        For Each taskItem In _State.Tasks
            If taskItem Is Nothing Then Continue For
            Dim card As New Border With {
                .Margin = New Thickness(0, 0, 0, 5),
                .Padding = New Thickness(10, 7, 10, 7),
                .CornerRadius = New CornerRadius(4),
                .Background = ResBrush("ColorBrushGray8")
            }
            Dim gridTask As New Grid
            gridTask.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            gridTask.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Dim labTitle As New TextBlock With {
                .Text = $"{taskItem.StatusSymbol} {taskItem.Title}",
                .FontSize = 12.5,
                .TextWrapping = TextWrapping.Wrap,
                .Foreground = ResBrush(If(taskItem.Status = "failed", "ColorBrushRedDark", "ColorBrush1"))
            }
            Grid.SetColumn(labTitle, 0)
            Dim labStatus As New TextBlock With {
                .Text = taskItem.StatusText,
                .FontSize = 11.5,
                .Foreground = ResBrush(If(taskItem.Status = "done", "ColorBrush2", "ColorBrushGray3")),
                .VerticalAlignment = VerticalAlignment.Center,
                .Margin = New Thickness(10, 0, 0, 0)
            }
            Grid.SetColumn(labStatus, 1)
            gridTask.Children.Add(labTitle)
            gridTask.Children.Add(labStatus)
            card.Child = gridTask
            PanTaskList.Children.Add(card)
        Next
        LabTaskSummary.Text = BuildTaskSummary()
    End Sub

#End Region

#Region "执行任务队列"

    Private Sub BtnRunTasks_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRunTasks.Click
        If _Busy Then Exit Sub
        If _State Is Nothing OrElse _State.SelectedPlan Is Nothing Then
            Hint("请先选择一个方案。", ModMain.HintType.Red, True)
            Exit Sub
        End If
        If _State.Tasks Is Nothing OrElse _State.Tasks.Count = 0 Then
            Hint("任务队列为空。", ModMain.HintType.Red, True)
            Exit Sub
        End If
        _Busy = True
        ' A new token source for each run. Unload and the cancel button signal it through the
        ' field.
        _Cts = New CancellationTokenSource
        UpdateBusyState()
        SetStatus("正在执行任务队列…（当前为占位执行器，真实编译待接入）")
        ' Captured before Task.Run. The executor works on the same list object that _State.Tasks
        ' points to.
        Dim plan = _State.SelectedPlan
        Dim taskList = _State.Tasks
        Task.Run(
            Sub()
                Dim jarPath As String = ""
                Try
                    jarPath = ModPCLXAiWorkshop.WorkshopRunTasks(plan, taskList,
                        Sub(changedTask) RunInUi(Sub() RenderTaskList(), False), _Cts.Token)
                Catch ex As Exception
                    RunInUi(Sub()
                                _Busy = False
                                _Cts = Nothing
                                UpdateBusyState()
                                ' Redrawn so the list shows whatever status each task had reached
                                ' before the failure.
                                RenderTaskList()
                                SetStatus("任务执行失败：" & ex.Message)
                                Hint("任务执行失败：" & ex.Message, ModMain.HintType.Red, True)
                            End Sub, False)
                    Exit Sub
                End Try
                RunInUi(
                    Sub()
                        _Busy = False
                        _Cts = Nothing
                        UpdateBusyState()
                        _State.Tasks = taskList
                        RenderTaskList()
                        ' An empty path from the executor is taken as cancellation. The output
                        ' card and the saved path are then left as they were.
                        If jarPath = "" Then
                            SetStatus("任务已取消。")
                        Else
                            ' The state is saved only on success, once the jar path is known.
                            _State.OutputJarPath = jarPath
                            ModPCLXAiWorkshop.WorkshopSaveState(_State)
                            ShowOutput(jarPath)
                            SetStatus("任务队列执行完成，已生成占位 jar。")
                        End If
                    End Sub, False)
            End Sub)
    End Sub

    Private Sub BtnCancelTasks_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnCancelTasks.Click
        Try
            ' This only signals the token. _Busy is cleared later by the run's continuation, once
            ' the executor returns.
            If _Cts IsNot Nothing Then _Cts.Cancel()
            SetStatus("正在取消…")
        Catch
        End Try
    End Sub

    Private Sub ShowOutput(JarPath As String)
        CardOutput.Visibility = Visibility.Visible
        Dim sb As New StringBuilder
        sb.AppendLine("产出 jar（占位）：")
        sb.AppendLine(JarPath)
        sb.AppendLine()
        sb.AppendLine("说明：当前版本为流程验证，真实代码生成 / 建模 / 贴图 / Gradle 编译将在后续接入。")
        ' TrimEnd removes the line break left by the last AppendLine.
        LabOutput.Text = sb.ToString().TrimEnd()
    End Sub

    Private Sub BtnOpenOutput_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnOpenOutput.Click
        ' The saved path is used, so this also works for output restored from an earlier session.
        If _State Is Nothing OrElse String.IsNullOrEmpty(_State.OutputJarPath) Then
            Hint("还没有产出文件。", ModMain.HintType.Red, True)
            Exit Sub
        End If
        ModPCLXAiWorkshop.WorkshopOpenOutputFolder(_State.OutputJarPath)
    End Sub

#End Region

#Region "清空"

    Private Sub BtnClear_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnClear.Click
        ' Blocked while busy so a running executor or generator cannot report into a state that
        ' has just been thrown away.
        If _Busy Then
            Hint("任务执行中，请先取消。", ModMain.HintType.Red, True)
            Exit Sub
        End If
        ' The loader, version and model combos keep their current selections.
        TextRequirement.Text = ""
        _State = New PCLXWorkshopState
        PanPlans.Children.Clear()
        PanTaskList.Children.Clear()
        CardPlans.Visibility = Visibility.Collapsed
        CardTasks.Visibility = Visibility.Collapsed
        CardOutput.Visibility = Visibility.Collapsed
        HideInfo()
        ' Saving the empty state means the next load finds no plans, tasks or output, so every
        ' card stays collapsed.
        ModPCLXAiWorkshop.WorkshopSaveState(_State)
        SetStatus("已清空。")
    End Sub

#End Region

#Region "UI 状态 / 工具方法"

    ''' <summary>
    ''' _Busy is also set while plans are generating, so all buttons except Cancel are locked then
    ''' too.
    ''' </summary>
    Private Sub UpdateBusyState()
        BtnGenerate.IsEnabled = Not _Busy
        BtnRunTasks.IsEnabled = Not _Busy
        BtnCancelTasks.IsEnabled = _Busy
        BtnClear.IsEnabled = Not _Busy
    End Sub

    Private Sub SetStatus(Text As String)
        Try
            ' Null text is shown as empty. Any exception is ignored so a status update can never
            ' break the caller.
            If LabStatus IsNot Nothing Then LabStatus.Text = If(Text, "")
        Catch
        End Try
    End Sub

    Private Sub ShowInfo(Text As String)
        Try
            If String.IsNullOrEmpty(Text) Then
                HintInfo.Visibility = Visibility.Collapsed
            Else
                HintInfo.Text = Text
                HintInfo.Visibility = Visibility.Visible
            End If
        Catch
        End Try
    End Sub

    Private Sub HideInfo()
        Try
            HintInfo.Visibility = Visibility.Collapsed
        Catch
        End Try
    End Sub

    Private Function ResBrush(Key As String) As Media.Brush
        Try
            ' FindResource throws when the key is missing. That case and a resource that is not a
            ' Brush both fall back to gray.
            Dim foundBrush = TryCast(FindResource(Key), Media.Brush)
            If foundBrush IsNot Nothing Then Return foundBrush
        Catch
        End Try
        Return Media.Brushes.Gray
    End Function

#End Region

End Class
