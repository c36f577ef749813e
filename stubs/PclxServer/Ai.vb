' Stand-in for the AI backend and the PCL-X API's AI parts: the model list, streaming (SSE) and non-stream chat
' driven by one plain stand-in model that computes its answer from the request, image and video tasks, the cloud
' sync of conversations, and the web_search / web_fetch proxies.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class StandInServer

    ''' <summary>How many coming chat requests fail with HTTP 503 (a test sets it to check the client's retry).</summary>
    Public Property FailNextChats As Integer = 0
    ''' <summary>How long a streamed answer pauses after its first frame (a test sets it to stop a run mid-stream).</summary>
    Public Property StallStreamMs As Integer = 0
    ''' <summary>When set, a streamed chat request gets its answer whole, as {ok, data: "text"} (a test sets it).</summary>
    Public Property WholeReplies As Boolean = False

    Private ReadOnly _AiConversations As New Dictionary(Of String, JObject)
    Private ReadOnly _AiTasks As New Dictionary(Of String, JObject)

    Private Shared Function ModelList() As JArray
        Return New JArray(New JObject(New JProperty("id", "standin-chat"), New JProperty("name", "Stand-in 对话模型"), New JProperty("provider", "local"),
            New JProperty("capabilities", New JArray("chat", "tools")), New JProperty("inputPerMTok", 0), New JProperty("outputPerMTok", 0), New JProperty("multiplier", 1)),
            New JObject(New JProperty("id", "standin-image"), New JProperty("name", "Stand-in 绘图"), New JProperty("provider", "local"),
            New JProperty("capabilities", New JArray("image")), New JProperty("pricePerImage", 0.02)))
    End Function

    ''' <summary>
    ''' The stand-in model: a tool result is quoted; "tool_name {json}" from the user calls that offered tool;
    ''' a request for a JSON array of plans gets three plans made from the requirement; anything else is
    ''' the user's text set in Markdown. Returns the text and the tool calls (possibly empty).
    ''' </summary>
    Public Shared Function StandInModel(Request As JObject) As Tuple(Of String, JArray)
        Dim Messages = CType(Request("messages"), JArray)
        Dim Last = Messages.Last
        Dim Calls As New JArray()
        If Last.Value(Of String)("role") = "tool" Then
            Dim Result = Last.Value(Of String)("content")
            If Result.Length > 1500 Then Result = Result.Substring(0, 1500) & "……"
            Return Tuple.Create("工具返回了结果：" & vbLf & vbLf & "> " & Result.Replace(vbLf, vbLf & "> "), Calls)
        End If
        Dim SystemText = If(Messages.FirstOrDefault(Function(M) M.Value(Of String)("role") = "system")?.Value(Of String)("content"), "")
        Dim UserText = If(Messages.LastOrDefault(Function(M) M.Value(Of String)("role") = "user")?.Value(Of String)("content"), "").Trim()
        If SystemText.Contains("JSON 数组") Then Return Tuple.Create(PlansFor(UserText.Replace("模组需求：", "").Trim()), Calls)
        Dim Offered = If(TryCast(Request("tools"), JArray), New JArray()).Select(Function(T) T.SelectToken("function.name")?.ToString()).ToList()
        Dim CallMatch = Regex.Match(UserText, "^([a-z_]+)\s*(\{[\s\S]*\})$")
        If CallMatch.Success AndAlso Offered.Contains(CallMatch.Groups(1).Value) Then
            Try
                Dim Arguments = JObject.Parse(CallMatch.Groups(2).Value).ToString(Formatting.None)
                Calls.Add(New JObject(New JProperty("id", "call_" & Guid.NewGuid().ToString("N")), New JProperty("type", "function"),
                    New JProperty("function", New JObject(New JProperty("name", CallMatch.Groups(1).Value), New JProperty("arguments", Arguments)))))
                Return Tuple.Create($"调用工具 {CallMatch.Groups(1).Value}。", Calls)
            Catch
            End Try
        End If
        Return Tuple.Create("**你说：**" & vbLf & vbLf & "> " & UserText.Replace(vbLf, vbLf & "> "), Calls)
    End Function

    Private Shared Function PlansFor(Requirement As String) As String
        Dim Brief = If(Requirement.Length > 20, Requirement.Substring(0, 20), Requirement)
        Dim Plans As New JArray()
        Dim Kinds = {Tuple.Create("轻量", 200), Tuple.Create("标准", 400), Tuple.Create("完整", 700)}
        For Each Kind In Kinds
            Plans.Add(New JObject(New JProperty("title", $"{Kind.Item1}方案：{Brief}"), New JProperty("summary", $"以{Kind.Item1}规模实现「{Requirement}」"),
                New JProperty("estimatedCredits", Kind.Item2),
                New JProperty("steps", New JArray("需求分析：" & Brief, "搭建开发环境", "生成代码与资源", "编译打包", "安装测试"))))
        Next
        Return Plans.ToString(Formatting.None)
    End Function

    ''' <summary>Takes the answer's credits from the user's points; at least 1, one more per 2000 characters.</summary>
    Private Function ChargeChat(User As UserRecord, Request As JObject, Content As String) As JObject
        Dim PromptChars = Request("messages").ToString(Formatting.None).Length
        Dim Credits = 1 + (PromptChars + Content.Length) \ 2000
        If User.Points < Credits Then Throw New ApiError("INSUFFICIENT_POINTS", "积分不足，请先充值")
        ChangePoints(User, -Credits, "AI 对话")
        Return New JObject(New JProperty("prompt_tokens", PromptChars \ 4), New JProperty("completion_tokens", Content.Length \ 4 + 1),
                           New JProperty("credits", Credits), New JProperty("balance", User.Points))
    End Function

    Private Sub WriteChat(C As RequestContext)
        If FailNextChats > 0 Then
            FailNextChats -= 1
            WriteBytes(C.Http, 503, "application/json", Encoding.UTF8.GetBytes("{""error"":""上游模型暂时不可用""}"))
            Return
        End If
        Dim Answer = StandInModel(C.Body)
        Dim Usage = ChargeChat(C.User, C.Body, Answer.Item1)
        If WholeReplies Then
            WriteJson(C.Http, 200, New JObject(New JProperty("ok", True), New JProperty("data", Answer.Item1)))
            Return
        End If
        If Not C.Body.Value(Of Boolean)("stream") Then
            WriteJson(C.Http, 200, New JObject(New JProperty("ok", True), New JProperty("data", New JObject(New JProperty("content", Answer.Item1), New JProperty("usage", Usage)))))
            Return
        End If
        Dim Frames As New List(Of JObject)
        Dim Text = Answer.Item1
        Dim Size = Math.Max(1, CInt(Math.Ceiling(Text.Length / 4)))
        For Offset = 0 To Text.Length - 1 Step Size
            Frames.Add(New JObject(New JProperty("choices", New JArray(New JObject(New JProperty("index", 0),
                New JProperty("delta", New JObject(New JProperty("content", Text.Substring(Offset, Math.Min(Size, Text.Length - Offset))))))))))
        Next
        ' Each tool call is sent as OpenAI-style fragments: its name with empty arguments, then the arguments in two pieces.
        For Index = 0 To Answer.Item2.Count - 1
            Dim ToolCall = Answer.Item2(Index)
            Dim Arguments = ToolCall.SelectToken("function.arguments").ToString()
            Dim Half = Arguments.Length \ 2
            For Each Piece In {New JObject(New JProperty("index", Index), New JProperty("id", ToolCall("id")), New JProperty("type", "function"),
                                   New JProperty("function", New JObject(New JProperty("name", ToolCall.SelectToken("function.name")), New JProperty("arguments", "")))),
                               New JObject(New JProperty("index", Index), New JProperty("function", New JObject(New JProperty("arguments", Arguments.Substring(0, Half))))),
                               New JObject(New JProperty("index", Index), New JProperty("function", New JObject(New JProperty("arguments", Arguments.Substring(Half)))))}
                Frames.Add(New JObject(New JProperty("choices", New JArray(New JObject(New JProperty("index", 0), New JProperty("delta", New JObject(New JProperty("tool_calls", New JArray(Piece)))))))))
            Next
        Next
        Frames.Add(New JObject(New JProperty("choices", New JArray()), New JProperty("usage", Usage)))
        C.Http.Response.StatusCode = 200
        C.Http.Response.ContentType = "text/event-stream; charset=utf-8"
        C.Http.Response.SendChunked = True
        Dim Output = C.Http.Response.OutputStream
        For Each Frame In Frames.Select(Function(F) "data: " & F.ToString(Formatting.None)).Append("data: [DONE]")
            Dim Bytes = Encoding.UTF8.GetBytes(Frame & vbLf & vbLf)
            Output.Write(Bytes, 0, Bytes.Length)
            Output.Flush()
            Threading.Thread.Sleep(StallStreamMs)
            StallStreamMs = 0
        Next
        C.Http.Response.Close()
    End Sub

    ''' <summary>An image or video task; the stand-in renders a poster (SVG) of the prompt at once.</summary>
    Private Function AddAiTask(C As RequestContext, Kind As String, Count As Integer, Cost As Integer, Extra As JObject) As JObject
        If C.Str("prompt") = "" Then Throw New ApiError("VALIDATION", "请填写提示词")
        If C.User.Points < Cost Then Throw New ApiError("INSUFFICIENT_POINTS", "积分不足，请先充值")
        ChangePoints(C.User, -Cost, If(Kind = "image", "AI 绘图", "AI 视频"))
        Dim Id = "task_" & (_AiTasks.Count + 1)
        Dim Results As New JArray()
        For i = 1 To Count
            Dim Name = $"ai/{Id}_{i}.svg"
            _Files(Name) = Encoding.UTF8.GetBytes($"<svg xmlns=""http://www.w3.org/2000/svg"" width=""512"" height=""512""><rect width=""512"" height=""512"" fill=""#dde8f6""/><text x=""20"" y=""256"">{Net.WebUtility.HtmlEncode(C.Str("prompt"))}</text></svg>")
            Results.Add(New JObject(New JProperty("url", $"{BaseUrl}/files/{Name}")))
        Next
        Dim Task As New JObject(New JProperty("id", Id), New JProperty("owner", C.User.Username), New JProperty("kind", Kind), New JProperty("status", "succeeded"),
            New JProperty("prompt", C.Str("prompt")), New JProperty("credits", Cost), New JProperty("results", Results))
        Task.Merge(Extra)
        _AiTasks(Id) = Task
        Return Task
    End Function

    ''' <summary>A synced conversation (for tests and the list endpoint).</summary>
    Public Function CloudConversation(Id As String) As JObject
        SyncLock _Lock
            Dim Conversation As JObject = Nothing
            _AiConversations.TryGetValue(Id, Conversation)
            Return Conversation
        End SyncLock
    End Function

    Private Function UpsertConversation(C As RequestContext, Id As String) As JObject
        Dim Conversation As JObject = Nothing
        If Not _AiConversations.TryGetValue(Id, Conversation) Then
            Conversation = New JObject(New JProperty("id", Id), New JProperty("owner", C.User.Username), New JProperty("messages", New JArray()))
            _AiConversations(Id) = Conversation
        ElseIf Conversation.Value(Of String)("owner") <> C.User.Username Then
            Throw New ApiError("NOT_FOUND", "会话不存在")
        End If
        Return Conversation
    End Function

    Private Sub MapAi()
        Map("GET", "/api/ai/models", Function(C) ModelList())
        Map("POST", "/api/ai/chat", Function(C)
                                        WriteChat(C)
                                        Return Nothing
                                    End Function, NeedsAuth:=True, Raw:=True)
        Map("POST", "/api/ai/images",
            Function(C)
                Dim Count = Math.Max(1, Math.Min(4, If(C.Body?.Value(Of Integer?)("n"), 1)))
                Return AddAiTask(C, "image", Count, 20 * Count, New JObject(New JProperty("aspectRatio", C.Str("aspectRatio"))))
            End Function, NeedsAuth:=True)
        Map("POST", "/api/ai/videos",
            Function(C)
                Dim Duration = Math.Max(1, Math.Min(10, If(C.Body?.Value(Of Integer?)("duration"), 6)))
                Return AddAiTask(C, "video", 1, 10 * Duration, New JObject(New JProperty("duration", Duration), New JProperty("resolution", C.Str("resolution"))))
            End Function, NeedsAuth:=True)
        Map("GET", "/api/ai/tasks/([^/]+)",
            Function(C)
                Dim Task As JObject = Nothing
                If Not _AiTasks.TryGetValue(C.Arg(1), Task) OrElse Task.Value(Of String)("owner") <> C.User.Username Then Throw New ApiError("NOT_FOUND", "任务不存在")
                Return Task
            End Function, NeedsAuth:=True)
        Map("POST", "/api/ai/conversations",
            Function(C)
                Dim Conversation = UpsertConversation(C, C.Str("id"))
                For Each Key In {"title", "model", "source", "parentId", "updatedAt"}
                    Conversation(Key) = C.Str(Key)
                Next
                Return Nothing
            End Function, NeedsAuth:=True)
        Map("POST", "/api/ai/conversations/([^/]+)/messages",
            Function(C)
                UpsertConversation(C, C.Arg(1))("messages") = If(C.Body("messages"), New JArray())
                Return Nothing
            End Function, NeedsAuth:=True)
        Map("GET", "/api/ai/conversations",
            Function(C) New JArray(_AiConversations.Values.Where(Function(V) V.Value(Of String)("owner") = C.User.Username).Select(
                Function(V) New JObject(V.Properties().Where(Function(P) P.Name <> "messages" AndAlso P.Name <> "owner")) From {{"messageCount", V("messages").Count()}})), NeedsAuth:=True)
        Map("POST", "/api/ai/web_search",
            Function(C) New JObject(New JProperty("results", New JArray(SearchThreads(C.Str("q")).Take(6).Select(Function(T) New JObject(
                New JProperty("title", T.Title), New JProperty("url", $"{BaseUrl}/web/threads/{T.Id}"), New JProperty("snippet", T.Content)))))), NeedsAuth:=True)
        Map("POST", "/api/ai/web_fetch",
            Function(C)
                Dim Target As Uri = Nothing
                If Not Uri.TryCreate(C.Str("url"), UriKind.Absolute, Target) OrElse Not Target.IsLoopback Then Throw New ApiError("VALIDATION", "只能抓取本机（127.0.0.1）的网页")
                Using Client As New Net.Http.HttpClient()
                    Dim Html = Client.GetStringAsync(Target).GetAwaiter().GetResult()
                    Dim Text = Regex.Replace(Regex.Replace(Html, "<(script|style)[\s\S]*?</\1>", ""), "<[^>]+>", " ")
                    Return New JObject(New JProperty("text", Regex.Replace(Net.WebUtility.HtmlDecode(Text), "\s+", " ").Trim()))
                End Using
            End Function, NeedsAuth:=True, Locked:=False)
    End Sub

End Class
