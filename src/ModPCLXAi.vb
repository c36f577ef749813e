' Talks to the server's AI endpoints over HTTP. It fetches and caches the model list, estimates
' credit cost before a run, and sends chat requests either as one JSON call or as a streamed
' Server-Sent Events response. It also uploads and downloads conversation data. GetModels is the
' only writer of the lock-protected model cache, so FindModel and CachedModels see nothing until
' it has succeeded once. Streaming runs synchronously on the caller's thread: StreamChat builds
' the body, ExecuteStreamRequest sends it and reads lines, and ProcessStreamEvent dispatches each
' JSON frame. Text, reasoning, tool calls and usage accumulate in one PCLXAiStreamResult while the
' optional callbacks see each increment.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports MeloongCore
''' <summary>
''' PCL-X AI 模块（对接 pclx-server /api/ai/*）。
''' </summary>
Public Module ModPCLXAi

#Region "模型列表"

    ''' <summary>AI 服务根地址。</summary>
    Private ReadOnly AiBase As String = If(Environment.GetEnvironmentVariable("PCLX_AI_BASE"), "https://ai-backend.example")

    ''' <summary>
    ''' Shared model cache, Nothing until the first successful GetModels; every read and write of it
    ''' goes through _ModelsLock.
    ''' </summary>
    Private _Models As List(Of PCLXAiModel) = Nothing
    Private ReadOnly _ModelsLock As New Object()

    ''' <summary>
    ''' 当前缓存的模型列表（按 id 查找一个模型可用 FindModel）。
    ''' </summary>
    Public ReadOnly Property CachedModels As List(Of PCLXAiModel)
        Get
            ' Hands out the cached list instance itself rather than a copy, so callers share it
            ' with GetModels and FindModel.
            SyncLock _ModelsLock
                Return _Models
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' 获取 AI 模型列表。优先返回缓存；ForceRefresh 时重新拉取。
    ''' 返回的列表已解析为 PCLXAiModel。失败时抛 PCLXException。
    ''' </summary>
    Public Function GetModels(Optional ForceRefresh As Boolean = False) As List(Of PCLXAiModel)
        SyncLock _ModelsLock
            ' An empty cached list counts as no cache, so a cached zero-length result would
            ' trigger a fetch; in practice GetModels never stores one because it throws first.
            If Not ForceRefresh AndAlso _Models IsNot Nothing AndAlso _Models.Count > 0 Then
                Return _Models
            End If
        End SyncLock
        ' The lock is released while fetching, so two concurrent callers can both go to the
        ' server; whichever finishes last overwrites the cache.
        Dim Data = FetchModelsFromServer()
        Dim Parsed = ParseModels(Data)
        ' An empty parse result throws and leaves any earlier cache untouched, so a bad refresh
        ' does not wipe a good list.
        If Parsed.Count = 0 Then Throw New PCLXException("BAD_RESPONSE", "服务器没有返回可用的 AI 模型。")
        SyncLock _ModelsLock
            _Models = Parsed
        End SyncLock
        Return Parsed
    End Function

    Private Function FetchModelsFromServer() As JToken
        Using Client = CreateClient()
            ' Overrides the five-minute timeout set by CreateClient, since a model list should
            ' come back quickly.
            Client.Timeout = TimeSpan.FromSeconds(8)
            Using Request As New HttpRequestMessage(HttpMethod.Get, AiBase & "/api/ai/models")
                Request.Headers.TryAddWithoutValidation("X-PCLX-Version", ClientVersion)
                Request.Headers.TryAddWithoutValidation("X-PCLX-Device", DeviceId)
                If Not String.IsNullOrEmpty(AccessToken) Then
                    Request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
                End If
                Dim Response As HttpResponseMessage
                Try
                    ' Blocks the calling thread until headers and body arrive; any send failure,
                    ' including the timeout, is rethrown as a NETWORK error carrying the
                    ' underlying message.
                    Response = Client.SendAsync(Request).GetAwaiter().GetResult()
                Catch ex As Exception
                    Throw New PCLXException("NETWORK", "无法连接 PCL-X 服务器，请检查网络：" & ex.Message)
                End Try
                Using Response
                    Dim Raw As String = ""
                    Try
                        ' A failed body read leaves Raw empty, which then falls through either to
                        ' ParseErrorResponse's HTTP-status message or to the BAD_RESPONSE catch
                        ' below.
                        Raw = Response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    Catch
                    End Try
                    If Not Response.IsSuccessStatusCode Then
                        ' Status code and error body are turned into a PCLXException by
                        ' ParseErrorResponse, for example code HTTP_503 when the body carries no
                        ' error code.
                        Throw ParseErrorResponse(Raw, Response.StatusCode)
                    End If
                    ' 兼容后端把数据包在 {ok, data} 信封里的情况
                    Try
                        ' The body must be a JSON object here; a top-level array fails this parse
                        ' and is reported as BAD_RESPONSE.
                        Dim Obj As JObject = JObject.Parse(Raw)
                        ' With ok true the data member is returned as-is (an empty JArray if
                        ' absent), and ParseModels then decides whether it is an array or a
                        ' models/items wrapper.
                        If Obj("ok") IsNot Nothing AndAlso Obj.Value(Of Boolean)("ok") Then
                            Dim Data As JToken = Obj("data")
                            If Data Is Nothing Then Return New JArray()
                            Return Data
                        End If
                        ' A body without a true ok but with an error object is raised using the
                        ' server's own code and message, with generic fallbacks when either is
                        ' empty.
                        If Obj("error") IsNot Nothing Then
                            Dim Code = Obj("error").Value(Of String)("code")
                            Dim Msg = Obj("error").Value(Of String)("message")
                            Throw New PCLXException(If(String.IsNullOrEmpty(Code), "BAD_RESPONSE", Code), If(String.IsNullOrEmpty(Msg), "获取模型列表失败。", Msg))
                        End If
                        ' Any other object, such as one with ok false and no error, is passed on
                        ' whole so ParseModels can look for models or items in it.
                        Return Obj
                    Catch ex As PCLXException
                        ' Rethrows the PCLXException built just above unchanged, so the generic
                        ' catch below does not replace its code with BAD_RESPONSE.
                        Throw
                    Catch ex As Exception
                        Throw New PCLXException("BAD_RESPONSE", "服务器返回了无法解析的模型列表。")
                    End Try
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' 按 id 查找一个模型（使用当前缓存；缓存为空时返回 Nothing）。
    ''' </summary>
    Public Function FindModel(ModelId As String) As PCLXAiModel
        ' Reads only the cache and never fetches; an empty id or an unfilled cache gives Nothing.
        If String.IsNullOrEmpty(ModelId) Then Return Nothing
        Dim List = CachedModels
        If List Is Nothing Then Return Nothing
        ' Matching ignores case, and with duplicate ids the first entry in server order wins.
        Return List.FirstOrDefault(Function(m) String.Equals(m.Id, ModelId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' 把服务器返回的模型列表 JSON 解析为 PCLXAiModel 集合。
    ''' 支持的形状：数组，或 { models: [...] } / { items: [...] }。
    ''' </summary>
    Public Function ParseModels(Data As JToken) As List(Of PCLXAiModel)
        Dim Result As New List(Of PCLXAiModel)
        If Data Is Nothing Then Return Result
        Dim Arr As JArray = Nothing
        ' Accepts a bare array, or an object whose models array is used; items is tried only when
        ' models is absent entirely.
        If Data.Type = JTokenType.Array Then
            Arr = DirectCast(Data, JArray)
        ElseIf Data.Type = JTokenType.Object Then
            Dim Models = Data("models")
            If Models Is Nothing Then Models = Data("items")
            If Models IsNot Nothing AndAlso Models.Type = JTokenType.Array Then
                Arr = DirectCast(Models, JArray)
            End If
        End If
        ' Input of any other shape, such as a string or a models value that is not an array,
        ' yields an empty list rather than an error.
        If Arr Is Nothing Then Return Result
        For Each Token In Arr
            ' Non-object entries are skipped silently, and each entry sits in its own Try so one
            ' malformed entry drops only itself.
            If Token.Type <> JTokenType.Object Then Continue For
            Try
                Dim Model = New PCLXAiModel()
                Model.Id = TokenString(Token, "id")
                ' Entries without an id are dropped; duplicate ids are all kept.
                If Model.Id = "" Then Continue For
                Model.Provider = TokenString(Token, "provider")
                Model.Name = TokenString(Token, "name")
                ' The display name falls back to the id, so Name is never empty for a kept model.
                If Model.Name = "" Then Model.Name = Model.Id
                Dim CapabilitiesToken = Token("capabilities")
                If CapabilitiesToken IsNot Nothing AndAlso CapabilitiesToken.Type = JTokenType.Array Then
                    For Each Cap In CapabilitiesToken
                        ' Only string capabilities are kept; numbers or objects in the array are
                        ' ignored.
                        If Cap.Type = JTokenType.String Then Model.Capabilities.Add(Cap.ToString())
                    Next
                End If
                ' A model that lists no usable capabilities is treated as a plain chat model.
                If Model.Capabilities.Count = 0 Then Model.Capabilities.Add("chat")
                Model.InputPerMTok = TokenDouble(Token, "inputPerMTok")
                Model.OutputPerMTok = TokenDouble(Token, "outputPerMTok")
                Dim Mult = TokenDouble(Token, "multiplier")
                ' A missing, zero or negative multiplier becomes 1.0, so estimates never collapse
                ' to zero through the multiplier.
                Model.Multiplier = If(Mult > 0, Mult, 1.0)
                Model.PricePerImage = TokenDouble(Token, "pricePerImage")
                Model.PricePerSecond = TokenDouble(Token, "pricePerSecond")
                Result.Add(Model)
            Catch
            End Try
        Next
        Return Result
    End Function

    Private Function TokenString(Token As JToken, Key As String) As String
        Try
            Dim Child = Token(Key)
            ' Missing and explicit JSON null both map to the empty string, which is what the id
            ' and name checks above test for.
            If Child Is Nothing OrElse Child.Type = JTokenType.Null Then Return ""
            ' Non-string values come back as their JSON text, for example a numeric id 42 becomes
            ' "42".
            Return Child.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

    Private Function TokenDouble(Token As JToken, Key As String) As Double
        Try
            Dim Child = Token(Key)
            If Child Is Nothing OrElse Child.Type = JTokenType.Null Then Return 0
            Dim Value As Double
            ' The value's text is parsed with Double.TryParse; anything unparsable, like "free",
            ' reads as 0.
            If Double.TryParse(Child.ToString(), Value) Then Return Value
            Return 0
        Catch
            Return 0
        End Try
    End Function

#End Region

#Region "积分预估"

    ''' <summary>
    ''' 简易 token 估算：CJK 字符约 1 字 ≈ 1 token，拉丁字符约 4 字 ≈ 1 token。
    ''' 用于积分预估（仅给 UI 提示），不影响服务端实际结算。
    ''' </summary>
    Public Function EstimateTokens(Text As String) As Integer
        ' Worked example: "你好abc" has 2 code units at or above U+2E80 and 3 below, giving 2 +
        ' Ceiling(3 / 4) = 3 tokens.
        If String.IsNullOrEmpty(Text) Then Return 0
        Dim CjkCount = 0
        For Each Ch In Text
            ' Every UTF-16 code unit at or above U+2E80 counts as one token, so a character stored
            ' as a surrogate pair counts as two.
            If Ch >= ChrW(&H2E80) Then CjkCount += 1 ' CJK 区起点
        Next
        Dim LatinCount = Text.Length - CjkCount
        Return CjkCount + CInt(Math.Ceiling(LatinCount / 4.0))
    End Function

    ''' <summary>
    ''' 估算一次模型调用消耗的积分（仅用于 UI 提示）。
    ''' 价格乘以 7.2 换算为人民币，1 人民币 = 100 积分，再乘以模型倍率。
    ''' </summary>
    Public Function EstimateCredits(Model As PCLXAiModel, PromptText As String,
                                    Optional ExpectedOutputTokens As Integer = 800) As Integer
        ' A missing model estimates 0 credits, so EnsurePointsForRun lets the run through on any
        ' balance.
        If Model Is Nothing Then Return 0
        ' Repeats the multiplier floor from ParseModels for models built elsewhere.
        Dim Mult = If(Model.Multiplier > 0, Model.Multiplier, 1.0)
        If Model.IsImage Then
            ' Image example: PricePerImage 0.04 with multiplier 1 gives 0.04 × 7.2 × 100 = 28.8,
            ' rounded up to 29. Unlike chat there is no minimum, so a zero price estimates 0.
            Return CInt(Math.Ceiling(Model.PricePerImage * 7.2 * 100 * Mult))
        ElseIf Model.IsVideo Then
            ' 视频价格按秒计：默认按 6 秒估算
            Return CInt(Math.Ceiling(Model.PricePerSecond * 6 * 7.2 * 100 * Mult))
        Else
            ' Chat / Deep Think：按输入+输出 token 计，同时在输入侧预留 system prompt 余量
            Dim PromptTokens = EstimateTokens(PromptText) + 600
            If PromptTokens < 1 Then PromptTokens = 1
            If ExpectedOutputTokens <= 0 Then ExpectedOutputTokens = 800
            ' Chat example: InputPerMTok 2, OutputPerMTok 8, prompt "hello" (2 tokens + 600 = 602)
            ' and 800 output tokens. That gives (0.001204 + 0.0064) × 720 = 5.47, which rounds up
            ' to 6 credits.
            Dim Price = (PromptTokens / 1000000.0 * Model.InputPerMTok + ExpectedOutputTokens / 1000000.0 * Model.OutputPerMTok) * 7.2 * 100 * Mult
            ' Chat estimates have a floor of 1 credit, so a cheap or free model still shows a
            ' nonzero cost.
            If Price < 1 Then Price = 1
            Return CInt(Math.Ceiling(Price))
        End If
    End Function

    ''' <summary>
    ''' 发起一次 AI 请求前检查：未登录或积分少于预估消耗时抛异常。
    ''' 返回本次预估消耗积分，后续可用于 UI 提示。
    ''' </summary>
    Public Function EnsurePointsForRun(Model As PCLXAiModel, PromptText As String,
                                       Optional ExpectedOutputTokens As Integer = 800) As Integer
        ' Login is checked before any estimate so an anonymous user gets the login message rather
        ' than a balance message.
        If Not IsLoggedIn Then
            Throw New PCLXException("UNAUTHORIZED", "请先登录 PCL-X 账户（更多 → 账户中心）后再使用 AI 助手。")
        End If
        Dim Estimate = EstimateCredits(Model, PromptText, ExpectedOutputTokens)
        Dim Current = Points
        ' Strict less-than: a balance exactly equal to the estimate is allowed to run.
        If Current < Estimate Then
            Throw New PCLXException("INSUFFICIENT_POINTS", $"积分不足：本次预计消耗约 {Estimate} 积分，当前余额 {Current} 积分。请到「积分充值」充值后再试。")
        End If
        Return Estimate
    End Function

#End Region

#Region "非流式 Chat"

    ''' <summary>
    ''' 发起一次非流式的 AI 对话请求，返回 assistant 的完整文本。
    ''' Messages 是 JArray，每个元素形如 {"role":"user"|"system"|"assistant", "content":"..."}。
    ''' </summary>
    Public Function ChatNonStream(Model As String, Messages As JArray,
                                  Optional Temperature As Double = 0.7,
                                  Optional RequireAuth As Boolean = True) As String
        ' Same request shape as StreamChat but with stream false and without tools, conversation
        ' or agent-run fields.
        Dim Body = New JObject(
            New JProperty("model", Model),
            New JProperty("messages", Messages),
            New JProperty("temperature", Temperature),
            New JProperty("stream", False)
        )
        ' Goes through the shared PclxApi helper rather than this module's own HttpClient code,
        ' and RequireAuth is passed straight through.
        Dim Data = PclxApi("/api/ai/chat", "POST", Body, RequireAuth, True)
        ' The returned data may be a string or any of the object shapes ExtractContentFromData
        ' recognises; an unrecognised shape yields an empty string.
        Return ExtractContentFromData(Data)
    End Function

#End Region

#Region "流式 Chat"

    ''' <summary>
    ''' Each call builds a fresh client and handler. Callers own it and dispose it through Using, so
    ''' no connection state is shared between requests.
    ''' </summary>
    Private Function CreateClient() As HttpClient
        Dim Handler As New HttpClientHandler()
        ' Lets the handler inflate gzip or deflate bodies, which matters for the streamed reader
        ' below since it reads the decoded stream.
        Handler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        Dim Result = New HttpClient(Handler)
        Result.Timeout = TimeSpan.FromMinutes(5)
        Try
            ' A ClientVersion that is not a valid product token makes ParseAdd throw; that is
            ' swallowed so the client is still returned without a User-Agent.
            Result.DefaultRequestHeaders.UserAgent.ParseAdd("PCL-X/" & ClientVersion)
        Catch
        End Try
        Return Result
    End Function

    Private Function BuildRequest(Path As String, Body As JObject) As HttpRequestMessage
        ' Always a POST to AiBase plus Path. The same device, version and bearer headers are built
        ' as in FetchModelsFromServer, and AccessToken is read at call time, so a retry after a
        ' refresh picks up the new token.
        Dim Result As New HttpRequestMessage(HttpMethod.Post, AiBase & Path)
        Result.Headers.TryAddWithoutValidation("X-PCLX-Version", ClientVersion)
        Result.Headers.TryAddWithoutValidation("X-PCLX-Device", DeviceId)
        If Not String.IsNullOrEmpty(AccessToken) Then
            Result.Headers.Authorization = New AuthenticationHeaderValue("Bearer", AccessToken)
        End If
        ' Body is sent as compact UTF-8 JSON.
        Result.Content = New StringContent(Body.ToString(Formatting.None), Encoding.UTF8, "application/json")
        Return Result
    End Function

    Private Function ParseErrorResponse(Raw As String, StatusCode As Integer) As PCLXException
        ' Default code is the numeric status, for example HTTP_429, and is replaced only by a
        ' non-empty error.code from the body.
        Dim Code As String = "HTTP_" & StatusCode
        Dim Message As String = ""
        Try
            ' Any parse failure, such as an HTML error page, is swallowed and the raw text becomes
            ' the message below.
            Dim Obj = JObject.Parse(Raw)
            Dim ErrorToken = Obj("error")
            If ErrorToken IsNot Nothing Then
                If ErrorToken.Type = JTokenType.String Then
                    Message = ErrorToken.ToString()
                ElseIf ErrorToken.Type = JTokenType.Object Then
                    Dim EC = ErrorToken.Value(Of String)("code")
                    If Not String.IsNullOrEmpty(EC) Then Code = EC
                    Message = ErrorToken.Value(Of String)("message")
                End If
            End If
            If String.IsNullOrEmpty(Message) Then
                ' Tried only when error gave no message, for bodies shaped like {"message":
                ' "..."}.
                Message = Obj.Value(Of String)("message")
            End If
        Catch
        End Try
        If String.IsNullOrEmpty(Message) Then
            ' An empty or blank body produces a generic message that includes the HTTP status;
            ' otherwise the trimmed raw body is shown as-is.
            Message = If(String.IsNullOrWhiteSpace(Raw), $"服务器返回异常（HTTP {StatusCode}）", Raw.Trim())
        End If
        ' Caps the message at 800 characters so a large HTML page does not flood the UI.
        If Message.Length > 800 Then Message = Message.Substring(0, 800)
        Return New PCLXException(Code, Message)
    End Function

    ''' <summary>
    ''' 把 pclx-server 返回的 JSON（字符串或对象形式的 data）解析为可读的文本内容。
    ''' </summary>
    Public Function ExtractContentFromData(Data As JToken) As String
        If Data Is Nothing Then Return ""
        ' A string data value is returned unchanged; arrays, numbers and other non-object types
        ' give an empty string.
        If Data.Type = JTokenType.String Then Return Data.ToString()
        If Data.Type <> JTokenType.Object Then Return ""
        ' 常见格式 A：{ content: "..." }
        Dim ContentField = Data.Value(Of String)("content")
        If Not String.IsNullOrEmpty(ContentField) Then Return ContentField
        ' 格式 B：{ text: "..." }
        Dim TextField = Data.Value(Of String)("text")
        If Not String.IsNullOrEmpty(TextField) Then Return TextField
        ' 格式 C：{ message: { content: "..." } }
        Dim MessageToken = Data("message")
        If MessageToken IsNot Nothing AndAlso MessageToken.Type = JTokenType.Object Then
            Dim InnerContent = MessageToken.Value(Of String)("content")
            If Not String.IsNullOrEmpty(InnerContent) Then Return InnerContent
        End If
        ' 格式 D：OpenAI 兼容 { choices: [ { message: { content: "..." } } ] }
        Dim Choices = Data("choices")
        ' Only the first choice is inspected. Within it, message.content is tried before
        ' delta.content and then text, and the first non-empty one wins.
        If Choices IsNot Nothing AndAlso Choices.Type = JTokenType.Array AndAlso Choices.Count > 0 Then
            Dim Choice = Choices(0)
            If Choice IsNot Nothing Then
                Dim Message = Choice("message")
                If Message IsNot Nothing Then
                    Dim ContentV = Message.Value(Of String)("content")
                    If Not String.IsNullOrEmpty(ContentV) Then Return ContentV
                End If
                Dim Delta = Choice("delta")
                If Delta IsNot Nothing Then
                    Dim ContentV = Delta.Value(Of String)("content")
                    If Not String.IsNullOrEmpty(ContentV) Then Return ContentV
                End If
                Dim TextV = Choice.Value(Of String)("text")
                If Not String.IsNullOrEmpty(TextV) Then Return TextV
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' 发起一次流式 AI 对话，过程中每收到增量就调用 OnDelta / OnThinking。
    ''' 在调用线程上同步执行，回调也在该线程上触发。
    ''' 支持通过 CancellationToken 提前中止，中止时 Result.IsCanceled 会为 True。
    ''' 如果遇到 401 会自动刷新 token 并重试一次。
    ''' </summary>
    Public Function StreamChat(Options As PCLXAiStreamOptions,
                               Optional OnDelta As Action(Of String) = Nothing,
                               Optional OnThinking As Action(Of String) = Nothing,
                               Optional OnUsage As Action(Of PCLXAiUsage) = Nothing) As PCLXAiStreamResult
        ' Options.Messages is replaced in place when Nothing, so the caller's options object is
        ' changed by this call.
        If Options Is Nothing Then Throw New ArgumentNullException(NameOf(Options))
        If Options.Messages Is Nothing Then Options.Messages = New JArray()
        Dim Result = New PCLXAiStreamResult()
        Dim Body = New JObject(
            New JProperty("model", Options.Model),
            New JProperty("messages", Options.Messages),
            New JProperty("temperature", Options.Temperature),
            New JProperty("stream", True)
        )
        ' Optional fields are added only when set, so the server never sees empty tools,
        ' conversationId or agentRunId values.
        If Options.Tools IsNot Nothing AndAlso Options.Tools.Count > 0 Then Body("tools") = Options.Tools
        If Not String.IsNullOrEmpty(Options.ConversationId) Then Body("conversationId") = Options.ConversationId
        If Not String.IsNullOrEmpty(Options.AgentRunId) Then Body("agentRunId") = Options.AgentRunId
        Try
            ' IsRetried starts False so a single 401 can trigger one token refresh and resend.
            ExecuteStreamRequest(Options, Body, Result, OnDelta, OnThinking, OnUsage, False)
        Catch ex As Exception
            ' 被取消时不把异常往上抛，只标记 Result.IsCanceled
            If Result.IsCanceled Then Return Result
            ' An exception arriving after IsCanceled was set is swallowed and the partial result
            ' returned; every other failure, including error frames, propagates to the caller.
            Throw
        End Try
        Return Result
    End Function

    Private Sub ExecuteStreamRequest(Options As PCLXAiStreamOptions,
                                     Body As JObject,
                                     Result As PCLXAiStreamResult,
                                     OnDelta As Action(Of String),
                                     OnThinking As Action(Of String),
                                     OnUsage As Action(Of PCLXAiUsage),
                                     IsRetried As Boolean)
        Dim Ct As CancellationToken = Options.CancellationToken
        ' Cancellation requested before the call means no network request is made and the result
        ' is returned canceled and empty.
        If Ct.IsCancellationRequested Then
            Result.IsCanceled = True
            Return
        End If
        Using Client = CreateClient()
            Using Request = BuildRequest("/api/ai/chat", Body)
                ' Asks for an event stream, but the server may still answer with plain JSON, which
                ' is handled further down.
                Request.Headers.Accept.ParseAdd("text/event-stream")
                Dim Response As HttpResponseMessage = Nothing
                Try
                    ' ResponseHeadersRead returns once headers arrive so the body can be read line
                    ' by line as it streams.
                    Response = Client.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead, Ct).GetAwaiter().GetResult()
                Catch ex As OperationCanceledException When Ct.IsCancellationRequested
                    Result.IsCanceled = True
                    Return
                Catch ex As Exception
                    Throw New PCLXException("NETWORK", "无法连接 PCL-X 服务器，请检查网络：" & ex.Message)
                End Try
                Try
                    ' 401 只重试一次
                    If Response.StatusCode = HttpStatusCode.Unauthorized AndAlso Not IsRetried Then
                        Try
                            ' A failed refresh is ignored and the resend still happens; a second
                            ' 401 then reaches the error branch below because IsRetried is True.
                            RefreshTokens()
                        Catch
                        End Try
                        Try
                            Response.Dispose()
                        Catch
                        End Try
                        ' The resend fills the same Result object, so callers see one combined
                        ' outcome.
                        ExecuteStreamRequest(Options, Body, Result, OnDelta, OnThinking, OnUsage, True)
                        Return
                    End If
                    If Not Response.IsSuccessStatusCode Then
                        Dim Raw As String = ""
                        Try
                            Raw = Response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        Catch
                        End Try
                        ' The error body is read in full only on failure, since success bodies are
                        ' streamed.
                        Throw ParseErrorResponse(Raw, Response.StatusCode)
                    End If
                    ' 服务器可能返回非流式 JSON 响应，这里兼容解析
                    Dim ContentType As String = ""
                    Try
                        ' A missing Content-Type leaves the value empty, which takes the streaming
                        ' path.
                        ContentType = If(Response.Content.Headers.ContentType Is Nothing, "", Response.Content.Headers.ContentType.MediaType)
                    Catch
                    End Try
                    ' Any media type containing "json", such as application/json, is treated as a
                    ' complete response rather than SSE.
                    If ContentType <> "" AndAlso ContentType.IndexOf("json", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' 非流式响应
                        Dim Raw = Response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        ' The whole body is parsed once and passed to callbacks as a single delta.
                        ParseNonStreamBody(Raw, Result, OnDelta, OnThinking, OnUsage)
                        Return
                    End If
                    ' SSE 流式读取
                    Dim CancelRegistration As CancellationTokenRegistration
                    If Ct.CanBeCanceled Then
                        ' Disposing the response on cancellation is what interrupts a ReadLine
                        ' blocked waiting for data; the resulting read exception is recognised as
                        ' cancellation below.
                        CancelRegistration = Ct.Register(Sub()
                                                             Try
                                                                 Response.Dispose()
                                                             Catch
                                                             End Try
                                                         End Sub)
                    End If
                    Try
                        Using Stream = Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                            Using Reader As New StreamReader(Stream, Encoding.UTF8)
                                Dim SawDone As Boolean = False
                                ' The end of the stream is seen as ReadLine returning Nothing, so
                                ' the wait for the next line happens inside the guarded read.
                                While True
                                    ' Checked before every line so cancellation between frames
                                    ' stops without waiting for more data.
                                    If Ct.IsCancellationRequested Then
                                        Result.IsCanceled = True
                                        Exit While
                                    End If
                                    Dim Line As String = Nothing
                                    Try
                                        Line = Reader.ReadLine()
                                    Catch ex As Exception
                                        ' A read failure counts as cancellation only when Ct is
                                        ' signalled, which covers the disposal done by the
                                        ' registration above; other I/O errors propagate.
                                        If Ct.IsCancellationRequested Then
                                            Result.IsCanceled = True
                                            Exit While
                                        End If
                                        Throw
                                    End Try
                                    If Line Is Nothing Then Exit While
                                    Dim Trimmed As String = Line.Trim()
                                    ' Blank lines separate SSE events and lines starting with ":"
                                    ' are SSE comments; neither carries data.
                                    If Trimmed = "" OrElse Trimmed.StartsWith(":") Then Continue While
                                    Dim Payload As String = ""
                                    ' Handles "data:" with or without a following space; other SSE
                                    ' fields such as event: or id: are skipped by the Else branch.
                                    If Trimmed.StartsWith("data:") Then
                                        Payload = Trimmed.Substring(5).Trim()
                                    ElseIf Trimmed.StartsWith("{") Then
                                        Payload = Trimmed
                                    Else
                                        Continue While
                                    End If
                                    If Payload = "" Then Continue While
                                    ' The OpenAI-style [DONE] sentinel ends the stream as a normal
                                    ' completion.
                                    If Payload = "[DONE]" Then
                                        SawDone = True
                                        Exit While
                                    End If
                                    ' A done, finish or end event also counts as completion; an
                                    ' error event throws out of this loop.
                                    If ProcessStreamEvent(Payload, Result, OnDelta, OnThinking, OnUsage) Then
                                        SawDone = True
                                        Exit While
                                    End If
                                End While
                                ' IsCompleted is set only when an end marker was seen, so a stream
                                ' that simply closes leaves it False even if content arrived.
                                If SawDone Then Result.IsCompleted = True
                                If Ct.IsCancellationRequested Then Result.IsCanceled = True
                            End Using
                        End Using
                    Finally
                        ' When the token cannot be canceled the registration was never assigned,
                        ' and disposing its default value does nothing.
                        CancelRegistration.Dispose()
                    End Try
                Finally
                    If Response IsNot Nothing Then
                        Try
                            Response.Dispose()
                        Catch
                        End Try
                    End If
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' 解析流式的一帧 JSON。返回 True 表示收到结束信号（done / finish / end）；error 事件会抛出异常。
    ''' 支持思考片段 / 工具调用 / 用量等特殊事件。
    ''' </summary>
    Private Function ProcessStreamEvent(Payload As String, Result As PCLXAiStreamResult,
                                        OnDelta As Action(Of String),
                                        OnThinking As Action(Of String),
                                        OnUsage As Action(Of PCLXAiUsage)) As Boolean
        Dim Obj As JObject
        Try
            ' A frame that is not valid JSON is skipped rather than failing the whole stream.
            Obj = JObject.Parse(Payload)
        Catch
            Return False
        End Try
        Dim EventType As String = Obj.Value(Of String)("type")
        If String.IsNullOrEmpty(EventType) Then
            ' Frames with no type but a choices member are treated as OpenAI-style chunks; frames
            ' with neither go to Case Else.
            EventType = If(Obj("choices") IsNot Nothing, "choices", "")
        End If
        ' Event types match without regard to case, so "Delta" and "DELTA" are handled the same.
        Select Case EventType.ToLowerInvariant()
            Case "delta", "message"
                ' 常规文本增量，可以是 {"content":"..."} 或 {"delta":{"content":"..."}}
                Dim DeltaToken = Obj("content")
                ' delta is used only when content is absent entirely; a content of JSON null still
                ' counts as present and yields no text.
                If DeltaToken Is Nothing Then DeltaToken = Obj("delta")
                If DeltaToken IsNot Nothing Then
                    Dim ContentV As String = Nothing
                    If DeltaToken.Type = JTokenType.String Then
                        ContentV = DeltaToken.ToString()
                    ElseIf DeltaToken.Type = JTokenType.Object Then
                        ContentV = DeltaToken.Value(Of String)("content")
                        ' reasoning_content nested in the delta object goes to Thinking,
                        ' separately from the visible content.
                        Dim ThinkingV = DeltaToken.Value(Of String)("reasoning_content")
                        If Not String.IsNullOrEmpty(ThinkingV) Then
                            Result.Thinking &= ThinkingV
                            If OnThinking IsNot Nothing Then OnThinking(ThinkingV)
                        End If
                    End If
                    If Not String.IsNullOrEmpty(ContentV) Then
                        Result.Content &= ContentV
                        If OnDelta IsNot Nothing Then OnDelta(ContentV)
                    End If
                End If
                ' reasoning_content may also sit at the top level of the frame and is appended
                ' after any nested one.
                Dim TopThinking = Obj.Value(Of String)("reasoning_content")
                If Not String.IsNullOrEmpty(TopThinking) Then
                    Result.Thinking &= TopThinking
                    If OnThinking IsNot Nothing Then OnThinking(TopThinking)
                End If
            Case "thinking", "reasoning"
                Dim ThinkingV = Obj.Value(Of String)("content")
                ' reasoning is the fallback field when content is empty.
                If String.IsNullOrEmpty(ThinkingV) Then ThinkingV = Obj.Value(Of String)("reasoning")
                If Not String.IsNullOrEmpty(ThinkingV) Then
                    Result.Thinking &= ThinkingV
                    If OnThinking IsNot Nothing Then OnThinking(ThinkingV)
                End If
            Case "tool_calls", "toolcalls"
                Dim Calls = Obj("toolCalls")
                If Calls Is Nothing Then Calls = Obj("tool_calls")
                ' Tool calls are looked up under toolCalls, then tool_calls, then calls; the first
                ' present one is used.
                If Calls Is Nothing Then Calls = Obj("calls")
                If Calls IsNot Nothing Then ParseToolCalls(Calls, Result)
            Case "usage"
                Dim Usage = ParseUsage(Obj)
                If Usage IsNot Nothing Then
                    Result.Usage = Usage
                    ' A later usage frame replaces the earlier one rather than adding to it.
                    If OnUsage IsNot Nothing Then OnUsage(Usage)
                End If
            Case "done", "finish", "end"
                Return True
            Case "error"
                Dim ErrToken = Obj("error")
                Dim ErrMessage As String = ""
                Dim ErrCode As String = "AI_ERROR"
                If ErrToken IsNot Nothing Then
                    If ErrToken.Type = JTokenType.String Then
                        ErrMessage = ErrToken.ToString()
                    Else
                        ' A non-string error token is read as an object with message and code. The
                        ' code stays AI_ERROR when none is given, and the frame's own message is
                        ' the next fallback.
                        ErrMessage = ErrToken.Value(Of String)("message")
                        Dim EC = ErrToken.Value(Of String)("code")
                        If Not String.IsNullOrEmpty(EC) Then ErrCode = EC
                    End If
                End If
                If String.IsNullOrEmpty(ErrMessage) Then ErrMessage = Obj.Value(Of String)("message")
                If String.IsNullOrEmpty(ErrMessage) Then ErrMessage = "AI 服务返回了错误。"
                Throw New PCLXException(ErrCode, ErrMessage)
            Case "choices"
                ' OpenAI 兼容格式：内容在 choices[0].delta 里，
                ' 也可能无 content、只返回 delta.tool_calls，所以单独处理一次
                If Obj("choices") IsNot Nothing AndAlso Obj("choices").Type = JTokenType.Array AndAlso Obj("choices").Count > 0 Then
                    ' Only the first choice is read, matching the single-choice streams this code
                    ' expects.
                    Dim First = Obj("choices")(0)
                    Dim Delta = First("delta")
                    If Delta IsNot Nothing Then
                        Dim ContentV = Delta.Value(Of String)("content")
                        If Not String.IsNullOrEmpty(ContentV) Then
                            Result.Content &= ContentV
                            If OnDelta IsNot Nothing Then OnDelta(ContentV)
                        End If
                        ' 流式工具调用分片：delta.tool_calls[{index,id,function:{name,arguments}}]
                        Dim DeltaToolCalls = Delta("tool_calls")
                        ' Tool-call fragments go through the same merge logic as named tool_calls
                        ' events.
                        If DeltaToolCalls IsNot Nothing Then ParseToolCalls(DeltaToolCalls, Result)
                    End If
                End If
                If Obj("usage") IsNot Nothing Then
                    Dim Usage = ParseUsage(Obj)
                    If Usage IsNot Nothing Then
                        Result.Usage = Usage
                        If OnUsage IsNot Nothing Then OnUsage(Usage)
                    End If
                End If
            Case Else
                ' Unknown event types are otherwise ignored but may still carry usage.
                If Obj("usage") IsNot Nothing Then
                    Dim Usage = ParseUsage(Obj)
                    If Usage IsNot Nothing Then
                        Result.Usage = Usage
                        If OnUsage IsNot Nothing Then OnUsage(Usage)
                    End If
                End If
        End Select
        Return False
    End Function

    ''' <summary>
    ''' 把工具调用 JSON 写入结果。值可以是数组，或 { toolCalls: [...] } / { tool_calls: [...] }。
    ''' </summary>
    Private Sub ParseToolCalls(Calls As JToken, Result As PCLXAiStreamResult)
        If Calls Is Nothing Then Exit Sub
        Dim Arr As JArray = Nothing
        ' Accepts a bare array, or an object wrapping toolCalls or tool_calls; any other shape is
        ' ignored.
        If Calls.Type = JTokenType.Array Then
            Arr = DirectCast(Calls, JArray)
        ElseIf Calls.Type = JTokenType.Object Then
            Dim Inner = Calls("toolCalls")
            If Inner Is Nothing Then Inner = Calls("tool_calls")
            If Inner IsNot Nothing AndAlso Inner.Type = JTokenType.Array Then
                Arr = DirectCast(Inner, JArray)
            End If
        End If
        If Arr Is Nothing Then Exit Sub
        Dim List = New List(Of PCLXAiToolCall)
        For Each Token In Arr
            Dim ToolCall = PCLXAiToolCall.FromJToken(Token)
            ' Calls that have a name start a new entry in this frame's list.
            If ToolCall IsNot Nothing AndAlso Not String.IsNullOrEmpty(ToolCall.Name) Then
                List.Add(ToolCall)
            ElseIf ToolCall IsNot Nothing AndAlso Result.ToolCalls.Count > 0 Then
                '流式分片：没有名称的后续片段只带参数，按 index 接到之前帧里的同一个调用后面
                Dim Index = Math.Min(If(Token.Value(Of Integer?)("index"), Result.ToolCalls.Count - 1), Result.ToolCalls.Count - 1)
                Result.ToolCalls(Index).Arguments &= ToolCall.Arguments
            End If
        Next
        ' A frame with named calls replaces Result.ToolCalls with the calls from this one frame. A
        ' frame with no named calls leaves the previous list in place, apart from the argument
        ' pieces added above.
        If List.Count > 0 Then Result.ToolCalls = List
    End Sub

    Private Function ParseUsage(Token As JToken) As PCLXAiUsage
        Try
            ' 常见格式 A：{"usage":{"promptTokens":num,"completionTokens":num,"credits":num,"balance":num}}
            ' 格式 B：直接 usage 即是外层
            Dim UsageToken = Token("usage")
            ' When there is no usage object the token itself is read, so flat frames like
            ' {"type":"usage","credits":3} still work.
            If UsageToken Is Nothing OrElse UsageToken.Type <> JTokenType.Object Then UsageToken = Token
            If UsageToken Is Nothing Then Return Nothing
            Dim Usage As New PCLXAiUsage()
            ' camelCase names win; snake_case is the fallback, and 0 is used when neither is
            ' present.
            Usage.PromptTokens = TokenInt(UsageToken, "promptTokens", TokenInt(UsageToken, "prompt_tokens", 0))
            Usage.CompletionTokens = TokenInt(UsageToken, "completionTokens", TokenInt(UsageToken, "completion_tokens", 0))
            Usage.Credits = TokenInt(UsageToken, "credits", 0)
            Usage.Balance = TokenInt(UsageToken, "balance", 0)
            ' A usage with every field zero is reported as Nothing, so callers and Result.Usage
            ' are not touched by empty usage frames.
            If Usage.PromptTokens = 0 AndAlso Usage.CompletionTokens = 0 AndAlso Usage.Credits = 0 AndAlso Usage.Balance = 0 Then Return Nothing
            Return Usage
        Catch
            Return Nothing
        End Try
    End Function

    Private Function TokenInt(Token As JToken, Key As String, DefaultValue As Integer) As Integer
        Try
            Dim Child = Token(Key)
            If Child Is Nothing OrElse Child.Type = JTokenType.Null Then Return DefaultValue
            Dim Value As Integer
            ' The value must parse as a whole Integer; a fractional text such as "1.5" gives the
            ' default.
            If Integer.TryParse(Child.ToString(), Value) Then Return Value
            Return DefaultValue
        Catch
            Return DefaultValue
        End Try
    End Function

    ''' <summary>
    ''' 处理非流式响应（服务器返回整段 JSON 而不是 SSE 时）。
    ''' </summary>
    Private Sub ParseNonStreamBody(Raw As String, Result As PCLXAiStreamResult,
                                   OnDelta As Action(Of String),
                                   OnThinking As Action(Of String),
                                   OnUsage As Action(Of PCLXAiUsage))
        Dim Obj As JObject = Nothing
        Try
            ' Unlike the streaming path, unparsable JSON here is an error because there is no
            ' other content to fall back on.
            Obj = JObject.Parse(Raw)
        Catch
            Throw New PCLXException("BAD_RESPONSE", "服务器返回了无法解析的响应。")
        End Try
        Dim Root As JToken = Obj
        ' Unwraps an {ok, data} envelope whatever the ok value is; without both members the whole
        ' object is used.
        If Obj("ok") IsNot Nothing AndAlso Obj("data") IsNot Nothing Then Root = Obj("data")
        If Root Is Nothing OrElse Root.Type = JTokenType.Null Then Throw New PCLXException("BAD_RESPONSE", "服务器返回了空响应。")
        ' Only an object-valued error is thrown here. A string error, or a root that is itself a
        ' string, falls through to content extraction.
        If Root.Type = JTokenType.Object AndAlso Root("error") IsNot Nothing AndAlso Root("error").Type = JTokenType.Object Then
            Dim EC = Root("error").Value(Of String)("code")
            Dim EM = Root("error").Value(Of String)("message")
            Throw New PCLXException(If(String.IsNullOrEmpty(EC), "AI_ERROR", EC), If(String.IsNullOrEmpty(EM), "AI 服务返回了错误。", EM))
        End If
        ' Content replaces rather than appends, and OnDelta receives the entire text in one call.
        Dim Content = ExtractContentFromData(Root)
        If Content <> "" Then
            Result.Content = Content
            If OnDelta IsNot Nothing Then OnDelta(Content)
        End If
        Dim Calls As JToken = Nothing
        ' toolCalls is preferred over tool_calls, and only object roots are checked.
        If Root.Type = JTokenType.Object Then Calls = If(Root("toolCalls"), Root("tool_calls"))
        If Calls IsNot Nothing Then ParseToolCalls(Calls, Result)
        Dim Usage = ParseUsage(Root)
        If Usage IsNot Nothing Then
            Result.Usage = Usage
            If OnUsage IsNot Nothing Then OnUsage(Usage)
        End If
        ' A non-stream reply that parsed without error always counts as completed, even with empty
        ' content.
        Result.IsCompleted = True
    End Sub

#End Region

#Region "Request Conversation Builder"

    ''' <summary>
    ''' 把 PCLXAiConversation 转化成服务器端可用的 messages 数组（SystemPrompt 非空时放在开头）。
    ''' 超过约 120,000 字符时会从最旧的消息开始裁剪，至少保留最近 4 条消息。
    ''' </summary>
    Public Function BuildRequestMessages(Conversation As PCLXAiConversation, SystemPrompt As String) As JArray
        Dim Result As New JArray()
        ' The SystemPrompt argument is the only system message sent; system-role messages stored
        ' in the conversation are dropped below.
        If Not String.IsNullOrEmpty(SystemPrompt) Then
            Result.Add(New JObject(
                New JProperty("role", "system"),
                New JProperty("content", SystemPrompt)
            ))
        End If
        If Conversation Is Nothing OrElse Conversation.Messages Is Nothing Then Return Result
        Dim Trimmed As New List(Of PCLXAiMessage)
        For Each Message In Conversation.Messages
            If Message Is Nothing Then Continue For
            If Message.Role = "system" Then Continue For
            Trimmed.Add(Message)
        Next
        ' Each message is counted as its content length plus 200 for overhead; the system prompt
        ' is not counted.
        Dim ApproxLength = Trimmed.Sum(Function(m) (If(m.Content, "")).Length + 200)
        ' Trimming example: ten messages of 15,000 characters count 152,000. Dropping the oldest
        ' three gives 106,400, so seven are sent. At least four remain even if they exceed the
        ' limit.
        While ApproxLength > 120000 AndAlso Trimmed.Count > 4
            Dim Removed = Trimmed(0)
            ApproxLength -= If(Removed.Content, "").Length + 200
            Trimmed.RemoveAt(0)
        End While
        For Each Message In Trimmed
            Result.Add(Message.ToRequestToken())
        Next
        Return Result
    End Function

#End Region

#Region "对话云同步"

    ''' <summary>
    ''' 同步一次对话的元数据到服务端（POST /api/ai/conversations）。
    ''' 消息内容由 TrySyncMessages 单独同步。
    ''' </summary>
    Public Sub TrySyncConversation(Conversation As PCLXAiConversation)
        ' Skipped silently for anonymous users, with no error or log.
        If Conversation Is Nothing OrElse Not IsLoggedIn Then Exit Sub
        ' Runs on the thread pool and returns immediately; the caller gets no result or exception.
        Task.Run(Sub()
                     Try
                         ' The body is built inside the task, so it reflects the conversation's
                         ' fields when the task runs, not when this method was called.
                         Dim Body = New JObject(
                             New JProperty("id", Conversation.Id),
                             New JProperty("title", Conversation.Title),
                             New JProperty("model", Conversation.Model),
                             New JProperty("source", Conversation.Source),
                             New JProperty("parentId", If(Conversation.ParentId, "")),
                             New JProperty("updatedAt", Conversation.UpdatedAt.ToUniversalTime().ToString("o"))
                         )
                         ' Errors from this call are only logged below, since the conversation is
                         ' already stored locally.
                         PclxApi("/api/ai/conversations", "POST", Body, True, True)
                     Catch ex As Exception
                         Logger.Warn(ex, "PCL-X AI 会话云同步失败（本地已保存，不影响使用）", LogBehavior.ToastIfDebug)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' 同步一次对话里的全部消息到服务端（POST /api/ai/conversations/{id}/messages）。
    ''' 每次都上传全量消息列表（不做增量）。
    ''' </summary>
    Public Sub TrySyncMessages(Conversation As PCLXAiConversation)
        ' Nothing is sent for an empty conversation, so a server-side list is never cleared
        ' through this method.
        If Conversation Is Nothing OrElse Not IsLoggedIn OrElse Conversation.Messages Is Nothing OrElse Conversation.Messages.Count = 0 Then Exit Sub
        Task.Run(Sub()
                     Try
                         Dim Msgs = New JArray()
                         ' The message list is enumerated inside the background task, at the
                         ' moment the task runs.
                         For Each Message In Conversation.Messages
                             If Message Is Nothing Then Continue For
                             Dim Obj = New JObject(
                                 New JProperty("role", Message.Role),
                                 New JProperty("content", If(Message.Content, "")),
                                 New JProperty("createdAt", Message.CreatedAt.ToUniversalTime().ToString("o"))
                             )
                             ' Tool calls are attached only to messages that have them, each
                             ' serialised through its own ToRequestToken.
                             If Message.HasToolCalls Then
                                 Dim ToolArr = New JArray()
                                 For Each ToolCall In Message.ToolCalls
                                     ToolArr.Add(ToolCall.ToRequestToken())
                                 Next
                                 Obj("toolCalls") = ToolArr
                             End If
                             ' toolCallId is included only for messages that answer a tool call.
                             If Not String.IsNullOrEmpty(Message.ToolCallId) Then Obj("toolCallId") = Message.ToolCallId
                             Msgs.Add(Obj)
                         Next
                         Dim Body = New JObject(New JProperty("messages", Msgs))
                         ' The id is URL-escaped so ids with slashes or spaces stay one path
                         ' segment.
                         PclxApi($"/api/ai/conversations/{Uri.EscapeDataString(Conversation.Id)}/messages", "POST", Body, True, True)
                     Catch ex As Exception
                         Logger.Warn(ex, "PCL-X AI 消息云同步失败（本地已保存，不影响使用）", LogBehavior.ToastIfDebug)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' 拉取账号在云端保存的对话列表（GET /api/ai/conversations）。
    ''' 返回服务器返回的原始 JSON，未做本地合并；由调用方决定怎么合并。
    ''' </summary>
    Public Function TryGetCloudConversations() As JToken
        Try
            ' Unlike the sync methods this call is synchronous, and any failure is logged and
            ' turned into Nothing.
            Return PclxApi("/api/ai/conversations", "GET", Nothing, True, True)
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X AI 云端会话拉取失败", LogBehavior.ToastIfDebug)
            Return Nothing
        End Try
    End Function

#End Region

End Module
