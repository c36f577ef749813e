Imports System.Windows.Controls
Imports System.Windows.Input
Imports MeloongCore

''' <summary>
''' 下载页面的资源列表：按所在页面决定资源种类，搜索 Modrinth 并点击下载到当前实例。
''' </summary>
Public Class PageResource
    Inherits UserControl

    Private ReadOnly TextSearch As New MyTextBox With {.Hint = "搜索关键词，留空列出下载量最高的资源", .Margin = New Thickness(0, 0, 8, 0)}
    Private ReadOnly BtnSearch As New MyButton With {.Text = "搜索", .ColorType = MyButton.ColorState.Highlight, .MinWidth = 80}
    Private ReadOnly PanList As New StackPanel
    Private ReadOnly LabStatus As New TextBlock With {.Margin = New Thickness(0, 10, 0, 6), .Foreground = Media.Brushes.Gray}
    ''' <summary>
    ''' Empty until the first Loaded. After that it fixes the Modrinth project type for this page
    ''' instance.
    ''' </summary>
    Private _Kind As String = ""

    Public Sub New()
        Dim PanTop As New DockPanel
        ' The button is docked right and added first, so the text box, added last, fills the
        ' remaining width.
        DockPanel.SetDock(BtnSearch, Dock.Right)
        PanTop.Children.Add(BtnSearch)
        PanTop.Children.Add(TextSearch)
        Dim PanMain As New DockPanel With {.Margin = New Thickness(25)}
        DockPanel.SetDock(PanTop, Dock.Top)
        DockPanel.SetDock(LabStatus, Dock.Top)
        PanMain.Children.Add(PanTop)
        PanMain.Children.Add(LabStatus)
        ' Added last to PanMain, the scrolling list fills the space below the search bar and the
        ' status line.
        PanMain.Children.Add(New ScrollViewer With {.Content = PanList, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Content = PanMain
        AddHandler BtnSearch.Click, Sub() Search()
        ' Pressing Enter in the box runs the same search as the button.
        AddHandler TextSearch.KeyDown, Sub(sender, e) If e.Key = Key.Enter Then Search()
    End Sub

    ''' <summary>资源种类取自所在的页面；第一次显示时列出下载量最高的资源。</summary>
    Private Sub PageResource_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Loaded fires each time the page is shown. The kind is chosen and the first search runs
        ' only once.
        If _Kind <> "" Then Return
        ' Parent is the hosting page. The modpack, datapack and shader pages map to their kinds,
        ' and any other parent, such as the resource pack page, gets resourcepack.
        _Kind = If(TypeOf Parent Is PageDownloadPack, "modpack", If(TypeOf Parent Is PageDownloadDataPack, "datapack", If(TypeOf Parent Is PageDownloadShader, "shader", "resourcepack")))
        Search()
    End Sub

    Private Sub Search()
        ' The text is read on the UI thread before the background task starts.
        Dim Query = TextSearch.Text
        LabStatus.Text = "正在搜索……"
        ' The button stays disabled until ShowHits or the error path re-enables it.
        BtnSearch.IsEnabled = False
        Task.Run(Sub()
                     Try
                         Dim Hits = ModResourceDownload.SearchResources(_Kind, Query)
                         ' Results go back to the UI thread, because the list controls can only be
                         ' changed there.
                         RunInUi(Sub() ShowHits(Hits), False)
                     Catch ex As Exception
                         Logger.Warn(ex, "搜索资源失败", LogBehavior.ToastIfDebug)
                         RunInUi(Sub()
                                     LabStatus.Text = "搜索失败：" & ex.Message
                                     BtnSearch.IsEnabled = True
                                 End Sub, False)
                     End Try
                 End Sub)
    End Sub

    Private Sub ShowHits(Hits As List(Of Newtonsoft.Json.Linq.JObject))
        BtnSearch.IsEnabled = True
        ' The list is cleared first, so results from an earlier search never mix with new ones.
        PanList.Children.Clear()
        LabStatus.Text = If(Hits.Count = 0, "没有找到资源。", $"共 {Hits.Count} 个结果，点击下载到当前实例。")
        For Each Hit In Hits
            Dim Item As New MyListItem With {.Title = Hit.Value(Of String)("title"), .Info = Hit.Value(Of String)("description"), .Height = 52, .IsScaleAnimationEnabled = True}
            Dim ProjectId = Hit.Value(Of String)("project_id")
            ' ProjectId is a fresh local for each hit, so each item's handler downloads its own
            ' project.
            AddHandler Item.Click, Sub() Download(ProjectId, Item.Title)
            PanList.Children.Add(Item)
        Next
    End Sub

    Private Sub Download(ProjectId As String, Title As String)
        ' Each click starts an independent download. Clicking the same item twice downloads the
        ' file twice, and the second copy overwrites the first.
        Hint($"开始下载 {Title}……", HintType.Blue, False)
        Task.Run(Sub()
                     Try
                         Dim Target = ModResourceDownload.DownloadResource(_Kind, ProjectId)
                         ' The completion and failure hints pass True and are logged, unlike the
                         ' start hint.
                         RunInUi(Sub() Hint($"{Title} 已下载到：{Target}", HintType.Blue, True), False)
                     Catch ex As Exception
                         RunInUi(Sub() Hint($"下载 {Title} 失败：{ex.Message}", HintType.Red, True), False)
                     End Try
                 End Sub)
    End Sub

End Class
