' Data classes for the mod workshop: plans, the tasks built from a plan's steps, and the whole
' workshop state saved to state.json. Properties marked JsonIgnore are display text computed from
' stored fields, and they are neither written to nor read from the file.
Imports Newtonsoft.Json

Public Class PCLXWorkshopPlan
    Public Property Id As String = ""
    Public Property Title As String = ""
    Public Property Summary As String = ""
    Public Property EstimatedCredits As Integer = 0
    ''' <summary>
    ''' Starts as an empty list so parsing code can add steps directly. An explicit null in JSON can
    ''' replace it, which WorkshopBuildTasks tolerates by using default steps.
    ''' </summary>
    Public Property Steps As New List(Of String)
    Public Property Source As String = "ai" ' ai / offline

    <JsonIgnore>
    Public ReadOnly Property SourceText As String
        Get
            ' Only the exact value "offline" shows the offline label; any other Source, including
            ' an empty one, reads as AI-generated.
            Return If(Source = "offline", "离线示例方案", "AI 生成方案")
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property EstimateText As String
        Get
            Return $"预计消耗约 {EstimatedCredits} 积分"
        End Get
    End Property
End Class

Public Class PCLXWorkshopTask
    Public Property Id As String = ""
    Public Property Title As String = ""
    Public Property Status As String = "pending" ' pending / running / done / failed / canceled
    Public Property Note As String = ""
    Public Property UpdatedAt As DateTime = DateTime.Now

    <JsonIgnore>
    Public ReadOnly Property StatusText As String
        Get
            ' Unknown values, including "pending", fall through to the waiting label. StatusSymbol
            ' below maps the same four named cases the same way.
            Select Case Status
                Case "running" : Return "执行中"
                Case "done" : Return "已完成"
                Case "failed" : Return "失败"
                Case "canceled" : Return "已取消"
                Case Else : Return "等待中"
            End Select
        End Get
    End Property

    <JsonIgnore>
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

Public Class PCLXWorkshopState
    Public Property Requirement As String = ""
    Public Property Plans As New List(Of PCLXWorkshopPlan)
    Public Property SelectedPlanId As String = ""
    Public Property Tasks As New List(Of PCLXWorkshopTask)
    Public Property OutputJarPath As String = ""
    Public Property UsedOffline As Boolean = False
    Public Property Loader As String = ""
    Public Property GameVersion As String = ""
    Public Property ModelId As String = ""
    Public Property UpdatedAt As DateTime = DateTime.Now

    <JsonIgnore>
    Public ReadOnly Property SelectedPlan As PCLXWorkshopPlan
        Get
            If Plans Is Nothing Then Return Nothing
            ' The plan is resolved by Id on every read rather than stored, so replacing Plans
            ' keeps the selection as long as a plan with that Id remains. Returns Nothing when no
            ' plan matches.
            Return Plans.FirstOrDefault(Function(p) p IsNot Nothing AndAlso p.Id = SelectedPlanId)
        End Get
    End Property
End Class
