' Stand-in for the PCL-X API's accounts and points: users with passwords, expiring access tokens renewed by
' refresh tokens, daily check-in, recharge orders, redeem codes and a ledger of every change of points.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Partial Public Class StandInServer

    ''' <summary>Points a user gets for one yuan, the rate the points page shows.</summary>
    Public Const CreditsPerYuan As Integer = 90
    Public Const CheckInCredits As Integer = 10

    Public Class UserRecord
        Public Id As String
        Public Username As String
        Public Nickname As String
        Public Email As String = ""
        Public Bio As String = ""
        Public Password As String
        Public Points As Integer
        Public Role As String = "user"
        Public LastCheckIn As Date = Date.MinValue

        Public Function ToJson() As JObject
            Return New JObject(New JProperty("id", Id), New JProperty("username", Username), New JProperty("nickname", Nickname),
                               New JProperty("bio", Bio), New JProperty("points", Points), New JProperty("role", Role))
        End Function
    End Class

    Private Class OrderRecord
        Public OrderNo As String
        Public Owner As String
        Public AmountYuan As Double
        Public Credits As Integer
        Public Status As String = "pending"
        Public CreatedAt As DateTimeOffset
    End Class

    Private ReadOnly _Users As New Dictionary(Of String, UserRecord)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _AccessTokens As New Dictionary(Of String, Tuple(Of String, DateTimeOffset))
    Private ReadOnly _RefreshTokens As New Dictionary(Of String, String)
    Private ReadOnly _Orders As New List(Of OrderRecord)
    Private ReadOnly _Ledger As New List(Of JObject)
    ''' <summary>Redeem code → credits; a used code is removed.</summary>
    Private ReadOnly _RedeemCodes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Private Sub SeedAccounts()
        AddUser("steve", "Steve", "steve1234", 1000).Email = "steve@pclx.example"
        AddUser("alex", "Alex", "alex12345", 200)
        AddUser("admin", "管理员", "admin1234", 5000).Role = "admin"
        _RedeemCodes("PCLX-WELCOME") = 100
        _RedeemCodes("PCLX-2026") = 500
    End Sub

    Private Function AddUser(Username As String, Nickname As String, Password As String, Points As Integer) As UserRecord
        Dim User As New UserRecord With {.Id = "u_" & (_Users.Count + 1), .Username = Username, .Nickname = Nickname, .Password = Password}
        _Users(Username) = User
        ChangePoints(User, Points, "注册赠送")
        Return User
    End Function

    ''' <summary>Every change of points goes through here and is written to the ledger.</summary>
    Public Sub ChangePoints(User As UserRecord, Delta As Integer, Reason As String)
        User.Points += Delta
        _Ledger.Add(New JObject(New JProperty("id", "l_" & (_Ledger.Count + 1)), New JProperty("owner", User.Username), New JProperty("change", Delta),
                                New JProperty("balance", User.Points), New JProperty("reason", Reason), New JProperty("createdAt", Stamp(DateTimeOffset.Now))))
    End Sub

    Private Function UserOfToken(Header As String) As UserRecord
        If Header Is Nothing OrElse Not Header.StartsWith("Bearer ") Then Return Nothing
        Dim Entry As Tuple(Of String, DateTimeOffset) = Nothing
        If Not _AccessTokens.TryGetValue(Header.Substring(7).Trim(), Entry) OrElse Entry.Item2 < DateTimeOffset.Now Then Return Nothing
        Return _Users(Entry.Item1)
    End Function

    Private Function IssueTokens(User As UserRecord) As JObject
        Dim Access = "at_" & Guid.NewGuid().ToString("N")
        Dim Refresh = "rt_" & Guid.NewGuid().ToString("N")
        _AccessTokens(Access) = Tuple.Create(User.Username, DateTimeOffset.Now.Add(AccessTokenLifetime))
        _RefreshTokens(Refresh) = User.Username
        Return New JObject(New JProperty("accessToken", Access), New JProperty("refreshToken", Refresh), New JProperty("user", User.ToJson()))
    End Function

    Private Shared Sub CheckPassword(Password As String)
        If Password.Length < 8 OrElse Not Regex.IsMatch(Password, "[A-Za-z]") OrElse Not Regex.IsMatch(Password, "[0-9]") Then
            Throw New ApiError("VALIDATION", "密码至少 8 位，且需同时包含字母和数字")
        End If
    End Sub

    Private Sub MapAccount()
        Map("POST", "/api/auth/login",
            Function(C)
                Dim Account = C.Str("account")
                Dim User = _Users.Values.FirstOrDefault(Function(U) U.Username.Equals(Account, StringComparison.OrdinalIgnoreCase) OrElse (U.Email <> "" AndAlso U.Email.Equals(Account, StringComparison.OrdinalIgnoreCase)))
                If User Is Nothing OrElse User.Password <> C.Str("password") Then Throw New ApiError("VALIDATION", "用户名或密码错误")
                Return IssueTokens(User)
            End Function)
        Map("POST", "/api/auth/register",
            Function(C)
                Dim Username = C.Str("username")
                If Not Regex.IsMatch(Username, "^[0-9A-Za-z_\u4e00-\u9fa5]{3,16}$") Then Throw New ApiError("VALIDATION", "用户名需为 3-16 位字母、数字、下划线或中文")
                CheckPassword(C.Str("password"))
                If _Users.ContainsKey(Username) Then Throw New ApiError("VALIDATION", "用户名已存在")
                Dim User = AddUser(Username, Username, C.Str("password"), 100)
                User.Email = C.Str("email")
                Return IssueTokens(User)
            End Function)
        Map("POST", "/api/auth/refresh",
            Function(C)
                Dim Username As String = Nothing
                If Not _RefreshTokens.TryGetValue(C.Str("refreshToken"), Username) Then Throw New ApiError("UNAUTHORIZED", "刷新令牌无效，请重新登录")
                _RefreshTokens.Remove(C.Str("refreshToken"))
                Return IssueTokens(_Users(Username))
            End Function)
        Map("POST", "/api/auth/logout",
            Function(C)
                For Each Key In _AccessTokens.Where(Function(P) P.Value.Item1 = C.User.Username).Select(Function(P) P.Key).ToList()
                    _AccessTokens.Remove(Key)
                Next
                For Each Key In _RefreshTokens.Where(Function(P) P.Value = C.User.Username).Select(Function(P) P.Key).ToList()
                    _RefreshTokens.Remove(Key)
                Next
                Return Nothing
            End Function, NeedsAuth:=True)
        Map("GET", "/api/me", Function(C) C.User.ToJson(), NeedsAuth:=True)
        Map("PATCH", "/api/me",
            Function(C)
                If C.Body.ContainsKey("nickname") Then
                    Dim Nickname = C.Str("nickname")
                    If Nickname = "" OrElse Nickname.Length > 20 Then Throw New ApiError("VALIDATION", "昵称需为 1-20 个字符")
                    C.User.Nickname = Nickname
                End If
                If C.Body.ContainsKey("bio") Then C.User.Bio = C.Str("bio")
                Return C.User.ToJson()
            End Function, NeedsAuth:=True)
        Map("POST", "/api/me/password",
            Function(C)
                If C.User.Password <> C.Str("oldPassword") Then Throw New ApiError("VALIDATION", "原密码错误")
                CheckPassword(C.Str("newPassword"))
                C.User.Password = C.Str("newPassword")
                Return Nothing
            End Function, NeedsAuth:=True)

        Map("GET", "/api/points/balance",
            Function(C)
                Dim Spent = -_Ledger.Where(Function(L) L.Value(Of String)("owner") = C.User.Username AndAlso L.Value(Of Integer)("change") < 0 AndAlso
                    DateTimeOffset.Parse(L.Value(Of String)("createdAt")).Date = Date.Today).Sum(Function(L) L.Value(Of Integer)("change"))
                Return New JObject(New JProperty("points", C.User.Points), New JProperty("todaySpent", Spent), New JProperty("todayLimit", 2000))
            End Function, NeedsAuth:=True)
        Map("GET", "/api/points/ledger",
            Function(C) Paged(_Ledger.Where(Function(L) L.Value(Of String)("owner") = C.User.Username).Reverse(), C.Page(), Function(L) L), NeedsAuth:=True)
        Map("GET", "/api/points/orders",
            Function(C) Paged(_Orders.Where(Function(O) O.Owner = C.User.Username).Reverse(), C.Page(), Function(O) OrderJson(O)), NeedsAuth:=True)
        Map("POST", "/api/points/orders",
            Function(C)
                Dim Amount = If(C.Body?("amountYuan")?.Value(Of Double)(), 0)
                If Amount < 1 OrElse Amount > 2000 Then Throw New ApiError("VALIDATION", "充值金额需在 1-2000 元之间")
                Dim Order As New OrderRecord With {.OrderNo = DateTime.Now.ToString("yyyyMMdd") & (_Orders.Count + 1).ToString("0000"), .Owner = C.User.Username,
                    .AmountYuan = Math.Round(Amount, 2), .Credits = CInt(Math.Floor(Amount * CreditsPerYuan)), .CreatedAt = DateTimeOffset.Now}
                _Orders.Add(Order)
                Return OrderJson(Order)
            End Function, NeedsAuth:=True)
        Map("POST", "/api/points/orders/([^/]+)/cancel",
            Function(C)
                Dim Order = _Orders.FirstOrDefault(Function(O) O.OrderNo = C.Arg(1) AndAlso O.Owner = C.User.Username)
                If Order Is Nothing Then Throw New ApiError("NOT_FOUND", "订单不存在")
                If Order.Status <> "pending" Then Throw New ApiError("VALIDATION", "只能取消待支付的订单")
                Order.Status = "canceled"
                Return OrderJson(Order)
            End Function, NeedsAuth:=True)
        Map("POST", "/api/points/redeem",
            Function(C)
                Dim Credits As Integer
                If Not _RedeemCodes.TryGetValue(C.Str("code"), Credits) Then Throw New ApiError("NOT_FOUND", "兑换码不存在或已被使用")
                _RedeemCodes.Remove(C.Str("code"))
                ChangePoints(C.User, Credits, "兑换码 " & C.Str("code").ToUpperInvariant())
                Return New JObject(New JProperty("credits", Credits), New JProperty("balance", C.User.Points))
            End Function, NeedsAuth:=True)
        Map("POST", "/api/points/checkin",
            Function(C)
                If C.User.LastCheckIn.Date = Date.Today Then Throw New ApiError("VALIDATION", "今天已经签到过了，明天再来吧")
                C.User.LastCheckIn = Date.Now
                ChangePoints(C.User, CheckInCredits, "每日签到")
                Return New JObject(New JProperty("credits", CheckInCredits), New JProperty("balance", C.User.Points))
            End Function, NeedsAuth:=True)
        Map("GET", "/api/points/pricing",
            Function(C) New JObject(New JProperty("creditsPerYuan", CreditsPerYuan), New JProperty("checkInCredits", CheckInCredits), New JProperty("models", ModelList())))
    End Sub

    Private Shared Function OrderJson(Order As OrderRecord) As JObject
        Return New JObject(New JProperty("orderNo", Order.OrderNo), New JProperty("remark", "PCLX-" & Order.OrderNo), New JProperty("status", Order.Status),
                           New JProperty("amountYuan", Order.AmountYuan), New JProperty("credits", Order.Credits),
                           New JProperty("createdAt", Stamp(Order.CreatedAt)), New JProperty("expiresAt", Stamp(Order.CreatedAt.AddMinutes(15))))
    End Function

End Class
