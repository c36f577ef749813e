Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' 卡片：第一行是标题，第二行放若干重叠的子元素。CanSwap 时点击标题可折叠内容。
''' </summary>
Public Class MyCard
    Inherits Grid

    ''' <summary>
    ''' Hidden until a non-empty Title is set. The Auto header row then takes no height on untitled
    ''' cards.
    ''' </summary>
    Private ReadOnly LabTitle As New TextBlock With {.FontSize = 14, .FontWeight = FontWeights.Bold, .Margin = New Thickness(15, 12, 15, 0), .Visibility = Visibility.Collapsed}
    Private _IsSwapped As Boolean = False

    Public Sub New()
        ' Row 0 sizes to the title. Row 1 takes the remaining space and holds every other child.
        RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        SetResourceReference(BackgroundProperty, "ColorBrushWhite")
        LabTitle.SetResourceReference(TextBlock.ForegroundProperty, "ColorBrush1")
        Children.Add(LabTitle)
        ' Only clicking the title text toggles collapsing. Clicks elsewhere on the card do
        ' nothing.
        AddHandler LabTitle.MouseLeftButtonUp, AddressOf LabTitle_MouseLeftButtonUp
    End Sub

    Public Property Title As String
        Get
            Return LabTitle.Text
        End Get
        Set(value As String)
            LabTitle.Text = value
            LabTitle.Visibility = If(String.IsNullOrEmpty(value), Visibility.Collapsed, Visibility.Visible)
        End Set
    End Property

    ''' <summary>是否允许点击标题折叠卡片内容。</summary>
    Public Property CanSwap As Boolean = True

    Protected Overrides Sub OnVisualChildrenChanged(visualAdded As DependencyObject, visualRemoved As DependencyObject)
        MyBase.OnVisualChildrenChanged(visualAdded, visualRemoved)
        ' Every child except the title is moved into row 1 as it is added, so children declared in
        ' XAML overlap there.
        If visualAdded IsNot Nothing AndAlso visualAdded IsNot LabTitle Then SetRow(CType(visualAdded, UIElement), 1)
    End Sub

    Private Sub LabTitle_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Not CanSwap Then Return
        _IsSwapped = Not _IsSwapped
        ' Collapsing sets row 1 to zero height instead of hiding the children, and toggling again
        ' restores the star height. With CanSwap False, the current state stays as it is.
        RowDefinitions(1).Height = If(_IsSwapped, New GridLength(0), New GridLength(1, GridUnitType.Star))
    End Sub

End Class
