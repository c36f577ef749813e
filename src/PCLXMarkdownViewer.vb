' Shows markdown text as WPF content: setting Markdown rebuilds Content synchronously through
' ModPCLXMarkdown.Render. Blank text shows a gray EmptyText placeholder, or nothing when EmptyText
' is empty. If rendering throws, the raw text appears in a plain wrapping TextBlock instead, and
' if that also fails the control is left empty.
Imports System.Windows
Imports System.Windows.Controls
Imports MeloongCore

Public Class PCLXMarkdownViewer
    Inherits ContentControl

    Private _Markdown As String = ""
    Public Property Markdown As String
        Get
            Return _Markdown
        End Get
        Set(value As String)
            ' Reassigning the same text skips re-rendering; because VB's string = treats Nothing
            ' as equal to "", assigning Nothing while the text is empty also does nothing.
            If _Markdown <> value Then
                _Markdown = If(value, "")
                RefreshContent()
            End If
        End Set
    End Property

    Private _EmptyText As String = "（暂无内容）"
    Public Property EmptyText As String
        Get
            Return _EmptyText
        End Get
        Set(value As String)
            _EmptyText = If(value, "")
            ' The placeholder is rebuilt only while it is on screen, that is, while the markdown
            ' is blank.
            If String.IsNullOrWhiteSpace(_Markdown) Then RefreshContent()
        End Set
    End Property

    Public Sub New()
        HorizontalContentAlignment = HorizontalAlignment.Stretch
        VerticalContentAlignment = VerticalAlignment.Top
        Focusable = False
    End Sub

    Public Sub SetMarkdown(Text As String)
        Markdown = Text
    End Sub

    ''' <summary>
    ''' Bypasses the setter, so no placeholder is shown even when EmptyText is set.
    ''' </summary>
    Public Sub Clear()
        _Markdown = ""
        Content = Nothing
    End Sub

    Private Sub RefreshContent()
        Try
            If String.IsNullOrWhiteSpace(_Markdown) Then
                '无内容：写入轻量占位文本
                If String.IsNullOrEmpty(_EmptyText) Then
                    Content = Nothing
                    Return
                End If
                Dim EmptyTb As New TextBlock With {
                    .Text = _EmptyText,
                    .FontSize = 13,
                    .TextWrapping = TextWrapping.Wrap,
                    .Margin = New Thickness(0, 4, 0, 4)
                }
                ' SetResourceReference keeps the brush tied to the resource key, so a theme change
                ' recolors the text.
                EmptyTb.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrushGray3")
                Content = EmptyTb
            Else
                Content = ModPCLXMarkdown.Render(_Markdown)
            End If
        Catch ex As Exception
            '降级机制：渲染失败时输出纯文本
            Logger.Warn(ex, "Markdown 控件渲染失败，已降级为纯文本", LogBehavior.ToastIfDebug)
            ' The fallback has its own Try, so a second failure leaves the control empty instead
            ' of throwing out of a property setter.
            Try
                Dim FallbackTb As New TextBlock With {
                    .Text = _Markdown,
                    .FontSize = 13,
                    .TextWrapping = TextWrapping.Wrap,
                    .LineHeight = 20
                }
                FallbackTb.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
                Content = FallbackTb
            Catch
                Content = Nothing
            End Try
        End Try
    End Sub

End Class
