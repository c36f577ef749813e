' Account page that switches between a login/register form and a profile view, depending on the
' login state held outside this class. Each button handler checks its input on the UI thread, sets
' the busy flag, runs the blocking account call on a worker task, then returns to the UI thread
' with RunInUi to clear the flag, redraw through RefreshUI and show the result. IsBusy is the
' shared state that blocks overlapping requests. A subscription to ModPCLX.LoggedInChanged, added
' on Loaded and removed on Unloaded, keeps the page in step with login changes made elsewhere.
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Input
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Public Class PagePCLXAccount
    Inherits MyPageRight

    '状态：是否正在处理网络请求
    Private IsBusy As Boolean = False

    ''' <summary>
    ''' Loaded can fire each time the page is shown, so the handler added here is paired with the
    ''' RemoveHandler in Unloaded to avoid duplicate subscriptions.
    ''' </summary>
    Private Sub PagePCLXAccount_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
        RefreshUI()
        ' The cached state is drawn first, and the server copy is fetched afterwards in the
        ' background.
        If IsLoggedIn Then RefreshUserAsync()
    End Sub

    ''' <summary>刷新整个账户页面的显示状态。</summary>
    Public Sub RefreshUI()
        If IsLoggedIn Then
            PanLogin.Visibility = Visibility.Collapsed
            PanProfile.Visibility = Visibility.Visible
            ' With username "alice" and an empty nickname, this shows "alice" as the nickname,
            ' "@alice" as the handle and "P" as the avatar, because the avatar letter comes from
            ' the nickname only.
            Dim username As String = If(User Is Nothing, "", User.Value(Of String)("username"))
            Dim nickname = DisplayName
            LabNickname.Text = If(String.IsNullOrEmpty(nickname), username, nickname)
            LabUsername.Text = If(String.IsNullOrEmpty(username), "", "@" & username)
            LabAvatar.Text = If(String.IsNullOrEmpty(nickname), "P", nickname.Substring(0, 1))
            LabPoints.Text = Points.ToString()
            TextNickname.Text = If(User Is Nothing, "", User.Value(Of String)("nickname"))
        Else
            ' The logged-out branch leaves the avatar and TextNickname unchanged, since the
            ' profile panel that holds them is collapsed.
            PanLogin.Visibility = Visibility.Visible
            PanProfile.Visibility = Visibility.Collapsed
            LabNickname.Text = "未登录"
            LabUsername.Text = ""
            LabPoints.Text = "0"
        End If
        UpdateBusyState()
    End Sub

    Private Sub UpdateBusyState()
        ' All eight buttons are toggled together, including Recharge even though it makes no
        ' request.
        Dim enabled = Not IsBusy
        BtnLogin.IsEnabled = enabled
        BtnRegister.IsEnabled = enabled
        BtnLogout.IsEnabled = enabled
        BtnCheckIn.IsEnabled = enabled
        BtnRecharge.IsEnabled = enabled
        BtnSaveProfile.IsEnabled = enabled
        BtnChangePassword.IsEnabled = enabled
        BtnSync.IsEnabled = enabled
    End Sub

    Private Sub SetBusy(value As Boolean)
        IsBusy = value
        ' IsBusy changes right away on the calling thread, while the button states are updated
        ' through RunInUi, so this can be called from worker code too.
        RunInUi(Sub() UpdateBusyState(), False)
    End Sub

    Private Sub ShowError(message As String)
        RunInUi(Sub()
                    HintError.Text = message
                    HintError.Visibility = Visibility.Visible
                End Sub, False)
    End Sub

    Private Sub ClearError()
        RunInUi(Sub() HintError.Visibility = Visibility.Collapsed, False)
    End Sub

    Private Shared Function FriendlyError(ex As Exception) As String
        Dim pclEx = TryCast(ex, PCLXException)
        ' Exceptions of other types, such as plain network or JSON errors, show their raw message.
        If pclEx Is Nothing Then Return ex.Message
        Select Case pclEx.Code
            Case "RATE_LIMIT" : Return "操作太频繁了，请稍后再试。"
            Case "UNAUTHORIZED" : Return "登录已过期，请重新登录。"
            ' For validation and network codes, the message from the exception is already readable
            ' text, so it is passed through unchanged.
            Case "VALIDATION" : Return pclEx.Message
            Case "INSUFFICIENT_POINTS" : Return "积分不足，请先充值。"
            Case "NETWORK" : Return pclEx.Message
            ' Unknown codes fall back to a generic text only when the exception carries no
            ' message.
            Case Else : Return If(String.IsNullOrEmpty(pclEx.Message), "操作失败，请稍后再试。", pclEx.Message)
        End Select
    End Function

    Private Sub BtnLogin_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnLogin.Click
        If IsBusy Then Return
        ClearError()
        Dim username = TextUsername.Text.Trim()
        Dim password = TextPassword.Password
        ' These empty checks are the only client-side validation for login; length and format
        ' rules are left to the server.
        If username = "" Then ShowError("请输入用户名。") : Return
        If password = "" Then ShowError("请输入密码。") : Return
        SetBusy(True)
        Task.Run(Sub()
                     Try
                         Login(username, password)
                         RunInUi(Sub()
                                     SetBusy(False)
                                     ' The password is cleared only on success, so after a failure
                                     ' the user can correct the username without typing the
                                     ' password again.
                                     TextPassword.Password = ""
                                     RefreshUI()
                                     Hint($"登录成功，欢迎回来，{DisplayName}！", HintType.Blue, True)
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub()
                                     SetBusy(False)
                                     ShowError(FriendlyError(ex))
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    Private Sub BtnRegister_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRegister.Click
        If IsBusy Then Return
        ClearError()
        Dim username = TextUsername.Text.Trim()
        Dim password = TextPassword.Password
        Dim email = TextEmail.Text.Trim()
        ' An empty string means the input is valid; any other value is the message to display.
        Dim validationResult = ValidateRegister(username, password, email)
        If validationResult <> "" Then ShowError(validationResult) : Return
        SetBusy(True)
        Task.Run(Sub()
                     Try
                         Register(username, password, email)
                         RunInUi(Sub()
                                     SetBusy(False)
                                     TextPassword.Password = ""
                                     RefreshUI()
                                     Hint($"注册成功，欢迎加入 PCL-X，{DisplayName}！", HintType.Blue, True)
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub()
                                     SetBusy(False)
                                     ShowError(FriendlyError(ex))
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    Private Shared Function ValidateRegister(username As String, password As String, email As String) As String
        ' Length is counted in UTF-16 characters, so "ab" is rejected and a name of three Chinese
        ' characters is accepted.
        If username.Length < 3 OrElse username.Length > 16 Then Return "用户名需要 3-16 个字符。"
        If Not Regex.IsMatch(username, "^[0-9A-Za-z_\u4e00-\u9fa5]+$") Then Return "用户名只能包含字母、数字、下划线或中文。"
        If password.Length < 8 Then Return "密码至少 8 位。"
        ' "abcdefgh" passes the length rule but fails here because it has no digit.
        If Not Regex.IsMatch(password, "[A-Za-z]") OrElse Not Regex.IsMatch(password, "[0-9]") Then Return "密码需要同时包含字母和数字。"
        ' Email is optional, and an empty value skips the check. "a@b" is rejected because a dot
        ' must follow the "@" part.
        If email <> "" AndAlso Not Regex.IsMatch(email, "^[^@\s]+@[^@\s]+\.[^@\s]+$") Then Return "邮箱格式不正确。"
        Return ""
    End Function

    Private Sub BtnLogout_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnLogout.Click
        If IsBusy Then Return
        ' A result of 1 means the first button, "退出", was chosen; any other result cancels.
        If MyMsgBox("确定要退出 PCL-X 账户吗？", "退出登录", "退出", "取消", "", False, True, False, Nothing, Nothing, Nothing) <> 1 Then Return
        SetBusy(True)
        Task.Run(Sub()
                     Try
                         ' Logout errors are swallowed so the local state and UI are always reset,
                         ' whether or not the server call succeeds.
                         Logout()
                     Catch
                     End Try
                     RunInUi(Sub()
                                 SetBusy(False)
                                 RefreshUI()
                                 Hint("已退出登录。", HintType.Blue, True)
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub BtnSaveProfile_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSaveProfile.Click
        If IsBusy OrElse Not IsLoggedIn Then Return
        Dim nickname = TextNickname.Text.Trim()
        ' Profile errors use Hint rather than the HintError label used by login and register.
        If nickname = "" Then Hint("昵称不能为空。", HintType.Red, True) : Return
        SetBusy(True)
        Task.Run(Sub()
                     Try
                         UpdateProfile(nickname, Nothing)
                         RunInUi(Sub()
                                     SetBusy(False)
                                     RefreshUI()
                                     Hint("昵称已更新。", HintType.Blue, True)
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub()
                                     SetBusy(False)
                                     Hint(FriendlyError(ex), HintType.Red, True)
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    Private Sub BtnChangePassword_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnChangePassword.Click
        If IsBusy OrElse Not IsLoggedIn Then Return
        Dim oldPassword = TextOldPassword.Password
        Dim newPassword = TextNewPassword.Password
        If oldPassword = "" OrElse newPassword = "" Then Hint("请填写原密码和新密码。", HintType.Red, True) : Return
        ' Only length is checked here; the letter-and-digit rule applied at registration is not
        ' repeated.
        If newPassword.Length < 8 Then Hint("新密码至少 8 位。", HintType.Red, True) : Return
        SetBusy(True)
        Task.Run(Sub()
                     Try
                         ChangePassword(oldPassword, newPassword)
                         RunInUi(Sub()
                                     SetBusy(False)
                                     TextOldPassword.Password = ""
                                     TextNewPassword.Password = ""
                                     Hint("密码已修改。", HintType.Blue, True)
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub()
                                     SetBusy(False)
                                     Hint(FriendlyError(ex), HintType.Red, True)
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    Private Sub BtnCheckIn_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnCheckIn.Click
        If IsBusy OrElse Not IsLoggedIn Then Return
        SetBusy(True)
        Task.Run(Sub()
                     Try
                         Dim result = CheckIn()
                         ' A response without "credits" shows 0 instead of throwing; a present but
                         ' non-numeric value throws and is reported through FriendlyError.
                         Dim credits = If(result("credits") Is Nothing, 0, result.Value(Of Integer)("credits"))
                         RunInUi(Sub()
                                     SetBusy(False)
                                     RefreshUI()
                                     Hint($"签到成功，获得 {credits} 积分！", HintType.Blue, True)
                                 End Sub, False)
                     Catch ex As Exception
                         RunInUi(Sub()
                                     SetBusy(False)
                                     Hint(FriendlyError(ex), HintType.Red, True)
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    Private Sub BtnRecharge_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRecharge.Click
        ' This handler has no busy or login check, since it only opens a web page.
        OpenWebsite("https://site.example/points.html")
    End Sub

    Private Sub BtnSync_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSync.Click
        If IsLoggedIn Then
            ' Sync does not set IsBusy, so it can run alongside another request, and the hint
            ' below appears before the refresh has finished.
            RefreshUserAsync()
            Hint("正在同步账户资料……", HintType.Blue, True)
        End If
    End Sub

    Private Sub RefreshUserAsync()
        Task.Run(Sub()
                     Try
                         RefreshUser()
                         RunInUi(Sub() RefreshUI(), False)
                     Catch ex As Exception
                         ' A failed refresh is only logged, and the page keeps showing the
                         ' previous cached data.
                         Logger.Warn(ex, "PCL-X 刷新用户资料失败", LogBehavior.ToastIfDebug)
                     End Try
                 End Sub)
    End Sub

    Private Sub OnLoggedInChanged()
        ' The event may be raised from a worker thread, so the redraw is marshalled to the UI
        ' thread.
        RunInUi(Sub() RefreshUI(), False)
    End Sub

    Private Sub PagePCLXAccount_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Removing the handler stops the module-level event from holding this page and redrawing
        ' it after it has left the screen.
        RemoveHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
    End Sub

End Class
