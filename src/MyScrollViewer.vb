Imports System.Windows.Input

''' <summary>
''' 滚动区域：ScrollToTopWithMouseBack 时按鼠标后退键回到顶部。
''' </summary>
Public Class MyScrollViewer
    Inherits Controls.ScrollViewer

    Public Property ScrollToTopWithMouseBack As Boolean = False

    Protected Overrides Sub OnPreviewMouseDown(e As MouseButtonEventArgs)
        MyBase.OnPreviewMouseDown(e)
        ' XButton1 is the mouse back button. Handling it in the preview phase keeps inner controls
        ' from reacting to it as well.
        If ScrollToTopWithMouseBack AndAlso e.ChangedButton = MouseButton.XButton1 Then
            ScrollToTop()
            e.Handled = True
        End If
    End Sub

End Class
