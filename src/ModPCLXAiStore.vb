' Persists the AI feature's settings and conversations as indented UTF-8 JSON under the roaming
' application-data folder, creating folders on every path lookup. Settings are read once,
' normalized and cached in _Settings; later reads return that same instance, and SaveSettings
' replaces it. Conversations are stored one file per Id in a conversations subfolder. Loading and
' listing repair null message fields through CleanMessageList, and saving can pass the
' conversation to ModPCLXAi for cloud sync. Settings access, conversation writes and deletes share
' _StoreLock, while conversation reads take no lock.
Imports MeloongCore
Imports Newtonsoft.Json

Public Module ModPCLXAiStore
    ''' <summary>
    ''' Serializes settings access and conversation writes and deletes in this module; the workshop
    ''' module has its own lock.
    ''' </summary>
    Private ReadOnly _StoreLock As New Object()
    ''' <summary>
    ''' Nothing until the first GetSettings or SaveSettings call. After that it is the single
    ''' instance every caller receives, so edits to it are seen by all callers before any save.
    ''' </summary>
    Private _Settings As PCLXAiSettings = Nothing

    Public ReadOnly Property AiDir As String
        Get
            ' Resolves to <ApplicationData>\PCL-X\ai. CreateDirectory does nothing when the folder
            ' exists, so each read of this property makes sure the folder is there before the file
            ' I/O below.
            Dim baseDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PCL-X", "ai")
            IO.Directory.CreateDirectory(baseDir)
            Return baseDir
        End Get
    End Property

    Private ReadOnly Property ConversationDir As String
        Get
            Dim baseDir As String = IO.Path.Combine(AiDir, "conversations")
            IO.Directory.CreateDirectory(baseDir)
            Return baseDir
        End Get
    End Property

    Private ReadOnly Property SettingsFile As String
        Get
            Return IO.Path.Combine(AiDir, "settings.json")
        End Get
    End Property

    ''' <summary>
    ''' The Id is used as the file name without change, so an Id from NewConversation maps to a
    ''' 32-character hex name plus .json.
    ''' </summary>
    Public Function ConversationFile(Id As String) As String
        Return IO.Path.Combine(ConversationDir, Id & ".json")
    End Function

    Public Function GetSettings() As PCLXAiSettings
        SyncLock _StoreLock
            ' The cache is kept even when loading failed and defaults were used, so the file is
            ' not read again while the process runs.
            If _Settings IsNot Nothing Then Return _Settings
            Dim settings As New PCLXAiSettings()
            Try
                If IO.File.Exists(SettingsFile) Then
                    Dim loaded As PCLXAiSettings = JsonConvert.DeserializeObject(Of PCLXAiSettings)(IO.File.ReadAllText(SettingsFile))
                    If loaded IsNot Nothing Then settings = loaded
                End If
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X AI 读取本地设置失败，使用默认值", LogBehavior.ToastIfDebug)
            End Try
            ' Any mode other than exactly "allow_all", including null, becomes "ask". MaxRounds
            ' outside 1..30 resets to 12: 0 or 31 becomes 12, while 30 stays.
            If settings.PermissionMode <> "allow_all" Then settings.PermissionMode = "ask"
            If settings.MaxRounds <= 0 OrElse settings.MaxRounds > 30 Then settings.MaxRounds = 12
            _Settings = settings
            Return settings
        End SyncLock
    End Function

    Public Sub SaveSettings(Settings As PCLXAiSettings)
        If Settings Is Nothing Then Return
        SyncLock _StoreLock
            ' The cache is replaced before the write, so the new values take effect in memory even
            ' if the write fails. They are not normalized here, only on the next load.
            _Settings = Settings
            Try
                IO.File.WriteAllText(SettingsFile, JsonConvert.SerializeObject(Settings, Formatting.Indented), New Text.UTF8Encoding(False))
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X AI 保存本地设置失败", LogBehavior.ToastIfDebug)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the conversation in memory only; nothing reaches disk until SaveConversation. A blank
    ''' title or source falls back to the default, and a null model becomes an empty string.
    ''' </summary>
    Public Function NewConversation(Model As String, Optional Title As String = "新对话", Optional Source As String = "chat") As PCLXAiConversation
        Return New PCLXAiConversation With {
            .Id = Guid.NewGuid().ToString("N"),
            .Title = If(String.IsNullOrWhiteSpace(Title), "新对话", Title),
            .Model = If(Model, ""),
            .Source = If(String.IsNullOrWhiteSpace(Source), "chat", Source),
            .CreatedAt = DateTime.Now,
            .UpdatedAt = DateTime.Now
        }
    End Function

    Public Function LoadConversation(Id As String) As PCLXAiConversation
        ' Returns Nothing for a blank Id, a missing file, JSON that deserializes to null, or any
        ' read or parse error (which is logged). Callers can treat Nothing as not found.
        If String.IsNullOrWhiteSpace(Id) Then Return Nothing
        Try
            Dim path As String = ConversationFile(Id)
            If Not IO.File.Exists(path) Then Return Nothing
            Dim conv As PCLXAiConversation = JsonConvert.DeserializeObject(Of PCLXAiConversation)(IO.File.ReadAllText(path))
            If conv Is Nothing Then Return Nothing
            If conv.Messages Is Nothing Then conv.Messages = New List(Of PCLXAiMessage)
            CleanMessageList(conv.Messages)
            Return conv
        Catch ex As Exception
            Logger.Warn(ex, $"PCL-X AI 读取会话失败：{Id}", LogBehavior.ToastIfDebug)
            Return Nothing
        End Try
    End Function

    Public Function ListConversations() As List(Of PCLXAiConversation)
        Dim result As New List(Of PCLXAiConversation)
        Try
            For Each file In IO.Directory.EnumerateFiles(ConversationDir, "*.json")
                Try
                    Dim conv As PCLXAiConversation = JsonConvert.DeserializeObject(Of PCLXAiConversation)(IO.File.ReadAllText(file))
                    ' Files that fail to parse or have no Id are skipped silently, so one corrupt
                    ' file does not hide the others; only a failure to enumerate the folder is
                    ' logged.
                    If conv IsNot Nothing AndAlso Not String.IsNullOrEmpty(conv.Id) Then
                        If conv.Messages Is Nothing Then conv.Messages = New List(Of PCLXAiMessage)
                        CleanMessageList(conv.Messages)
                        result.Add(conv)
                    End If
                Catch
                End Try
            Next
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X AI 列出本地会话失败", LogBehavior.ToastIfDebug)
        End Try
        ' Newest first by UpdatedAt, which SaveConversation refreshes on every save.
        Return result.OrderByDescending(Function(c) c.UpdatedAt).ToList()
    End Function

    Public Sub SaveConversation(Conversation As PCLXAiConversation, Optional SyncCloud As Boolean = False)
        If Conversation Is Nothing OrElse String.IsNullOrEmpty(Conversation.Id) Then Return
        SyncLock _StoreLock
            Try
                ' Stamps the caller's instance before serializing, so the object in memory and the
                ' file agree on UpdatedAt.
                Conversation.UpdatedAt = DateTime.Now
                If Conversation.Messages Is Nothing Then Conversation.Messages = New List(Of PCLXAiMessage)
                Dim json As String = JsonConvert.SerializeObject(Conversation, Formatting.Indented)
                IO.File.WriteAllText(ConversationFile(Conversation.Id), json, New Text.UTF8Encoding(False))
            Catch ex As Exception
                Logger.Warn(ex, "PCL-X AI 保存会话失败", LogBehavior.ToastIfDebug)
            End Try
        End SyncLock
        ' Runs after the lock is released, and runs whether or not the local write succeeded.
        If SyncCloud Then ModPCLXAi.TrySyncConversation(Conversation)
    End Sub

    Public Sub DeleteConversation(Id As String)
        If String.IsNullOrWhiteSpace(Id) Then Return
        SyncLock _StoreLock
            Try
                Dim path As String = ConversationFile(Id)
                ' A missing file is not an error, so deleting an unknown Id does nothing.
                If IO.File.Exists(path) Then IO.File.Delete(path)
            Catch ex As Exception
                Logger.Warn(ex, $"PCL-X AI 删除会话失败：{Id}", LogBehavior.ToastIfDebug)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Null entries stay in the list and are skipped. Every other entry gets an empty ToolCalls
    ''' list and an empty Content, so code reading loaded messages need not check these for null.
    ''' </summary>
    Private Sub CleanMessageList(Messages As List(Of PCLXAiMessage))
        If Messages Is Nothing Then Return
        For Each msg In Messages
            If msg Is Nothing Then Continue For
            If msg.ToolCalls Is Nothing Then msg.ToolCalls = New List(Of PCLXAiToolCall)
            If msg.Content Is Nothing Then msg.Content = ""
        Next
    End Sub
End Module
