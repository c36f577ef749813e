Imports System.Windows.Input

Public Class FormMain

    Public Enum PageType
        Other
    End Enum

    Public Enum PageSubType
        Account
        Points
        Forum
        AI
        Workshop
        DownloadPack
        DownloadDataPack
        DownloadResourcePack
        DownloadShader
        SpeedRight
    End Enum

    ''' <summary>
    ''' Cache of built pages keyed by sub-type. Each page object is created once and reused on later
    ''' switches, so it keeps its state between visits.
    ''' </summary>
    Private ReadOnly _Pages As New Dictionary(Of PageSubType, FrameworkElement)

    Public Sub New()
        InitializeComponent()
        ' FrmMain is assigned before the first PageChange, so helpers that reach the window
        ' through FrmMain, such as Hint, already work while the initial page is built.
        FrmMain = Me
        PageChange(PageType.Other, PageSubType.Account)
    End Sub

    ''' <summary>切换右侧显示的页面；页面只创建一次，之后每次显示都会触发其 Loaded。</summary>
    Public Sub PageChange(Type As PageType, SubType As PageSubType)
        Dim Page As FrameworkElement = Nothing
        ' On a cache miss the page is built here. Any sub-type not listed, including SpeedRight,
        ' falls to PageSpeedRight.
        If Not _Pages.TryGetValue(SubType, Page) Then
            Select Case SubType
                Case PageSubType.Account : Page = New PagePCLXAccount
                Case PageSubType.Points : Page = New PagePCLXPoints
                Case PageSubType.Forum : Page = New PagePCLXForum
                Case PageSubType.AI : Page = New PagePCLXAI
                Case PageSubType.Workshop : Page = New PagePCLXWorkshop
                Case PageSubType.DownloadPack : Page = New PageDownloadPack
                Case PageSubType.DownloadDataPack : Page = New PageDownloadDataPack
                Case PageSubType.DownloadResourcePack : Page = New PageDownloadResourcePack
                Case PageSubType.DownloadShader : Page = New PageDownloadShader
                Case Else : Page = New PageSpeedRight
            End Select
            _Pages(SubType) = Page
        End If
        PanPage.Content = Page
        ' Menu buttons are matched by comparing their Tag text with the enum name. Buttons with no
        ' Tag keep their current colour.
        For Each Btn In PanMenu.Children.OfType(Of MyButton)()
            If Btn.Tag IsNot Nothing Then Btn.ColorType = If(Btn.Tag.ToString() = SubType.ToString(), MyButton.ColorState.Highlight, MyButton.ColorState.Normal)
        Next
    End Sub

    Private Sub BtnMenu_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnAccount.Click, BtnPoints.Click, BtnForum.Click, BtnAI.Click, BtnWorkshop.Click,
            BtnDownloadPack.Click, BtnDownloadDataPack.Click, BtnDownloadResourcePack.Click, BtnDownloadShader.Click, BtnSpeedRight.Click
        ' Each menu button's Tag must spell a PageSubType name exactly, for example
        ' "DownloadShader". Otherwise Enum.Parse throws.
        PageChange(PageType.Other, [Enum].Parse(GetType(PageSubType), CType(sender, MyButton).Tag.ToString()))
    End Sub

    Private Sub BtnCheckUpdate_Click(sender As Object, e As MouseButtonEventArgs) Handles BtnCheckUpdate.Click
        ' Passing False keeps this hint out of the log.
        Hint("正在检查更新……", HintType.Blue, False)
        ModPCLXUpdate.CheckByButton()
    End Sub

End Class
