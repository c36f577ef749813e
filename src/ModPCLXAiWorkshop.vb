' Turns a free-text mod requirement into three candidate plans, expands a chosen plan into tasks,
' runs those tasks and persists the workshop state. WorkshopGeneratePlans asks the chat model for
' a JSON array and parses it with WorkshopParsePlans, then pads or trims the result to exactly
' three plans. It falls back to WorkshopOfflinePlans when there is no model Id, no login, or
' nothing parses. WorkshopBuildTasks makes one pending task per plan step. WorkshopRunTasks moves
' each task through running to done, reports every change through a callback, then writes a text
' file with a .jar name under the plan's output folder.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MeloongCore

''' <summary>
''' PCL-X AI 模组工坊
''' 自然语言描述需求 → AI 生成方案与 Minecraft 模组工程。
''' 这里实现：需求→多种方案生成、任务拆解与本地状态持久化。
''' </summary>
Public Module ModPCLXAiWorkshop

#Region "路径与持久化"

    ' 工坊产物（占位 jar、脚手架等）的存放根目录
    Public ReadOnly Property WorkshopDir As String
        Get
            ' Sits inside the AI store folder as <ApplicationData>\PCL-X\ai\workshop and is
            ' created on every access.
            Dim dir As String = Path.Combine(ModPCLXAiStore.AiDir, "workshop")
            Directory.CreateDirectory(dir)
            Return dir
        End Get
    End Property

    ''' <summary>
    ''' Guards reads and writes of state.json; it is separate from the AI store's lock.
    ''' </summary>
    Private ReadOnly _Lock As New Object()

    Private ReadOnly Property StateFile As String
        Get
            Return Path.Combine(WorkshopDir, "state.json")
        End Get
    End Property

#End Region

#Region "本地状态持久化"

    ' 读取工坊本地状态；文件不存在或读取失败时返回 Nothing（调用方用默认空状态）
    Public Function WorkshopLoadState() As PCLXWorkshopState
        SyncLock _Lock
            Try
                If Not File.Exists(StateFile) Then Return Nothing
                Dim State = JsonConvert.DeserializeObject(Of PCLXWorkshopState)(File.ReadAllText(StateFile))
                If State Is Nothing Then Return Nothing
                ' Lists absent from the JSON are replaced with empty ones, so callers can iterate
                ' Plans and Tasks without null checks.
                If State.Plans Is Nothing Then State.Plans = New List(Of PCLXWorkshopPlan)
                If State.Tasks Is Nothing Then State.Tasks = New List(Of PCLXWorkshopTask)
                Return State
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X 模组工坊读取本地状态失败", LogBehavior.ToastIfDebug)
                Return Nothing
            End Try
        End SyncLock
    End Function

    Public Sub WorkshopSaveState(State As PCLXWorkshopState)
        If State Is Nothing Then Return
        SyncLock _Lock
            Try
                ' Stamps the caller's object, so its UpdatedAt changes even if the write then
                ' fails.
                State.UpdatedAt = DateTime.Now
                File.WriteAllText(StateFile, JsonConvert.SerializeObject(State, Formatting.Indented), New UTF8Encoding(False))
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X 模组工坊保存本地状态失败", LogBehavior.ToastIfDebug)
            End Try
        End SyncLock
    End Sub

#End Region

#Region "AI 方案生成"

    ' 离线示例方案：AI 不可用时回退
    Public Function WorkshopOfflinePlans(Requirement As String, Optional Model As PCLXAiModel = Nothing) As List(Of PCLXWorkshopPlan)
        ' Credits grow with requirement length: 120 plus two per character, with the length part
        ' capped at 400. A 50-character requirement gives 120 + 100 = 220, so the three plans cost
        ' 220, 484 and 880. Any requirement of 200 characters or more caps the base at 520.
        Dim snippetLen As Integer = Math.Min(400, If(Requirement, "").Length * 2)
        Dim baseCredits As Integer = 120 + snippetLen
        If Model IsNot Nothing Then
            Try
                ' With a model, the base is raised to the model's own estimate when that estimate
                ' is larger. If the estimate throws, the length-based figure is kept.
                baseCredits = Math.Max(baseCredits, ModPCLXAi.EstimateCredits(Model, Requirement, 2500))
            Catch
            End Try
        End If
        ' Order matters: WorkshopGeneratePlans pads a short AI result by index, taking entries 1
        ' and 2 from this list.
        Return New List(Of PCLXWorkshopPlan) From {
            New PCLXWorkshopPlan() With {
                .Id = Guid.NewGuid().ToString("N"),
                .Title = "轻量工具模组",
                .Summary = "只添加一个实用物品或命令，代码量小、兼容性好，适合快速验证想法。",
                .EstimatedCredits = baseCredits,
                .Source = "offline",
                .Steps = New List(Of String) From {
                    "需求分析：确认目标 MC 版本、加载器（Fabric/Forge）与核心玩法",
                    "搭建开发环境：检测并配置 JDK / Gradle（TODO：真实下载与配置）",
                    "生成模组骨架：主类、注册表、物品/命令代码",
                    "生成占位贴图与语言文件（TODO：接入 MiniMax 生图）",
                    "编译打包 jar（TODO：真实 Gradle 构建）",
                    "安装到测试版本并启动验证（TODO：调用 install_mod / launch_game）"
                }
            },
            New PCLXWorkshopPlan() With {
                .Id = Guid.NewGuid().ToString("N"),
                .Title = "内容扩展模组",
                .Summary = "新增方块、物品与合成配方，适合做玩法内容扩展。",
                .EstimatedCredits = CInt(baseCredits * 2.2),
                .Source = "offline",
                .Steps = New List(Of String) From {
                    "需求分析：确定新增内容清单与数值平衡",
                    "搭建开发环境：JDK / Gradle / 映射表（TODO）",
                    "生成方块与物品代码、模型 JSON、掉落与合成表",
                    "生成占位贴图与音效（TODO：MiniMax 生图）",
                    "编译打包 jar（TODO）",
                    "安装测试并检查日志（TODO）"
                }
            },
            New PCLXWorkshopPlan() With {
                .Id = Guid.NewGuid().ToString("N"),
                .Title = "整合玩法模组",
                .Summary = "新增一套核心机制（事件 / GUI / 存档），工作量最大、效果最完整。",
                .EstimatedCredits = CInt(baseCredits * 4.0),
                .Source = "offline",
                .Steps = New List(Of String) From {
                    "需求分析：梳理核心机制、交互流程与存档结构",
                    "搭建开发环境：JDK / Gradle / 测试版本（TODO）",
                    "生成核心逻辑代码（事件监听、数据存储、网络同步）",
                    "生成 GUI 与资源文件（TODO：MiniMax 生图）",
                    "编译打包 jar（TODO）",
                    "安装到测试版本、启动并验证（TODO）"
                }
            }
        }
    End Function

    ' AI 方案生成：要求返回 JSON 数组，固定生成 3 个方案；失败时回退离线示例
    ' UsedOffline = True 表示当前结果来自离线示例（降级）
    Public Function WorkshopGeneratePlans(Requirement As String, ModelId As String, ByRef UsedOffline As Boolean) As List(Of PCLXWorkshopPlan)
        UsedOffline = False
        Dim req As String = If(Requirement, "").Trim()
        ' An empty or whitespace-only requirement is rejected before any model call, and before
        ' the offline fallback.
        If req = "" Then Throw New PCLXException("VALIDATION", "请先填写模组需求。")
        ' Looked up before the branch so the offline fallback can use it for its credit estimate;
        ' it may be Nothing.
        Dim model As PCLXAiModel = ModPCLXAi.FindModel(ModelId)
        ' The model is called only when an Id was given and the user is logged in. Otherwise the
        ' function goes straight to the offline plans with UsedOffline set.
        If Not String.IsNullOrEmpty(ModelId) AndAlso ModPCLX.IsLoggedIn Then
            Try
                Dim messages As New JArray()
                messages.Add(New JObject(New JProperty("role", "system"), New JProperty("content",
                    "你是 Minecraft 模组开发助手。根据用户需求给出 3 个可行方案。" & vbCrLf &
                    "只输出 JSON 数组，不要输出任何解释或 Markdown 代码块。每个元素结构：" & vbCrLf &
                    "{""title"":""方案名"",""summary"":""一句话简述"",""estimatedCredits"":预计积分整数,""steps"":[""步骤1"",""步骤2"",""步骤3""]}" & vbCrLf &
                    "steps 需要 4-6 个中文步骤，覆盖：需求分析、搭建开发环境、生成代码/资源、编译打包、安装测试。预计积分请按工作量给 100-800 之间的整数。")))
                messages.Add(New JObject(New JProperty("role", "user"), New JProperty("content", "模组需求：" & req)))
                ' Any exception from the request or from parsing is caught below and leads to the
                ' offline plans.
                Dim Content = ModPCLXAi.ChatNonStream(ModelId, messages, 0.8, True)
                Dim Plans = WorkshopParsePlans(Content, model)
                ' An empty parse result counts as failure and falls through to the offline plans.
                ' One or more AI plans are kept and topped up.
                If Plans.Count >= 1 Then
                    ' 保证至少 3 个方案
                    If Plans.Count < 3 Then
                        Dim offline = WorkshopOfflinePlans(req, model)
                        ' Fills slots Plans.Count through 2 from the offline list at the same
                        ' index. One AI plan gets offline plans 1 and 2; two AI plans get offline
                        ' plan 2. UsedOffline stays False because AI content is present.
                        For i = Plans.Count To 2
                            Plans.Add(offline(i))
                        Next
                    End If
                    ' 保证不超过 3 个
                    Do While Plans.Count > 3
                        Plans.RemoveAt(Plans.Count - 1)
                    Loop
                    Return Plans
                End If
            Catch ex As Exception
                ' Logging is wrapped so that a failure while logging still reaches the offline
                ' fallback.
                Try
                    Logger.Warn(ex, "PCL-X 模组工坊方案生成失败，使用离线示例方案", LogBehavior.ToastIfDebug)
                Catch
                End Try
            End Try
        End If
        UsedOffline = True
        Return WorkshopOfflinePlans(req, model)
    End Function

    ' 从 AI 文本中解析出方案列表；失败时返回空列表由调用方降级
    Public Function WorkshopParsePlans(Content As String, Model As PCLXAiModel) As List(Of PCLXWorkshopPlan)
        Dim Plans As New List(Of PCLXWorkshopPlan)
        If String.IsNullOrWhiteSpace(Content) Then Return Plans
        Dim cleaned As String = Content.Trim()
        ' 去除 Markdown 代码块包裹
        If cleaned.Contains("```") Then
            Dim fenceStart As Integer = cleaned.IndexOf("```", StringComparison.Ordinal)
            Dim fenceEnd As Integer = cleaned.LastIndexOf("```", StringComparison.Ordinal)
            If fenceEnd > fenceStart Then
                cleaned = cleaned.Substring(fenceStart + 3, fenceEnd - fenceStart - 3)
                If cleaned.StartsWith("json", StringComparison.OrdinalIgnoreCase) Then cleaned = cleaned.Substring(4)
                cleaned = cleaned.Trim()
            End If
        End If
        ' 截取第一个 '[' 到最后一个 ']' 之间的内容作为 JSON 数组
        Dim arrayStart As Integer = cleaned.IndexOf("["c)
        Dim arrayEnd As Integer = cleaned.LastIndexOf("]"c)
        ' Without a bracket pair there are no plans. For example, "Here: [ {...} ] done" yields "[
        ' {...} ]" and the surrounding prose is discarded.
        If arrayStart < 0 OrElse arrayEnd <= arrayStart Then Return Plans
        Dim jsonPart As String = cleaned.Substring(arrayStart, arrayEnd - arrayStart + 1)
        Dim planArray As JArray = Nothing
        Try
            ' Malformed JSON returns the empty list instead of throwing, which leaves the fallback
            ' decision to the caller.
            planArray = JArray.Parse(jsonPart)
        Catch
            Return Plans
        End Try
        For Each x As JToken In planArray
            ' Non-object elements are skipped, and an exception inside one element drops only that
            ' element.
            If x.Type <> JTokenType.Object Then Continue For
            Try
                Dim t As String = x.Value(Of String)("title")
                ' Falls back to "name" when "title" is blank; an element with neither is skipped.
                If String.IsNullOrWhiteSpace(t) Then t = x.Value(Of String)("name")
                If String.IsNullOrWhiteSpace(t) Then Continue For
                ' Each plan gets a fresh local Id; no id from the reply is read.
                Dim Plan As New PCLXWorkshopPlan() With {
                    .Id = Guid.NewGuid().ToString("N"),
                    .Title = t.Trim(),
                    .Summary = If(x.Value(Of String)("summary"), ""),
                    .Source = "ai"
                }
                If String.IsNullOrWhiteSpace(Plan.Summary) Then Plan.Summary = x.Value(Of String)("description")
                ' estimatedCredits
                Dim credits As Integer = 0
                Try
                    ' A value that cannot convert to Integer leaves credits at 0 and falls to the
                    ' estimate below.
                    If x("estimatedCredits") IsNot Nothing Then credits = x.Value(Of Integer)("estimatedCredits")
                Catch
                End Try
                ' Missing, zero or negative credits are replaced by the model estimate, or by 200
                ' if that estimate throws.
                If credits <= 0 Then
                    Try
                        credits = ModPCLXAi.EstimateCredits(Model, Plan.Title & Plan.Summary, 2000)
                    Catch
                        credits = 200
                    End Try
                End If
                Plan.EstimatedCredits = credits
                ' steps
                Dim Steps As JToken = x("steps")
                If Steps IsNot Nothing AndAlso Steps.Type = JTokenType.Array Then
                    For Each st In Steps
                        ' Each array element's text form is trimmed, and blank ones are dropped.
                        ' Steps starts as an empty list from the class default, so Add needs no
                        ' setup.
                        Dim v As String = st.ToString().Trim()
                        If v <> "" Then Plan.Steps.Add(v)
                    Next
                End If
                ' A parsed plan always ends up with steps: the six defaults are used when none
                ' survive.
                If Plan.Steps.Count = 0 Then Plan.Steps = WorkshopDefaultSteps()
                Plans.Add(Plan)
            Catch
            End Try
        Next
        Return Plans
    End Function

    ''' <summary>
    ''' Returns a new list on every call, so a caller can change it without affecting other plans.
    ''' </summary>
    Public Function WorkshopDefaultSteps() As List(Of String)
        Return New List(Of String) From {
            "需求分析",
            "搭建开发环境（JDK / Gradle，TODO）",
            "生成模组骨架代码",
            "生成贴图与资源（TODO：MiniMax 生图）",
            "编译打包 jar（TODO：Gradle build）",
            "安装测试并验证（TODO）"
        }
    End Function

#End Region

#Region "任务拆解与执行（占位流水线）"

    ' 把方案的关键步骤展开成任务列表
    Public Function WorkshopBuildTasks(Plan As PCLXWorkshopPlan) As List(Of PCLXWorkshopTask)
        Dim Tasks As New List(Of PCLXWorkshopTask)
        If Plan Is Nothing Then Return Tasks
        ' A plan with null or empty Steps gets the default steps, so every non-null plan yields at
        ' least one task.
        Dim Steps As List(Of String) = If(Plan.Steps Is Nothing OrElse Plan.Steps.Count = 0, WorkshopDefaultSteps(), Plan.Steps)
        For Each s In Steps
            ' Each step becomes its own pending task with its own Id; the task copies the step
            ' text and keeps no reference to the plan.
            Tasks.Add(New PCLXWorkshopTask() With {
                .Id = Guid.NewGuid().ToString("N"),
                .Title = s,
                .Status = "pending",
                .UpdatedAt = DateTime.Now,
                .Note = ""
            })
        Next
        Return Tasks
    End Function

    ' 执行任务列表（当前为占位流水线，保留 pending→running→done 状态流转）
    ' 最终会在工坊目录生成占位 jar，并返回其路径；OnTaskChanged 每次任务状态变更时回调
    Public Function WorkshopRunTasks(Plan As PCLXWorkshopPlan, Tasks As List(Of PCLXWorkshopTask), OnTaskChanged As Action(Of PCLXWorkshopTask), Optional Token As Threading.CancellationToken = Nothing) As String
        ' An empty list returns "" without creating any folder. Cancellation also returns "", so
        ' "" means no output.
        If Tasks Is Nothing OrElse Tasks.Count = 0 Then Return ""
        ' Output goes to WorkshopDir\<plan Id>\output, so rerunning the same plan writes to the
        ' same path. A plan without an Id gets a fresh folder on each run.
        Dim OutDir As String = Path.Combine(WorkshopDir, If(Plan IsNot Nothing AndAlso Not String.IsNullOrEmpty(Plan.Id), Plan.Id, Guid.NewGuid().ToString("N")), "output")
        Directory.CreateDirectory(OutDir)
        For Each Task In Tasks
            ' Cancellation is checked before and after each task's pause. The current task is
            ' marked canceled and reported, later tasks keep their status, and no file is written.
            If Token.IsCancellationRequested Then
                Task.Status = "canceled"
                Task.UpdatedAt = DateTime.Now
                If OnTaskChanged IsNot Nothing Then OnTaskChanged(Task)
                Return ""
            End If
            Task.Status = "running"
            Task.UpdatedAt = DateTime.Now
            If OnTaskChanged IsNot Nothing Then OnTaskChanged(Task)
            ' 占位执行：短暂停顿模拟处理
            Try
                ' Blocks the calling thread for 700 ms per task, about 4.2 seconds for six tasks,
                ' so callers should run this off the UI thread. OnTaskChanged is also invoked on
                ' that thread.
                Threading.Thread.Sleep(700)
            Catch
            End Try
            If Token.IsCancellationRequested Then
                Task.Status = "canceled"
                Task.UpdatedAt = DateTime.Now
                If OnTaskChanged IsNot Nothing Then OnTaskChanged(Task)
                Return ""
            End If
            Task.Status = "done"
            Task.Note = "占位执行完成（真实构建待接入）"
            Task.UpdatedAt = DateTime.Now
            ' In a full run each task is reported twice: once when it starts running and once when
            ' it is done with its note.
            If OnTaskChanged IsNot Nothing Then OnTaskChanged(Task)
        Next
        ' 生成占位 jar 文件
        Dim SafeName As String = BuildSlug(If(Plan Is Nothing, "mod", Plan.Title))
        Dim JarPath As String = Path.Combine(OutDir, "pclx-" & SafeName & ".jar")
        Try
            Dim sb As New StringBuilder()
            sb.AppendLine("PCL-X 模组工坊 —— 占位产物")
            sb.AppendLine("方案：" & If(Plan Is Nothing, "", Plan.Title))
            sb.AppendLine("生成时间：" & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sb.AppendLine()
            sb.AppendLine("这是一个占位文件，不是可用的 Minecraft 模组 jar。")
            sb.AppendLine("TODO：接入真实代码生成 / Blockbench 建模 / MiniMax 贴图 / Gradle 编译后，这里会替换为真实 jar。")
            sb.AppendLine()
            sb.AppendLine("步骤清单：")
            For Each Task In Tasks
                sb.AppendLine("- [" & Task.Status & "] " & Task.Title)
            Next
            ' The file holds UTF-8 text listing each task's status and title, not a compiled
            ' archive.
            File.WriteAllText(JarPath, sb.ToString(), New UTF8Encoding(False))
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X 模组工坊写入占位产物失败", LogBehavior.ToastIfDebug)
        End Try
        ' The path is returned even when the write failed and was only logged, so callers should
        ' not assume the file exists.
        Return JarPath
    End Function

    ' 把自由文本转成文件名安全的 slug（中文等保留，仅替换非法 Windows 文件名字符）
    Private Function BuildSlug(Text As String) As String
        Dim sb As New StringBuilder()
        For Each ch In If(Text, "")
            ' Letters and digits of any script are kept, and each run of other characters becomes
            ' one hyphen. No hyphen is ever added at the start, so "My Cool Mod!" becomes
            ' "My-Cool-Mod".
            If Char.IsLetterOrDigit(ch) Then
                sb.Append(ch)
            ElseIf sb.Length > 0 AndAlso sb(sb.Length - 1) <> "-"c Then
                sb.Append("-"c)
            End If
        Next
        ' Trailing hyphens are trimmed before the 40-character cut, and an empty result becomes
        ' "mod".
        Dim r As String = sb.ToString().Trim("-"c)
        If r.Length = 0 Then r = "mod"
        If r.Length > 40 Then r = r.Substring(0, 40)
        For Each c In Path.GetInvalidFileNameChars()
            r = r.Replace(c, "-"c)
        Next
        Return r
    End Function

    ' 打开工坊产物目录（在资源管理器中定位到 jar 或目录）
    Public Sub WorkshopOpenOutputFolder(JarPath As String)
        Try
            ' An empty path opens the workshop root; otherwise the jar's folder is used. Nothing
            ' is launched if that folder does not exist.
            Dim Dir As String = If(String.IsNullOrEmpty(JarPath), WorkshopDir, Path.GetDirectoryName(JarPath))
            If Not String.IsNullOrEmpty(Dir) AndAlso Directory.Exists(Dir) Then
                ' The folder is quoted so that a path with spaces reaches Explorer as one
                ' argument.
                Process.Start("explorer.exe", """" & Dir & """")
            End If
        Catch ex As Exception
            Logger.Warn(ex, "打开工坊产物目录失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

#End Region

End Module
