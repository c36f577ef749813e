Imports Xunit

''' <summary>
''' Checks the points calls of ModPCLX for a freshly registered user: the starting balance, recharge
''' orders through their whole life, and one-time redeem codes. Errors are read through ApiCode.
''' </summary>
Public Class PointsTests
    Inherits TestBase

    <Fact>
    Public Sub Balance()
        LoginNewUser()
        Assert.Equal(100, ModPCLX.GetPointsBalance().Value(Of Integer)("points"))
    End Sub

    <Fact>
    Public Sub Orders_CreateListCancel()
        LoginNewUser()
        Dim Order = ModPCLX.CreateOrder(10.0)
        ' An amount of 10.0 must come back as 900 credits.
        Assert.Equal(900, Order.Value(Of Integer)("credits"))
        Dim OrderNo = Order.Value(Of String)("orderNo")
        Assert.Equal("PCLX-" & OrderNo, Order.Value(Of String)("remark"))
        Dim Listed = ModPCLX.GetOrders()("items")(0)
        Assert.Equal(OrderNo, Listed.Value(Of String)("orderNo"))
        Assert.Equal("pending", Listed.Value(Of String)("status"))
        ModPCLX.CancelOrder(OrderNo)
        Assert.Equal("canceled", ModPCLX.GetOrders()("items")(0).Value(Of String)("status"))
        ' A second cancel gives VALIDATION rather than NOT_FOUND, because the order still exists
        ' but is no longer pending.
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLX.CancelOrder(OrderNo)))
        Assert.Equal("NOT_FOUND", ApiCode(Sub() ModPCLX.CancelOrder("nope")))
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLX.CreateOrder(0.5)))
    End Sub

    <Fact>
    Public Sub RedeemCode_UsableOnce()
        LoginNewUser()
        Assert.Equal(500, ModPCLX.RedeemCode("PCLX-2026").Value(Of Integer)("credits"))
        ' ModPCLX.Points already holds 100 + 500 = 600 after the redeem call, with no separate
        ' balance request.
        Assert.Equal(600, ModPCLX.Points)
        ' Using a code again reports NOT_FOUND.
        Assert.Equal("NOT_FOUND", ApiCode(Sub() ModPCLX.RedeemCode("PCLX-2026")))
    End Sub

End Class
