' Code-behind for a points page where a logged-in user sees their balance, creates a recharge
' order and pays it on an external page, lists and cancels recent orders, and redeems codes. Each
' server call goes through ModPCLX on a Task.Run background thread. Any exception is turned into a
' message string, and the controls are then updated back on the UI thread through RunInUi. The
' IsBusy flag and SetBusy let only one create, cancel or redeem run at a time. The Pending* fields
' hold the last created order for the copy, open and cancel buttons, and a one-second
' DispatcherTimer counts down to that order's deadline.
Imports MeloongCore
Imports Newtonsoft.Json.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class PagePCLXPoints

    '是否正在与服务端通信或执行核销操作（防连点）
    Private IsBusy As Boolean = False
    '是否已注册登录状态变化的委托（防止重复添加）
    Private IsLoginHandlerAdded As Boolean = False

    '订单倒计时定时器
    Private CountdownTimer As DispatcherTimer = Nothing
    '订单的截止时间
    Private CountdownTarget As DateTimeOffset = DateTimeOffset.MinValue
    '倒计时是否处于运行状态
    Private CountdownRunning As Boolean = False

    '最近一次创建的订单号与备注（用于复制备注、取消订单、打开爱发电）
    Private PendingOrderNo As String = ""
    ''' <summary>
    ''' Set together by RenderOrderResult and cleared together only when that same order is
    ''' cancelled, so the three always describe one order.
    ''' </summary>
    Private PendingRemark As String = ""
    Private PendingPayUrl As String = ""

#Region "页面生命周期"

    ''' <summary>
    ''' Loaded can fire again each time the page is shown, so the flag makes sure the login handler
    ''' is attached once per load and paired with the removal in Unloaded.
    ''' </summary>
    Private Sub PagePCLXPoints_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        Try
            '监听登录状态变化，登录/退出后刷新页面
            If Not IsLoginHandlerAdded Then
                AddHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
                IsLoginHandlerAdded = True
            End If
            UpdateGuestState()
            UpdateCreditsPreview()
            '加载时自动拉取余额，未登录则显示「未登录」状态
            RefreshBalanceAsync()
            '加载订单列表
            RefreshOrdersAsync()
        Catch ex As Exception
            Logger.Error(ex, "初始化 PCL-X 积分页面失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    ''' <summary>
    ''' Detaching here stops the module-level LoggedInChanged event from calling into a page that is
    ''' no longer shown, and stopping the timer ends the per-second ticks.
    ''' </summary>
    Private Sub PagePCLXPoints_Unloaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Unloaded
        Try
            '移除事件订阅
            If IsLoginHandlerAdded Then
                RemoveHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
                IsLoginHandlerAdded = False
            End If
            '停止倒计时
            StopCountdown()
        Catch ex As Exception
            Logger.Warn(ex, "卸载 PCL-X 积分页面时出错", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>
    ''' Controls are touched only inside RunInUi, so this handler works whichever thread raises
    ''' LoggedInChanged.
    ''' </summary>
    Private Sub OnLoggedInChanged()
        '登录状态变化后刷新 UI
        RunInUi(Sub()
                    Try
                        UpdateGuestState()
                        UpdateCreditsPreview()
                        RefreshBalanceAsync()
                        RefreshOrdersAsync()
                    Catch ex As Exception
                        Logger.Warn(ex, "登录状态变化后刷新积分页面失败", LogBehavior.ToastIfDebug)
                    End Try
                End Sub, False)
    End Sub

#End Region

#Region "登录状态"

    '根据登录状态切换访客卡片的显示
    Private Sub UpdateGuestState()
        ' When logged out, the balance labels are reset here so stale numbers from a previous
        ' session are not left on screen.
        Dim isLogged As Boolean = ModPCLX.IsLoggedIn
        CardGuest.Visibility = If(isLogged, Visibility.Collapsed, Visibility.Visible)
        If Not isLogged Then
            LabBalance.Text = "—"
            LabTodaySpent.Text = "登录后显示今日消耗"
        End If
        UpdateCreditsPreview()
        ' Re-applying the current busy state re-evaluates the buttons that depend on login, such
        ' as BtnRedeem, without changing IsBusy.
        SetBusy(IsBusy)
    End Sub

#End Region

#Region "充值积分（金额预览、输入事件、充值档位）"

    '解析金额输入，返回合法金额（元），失败返回 False。
    '要求：必须是正数，范围 [1, 2000]。
    Private Shared Function TryParseAmount(Raw As String, ByRef Amount As Double) As Boolean
        ' Amount is zeroed first so callers never read a stale value on failure. Example: " 50.5 "
        ' trims to 50.5 and passes, "0.5" and "2000.01" fail the range, "1,000" fails because
        ' Float allows no group separators, and "1e3" passes as 1000.
        Amount = 0
        If String.IsNullOrWhiteSpace(Raw) Then Return False
        Dim value As Double
        If Not Double.TryParse(Raw.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
            Return False
        End If
        ' NaN and infinity are rejected explicitly because the range comparisons alone would not
        ' exclude NaN.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 1 OrElse value > 2000 Then
            Return False
        End If
        ' Rounding to cents happens after the range check, so the returned value can land exactly
        ' on a bound but never outside it.
        Amount = Math.Round(value, 2)
        Return True
    End Function

    '充值金额输入框文本变化时，实时更新积分预览
    Private Sub TextAmount_TextChanged(sender As Object, e As Windows.Controls.TextChangedEventArgs) Handles TextAmount.TextChanged
        UpdateCreditsPreview()
    End Sub

    '更新"到账 X 积分"的实时预览文本
    Private Sub UpdateCreditsPreview()
        Try
            Dim amount As Double
            ' On a valid amount the credits are floor(amount × 100 × ModPCLX.RechargeCreditRate).
            ' For 30 yuan that is Floor(3000 × RechargeCreditRate). The same formula is the
            ' fallback in RenderOrderResult, so the preview and order view agree when the server
            ' omits credits.
            If TryParseAmount(TextAmount.Text, amount) Then
                '按每元 90 积分计算
                Dim credits As Integer = CInt(Math.Floor(amount * 100 * ModPCLX.RechargeCreditRate))
                LabCreditsPreview.Text = "到账 " & credits & " 积分"
                LabCreditsPreview.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush3")
                ' The create button is enabled only for a valid amount while logged in and not
                ' busy; every other path through this method disables it.
                BtnCreateOrder.IsEnabled = ModPCLX.IsLoggedIn AndAlso Not IsBusy
            Else
                ' An empty box gets a neutral prompt, while any non-empty invalid text gets the
                ' range message.
                LabCreditsPreview.Text = If(String.IsNullOrWhiteSpace(TextAmount.Text),
                                            "请输入充值金额",
                                            "金额需在 1 - 2000 元之间")
                LabCreditsPreview.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushRedDark")
                BtnCreateOrder.IsEnabled = False
            End If
        Catch ex As Exception
            Logger.Warn(ex, "更新充值积分预览失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    '点击快捷金额按钮时，将其 Tag 写入充值金额输入框
    Private Sub BtnAmount_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnAmount10.Click, BtnAmount30.Click, BtnAmount50.Click, BtnAmount100.Click, BtnAmount200.Click
        Try
            ' The quick-amount buttons carry their amount in Tag; writing it into TextAmount
            ' triggers TextChanged, which refreshes the preview and the create button.
            Dim button = TryCast(sender, MyButton)
            If button Is Nothing OrElse button.Tag Is Nothing Then Return
            TextAmount.Text = button.Tag.ToString()
        Catch ex As Exception
            Logger.Warn(ex, "设置充值金额失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    '未登录时点击跳转到账户中心
    Private Sub BtnGoLogin_Click(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles BtnGoLogin.Click
        Try
            ' If navigation throws, the user is told to switch pages manually instead of being
            ' left with no feedback.
            FrmMain.PageChange(FormMain.PageType.Other, FormMain.PageSubType.Account)
        Catch ex As Exception
            Logger.Warn(ex, "跳转到账户中心失败", LogBehavior.ToastIfDebug)
            Hint("无法跳转到账户中心，请手动在左侧选择「账户中心」。", HintType.Red, True)
        End Try
    End Sub

#End Region

#Region "积分余额刷新"

    Private Sub BtnRefreshBalance_Click(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles BtnRefreshBalance.Click
        RefreshBalanceAsync()
    End Sub

    '异步刷新余额，未登录直接显示未登录状态
    Private Sub RefreshBalanceAsync()
        ' Logged out: no request is made and the labels are set to the same placeholders
        ' UpdateGuestState uses.
        If Not ModPCLX.IsLoggedIn Then
            RunInUi(Sub()
                        LabBalance.Text = "—"
                        LabTodaySpent.Text = "登录后显示今日消耗"
                    End Sub, False)
            Return
        End If
        ' The balance request runs off the UI thread. Its result or error text is captured in
        ' locals and applied afterwards in RunInUi, so a failure never escapes the task.
        Task.Run(Sub()
                     Dim err As String = ""
                     Dim balance As JToken = Nothing
                     Try
                         balance = ModPCLX.GetPointsBalance()
                     Catch ex As Exception
                         err = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     ' On failure the cached ModPCLX.Points is shown as the
                                     ' balance and the reason goes into the today-spent label.
                                     If Not String.IsNullOrEmpty(err) Then
                                         LabBalance.Text = ModPCLX.Points.ToString()
                                         LabTodaySpent.Text = "余额刷新失败：" & err
                                         Return
                                     End If
                                     RenderBalance(balance)
                                 Catch ex As Exception
                                     Logger.Warn(ex, "刷新积分余额 UI 失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    '渲染积分余额信息到 UI
    Private Sub RenderBalance(Token As JToken)
        '兼容 points/balance 两种字段名
        Dim balance As Integer = GetInt(Token, "points", "balance")
        ' A missing, non-integer or zero balance field falls back to the cached ModPCLX.Points, so
        ' a true zero from the server also shows the cached value.
        If balance <= 0 Then balance = ModPCLX.Points
        Dim todaySpent As Integer = GetInt(Token, "todaySpent")
        Dim todayLimit As Integer = GetInt(Token, "todayLimit")

        LabBalance.Text = balance.ToString()
        ' The daily limit is appended only when the server reports a positive one; otherwise only
        ' today's spending is shown, which is 0 if absent.
        If todayLimit > 0 Then
            LabTodaySpent.Text = "今日消耗 " & todaySpent & " 积分（每日上限 " & todayLimit & "）"
        Else
            LabTodaySpent.Text = "今日消耗 " & todaySpent & " 积分"
        End If
    End Sub

#End Region

#Region "创建订单"

    '点击创建订单（爱发电充值入口）
    Private Sub BtnCreateOrder_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnCreateOrder.Click
        '未登录直接弹提示，不创建订单
        If Not ModPCLX.IsLoggedIn Then
            Hint("请先登录后再充值。", HintType.Red, True)
            Return
        End If
        ' The busy check comes after the login check, so a logged-out click always gets the login
        ' hint.
        If IsBusy Then Return
        Dim amount As Double
        If Not TryParseAmount(TextAmount.Text, amount) Then
            ShowOrderError("请输入 1 - 2000 元之间的充值金额。")
            Return
        End If
        ClearOrderError()
        ' SetBusy(True) runs before the task starts, so a second click is blocked even before the
        ' request is sent.
        SetBusy(True)
        Task.Run(Sub()
                     Dim err As String = ""
                     Dim order As JToken = Nothing
                     Try
                         order = ModPCLX.CreateOrder(amount)
                     Catch ex As Exception
                         err = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     ' Busy is cleared first on both the success and error paths,
                                     ' so the buttons come back even when rendering below throws.
                                     SetBusy(False)
                                     If Not String.IsNullOrEmpty(err) Then
                                         ShowOrderError("创建订单失败：" & err)
                                         Return
                                     End If
                                     RenderOrderResult(order, amount)
                                     '创建订单后刷新订单列表
                                     RefreshOrdersAsync()
                                 Catch ex As Exception
                                     Logger.Warn(ex, "创建充值订单后刷新 UI 失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    '渲染创建订单返回的支付信息，并保存订单号、备注、支付链接
    Private Sub RenderOrderResult(Data As JToken, AmountYuan As Double)
        Try
            ' Each field is read by trying camelCase, snake_case and other names in order; the
            ' first present, non-null key wins and a missing one yields "".
            Dim orderNo As String = GetStr(Data, "orderNo", "order_no", "id")
            Dim credits As Integer = GetInt(Data, "credits")
            ' If the server gives no positive credits, the local estimate is used. The displayed
            ' credits are then a client-side calculation from the entered amount.
            If credits <= 0 Then credits = CInt(Math.Floor(AmountYuan * 100 * ModPCLX.RechargeCreditRate))
            Dim remark As String = GetStr(Data, "remark")
            ' Example: orderNo "A1" with no remark field gives remark "PCLX-A1"; with no order
            ' number the remark stays empty.
            If remark = "" AndAlso orderNo <> "" Then remark = "PCLX-" & orderNo
            Dim payUrl As String = GetStr(Data, "payUrl", "pay_url", "url")
            ' Without a server-supplied link, the generic ModPCLX.AfdianUrl is stored, so the open
            ' button always has a target.
            If payUrl = "" Then payUrl = ModPCLX.AfdianUrl
            Dim expiresAt As String = GetStr(Data, "expiresAt", "expireAt", "expires_at")

            '保存最近一次订单信息（用于复制备注、取消订单、打开爱发电）
            PendingOrderNo = orderNo
            PendingRemark = remark
            PendingPayUrl = payUrl

            ' Placeholder text marks fields the server omitted instead of leaving blank labels.
            LabOrderNo.Text = If(orderNo = "", "（服务器未返回订单号）", orderNo)
            LabOrderAmount.Text = "￥" & FormatAmount(AmountYuan)
            LabOrderCredits.Text = credits & " 积分"
            LabRemark.Text = If(remark = "", "（服务器未返回备注）", remark)
            '不显示支付链接
            LabPayUrl.Text = ""

            ' The panel is shown and the previous order error cleared before the countdown starts,
            ' so the countdown text appears inside a visible panel.
            PanOrderResult.Visibility = Visibility.Visible
            ClearOrderError()

            '启动倒计时
            StartCountdown(expiresAt)

            '根据最新积分刷新预览
            UpdateCreditsPreview()
        Catch ex As Exception
            Logger.Warn(ex, "显示充值订单信息失败", LogBehavior.ToastIfDebug)
            ShowOrderError("订单已创建，但显示订单信息失败：" & ex.Message)
        End Try
    End Sub

    '格式化金额为两位小数，整数时不显示小数
    Private Shared Function FormatAmount(Amount As Double) As String
        Try
            ' Near-integers print without decimals; otherwise "0.##" drops trailing zeros.
            ' Examples: 30 gives "30", 12.5 gives "12.5", 12.0005 gives "12".
            If Math.Abs(Amount - Math.Floor(Amount)) < 0.001 Then
                Return Amount.ToString("0", Globalization.CultureInfo.InvariantCulture)
            End If
            Return Amount.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        Catch
            Return Amount.ToString()
        End Try
    End Function

#End Region

#Region "订单倒计时"

    '启动订单倒计时显示。
    '有 expiresAt 时优先使用；否则默认 15 分钟。
    Private Sub StartCountdown(ExpiresAt As String)
        ' Any earlier timer is stopped and detached first, so a second order never leaves two
        ' timers writing to LabCountdown.
        StopCountdown()
        Try
            Dim target As DateTimeOffset
            ' The server deadline is parsed with the current culture. If it is missing or
            ' unparsable, the deadline is 15 minutes from now.
            If String.IsNullOrEmpty(ExpiresAt) OrElse Not DateTimeOffset.TryParse(ExpiresAt, target) Then
                '默认 15 分钟
                target = DateTimeOffset.Now.AddMinutes(15)
            End If
            CountdownTarget = target
            CountdownTimer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
            AddHandler CountdownTimer.Tick, AddressOf CountdownTick
            CountdownRunning = True
            CountdownTimer.Start()
            ' The text is set immediately because the first Tick arrives only after one full
            ' second.
            UpdateCountdownText()
        Catch ex As Exception
            Logger.Warn(ex, "启动订单倒计时失败", LogBehavior.ToastIfDebug)
            ' If the timer cannot be set up, the user still gets the remark instruction, without a
            ' deadline.
            LabCountdown.Text = "请在爱发电备注中填写「" & PendingRemark & "」，付款后等待服务器自动核销。"
        End Try
    End Sub

    Private Sub CountdownTick(sender As Object, e As EventArgs)
        UpdateCountdownText()
    End Sub

    '刷新倒计时文本
    Private Sub UpdateCountdownText()
        Try
            ' Example: 125.7 seconds left floors to 125, giving "02:05". Deadlines beyond an hour
            ' show minutes above 59, such as "90:00".
            Dim remaining As TimeSpan = CountdownTarget - DateTimeOffset.Now
            If remaining.TotalSeconds <= 0 Then
                LabCountdown.Text = "订单已超过支付时限。若已付款请等待服务器核销；若未付款请重新创建订单。"
                StopCountdown()
                Return
            End If
            ' When the deadline has passed, the expiry message is written once and the timer is
            ' stopped, so later ticks cannot overwrite it.
            Dim totalSeconds As Integer = CInt(Math.Floor(remaining.TotalSeconds))
            Dim mins As Integer = totalSeconds \ 60
            Dim secs As Integer = totalSeconds Mod 60
            LabCountdown.Text = "请在 " & mins.ToString("00") & ":" & secs.ToString("00") & " 内付款，并在爱发电备注中填写「" & PendingRemark & "」。"
        Catch ex As Exception
            Logger.Warn(ex, "更新订单倒计时失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    '停止倒计时定时器
    Private Sub StopCountdown()
        Try
            ' The Tick handler is removed and the reference dropped, so the method can be called
            ' repeatedly, including when no timer exists.
            If CountdownTimer IsNot Nothing Then
                CountdownTimer.Stop()
                RemoveHandler CountdownTimer.Tick, AddressOf CountdownTick
                CountdownTimer = Nothing
            End If
            CountdownRunning = False
        Catch ex As Exception
            Logger.Warn(ex, "停止订单倒计时失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

#End Region

#Region "订单操作（复制备注、打开爱发电、取消订单）"

    '复制付款备注
    Private Sub BtnCopyRemark_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnCopyRemark.Click
        ' The remark is empty until an order is rendered and again after that order is cancelled.
        If PendingRemark = "" Then
            Hint("没有可复制的付款备注。", HintType.Red, True)
            Return
        End If
        ClipboardSet(PendingRemark, True)
    End Sub

    '打开爱发电支付页面
    Private Sub BtnOpenAfdian_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnOpenAfdian.Click
        ' Falls back to the generic payment URL when no order has been created yet.
        OpenWebsite(If(PendingPayUrl = "", ModPCLX.AfdianUrl, PendingPayUrl))
    End Sub

    '取消最近一笔订单
    Private Sub BtnCancelOrder_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnCancelOrder.Click
        '使用最近一笔订单的订单号发起取消
        If PendingOrderNo <> "" Then
            ' An empty PendingOrderNo makes this click do nothing.
            CancelOrderAsync(PendingOrderNo)
        End If
    End Sub

    '确认后取消指定订单
    Private Sub CancelOrderAsync(OrderNo As String)
        ' Empty order numbers, such as rows whose data lacked one, and clicks while another
        ' operation runs are ignored before the confirmation dialog opens.
        If String.IsNullOrEmpty(OrderNo) OrElse IsBusy Then Return
        ' Only a dialog result of 1 goes on to cancel; any other result leaves the order
        ' untouched.
        If MyMsgBox("确定要取消订单 " & OrderNo & " 吗？", "取消订单", "取消订单", "返回", "", False, True, False, Nothing, Nothing, Nothing) <> 1 Then Return
        SetBusy(True)
        Task.Run(Sub()
                     Dim err As String = ""
                     Try
                         ModPCLX.CancelOrder(OrderNo)
                     Catch ex As Exception
                         err = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     SetBusy(False)
                                     If Not String.IsNullOrEmpty(err) Then
                                         ShowOrderError("取消订单失败：" & err)
                                         Return
                                     End If
                                     '如果取消的是当前显示的订单，隐藏订单结果面板
                                     If PendingOrderNo = OrderNo Then
                                         ' The result panel and Pending* fields are cleared only
                                         ' when the cancelled order is the one last created here;
                                         ' cancelling another row from the list leaves them alone.
                                         StopCountdown()
                                         PanOrderResult.Visibility = Visibility.Collapsed
                                         PendingOrderNo = ""
                                         PendingRemark = ""
                                         PendingPayUrl = ""
                                     End If
                                     Hint("订单已取消。", HintType.Blue, True)
                                     ' The list is refetched so the cancelled row shows its new
                                     ' status from the server.
                                     RefreshOrdersAsync()
                                 Catch ex As Exception
                                     Logger.Warn(ex, "取消订单后刷新 UI 失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

#End Region

#Region "订单列表"

    Private Sub BtnRefreshOrders_Click(sender As Object, e As Input.MouseButtonEventArgs) Handles BtnRefreshOrders.Click
        RefreshOrdersAsync()
    End Sub

    '异步查询订单列表
    Private Sub RefreshOrdersAsync()
        ' Logged out: the list is emptied and the login prompt shown without a request.
        If Not ModPCLX.IsLoggedIn Then
            RunInUi(Sub()
                        PanOrders.Children.Clear()
                        LabOrdersEmpty.Text = "登录后可查看充值订单。"
                        LabOrdersEmpty.Visibility = Visibility.Visible
                    End Sub, False)
            Return
        End If
        Task.Run(Sub()
                     Dim err As String = ""
                     Dim orders As JToken = Nothing
                     Try
                         ' Only the data returned by this single call is rendered; no further
                         ' pages are requested.
                         orders = ModPCLX.GetOrders(1)
                     Catch ex As Exception
                         err = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     ' On error the empty-state label is hidden so only the error
                                     ' message is visible.
                                     If Not String.IsNullOrEmpty(err) Then
                                         PanOrders.Children.Clear()
                                         LabOrdersEmpty.Visibility = Visibility.Collapsed
                                         ShowOrdersError("订单列表加载失败：" & err)
                                         Return
                                     End If
                                     RenderOrders(orders)
                                 Catch ex As Exception
                                     Logger.Warn(ex, "刷新订单列表 UI 失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    '渲染订单列表
    Private Sub RenderOrders(Token As JToken)
        ' Old rows and any previous list error are removed first, so each render replaces the list
        ' completely.
        PanOrders.Children.Clear()
        ClearOrdersError()
        '兼容订单分页结构
        Dim items As JArray = ExtractItems(Token)
        ' Both a missing items array and an empty one show the same empty-state text.
        If items Is Nothing OrElse items.Count = 0 Then
            LabOrdersEmpty.Text = "还没有充值订单，创建订单后会显示在这里。"
            LabOrdersEmpty.Visibility = Visibility.Visible
            Return
        End If
        LabOrdersEmpty.Visibility = Visibility.Collapsed

        Dim count As Integer = 0
        For Each item As JToken In items
            Try
                If item.Type <> JTokenType.Object Then Continue For
                ' At most 20 rows are shown. Non-object entries are skipped without counting, and
                ' a row whose build throws is logged and not counted.
                If count >= 20 Then Exit For
                PanOrders.Children.Add(BuildOrderRow(CType(item, JObject)))
                count += 1
            Catch ex As Exception
                Logger.Warn(ex, "渲染订单条目失败", LogBehavior.ToastIfDebug)
            End Try
        Next
    End Sub

    '构建一行订单列表 UI
    Private Function BuildOrderRow(Order As JObject) As FrameworkElement
        ' Unlike RenderOrderResult, the id key is not tried here, so a row with only id has an
        ' empty order number and its cancel button does nothing.
        Dim orderNo As String = GetStr(Order, "orderNo", "order_no")
        Dim remark As String = GetStr(Order, "remark")
        If remark = "" AndAlso orderNo <> "" Then remark = "PCLX-" & orderNo
        ' GetStr returns "" rather than Nothing, so lowercasing is safe. The lowercase value
        ' drives the colors, the buttons and OrderStatusText.
        Dim status As String = GetStr(Order, "status").ToLowerInvariant()
        Dim amountYuan As String = GetStr(Order, "amountYuan", "amount")
        Dim credits As Integer = GetInt(Order, "credits")
        Dim time As String = FormatTime(GetStr(Order, "createdAt"))

        ' Colors come from resource references, so rows follow theme changes made after they are
        ' built.
        Dim rowBorder As New Border With {
            .Margin = New Thickness(0, 0, 0, 6),
            .Padding = New Thickness(10, 7, 10, 7),
            .CornerRadius = New CornerRadius(4),
            .BorderThickness = New Thickness(1)
        }
        rowBorder.SetResourceReference(Border.BackgroundProperty, "ColorBrushGray8")
        rowBorder.SetResourceReference(Border.BorderBrushProperty, "ColorBrushGray6")

        ' Column 0 is star-sized for the remark and time, and the four Auto columns hold amount,
        ' credits, status and actions, in the order of the SetColumn calls below.
        Const ColumnCount As Integer = 5
        Dim rowGrid As New Grid
        rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {
            .Width = New GridLength(1, GridUnitType.Star)
        })
        For i As Integer = 0 To ColumnCount - 2
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition With {
                .Width = GridLength.Auto
            })
        Next

        Dim leftPanel As New StackPanel With {
            .VerticalAlignment = VerticalAlignment.Center
        }
        Dim remarkText As New TextBlock With {
            .Text = If(remark = "", "（无备注）", remark),
            .FontSize = 13,
            .FontWeight = FontWeights.Bold,
            .TextWrapping = TextWrapping.Wrap
        }
        remarkText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush2")
        leftPanel.Children.Add(remarkText)

        Dim labTime As New TextBlock With {
            .Text = If(time = "", "", "创建于 " & time),
            .FontSize = 11.5,
            .Margin = New Thickness(0, 2, 0, 0)
        }
        labTime.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
        leftPanel.Children.Add(labTime)

        Grid.SetColumn(leftPanel, 0)
        rowGrid.Children.Add(leftPanel)

        Dim labAmount As New TextBlock With {
            .Text = If(amountYuan = "", "", "￥" & amountYuan),
            .FontSize = 13,
            .Margin = New Thickness(12, 0, 12, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        labAmount.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
        Grid.SetColumn(labAmount, 1)
        rowGrid.Children.Add(labAmount)

        Dim labCredits As New TextBlock With {
            .Text = If(credits > 0, credits & " 积分", ""),
            .FontSize = 13,
            .Margin = New Thickness(0, 0, 12, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        labCredits.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray2")
        Grid.SetColumn(labCredits, 2)
        rowGrid.Children.Add(labCredits)

        Dim labStatus As New TextBlock With {
            .Text = OrderStatusText(status),
            .FontSize = 12.5,
            .FontWeight = FontWeights.Bold,
            .Margin = New Thickness(0, 0, 8, 0),
            .VerticalAlignment = VerticalAlignment.Center
        }
        '已支付、待支付与其他状态使用不同颜色
        If status = "paid" OrElse status = "completed" OrElse status = "success" Then
            labStatus.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush3")
        ElseIf status = "pending" Then
            labStatus.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush4")
        Else
            labStatus.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
        End If
        Grid.SetColumn(labStatus, 3)
        rowGrid.Children.Add(labStatus)

        Dim actionPanel As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .VerticalAlignment = VerticalAlignment.Center
        }
        ' Copy and cancel buttons appear only on pending orders; the action column stays empty for
        ' every other status.
        If status = "pending" Then
            Dim copyBtn As New MyButton With {
                .Text = "复制备注",
                .ColorType = MyButton.ColorState.Normal,
                .Height = 26,
                .MinWidth = 76,
                .Margin = New Thickness(0, 0, 6, 0)
            }
            AddHandler copyBtn.Click, Sub(sender As Object, e As Input.MouseButtonEventArgs)
                                          ' The lambda captures this row's remark, including the
                                          ' "PCLX-" fallback, so each row copies its own text
                                          ' rather than PendingRemark.
                                          If remark <> "" Then ClipboardSet(remark, True)
                                      End Sub
            actionPanel.Children.Add(copyBtn)

            '按订单号取消订单
            Dim cancelBtn As New MyButton With {
                .Text = "取消",
                .ColorType = MyButton.ColorState.Normal,
                .Height = 26,
                .MinWidth = 56
            }
            AddHandler cancelBtn.Click, Sub(sender As Object, e As Input.MouseButtonEventArgs)
                                            ' The click is marked handled so it does not propagate
                                            ' further up the row's visual tree.
                                            e.Handled = True
                                            CancelOrderAsync(orderNo)
                                        End Sub
            actionPanel.Children.Add(cancelBtn)
        End If
        Grid.SetColumn(actionPanel, 4)
        rowGrid.Children.Add(actionPanel)

        rowBorder.Child = rowGrid
        Return rowBorder
    End Function

    '把订单状态映射成中文
    Private Shared Function OrderStatusText(Status As String) As String
        ' Lowercasing here repeats what BuildOrderRow does, so other callers also match the
        ' case-insensitive statuses.
        Select Case If(Status, "").ToLowerInvariant()
            Case "pending" : Return "待支付"
            Case "paid", "completed", "success" : Return "已支付"
            Case "cancelled", "canceled" : Return "已取消"
            Case "expired" : Return "已过期"
            Case "refunded" : Return "已退款"
            ' Unrecognised statuses are shown as the received text, lowercased when it comes from
            ' BuildOrderRow, and empty or Nothing shows the unknown-status label.
            Case Else : Return If(String.IsNullOrEmpty(Status), "未知状态", Status)
        End Select
    End Function

#End Region

#Region "兑换码兑换"

    Private Sub BtnRedeem_Click(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles BtnRedeem.Click
        ' Same order as creating an order: login first, then busy, then input validation.
        If Not ModPCLX.IsLoggedIn Then
            Hint("请先登录后再使用兑换码。", HintType.Red, True)
            Return
        End If
        If IsBusy Then Return
        ' Surrounding whitespace is trimmed before the empty check and before sending, so a
        ' blank-only code is rejected locally.
        Dim code As String = TextRedeem.Text.Trim()
        If code = "" Then
            ShowRedeemError("请输入兑换码。")
            Return
        End If
        ClearRedeemError()
        SetBusy(True)
        Task.Run(Sub()
                     Dim err As String = ""
                     Dim result As JToken = Nothing
                     Try
                         result = ModPCLX.RedeemCode(code)
                     Catch ex As Exception
                         err = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     SetBusy(False)
                                     If Not String.IsNullOrEmpty(err) Then
                                         ShowRedeemError("兑换失败：" & err)
                                         Return
                                     End If
                                     '成功后清空输入框，并按 credits 提示
                                     TextRedeem.Text = ""
                                     ' The hint uses the first integer found among credits, points
                                     ' and amount; with none positive it shows a plain success
                                     ' message.
                                     Dim newCredits As Integer = GetInt(result, "credits", "points", "amount")
                                     Hint(If(newCredits > 0, "兑换成功，获得 " & newCredits & " 积分！", "兑换成功！"), HintType.Blue, True)
                                     '兑换成功后刷新余额和订单列表
                                     RefreshBalanceAsync()
                                     RefreshOrdersAsync()
                                 Catch ex As Exception
                                     Logger.Warn(ex, "兑换成功后刷新 UI 失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

#End Region

#Region "业务锁与错误提示"

    ''' <summary>
    ''' The IsBusy value is also read by UpdateCreditsPreview and by the guards in the create,
    ''' cancel and redeem handlers. Refresh requests do not set it, but their buttons are disabled
    ''' while it is set.
    ''' </summary>
    Private Sub SetBusy(value As Boolean)
        IsBusy = value
        Dim enabled As Boolean = Not value
        BtnRefreshBalance.IsEnabled = enabled
        BtnRefreshOrders.IsEnabled = enabled
        BtnRedeem.IsEnabled = enabled AndAlso ModPCLX.IsLoggedIn
        BtnCopyRemark.IsEnabled = enabled
        BtnOpenAfdian.IsEnabled = enabled
        BtnCancelOrder.IsEnabled = enabled
        BtnAmount10.IsEnabled = enabled
        BtnAmount30.IsEnabled = enabled
        BtnAmount50.IsEnabled = enabled
        BtnAmount100.IsEnabled = enabled
        BtnAmount200.IsEnabled = enabled
        ' When busy ends, the create button's state is re-derived from the amount and login
        ' instead of being simply enabled, so an invalid amount keeps it disabled.
        If Not value Then
            UpdateCreditsPreview()
        Else
            BtnCreateOrder.IsEnabled = False
        End If
    End Sub

    Private Sub ShowOrderError(Message As String)
        HintOrderError.Text = Message
        HintOrderError.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearOrderError()
        HintOrderError.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowOrdersError(Message As String)
        HintOrdersError.Text = Message
        HintOrdersError.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearOrdersError()
        HintOrdersError.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowRedeemError(Message As String)
        HintRedeem.Text = Message
        HintRedeem.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearRedeemError()
        HintRedeem.Visibility = Visibility.Collapsed
    End Sub

    '把异常转换为中文友好提示
    Private Shared Function FriendlyError(ex As Exception) As String
        ' Non-ModPCLX exceptions return their own message, or a generic retry text when it is
        ' empty. ModPCLX exceptions are mapped by Code.
        Dim pclxEx As ModPCLX.PCLXException = TryCast(ex, ModPCLX.PCLXException)
        If pclxEx Is Nothing Then Return If(String.IsNullOrEmpty(ex.Message), "操作失败，请稍后再试。", ex.Message)
        Select Case pclxEx.Code
            Case "RATE_LIMIT" : Return "操作太频繁了，请稍后再试。"
            Case "UNAUTHORIZED" : Return "登录已过期，请重新登录。"
            ' Validation errors pass the server's message through because it names the specific
            ' problem.
            Case "VALIDATION" : Return pclxEx.Message
            Case "INSUFFICIENT_POINTS" : Return "积分不足。"
            ' Network failures and unparsable responses are reported with the same connection
            ' message.
            Case "NETWORK", "BAD_RESPONSE" : Return "无法连接 PCL-X 服务器，请检查网络后重试。"
            Case Else : Return If(String.IsNullOrEmpty(pclxEx.Message), "操作失败，请稍后再试。", pclxEx.Message)
        End Select
    End Function

#End Region

#Region "JToken 解析工具（兼容 camelCase & snake_case）"

    '从顶层 JToken 中尝试获取数组字段 "items"，兼容顶层是数组或包含 items 的对象
    Private Shared Function ExtractItems(Token As JToken) As JArray
        ' Both a bare array and an object with an items array are accepted; anything else, or an
        ' items value that is not an array, gives Nothing.
        If Token Is Nothing Then Return Nothing
        Try
            If Token.Type = JTokenType.Array Then Return TryCast(Token, JArray)
            If Token.Type = JTokenType.Object Then
                Return TryCast(Token("items"), JArray)
            End If
        Catch ex As Exception
            Logger.Warn(ex, "解析订单分页数据失败", LogBehavior.ToastIfDebug)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the text of the first key that is present and not JSON null, or "" if none is. A
    ''' value that is an object or array comes back as its JSON text.
    ''' </summary>
    Private Shared Function GetStr(Token As JToken, ParamArray Keys() As String) As String
        If Token Is Nothing Then Return ""
        ' Arrays pass this check, but indexing a JArray by a string key throws in Json.NET; the
        ' empty Catch swallows that, so arrays end up returning "".
        If Token.Type <> JTokenType.Object AndAlso Token.Type <> JTokenType.Array Then Return ""
        For Each key In Keys
            Try
                Dim value As JToken = Token(key)
                If value IsNot Nothing AndAlso value.Type <> JTokenType.Null Then Return value.ToString()
            Catch
            End Try
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns the first key whose text parses as an Integer, or 0. Example: 12 gives 12, while
    ''' 12.5, "abc" or true are skipped and the next key is tried.
    ''' </summary>
    Private Shared Function GetInt(Token As JToken, ParamArray Keys() As String) As Integer
        If Token Is Nothing Then Return 0
        If Token.Type <> JTokenType.Object AndAlso Token.Type <> JTokenType.Array Then Return 0
        For Each key In Keys
            Try
                Dim value As JToken = Token(key)
                Dim n As Integer
                ' A present key whose value fails to parse does not stop the search; later keys
                ' are still tried, which is what lets the credits, points and amount fallbacks
                ' work.
                If value IsNot Nothing AndAlso value.Type <> JTokenType.Null AndAlso Integer.TryParse(value.ToString(), n) Then Return n
            Catch
            End Try
        Next
        Return 0
    End Function

    '把 ISO 时间转换为本地 MM-dd HH:mm 格式
    Private Shared Function FormatTime(Iso As String) As String
        ' Parsed times are converted to local time and shown as month-day hour:minute. A string
        ' that cannot be parsed is returned unchanged, so the row still shows something.
        If String.IsNullOrEmpty(Iso) Then Return ""
        Try
            Dim parsed As DateTimeOffset
            If DateTimeOffset.TryParse(Iso, parsed) Then
                Return parsed.ToLocalTime().ToString("MM-dd HH:mm")
            End If
        Catch
        End Try
        Return Iso
    End Function

#End Region

End Class
