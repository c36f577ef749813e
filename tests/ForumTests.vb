Imports Xunit
Imports Newtonsoft.Json.Linq

''' <summary>
''' Exercises the forum, like, posting and messaging calls of ModPCLX against the local server that
''' TestBase starts, asserting on the JSON they return. Browsing and reading need no login. The like
''' and posting tests register a fresh user through LoginNewUser, so their likes and posts belong to
''' a new account. The messaging test logs in as an existing account. Expected failures are checked
''' by the Code of the PCLXException that ApiCode captures, not by message text.
''' </summary>
Public Class ForumTests
    Inherits TestBase

    <Fact>
    Public Sub Browse_CategoriesSearchSortPages()
        Dim Categories = CType(ModPCLX.GetForumCategories(), JArray)
        ' Single throws unless exactly one category has code "mods", and that category must report
        ' at least one thread.
        Assert.True(Categories.Single(Function(C) C.Value(Of String)("code") = "mods").Value(Of Integer)("threadCount") >= 1)
        ' With an empty first argument and "Fabric" as the fourth, exactly one thread must come
        ' back, which the Single on the next line enforces.
        Dim Found = ModPCLX.GetForumThreads("", 1, "latest", "Fabric")
        Assert.Equal("Fabric 1.20.1 推荐模组", Found("items").Single().Value(Of String)("title"))
        ' Without search text, the test expects the first item of page 1 in "latest" order to be a
        ' pinned thread.
        Assert.True(ModPCLX.GetForumThreads("", 1, "latest")("items")(0).Value(Of Boolean)("pinned"))
        ' Assert.All passes on an empty array too, so this only checks that every thread returned
        ' for "help" has "Exit Code" in its title.
        Assert.All(CType(ModPCLX.GetForumThreads("help")("items"), JArray), Sub(T As JToken) Assert.Contains("Exit Code", T.Value(Of String)("title")))
        ' An empty page 2 means all of the server's threads fit on the first page.
        Assert.Empty(ModPCLX.GetForumThreads("", 2)("items"))
    End Sub

    <Fact>
    Public Sub ReadThreadAndReplies()
        Dim Thread = ModPCLX.GetForumThread("t2")
        Assert.Equal("Fabric 1.20.1 推荐模组", Thread.Value(Of String)("title"))
        Assert.Contains("Fabric", Thread.Value(Of String)("content"))
        Assert.Contains("Iris", ModPCLX.GetForumPosts("t2")("items")(0).Value(Of String)("content"))
        ' An unknown id must raise NOT_FOUND instead of returning an empty object.
        Assert.Equal("NOT_FOUND", ApiCode(Sub() ModPCLX.GetForumThread("t999")))
    End Sub

    <Fact>
    Public Sub LikeToggles()
        LoginNewUser()
        ' The count is read first so the check stays relative to whatever earlier tests did to t3.
        Dim Likes = ModPCLX.GetForumThread("t3").Value(Of Integer)("likes")
        Dim Liked = ModPCLX.LikeForumThread("t3")
        Assert.True(Liked.Value(Of Boolean)("liked"))
        Assert.Equal(Likes + 1, Liked.Value(Of Integer)("likes"))
        Assert.True(ModPCLX.GetForumThread("t3").Value(Of Boolean)("liked"))
        ' A second like by the same user undoes the first and turns liked back to False.
        Assert.False(ModPCLX.LikeForumThread("t3").Value(Of Boolean)("liked"))
    End Sub

    <Fact>
    Public Sub NewThreadAndReply()
        LoginNewUser()
        Dim Id = ModPCLX.CreateForumThread("general", "我的新主题", "**正文**").Value(Of String)("id")
        ModPCLX.ReplyForumThread(Id, "第一条回复")
        ' postCount counts replies only, so the opening content plus one reply gives 1.
        Assert.Equal(1, ModPCLX.GetForumThread(Id).Value(Of Integer)("postCount"))
        Assert.Equal("第一条回复", ModPCLX.GetForumPosts(Id)("items")(0).Value(Of String)("content"))
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLX.CreateForumThread("general", "", "x")))
        ' Replying to t4 is refused with VALIDATION, so that thread must not accept replies.
        Assert.Equal("VALIDATION", ApiCode(Sub() ModPCLX.ReplyForumThread("t4", "锁定了吗")))
    End Sub

    <Fact>
    Public Sub MessagesFriendsAndRooms()
        ModPCLX.Login("steve", "steve1234")
        Dim Conversation = ModPCLX.GetConversations()(0)
        Assert.Equal("c1", Conversation.Value(Of String)("id"))
        ModPCLX.SendMessage("c1", "收到")
        Dim Messages = ModPCLX.GetMessages("c1")("items")
        Assert.Equal("收到", Messages.Last.Value(Of String)("content"))
        ' Passing the newest message's id as the second argument yields Count - 1 items; for
        ' example, 5 messages give 4, so the message with that id is left out.
        Assert.Equal(Messages.Count - 1, ModPCLX.GetMessages("c1", Messages.Last.Value(Of String)("id"))("items").Count())
        Assert.Contains(ModPCLX.GetFriends(), Function(F) F.Value(Of String)("username") = "alex")
        Assert.Equal(2, ModPCLX.GetRooms().Count())
    End Sub

End Class
