' Plain data holders for an agent run: a task record, the options a run is started with, optional
' progress callbacks, and the result it returns. The only logic is in the task's two display
' properties. Both map the free-form Status string to display text, and both send any unrecognized
' value to the waiting case.
Imports System.Threading

Public Class PCLXAgentTask
    Public Property Id As String = ""
    Public Property Title As String = ""
    Public Property Description As String = ""
    ''' <summary>
    ''' Only "running", "done", "failed" and "canceled" get their own display. Any other value,
    ''' including this default "pending", shows as waiting with an ellipsis.
    ''' </summary>
    Public Property Status As String = "pending"
    Public Property ConversationId As String = ""
    Public Property ParentConversationId As String = ""
    Public Property Result As String = ""
    Public Property ErrorMessage As String = ""
    Public Property ProgressText As String = ""
    ''' <summary>
    ''' Both timestamps use local time and are captured when the object is constructed.
    ''' </summary>
    Public Property CreatedAt As DateTime = DateTime.Now
    Public Property UpdatedAt As DateTime = DateTime.Now

    ''' <summary>
    ''' Both display properties are excluded from JSON, so only Status is stored and the display
    ''' values are recomputed on read.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property DisplayStatus As String
        Get
            Select Case Status
                Case "running" : Return "运行中"
                Case "done" : Return "已完成"
                Case "failed" : Return "失败"
                Case "canceled" : Return "已取消"
                Case Else : Return "等待中"
            End Select
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property StatusSymbol As String
        Get
            Select Case Status
                Case "running" : Return "▶"
                Case "done" : Return "✓"
                Case "failed" : Return "✗"
                Case "canceled" : Return "■"
                Case Else : Return "…"
            End Select
        End Get
    End Property
End Class

Public Class PCLXAgentOptions
    Public Property Model As String = ""
    Public Property SystemPrompt As String = ""
    Public Property MaxRounds As Integer = 12
    Public Property PermissionMode As PCLXPermissionMode = PCLXPermissionMode.Ask
    Public Property EnableTools As Boolean = True
    Public Property Temperature As Double = 0.7
    ''' <summary>
    ''' With this default token, nothing can cancel the run unless the caller supplies a token.
    ''' </summary>
    Public Property CancellationToken As CancellationToken = CancellationToken.None
    Public Property AgentRunId As String = ""
    Public Property ConversationId As String = ""
End Class

Public Class PCLXAgentCallbacks
    ''' <summary>
    ''' Every callback defaults to Nothing when it is not assigned.
    ''' </summary>
    Public Property OnRoundStart As Action(Of Integer)
    Public Property OnDelta As Action(Of String)
    Public Property OnThinking As Action(Of String)
    Public Property OnUsage As Action(Of PCLXAiUsage)
    Public Property OnToolCallStarted As Action(Of PCLXAiToolCall)
    Public Property OnToolCallFinished As Action(Of PCLXAiToolCall)
    Public Property OnStatus As Action(Of String)
End Class

Public Class PCLXAgentResult
    Public Property Content As String = ""
    ''' <summary>
    ''' Each instance starts with its own empty list, so ToolCalls is never Nothing by default.
    ''' </summary>
    Public Property ToolCalls As New List(Of PCLXAiToolCall)
    Public Property Credits As Integer = 0
    ''' <summary>
    ''' Balance starts at -1, unlike the other counters, which start at 0.
    ''' </summary>
    Public Property Balance As Integer = -1
    Public Property EstimatedCredits As Integer = 0
    Public Property Rounds As Integer = 0
    Public Property IsCanceled As Boolean = False
    Public Property ErrorMessage As String = ""
    Public Property SubConversationId As String = ""
End Class
