' Wraps every call to the PCL-X web API in one blocking helper and keeps the login state in
' module-level properties. PclxApi builds each request with version and device headers, adds a
' bearer header when asked, and unwraps the ok/data/error envelope. On a 401 it refreshes the
' tokens once and repeats the call. Login, Register and RefreshTokens store their results through
' SaveAccount, which encrypts the refresh token and user object with DPAPI into an account file.
' LoadAccount reads that file back at startup, and ClearAccount wipes both memory and file. The
' feature wrappers below only build paths and bodies, and the redeem, check-in, chat and image
' calls re-read the user afterwards.
Imports MeloongCore
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' PCL-X 动态中心的所有后端交互统一走这里。
''' 本地账户使用 Windows DPAPI 加密存储。
''' </summary>
Public Module ModPCLX

    ''' <summary>PCL-X 动态中心 API 根地址。</summary>
    Public ReadOnly ApiBase As String = If(Environment.GetEnvironmentVariable("PCLX_API_BASE"), "https://api.pclx.example")

    ''' <summary>PCL-X 官方网站域名。</summary>
    Public Const SiteUrl As String = "https://www.pclx.example"

    ''' <summary>项目在 GitHub 的地址。</summary>
    Public Const GithubUrl As String = "https://github.com/taldetra-pclx/PCL-X"

    ''' <summary>捐赠的外部链接。</summary>
    Public Const AfdianUrl As String = "https://ifdian.net/a/taldetra"

    ''' <summary>PCL-X 客户端版本号，随发版更新。</summary>
    Public Const ClientVersion As String = "0.1.4"

    ''' <summary>人民币兑换积分的比率（1 分 = 0.9 积分，即 1 元 = 90 积分）。</summary>
    Public Const RechargeCreditRate As Double = 0.9

    '登录态（运行时；仅 RefreshToken + User 会持久化到 DPAPI 文件）
    ''' <summary>访问令牌（运行时，不持久化）。</summary>
    Public Property AccessToken As String = ""
    ''' <summary>刷新令牌。</summary>
    Public Property RefreshToken As String = ""
    ''' <summary>当前登录用户的 API 返回对象（含 points / role 等）。</summary>
    Public Property User As JObject = Nothing

    ''' <summary>登录态变化事件：登录、登出、用户信息刷新时触发。</summary>
    Public Event LoggedInChanged()

    ''' <summary>是否已登录（已经拿到 AccessToken 和 User 对象）。</summary>
    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            ' Both parts are needed because LoadAccount can restore User from disk with no access
            ' token. An access token exists only after a login, register or refresh in this
            ' process.
            Return User IsNot Nothing AndAlso Not String.IsNullOrEmpty(AccessToken)
        End Get
    End Property

    ''' <summary>当前用户的显示名称（昵称优先，回落到用户名）。</summary>
    Public ReadOnly Property DisplayName As String
        Get
            If User Is Nothing Then Return ""
            Dim nick = User.Value(Of String)("nickname")
            ' An empty or missing nickname falls back to username. If both are missing, the result
            ' is Nothing rather than an empty string.
            Return If(String.IsNullOrEmpty(nick), User.Value(Of String)("username"), nick)
        End Get
    End Property

    ''' <summary>当前积分余额。</summary>
    Public ReadOnly Property Points As Integer
        Get
            If User Is Nothing Then Return 0
            Dim tk = User("points")
            ' A missing field or a JSON null points value reads as 0, for example {"points": null}
            ' gives 0; anything else is converted to Integer.
            Return If(tk Is Nothing OrElse tk.Type = JTokenType.Null, 0, tk.Value(Of Integer)())
        End Get
    End Property

    ''' <summary>当前用户是否是管理员。</summary>
    Public ReadOnly Property IsAdmin As Boolean
        Get
            ' The comparison is case-sensitive and exact. A missing role comes back as Nothing,
            ' which VB compares as an empty string, so it is not admin.
            Return User IsNot Nothing AndAlso User.Value(Of String)("role") = "admin"
        End Get
    End Property

#Region "DPAPI 持久化：本地账户的 refreshToken + user 存到 %APPDATA%\PCL-X\account.dat"

    Private ReadOnly Property DataDir As String
        Get
            ' The folder is created on every read so that callers can write into it straight away.
            ' CreateDirectory does nothing when the folder already exists.
            Dim Dir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PCL-X")
            IO.Directory.CreateDirectory(Dir)
            Return Dir
        End Get
    End Property

    Private ReadOnly Property AccountFile As String
        Get
            Return IO.Path.Combine(DataDir, "account.dat")
        End Get
    End Property

    Private ReadOnly Property DeviceFile As String
        Get
            Return IO.Path.Combine(DataDir, "device.txt")
        End Get
    End Property

    ''' <summary>
    ''' Cache for DeviceId. An empty value means the id has not yet been resolved in this process.
    ''' </summary>
    Private _DeviceId As String = ""

    ''' <summary>设备 ID：首次调用时生成并持久化，用于 X-PCLX-Device 请求头。</summary>
    Public ReadOnly Property DeviceId As String
        Get
            If _DeviceId <> "" Then Return _DeviceId

            ' Read errors are swallowed. An unreadable or blank file leaves the cache empty, so a
            ' fresh id is generated below.
            Try
                If IO.File.Exists(DeviceFile) Then
                    _DeviceId = IO.File.ReadAllText(DeviceFile).Trim()
                End If
            Catch

            End Try

            If String.IsNullOrEmpty(_DeviceId) Then
                ' Format N gives 32 hex digits with no hyphens. If the write below fails, the id
                ' still lasts for this process, but the next launch generates a different one.
                _DeviceId = Guid.NewGuid().ToString("N")

                Try
                    IO.File.WriteAllText(DeviceFile, _DeviceId)
                Catch

                End Try
            End If

            Return _DeviceId
        End Get
    End Property

    ''' <summary>
    ''' DPAPI with CurrentUser scope means only the same Windows user on the same machine can
    ''' decrypt the result. The output is Base64 so it can be stored as text. Any failure yields an
    ''' empty string, which SaveAccount treats as nothing to write.
    ''' </summary>
    Private Function ProtectText(Text As String) As String
        Try
            Dim Bytes = System.Text.Encoding.UTF8.GetBytes(Text)
            Dim [Protected] As Byte() = System.Security.Cryptography.ProtectedData.Protect(Bytes, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String([Protected])
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reverses ProtectText. Bad Base64, a file written by another user or machine, or any other
    ''' decryption failure all yield an empty string, which LoadAccount treats as no saved account.
    ''' </summary>
    Private Function UnprotectText(Text As String) As String
        Try
            Dim Bytes = Convert.FromBase64String(Text)
            Dim Plain As Byte() = System.Security.Cryptography.ProtectedData.Unprotect(Bytes, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return System.Text.Encoding.UTF8.GetString(Plain)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>启动时从 DPAPI 文件加载上次保存的登录态。文件不存在/解密失败都不抛。</summary>
    Public Sub LoadAccount()
        Try
            If Not IO.File.Exists(AccountFile) Then Return
            Dim Json As String = UnprotectText(IO.File.ReadAllText(AccountFile))
            If String.IsNullOrEmpty(Json) Then Return
            Dim Obj As JObject = JObject.Parse(Json)
            ' Appending an empty string turns a missing refreshToken into an empty string instead
            ' of Nothing, so the IsNullOrEmpty checks elsewhere see only one case.
            RefreshToken = Obj.Value(Of String)("refreshToken") & ""
            Dim UserToken As JToken = Obj("user")
            If UserToken IsNot Nothing Then
                User = DirectCast(UserToken, JObject)
            End If
            ' AccessToken is still empty at this point, so IsLoggedIn stays False until the
            ' refresh below succeeds.
            Logger.Info($"PCL-X 已恢复本地账户：{DisplayName}")
            '顺手尝试刷新一次登录态
            Try
                ' LoggedInChanged fires only after a successful refresh. A failed refresh is
                ' logged by the inner Catch and does not abort loading, so the restored refresh
                ' token and user stay in place.
                If Not String.IsNullOrEmpty(RefreshToken) Then
                    RefreshTokens()
                    RaiseEvent LoggedInChanged()
                End If
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X 刷新登录状态失败", LogBehavior.ToastIfDebug)
            End Try
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X 读取本地账户失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>把当前登录态加密落盘。</summary>
    Public Sub SaveAccount()
        Try
            ' Only the refresh token and the user are stored. The access token is never written,
            ' so each launch must refresh before authenticated calls can carry a bearer header.
            Dim Obj As New JObject(
                New JProperty("refreshToken", RefreshToken),
                New JProperty("user", User)
            )
            Dim Json As String = ProtectText(Obj.ToString(Formatting.None))
            ' An empty result means encryption failed, and the existing file is kept rather than
            ' overwritten with nothing.
            If Json <> "" Then IO.File.WriteAllText(AccountFile, Json)
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X 保存本地账户失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>清除本地账户（登出 / 用户主动退出登录）。</summary>
    Public Sub ClearAccount()
        AccessToken = ""
        RefreshToken = ""
        User = Nothing
        ' Deletion errors are ignored. The in-memory state is still cleared and the event still
        ' fires, even if the file remains on disk.
        Try
            If IO.File.Exists(AccountFile) Then IO.File.Delete(AccountFile)
        Catch

        End Try
        RaiseEvent LoggedInChanged()
    End Sub

#End Region

#Region "HTTP 客户端（单例）"

    ''' <summary>
    ''' A single HttpClient is shared by every request for the life of the process, and EnsureHttp
    ''' configures it lazily.
    ''' </summary>
    Private ReadOnly _Http As New System.Net.Http.HttpClient()
    Private _HttpInited As Boolean = False
    Private ReadOnly _HttpInitLock As New Object

    Private Sub EnsureHttp()
        If _HttpInited Then Return
        ' HttpClient rejects Timeout changes after its first request, so this must run before any
        ' SendAsync. The lock holds concurrent first callers back until the settings are made, and
        ' the flag is set even when they throw, so they are not retried.
        SyncLock _HttpInitLock
            ' Checked again inside the lock because another thread may have finished
            ' initialisation while this one was waiting.
            If _HttpInited Then Return
            Try
                _Http.Timeout = TimeSpan.FromSeconds(60)
                _Http.DefaultRequestHeaders.UserAgent.ParseAdd("PCL-X/" & ClientVersion)
            Catch

            End Try
            _HttpInited = True
        End SyncLock
    End Sub

    ''' <summary>统一打 PCL-X API。</summary>
    ''' <param name="Path">例如 "/api/me"。</param>
    ''' <param name="Method">HTTP 方法，默认 GET。</param>
    ''' <param name="Body">JSON 请求体。</param>
    ''' <param name="RequireAuth">是否要带 Authorization header。</param>
    ''' <param name="RetryOnAuthFail">401 时是否自动尝试 refresh 后重试一次。</param>
    ''' <returns>响应体中的 data 字段（若 ok=true）。</returns>
    Public Function PclxApi(Path As String, Optional Method As String = "GET", Optional Body As JObject = Nothing, Optional RequireAuth As Boolean = True, Optional RetryOnAuthFail As Boolean = True) As JToken
        EnsureHttp()
        ' ApiBase and Path are joined as plain text. Path must therefore start with a slash and
        ' already contain any escaped query string.
        Dim Req As New System.Net.Http.HttpRequestMessage(New System.Net.Http.HttpMethod(Method), ApiBase & Path)
        Req.Headers.TryAddWithoutValidation("X-PCLX-Version", ClientVersion)
        ' Reading DeviceId may create the device file during the first request.
        Req.Headers.TryAddWithoutValidation("X-PCLX-Device", DeviceId)
        ' With RequireAuth False, or before any access token exists, the request goes out without
        ' Authorization. The server's reply then decides whether that was enough.
        If RequireAuth AndAlso Not String.IsNullOrEmpty(AccessToken) Then
            Req.Headers.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", AccessToken)
        End If
        If Body IsNot Nothing Then
            Req.Content = New System.Net.Http.StringContent(Body.ToString(Formatting.None), System.Text.Encoding.UTF8, "application/json")
        End If
        Dim Resp As System.Net.Http.HttpResponseMessage
        Try
            ' This blocks the calling thread until the response arrives or the 60-second timeout
            ' expires. Any transport error, including the timeout, becomes code NETWORK with the
            ' underlying message appended.
            Resp = _Http.SendAsync(Req).GetAwaiter().GetResult()
        Catch ex As Exception
            Throw New PCLXException("NETWORK", "无法连接 PCL-X 服务器，请检查网络：" & ex.Message)
        End Try
        Dim RespText As String = ""
        Try
            ' A body that cannot be read leaves RespText empty. That then fails to parse and
            ' surfaces as BAD_RESPONSE.
            RespText = Resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        Catch

        End Try
        ' Retries at most once, because the recursive call passes RetryOnAuthFail False. Only a
        ' refresh that the server refuses clears the whole local account and surfaces as
        ' UNAUTHORIZED; a refresh that cannot reach the server, and any failure of the retried
        ' request, reach the caller as they are.
        If Resp.StatusCode = System.Net.HttpStatusCode.Unauthorized AndAlso RequireAuth AndAlso RetryOnAuthFail AndAlso Not String.IsNullOrEmpty(RefreshToken) Then
            Try
                RefreshTokens()
            Catch ex As PCLXException When ex.Code <> "NETWORK" AndAlso ex.Code <> "BAD_RESPONSE"
                ClearAccount()
                Throw New PCLXException("UNAUTHORIZED", "登录已过期，请重新登录")
            End Try
            ' The recursive call builds a new request, so it picks up the AccessToken that
            ' RefreshTokens just stored. A request message cannot be sent twice anyway.
            Return PclxApi(Path, Method, Body, RequireAuth, False)
        End If
        Dim Parsed As JObject
        Try
            ' The HTTP status is not checked separately. Any reply whose body is the JSON envelope
            ' is judged by its ok field, so a 4xx or 5xx reply with ok false still yields the
            ' server's own error code.
            Parsed = JObject.Parse(RespText)
        Catch ex As Exception
            Throw New PCLXException("BAD_RESPONSE", $"服务器返回异常（HTTP {CInt(Resp.StatusCode)}）")
        End Try
        ' A missing ok field counts as failure, because Value(Of Boolean) on an absent key gives
        ' False.
        If Parsed.Value(Of Boolean)("ok") Then
            Dim DataTk = Parsed("data")
            ' When data is missing or null, an empty object is returned so callers can read fields
            ' without a null check. Otherwise any token type may come back, for example an array.
            If DataTk Is Nothing OrElse DataTk.Type = JTokenType.Null Then
                Return New JObject()
            Else
                Return DataTk
            End If
        Else
            Dim ErrTk = Parsed("error")
            ' Without an error object the code is UNKNOWN. With one, a missing code or message
            ' comes through as Nothing.
            Dim ErrCode As String = If(ErrTk Is Nothing, "UNKNOWN", ErrTk.Value(Of String)("code"))
            Dim ErrMsg As String = If(ErrTk Is Nothing, "未知错误", ErrTk.Value(Of String)("message"))
            Throw New PCLXException(ErrCode, ErrMsg)
        End If
    End Function

    ''' <summary>异步版 API 调用（不阻塞 UI 线程）。</summary>
    Public Function PclxApiAsync(Path As String, Optional Method As String = "GET", Optional Body As JObject = Nothing, Optional RequireAuth As Boolean = True) As Task(Of JToken)
        ' The blocking call runs on a thread-pool thread, and exceptions, including PCLXException,
        ' surface when the task is awaited. The 401 retry is always enabled on this path.
        Return Task.Run(Function() PclxApi(Path, Method, Body, RequireAuth, True))
    End Function

    ''' <summary>异常：API 返回失败时抛出，携带 error.code。</summary>
    Public Class PCLXException
        Inherits Exception
        ''' <summary>
        ''' Server codes pass through unchanged. The client itself raises NETWORK, BAD_RESPONSE,
        ''' UNAUTHORIZED and UNKNOWN.
        ''' </summary>
        Public ReadOnly Property Code As String
        Public Sub New(Code As String, Message As String)
            MyBase.New(Message)
            Me.Code = Code
        End Sub
    End Class

#End Region

#Region "登录态"

    ''' <summary>
    ''' Unlike RefreshTokens, this overwrites both tokens even when a field is absent. The user is
    ''' replaced only when present, and then the state is saved and listeners are notified.
    ''' </summary>
    Private Sub ApplyAuthResult(Data As JToken)
        AccessToken = Data.Value(Of String)("accessToken")
        RefreshToken = Data.Value(Of String)("refreshToken")
        Dim UserTk = Data("user")
        If UserTk IsNot Nothing Then User = DirectCast(UserTk, JObject)
        SaveAccount()
        RaiseEvent LoggedInChanged()
    End Sub

    ''' <summary>账号 + 密码登录。</summary>
    Public Sub Login(Account As String, Password As String)
        Dim Body As New JObject(
            New JProperty("account", Account),
            New JProperty("password", Password)
        )
        ' With RequireAuth False, no bearer header is sent and the 401 refresh branch is skipped.
        ' A wrong password therefore surfaces directly as the server's error.
        Dim Data = PclxApi("/api/auth/login", "POST", Body, False, True)
        ApplyAuthResult(Data)
    End Sub

    ''' <summary>注册新账号（直接注册即登录）。</summary>
    Public Sub Register(Username As String, Password As String, Optional Email As String = "")
        Dim Body As New JObject(
            New JProperty("username", Username),
            New JProperty("password", Password)
        )
        ' An empty string is treated the same as no email, so the key is left out of the body.
        If Not String.IsNullOrEmpty(Email) Then Body.Add("email", Email)
        Dim Data = PclxApi("/api/auth/register", "POST", Body, False, True)
        ApplyAuthResult(Data)
    End Sub

    ''' <summary>用 refreshToken 换新的 accessToken + 拉最新 user。</summary>
    Public Sub RefreshTokens()
        Dim Body As New JObject(
            New JProperty("refreshToken", RefreshToken)
        )
        ' RequireAuth and RetryOnAuthFail are both False. A rejected refresh token therefore
        ' throws straight back instead of recursing into another refresh.
        Dim Data = PclxApi("/api/auth/refresh", "POST", Body, False, False)
        ' Each field is replaced only when present, so a reply without a new refresh token keeps
        ' the old one. No event is raised here; LoadAccount raises one after calling this.
        If Data.Value(Of String)("accessToken") IsNot Nothing Then AccessToken = Data.Value(Of String)("accessToken")
        If Data.Value(Of String)("refreshToken") IsNot Nothing Then RefreshToken = Data.Value(Of String)("refreshToken")
        If Data("user") IsNot Nothing Then User = DirectCast(Data("user"), JObject)
        SaveAccount()
    End Sub

    ''' <summary>主动登出：通知后端作废 sessions + 清本地。</summary>
    Public Sub Logout()
        Try
            ' Any failure of the server call, including being offline, is ignored, and the local
            ' account is cleared regardless.
            If IsLoggedIn Then PclxApi("/api/auth/logout", "POST", New JObject(), True, True)
        Catch

        End Try
        ClearAccount()
    End Sub

    ''' <summary>刷新远端用户信息（不影响 tokens）。</summary>
    Public Sub RefreshUser()
        If Not IsLoggedIn Then Return
        Dim Data = PclxApi("/api/me", "GET", Nothing, True, True)
        ' Replies that are not objects leave the stored user, the file and the listeners
        ' untouched.
        If Data.Type = JTokenType.Object Then
            User = DirectCast(Data, JObject)
            SaveAccount()
            RaiseEvent LoggedInChanged()
        End If
    End Sub

    ''' <summary>修改密码。</summary>
    Public Sub ChangePassword(OldPassword As String, NewPassword As String)
        PclxApi("/api/me/password", "POST", New JObject(
            New JProperty("oldPassword", OldPassword),
            New JProperty("newPassword", NewPassword)
        ), True, True)
    End Sub

    ''' <summary>修改昵称或个人简介。传入 Nothing 表示不修改该字段。</summary>
    Public Sub UpdateProfile(Optional Nickname As String = Nothing, Optional Bio As String = Nothing)
        ' Passing neither argument sends an empty object. The user is re-fetched afterwards so
        ' that DisplayName reflects a changed nickname.
        Dim Body As New JObject
        If Nickname IsNot Nothing Then Body.Add("nickname", Nickname)
        If Bio IsNot Nothing Then Body.Add("bio", Bio)
        PclxApi("/api/me", "PATCH", Body, True, True)
        RefreshUser()
    End Sub

#End Region

#Region "积分"

    Public Function GetPointsBalance() As JToken
        Return PclxApi("/api/points/balance", "GET", Nothing, True, True)
    End Function

    Public Function GetPointsLedger(Optional Page As Integer = 1) As JToken
        ' Page is inserted into the query string as a plain integer, so page 2 requests
        ' ledger?page=2.
        Return PclxApi($"/api/points/ledger?page={Page}", "GET", Nothing, True, True)
    End Function

    Public Function GetOrders(Optional Page As Integer = 1) As JToken
        Return PclxApi($"/api/points/orders?page={Page}", "GET", Nothing, True, True)
    End Function

    Public Function CreateOrder(AmountYuan As Double) As JToken
        ' Amount is sent in yuan. At RechargeCreditRate, 10 yuan corresponds to 900 points.
        Return PclxApi("/api/points/orders", "POST", New JObject(New JProperty("amountYuan", AmountYuan)), True, True)
    End Function

    Public Function CancelOrder(OrderNo As String) As JToken
        ' Escaping stops an order number that contains / or ? from changing the path.
        Return PclxApi($"/api/points/orders/{Uri.EscapeDataString(OrderNo)}/cancel", "POST", New JObject(), True, True)
    End Function

    Public Function RedeemCode(Code As String) As JToken
        ' The user is re-fetched after redeeming so that Points shows the new balance.
        Dim R = PclxApi("/api/points/redeem", "POST", New JObject(New JProperty("code", Code)), True, True)
        RefreshUser()
        Return R
    End Function

    Public Function CheckIn() As JToken
        Dim R = PclxApi("/api/points/checkin", "POST", New JObject(), True, True)
        RefreshUser()
        Return R
    End Function

    Public Function GetPricing() As JToken
        ' Public endpoint: no bearer header is sent, even when the user is logged in.
        Return PclxApi("/api/points/pricing", "GET", Nothing, False, True)
    End Function

#End Region

#Region "AI"

    Public Function GetAiModels() As JToken
        Return PclxApi("/api/ai/models", "GET", Nothing, False, True)
    End Function

    Public Function AiChat(Model As String, Messages As JArray, Optional Tools As JArray = Nothing, Optional Temperature As Double = 0.7, Optional ConversationId As String = Nothing) As JToken
        Dim Body As New JObject(
            New JProperty("model", Model),
            New JProperty("messages", Messages),
            New JProperty("temperature", Temperature),
            New JProperty("stream", False)
        )
        ' temperature is always sent, and stream is fixed at False because PclxApi reads the whole
        ' reply as one JSON envelope. Tools and ConversationId are added only when given.
        If Tools IsNot Nothing Then Body.Add("tools", Tools)
        If ConversationId IsNot Nothing Then Body.Add("conversationId", ConversationId)
        Dim R = PclxApi("/api/ai/chat", "POST", Body, True, True)
        ' The user is re-fetched so that Points reflects any change in the balance.
        RefreshUser()
        Return R
    End Function

    Public Function AiGenerateImage(Prompt As String, Optional AspectRatio As String = "1:1", Optional Count As Integer = 1) As JToken
        Dim Body As New JObject(
            New JProperty("prompt", Prompt),
            New JProperty("aspectRatio", AspectRatio),
            New JProperty("n", Count)
        )
        Dim R = PclxApi("/api/ai/images", "POST", Body, True, True)
        RefreshUser()
        Return R
    End Function

    Public Function AiGenerateVideo(Prompt As String, Optional Duration As Integer = 6, Optional Resolution As String = "720p") As JToken
        Dim Body As New JObject(
            New JProperty("prompt", Prompt),
            New JProperty("duration", Duration),
            New JProperty("resolution", Resolution)
        )
        ' No RefreshUser follows this call, unlike chat and images. Points keeps its old value
        ' until some other call refreshes the user.
        Return PclxApi("/api/ai/videos", "POST", Body, True, True)
    End Function

    Public Function GetAiTask(TaskId As String) As JToken
        Return PclxApi($"/api/ai/tasks/{Uri.EscapeDataString(TaskId)}", "GET", Nothing, True, True)
    End Function

#End Region

#Region "论坛与消息"

    Public Function GetForumCategories() As JToken
        Return PclxApi("/api/forum/categories", "GET", Nothing, False, True)
    End Function

    Public Function GetForumThreads(Category As String, Optional Page As Integer = 1, Optional Sort As String = "latest", Optional Query As String = "") As JToken
        ' Category and Query are escaped, and appending an empty string turns Nothing into empty.
        ' Sort is inserted as it stands, so it must already be URL-safe, such as latest.
        Return PclxApi($"/api/forum/threads?category={Uri.EscapeDataString(Category & "")}&page={Page}&sort={Sort}&q={Uri.EscapeDataString(Query & "")}", "GET", Nothing, False, True)
    End Function

    Public Function GetForumThread(Id As String) As JToken
        ' Unlike the thread list and the posts, reading a single thread sends the bearer header
        ' when the user is logged in.
        Return PclxApi($"/api/forum/threads/{Uri.EscapeDataString(Id)}", "GET", Nothing, True, True)
    End Function

    Public Function CreateForumThread(Category As String, Title As String, Content As String) As JToken
        Return PclxApi("/api/forum/threads", "POST", New JObject(
            New JProperty("category", Category),
            New JProperty("title", Title),
            New JProperty("content", Content)
        ), True, True)
    End Function

    Public Function GetForumPosts(ThreadId As String, Optional Page As Integer = 1) As JToken
        Return PclxApi($"/api/forum/threads/{Uri.EscapeDataString(ThreadId)}/posts?page={Page}", "GET", Nothing, False, True)
    End Function

    Public Function ReplyForumThread(ThreadId As String, Content As String, Optional ParentId As String = Nothing) As JToken
        Dim Body As New JObject(New JProperty("content", Content))
        ' Without ParentId the body carries the content only.
        If ParentId IsNot Nothing Then Body.Add("parentId", ParentId)
        Return PclxApi($"/api/forum/threads/{Uri.EscapeDataString(ThreadId)}/posts", "POST", Body, True, True)
    End Function

    Public Function LikeForumThread(ThreadId As String) As JToken
        Return PclxApi($"/api/forum/threads/{Uri.EscapeDataString(ThreadId)}/like", "POST", New JObject(), True, True)
    End Function

    Public Function GetConversations() As JToken
        Return PclxApi("/api/conversations", "GET", Nothing, True, True)
    End Function

    Public Function GetMessages(ConversationId As String, Optional Before As String = Nothing) As JToken
        ' The before parameter is appended only when given, so the first request has no query
        ' string.
        Return PclxApi($"/api/conversations/{Uri.EscapeDataString(ConversationId)}/messages" & If(Before Is Nothing, "", "?before=" & Uri.EscapeDataString(Before)), "GET", Nothing, True, True)
    End Function

    Public Function SendMessage(ConversationId As String, Content As String, Optional Type As String = "markdown") As JToken
        Return PclxApi($"/api/conversations/{Uri.EscapeDataString(ConversationId)}/messages", "POST", New JObject(
            New JProperty("content", Content),
            New JProperty("type", Type)
        ), True, True)
    End Function

#End Region

#Region "好友 / 房间（v1 基础查询）"

    Public Function GetFriends() As JToken
        Return PclxApi("/api/friends", "GET", Nothing, True, True)
    End Function

    Public Function GetRooms() As JToken
        ' Rooms are public, so no bearer header is sent.
        Return PclxApi("/api/rooms", "GET", Nothing, False, True)
    End Function

#End Region

#Region "Launcher 更新"

    Public Function GetLatestLauncher() As JToken
        ' Public endpoint, so it can run before any login.
        Return PclxApi("/api/launcher/latest", "GET", Nothing, False, True)
    End Function

    ''' <summary>
    ''' 基于 GitHub 地址生成下载 URL 列表：先是各镜像代理地址，最后是原地址。
    ''' </summary>
    Public Function BuildMirrorUrls(GithubUrl As String) As List(Of String)
        ' The parameter shadows the module constant of the same name, so the argument is the
        ' address that gets wrapped. For an address U the list holds the three proxy prefixes,
        ' each glued directly before U in order, and then U itself. Callers therefore try the
        ' proxies first and fall back to the direct address. An empty input returns an empty list.
        Dim Result As New List(Of String)
        If String.IsNullOrEmpty(GithubUrl) Then Return Result
        '常见 GitHub 镜像代理
        Dim Prefixes() As String = {"https://gh-proxy.com/", "https://ghproxy.net/", "https://ghfast.top/"}
        For Each P In Prefixes
            Result.Add(P & GithubUrl)
        Next
        Result.Add(GithubUrl)
        Return Result
    End Function

#End Region

End Module
