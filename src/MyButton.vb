Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' 按钮：显示 Text，按 ColorType 着色，鼠标左键按下并在按钮上松开时触发 Click。
''' </summary>
Public Class MyButton
    Inherits ContentControl

    Public Enum ColorState
        Normal
        Highlight
    End Enum

    ''' <summary>
    ''' Raised only when the left button is pressed and then released on this button, per
    ''' OnMouseLeftButtonUp.
    ''' </summary>
    Public Event Click(sender As Object, e As MouseButtonEventArgs)

    Private ReadOnly PanBack As New Border With {.CornerRadius = New CornerRadius(3), .BorderThickness = New Thickness(1)}
    Private ReadOnly LabText As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
    Private _ColorType As ColorState = ColorState.Normal
    ''' <summary>
    ''' Set by a left press and cleared on leave or release. A press that leaves the button and
    ''' comes back does not produce a click.
    ''' </summary>
    Private _IsPressed As Boolean = False

    Public Sub New()
        PanBack.Child = LabText
        ' Binds the inner border's padding to this control's Padding. The Padding set just below
        ' therefore pads the text inside the coloured border.
        PanBack.SetBinding(Border.PaddingProperty, New Data.Binding("Padding") With {.Source = Me})
        Content = PanBack
        Padding = New Thickness(12, 4, 12, 4)
        MinHeight = 28
        Cursor = Cursors.Hand
        ' Applies the initial Normal colours.
        RefreshColor()
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Public Property ColorType As ColorState
        Get
            Return _ColorType
        End Get
        Set(value As ColorState)
            _ColorType = value
            RefreshColor()
        End Set
    End Property

    Private Sub RefreshColor()
        PanBack.SetResourceReference(Border.BorderBrushProperty, "ColorBrush2")
        ' The border always uses ColorBrush2. Highlight fills with ColorBrush2 and shows white
        ' text, while Normal is transparent with ColorBrush2 text. Resource references follow
        ' theme changes.
        If _ColorType = ColorState.Highlight Then
            PanBack.SetResourceReference(Border.BackgroundProperty, "ColorBrush2")
            LabText.Foreground = Brushes.White
        Else
            PanBack.Background = Brushes.Transparent
            LabText.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush2")
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is IsEnabledProperty OrElse e.Property Is IsMouseOverProperty Then
            ' Disabled takes priority over hover: 0.45 when disabled, 0.85 when hovered, otherwise
            ' 1.
            Opacity = If(Not IsEnabled, 0.45, If(IsMouseOver, 0.85, 1))
        End If
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        _IsPressed = True
    End Sub

    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        _IsPressed = False
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        ' A release with no prior press on this button, for example a drag that started elsewhere,
        ' is ignored.
        If Not _IsPressed Then Return
        _IsPressed = False
        RaiseEvent Click(Me, e)
        ' Marked handled after raising the event, so the release does not bubble further to
        ' parents.
        e.Handled = True
    End Sub

End Class
