' Stand-in for the PCL-X API's community parts: forum categories, threads (search, sort, pages), posts and likes;
' direct-message conversations, friends and multiplayer rooms.
Imports Newtonsoft.Json.Linq

Partial Public Class StandInServer

    Private Shared ReadOnly CategoryCodes As String() = {"announcement", "general", "multiplayer", "mods", "help", "ai"}

    Private Class ThreadRecord
        Public Id As String
        Public Category As String
        Public Title As String
        Public Content As String
        Public Author As String
        Public CreatedAt As DateTimeOffset
        Public Views As Integer
        Public Pinned As Boolean
        Public Locked As Boolean
        Public Tags As New List(Of String)
        Public Likes As New HashSet(Of String)
        Public Posts As New List(Of JObject)
    End Class

    Private Class ChatRecord
        Public Id As String
        Public Title As String
        Public Members As String()
        Public Messages As New List(Of JObject)
    End Class

    Private ReadOnly _Threads As New List(Of ThreadRecord)
    Private ReadOnly _Chats As New List(Of ChatRecord)
    Private ReadOnly _Friends As New List(Of String()) From {New String() {"steve", "alex"}, New String() {"steve", "admin"}}
    Private ReadOnly _Rooms As New JArray(
        New JObject(New JProperty("id", "r1"), New JProperty("name", "生存服联机"), New JProperty("host", "steve"), New JProperty("version", "1.20.1"), New JProperty("players", 2), New JProperty("maxPlayers", 8)),
        New JObject(New JProperty("id", "r2"), New JProperty("name", "空岛挑战"), New JProperty("host", "alex"), New JProperty("version", "1.21"), New JProperty("players", 1), New JProperty("maxPlayers", 4)))

    Private Sub SeedForum()
        AddThread("announcement", "欢迎来到 PCL-X 社区", "请遵守社区规则，**友善交流**。", "admin", True).Tags.Add("公告")
        AddThread("mods", "Fabric 1.20.1 推荐模组", "钠、铁砧、光影……欢迎补充 Fabric 模组推荐。", "steve")
        AddThread("help", "启动时报错 Exit Code 1", "日志里有 `java.lang.NoClassDefFoundError`，怎么办？", "alex").Tags.Add("求助")
        Dim Locked = AddThread("general", "旧版本讨论（已归档）", "本帖已锁定。", "admin")
        Locked.Locked = True
        _Threads(1).Posts.Add(PostJson("alex", "加一个 Iris，光影必备。"))
        _Chats.Add(New ChatRecord With {.Id = "c1", .Title = "Steve 与 Alex", .Members = {"steve", "alex"}})
        _Chats(0).Messages.Add(MessageJson(_Chats(0), "alex", "今晚联机吗？"))
        _Chats(0).Messages.Add(MessageJson(_Chats(0), "steve", "好，八点见。"))
    End Sub

    Private Function AddThread(Category As String, Title As String, Content As String, Author As String, Optional Pinned As Boolean = False) As ThreadRecord
        Dim Thread As New ThreadRecord With {.Id = "t" & (_Threads.Count + 1), .Category = Category, .Title = Title, .Content = Content, .Author = Author,
            .CreatedAt = DateTimeOffset.Now.AddMinutes(_Threads.Count - 100), .Pinned = Pinned}
        _Threads.Add(Thread)
        Return Thread
    End Function

    Private Function AuthorJson(Username As String) As JObject
        Dim User = _Users(Username)
        Return New JObject(New JProperty("username", User.Username), New JProperty("nickname", User.Nickname))
    End Function

    Private Function PostJson(Author As String, Content As String) As JObject
        Return New JObject(New JProperty("id", "p" & (_Threads.Sum(Function(T) T.Posts.Count) + 1)), New JProperty("author", AuthorJson(Author)),
                           New JProperty("createdAt", Stamp(DateTimeOffset.Now)), New JProperty("content", Content))
    End Function

    Private Function MessageJson(Chat As ChatRecord, Sender As String, Content As String, Optional Type As String = "markdown") As JObject
        Return New JObject(New JProperty("id", Chat.Id & "_m" & (Chat.Messages.Count + 1)), New JProperty("sender", AuthorJson(Sender)), New JProperty("content", Content),
                           New JProperty("type", Type), New JProperty("createdAt", Stamp(DateTimeOffset.Now)))
    End Function

    Private Function ThreadJson(Thread As ThreadRecord, Optional Detail As Boolean = False, Optional Viewer As UserRecord = Nothing) As JObject
        Dim Json As New JObject(New JProperty("id", Thread.Id), New JProperty("category", Thread.Category), New JProperty("title", Thread.Title),
            New JProperty("pinned", Thread.Pinned), New JProperty("locked", Thread.Locked), New JProperty("author", AuthorJson(Thread.Author)),
            New JProperty("createdAt", Stamp(Thread.CreatedAt)), New JProperty("views", Thread.Views), New JProperty("likes", Thread.Likes.Count),
            New JProperty("postCount", Thread.Posts.Count))
        If Detail Then
            Json.Add("tags", New JArray(Thread.Tags))
            Json.Add("liked", Viewer IsNot Nothing AndAlso Thread.Likes.Contains(Viewer.Username))
            Json.Add("content", Thread.Content)
        End If
        Return Json
    End Function

    Private Function FindThread(Id As String) As ThreadRecord
        Dim Thread = _Threads.FirstOrDefault(Function(T) T.Id = Id)
        If Thread Is Nothing Then Throw New ApiError("NOT_FOUND", "主题不存在")
        Return Thread
    End Function

    ''' <summary>Threads whose title or content holds the query, for the forum list and the web searches.</summary>
    Private Function SearchThreads(Query As String) As IEnumerable(Of ThreadRecord)
        Return _Threads.Where(Function(T) Query = "" OrElse T.Title.IndexOf(Query, StringComparison.OrdinalIgnoreCase) >= 0 OrElse T.Content.IndexOf(Query, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Private Function FindChat(C As RequestContext) As ChatRecord
        Dim Chat = _Chats.FirstOrDefault(Function(X) X.Id = C.Arg(1) AndAlso X.Members.Contains(C.User.Username))
        If Chat Is Nothing Then Throw New ApiError("NOT_FOUND", "会话不存在")
        Return Chat
    End Function

    Private Sub MapForum()
        Map("GET", "/api/forum/categories",
            Function(C) New JArray(CategoryCodes.Select(Function(Code) New JObject(New JProperty("code", Code), New JProperty("threadCount", _Threads.LongCount(Function(T) T.Category = Code))))))
        Map("GET", "/api/forum/threads",
            Function(C)
                Dim Found = SearchThreads(C.Query("q").Trim()).Where(Function(T) C.Query("category") = "" OrElse T.Category = C.Query("category"))
                Dim Sorted = If(C.Query("sort") = "hot",
                    Found.OrderByDescending(Function(T) T.Likes.Count * 10 + T.Posts.Count * 5 + T.Views),
                    Found.OrderByDescending(Function(T) T.Pinned).ThenByDescending(Function(T) T.CreatedAt))
                Return Paged(Sorted, C.Page(), Function(T) ThreadJson(T))
            End Function)
        Map("GET", "/api/forum/threads/([^/]+)",
            Function(C)
                Dim Thread = FindThread(C.Arg(1))
                Thread.Views += 1
                Return ThreadJson(Thread, True, C.User)
            End Function)
        Map("POST", "/api/forum/threads",
            Function(C)
                If Not CategoryCodes.Contains(C.Str("category")) Then Throw New ApiError("VALIDATION", "请选择有效的分区")
                If C.Str("title") = "" OrElse C.Str("title").Length > 120 Then Throw New ApiError("VALIDATION", "标题需为 1-120 个字符")
                If C.Str("content") = "" Then Throw New ApiError("VALIDATION", "正文不能为空")
                If C.Str("category") = "announcement" AndAlso C.User.Role <> "admin" Then Throw New ApiError("VALIDATION", "只有管理员可以在公告区发帖")
                Dim Thread = AddThread(C.Str("category"), C.Str("title"), C.Str("content"), C.User.Username)
                Thread.CreatedAt = DateTimeOffset.Now
                Return New JObject(New JProperty("id", Thread.Id))
            End Function, NeedsAuth:=True)
        Map("GET", "/api/forum/threads/([^/]+)/posts",
            Function(C) Paged(FindThread(C.Arg(1)).Posts, C.Page(), Function(P) P, 50))
        Map("POST", "/api/forum/threads/([^/]+)/posts",
            Function(C)
                Dim Thread = FindThread(C.Arg(1))
                If Thread.Locked Then Throw New ApiError("VALIDATION", "该主题已被锁定，无法回复")
                If C.Str("content") = "" Then Throw New ApiError("VALIDATION", "回复内容不能为空")
                Dim Post = PostJson(C.User.Username, C.Str("content"))
                Thread.Posts.Add(Post)
                Return Post
            End Function, NeedsAuth:=True)
        Map("POST", "/api/forum/threads/([^/]+)/like",
            Function(C)
                Dim Thread = FindThread(C.Arg(1))
                If Not Thread.Likes.Add(C.User.Username) Then Thread.Likes.Remove(C.User.Username)
                Return New JObject(New JProperty("liked", Thread.Likes.Contains(C.User.Username)), New JProperty("likes", Thread.Likes.Count))
            End Function, NeedsAuth:=True)

        Map("GET", "/api/conversations",
            Function(C) New JArray(_Chats.Where(Function(X) X.Members.Contains(C.User.Username)).Select(Function(X) New JObject(
                New JProperty("id", X.Id), New JProperty("title", X.Title), New JProperty("members", New JArray(X.Members.Select(Function(M) AuthorJson(M)))),
                New JProperty("lastMessage", X.Messages.LastOrDefault())))), NeedsAuth:=True)
        Map("GET", "/api/conversations/([^/]+)/messages",
            Function(C)
                Dim Chat = FindChat(C)
                Dim Before = Chat.Messages.FindIndex(Function(M) M.Value(Of String)("id") = C.Query("before"))
                Dim Older = If(Before < 0, Chat.Messages, Chat.Messages.Take(Before).ToList())
                Return New JObject(New JProperty("items", New JArray(Older.Skip(Math.Max(0, Older.Count - 50)))), New JProperty("hasMore", Older.Count > 50))
            End Function, NeedsAuth:=True)
        Map("POST", "/api/conversations/([^/]+)/messages",
            Function(C)
                Dim Chat = FindChat(C)
                If C.Str("content") = "" Then Throw New ApiError("VALIDATION", "消息不能为空")
                Dim Message = MessageJson(Chat, C.User.Username, C.Str("content"), If(C.Str("type") = "", "markdown", C.Str("type")))
                Chat.Messages.Add(Message)
                Return Message
            End Function, NeedsAuth:=True)
        Map("GET", "/api/friends",
            Function(C) New JArray(_Friends.Where(Function(P) P.Contains(C.User.Username)).Select(Function(P) AuthorJson(P.First(Function(N) N <> C.User.Username)))), NeedsAuth:=True)
        Map("GET", "/api/rooms", Function(C) _Rooms)
    End Sub

End Class
