' Holds the data types for an AI chat client: model descriptions with capability tags and price
' text, per-call usage, tool calls, messages, conversations, settings, and the options and result
' of one streamed chat call. Tool calls from an upstream response's tool_calls array are parsed by
' PCLXAiToolCall.FromJToken and kept in a message's ToolCalls list. PCLXAiMessage.ToRequestToken
' turns each one back into an OpenAI-compatible request element through
' PCLXAiToolCall.ToRequestToken. Properties marked JsonIgnore are derived display values, so they
' are computed on read and left out of the serialized JSON.
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' PCL-X-AI 相关数据结构。
'''<summary>后端返回的一个 AI 模型描述（模型列表中的单条）。</summary>
Public Class PCLXAiModel
    Public Property Id As String = ""
    Public Property Provider As String = ""
    Public Property Name As String = ""
    ''' <summary>
    ''' An empty or null list is read by SupportsChat as a chat model, so untagged models still
    ''' count as chat models.
    ''' </summary>
    Public Property Capabilities As New List(Of String)
    Public Property InputPerMTok As Double = 0
    Public Property OutputPerMTok As Double = 0
    ''' <summary>
    ''' Defaults to 1. DisplayName also shows 1 when this value is zero or negative.
    ''' </summary>
    Public Property Multiplier As Double = 1
    Public Property PricePerImage As Double = 0
    Public Property PricePerSecond As Double = 0

    ' 是否支持某个能力标签（chat / image / video / tools …）。
    Public Function Supports(Cap As String) As Boolean
        ' Tags are compared ordinally and case-insensitively, so "Image" matches "image". A null
        ' list gives False.
        Return Capabilities IsNot Nothing AndAlso Capabilities.Any(
            Function(c) String.Equals(c, Cap, StringComparison.OrdinalIgnoreCase))
    End Function

    '''<summary>是否是对话类模型（有 chat 能力或没有标签）。</summary>
    <JsonIgnore>
    Public ReadOnly Property SupportsChat As Boolean
        Get
            ' A model tagged only "image" returns False here, while a model with no tags at all
            ' returns True.
            Return Capabilities Is Nothing OrElse Capabilities.Count = 0 OrElse Supports("chat")
        End Get
    End Property

    '''<summary>是否支持图像生成。</summary>
    <JsonIgnore>
    Public ReadOnly Property IsImage As Boolean
        Get
            Return Supports("image")
        End Get
    End Property

    '''<summary>是否支持视频生成。</summary>
    <JsonIgnore>
    Public ReadOnly Property IsVideo As Boolean
        Get
            Return Supports("video")
        End Get
    End Property

    '''<summary>展示用名称（Name，为空时用 Id，附带倍率）。</summary>
    <JsonIgnore>
    Public ReadOnly Property DisplayName As String
        Get
            ' Falls back to Id when Name is empty, and shows the multiplier with at most two
            ' decimals. For example, Name "", Id "m1" and Multiplier 0 give "m1（×1）", and
            ' Multiplier 1.5 gives "m1（×1.5）".
            Dim nm = If(String.IsNullOrEmpty(Name), Id, Name)
            Dim mul = If(Multiplier > 0, Multiplier, 1)
            Return $"{nm}（×{mul:0.##}）"
        End Get
    End Property

    '''<summary>价格摘要。</summary>
    <JsonIgnore>
    Public ReadOnly Property PriceText As String
        Get
            ' The checks run in order: image, then video, then token prices, then the server-side
            ' fallback text. A model tagged both image and video therefore shows only the
            ' per-image price. The "$" before each brace is a literal dollar sign, so
            ' PricePerImage 0.02 renders as "$0.02".
            If IsImage Then Return $"按张计费（${PricePerImage:0.###}/张）"
            If IsVideo Then Return $"按秒计费（${PricePerSecond:0.###}/秒）"
            ' Per-token text appears when either price is positive. When both are zero, the
            ' server-settled fallback text is returned instead.
            If InputPerMTok > 0 OrElse OutputPerMTok > 0 Then
                Return $"输入 ${InputPerMTok:0.##}/M tok，输出 ${OutputPerMTok:0.##}/M tok"
            End If
            Return "价格由服务端结算"
        End Get
    End Property
End Class

'''<summary>一次 AI 调用的 usage 统计。</summary>
Public Class PCLXAiUsage
    Public Property PromptTokens As Integer = 0
    Public Property CompletionTokens As Integer = 0
    '''<summary>本次消耗的积分（点数）。</summary>
    Public Property Credits As Integer = 0
    '''<summary>调用后账户剩余积分余额。</summary>
    Public Property Balance As Integer = 0

    <JsonIgnore>
    Public ReadOnly Property DisplayText As String
        Get
            Return $"输入 {PromptTokens} tok / 输出 {CompletionTokens} tok / 消耗 {Credits} 积分（余额 {Balance}）"
        End Get
    End Property
End Class

'''<summary>
'''一个工具调用（function calling）。
''' - Arguments 是原始 JSON 字符串（OpenAI 风格要求必须保留为原始 JSON，便于回灌给上游）
''' - Result / Status / IsError 在执行后赋值
'''</summary>
Public Class PCLXAiToolCall
    '''<summary>OpenAI 工具调用 id（用于把结果回灌到上一轮消息）。</summary>
    Public Property Id As String = ""
    '''<summary>工具名（如 file_read / shell_exec）。</summary>
    Public Property Name As String = ""
    '''<summary>原始 JSON 参数（按 OpenAI 规范保留原始字符串）。</summary>
    Public Property Arguments As String = ""

    '''<summary>执行返回的结果。</summary>
    Public Property Result As String = ""
    '''<summary>是否执行失败。</summary>
    Public Property IsError As Boolean = False
    '''<summary>生命周期状态："pending" / "running" / "done" / "failed" / "denied" / "canceled"。</summary>
    Public Property Status As String = "pending"

    ''' <summary>
    ''' 序列化成 OpenAI 兼容的 tool_calls 元素（仅 function 类型）：
    ''' { "id": "...", "type": "function", "function": { "name": "...", "arguments": "..." } }
    ''' </summary>
    Public Function ToRequestToken() As JObject
        ' An empty Id gets a new 32-hex-digit GUID with no hyphens, created fresh on every call.
        ' Two serializations of the same id-less call would therefore carry different ids. A null
        ' Arguments is sent as "".
        Return New JObject(
            New JProperty("id", If(String.IsNullOrEmpty(Id), Guid.NewGuid().ToString("N"), Id)),
            New JProperty("type", "function"),
            New JProperty("function", New JObject(
                New JProperty("name", Name),
                New JProperty("arguments", If(Arguments, ""))
            )))
    End Function

    ''' <summary>
    ''' 从上游 tool_calls 数组的一项解析（兼容 OpenAI/Claude 中转站多种写法）：
    ''' { id, type, name / function: { name, arguments } } ；function.arguments 可能已是 JSON 字符串。
    ''' 解析失败返回 Nothing（调用方跳过）。
    ''' </summary>
    Public Shared Function FromJToken(Token As JToken) As PCLXAiToolCall
        ' Non-object items return Nothing, so callers can skip them instead of failing.
        If Token Is Nothing OrElse Token.Type <> JTokenType.Object Then Return Nothing
        Dim R As New PCLXAiToolCall
        R.Id = ValueOfString(Token, "id")
        ' The nested "function" object is read first. Top-level name and arguments are used only
        ' to fill values that are still empty afterwards.
        Dim Fn = Token("function")
        If Fn IsNot Nothing AndAlso Fn.Type = JTokenType.Object Then
            R.Name = ValueOfString(Fn, "name")
            Dim Arg = Fn("arguments")
            If Arg IsNot Nothing Then
                ' String arguments are kept verbatim because they already hold JSON text. Object
                ' or array arguments are re-serialized compactly, so {"path":"a"} given as an
                ' object is stored as the one-line string {"path":"a"}.
                If Arg.Type = JTokenType.String Then
                    R.Arguments = Arg.ToString
                Else
                    R.Arguments = Arg.ToString(Formatting.None)
                End If
            End If
        End If
        '兜底：少数中转站直接给 name + arguments
        If R.Name = "" Then R.Name = ValueOfString(Token, "name")
        ' The top-level "arguments" is used only when the nested form left Arguments empty. It
        ' uses the same string-versus-structure handling as above.
        If R.Arguments = "" Then
            Dim ArgTop = Token("arguments")
            If ArgTop IsNot Nothing Then
                If ArgTop.Type = JTokenType.String Then
                    R.Arguments = ArgTop.ToString
                Else
                    R.Arguments = ArgTop.ToString(Formatting.None)
                End If
            End If
        End If
        ' A missing id is generated here, so every parsed call has a key that a later tool-role
        ' message can refer to.
        If R.Id = "" Then R.Id = Guid.NewGuid().ToString("N")
        Return R
    End Function

    ''' <summary>
    ''' Returns "" for a missing key or a JSON null. Any exception from the indexer, for example
    ''' when the token is not an object, also gives "". A string JValue returns its text without
    ''' quotes.
    ''' </summary>
    Private Shared Function ValueOfString(Token As JToken, Key As String) As String
        Try
            Dim V = Token(Key)
            If V Is Nothing OrElse V.Type = JTokenType.Null Then Return ""
            Return V.ToString()
        Catch
            Return ""
        End Try
    End Function
End Class

'''<summary>单条对话消息。</summary>
Public Class PCLXAiMessage
    '''<summary>消息角色："user" / "assistant" / "system" / "tool"。</summary>
    Public Property Role As String = "user"
    '''<summary>文本内容（assistant 的工具调用轮可为空字符串）。</summary>
    Public Property Content As String = ""
    '''<summary>该条 assistant 消息里触发的工具调用（function calling）。</summary>
    Public Property ToolCalls As New List(Of PCLXAiToolCall)()
    '''<summary>如果 Role = "tool"，对应的 toolCallId（OpenAI 回灌要求携带）。</summary>
    Public Property ToolCallId As String = ""
    ''' <summary>
    ''' Set to local time when the object is constructed. Deserialization replaces it when the
    ''' stored JSON has the value.
    ''' </summary>
    Public Property CreatedAt As DateTime = Date.Now
    '''<summary>该条消息产生/消耗的积分。</summary>
    Public Property Credits As Integer = 0
    '''<summary>该条消息是否为错误信息（用于渲染提示）。</summary>
    Public Property IsError As Boolean = False
    '''<summary>是否为系统提示/分隔（持久化时一并保存以便回看）。</summary>
    Public Property IsSystemNote As Boolean = False

    '''<summary>是否带工具调用（tool_calls 非空）。</summary>
    <JsonIgnore>
    Public ReadOnly Property HasToolCalls As Boolean
        Get
            Return ToolCalls IsNot Nothing AndAlso ToolCalls.Count > 0
        End Get
    End Property

    ''' <summary>序列化成 OpenAI 兼容的 message 对象（用于构造上游请求体）：
    ''' assistant 轮若带工具调用，会一并序列化 tool_calls。</summary>
    Public Function ToRequestToken() As JObject
        ' Content is left out only when the message has tool calls and empty content. An assistant
        ' turn with two calls and Content "" becomes {"role":"assistant","tool_calls":[…]} with no
        ' content key. Every other message gets content, with null written as "".
        Dim R As New JObject
        R("role") = If(String.IsNullOrEmpty(Role), "user", Role)
        Dim HasCalls = (ToolCalls IsNot Nothing AndAlso ToolCalls.Count > 0)
        If Not HasCalls OrElse Not String.IsNullOrEmpty(Content) Then
            R("content") = If(Content, "")
        End If
        If HasCalls Then
            Dim Arr As New JArray
            For Each Tc In ToolCalls
                Arr.Add(Tc.ToRequestToken())
            Next
            R("tool_calls") = Arr
        End If
        ' tool_call_id is written only when set. This links a tool-role message to the id produced
        ' by the tool call's parsing or serialization.
        If Not String.IsNullOrEmpty(ToolCallId) Then
            R("tool_call_id") = ToolCallId
        End If
        Return R
    End Function
End Class

'''<summary>一段会话（持久化一个 JSON 文件）。</summary>
Public Class PCLXAiConversation
    Public Property Id As String = ""
    Public Property Title As String = "新对话"
    Public Property Model As String = ""
    Public Property CreatedAt As DateTime = Date.Now
    Public Property UpdatedAt As DateTime = Date.Now
    Public Property Messages As New List(Of PCLXAiMessage)
    '''<summary>是否为子会话。</summary>
    Public Property IsSubConversation As Boolean = False
    ''' <summary>
    ''' Used together with IsSubConversation to point at the conversation this one branches from.
    ''' </summary>
    Public Property ParentId As String = ""
    '''<summary>累计消耗的积分。</summary>
    Public Property CreditsSpent As Integer = 0
    '''<summary>触发该会话的来源："chat" / "image_tool" / "video_tool"。</summary>
    Public Property Source As String = "chat"

    '''<summary>用于侧栏显示的标题（含子会话标记）。</summary>
    <JsonIgnore>
    Public ReadOnly Property DisplayTitle As String
        Get
            ' A blank title becomes "新对话". The title is trimmed and cut to 40 characters plus "…".
            ' The "↳ " marker is added after the cut, so a 50-character sub-conversation title
            ' shows as 43 characters.
            Dim T = If(String.IsNullOrWhiteSpace(Title), "新对话", Title.Trim)
            If T.Length > 40 Then T = T.Substring(0, 40) & "…"
            If IsSubConversation Then Return "↳ " & T
            Return T
        End Get
    End Property

    '''<summary>副标题：最近更新时间 + 消息数。</summary>
    <JsonIgnore>
    Public ReadOnly Property SubtitleText As String
        Get
            ' The format has no year, and a null Messages list counts as 0 messages.
            Dim Time = UpdatedAt.ToString("MM-dd HH:mm")
            Dim Count = If(Messages Is Nothing, 0, Messages.Count)
            Return $"{Time} · {Count} 条消息"
        End Get
    End Property

    '''<summary>最后一条用户消息的内容（用于搜索/标题）。</summary>
    <JsonIgnore>
    Public ReadOnly Property LastUserText As String
        Get
            If Messages Is Nothing Then Return ""
            ' Role is matched with an exact, case-sensitive "user", unlike the case-insensitive
            ' capability check. Null entries are skipped, and a conversation with no user message
            ' returns "".
            Dim LastMsg = Messages.LastOrDefault(Function(m) m IsNot Nothing AndAlso m.Role = "user")
            Return If(LastMsg Is Nothing, "", LastMsg.Content)
        End Get
    End Property
End Class

'''<summary>PCL-X-AI 持久化设置。</summary>
Public Class PCLXAiSettings
    '''<summary>权限模式。</summary>
    Public Property PermissionMode As String = "ask"
    '''<summary>最近一次使用的模型 ID。</summary>
    Public Property LastModel As String = ""
    '''<summary>最近一次打开的会话 ID。</summary>
    Public Property LastConversationId As String = ""
    '''<summary>是否启用工具调用（function calling）。默认开启；关闭则纯聊天。</summary>
    Public Property EnableTools As Boolean = True
    '''<summary>单条用户消息最多允许的工具调用往返轮数（防止失控循环）。默认 12。</summary>
    Public Property MaxRounds As Integer = 12
End Class

'''<summary>调用 ModPCLXAi.StreamChat 的参数。</summary>
Public Class PCLXAiStreamOptions
    Public Property Model As String = ""
    ''' <summary>
    ''' Expected to hold message objects such as those built by PCLXAiMessage.ToRequestToken.
    ''' </summary>
    Public Property Messages As JArray = Nothing
    ''' <summary>
    ''' 工具定义数组，OpenAI 标准 function calling 工具定义（多元素）：
    ''' [ {"type":"function","function":{"name":...,"description":...,"parameters":{...}}}, ... ]
    ''' Nothing = 不传工具。
    ''' </summary>
    Public Property Tools As JArray = Nothing
    Public Property Temperature As Double = 0.7
    Public Property ConversationId As String = ""
    ''' <summary>本次流的唯一标识。</summary>
    Public Property AgentRunId As String = ""
    ''' <summary>
    ''' The default None means the call cannot be canceled unless a real token is supplied.
    ''' </summary>
    Public Property CancellationToken As CancellationToken = CancellationToken.None
End Class

'''<summary>一次 chat completion 的完整结果。</summary>
Public Class PCLXAiStreamResult
    Public Property Content As String = ""
    Public Property Thinking As String = ""
    ''' <summary>
    ''' Starts as an empty list, so a new result can be iterated without a null check.
    ''' </summary>
    Public Property ToolCalls As New List(Of PCLXAiToolCall)()
    ''' <summary>
    ''' Stays Nothing unless something assigns a usage record.
    ''' </summary>
    Public Property Usage As PCLXAiUsage = Nothing
    Public Property IsCanceled As Boolean = False
    Public Property IsCompleted As Boolean = False
    Public Property ErrorMessage As String = ""
End Class
