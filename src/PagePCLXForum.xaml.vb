' Drives a forum page with a category sidebar, a searchable, sortable and paged thread list, a
' thread detail view with likes and replies, and an overlay for composing new threads. Every
' server call runs inside Task.Run, turns any exception into display text with FriendlyError, and
' then hands the result back through RunInUi before any control is touched. IsBusy, set through
' SetBusy, blocks overlapping list loads, likes, replies and posts. CurrentThreadId is captured
' before each detail request and compared again on return, so results for a thread the user has
' already left are dropped. The Loaded handler must set IsPageInitialized before calling
' LoadThreadsAsync, because that method does nothing until the flag is set.
Imports Newtonsoft.Json.Linq
Imports MeloongCore
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class PagePCLXForum

    ''' <summary>
    ''' True while a list load, like, reply or new-thread request is in flight. It is changed only
    ''' through SetBusy so the enabled state of the buttons stays in step with it. Thread detail and
    ''' reply reloads do not set it.
    ''' </summary>
    Private IsBusy As Boolean = False
    ''' <summary>
    ''' Set on the first Loaded event. Later Loaded events keep the existing list and thread instead
    ''' of rebuilding them, and LoadThreadsAsync refuses to run until this is set.
    ''' </summary>
    Private IsPageInitialized As Boolean = False
    ''' <summary>
    ''' Tracks the LoggedInChanged subscription so that repeated Loaded and Unloaded events
    ''' subscribe and unsubscribe exactly once each.
    ''' </summary>
    Private IsLoginHandlerAdded As Boolean = False

    ''' <summary>
    ''' An empty string means no category filter and matches the "全部主题" sidebar entry.
    ''' </summary>
    Private CurrentCategory As String = ""
    Private CurrentSort As String = "latest"
    ''' <summary>
    ''' The page number and page size can both be overwritten by values from the server in
    ''' UpdatePagination, and CurrentTotal comes only from there.
    ''' </summary>
    Private CurrentPage As Integer = 1
    Private CurrentPageSize As Integer = 20
    Private CurrentTotal As Integer = 0

    ''' <summary>
    ''' An empty string means the list view is showing. Async detail, reply and like callbacks
    ''' compare their captured id with this value to decide whether their result still applies.
    ''' </summary>
    Private CurrentThreadId As String = ""
    Private CurrentThreadLiked As Boolean = False
    Private CurrentThreadLikes As Integer = 0
    Private CurrentThreadLocked As Boolean = False

    ''' <summary>
    ''' This array and CategoryNames are parallel: the same index pairs a server code with its
    ''' display name, so both must keep the same length and order.
    ''' </summary>
    Private Shared ReadOnly CategoryCodes() As String = {"announcement", "general", "multiplayer", "mods", "help", "ai"}
    Private Shared ReadOnly CategoryNames() As String = {"公告", "综合讨论", "联机交友", "模组资源", "技术求助", "AI 创意工坊"}
    ''' <summary>
    ''' Thread counts keyed by server category code, filled by ParseCategories. Codes that are not
    ''' in CategoryCodes are stored here but never displayed.
    ''' </summary>
    Private ReadOnly CategoryCounts As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Maps each category code, including "" for the all-threads entry, to the sidebar item built
    ''' for it. It is cleared on every rebuild.
    ''' </summary>
    Private ReadOnly CategoryItems As New Dictionary(Of String, MyListItem)

    Private Sub PagePCLXForum_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' Subscribes on each load and unsubscribes on each unload, so the page gets login
            ' notifications only while it is shown.
            If Not IsLoginHandlerAdded Then
                AddHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
                IsLoginHandlerAdded = True
            End If
            ' Runs on every load, because the user may have logged in or out on another page while
            ' this one was hidden.
            RefreshLoginState()
            ' On a return visit, the current list and any open thread stay as they were, and only
            ' the reply editor state is refreshed.
            If IsPageInitialized Then
                RefreshReplyState()
                Return
            End If
            ' Must be set before LoadThreadsAsync, which exits while the flag is still false.
            IsPageInitialized = True
            BuildCategoryItems()
            UpdatePaginationButtons()
            LoadCategoriesAsync()
            LoadThreadsAsync()
        Catch ex As Exception
            Logger.Error(ex, "初始化 PCL-X 论坛页面失败", LogBehavior.AlertThenFeedback)
        End Try
    End Sub

    Private Sub PagePCLXForum_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            If IsLoginHandlerAdded Then
                RemoveHandler ModPCLX.LoggedInChanged, AddressOf OnLoggedInChanged
                IsLoginHandlerAdded = False
            End If
            ' Hides the composer overlay so that it is not still open when the page is shown
            ' again.
            PanComposer.Visibility = Visibility.Collapsed
        Catch ex As Exception
            Logger.Warn(ex, "卸载 PCL-X 论坛页面时出错", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Sub OnLoggedInChanged()
        ' Goes through RunInUi before touching any controls. The open thread and its replies are
        ' reloaded because the liked flag and the reply permissions depend on who is logged in.
        RunInUi(Sub()
                    Try
                        RefreshLoginState()
                        RefreshReplyState()
                        If CurrentThreadId <> "" Then
                            RefreshThreadAsync()
                            LoadPostsAsync()
                        End If
                    Catch ex As Exception
                        Logger.Warn(ex, "登录状态变化后刷新论坛页面失败", LogBehavior.ToastIfDebug)
                    End Try
                End Sub, False)
    End Sub

    Private Sub RefreshLoginState()
        ' Shows the guest card only when logged out. The new-thread and reply buttons need both a
        ' login and an idle page.
        Dim LoggedIn As Boolean = ModPCLX.IsLoggedIn
        CardGuest.Visibility = If(LoggedIn, Visibility.Collapsed, Visibility.Visible)
        BtnNewThread.IsEnabled = LoggedIn AndAlso Not IsBusy
        BtnReply.IsEnabled = LoggedIn AndAlso Not IsBusy
        RefreshReplyState()
    End Sub

    ''' <summary>
    ''' Picks one of three reply states. The login check comes first, so a logged-out user sees the
    ''' login hint even on a locked thread.
    ''' </summary>
    Private Sub RefreshReplyState()
        If Not ModPCLX.IsLoggedIn Then
            PanReplyEditor.Visibility = Visibility.Collapsed
            HintGuestReply.Visibility = Visibility.Visible
            HintGuestReply.Text = "登录后才能回复主题，请先到「账户中心」登录。"
        ElseIf CurrentThreadLocked Then
            PanReplyEditor.Visibility = Visibility.Collapsed
            HintGuestReply.Visibility = Visibility.Visible
            HintGuestReply.Text = "该主题已被锁定，暂时无法回复。"
        Else
            PanReplyEditor.Visibility = Visibility.Visible
            HintGuestReply.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub BtnGoLogin_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnGoLogin.Click
        Try
            ' Navigates to the account page. If navigation fails, the hint tells the user to pick
            ' that page by hand.
            FrmMain.PageChange(FormMain.PageType.Other, FormMain.PageSubType.Account)
        Catch ex As Exception
            Logger.Warn(ex, "跳转到账户中心失败", LogBehavior.ToastIfDebug)
            Hint("无法跳转到账户中心，请手动在左侧选择「账户中心」。", HintType.Red, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the sidebar from scratch: the all-threads entry with code "" first, then the fixed
    ''' categories in array order. It runs again after counts arrive and after a post so that counts
    ''' and the checked item stay current.
    ''' </summary>
    Private Sub BuildCategoryItems()
        Try
            PanCategories.Children.Clear()
            CategoryItems.Clear()
            AddCategoryItem("", "全部主题")
            For i = 0 To CategoryCodes.Length - 1
                AddCategoryItem(CategoryCodes(i), CategoryNames(i))
            Next
        Catch ex As Exception
            Logger.Warn(ex, "构建论坛分类列表失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Sub AddCategoryItem(Code As String, Name As String)
        ' A count suffix is added only for real categories whose code came back from the server.
        ' For example, code "mods" with count 12 gives "模组资源（12）", and the all-threads entry never
        ' gets a count.
        Dim CountLabel As String = ""
        If Code <> "" AndAlso CategoryCounts.ContainsKey(Code) Then
            CountLabel = "（" & CategoryCounts(Code) & "）"
        End If
        Dim Item As New MyListItem With {
            .Title = Name & CountLabel,
            .Type = MyListItem.CheckType.RadioBox,
            .IsScaleAnimationEnabled = False,
            .Height = 36,
            .FontSize = 13.5
        }
        ' The radio state reflects CurrentCategory only at build time, which is why code that
        ' changes the category outside a click rebuilds the whole list.
        Item.Checked = (CurrentCategory = Code)
        ' The lambda captures this item's Code, so each item reports its own category to
        ' HandleCategoryClick.
        AddHandler Item.Click, Sub(sender As Object, e As MouseButtonEventArgs) HandleCategoryClick(Code)
        PanCategories.Children.Add(Item)
        CategoryItems(Code) = Item
    End Sub

    Private Sub HandleCategoryClick(Code As String)
        ' Clicks are ignored while busy and when the clicked category is already current. Any real
        ' change starts again from page 1.
        If IsBusy OrElse CurrentCategory = Code Then Exit Sub
        CurrentCategory = Code
        CurrentPage = 1
        LoadThreadsAsync()
    End Sub

    Private Sub LoadCategoriesAsync()
        ' Runs alongside thread loads without touching IsBusy. On failure the existing sidebar is
        ' kept and the error is only logged.
        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Dim Data As JToken = Nothing
                     Try
                         Data = ModPCLX.GetForumCategories()
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     If ErrText <> "" Then
                                         Logger.Warn("PCL-X 获取论坛分类失败：" & ErrText, LogBehavior.ToastIfDebug)
                                         Exit Sub
                                     End If
                                     ParseCategories(Data)
                                     BuildCategoryItems()
                                 Catch ex As Exception
                                     Logger.Warn(ex, "刷新论坛分类 UI 失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub ParseCategories(Token As JToken)
        Try
            ' Counts are cleared before parsing, so a response with no items array leaves every
            ' sidebar label without a number.
            CategoryCounts.Clear()
            Dim Items As JArray = ExtractItems(Token)
            If Items Is Nothing Then Exit Sub
            For Each Item In Items
                If Item.Type <> JTokenType.Object Then Continue For
                ' The code is taken from the first of "code", "id" or "slug" that is present and
                ' not null. Entries with no code are skipped.
                Dim Code As String = GetStr(Item, "code", "id", "slug")
                If Code = "" Then Continue For
                Dim Count As Integer = GetInt(Item, "threadCount", "threads", "count", "postCount")
                ' If two entries share a code, the later one overwrites the earlier count.
                CategoryCounts(Code) = Count
            Next
        Catch ex As Exception
            Logger.Warn(ex, "解析论坛分类数据失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Sub BtnSearch_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSearch.Click
        If IsBusy Then Exit Sub
        ' No search state is stored here, because LoadThreadsAsync reads TextSearch itself. A new
        ' search always starts again from page 1.
        CurrentPage = 1
        LoadThreadsAsync()
    End Sub

    Private Sub TextSearch_KeyUp(sender As Object, e As KeyEventArgs) Handles TextSearch.KeyUp
        If e.Key = Key.Enter Then
            ' The key is marked handled before the busy check, so Enter is consumed even when the
            ' search is ignored.
            e.Handled = True
            If IsBusy Then Exit Sub
            CurrentPage = 1
            LoadThreadsAsync()
        End If
    End Sub

    Private Sub BtnSortLatest_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSortLatest.Click
        ChangeSort("latest")
    End Sub

    Private Sub BtnSortHot_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnSortHot.Click
        ChangeSort("hot")
    End Sub

    Private Sub ChangeSort(Sort As String)
        ' Ignored while busy or when the sort is already active. The two sort buttons are then
        ' highlighted so that exactly one of them matches the new sort.
        If IsBusy OrElse CurrentSort = Sort Then Exit Sub
        CurrentSort = Sort
        CurrentPage = 1
        BtnSortLatest.ColorType = If(Sort = "latest", MyButton.ColorState.Highlight, MyButton.ColorState.Normal)
        BtnSortHot.ColorType = If(Sort = "hot", MyButton.ColorState.Highlight, MyButton.ColorState.Normal)
        LoadThreadsAsync()
    End Sub

    Private Sub BtnRefreshList_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRefreshList.Click
        ' Reloads both the category counts and the list while keeping the current page, category,
        ' sort and search.
        If IsBusy Then Exit Sub
        LoadCategoriesAsync()
        LoadThreadsAsync()
    End Sub

    Private Sub BtnPrevPage_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnPrevPage.Click
        ' Stops at page 1. The scroll to top happens right away, while the new page is still
        ' loading.
        If IsBusy OrElse CurrentPage <= 1 Then Exit Sub
        CurrentPage -= 1
        LoadThreadsAsync()
        PanBack.ScrollToTop()
    End Sub

    Private Sub BtnNextPage_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnNextPage.Click
        If IsBusy Then Exit Sub
        ' The upper bound comes from the total and page size in the last response, so it can be
        ' out of date until the next load finishes.
        Dim MaxPage As Integer = GetMaxPage()
        If CurrentPage >= MaxPage Then Exit Sub
        CurrentPage += 1
        LoadThreadsAsync()
        PanBack.ScrollToTop()
    End Sub

    Private Function GetMaxPage() As Integer
        ' Computes the rounded-up page count with a minimum of 1, and the divisor is never below
        ' 1. For example, a total of 45 with size 20 gives Ceiling(2.25) = 3, and a total of 0
        ' gives 0, which is raised to 1.
        Return Math.Max(1, CInt(Math.Ceiling(CurrentTotal / Math.Max(1.0, CurrentPageSize))))
    End Function

    Private Sub UpdatePaginationButtons()
        ' Both buttons are disabled while busy. Otherwise the current page must be strictly inside
        ' the range from 1 to GetMaxPage.
        BtnPrevPage.IsEnabled = Not IsBusy AndAlso CurrentPage > 1
        BtnNextPage.IsEnabled = Not IsBusy AndAlso CurrentPage < GetMaxPage()
    End Sub

    Private Sub LoadThreadsAsync()
        ' Does nothing before the first Loaded, which is why Loaded sets IsPageInitialized before
        ' calling this method.
        If Not IsPageInitialized Then Exit Sub
        SetBusy(True)
        ClearListError()
        ' Takes a snapshot of the request parameters on the UI thread, so the worker never reads
        ' controls and later edits do not change a request that is already in flight.
        Dim Category As String = CurrentCategory
        Dim Sort As String = CurrentSort
        Dim Page As Integer = CurrentPage
        Dim Search As String = TextSearch.Text.Trim()

        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Dim Data As JToken = Nothing
                     Try
                         Data = ModPCLX.GetForumThreads(Category, Page, Sort, Search)
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     ' Clears busy before rendering so that a render failure
                                     ' cannot leave the page locked, and the catch below clears it
                                     ' again.
                                     SetBusy(False)
                                     If ErrText <> "" Then
                                         ' On failure the old rows are removed and the empty label
                                         ' is hidden, so only the error hint shows. The page label
                                         ' falls back to the requested page with no total.
                                         PanThreads.Children.Clear()
                                         LabListEmpty.Visibility = Visibility.Collapsed
                                         ShowListError("主题列表加载失败：" & ErrText)
                                         LabPageInfo.Text = "第 " & Page & " 页"
                                     Else
                                         RenderThreads(Data)
                                     End If
                                 Catch ex As Exception
                                     Logger.Warn(ex, "刷新论坛主题列表 UI 失败", LogBehavior.ToastIfDebug)
                                     SetBusy(False)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub RenderThreads(Token As JToken)
        ' UpdatePagination runs before the empty check, so the page labels and buttons are updated
        ' even when the returned page has no threads.
        PanThreads.Children.Clear()
        ClearListError()
        Dim Items As JArray = ExtractItems(Token)
        UpdatePagination(Token, Items)
        If Items Is Nothing OrElse Items.Count = 0 Then
            ' The empty message depends on whether the search box currently holds text: one
            ' message invites a first post and the other suggests another keyword.
            LabListEmpty.Text = If(TextSearch.Text.Trim() = "",
                                   "这里还没有主题，登录后来发第一帖吧。",
                                   "没有找到相关主题，换个关键词试试。")
            LabListEmpty.Visibility = Visibility.Visible
            Exit Sub
        End If
        LabListEmpty.Visibility = Visibility.Collapsed
        For Each Item In Items
            ' Each entry is built inside its own try block, so one malformed thread is logged and
            ' skipped while the rest still render. Non-object entries are skipped without a log.
            Try
                If Item.Type <> JTokenType.Object Then Continue For
                PanThreads.Children.Add(BuildThreadItem(CType(Item, JObject)))
            Catch ex As Exception
                Logger.Warn(ex, "渲染论坛主题条目失败", LogBehavior.ToastIfDebug)
            End Try
        Next
    End Sub

    Private Function BuildThreadItem(Thread As JObject) As MyListItem
        Dim Title As String = GetStr(Thread, "title")
        ' Pinned and locked markers can both appear, pinned first, as in "【置顶】【已锁】Title".
        If Title = "" Then Title = "（无标题）"
        Dim PinMark As String = ""
        If GetBool(Thread, "pinned") Then PinMark &= "【置顶】"
        If GetBool(Thread, "locked") Then PinMark &= "【已锁】"
        Dim Author As String = GetAuthorName(Thread("author"))
        ' Uses createdAt, and uses lastReplyAt only when createdAt is missing or null. The reply
        ' count likewise falls back from postCount to replies.
        Dim TimeText As String = FormatTime(GetStr(Thread, "createdAt", "lastReplyAt"))
        Dim Views As Integer = GetInt(Thread, "views")
        Dim Likes As Integer = GetInt(Thread, "likes")
        Dim Posts As Integer = GetInt(Thread, "postCount", "replies")

        Dim Item As New MyListItem With {
            .Title = PinMark & Title,
            .Info = Author & "  ·  " & TimeText & "  ·  回复 " & Posts & "  ·  浏览 " & Views & "  ·  赞 " & Likes,
            .Type = MyListItem.CheckType.Clickable,
            .IsScaleAnimationEnabled = False,
            .Height = 52,
            .FontSize = 14
        }
        ' A thread without an id captures "", and OpenThread ignores an empty id, so clicking such
        ' a row does nothing.
        Dim ThreadId As String = GetStr(Thread, "id")
        AddHandler Item.Click, Sub(sender As Object, e As MouseButtonEventArgs)
                                   ' The click is marked handled so that it does not reach any
                                   ' ancestor handlers before the detail view opens.
                                   e.Handled = True
                                   OpenThread(ThreadId)
                               End Sub
        Return Item
    End Function

    Private Sub UpdatePagination(Token As JToken, Items As JArray)
        ' Starts from the requested page and page size. Server fields replace them only when they
        ' are present and not null.
        Dim Page As Integer = CurrentPage
        Dim PageSize As Integer = CurrentPageSize
        Dim Total As Integer = 0
        Try
            If Token IsNot Nothing AndAlso Token.Type = JTokenType.Object Then
                Dim PageToken = Token("page")
                ' Integer.TryParse sets its output to 0 when parsing fails, so a malformed page
                ' becomes 0 and is clamped to 1 below. A malformed pageSize becomes 0 and is reset
                ' to 20.
                If PageToken IsNot Nothing AndAlso PageToken.Type <> JTokenType.Null Then Integer.TryParse(PageToken.ToString(), Page)
                Dim SizeToken = Token("pageSize")
                If SizeToken IsNot Nothing AndAlso SizeToken.Type <> JTokenType.Null Then Integer.TryParse(SizeToken.ToString(), PageSize)
                Dim TotalToken = Token("total")
                If TotalToken IsNot Nothing AndAlso TotalToken.Type <> JTokenType.Null Then Integer.TryParse(TotalToken.ToString(), Total)
            End If
        Catch ex As Exception
            Logger.Warn(ex, "解析论坛分页信息失败", LogBehavior.ToastIfDebug)
        End Try
        If PageSize <= 0 Then PageSize = 20
        ' With no usable total, the total is estimated from the items seen so far. For page 3,
        ' size 20 and 7 items it gives 2 × 20 + 7 = 47, so GetMaxPage returns 3 and the current
        ' page counts as the last.
        If Total <= 0 AndAlso Items IsNot Nothing AndAlso Items.Count > 0 Then
            Total = (Math.Max(1, Page) - 1) * PageSize + Items.Count
        End If
        CurrentPage = Math.Max(1, Page)
        CurrentPageSize = PageSize
        CurrentTotal = Math.Max(0, Total)
        Dim MaxPage As Integer = GetMaxPage()
        LabPageInfo.Text = "第 " & CurrentPage & " / " & MaxPage & " 页"
        ' The total label is blank when no total is known.
        LabThreadTotal.Text = If(CurrentTotal > 0, "共 " & CurrentTotal & " 个主题", "")
        UpdatePaginationButtons()
    End Sub

    Private Sub OpenThread(ThreadId As String)
        ' An empty id is ignored.
        If String.IsNullOrEmpty(ThreadId) Then Exit Sub
        Try
            ' All per-thread state is reset before the detail view is shown, so the like count and
            ' lock flag of the previous thread never appear on the new one.
            CurrentThreadId = ThreadId
            CurrentThreadLiked = False
            CurrentThreadLikes = 0
            CurrentThreadLocked = False
            PanList.Visibility = Visibility.Collapsed
            CardDetail.Visibility = Visibility.Visible
            LabThreadTitle.Text = "正在加载主题…"
            LabThreadMeta.Text = ""
            LabReplyTitle.Text = "回复"
            ViewerThread.Clear()
            PanReplies.Children.Clear()
            LabReplyEmpty.Visibility = Visibility.Collapsed
            ClearThreadError()
            UpdateLikeButton()
            ' Enabled here according to login only. RenderThread re-evaluates it with IsBusy once
            ' the detail arrives.
            BtnLike.IsEnabled = ModPCLX.IsLoggedIn
            PanBack.ScrollToTop()
            ' The thread and its replies load in parallel. Each callback checks CurrentThreadId,
            ' so whichever finishes first can render on its own.
            RefreshThreadAsync()
            LoadPostsAsync()
        Catch ex As Exception
            Logger.Warn(ex, "打开论坛主题失败", LogBehavior.ToastIfDebug)
            ShowThreadError("打开主题失败：" & ex.Message)
        End Try
    End Sub

    Private Sub BtnBack_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnBack.Click
        ' Clearing the id makes any detail, reply or like result still in flight discard itself.
        ' The list is shown as it was, without a reload.
        CurrentThreadId = ""
        CardDetail.Visibility = Visibility.Collapsed
        PanList.Visibility = Visibility.Visible
        PanBack.ScrollToTop()
    End Sub

    Private Sub BtnRefreshThread_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnRefreshThread.Click
        ' Ignored when no thread is open or the page is busy. The stale error hint is cleared
        ' before both reloads start.
        If CurrentThreadId = "" OrElse IsBusy Then Exit Sub
        ClearThreadError()
        RefreshThreadAsync()
        LoadPostsAsync()
    End Sub

    Private Sub RefreshThreadAsync()
        Dim ThreadId As String = CurrentThreadId
        If ThreadId = "" Then Exit Sub
        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Dim Data As JToken = Nothing
                     Try
                         Data = ModPCLX.GetForumThread(ThreadId)
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     If ThreadId <> CurrentThreadId Then Exit Sub
                                     If ErrText <> "" Then
                                         ' A failed load replaces the "正在加载主题…" placeholder title
                                         ' and shows the error in the thread hint.
                                         LabThreadTitle.Text = "主题加载失败"
                                         ShowThreadError("主题加载失败：" & ErrText)
                                     Else
                                         RenderThread(Data)
                                     End If
                                 Catch ex As Exception
                                     Logger.Warn(ex, "渲染论坛主题详情失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub RenderThread(Token As JToken)
        ' Anything other than a JSON object, including a null response, counts as a failed load.
        If Token Is Nothing OrElse Token.Type <> JTokenType.Object Then
            LabThreadTitle.Text = "主题加载失败"
            ShowThreadError("服务器返回了空的主题数据，请稍后重试。")
            Exit Sub
        End If
        Dim Thread As JObject = CType(Token, JObject)
        Dim Title As String = GetStr(Thread, "title")
        LabThreadTitle.Text = If(Title = "", "（无标题）", Title)
        Dim Author As String = GetAuthorName(Thread("author"))
        Dim TimeText As String = FormatTime(GetStr(Thread, "createdAt"))
        Dim Views As Integer = GetInt(Thread, "views")
        Dim Likes As Integer = GetInt(Thread, "likes")
        Dim Posts As Integer = GetInt(Thread, "postCount", "replies")
        Dim TagsText As String = ""
        ' Tags are optional. Null entries are dropped, the rest are joined with "、", and any
        ' parsing failure just leaves the tag part out so the rest of the meta line still shows.
        Try
            Dim TagsToken = Thread("tags")
            If TagsToken IsNot Nothing AndAlso TagsToken.Type = JTokenType.Array AndAlso CType(TagsToken, JArray).Count > 0 Then
                Dim Parts As New List(Of String)
                For Each TagToken In TagsToken
                    If TagToken IsNot Nothing AndAlso TagToken.Type <> JTokenType.Null Then Parts.Add(TagToken.ToString())
                Next
                If Parts.Count > 0 Then TagsText = "  ·  标签：" & String.Join("、", Parts)
            End If
        Catch
        End Try
        LabThreadMeta.Text = "作者：" & Author & "  ·  " & TimeText & "  ·  浏览 " & Views & "  ·  回复 " & Posts & "  ·  赞 " & Likes & TagsText
        ' The liked, likes and locked values are stored before the like button and reply editor
        ' are refreshed, because both of those read these fields.
        CurrentThreadLiked = GetBool(Thread, "liked")
        CurrentThreadLikes = Likes
        CurrentThreadLocked = GetBool(Thread, "locked")
        UpdateLikeButton()
        RefreshReplyState()
        ' The thread body is given to the viewer as Markdown. A missing content field gives an
        ' empty body.
        ViewerThread.Markdown = GetStr(Thread, "content")
        BtnLike.IsEnabled = ModPCLX.IsLoggedIn AndAlso Not IsBusy
        ' Clears any leftover error from an earlier attempt once the thread has rendered.
        ClearThreadError()
    End Sub

    Private Sub BtnLike_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnLike.Click
        ' The login is checked before the busy and open-thread checks, so a logged-out user always
        ' gets the hint.
        If Not ModPCLX.IsLoggedIn Then
            Hint("请先登录后再点赞。", HintType.Red, True)
            Exit Sub
        End If
        If CurrentThreadId = "" OrElse IsBusy Then Exit Sub
        SetBusy(True)
        Dim ThreadId As String = CurrentThreadId
        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Dim NewLiked As Boolean = False
                     Dim NewLikes As Integer = 0
                     Try
                         ' The liked flag and like count come from the server reply rather than
                         ' from a local toggle. If the reply lacks them, the values are False and
                         ' 0.
                         Dim Result = ModPCLX.LikeForumThread(ThreadId)
                         NewLiked = GetBool(Result, "liked")
                         NewLikes = GetInt(Result, "likes")
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     ' Busy is cleared before the stale-thread check, so leaving
                                     ' the thread mid-request still unlocks the page.
                                     SetBusy(False)
                                     If ThreadId <> CurrentThreadId Then Exit Sub
                                     If ErrText <> "" Then
                                         ShowThreadError("点赞失败：" & ErrText)
                                     Else
                                         CurrentThreadLiked = NewLiked
                                         CurrentThreadLikes = NewLikes
                                         UpdateLikeButton()
                                     End If
                                 Catch ex As Exception
                                     Logger.Warn(ex, "刷新点赞状态失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub UpdateLikeButton()
        ' For example, a liked thread with 5 likes reads "已点赞 5" and is highlighted, and an
        ' unliked one reads "点赞 5".
        BtnLike.Text = If(CurrentThreadLiked, "已点赞 " & CurrentThreadLikes, "点赞 " & CurrentThreadLikes)
        BtnLike.ColorType = If(CurrentThreadLiked, MyButton.ColorState.Highlight, MyButton.ColorState.Normal)
    End Sub

    Private Sub LoadPostsAsync()
        ' Captures the id for the same stale-result check used by RefreshThreadAsync. It always
        ' requests page 1 of the replies.
        Dim ThreadId As String = CurrentThreadId
        If ThreadId = "" Then Exit Sub
        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Dim Data As JToken = Nothing
                     Try
                         Data = ModPCLX.GetForumPosts(ThreadId, 1)
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     If ThreadId <> CurrentThreadId Then Exit Sub
                                     If ErrText <> "" Then
                                         LabReplyEmpty.Text = "回复加载失败：" & ErrText
                                         LabReplyEmpty.Visibility = Visibility.Visible
                                     Else
                                         RenderPosts(Data)
                                     End If
                                 Catch ex As Exception
                                     Logger.Warn(ex, "渲染论坛回复失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub RenderPosts(Token As JToken)
        ' Old replies are removed first so that an empty or failed response never leaves another
        ' thread's replies on screen.
        PanReplies.Children.Clear()
        Dim Items As JArray = ExtractItems(Token)
        If Items Is Nothing OrElse Items.Count = 0 Then
            LabReplyTitle.Text = "回复"
            LabReplyEmpty.Text = "还没有回复，来抢沙发吧。"
            LabReplyEmpty.Visibility = Visibility.Visible
            Exit Sub
        End If
        LabReplyEmpty.Visibility = Visibility.Collapsed
        ' The number shown is the count of replies in this response, not a server-side total.
        LabReplyTitle.Text = "回复（" & Items.Count & "）"
        For Each Item In Items
            Try
                If Item.Type <> JTokenType.Object Then Continue For
                PanReplies.Children.Add(BuildReplyItem(CType(Item, JObject)))
            Catch ex As Exception
                Logger.Warn(ex, "渲染论坛回复条目失败", LogBehavior.ToastIfDebug)
            End Try
        Next
    End Sub

    Private Function BuildReplyItem(Post As JObject) As FrameworkElement
        Dim Border As New Border With {
            .Margin = New Thickness(0, 0, 0, 8),
            .Padding = New Thickness(12, 10, 12, 10),
            .CornerRadius = New CornerRadius(4),
            .BorderThickness = New Thickness(1)
        }
        ' SetResourceReference binds the brushes to resource keys rather than fixed values, so the
        ' reply cards follow changes to those resources.
        Border.SetResourceReference(Border.BackgroundProperty, "ColorBrushGray8")
        Border.SetResourceReference(Border.BorderBrushProperty, "ColorBrushGray6")
        Dim Stack As New StackPanel
        Dim Meta As New TextBlock With {
            .Text = GetAuthorName(Post("author")) & "  ·  " & FormatTime(GetStr(Post, "createdAt")),
            .FontSize = 12,
            .Margin = New Thickness(0, 0, 0, 5)
        }
        Meta.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
        Stack.Children.Add(Meta)
        ' Each reply gets its own Markdown viewer for its content, below a line with the author
        ' and time.
        Stack.Children.Add(New PCLXMarkdownViewer With {.Markdown = GetStr(Post, "content")})
        Border.Child = Stack
        Return Border
    End Function

    Private Sub BtnReply_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnReply.Click
        ' The checks run in a fixed order: login, open thread and idle state, lock, then content.
        ' Only the trimmed text is sent.
        If Not ModPCLX.IsLoggedIn Then
            Hint("请先登录后再回复。", HintType.Red, True)
            Exit Sub
        End If
        If CurrentThreadId = "" OrElse IsBusy Then Exit Sub
        If CurrentThreadLocked Then
            Hint("该主题已被锁定，无法回复。", HintType.Red, True)
            Exit Sub
        End If
        Dim Content As String = TextReply.Text.Trim()
        If Content = "" Then
            Hint("回复内容不能为空。", HintType.Red, True)
            Exit Sub
        End If

        SetBusy(True)
        Dim ThreadId As String = CurrentThreadId
        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Try
                         ModPCLX.ReplyForumThread(ThreadId, Content, Nothing)
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     SetBusy(False)
                                     ' Failures are shown as a toast and the draft is kept, so the
                                     ' user can retry without retyping.
                                     If ErrText <> "" Then
                                         Hint("回复失败：" & ErrText, HintType.Red, True)
                                     Else
                                         TextReply.Text = ""
                                         Hint("回复成功。", HintType.Blue, True)
                                         ' After a successful reply the replies are reloaded and
                                         ' the thread is refreshed, so that the reply count in the
                                         ' meta line updates too.
                                         LoadPostsAsync()
                                         RefreshThreadAsync()
                                     End If
                                 Catch ex As Exception
                                     Logger.Warn(ex, "提交论坛回复后刷新失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub BtnNewThread_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnNewThread.Click
        ' Composing needs a login. It is not blocked by IsBusy, and the submit button is what
        ' checks that.
        If Not ModPCLX.IsLoggedIn Then
            Hint("请先登录后再发帖。", HintType.Red, True)
            Exit Sub
        End If
        ShowComposer()
    End Sub

    Private Sub ShowComposer()
        Try
            ' Each opening starts from empty fields and no error hint.
            TextNewTitle.Text = ""
            TextNewContent.Text = ""
            HintComposerError.Visibility = Visibility.Collapsed
            FillCategoryCombo()
            PanComposer.Visibility = Visibility.Visible
            TextNewTitle.Focus()
        Catch ex As Exception
            Logger.Warn(ex, "打开发帖弹窗失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Sub FillCategoryCombo()
        ' Only the fixed categories are offered, without the all-threads entry, so a new thread
        ' always gets a real category.
        ComboCategory.Items.Clear()
        For i = 0 To CategoryCodes.Length - 1
            ComboCategory.Items.Add(New MyComboBoxItem With {.Content = CategoryNames(i), .Tag = CategoryCodes(i)})
        Next
        ' The default is index 1 ("general"). When the list is filtered to a known category, that
        ' category is preselected instead; for example "mods" gives index 3.
        Dim Index As Integer = 1
        For i = 0 To CategoryCodes.Length - 1
            If CategoryCodes(i) = CurrentCategory Then Index = i
        Next
        If Index >= 0 AndAlso Index < ComboCategory.Items.Count Then ComboCategory.SelectedIndex = Index
    End Sub

    Private Function GetSelectedCategory() As String
        Try
            Dim Item = TryCast(ComboCategory.SelectedItem, MyComboBoxItem)
            If Item Is Nothing Then Return ""
            ' Returns the code stored in the Tag. An empty result makes the submit handler refuse
            ' to post.
            Return If(Item.Tag Is Nothing, "", Item.Tag.ToString())
        Catch
            Return ""
        End Try
    End Function

    Private Sub BtnComposerCancel_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnComposerCancel.Click
        PanComposer.Visibility = Visibility.Collapsed
    End Sub

    Private Sub PanComposer_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            ' Closes only when the click lands on the overlay itself. Clicks that bubble up from
            ' controls inside it have a different OriginalSource.
            If e.OriginalSource Is PanComposer Then PanComposer.Visibility = Visibility.Collapsed
        Catch ex As Exception
            Logger.Warn(ex, "关闭发帖弹窗失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Sub BtnComposerSubmit_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnComposerSubmit.Click
        If IsBusy Then Exit Sub
        Dim Title As String = TextNewTitle.Text.Trim()
        Dim Content As String = TextNewContent.Text.Trim()
        Dim Category As String = GetSelectedCategory()
        ' Validation order: title present, title at most 120 UTF-16 characters, content present,
        ' category chosen. The first failure is shown inside the composer.
        If Title = "" Then
            ShowComposerError("请输入主题标题。")
            Exit Sub
        End If
        If Title.Length > 120 Then
            ShowComposerError("标题最多 120 个字符。")
            Exit Sub
        End If
        If Content = "" Then
            ShowComposerError("请输入主题正文。")
            Exit Sub
        End If
        If Category = "" Then
            ShowComposerError("请选择主题分类。")
            Exit Sub
        End If
        HintComposerError.Visibility = Visibility.Collapsed
        SetBusy(True)

        Task.Run(Sub()
                     Dim ErrText As String = ""
                     Dim NewId As String = ""
                     Try
                         ' The new thread's id is read from the reply. If it is missing, the list
                         ' still refreshes but no thread is opened.
                         Dim Result = ModPCLX.CreateForumThread(Category, Title, Content)
                         NewId = GetStr(Result, "id")
                     Catch ex As Exception
                         ErrText = FriendlyError(ex)
                     End Try
                     RunInUi(Sub()
                                 Try
                                     SetBusy(False)
                                     If ErrText <> "" Then
                                         ' On failure the composer stays open with its input
                                         ' intact.
                                         ShowComposerError("发帖失败：" & ErrText)
                                     Else
                                         PanComposer.Visibility = Visibility.Collapsed
                                         Hint("主题发布成功。", HintType.Blue, True)
                                         ' Switches the list to the category just posted to,
                                         ' starting from page 1.
                                         CurrentCategory = Category
                                         CurrentPage = 1
                                         ' Rebuilding right away with the old counts checks the
                                         ' new category's radio item. LoadCategoriesAsync then
                                         ' rebuilds again with fresh counts.
                                         BuildCategoryItems()
                                         LoadCategoriesAsync()
                                         LoadThreadsAsync()
                                         ' The detail view opens while the list is still loading
                                         ' behind it.
                                         If NewId <> "" Then OpenThread(NewId)
                                     End If
                                 Catch ex As Exception
                                     Logger.Warn(ex, "发帖成功后刷新论坛失败", LogBehavior.ToastIfDebug)
                                 End Try
                             End Sub, False)
                 End Sub)
    End Sub

    Private Sub SetBusy(Value As Boolean)
        ' Every user action is disabled while busy. The reply and new-thread buttons also need a
        ' login, and the like button also needs an open thread. The paging buttons are recomputed
        ' by UpdatePaginationButtons.
        IsBusy = Value
        Dim ActionEnabled As Boolean = Not Value
        BtnSearch.IsEnabled = ActionEnabled
        BtnSortLatest.IsEnabled = ActionEnabled
        BtnSortHot.IsEnabled = ActionEnabled
        BtnRefreshList.IsEnabled = ActionEnabled
        BtnNewThread.IsEnabled = ActionEnabled AndAlso ModPCLX.IsLoggedIn
        BtnReply.IsEnabled = ActionEnabled AndAlso ModPCLX.IsLoggedIn
        BtnLike.IsEnabled = ActionEnabled AndAlso ModPCLX.IsLoggedIn AndAlso CurrentThreadId <> ""
        BtnComposerSubmit.IsEnabled = ActionEnabled
        UpdatePaginationButtons()
    End Sub

    ''' <summary>
    ''' The list, thread detail and composer each have their own hint area, so an error in one view
    ''' does not overwrite another.
    ''' </summary>
    Private Sub ShowListError(Message As String)
        HintListError.Text = Message
        HintListError.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearListError()
        HintListError.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowThreadError(Message As String)
        HintThreadError.Text = Message
        HintThreadError.Visibility = Visibility.Visible
    End Sub

    Private Sub ClearThreadError()
        HintThreadError.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowComposerError(Message As String)
        HintComposerError.Text = Message
        HintComposerError.Visibility = Visibility.Visible
    End Sub

    Private Shared Function FriendlyError(ex As Exception) As String
        ' Exceptions that are not PCLXException show their own message, or a generic retry text
        ' when the message is empty.
        Dim PclxEx As ModPCLX.PCLXException = TryCast(ex, ModPCLX.PCLXException)
        If PclxEx Is Nothing Then
            Return If(String.IsNullOrEmpty(ex.Message), "操作失败，请稍后再试。", ex.Message)
        End If
        Select Case PclxEx.Code
            Case "RATE_LIMIT"
                Return "操作太频繁了，请稍后再试。"
            Case "UNAUTHORIZED"
                Return "登录已过期，请重新登录。"
            Case "VALIDATION"
                ' Validation errors pass the server's message straight through, because it names
                ' the field that failed.
                Return PclxEx.Message
            Case "NOT_FOUND"
                Return "内容不存在或已被删除。"
            Case "NETWORK", "BAD_RESPONSE"
                Return "无法连接 PCL-X 服务器，请检查网络后重试。"
            Case Else
                ' Unknown codes behave like ordinary exceptions: the message if there is one,
                ' otherwise the generic text.
                Return If(String.IsNullOrEmpty(PclxEx.Message), "操作失败，请稍后再试。", PclxEx.Message)
        End Select
    End Function

    ''' <summary>
    ''' Accepts either a bare JSON array or an object with an "items" array. Anything else,
    ''' including "items" holding a non-array, yields Nothing.
    ''' </summary>
    Private Shared Function ExtractItems(Token As JToken) As JArray
        If Token Is Nothing Then Return Nothing
        Try
            If Token.Type = JTokenType.Array Then Return TryCast(Token, JArray)
            If Token.Type = JTokenType.Object Then Return TryCast(Token("items"), JArray)
        Catch ex As Exception
            Logger.Warn(ex, "解析分页数据失败", LogBehavior.ToastIfDebug)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first key whose value is present and not null, even when that value is an empty
    ''' string. For example {"code":"","id":"x"} gives "", because "code" wins. An array with a
    ''' string key throws, the error is swallowed, and the next key is tried.
    ''' </summary>
    Private Shared Function GetStr(Token As JToken, ParamArray Keys() As String) As String
        If Token Is Nothing Then Return ""
        If Token.Type <> JTokenType.Object AndAlso Token.Type <> JTokenType.Array Then Return ""
        For Each Key In Keys
            Try
                Dim Value = Token(Key)
                If Value IsNot Nothing AndAlso Value.Type <> JTokenType.Null Then Return Value.ToString()
            Catch
            End Try
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Unlike GetStr, a value that does not parse moves on to the next key. For example
    ''' {"threadCount":"n/a","threads":4} gives 4, and a decimal such as 3.5 does not parse.
    ''' </summary>
    Private Shared Function GetInt(Token As JToken, ParamArray Keys() As String) As Integer
        If Token Is Nothing Then Return 0
        If Token.Type <> JTokenType.Object AndAlso Token.Type <> JTokenType.Array Then Return 0
        For Each Key In Keys
            Try
                Dim Value = Token(Key)
                Dim Result As Integer
                If Value IsNot Nothing AndAlso Value.Type <> JTokenType.Null AndAlso Integer.TryParse(Value.ToString(), Result) Then Return Result
            Catch
            End Try
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts "True" and "true" in any case. Numeric values such as 1 do not
    ''' parse, so they fall through and end as False.
    ''' </summary>
    Private Shared Function GetBool(Token As JToken, ParamArray Keys() As String) As Boolean
        If Token Is Nothing Then Return False
        If Token.Type <> JTokenType.Object AndAlso Token.Type <> JTokenType.Array Then Return False
        For Each Key In Keys
            Try
                Dim Value = Token(Key)
                Dim Result As Boolean
                If Value IsNot Nothing AndAlso Value.Type <> JTokenType.Null AndAlso Boolean.TryParse(Value.ToString(), Result) Then Return Result
            Catch
            End Try
        Next
        Return False
    End Function

    Private Shared Function GetAuthorName(Author As JToken) As String
        ' Prefers nickname, then username, then "匿名". A non-object author, such as a plain string,
        ' also ends as "匿名" because GetStr returns "" for it.
        If Author Is Nothing Then Return "匿名"
        Dim Name As String = GetStr(Author, "nickname")
        If Name = "" Then Name = GetStr(Author, "username")
        If Name = "" Then Name = "匿名"
        Return Name
    End Function

    Private Shared Function FormatTime(Iso As String) As String
        If String.IsNullOrEmpty(Iso) Then Return ""
        Try
            Dim Parsed As DateTimeOffset
            ' Parses the timestamp with its offset and shows it in local time as month-day
            ' hour:minute, without the year. Text that does not parse is returned unchanged.
            If DateTimeOffset.TryParse(Iso, Parsed) Then Return Parsed.ToLocalTime().ToString("MM-dd HH:mm")
        Catch
        End Try
        Return Iso
    End Function

End Class
