Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports MeloongCore

''' <summary>
''' 需要 WPF 的主界面公用方法：提示、弹窗、UI 线程调度。
''' </summary>
Public Module ModMain

    ''' <summary>主窗口。</summary>
    Public FrmMain As FormMain

    Public Enum HintType
        ''' <summary>信息。</summary>
        Blue
        ''' <summary>错误。</summary>
        Red
    End Enum

    ''' <summary>在主窗口显示一条几秒后消失的提示。Log 为 True 时同时写入日志。</summary>
    Public Sub Hint(Text As String, Optional Type As HintType = HintType.Blue, Optional Log As Boolean = True)
        ' Logging happens before the window check. A hint requested before FrmMain exists is still
        ' logged but not displayed.
        If Log Then Logger.Info("[Hint] " & Text)
        If FrmMain Is Nothing Then Return
        ' Each hint is a new Border stacked into PanHint, so several hints can be visible at once.
        Dim Item As New Border With {
            .CornerRadius = New CornerRadius(3), .Padding = New Thickness(14, 8, 14, 8), .Margin = New Thickness(0, 6, 0, 0),
            .Background = New SolidColorBrush(If(Type = HintType.Red, Color.FromRgb(&HD9, &H3B, &H3B), Color.FromRgb(&H34, &H6D, &HD4))),
            .Child = New TextBlock With {.Text = Text, .Foreground = Brushes.White, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 420}}
        FrmMain.PanHint.Children.Add(Item)
        ' Display time grows with length: 3 seconds plus one second per 20 characters. A
        ' 40-character hint stays 5 seconds.
        Dim Timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(3 + Text.Length / 20)}
        ' The handler captures its own Timer and Item, so each hint stops its own timer and
        ' removes only itself.
        AddHandler Timer.Tick, Sub()
                                   Timer.Stop()
                                   FrmMain.PanHint.Children.Remove(Item)
                               End Sub
        Timer.Start()
    End Sub

    ''' <summary>
    ''' 在主窗口上弹出模态对话框，按钮文本为空表示没有该按钮。
    ''' 返回被点击按钮的序号（从 1 开始），直接关闭窗口时返回 0。IsWarn 使用警告样式。
    ''' </summary>
    Public Function MyMsgBox(Caption As String, Optional Title As String = "提示", Optional Button1 As String = "确定", Optional Button2 As String = "", Optional Button3 As String = "", Optional IsWarn As Boolean = False, Optional HighLight As Boolean = True, Optional ForceWait As Boolean = False, Optional Button1Action As Action = Nothing, Optional Button2Action As Action = Nothing, Optional Button3Action As Action = Nothing) As Integer
        ' Stays 0 unless a button handler sets it, which is the documented result for closing the
        ' window directly.
        Dim Result As Integer = 0
        Dim Box As New Window With {.Title = Title, .Width = 440, .SizeToContent = SizeToContent.Height, .ResizeMode = ResizeMode.NoResize,
            .WindowStartupLocation = If(FrmMain Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)}
        ' An owner is set only once the main window has loaded.
        If FrmMain IsNot Nothing AndAlso FrmMain.IsLoaded Then Box.Owner = FrmMain
        Dim PanBox As New StackPanel With {.Margin = New Thickness(20)}
        Dim LabTitle As New TextBlock With {.Text = Title, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)}
        ' Warning titles use the same red as HintType.Red in Hint. Other titles follow the
        ' ColorBrush1 resource.
        If IsWarn Then LabTitle.Foreground = New SolidColorBrush(Color.FromRgb(&HD9, &H3B, &H3B)) Else LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        PanBox.Children.Add(LabTitle)
        PanBox.Children.Add(New TextBlock With {.Text = Caption, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 18)})
        Dim PanButtons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim Texts = {Button1, Button2, Button3}
        Dim Actions = {Button1Action, Button2Action, Button3Action}
        For i = 0 To 2
            ' Null or empty text drops that button. With the defaults, only Button1 appears.
            If String.IsNullOrEmpty(Texts(i)) Then Continue For
            ' Copied on each iteration, so every handler records its own 1-based button number.
            Dim Number = i + 1
            Dim Btn As New MyButton With {.Text = Texts(i), .MinWidth = 80, .Margin = New Thickness(8, 0, 0, 0),
                .ColorType = If(Number = 1 AndAlso HighLight, MyButton.ColorState.Highlight, MyButton.ColorState.Normal)}
            Dim Action = Actions(i)
            AddHandler Btn.Click, Sub()
                                      Result = Number
                                      ' The window is closed and Result is already set before the
                                      ' button's action runs.
                                      Box.Close()
                                      If Action IsNot Nothing Then Action()
                                  End Sub
            PanButtons.Children.Add(Btn)
        Next
        PanBox.Children.Add(PanButtons)
        Box.Content = PanBox
        ' ShowDialog blocks the caller until the dialog closes, so this must run on the UI thread.
        ' Logger reaches it through RunInUi for that reason.
        Box.ShowDialog()
        Return Result
    End Function

    ''' <summary>在 UI 线程执行：已在 UI 线程时立即执行，否则按顺序排入 UI 调度队列；ForceWait 时等待执行完毕。</summary>
    Public Sub RunInUi(Action As Action, Optional ForceWait As Boolean = False)
        Dim Dispatcher = Application.Current.Dispatcher
        ' On the UI thread the action runs inline, whatever ForceWait says.
        If Dispatcher.CheckAccess() Then
            Action()
        ElseIf ForceWait Then
            Dispatcher.Invoke(Action)
        Else
            ' Queued without waiting. An exception thrown by the action then surfaces on the UI
            ' thread, not in the caller.
            Dispatcher.BeginInvoke(Action)
        End If
    End Sub

    ''' <summary>在 UI 线程执行并等待完成。</summary>
    Public Sub RunInUiWait(Action As Action)
        ' Always uses Dispatcher.Invoke. When called from the UI thread itself, Invoke runs the
        ' action directly.
        Application.Current.Dispatcher.Invoke(Action)
    End Sub

    ''' <summary>用默认浏览器打开网址。</summary>
    Public Sub OpenWebsite(Url As String)
        Try
            ' UseShellExecute makes the URL open through its registered shell handler instead of
            ' being started as a program.
            Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
        Catch ex As Exception
            ' The failure is logged here, and the hint passes False so the same message is not
            ' logged twice.
            Logger.Warn(ex, "打开网页失败：" & Url, LogBehavior.ToastIfDebug)
            Hint("打开网页失败：" & ex.Message, HintType.Red, False)
        End Try
    End Sub

    ''' <summary>复制文本到剪贴板，ShowSuccessHint 时提示“已复制”。</summary>
    Public Sub ClipboardSet(Text As String, Optional ShowSuccessHint As Boolean = True)
        Try
            Clipboard.SetText(Text)
            If ShowSuccessHint Then Hint("已复制", HintType.Blue, False)
        Catch ex As Exception
            ' No Logger call comes before this hint, so the hint itself logs the failure.
            Hint("复制失败：" & ex.Message, HintType.Red, True)
        End Try
    End Sub

    ''' <summary>把物理像素换算为 WPF 单位。</summary>
    Public Function GetWPFSize(Pixel As Double) As Double
        If FrmMain Is Nothing Then Return Pixel
        ' Divides by the window's DPI scale. At 150% scaling, 300 physical pixels become 200
        ' units. With no window, the input is returned unchanged.
        Return Pixel / VisualTreeHelper.GetDpi(FrmMain).DpiScaleX
    End Function

End Module
