' Drives an AI agent conversation and keeps a small local task list for sub-agents. Run builds a
' system prompt and resolves the model, then loops: it streams a reply through CallStreamWithRetry
' and passes each requested tool call through ConfirmToolCall before executing it. Each tool
' result is appended as a "tool" message, and the loop repeats until a reply has no tool calls,
' the run is canceled or the round cap is passed. CreateSubAgent runs the same loop on a child
' conversation, records it as a task and posts a summary note back to the parent. Every task-file
' read and write happens under _TaskLock.
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports MeloongCore

''' <summary>PCL-X Agent 编排：把「AI 对话 → 调工具 → 回填结果 → 再调模型」串起来，并管理子 Agent 任务。</summary>
Public Module ModPCLXAgent

    '任务列表文件与锁
    Private ReadOnly _TaskLock As New Object

#Region "系统提示词"

    '''<summary> 默认系统提示词：包含运行环境、工具清单、规则。</summary>
    Public Function BuildSystemPrompt() As String
        ' Each environment line sits in its own Try, so a failure reading one value only drops
        ' that line instead of failing prompt construction.
        Dim Sb As New StringBuilder
        Sb.AppendLine("你是 PCL-X 启动器内置的 AI 助手，负责帮助用户解决 Minecraft 相关问题（启动失败、崩溃分析、模组安装、整合包、性能优化等）。")
        Sb.AppendLine()
        Sb.AppendLine("运行环境：")
        Try
            Sb.AppendLine("- 操作系统：" & Environment.OSVersion.ToString())
        Catch
        End Try
        Try
            Sb.AppendLine("- Minecraft 文件夹：" & ToolRoot)
        Catch
        End Try
        Try
            If McInstanceSelected IsNot Nothing Then
                Sb.AppendLine("- 当前选中版本：" & McInstanceSelected.Name)
            End If
        Catch
        End Try
        Sb.AppendLine()
        Sb.AppendLine("可用工具（需要时直接调用，拿到结果后再继续回答）：")
        ' The tool list comes from GetToolSummaryText, so the prompt describes whatever tools are
        ' registered when it is built.
        Sb.AppendLine(GetToolSummaryText())
        Sb.AppendLine()
        Sb.AppendLine("规则：")
        Sb.AppendLine("1. 用中文回答，简洁直接，先给结论，再给步骤。")
        Sb.AppendLine("2. 需要读取文件、日志、执行命令或启动游戏时，调用对应工具，不要凭空编造工具结果。")
        Sb.AppendLine("3. 只讨论 Minecraft 与 PCL-X 相关内容；不确定时先询问用户。")
        Sb.AppendLine("4. 涉及删除文件、执行命令、下载安装等高风险操作时，先说明理由再调用工具。")
        Sb.AppendLine("5. 如果用户拒绝了工具调用或工具返回错误，不要反复重试，改为说明需要用户手动做什么。")
        Sb.AppendLine("6. 绝不输出密钥、token、密码等敏感信息，也不要尝试读取这些文件。")
        ' TrimEnd strips the trailing line break left by the last AppendLine.
        Return Sb.ToString.TrimEnd
    End Function

#End Region

#Region "工具循环执行"

    '''<summary>执行一次完整的 Agent 运行：循环「请求模型（流式）→ 若有工具调用则执行并回填结果 → 再请求」，直到模型给出最终回答（无工具调用）。
    ''' 同步执行（阻塞），调用方应在后台线程运行。结果会追加到 Conversation.Messages 里，并通过 Callbacks 上报进度。</summary>
    Public Function Run(Conversation As PCLXAiConversation, Options As PCLXAgentOptions, Callbacks As PCLXAgentCallbacks) As PCLXAgentResult
        If Conversation Is Nothing Then Throw New ArgumentNullException("Conversation")
        ' Missing options are replaced, and out-of-range MaxRounds is clamped on the caller's own
        ' object: 0 or a negative value becomes 12, and 50 becomes 30.
        If Options Is Nothing Then Options = New PCLXAgentOptions()
        If Options.MaxRounds <= 0 Then Options.MaxRounds = 12
        If Options.MaxRounds > 30 Then Options.MaxRounds = 30 '硬上限，防止失控
        If Conversation.Messages Is Nothing Then Conversation.Messages = New List(Of PCLXAiMessage)
        If Callbacks Is Nothing Then Callbacks = New PCLXAgentCallbacks
        ' Remembers where this run's messages start, so the fallback search below ignores replies
        ' from earlier runs of the same conversation.
        Dim FirstNewMessage As Integer = Conversation.Messages.Count

        Dim Result As New PCLXAgentResult
        '把本次对话的 id 透传给 Options。
        If String.IsNullOrEmpty(Options.ConversationId) Then Options.ConversationId = Conversation.Id
#Region "解析系统提示词与模型"
        Dim SystemPrompt As String = If(String.IsNullOrWhiteSpace(Options.SystemPrompt), BuildSystemPrompt(), Options.SystemPrompt)
        ' FindModel is tried first; if it fails, the plain model list is searched by Id, ignoring
        ' case. If neither finds the model, MODEL_NOT_FOUND is thrown, with "（空）" shown when the
        ' name is Nothing.
        Dim UseModel = FindModel(Options.Model)
        If UseModel Is Nothing Then
            UseModel = GetModels(False).FirstOrDefault(Function(M) String.Equals(M.Id, Options.Model, StringComparison.OrdinalIgnoreCase))
        End If
        If UseModel Is Nothing Then Throw New PCLXException("MODEL_NOT_FOUND", "找不到模型：" & If(Options.Model, "（空）"))
        ' This runs before any request is sent, so if the points check throws, nothing reaches the
        ' model.
        Result.EstimatedCredits = EnsurePointsForRun(UseModel, SystemPrompt & Conversation.LastUserText, 800)
#End Region

        Dim CurrentRound As Integer = 0
        Dim TotalCredits As Integer = 0
        Dim LastUsage As PCLXAiUsage = Nothing
        Dim Tools As JArray = Nothing
        ' Tools stays Nothing when tools are disabled or none are registered, and that Nothing is
        ' passed to every request.
        If Options.EnableTools AndAlso GetAllTools.Count > 0 Then Tools = GetToolSchemas()

        Do
            If Options.CancellationToken.IsCancellationRequested Then
                Result.IsCanceled = True
                Exit Do
            End If
            CurrentRound += 1
            ' With MaxRounds = 3, rounds 1–3 send requests; on the fourth pass CurrentRound
            ' becomes 4, the limit message is set and the loop exits, so Result.Rounds reports 4.
            If CurrentRound > Options.MaxRounds Then
                Result.ErrorMessage = $"已达到最大工具轮数（{Options.MaxRounds} 轮），本次运行已停止。"
                Exit Do
            End If
            Callbacks.OnRoundStart?.Invoke(CurrentRound)
            Callbacks.OnStatus?.Invoke(If(CurrentRound = 1, "正在请求模型…", $"第 {CurrentRound} 轮：正在请求模型…"))

#Region "请求模型（流式 + 重试）"
            ' The request is rebuilt from the whole conversation every round, so the tool messages
            ' added in the previous round are part of the next request.
            Dim Messages = BuildRequestMessages(Conversation, SystemPrompt)
            Dim Resp = CallStreamWithRetry(Options, Messages, Tools, Callbacks)
            ' A missing response is handled the same way as a canceled one.
            If Resp Is Nothing Then
                Result.IsCanceled = True
                Exit Do
            End If
            If Resp.IsCanceled Then
                Result.IsCanceled = True
                Exit Do
            End If
            ' Credits are summed across rounds, while the balance reported at the end comes only
            ' from the last usage seen.
            If Resp.Usage IsNot Nothing Then
                LastUsage = Resp.Usage
                TotalCredits += Resp.Usage.Credits
                Callbacks.OnUsage?.Invoke(Resp.Usage)
            End If
#End Region

#Region "把助手消息写入对话记录"
            ' ToolCalls is never Nothing here, so the Count check below needs no null test.
            Dim AssistantMessage As New PCLXAiMessage With {
                .Role = "assistant",
                .Content = If(Resp.Content, ""),
                .CreatedAt = Date.Now,
                .ToolCalls = If(Resp.ToolCalls, New List(Of PCLXAiToolCall)),
                .Credits = If(Resp.Usage Is Nothing, 0, Resp.Usage.Credits)
            }
            Conversation.Messages.Add(AssistantMessage)
            Conversation.CreditsSpent += AssistantMessage.Credits
#End Region

#Region "执行工具调用（如有）"
            ' A reply without tool calls is the final answer. The loop exits before the per-round
            ' save, and the save after the loop covers it.
            If AssistantMessage.ToolCalls.Count = 0 Then
                Result.Content = AssistantMessage.Content
                Exit Do
            End If
            For Each Tc In AssistantMessage.ToolCalls
                ' Only the call reached when cancellation is noticed is marked canceled. The loop
                ' then exits after saving.
                If Options.CancellationToken.IsCancellationRequested Then
                    Result.IsCanceled = True
                    Tc.Status = "canceled"
                    Exit For
                End If
                Result.ToolCalls.Add(Tc)
                Tc.Status = "running"
                Callbacks.OnToolCallStarted?.Invoke(Tc)
                Callbacks.OnStatus?.Invoke("正在执行工具 " & Tc.Name & "…")
                '权限确认
                Dim Approved As Boolean
                Try
                    ' Because Approved stays False on an exception, the error text set in the
                    ' Catch is then replaced by the denial message below.
                    Approved = ConfirmToolCall(Tc, Options.PermissionMode)
                Catch ex As Exception
                    Approved = False
                    Tc.IsError = True
                    Tc.Result = "权限确认过程出错，已拒绝执行：" & ex.Message
                End Try
                If Not Approved Then
                    Tc.Status = "denied"
                    Tc.IsError = True
                    Tc.Result = "用户拒绝执行该工具调用。请不要重复尝试，改为告诉用户需要手动执行什么操作。"
                Else
                    Dim Output As String
                    Try
                        Output = ExecuteTool(Tc.Name, Tc.Arguments)
                    Catch ex As Exception
                        Output = "错误：" & ex.Message
                    End Try
                    Tc.Result = Output
                    ' Failure is detected only by the "错误：" prefix. For example, an exception with
                    ' message "x" becomes "错误：x", which is marked failed. A tool that returns text
                    ' starting with that prefix is also counted as failed.
                    Tc.IsError = Output.StartsWith("错误：", StringComparison.Ordinal)
                    Tc.Status = If(Tc.IsError, "failed", "done")
                End If
                Callbacks.OnToolCallFinished?.Invoke(Tc)
                Callbacks.OnStatus?.Invoke("工具 " & Tc.Name & " 执行完成")

                '把工具结果写入对话记录
                Conversation.Messages.Add(New PCLXAiMessage With {
                    .Role = "tool",
                    .Content = If(Tc.Result, ""),
                    .ToolCallId = Tc.Id,
                    .CreatedAt = Date.Now
                })
            Next
#End Region

            '每轮结束都保存一次，崩了也能恢复
            SaveConversation(Conversation, False)
        Loop While Not Result.IsCanceled

        Result.Rounds = CurrentRound
        Result.Credits = TotalCredits
        If LastUsage IsNot Nothing Then Result.Balance = LastUsage.Balance
        ' In VB, Nothing = "" is True, so this also covers a run that stopped on cancellation or
        ' the round limit. Only the messages this run added are searched, so an answer from an
        ' earlier run of the same conversation is never returned.
        If Result.Content = "" Then
            ' Assistant messages that carried tool calls are skipped, so only a plain answer can
            ' become the result.
            Dim Last = Conversation.Messages.Skip(FirstNewMessage).LastOrDefault(Function(M) M IsNot Nothing AndAlso M.Role = "assistant" AndAlso Not M.HasToolCalls)
            If Last IsNot Nothing Then Result.Content = If(Last.Content, "")
        End If
        SaveConversation(Conversation, True)
        '消息同步到后端。失败不影响本地，不阻断主流程。
        Try
            ' Sync failures are only logged, so the run still returns its result after the local
            ' save.
            TrySyncMessages(Conversation)
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X AI 消息云端同步失败（不影响本地）", LogBehavior.ToastIfDebug)
        End Try
        Return Result
    End Function

    '''<summary> 调用一次模型（流式 + 重试），网络失败时最多重试 1 次。</summary>
    Private Function CallStreamWithRetry(Options As PCLXAgentOptions, Messages As JArray, Tools As JArray, Callbacks As PCLXAgentCallbacks) As PCLXAiStreamResult
        ' Attempt < 2 below allows at most two attempts: the first call and one retry.
        Dim Attempt As Integer = 0
        Do
            Attempt += 1
            ' Declared inside the loop so each attempt starts fresh. The lambda captures it, so a
            ' chunk delivered to the caller blocks any retry that would resend text already shown.
            Dim AnyDeltaEmitted As Boolean = False '本轮尝试是否已发出过增量，已发出增量就不再重试
            Dim OnDelta As Action(Of String) = Nothing
            ' With no OnDelta callback, nothing sets AnyDeltaEmitted, so a retry is always
            ' allowed.
            If Callbacks IsNot Nothing AndAlso Callbacks.OnDelta IsNot Nothing Then
                OnDelta = Sub(Chunk As String)
                              AnyDeltaEmitted = True
                              Callbacks.OnDelta.Invoke(Chunk)
                          End Sub
            End If
            Try
                Dim StreamOptions As New PCLXAiStreamOptions With {
                    .Model = Options.Model,
                    .Messages = Messages,
                    .Tools = Tools,
                    .Temperature = Options.Temperature,
                    .ConversationId = Options.ConversationId,
                    .AgentRunId = Options.AgentRunId,
                    .CancellationToken = Options.CancellationToken
                }
                ' Run always supplies a non-Nothing Callbacks, so the direct member access here is
                ' reached with an object.
                Return StreamChat(StreamOptions, OnDelta, Callbacks.OnThinking, Callbacks.OnUsage)
            Catch ex As Exception
                ' Only PCLXException codes NETWORK, RATE_LIMIT or ones starting with "HTTP_5"
                ' (such as "HTTP_503") count as retryable. Any other exception is rethrown
                ' unchanged.
                Dim IsNetError = TypeOf ex Is PCLXException AndAlso
                                 (DirectCast(ex, PCLXException).Code = "NETWORK" OrElse
                                  DirectCast(ex, PCLXException).Code = "RATE_LIMIT" OrElse
                                  DirectCast(ex, PCLXException).Code.StartsWith("HTTP_5", StringComparison.Ordinal))
                If Attempt < 2 AndAlso IsNetError AndAlso Not AnyDeltaEmitted Then
                    ' A canceled run is never retried, and the original exception propagates.
                    If Not Options.CancellationToken.IsCancellationRequested Then
                        Callbacks?.OnStatus?.Invoke("网络异常，正在重试…")
                        Try
                            Threading.Thread.Sleep(1000)
                        Catch
                        End Try
                        Continue Do
                    End If
                End If
                Throw
            End Try
        Loop
    End Function

#End Region

#Region "工具权限确认"

    '''<summary>确认一个工具调用是否可以执行：根据风险等级与当前权限模式分级。
    ''' 低风险直接批准；高风险在 Ask 模式下弹 UI 显式确认，AllowAll 模式直接允许；禁止类工具在 AllowAll 模式下需二次确认，其他模式直接拒绝。
    ''' 执行线程是 ThreadPool 工作线程，UI 交互统一通过 RunInUiWait 同步切到 UI 线程。</summary>
    Public Function ConfirmToolCall(ToolCall As PCLXAiToolCall, Mode As PCLXPermissionMode) As Boolean
        ' The checks run in a fixed order: forbidden calls first, then low-risk calls, then
        ' AllowAll, and finally an explicit prompt.
        If ToolCall Is Nothing Then Return False
        Dim Danger As PCLXToolDanger
        ' If danger detection throws, the call is treated as forbidden, so it is never run
        ' without the user's explicit consent.
        Try
            Danger = GetDanger(ToolCall.Name, ToolCall.Arguments)
        Catch
            Danger = New PCLXToolDanger With {.IsForbidden = True, .ForbiddenReason = "无法判断该调用的风险"}
        End Try
        ' ToolDef is Nothing for an unknown tool name; the risk decision then rests on Danger
        ' alone.
        Dim ToolDef = GetTool(ToolCall.Name)
        ' If GetDanger returns Nothing, the call is not forbidden, and only the tool definition's
        ' HighRisk flag can make it high-risk.
        If Danger IsNot Nothing AndAlso Danger.IsForbidden Then
            Dim ForbiddenCaption = BuildToolCaption(ToolCall, Danger)
            If Mode = PCLXPermissionMode.AllowAll Then
                '静默模式：强制二次确认
                Dim Sure As Integer = 2
                RunInUiWait(Sub()
                                Sure = MyMsgBox(ForbiddenCaption, "PCL-X 安全警告（AllowAll 二次确认）", "仍然执行", "取消", "", True, True, False, Nothing, Nothing, Nothing)
                            End Sub)
                Return Sure = 1 '1="仍然执行"
            Else
                ' In every mode other than AllowAll, a forbidden call is refused after an
                ' informational box, and the user is given no way to allow it.
                RunInUiWait(Sub() MyMsgBox(ForbiddenCaption & vbCrLf & vbCrLf & "Ask 权限模式下禁止访问该类敏感路径，本次调用已被拒绝。", "PCL-X 安全保护", "知道了", "", "", True, True, False, Nothing, Nothing, Nothing))
                Return False
            End If
        End If
        '低风险直接放行
        If Not ((Danger IsNot Nothing AndAlso Danger.IsHighRisk) OrElse (ToolDef IsNot Nothing AndAlso ToolDef.HighRisk)) Then
            Return True
        End If
        'AllowAll 模式下高风险工具直接放行
        If Mode = PCLXPermissionMode.AllowAll Then Return True
        '后台线程切到 UI 线程弹确认，避免在工作线程上弹模态框导致应用无响应。
        Dim Caption = BuildToolCaption(ToolCall, Danger)
        ' Defaults to 2 (deny), so the call runs only if the dialog returns 1.
        Dim Result As Integer = 2
        RunInUiWait(Sub() Result = MyMsgBox(Caption, "PCL-X 工具权限确认", "允许", "拒绝", "", True, True, False, Nothing, Nothing, Nothing))
        Return Result = 1
    End Function

    '''<summary> 组合工具调用的友好提示文本。</summary>
    Private Function BuildToolCaption(ToolCall As PCLXAiToolCall, Danger As PCLXToolDanger) As String
        Dim Sb As New StringBuilder
        Sb.AppendLine("AI 请求执行以下操作：")
        Sb.AppendLine()
        Sb.AppendLine("工具：" & ToolCall.Name)
        If Danger IsNot Nothing AndAlso Not String.IsNullOrEmpty(Danger.Summary) Then
            Sb.AppendLine("类型：" & Danger.Summary)
        End If
        If Danger IsNot Nothing AndAlso Danger.IsForbidden Then
            Sb.AppendLine("风险：" & Danger.ForbiddenReason)
        End If
        ' Arguments are trimmed first, so whitespace-only arguments produce no parameter section.
        Dim ArgsText As String = If(ToolCall.Arguments, "").Trim
        If ArgsText <> "" Then
            ' For example, 1000 characters of arguments are shown as the first 600 followed by
            ' "……".
            If ArgsText.Length > 600 Then ArgsText = ArgsText.Substring(0, 600) & "……"
            Sb.AppendLine()
            Sb.AppendLine("参数：" & ArgsText)
        End If
        Return Sb.ToString.TrimEnd
    End Function

#End Region

#Region "子 Agent"

    '''<summary>在主对话里创建一个子对话并同步执行。
    ''' 子对话写入磁盘（IsSubConversation=True）；结果末尾以一条 system note 追加到父对话。</summary>
    Public Function CreateSubAgent(Parent As PCLXAiConversation, Title As String, TaskText As String, Options As PCLXAgentOptions, Callbacks As PCLXAgentCallbacks) As PCLXAgentResult
        If Parent Is Nothing Then Throw New ArgumentNullException("Parent")
        ' Validation happens before any conversation or task is created, so a rejected call leaves
        ' nothing on disk.
        If String.IsNullOrWhiteSpace(TaskText) Then Throw New PCLXException("VALIDATION", "子任务内容不能为空。")
        If Options Is Nothing Then Options = New PCLXAgentOptions

        Dim Result As New PCLXAgentResult
        Dim SubTitle As String = If(String.IsNullOrWhiteSpace(Title), "子对话", Title.Trim)
        ' The title falls back to "子对话", is trimmed, and is capped at 30 characters; the task
        ' title and the parent note use this capped text.
        If SubTitle.Length > 30 Then SubTitle = SubTitle.Substring(0, 30)
        Dim SubConversation = NewConversation(Options.Model, SubTitle, "subagent")
        SubConversation.IsSubConversation = True
        SubConversation.ParentId = Parent.Id
        SubConversation.Messages.Add(New PCLXAiMessage With {.Role = "user", .Content = TaskText, .CreatedAt = Date.Now})
        ' The child conversation is saved with its task message before the run starts, so it
        ' exists on disk even if the run throws.
        SaveConversation(SubConversation, True)

        '登记任务
        Dim Task = AddTask("子对话：" & SubTitle, TaskText, SubConversation.Id, Parent.Id)
        ' AddTask creates the task as pending, and it is moved to running right away.
        SetTaskStatus(Task.Id, "running")

        Result.SubConversationId = SubConversation.Id
        Try
            ' ConversationId is left unset on purpose; Run then fills it with the child
            ' conversation's id.
            Dim SubOptions As New PCLXAgentOptions With {
                .Model = Options.Model,
                .SystemPrompt = If(String.IsNullOrWhiteSpace(Options.SystemPrompt), BuildSystemPrompt(), Options.SystemPrompt),
                .MaxRounds = Options.MaxRounds,
                .PermissionMode = Options.PermissionMode,
                .EnableTools = Options.EnableTools,
                .Temperature = Options.Temperature,
                .CancellationToken = Options.CancellationToken,
                .AgentRunId = Options.AgentRunId '子对话共享同一个 run id
            }
            ' Only usage and status updates reach the caller, so the child's streamed text,
            ' thinking and tool events are not shown.
            Dim SubCallbacks As New PCLXAgentCallbacks With {
                .OnRoundStart = Nothing,
                .OnDelta = Nothing,
                .OnThinking = Nothing,
                .OnUsage = Callbacks?.OnUsage,
                .OnToolCallStarted = Nothing,
                .OnToolCallFinished = Nothing,
                .OnStatus = Callbacks?.OnStatus
            }
            Dim SubResult = Run(SubConversation, SubOptions, SubCallbacks)
            ' The child's result replaces the local one, so the SubConversationId set earlier has
            ' to be assigned again.
            Result = SubResult
            Result.SubConversationId = SubConversation.Id
            Dim FinalText As String = SanitizeSummary(SubResult.Content, SubResult.ErrorMessage)
            ' Cancellation wins over an error. Because Nothing = "" in VB, a Nothing ErrorMessage
            ' counts as success.
            Dim Status As String = If(SubResult.IsCanceled, "canceled", If(SubResult.ErrorMessage <> "", "failed", "done"))
            ' If SubResult.Content is Nothing, SetTaskStatus leaves the task's stored result
            ' unchanged.
            SetTaskStatus(Task.Id, Status, SubResult.Content, SubResult.ErrorMessage)

            '父对话追加 system note
            Dim Note As New PCLXAiMessage With {
                .Role = "assistant",
                .IsSystemNote = True,
                .CreatedAt = Date.Now,
                .Content = $"【子对话「{SubTitle}」完成】{vbCrLf}{FinalText}"
            }
            Parent.Messages.Add(Note)
            SaveConversation(Parent, True)
            'note 也属父对话消息，同步到后端。
            Try
                TrySyncMessages(Parent)
            Catch
            End Try
        Catch ex As Exception
            ' Reached when Run throws (for example MODEL_NOT_FOUND) or when a later step here
            ' fails, which turns an already-finished task into failed.
            Result.ErrorMessage = ex.Message
            SetTaskStatus(Task.Id, "failed", "", ex.Message)
            Parent.Messages.Add(New PCLXAiMessage With {
                .Role = "assistant",
                .IsSystemNote = True,
                .CreatedAt = Date.Now,
                .IsError = True,
                .Content = $"【子对话「{SubTitle}」失败】{vbCrLf}{ex.Message}"
            })
            ' The failure note is saved locally, but this path does not pass it to TrySyncMessages
            ' before rethrowing.
            SaveConversation(Parent, True)
            Throw
        End Try
        Return Result
    End Function

    '''<summary> 把子对话的摘要截断，不让父对话上下文被撑爆。</summary>
    Private Function SanitizeSummary(Content As String, ErrorMessage As String) As String
        ' A non-blank error message takes precedence over any content.
        If Not String.IsNullOrWhiteSpace(ErrorMessage) Then Return "失败原因：" & ErrorMessage
        ' Concatenating "" turns Nothing into an empty string before Trim.
        Dim Text As String = (Content & "").Trim
        If Text = "" Then Return "（子 Agent 没有返回内容）"
        ' For example, a 5000-character answer is cut to its first 4000 characters plus a line
        ' break and the truncation marker.
        If Text.Length > 4000 Then Text = Text.Substring(0, 4000) & vbCrLf & "……（已截断）"
        Return Text
    End Function

#End Region

#Region "任务列表（只保存在本地）"

    Private ReadOnly Property TaskFile As String
        Get
            ' The path is rebuilt from AiDir on every access.
            Return IO.Path.Combine(AiDir, "tasks.json")
        End Get
    End Property

    '''<summary> 读取所有任务，按更新时间倒序。</summary>
    Public Function ListTasks() As List(Of PCLXAgentTask)
        SyncLock _TaskLock
            Try
                ' A missing file, Nothing from the deserializer, or any read or parse error all
                ' produce an empty list instead of an exception.
                If Not IO.File.Exists(TaskFile) Then Return New List(Of PCLXAgentTask)
                Dim All = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of PCLXAgentTask))(IO.File.ReadAllText(TaskFile))
                If All Is Nothing Then Return New List(Of PCLXAgentTask)
                ' Newest UpdatedAt comes first, and callers rely on this ordering.
                Return All.OrderByDescending(Function(T) T.UpdatedAt).ToList
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X AI 读取任务列表失败", LogBehavior.ToastIfDebug)
                Return New List(Of PCLXAgentTask)
            End Try
        End SyncLock
    End Function

    '''<summary> 保存任务列表，限制最多 100 条。</summary>
    Public Sub SaveTasks(Tasks As List(Of PCLXAgentTask))
        SyncLock _TaskLock
            Try
                If Tasks Is Nothing Then Tasks = New List(Of PCLXAgentTask)
                ' With 100 or fewer tasks, the order is kept as given. Beyond that, only the 100
                ' with the latest UpdatedAt are written, so the oldest tasks are dropped silently.
                If Tasks.Count > 100 Then
                    Tasks = Tasks.OrderByDescending(Function(T) T.UpdatedAt).Take(100).ToList
                End If
                ' The file is written as UTF-8 without a byte-order mark. Write failures are only
                ' logged, so callers cannot tell whether the save succeeded.
                IO.File.WriteAllText(TaskFile, Newtonsoft.Json.JsonConvert.SerializeObject(Tasks, Newtonsoft.Json.Formatting.Indented), New System.Text.UTF8Encoding(False))
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X AI 保存任务列表失败", LogBehavior.ToastIfDebug)
            End Try
        End SyncLock
    End Sub

    '''<summary> 创建一个新任务（默认 pending）。</summary>
    Public Function AddTask(Title As String, Description As String, ConversationId As String, ParentConversationId As String) As PCLXAgentTask
        Dim Task As New PCLXAgentTask With {
            .Id = Guid.NewGuid.ToString("N"),
            .Title = If(String.IsNullOrWhiteSpace(Title), "任务", Title),
            .Description = If(Description, ""),
            .Status = "pending",
            .ConversationId = If(ConversationId, ""),
            .ParentConversationId = If(ParentConversationId, ""),
            .CreatedAt = Date.Now,
            .UpdatedAt = Date.Now
        }
        '读取与保存在同一把锁里，并发的任务更新不会互相覆盖
        SyncLock _TaskLock
            Dim All = ListTasks()
            ' Inserting at index 0 keeps the new task first, matching the newest-first order of
            ' ListTasks.
            All.Insert(0, Task)
            SaveTasks(All)
        End SyncLock
        Return Task
    End Function

    '''<summary> 更新任务状态。</summary>
    Public Sub SetTaskStatus(TaskId As String, Status As String, Optional ResultText As String = Nothing, Optional ErrorText As String = Nothing)
        If String.IsNullOrWhiteSpace(TaskId) Then Return
        SyncLock _TaskLock
            Dim All = ListTasks()
            Dim Task = All.FirstOrDefault(Function(T) T.Id = TaskId)
            ' An unknown id returns without saving, so the file is left untouched.
            If Task Is Nothing Then Return
            ' Result and error texts are overwritten only when passed, so a status-only call keeps
            ' the earlier texts.
            Task.Status = If(Status, "pending")
            Task.UpdatedAt = Date.Now
            If ResultText IsNot Nothing Then Task.Result = ResultText
            If ErrorText IsNot Nothing Then Task.ErrorMessage = ErrorText
            SaveTasks(All)
        End SyncLock
    End Sub

    '''<summary> 更新任务状态（传入整个任务对象）。</summary>
    Public Sub UpdateTask(Task As PCLXAgentTask)
        If Task Is Nothing Then Return
        ' UpdatedAt is refreshed before saving, so the task sorts as newest and survives the
        ' 100-entry cap.
        Task.UpdatedAt = Date.Now
        SyncLock _TaskLock
            Dim All = ListTasks()
            Dim Index = All.FindIndex(Function(T) T.Id = Task.Id)
            ' An existing task with the same Id is replaced in place; otherwise the object is
            ' added at the front.
            If Index >= 0 Then
                All(Index) = Task
            Else
                All.Insert(0, Task)
            End If
            SaveTasks(All)
        End SyncLock
    End Sub

    '''<summary> 清理已完成（done/failed/canceled）的任务。</summary>
    Public Sub ClearFinishedTasks()
        SyncLock _TaskLock
            ' Only pending and running tasks are kept, so any other status string, including
            ' unknown ones, is removed.
            Dim All = ListTasks().Where(Function(T) T.Status = "running" OrElse T.Status = "pending").ToList
            SaveTasks(All)
        End SyncLock
    End Sub

#End Region

End Module
