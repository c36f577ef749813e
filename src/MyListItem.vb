Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' 列表项：标题与一行说明。RadioBox 项被点击时选中自己并取消同一面板中其他 RadioBox 项。
''' </summary>
Public Class MyListItem
    Inherits ContentControl

    Public Enum CheckType
        Clickable
        RadioBox
    End Enum

    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    ''' <summary>
    ''' A transparent background, rather than none, makes the whole padded area hit-testable for
    ''' clicks.
    ''' </summary>
    Private ReadOnly PanBack As New Border With {.CornerRadius = New CornerRadius(3), .Padding = New Thickness(10, 2, 10, 2), .Background = Brushes.Transparent}
    Private ReadOnly LabTitle As New TextBlock With {.TextTrimming = TextTrimming.CharacterEllipsis}
    ''' <summary>
    ''' Collapsed until Info gets text, so title-only items show a single centred line.
    ''' </summary>
    Private ReadOnly LabInfo As New TextBlock With {.TextTrimming = TextTrimming.CharacterEllipsis, .FontSize = 12, .Foreground = Brushes.Gray, .Visibility = Visibility.Collapsed}
    Private ReadOnly Scale As New ScaleTransform(1, 1)
    Private _Checked As Boolean = False

    Public Sub New()
        Dim PanText As New StackPanel With {.VerticalAlignment = VerticalAlignment.Center}
        PanText.Children.Add(LabTitle)
        PanText.Children.Add(LabInfo)
        PanBack.Child = PanText
        Content = PanBack
        RenderTransformOrigin = New Point(0.5, 0.5)
        ' The transform scales around the centre point set just above, giving the press feedback.
        RenderTransform = Scale
        Cursor = Cursors.Hand
    End Sub

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            LabTitle.Text = value
        End Set
    End Property

    Public Property Info As String
        Get
            Return LabInfo.Text
        End Get
        Set(value As String)
            LabInfo.Text = value
            LabInfo.Visibility = If(String.IsNullOrEmpty(value), Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    ''' <summary>
    ''' Clickable items only raise Click. RadioBox items also check themselves and uncheck RadioBox
    ''' siblings.
    ''' </summary>
    Public Property Type As CheckType = CheckType.Clickable

    ''' <summary>按下时是否缩小一点作为反馈。</summary>
    Public Property IsScaleAnimationEnabled As Boolean = False

    Public Property Checked As Boolean
        Get
            Return _Checked
        End Get
        Set(value As Boolean)
            _Checked = value
            If value Then
                ' Checked items get a ColorBrushGray8 fill and a ColorBrush2 title. Unchecking
                ' clears the local foreground, so the inherited colour returns.
                PanBack.SetResourceReference(Border.BackgroundProperty, "ColorBrushGray8")
                LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush2")
            Else
                PanBack.Background = Brushes.Transparent
                LabTitle.ClearValue(TextBlock.ForegroundProperty)
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        ' The single-line If covers both assignments, so the item shrinks to 98% only when scaling
        ' is enabled.
        If IsScaleAnimationEnabled Then Scale.ScaleX = 0.98 : Scale.ScaleY = 0.98
    End Sub

    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        ' Leaving restores full size, so a press dragged off the item does not stay shrunk.
        Scale.ScaleX = 1 : Scale.ScaleY = 1
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        Scale.ScaleX = 1 : Scale.ScaleY = 1
        If Type = CheckType.RadioBox Then
            ' Radio behaviour needs the item's direct parent to be a Panel. Under any other parent
            ' the item still becomes checked but clears nothing.
            Dim Siblings = TryCast(Parent, Panel)
            If Siblings IsNot Nothing Then
                For Each Item In Siblings.Children.OfType(Of MyListItem)()
                    ' Only RadioBox siblings are unchecked. Clickable siblings keep their Checked
                    ' value.
                    If Item IsNot Me AndAlso Item.Type = CheckType.RadioBox Then Item.Checked = False
                Next
            End If
            Checked = True
        End If
        ' Unlike MyButton, Click fires on any left release over the item, even when the press
        ' began elsewhere, and the event is not marked handled.
        RaiseEvent Click(Me, e)
    End Sub

End Class
