' Runs a chat page for an AI agent. It lists locally stored conversations, loads the server's
' model list, sends user text, and streams the agent's reply, tool calls and status into WPF
' panels. Page_Loaded reads settings and conversations once and starts a background model fetch.
' SendText, the crash-report button and the quick actions all end in StartAgentRun, which runs the
' agent on a worker task and passes its callbacks through RunInUi to the stream bubble and the
' tool cards. _Busy, _Cts and the stream fields hold the state of the one running reply, and
' FinishAgentRun or FinishAgentRunError clears them. A separate sub-conversation run, tracked by
' _SubRunning and _SubParent, can run alongside.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports MeloongCore

Public Class PagePCLXAI
    Inherits MyPageRight

    ''' <summary>
    ''' Holds every locally stored conversation, sub-conversations included. New ones are inserted
    ''' at index 0, so the list shows newest first until it is reloaded from the store.
    ''' </summary>
    Private _Conversations As New List(Of PCLXAiConversation)
    ''' <summary>
    ''' The conversation shown in the message panel and targeted by SendText. Nothing means the next
    ''' send creates a fresh conversation.
    ''' </summary>
    Private _Current As PCLXAiConversation = Nothing
    Private _Models As New List(Of PCLXAiModel)
    Private _Settings As PCLXAiSettings = Nothing
    ''' <summary>
    ''' Exists only while a main run is active. BtnStop cancels it, and both finish handlers set it
    ''' back to Nothing.
    ''' </summary>
    Private _Cts As System.Threading.CancellationTokenSource = Nothing
    ''' <summary>
    ''' True from StartAgentRun until a finish handler runs. Sending, opening, creating and crash
    ''' analysis all refuse to act while it is set.
    ''' </summary>
    Private _Busy As Boolean = False
    Private _ModelsLoading As Boolean = False
    ''' <summary>
    ''' Raised while the code itself changes CmbModel, so that CmbModel_SelectionChanged does not
    ''' save those changes as the user's model choice.
    ''' </summary>
    Private _PopulatingModels As Boolean = False
    Private _SubRunning As Boolean = False
    ''' <summary>
    ''' The conversation the running sub-agent writes into. SendText compares it by reference with
    ''' _Current to block sends there.
    ''' </summary>
    Private _SubParent As PCLXAiConversation = Nothing
    Private _LoadedOnce As Boolean = False

    ''' <summary>
    ''' The TextBlock of the current round's assistant bubble. Streamed chunks are written into it,
    ''' and Nothing means the next chunk must open a new bubble.
    ''' </summary>
    Private _StreamBlock As TextBlock = Nothing
    ''' <summary>
    ''' Collects the full text of the current round, so each chunk can redraw the whole bubble text.
    ''' </summary>
    Private _StreamBuilder As New Text.StringBuilder
    Private _RoundNumber As Integer = 0
    ''' <summary>
    ''' Maps a tool call Id to its on-screen card, so a finished call updates the card its start
    ''' event created instead of adding a second one.
    ''' </summary>
    Private _ToolCards As New Dictionary(Of String, PCLXToolCardWidget)

    ''' <summary>
    ''' Keeps the controls of one tool card together with the last tool call drawn on it, so
    ''' UpdateToolCard and ToggleToolCard can reach them by Id.
    ''' </summary>
    Private Class PCLXToolCardWidget
        Public Border As Border
        Public Head As TextBlock
        Public Body As TextBlock
        Public ToolCall As PCLXAiToolCall
    End Class

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' One-time setup: settings, conversations, tasks and the welcome card are built only on
        ' the first load. The login handler, account labels and model fetch below run on every
        ' load.
        If Not _LoadedOnce Then
            _LoadedOnce = True
            _Settings = ModPCLXAiStore.GetSettings()
            ' _Settings is already assigned here, so the selection change this causes lets
            ' CmbPermission_SelectionChanged save the settings and write the mode into the status
            ' line.
            SetPermissionCombo(_Settings.PermissionMode)
            LoadLocalConversations()
            RefreshTasks()
            ' Runs after LoadLocalConversations, so the message panel ends up holding the welcome
            ' card. The conversation list still highlights the conversation that was opened.
            ShowWelcome()
        End If
        ' Paired with the RemoveHandler in Page_Unloaded, so each load and unload of the page adds
        ' and removes one subscription.
        AddHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
        RefreshAccountUI()
        ' _ModelsLoading keeps page reloads and retry clicks from starting a second fetch while
        ' one is in flight. LoadModelsAsync clears it in its Finally block.
        If Not _ModelsLoading Then
            _ModelsLoading = True
            Task.Run(Sub() LoadModelsAsync())
        End If
    End Sub

    Private Sub BtnRetry_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRetry.Click
        ' Uses the same guard as Page_Loaded, so a retry during a running fetch does nothing.
        If _ModelsLoading Then Exit Sub
        _ModelsLoading = True
        SetBanner("", False)
        SetStatus("正在重试连接 PCL-X 服务器…")
        Task.Run(Sub() LoadModelsAsync())
    End Sub

    Private Sub Page_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            ' Wrapped in Try so that a failing removal cannot break the unload.
            RemoveHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
        Catch
        End Try
    End Sub

    Private Sub OnLoggedInChanged()
        ' Login changes can be raised from any thread, so the label update goes through RunInUi.
        RunInUi(Sub() RefreshAccountUI(), False)
    End Sub

    ''' <summary>
    ''' Runs on a worker task. Each touch of fields or controls is wrapped in RunInUi, and only the
    ''' blocking GetModels call runs off the UI thread.
    ''' </summary>
    Private Sub LoadModelsAsync()
        RunInUi(Sub() SetStatus("正在连接 PCL-X 服务器…"), False)
        Try
            Dim Models = ModPCLXAi.GetModels(True)
            RunInUi(Sub()
                        _Models = Models
                        PopulateModelCombo()
                        ' The combo was just rebuilt from LastModel. If a conversation is open,
                        ' its own model takes precedence in the selection.
                        If _Current IsNot Nothing AndAlso Not String.IsNullOrEmpty(_Current.Model) Then
                            SelectModelInCombo(_Current.Model)
                        End If
                        ' A successful call that returns no models still gets the error banner,
                        ' but the status line reports zero models as connected.
                        If Models.Count = 0 Then
                            SetBanner("服务器没有返回可用的 AI 模型。点击「重试连接」再试一次。", True)
                        Else
                            SetBanner("", False)
                        End If
                        SetStatus($"已连接服务器，共 {Models.Count} 个模型可用。")
                    End Sub, False)
        Catch ex As Exception
            RunInUi(Sub()
                        ' On failure the list is emptied, so PopulateModelCombo shows its disabled
                        ' placeholder and GetSelectedModel then finds no model.
                        _Models = New List(Of PCLXAiModel)
                        PopulateModelCombo()
                        SetBanner("服务器未连接：无法获取模型列表（" & FriendlyError(ex) & "）。请检查网络后点击「重试连接」。", True)
                        SetStatus("服务器未连接。")
                    End Sub, False)
        Finally
            ' Cleared in Finally through RunInUi, so both the success path and the failure path
            ' re-enable retry, and only on the UI side.
            RunInUi(Sub() _ModelsLoading = False, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the model choices, listing only models that support chat, and selects the last used
    ''' model. Example: models A (chat), B (no chat) and C (chat) with LastModel "C" give the items
    ''' A, C and index 1. Without a match, index 0 is selected.
    ''' </summary>
    Private Sub PopulateModelCombo()
        _PopulatingModels = True
        Try
            CmbModel.Items.Clear()
            For Each m In _Models
                If m.SupportsChat Then
                    Dim Item As New MyComboBoxItem With {.Content = m.DisplayName, .Tag = m.Id, .ToolTip = m.PriceText}
                    CmbModel.Items.Add(Item)
                End If
            Next
            If CmbModel.Items.Count = 0 Then
                ' The placeholder's empty Tag matches only a model with an empty Id, so in
                ' practice sending stays blocked while it is shown.
                Dim Placeholder As New MyComboBoxItem With {.Content = "（服务器未连接 / 无可用模型）", .Tag = "", .IsEnabled = False}
                CmbModel.Items.Add(Placeholder)
                CmbModel.SelectedIndex = 0
                Exit Sub
            End If
            Dim PrefId = If(_Settings Is Nothing, "", _Settings.LastModel)
            Dim Idx = 0
            For i = 0 To CmbModel.Items.Count - 1
                Dim it = TryCast(CmbModel.Items(i), MyComboBoxItem)
                ' Exact string comparison here, while SelectModelInCombo and GetSelectedModel
                ' ignore case.
                If it IsNot Nothing AndAlso it.Tag IsNot Nothing AndAlso CStr(it.Tag) = PrefId Then Idx = i : Exit For
            Next
            CmbModel.SelectedIndex = Idx
        Finally
            ' Cleared in Finally so that an exception while filling the combo cannot leave the
            ' selection handler permanently muted.
            _PopulatingModels = False
        End Try
    End Sub

    Private Sub RefreshAccountUI()
        Try
            If ModPCLX.IsLoggedIn Then
                ' Reads the cached account values. RefreshAccountAsync fetches new ones first when
                ' they need to change.
                LabPoints.Text = "积分：" & ModPCLX.Points.ToString()
                LabLoginState.Text = ModPCLX.DisplayName
            Else
                LabPoints.Text = "积分：--"
                LabLoginState.Text = "未登录（更多 → 账户中心）"
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once. The user fetch runs on a worker task, and its failures are swallowed, so
    ''' the labels simply keep their old values.
    ''' </summary>
    Private Sub RefreshAccountAsync()
        If Not ModPCLX.IsLoggedIn Then Exit Sub
        Task.Run(Sub()
                     Try
                         ModPCLX.RefreshUser()
                         RunInUi(Sub() RefreshAccountUI(), False)
                     Catch
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Resolves the combo's selected Tag back to a model in _Models with a case-insensitive Id
    ''' match. It returns Nothing for the placeholder or for an unknown Id, which callers treat as
    ''' "server not connected".
    ''' </summary>
    Private Function GetSelectedModel() As PCLXAiModel
        Try
            Dim Item = TryCast(CmbModel.SelectedItem, MyComboBoxItem)
            If Item Is Nothing OrElse Item.Tag Is Nothing Then Return Nothing
            Dim ModelId = CStr(Item.Tag)
            Return _Models.FirstOrDefault(Function(m) String.Equals(m.Id, ModelId, StringComparison.OrdinalIgnoreCase))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects the item whose Tag matches ModelId, ignoring case. If no item matches, the current
    ''' selection stays unchanged. The _PopulatingModels flag keeps this change from being saved as
    ''' LastModel.
    ''' </summary>
    Private Sub SelectModelInCombo(ModelId As String)
        If String.IsNullOrEmpty(ModelId) Then Exit Sub
        _PopulatingModels = True
        Try
            For i = 0 To CmbModel.Items.Count - 1
                Dim Item = TryCast(CmbModel.Items(i), MyComboBoxItem)
                If Item IsNot Nothing AndAlso Item.Tag IsNot Nothing _
                        AndAlso String.Equals(CStr(Item.Tag), ModelId, StringComparison.OrdinalIgnoreCase) Then
                    CmbModel.SelectedIndex = i
                    Exit For
                End If
            Next
        Finally
            _PopulatingModels = False
        End Try
    End Sub

    Private Sub CmbModel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbModel.SelectionChanged
        ' _Settings is Nothing before the first Page_Loaded, so selection changes during
        ' initialization are ignored.
        If _PopulatingModels OrElse _Settings Is Nothing Then Exit Sub
        Dim m = GetSelectedModel()
        If m IsNot Nothing Then
            _Settings.LastModel = m.Id
            ModPCLXAiStore.SaveSettings(_Settings)
        End If
    End Sub

    ''' <summary>
    ''' Loads the stored list, with an empty list if the store throws, and opens the last viewed
    ''' conversation, or the newest one if that Id is gone. SaveSelection False keeps startup from
    ''' rewriting LastConversationId.
    ''' </summary>
    Private Sub LoadLocalConversations()
        Try
            _Conversations = ModPCLXAiStore.ListConversations()
        Catch
            _Conversations = New List(Of PCLXAiConversation)
        End Try
        RenderConversationList()
        Dim First As PCLXAiConversation = Nothing
        If _Settings IsNot Nothing AndAlso Not String.IsNullOrEmpty(_Settings.LastConversationId) Then
            First = _Conversations.FirstOrDefault(Function(c) c.Id = _Settings.LastConversationId)
        End If
        ' Falls back to index 0 even when that entry is a sub-conversation, because this fallback
        ' does not filter on IsSubConversation the way the rendered list does.
        If First Is Nothing AndAlso _Conversations.Count > 0 Then First = _Conversations(0)
        If First IsNot Nothing Then
            OpenConversation(First, False)
        Else
            _Current = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole left list on each call. It is called after any change to _Conversations
    ''' or _Current so that the highlight follows the open conversation.
    ''' </summary>
    Private Sub RenderConversationList()
        PanConversations.Children.Clear()
        Dim HasAny = False
        For Each Conversation In _Conversations
            ' Sub-conversations stay in _Conversations but never get a row, and if only they
            ' exist, the empty-list hint is shown.
            If Conversation Is Nothing OrElse Conversation.IsSubConversation Then Continue For
            HasAny = True
            ' Compares Ids rather than references, so a reloaded copy of the open conversation is
            ' still highlighted.
            Dim IsActive = (_Current IsNot Nothing AndAlso _Current.Id = Conversation.Id)
            Dim Border As New Border With {
                .CornerRadius = New CornerRadius(4),
                .Padding = New Thickness(8, 6, 8, 6),
                .Margin = New Thickness(0, 0, 0, 4),
                .Background = If(IsActive, ResBrush("ColorBrush6"), Brushes.Transparent),
                .Cursor = Cursors.Hand
            }
            Dim Grid As New Grid
            Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            Dim TextStack As New StackPanel
            Dim TitleText As New TextBlock With {.Text = Conversation.DisplayTitle, .FontSize = 13, .Foreground = ResBrush("ColorBrush1"), .TextTrimming = TextTrimming.CharacterEllipsis}
            Dim SubText As New TextBlock With {.Text = Conversation.SubtitleText, .FontSize = 11, .Foreground = ResBrush("ColorBrushGray3"), .Margin = New Thickness(0, 2, 0, 0)}
            TextStack.Children.Add(TitleText)
            TextStack.Children.Add(SubText)
            Grid.SetColumn(TextStack, 0)
            Dim DelBtn As New TextBlock With {
                .Text = "×", .FontSize = 14, .Foreground = ResBrush("ColorBrushGray3"),
                .Margin = New Thickness(6, 0, 0, 0), .Cursor = Cursors.Hand, .ToolTip = "删除会话"
            }
            Grid.SetColumn(DelBtn, 1)
            Grid.Children.Add(TextStack)
            Grid.Children.Add(DelBtn)
            Border.Child = Grid
            ' Each row's handlers capture that row's own Conversation, because the For Each
            ' variable is new on every iteration.
            AddHandler Border.MouseLeftButtonUp, Sub(s As Object, e2 As MouseButtonEventArgs)
                                                     OpenConversation(Conversation, True)
                                                 End Sub
            AddHandler DelBtn.MouseLeftButtonUp, Sub(s As Object, e2 As MouseButtonEventArgs)
                                                     ' The delete glyph sits inside the row Border.
                                                     ' Marking the event handled stops it from bubbling
                                                     ' up and also opening the conversation being
                                                     ' deleted.
                                                     e2.Handled = True
                                                     DeleteConversation(Conversation)
                                                 End Sub
            PanConversations.Children.Add(Border)
        Next
        If Not HasAny Then
            PanConversations.Children.Add(New TextBlock With {
                .Text = "还没有会话。在右侧输入问题即可开始。",
                .FontSize = 12, .TextWrapping = TextWrapping.Wrap,
                .Foreground = ResBrush("ColorBrushGray3"), .Margin = New Thickness(2, 6, 2, 6)
            })
        End If
    End Sub

    Private Sub BtnNewChat_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnNewChat.Click
        If _Busy Then
            Hint("正在生成回复，请先停止或等待完成。", HintType.Red, True)
            Exit Sub
        End If
        Dim Model = GetSelectedModel()
        ' Creates and saves an empty conversation titled "新对话". SendText later replaces that exact
        ' title with the start of the first message.
        Dim Conv = ModPCLXAiStore.NewConversation(If(Model Is Nothing, "", Model.Id), "新对话", "chat")
        ModPCLXAiStore.SaveConversation(Conv, False)
        _Conversations.Insert(0, Conv)
        OpenConversation(Conv, True)
        Try
            TextInput.Focus()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Switches the visible conversation unless a reply is streaming. Optionally it remembers the
    ''' choice in settings, then redraws the messages, the model selection and the list highlight in
    ''' that order.
    ''' </summary>
    Private Sub OpenConversation(Conv As PCLXAiConversation, Optional SaveSelection As Boolean = True)
        If Conv Is Nothing Then Exit Sub
        If _Busy Then
            Hint("正在生成回复，请先停止或等待完成。", HintType.Red, True)
            Exit Sub
        End If
        _Current = Conv
        If SaveSelection AndAlso _Settings IsNot Nothing Then
            _Settings.LastConversationId = Conv.Id
            ModPCLXAiStore.SaveSettings(_Settings)
        End If
        RenderMessages(Conv)
        ' Without a stored model the combo keeps its current choice, and the next send stamps that
        ' choice onto the conversation.
        If Not String.IsNullOrEmpty(Conv.Model) Then SelectModelInCombo(Conv.Model)
        RenderConversationList()
        ScrollChatToEnd()
    End Sub

    Private Sub DeleteConversation(Conversation As PCLXAiConversation)
        If Conversation Is Nothing Then Exit Sub
        ' The dialog result must be exactly 1 to go on. Any other answer, including closing the
        ' dialog, cancels the delete.
        If MyMsgBox($"确定要删除会话「{Conversation.DisplayTitle}」吗？本地记录将被删除（云端副本不受影响）。",
                    "删除会话", "删除", "取消", "", True, True, False, Nothing, Nothing, Nothing) <> 1 Then Exit Sub
        ' Checked after the dialog, so a run that started while the dialog was open still blocks
        ' deleting its conversation.
        If _Busy AndAlso _Current IsNot Nothing AndAlso _Current.Id = Conversation.Id Then
            Hint("该会话正在生成回复，停止后再删除。", HintType.Red, True)
            Exit Sub
        End If
        ModPCLXAiStore.DeleteConversation(Conversation.Id)
        _Conversations.RemoveAll(Function(c) c.Id = Conversation.Id)
        ' Deleting the open conversation also clears the remembered LastConversationId, so the
        ' next load does not look for a deleted Id.
        If _Current IsNot Nothing AndAlso _Current.Id = Conversation.Id Then
            _Current = Nothing
            If _Settings IsNot Nothing Then
                _Settings.LastConversationId = ""
                ModPCLXAiStore.SaveSettings(_Settings)
            End If
            ShowWelcome()
        End If
        RenderConversationList()
    End Sub

    ''' <summary>
    ''' Redraws a conversation from its stored messages. It resets the tool-card map and the stream
    ''' state first, so leftover cards or a half-streamed bubble from the previous view cannot be
    ''' updated.
    ''' </summary>
    Private Sub RenderMessages(Conv As PCLXAiConversation)
        PanMessages.Children.Clear()
        _ToolCards.Clear()
        _StreamBlock = Nothing
        _StreamBuilder.Clear()
        If Conv Is Nothing OrElse Conv.Messages Is Nothing OrElse Conv.Messages.Count = 0 Then
            ShowWelcome()
            Exit Sub
        End If
        For Each msg In Conv.Messages
            If msg Is Nothing Then Continue For
            Select Case If(msg.Role, "")
                Case "user"
                    AddUserBubble(msg.Content)
                Case "assistant"
                    ' One assistant message can carry both text and tool calls, so it may produce
                    ' a bubble followed by one card per call.
                    If Not String.IsNullOrEmpty(msg.Content) Then AddAssistantBubble(msg.Content)
                    If msg.HasToolCalls Then
                        For Each tc In msg.ToolCalls
                            If tc IsNot Nothing Then AddToolCard(tc)
                        Next
                    End If
                ' Tool-role messages draw nothing. Their output is shown on the cards built from
                ' the assistant's ToolCalls.
                Case "tool"
                Case Else
                    ' Any other or missing role is shown as an assistant bubble if it has text.
                    If Not String.IsNullOrEmpty(msg.Content) Then AddAssistantBubble(msg.Content)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Replaces the message panel with the greeting card. It clears the card map and the stream
    ''' block, but not _StreamBuilder, which BeginAssistantStream clears before its next use.
    ''' </summary>
    Private Sub ShowWelcome()
        PanMessages.Children.Clear()
        _ToolCards.Clear()
        _StreamBlock = Nothing
        Try
            Dim Card As New Border With {
                .Background = ResBrush("ColorBrushGray8"),
                .CornerRadius = New CornerRadius(8),
                .Padding = New Thickness(20, 18, 20, 16),
                .Margin = New Thickness(0, 12, 0, 12)
            }
            Dim Stack As New StackPanel
            Stack.Children.Add(New TextBlock With {
                .Text = "你好，我是 PCL-X AI 助手",
                .FontSize = 19, .FontWeight = FontWeights.Bold, .Foreground = ResBrush("ColorBrush2")
            })
            Stack.Children.Add(New TextBlock With {
                .Text = "可以帮你分析崩溃日志、排查启动失败、安装模组 / 整合包、解释启动参数。需要读写文件、执行命令或启动游戏时，我会调用工具并请你确认。",
                .TextWrapping = TextWrapping.Wrap, .FontSize = 13, .LineHeight = 21,
                .Foreground = ResBrush("ColorBrushGray1"), .Margin = New Thickness(0, 8, 0, 14)
            })
            Dim QuickRow As New WrapPanel
            ' Each label is captured by its own handler and is also the key QuickAction matches
            ' on, so a label must be renamed in both places.
            For Each ActionText In {"分析崩溃日志", "读取启动日志", "推荐优化设置", "安装 Fabric"}
                Dim b = CreateFlatButton(ActionText, False)
                AddHandler b.MouseLeftButtonUp, Sub(s As Object, e2 As MouseButtonEventArgs)
                                                    QuickAction(ActionText)
                                                    e2.Handled = True
                                                End Sub
                QuickRow.Children.Add(b)
            Next
            Stack.Children.Add(QuickRow)
            Card.Child = Stack
            PanMessages.Children.Add(Card)
        Catch ex As Exception
            ' Rendering failures are only logged, which leaves the panel empty rather than
            ' breaking the page.
            Logger.Warn(ex, "PCL-X AI 欢迎页渲染失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a quick-action label to a fixed prompt. The crash label goes through BtnCrash_Click
    ''' with Nothing arguments, which that handler never reads. Unknown labels are sent as their own
    ''' text.
    ''' </summary>
    Private Sub QuickAction(ActionText As String)
        Select Case ActionText
            Case "分析崩溃日志"
                BtnCrash_Click(Nothing, Nothing)
            Case "读取启动日志"
                SendText("请读取 Minecraft 的最新日志（logs/latest.log），分析有没有启动问题，并给出结论。", True)
            Case "推荐优化设置"
                SendText("请根据我的电脑情况，推荐 Minecraft 启动优化设置（内存、JVM 参数、模组选择等）。", True)
            Case "安装 Fabric"
                SendText("我想安装 Fabric 加载器，请告诉我步骤，并帮我检查当前版本信息。", True)
            Case Else
                SendText(ActionText, True)
        End Select
    End Sub

    ''' <summary>
    ''' Empty text draws nothing, so a user message with no content leaves no bubble when history is
    ''' redrawn.
    ''' </summary>
    Private Sub AddUserBubble(Text As String)
        If String.IsNullOrEmpty(Text) Then Exit Sub
        Dim Bubble As New Border With {
            .HorizontalAlignment = HorizontalAlignment.Right, .MaxWidth = 560,
            .Margin = New Thickness(40, 6, 0, 6), .Padding = New Thickness(12, 9, 12, 9),
            .CornerRadius = New CornerRadius(10, 10, 2, 10),
            .Background = ResBrush("ColorBrush2")
        }
        Bubble.Child = New TextBlock With {
            .Text = Text, .TextWrapping = TextWrapping.Wrap, .FontSize = 13.5, .LineHeight = 21,
            .Foreground = Brushes.White
        }
        PanMessages.Children.Add(Bubble)
    End Sub

    Private Sub AddAssistantBubble(Text As String)
        If String.IsNullOrEmpty(Text) Then Exit Sub
        Dim Bubble As New Border With {
            .HorizontalAlignment = HorizontalAlignment.Left, .MaxWidth = 600,
            .Margin = New Thickness(0, 6, 40, 6), .Padding = New Thickness(12, 9, 12, 9),
            .CornerRadius = New CornerRadius(10, 10, 10, 2),
            .Background = ResBrush("ColorBrushGray8"), .BorderBrush = ResBrush("ColorBrushGray6"),
            .BorderThickness = New Thickness(1)
        }
        Bubble.Child = New TextBlock With {
            .Text = Text, .TextWrapping = TextWrapping.Wrap, .FontSize = 13.5, .LineHeight = 21,
            .Foreground = ResBrush("ColorBrush1")
        }
        PanMessages.Children.Add(Bubble)
    End Sub

    ''' <summary>
    ''' Used for run outcomes such as stops, errors and tool-count summaries. These notes are only
    ''' drawn and are not saved into the conversation.
    ''' </summary>
    Private Sub AddSystemNote(Text As String)
        If String.IsNullOrEmpty(Text) Then Exit Sub
        Dim Note As New Border With {
            .HorizontalAlignment = HorizontalAlignment.Center, .MaxWidth = 620,
            .Margin = New Thickness(10, 6, 10, 6), .Padding = New Thickness(10, 6, 10, 6),
            .CornerRadius = New CornerRadius(4), .Background = ResBrush("ColorBrushGray7")
        }
        Note.Child = New TextBlock With {
            .Text = Text, .TextWrapping = TextWrapping.Wrap, .FontSize = 11.5,
            .Foreground = ResBrush("ColorBrushGray2")
        }
        PanMessages.Children.Add(Note)
    End Sub

    ''' <summary>
    ''' Creates a collapsed card for a tool call, or updates the existing card when that Id has
    ''' already been drawn. Cards for calls that are no longer "running", such as those in redrawn
    ''' history, are filled in right away.
    ''' </summary>
    Private Sub AddToolCard(ToolCall As PCLXAiToolCall)
        If ToolCall Is Nothing Then Exit Sub
        If _ToolCards.ContainsKey(ToolCall.Id) Then
            UpdateToolCard(ToolCall)
            Exit Sub
        End If
        Dim Card As New PCLXToolCardWidget
        Dim Border As New Border With {
            .Margin = New Thickness(0, 3, 40, 3), .Padding = New Thickness(10, 7, 10, 7),
            .CornerRadius = New CornerRadius(6), .Background = ResBrush("ColorBrushGray7"),
            .BorderBrush = ResBrush("ColorBrushGray5"), .BorderThickness = New Thickness(1)
        }
        Dim Stack As New StackPanel
        Dim HeadText As New TextBlock With {
            .FontSize = 12.5, .FontWeight = FontWeights.SemiBold, .Foreground = ResBrush("ColorBrush2"),
            .TextWrapping = TextWrapping.Wrap, .Cursor = Cursors.Hand
        }
        HeadText.Text = BuildToolHeadText(ToolCall)
        Dim BodyText As New TextBlock With {
            .FontSize = 11.5, .TextWrapping = TextWrapping.Wrap, .Foreground = ResBrush("ColorBrushGray1"),
            .Margin = New Thickness(0, 6, 0, 2), .Visibility = Visibility.Collapsed
        }
        ' Placeholder shown until UpdateToolCard writes the result.
        BodyText.Text = "（执行中…）"
        Stack.Children.Add(HeadText)
        Stack.Children.Add(BodyText)
        Border.Child = Stack
        Card.Border = Border
        Card.Head = HeadText
        Card.Body = BodyText
        Card.ToolCall = ToolCall
        ' Clicking the head line toggles the result body, and the click is marked handled so it
        ' goes no further.
        AddHandler HeadText.MouseLeftButtonUp, Sub(s As Object, e2 As MouseButtonEventArgs)
                                                   ToggleToolCard(Card)
                                                   e2.Handled = True
                                               End Sub
        _ToolCards(ToolCall.Id) = Card
        PanMessages.Children.Add(Border)
        If ToolCall.Status <> "running" Then UpdateToolCard(ToolCall)
        ScrollChatToEnd()
    End Sub

    ''' <summary>
    ''' Flips the result body between shown and collapsed. UpdateToolCard can still force it open
    ''' for errors.
    ''' </summary>
    Private Sub ToggleToolCard(Card As PCLXToolCardWidget)
        If Card Is Nothing OrElse Card.Body Is Nothing Then Exit Sub
        Card.Body.Visibility =
            If(Card.Body.Visibility = Visibility.Visible, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Refreshes a known card from a newer copy of the call. Calls whose Id was never carded are
    ''' ignored. Example: a result of 5000 characters shows its first 4000, a line break and the
    ''' truncation marker.
    ''' </summary>
    Private Sub UpdateToolCard(ToolCall As PCLXAiToolCall)
        If ToolCall Is Nothing Then Exit Sub
        Dim Card As PCLXToolCardWidget = Nothing
        If Not _ToolCards.TryGetValue(ToolCall.Id, Card) OrElse Card Is Nothing Then Exit Sub
        Card.ToolCall = ToolCall
        Card.Head.Text = BuildToolHeadText(ToolCall)
        Dim Body = If(ToolCall.Result, "")
        If Body = "" Then Body = "（没有输出）"
        If Body.Length > 4000 Then Body = Body.Substring(0, 4000) & vbCrLf & "……（已截断）"
        Card.Body.Text = Body
        ' Errors and denials turn the head red and open the body so the reason is visible without
        ' a click. "done" restores the accent colour, and other statuses keep the current colour.
        If ToolCall.IsError OrElse ToolCall.Status = "denied" Then
            Card.Head.Foreground = ResBrush("ColorBrushRedDark")
            Card.Body.Visibility = Visibility.Visible
        ElseIf ToolCall.Status = "done" Then
            Card.Head.Foreground = ResBrush("ColorBrush2")
        End If
        ScrollChatToEnd()
    End Sub

    ''' <summary>
    ''' Builds the one-line card header: a status mark, the tool name and the arguments flattened to
    ''' one line. Example: a 200-character argument string becomes its first 140 characters followed
    ''' by "…".
    ''' </summary>
    Private Function BuildToolHeadText(ToolCall As PCLXAiToolCall) As String
        Dim Mark = "…"
        Select Case If(ToolCall.Status, "")
            Case "running" : Mark = "…"
            Case "done" : Mark = "✓"
            Case "failed" : Mark = "✗"
            Case "denied" : Mark = "⛔"
            Case "canceled" : Mark = "■"
            Case Else : Mark = "▸"
        End Select
        Dim Args = If(ToolCall.Arguments, "").Replace(vbCrLf, " ").Replace(vbLf, " ").Trim()
        If Args.Length > 140 Then Args = Args.Substring(0, 140) & "…"
        Return $"{Mark} 工具 {ToolCall.Name}   {Args}"
    End Function

    Private Sub BtnSend_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSend.Click
        ' _Busy is checked here and again in SendText, because Enter bypasses this button.
        If _Busy Then Exit Sub
        SendCurrentInput()
    End Sub

    Private Sub SendCurrentInput()
        ' Trims the input, so whitespace-only text counts as empty and is refused.
        Dim Text = TextInput.Text.Trim()
        If Text = "" Then
            Hint("请输入内容。", HintType.Red, True)
            Exit Sub
        End If
        SendText(Text, True)
    End Sub

    Private Sub TextInput_KeyDown(sender As Object, e As KeyEventArgs) Handles TextInput.KeyDown
        ' Enter sends and Shift+Enter is left to the TextBox, which makes a new line there if the
        ' control accepts returns. Enter is always marked handled, so it never inserts a line even
        ' while busy.
        If e.Key = Key.Enter AndAlso Not Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
            e.Handled = True
            If Not _Busy Then SendCurrentInput()
        End If
    End Sub

    ''' <summary>
    ''' The entry point for every user-initiated send. It checks login, a running sub-agent and
    ''' model availability, records and saves the user message, draws it, and only then starts the
    ''' run, so the message is stored even if the run fails.
    ''' </summary>
    Private Sub SendText(Text As String, ClearInput As Boolean)
        If _Busy OrElse String.IsNullOrWhiteSpace(Text) Then Exit Sub
        If Not ModPCLX.IsLoggedIn Then
            SetBanner("未登录：AI 对话需要登录 PCL-X 账户（更多 → 账户中心）。登录后返回本页即可使用。", True)
            Exit Sub
        End If
        ' The sub-conversation's run writes its note into this conversation when it ends.
        If _SubRunning AndAlso _Current Is _SubParent Then
            Hint("子对话正在运行，请等待它完成后再在此会话中发送。", HintType.Red, True)
            Exit Sub
        End If
        Dim Model = GetSelectedModel()
        If Model Is Nothing Then
            SetBanner("服务器未连接：还没有可用的模型列表。请点击「重试连接」。", True)
            Exit Sub
        End If
        Dim IsFirst = (_Current Is Nothing OrElse _Current.Messages Is Nothing OrElse _Current.Messages.Count = 0)
        If _Current Is Nothing Then
            ' The title is cut to 18 characters before line breaks are replaced. Example:
            ' "hello\r\nworld" keeps 12 characters and becomes "hello  world".
            Dim Title = Text.Substring(0, Math.Min(18, Text.Length)).Replace(vbCrLf, " ").Replace(vbLf, " ")
            _Current = ModPCLXAiStore.NewConversation(Model.Id, Title, "chat")
            _Conversations.Insert(0, _Current)
            IsFirst = True
        End If
        ' The conversation always takes the currently selected model, so switching models
        ' mid-conversation changes what later runs use.
        If _Current.Model <> Model.Id Then _Current.Model = Model.Id
        ' Replaces only an empty title or the default title set by BtnNewChat, so user-visible
        ' titles from earlier messages stay.
        If String.IsNullOrWhiteSpace(_Current.Title) OrElse _Current.Title = "新对话" Then
            Dim Title = Text.Substring(0, Math.Min(18, Text.Length)).Replace(vbCrLf, " ").Replace(vbLf, " ")
            _Current.Title = If(String.IsNullOrWhiteSpace(Title), "新对话", Title)
        End If
        If ClearInput Then TextInput.Text = ""
        Dim UserMsg As New PCLXAiMessage With {
            .Role = "user", .Content = Text, .CreatedAt = Date.Now
        }
        _Current.Messages.Add(UserMsg)
        ModPCLXAiStore.SaveConversation(_Current, False)
        ' For the first message the panel still holds the welcome card, so it is cleared before
        ' the user bubble is added.
        If IsFirst Then
            PanMessages.Children.Clear()
            _ToolCards.Clear()
        End If
        AddUserBubble(Text)
        RenderConversationList()
        StartAgentRun(Model)
    End Sub

    ''' <summary>
    ''' Starts one agent run for _Current on a worker task. It sets _Busy and a new token first, so
    ''' the buttons lock before any callback can arrive.
    ''' </summary>
    Private Sub StartAgentRun(Model As PCLXAiModel)
        If Model Is Nothing OrElse _Current Is Nothing Then Exit Sub
        _Busy = True
        _RoundNumber = 0
        _StreamBlock = Nothing
        _StreamBuilder.Clear()
        _Cts = New System.Threading.CancellationTokenSource
        UpdateBusyState()
        SetStatus("正在请求模型…")
        Dim Options As New PCLXAgentOptions With {
            .Model = Model.Id,
            .PermissionMode = GetPermissionMode(),
            .MaxRounds = If(_Settings Is Nothing, 12, _Settings.MaxRounds),
            .EnableTools = (Model.Capabilities Is Nothing OrElse Model.Capabilities.Count = 0 OrElse Model.Supports("tools")),
            .CancellationToken = _Cts.Token
        }
        ' The conversation is captured into a local before the task starts, so opening another
        ' conversation later cannot redirect this run.
        Dim Conversation = _Current
        Dim Callbacks = BuildAgentCallbacks()
        Task.Run(Sub()
                     Try
                         Dim Result = ModPCLXAgent.Run(Conversation, Options, Callbacks)
                         ' Exactly one of the two finish handlers runs per run, and each one
                         ' clears _Busy, so the page never stays locked after the agent returns or
                         ' throws.
                         RunInUi(Sub() FinishAgentRun(Result), False)
                     Catch ex As Exception
                         RunInUi(Sub() FinishAgentRunError(ex), False)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Wraps every agent event in RunInUi, so the agent can raise events from its worker thread
    ''' while all drawing happens on the UI side.
    ''' </summary>
    Private Function BuildAgentCallbacks() As PCLXAgentCallbacks
        Return New PCLXAgentCallbacks With {
            .OnRoundStart = Sub(RoundNumber As Integer)
                                RunInUi(Sub()
                                            ' Each round starts its own assistant bubble, so the
                                            ' text of a multi-round reply is split across bubbles
                                            ' with tool cards between them.
                                            _RoundNumber = RoundNumber
                                            BeginAssistantStream()
                                        End Sub, False)
                            End Sub,
            .OnDelta = Sub(Chunk As String)
                           RunInUi(Sub() AppendStreamDelta(Chunk), False)
                       End Sub,
            .OnUsage = Sub(Usage As PCLXAiUsage)
                           RunInUi(Sub()
                                       ' Only a positive balance updates the label here, while
                                       ' FinishAgentRun also shows a balance of zero.
                                       If Usage IsNot Nothing AndAlso Usage.Balance > 0 Then
                                           LabPoints.Text = "积分：" & Usage.Balance.ToString()
                                       End If
                                   End Sub, False)
                       End Sub,
            .OnToolCallStarted = Sub(ToolCall As PCLXAiToolCall)
                                     RunInUi(Sub() AddToolCard(ToolCall), False)
                                 End Sub,
            .OnToolCallFinished = Sub(ToolCall As PCLXAiToolCall)
                                      RunInUi(Sub() UpdateToolCard(ToolCall), False)
                                  End Sub,
            .OnStatus = Sub(Status As String)
                            RunInUi(Sub() SetStatus(Status), False)
                        End Sub
        }
    End Function

    ''' <summary>
    ''' Opens a new assistant bubble for the current round and points _StreamBlock at it. The
    ''' builder is cleared so the round's text starts empty.
    ''' </summary>
    Private Sub BeginAssistantStream()
        _StreamBuilder.Clear()
        Dim Bubble As New Border With {
            .HorizontalAlignment = HorizontalAlignment.Left, .MaxWidth = 600,
            .Margin = New Thickness(0, 6, 40, 6), .Padding = New Thickness(12, 9, 12, 9),
            .CornerRadius = New CornerRadius(10, 10, 10, 2),
            .Background = ResBrush("ColorBrushGray8"), .BorderBrush = ResBrush("ColorBrushGray6"),
            .BorderThickness = New Thickness(1)
        }
        _StreamBlock = New TextBlock With {
            .TextWrapping = TextWrapping.Wrap, .FontSize = 13.5, .LineHeight = 21,
            .Foreground = ResBrush("ColorBrush1")
        }
        Bubble.Child = _StreamBlock
        PanMessages.Children.Add(Bubble)
        ScrollChatToEnd()
    End Sub

    Private Sub AppendStreamDelta(Chunk As String)
        If String.IsNullOrEmpty(Chunk) Then Exit Sub
        ' Chunks that arrive without a round-start event still get a bubble, which is created
        ' lazily here.
        If _StreamBlock Is Nothing Then BeginAssistantStream()
        _StreamBuilder.Append(Chunk)
        ' The whole accumulated text is rewritten on every chunk, not appended to the control.
        _StreamBlock.Text = _StreamBuilder.ToString()
        ScrollChatToEnd()
    End Sub

    ''' <summary>
    ''' Unlocks the page and reports the outcome. Cancellation is checked before the error message,
    ''' so a stop that also carries an error text is reported as a stop. Example: 3 rounds, 5
    ''' credits and a balance of 120 produce "完成 · 3 轮 · 本次消耗 5 积分，余额 120 积分".
    ''' </summary>
    Private Sub FinishAgentRun(AgentResult As PCLXAgentResult)
        _Busy = False
        _Cts = Nothing
        UpdateBusyState()
        If AgentResult Is Nothing Then
            SetStatus("已结束。")
            Exit Sub
        End If
        If AgentResult.IsCanceled Then
            SetStatus("已停止生成。")
            AddSystemNote("已停止生成。")
        ElseIf Not String.IsNullOrWhiteSpace(AgentResult.ErrorMessage) Then
            SetStatus(AgentResult.ErrorMessage)
            AddSystemNote("⚠ " & AgentResult.ErrorMessage)
            Hint(AgentResult.ErrorMessage, HintType.Red, True)
        Else
            Dim Summary = "完成"
            If AgentResult.Rounds > 1 Then Summary &= $" · {AgentResult.Rounds} 轮"
            If AgentResult.Credits > 0 Then Summary &= $" · 本次消耗 {AgentResult.Credits} 积分"
            ' A negative Balance means no balance is known, so the part is left out.
            If AgentResult.Balance >= 0 Then Summary &= $"，余额 {AgentResult.Balance} 积分"
            SetStatus(Summary)
            If AgentResult.ToolCalls IsNot Nothing AndAlso AgentResult.ToolCalls.Count > 0 Then
                AddSystemNote($"本次共调用工具 {AgentResult.ToolCalls.Count} 次。")
            End If
        End If
        If AgentResult.Balance >= 0 Then LabPoints.Text = "积分：" & AgentResult.Balance.ToString()
        ' Afterwards the account, task panel and list are refreshed, because a run can change
        ' points, tasks and conversation subtitles.
        RefreshAccountAsync()
        RefreshTasks()
        RenderConversationList()
        ScrollChatToEnd()
    End Sub

    ''' <summary>
    ''' Handles an exception thrown out of the agent. Only network, authorization and
    ''' insufficient-points errors also raise the banner, since those need user action outside this
    ''' page.
    ''' </summary>
    Private Sub FinishAgentRunError(ex As Exception)
        _Busy = False
        _Cts = Nothing
        UpdateBusyState()
        Dim Msg = FriendlyError(ex)
        SetStatus("请求失败：" & Msg)
        AddSystemNote("⚠ 请求失败：" & Msg)
        Dim pex = TryCast(ex, ModPCLX.PCLXException)
        If pex IsNot Nothing Then
            If pex.Code = "NETWORK" OrElse pex.Code = "UNAUTHORIZED" OrElse pex.Code = "INSUFFICIENT_POINTS" Then
                SetBanner(Msg, True)
            End If
        End If
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnStop.Click
        ' No token means no main run. The sub-agent has no token, so this button cannot stop it.
        If _Cts Is Nothing Then Exit Sub
        Try
            _Cts.Cancel()
            SetStatus("正在停止…")
            ' Disabled at once so repeated clicks are ignored. UpdateBusyState sets it again when
            ' the run finishes.
            BtnStop.IsEnabled = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Applies _Busy and _SubRunning to every action button. It must be called after any change to
    ''' either flag.
    ''' </summary>
    Private Sub UpdateBusyState()
        BtnSend.IsEnabled = Not _Busy
        BtnNewChat.IsEnabled = Not _Busy
        BtnCrash.IsEnabled = Not _Busy
        ' The sub-agent button also waits for a running sub-agent, while the other buttons depend
        ' only on _Busy.
        BtnSubAgent.IsEnabled = Not _Busy AndAlso Not _SubRunning
        BtnStop.IsEnabled = _Busy
    End Sub

    ''' <summary>
    ''' This run uses CancellationToken.None, so Stop cannot end it. _SubRunning allows only one at
    ''' a time. _Busy is not set, so the main chat stays usable meanwhile in other conversations.
    ''' </summary>
    Private Sub BtnSubAgent_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSubAgent.Click
        If _Busy Then
            Hint("请等待当前回复完成后再创建子对话。", HintType.Red, True)
            Exit Sub
        End If
        If _SubRunning Then
            Hint("已有子对话在运行，请稍候。", HintType.Red, True)
            Exit Sub
        End If
        If Not ModPCLX.IsLoggedIn Then
            SetBanner("未登录：创建子对话需要登录 PCL-X 账户。", True)
            Exit Sub
        End If
        Dim Model = GetSelectedModel()
        If Model Is Nothing Then
            SetBanner("服务器未连接：没有可用模型。", True)
            Exit Sub
        End If
        Dim TaskText As String = TextSubTask.Text.Trim()
        If TaskText = "" Then
            Hint("请先填写子任务描述。", HintType.Red, True)
            Exit Sub
        End If
        ' Without an open conversation a new one is created in memory and listed. It is not saved
        ' here and is passed as the parent to CreateSubAgent.
        If _Current Is Nothing Then
            _Current = ModPCLXAiStore.NewConversation(Model.Id, "新对话", "chat")
            _Conversations.Insert(0, _Current)
            RenderConversationList()
        End If
        TextSubTask.Text = ""
        ' Set before the task starts, so SendText already refuses sends into the parent before the
        ' sub-agent writes anything.
        _SubRunning = True
        _SubParent = _Current
        UpdateBusyState()
        LabSubHint.Text = "子对话运行中…"
        SetStatus("子对话运行中…")
        RefreshTasks()
        Dim Conversation = _Current
        Dim Title = TaskText.Substring(0, Math.Min(18, TaskText.Length)).Replace(vbCrLf, " ").Replace(vbLf, " ")
        Dim Options As New PCLXAgentOptions With {
            .Model = Model.Id,
            .PermissionMode = GetPermissionMode(),
            .MaxRounds = If(_Settings Is Nothing, 12, _Settings.MaxRounds),
            .EnableTools = (Model.Capabilities Is Nothing OrElse Model.Capabilities.Count = 0 OrElse Model.Supports("tools")),
            .CancellationToken = System.Threading.CancellationToken.None
        }
        ' Only status events are wired, and they go to the sub-agent hint label, so the sub-run's
        ' text and tool calls are not drawn in the main panel.
        Dim Callbacks As New PCLXAgentCallbacks With {
            .OnStatus = Sub(Status As String)
                            RunInUi(Sub() LabSubHint.Text = "子对话：" & Status, False)
                        End Sub
        }
        Task.Run(Sub()
                     Try
                         Dim Result = ModPCLXAgent.CreateSubAgent(Conversation, Title, TaskText, Options, Callbacks)
                         RunInUi(Sub()
                                     _SubRunning = False
                                     UpdateBusyState()
                                     If Result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Result.ErrorMessage) Then
                                         LabSubHint.Text = "子对话失败：" & Result.ErrorMessage
                                     Else
                                         LabSubHint.Text = "子对话完成，结果已汇总到主对话。"
                                     End If
                                     ' Compared by reference, so the parent is redrawn only if it
                                     ' is still the open conversation. Otherwise the result shows
                                     ' up when it is next opened.
                                     If _Current Is Conversation Then RenderMessages(Conversation)
                                     RenderConversationList()
                                     RefreshTasks()
                                     RefreshAccountAsync()
                                     ScrollChatToEnd()
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub()
                                     _SubRunning = False
                                     UpdateBusyState()
                                     LabSubHint.Text = "子对话失败：" & FriendlyError(ex)
                                     RefreshTasks()
                                     Hint("子对话失败：" & FriendlyError(ex), HintType.Red, True)
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Shows at most 12 tasks, in the order ListTasks returns them. Errors are logged rather than
    ''' thrown, because this is called from finish paths that must complete.
    ''' </summary>
    Private Sub RefreshTasks()
        Try
            PanTasks.Children.Clear()
            Dim Tasks As List(Of PCLXAgentTask) = ModPCLXAgent.ListTasks().Take(12).ToList()
            If Tasks.Count = 0 Then
                PanTasks.Children.Add(New TextBlock With {
                    .Text = "暂无任务。创建子对话后，任务状态会显示在这里。",
                    .FontSize = 11.5, .TextWrapping = TextWrapping.Wrap,
                    .Foreground = ResBrush("ColorBrushGray3"), .Margin = New Thickness(2, 4, 2, 4)
                })
                Exit Sub
            End If
            For Each Task In Tasks
                Dim Border As New Border With {.Margin = New Thickness(0, 0, 0, 5), .Padding = New Thickness(8, 6, 8, 6),
                                               .CornerRadius = New CornerRadius(4), .Background = ResBrush("ColorBrushGray8")}
                Dim Stack As New StackPanel
                Dim TitleText As New TextBlock With {
                    .Text = $"{Task.StatusSymbol} {Task.Title}",
                    .FontSize = 12, .FontWeight = FontWeights.SemiBold, .TextWrapping = TextWrapping.Wrap,
                    .Foreground = ResBrush(If(Task.Status = "failed", "ColorBrushRedDark", "ColorBrush1"))
                }
                Dim InfoText As New TextBlock With {
                    .Text = $"{Task.DisplayStatus} · {Task.UpdatedAt:HH:mm}" & (If(String.IsNullOrWhiteSpace(Task.ErrorMessage), "", " · " & Task.ErrorMessage)),
                    .FontSize = 10.5, .TextWrapping = TextWrapping.Wrap,
                    .Foreground = ResBrush("ColorBrushGray3"), .Margin = New Thickness(0, 2, 0, 0)
                }
                Stack.Children.Add(TitleText)
                Stack.Children.Add(InfoText)
                Border.Child = Stack
                PanTasks.Children.Add(Border)
            Next
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X AI 任务面板刷新失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Scans for crash reports off the UI thread, then opens a new "crash" conversation whose first
    ''' user message contains the report, and runs the agent on it.
    ''' </summary>
    Private Sub BtnCrash_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnCrash.Click
        If _Busy Then
            Hint("请等待当前回复完成。", HintType.Red, True)
            Exit Sub
        End If
        If Not ModPCLX.IsLoggedIn Then
            SetBanner("未登录：崩溃分析需要登录 PCL-X 账户（更多 → 账户中心）。", True)
            Exit Sub
        End If
        Dim Model = GetSelectedModel()
        If Model Is Nothing Then
            SetBanner("服务器未连接：没有可用模型，无法进行崩溃分析。", True)
            Exit Sub
        End If
        SetStatus("正在扫描崩溃报告…")
        Task.Run(Sub()
                     Try
                         Dim Report = ModPCLXTool.ScanCrashReports("")
                         RunInUi(Sub()
                                     ' A missing report or one beginning with the "错误：" prefix is
                                     ' treated as no report, and the text is still shown in the
                                     ' status line.
                                     If Report Is Nothing OrElse Report.StartsWith("错误：", StringComparison.Ordinal) Then
                                         SetStatus(If(Report, "没有找到崩溃报告。"))
                                         Hint("没有找到可分析的崩溃报告（crash-reports/*.txt）。", HintType.Red, True)
                                         Exit Sub
                                     End If
                                     ' A chat sent while the scan ran may have started a run, and a
                                     ' second run must not start beside it.
                                     If _Busy Then
                                         Hint("请等待当前回复完成。", HintType.Red, True)
                                         Exit Sub
                                     End If
                                     ' The title carries the month, day and time, so repeated
                                     ' analyses stay distinguishable in the list.
                                     Dim Conv As PCLXAiConversation = ModPCLXAiStore.NewConversation(Model.Id, $"崩溃分析 {Date.Now:MM-dd HH:mm}", "crash")
                                     Conv.Messages.Add(New PCLXAiMessage With {
                                         .Role = "user", .CreatedAt = Date.Now,
                                         .Content = "请分析以下崩溃报告，说明崩溃原因，并给出可执行的修复步骤。需要读取文件或执行命令时请调用工具。" & vbCrLf & vbCrLf & Report
                                     })
                                     ModPCLXAiStore.SaveConversation(Conv, False)
                                     _Conversations.Insert(0, Conv)
                                     ' Runs only after the _Busy check above, so
                                     ' OpenConversation's own busy guard passes and _Current
                                     ' becomes this conversation before StartAgentRun reads it.
                                     OpenConversation(Conv, True)
                                     SetBanner("", False)
                                     StartAgentRun(Model)
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub() SetStatus("扫描崩溃报告失败：" & ex.Message), False)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Any stored value other than "allow_all", including a missing setting, falls back to Ask.
    ''' </summary>
    Private Function GetPermissionMode() As PCLXPermissionMode
        If _Settings IsNot Nothing AndAlso _Settings.PermissionMode = "allow_all" Then Return PCLXPermissionMode.AllowAll
        Return PCLXPermissionMode.Ask
    End Function

    Private Sub SetPermissionCombo(Mode As String)
        If CmbPermission Is Nothing Then Exit Sub
        ' Index 1 is the "allow_all" entry and index 0 is "ask". CmbPermission_SelectionChanged
        ' relies on the same mapping.
        CmbPermission.SelectedIndex = If(Mode = "allow_all", 1, 0)
    End Sub

    Private Sub CmbPermission_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CmbPermission.SelectionChanged
        ' During initialization _Settings is still Nothing, so early selection events neither save
        ' settings nor touch the status line.
        If _Settings Is Nothing Then Exit Sub
        _Settings.PermissionMode = If(CmbPermission.SelectedIndex = 1, "allow_all", "ask")
        ModPCLXAiStore.SaveSettings(_Settings)
        Dim ModeTitle = If(_Settings.PermissionMode = "allow_all", "AllowAll（自动允许高危操作，敏感路径会二次警告）", "Ask（高危操作弹窗确认）")
        SetStatus("权限模式：" & ModeTitle)
    End Sub

    ''' <summary>
    ''' Null text clears the label. Failures are swallowed so that status updates from callbacks
    ''' cannot throw.
    ''' </summary>
    Private Sub SetStatus(Text As String)
        Try
            If LabStatus IsNot Nothing Then LabStatus.Text = If(Text, "")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Empty text hides the banner. Otherwise IsError selects the yellow theme over the blue one,
    ''' and the banner is shown.
    ''' </summary>
    Private Sub SetBanner(Text As String, Optional IsError As Boolean = False)
        Try
            If HintBanner Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(Text) Then
                HintBanner.Visibility = Visibility.Collapsed
            Else
                HintBanner.Text = Text
                HintBanner.Theme = If(IsError, MyHint.Themes.Yellow, MyHint.Themes.Blue)
                HintBanner.Visibility = Visibility.Visible
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds a bordered clickable label. Highlight switches the background, border and text to the
    ''' accent brushes. Callers attach their own click handlers.
    ''' </summary>
    Private Function CreateFlatButton(Text As String, Highlight As Boolean) As Border
        Return New Border With {
            .CornerRadius = New CornerRadius(3), .Padding = New Thickness(12, 5, 12, 5),
            .Margin = New Thickness(0, 0, 8, 8), .Cursor = Cursors.Hand,
            .Background = ResBrush(If(Highlight, "ColorBrush6", "ColorBrushGray8")),
            .BorderBrush = ResBrush(If(Highlight, "ColorBrush2", "ColorBrush1")),
            .BorderThickness = New Thickness(1),
            .Child = New TextBlock With {
                .Text = Text, .FontSize = 12.5,
                .Foreground = ResBrush(If(Highlight, "ColorBrush2", "ColorBrush1")),
                .HorizontalAlignment = HorizontalAlignment.Center
            }
        }
    End Function

    Private Sub ScrollChatToEnd()
        Try
            PanChatScroll.ScrollToEnd()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a theme brush by key and falls back to gray when the key is missing or is not a
    ''' brush, so a missing resource never stops a control from being built.
    ''' </summary>
    Private Function ResBrush(Key As String) As Brush
        Try
            Dim b = TryCast(FindResource(Key), Brush)
            If b IsNot Nothing Then Return b
        Catch
        End Try
        Return Brushes.Gray
    End Function

    ''' <summary>
    ''' Turns an exception into text for the user. Plain exceptions keep their Message. Service
    ''' exceptions with a known code get a fixed hint, and unknown codes use their message or a
    ''' generic retry text.
    ''' </summary>
    Private Shared Function FriendlyError(ex As Exception) As String
        If ex Is Nothing Then Return "未知错误"
        Dim pex = TryCast(ex, ModPCLX.PCLXException)
        If pex Is Nothing Then Return ex.Message
        Select Case If(pex.Code, "")
            Case "UNAUTHORIZED" : Return "登录已过期或未登录，请重新登录 PCL-X 账户。"
            ' Keeps the server's message and appends where to top up points.
            Case "INSUFFICIENT_POINTS" : Return pex.Message & "（可到「积分充值」充值）"
            Case "NETWORK" : Return "无法连接 PCL-X 服务器，请检查网络后重试。"
            Case "RATE_LIMIT" : Return "请求太频繁，请稍后再试。"
            Case Else : Return If(String.IsNullOrEmpty(pex.Message), "请求失败，请稍后再试。", pex.Message)
        End Select
    End Function

End Class
