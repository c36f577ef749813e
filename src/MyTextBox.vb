Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' 文本框：内容为空时显示灰色的 Hint。
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    Private ReadOnly LabHint As New TextBlock With {.Margin = New Thickness(4, 2, 4, 2)}
    ''' <summary>
    ''' The hint is shown by painting the text box background with this brush, left-aligned and
    ''' unstretched.
    ''' </summary>
    Private ReadOnly HintBrush As New VisualBrush With {.Visual = LabHint, .Stretch = Stretch.None, .AlignmentX = AlignmentX.Left}

    Public Sub New()
        LabHint.Foreground = Brushes.Gray
        Padding = New Thickness(5, 6, 5, 6)
        VerticalContentAlignment = VerticalAlignment.Center
    End Sub

    Public Property Hint As String
        Get
            Return LabHint.Text
        End Get
        Set(value As String)
            LabHint.Text = value
            RefreshHint()
        End Set
    End Property

    Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
        MyBase.OnTextChanged(e)
        RefreshHint()
    End Sub

    Private Sub RefreshHint()
        ' Multi-line boxes show the hint at the top, and single-line boxes show it centred.
        HintBrush.AlignmentY = If(AcceptsReturn, AlignmentY.Top, AlignmentY.Center)
        ' The hint appears only while the text is empty and a hint is set. Otherwise the
        ' background becomes plain white, replacing any background set elsewhere.
        Background = If(Text = "" AndAlso Hint <> "", HintBrush, Brushes.White)
    End Sub

End Class
