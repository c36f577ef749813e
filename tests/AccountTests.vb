Imports Xunit

Public Class AccountTests
    Inherits TestBase

    <Fact>
    Public Sub RegisterProfilePasswordLogoutLogin()
        ' The test uses pass1234 as the current password of the account that LoginNewUser creates
        ' and names.
        Dim Name = LoginNewUser()
        Assert.True(ModPCLX.IsLoggedIn)
        ModPCLX.UpdateProfile("新昵称")
        Assert.Equal("新昵称", ModPCLX.DisplayName)
        ModPCLX.ChangePassword("pass1234", "word5678")
        ModPCLX.Logout()
        Assert.False(ModPCLX.IsLoggedIn)
        ' After the change the old password must be refused, and the expected code is VALIDATION,
        ' not UNAUTHORIZED.
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLX.Login(Name, "pass1234")))
        ModPCLX.Login(Name, "word5678")
        ' A new account is expected to hold 100 points, which the profile and password calls leave
        ' untouched.
        Assert.Equal(100, ModPCLX.Points)
    End Sub

    <Fact>
    Public Sub CheckIn_OncePerDay()
        LoginNewUser()
        ' The first check-in is expected to give 10 credits, so 100 + 10 = 110; a second one the
        ' same day gives VALIDATION.
        Assert.Equal(10, ModPCLX.CheckIn().Value(Of Integer)("credits"))
        Assert.Equal(110, ModPCLX.Points)
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLX.CheckIn()))
        ' The check-in must be the first ledger item, so the newest entry comes first, and its
        ' balance is the total after it.
        Dim Ledger = ModPCLX.GetPointsLedger()("items")
        Assert.Equal("每日签到", Ledger(0).Value(Of String)("reason"))
        Assert.Equal(110, Ledger(0).Value(Of Integer)("balance"))
    End Sub

    <Fact>
    Public Sub ExpiredToken_RefreshedAndRetried()
        LoginNewUser()
        Dim Raised = 0
        Dim Handler As ModPCLX.LoggedInChangedEventHandler = Sub() Raised += 1
        AddHandler ModPCLX.LoggedInChanged, Handler
        Try
            ' The server is expected to reject this token, so RefreshUser must use the refresh
            ' token, retry, and raise LoggedInChanged exactly once.
            ModPCLX.AccessToken = "at_expired"
            ModPCLX.RefreshUser()
            Assert.True(ModPCLX.IsLoggedIn)
            Assert.NotEqual("at_expired", ModPCLX.AccessToken)
            Assert.Equal(1, Raised)
        Finally
            RemoveHandler ModPCLX.LoggedInChanged, Handler
        End Try
    End Sub

    <Fact>
    Public Sub FailedRefresh_ClearsAccount()
        LoginNewUser()
        ModPCLX.AccessToken = "at_expired"
        ' With only the access token stale the refresh succeeds and the retried call gets
        ' NOT_FOUND for the unknown task, so the user stays logged in.
        Assert.Equal("NOT_FOUND", ApiCode(Sub() ModPCLX.GetAiTask("task_999")))
        Assert.True(ModPCLX.IsLoggedIn)
        ModPCLX.AccessToken = "at_expired"
        ' When the refresh token is unknown too, the refresh fails, the call reports UNAUTHORIZED
        ' and the account is cleared.
        ModPCLX.RefreshToken = "rt_unknown"
        Assert.Equal("UNAUTHORIZED", ApiCode(Sub() ModPCLX.GetPointsBalance()))
        Assert.Null(ModPCLX.User)
        Assert.False(ModPCLX.IsLoggedIn)
    End Sub

End Class
