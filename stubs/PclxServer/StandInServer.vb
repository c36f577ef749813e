' Stand-in for the PCL-X API (api.pclx.example), the AI backend (ai-backend.example), the direct web search page,
' the Minecraft version manifest and plain file downloads: one in-memory HTTP server on 127.0.0.1 that computes
' every answer from the request and its own state. This file holds the listener, the routing and the envelope.
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>An API failure, sent as {ok:false, error:{code, message}} with the given HTTP status.</summary>
Public Class ApiError
    Inherits Exception
    Public ReadOnly Code As String
    Public ReadOnly Status As Integer
    Public Sub New(Code As String, Message As String, Optional Status As Integer = 200)
        MyBase.New(Message)
        Me.Code = Code
        Me.Status = Status
    End Sub
End Class

''' <summary>One request as the handlers see it.</summary>
Public Class RequestContext
    Public Http As HttpListenerContext
    Public Match As Match
    Public Body As JObject
    ''' <summary>The user of the bearer token, or Nothing.</summary>
    Public User As StandInServer.UserRecord

    Public Function Arg(Index As Integer) As String
        Return Uri.UnescapeDataString(Match.Groups(Index).Value)
    End Function

    Public Function Str(Key As String) As String
        If Body Is Nothing Then Return ""
        Return If(Body.Value(Of String)(Key), "").Trim()
    End Function

    Public Function Query(Key As String) As String
        Return If(Http.Request.QueryString(Key), "")
    End Function

    Public Function Page() As Integer
        Dim Result As Integer
        Return If(Integer.TryParse(Query("page"), Result) AndAlso Result > 0, Result, 1)
    End Function
End Class

Partial Public Class StandInServer

    Private Class Route
        Public Method As String
        Public Pattern As Regex
        Public NeedsAuth As Boolean
        ''' <summary>Raw handlers write their own response; the others return the envelope's data.</summary>
        Public Raw As Boolean
        Public Locked As Boolean
        Public Handler As Func(Of RequestContext, Object)
    End Class

    Private ReadOnly _Listener As New HttpListener()
    Private ReadOnly _Routes As New List(Of Route)
    ''' <summary>Guards all state; handlers that call this server again (web_fetch) take it themselves.</summary>
    Private ReadOnly _Lock As New Object()

    Public Property BaseUrl As String = ""
    Public Property AccessTokenLifetime As TimeSpan = TimeSpan.FromMinutes(30)

    Public Sub New()
        SeedAccounts()
        SeedForum()
        SeedFiles()
        SeedProjects()
        MapAccount()
        MapForum()
        MapAi()
        MapHosts()
        MapModrinth()
    End Sub

    Public Sub Start(Port As Integer)
        BaseUrl = $"http://127.0.0.1:{Port}"
        _Listener.Prefixes.Add(BaseUrl & "/")
        _Listener.Start()
        Dim Worker As New Threading.Thread(AddressOf ListenLoop) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Private Sub Map(Method As String, Pattern As String, Handler As Func(Of RequestContext, Object), Optional NeedsAuth As Boolean = False, Optional Raw As Boolean = False, Optional Locked As Boolean = True)
        _Routes.Add(New Route With {.Method = Method, .Pattern = New Regex("^" & Pattern & "$"), .NeedsAuth = NeedsAuth, .Raw = Raw, .Locked = Locked, .Handler = Handler})
    End Sub

    Private Sub ListenLoop()
        Do While _Listener.IsListening
            Dim Http As HttpListenerContext
            Try
                Http = _Listener.GetContext()
            Catch
                Exit Do
            End Try
            Threading.ThreadPool.QueueUserWorkItem(Sub() Handle(Http))
        Loop
    End Sub

    Private Sub Handle(Http As HttpListenerContext)
        Try
            Dim Path = Http.Request.Url.AbsolutePath
            Dim Found = _Routes.FirstOrDefault(Function(R) R.Method = Http.Request.HttpMethod AndAlso R.Pattern.IsMatch(Path))
            If Found Is Nothing Then
                If Path.StartsWith("/api/") Then Throw New ApiError("NOT_FOUND", "接口不存在：" & Path, 404)
                WriteBytes(Http, 404, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes("not found"))
                Return
            End If
            Dim Ctx As New RequestContext With {.Http = Http, .Match = Found.Pattern.Match(Path)}
            Dim Text As String
            Using Reader As New IO.StreamReader(Http.Request.InputStream, Encoding.UTF8)
                Text = Reader.ReadToEnd()
            End Using
            If Text.Trim().StartsWith("{") Then Ctx.Body = JObject.Parse(Text)
            Dim Data As Object
            SyncLock _Lock
                Ctx.User = UserOfToken(Http.Request.Headers("Authorization"))
            End SyncLock
            If Found.NeedsAuth AndAlso Ctx.User Is Nothing Then Throw New ApiError("UNAUTHORIZED", "未登录或登录已过期", 401)
            If Found.Locked Then
                SyncLock _Lock
                    Data = Found.Handler(Ctx)
                End SyncLock
            Else
                Data = Found.Handler(Ctx)
            End If
            If Not Found.Raw Then WriteJson(Http, 200, New JObject(New JProperty("ok", True), New JProperty("data", If(Data Is Nothing, Nothing, JToken.FromObject(Data)))))
        Catch ex As ApiError
            WriteError(Http, ex.Status, ex.Code, ex.Message)
        Catch ex As Exception
            WriteError(Http, 500, "INTERNAL", ex.Message)
        End Try
    End Sub

    Private Shared Sub WriteError(Http As HttpListenerContext, Status As Integer, Code As String, Message As String)
        Try
            WriteJson(Http, Status, New JObject(New JProperty("ok", False), New JProperty("error", New JObject(New JProperty("code", Code), New JProperty("message", Message)))))
        Catch
        End Try
    End Sub

    Private Shared Sub WriteJson(Http As HttpListenerContext, Status As Integer, Json As JToken)
        WriteBytes(Http, Status, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(Json.ToString(Formatting.None)))
    End Sub

    Private Shared Sub WriteBytes(Http As HttpListenerContext, Status As Integer, ContentType As String, Bytes As Byte())
        Http.Response.StatusCode = Status
        Http.Response.ContentType = ContentType
        Http.Response.ContentLength64 = Bytes.Length
        Http.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
        Http.Response.Close()
    End Sub

    ''' <summary>Time with a numeric offset, as the client needs it.</summary>
    Private Shared Function Stamp(Time As DateTimeOffset) As String
        Return Time.ToString("yyyy-MM-dd'T'HH:mm:sszzz")
    End Function

    ''' <summary>One page of a list: {items, page, pageSize, total}.</summary>
    Private Shared Function Paged(Of T)(Items As IEnumerable(Of T), Page As Integer, Selector As Func(Of T, JToken), Optional PageSize As Integer = 20) As JObject
        Dim All = Items.ToList()
        Return New JObject(
            New JProperty("items", New JArray(All.Skip((Page - 1) * PageSize).Take(PageSize).Select(Selector))),
            New JProperty("page", Page), New JProperty("pageSize", PageSize), New JProperty("total", All.Count))
    End Function

End Class
