Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' 页面内的提示条：Blue 为信息，Yellow 为警告或错误。
''' </summary>
Public Class MyHint
    Inherits Border

    Public Enum Themes
        Blue
        Yellow
    End Enum

    Private ReadOnly LabText As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    ''' <summary>
    ''' Blue by default. The constructor applies it through RefreshTheme.
    ''' </summary>
    Private _Theme As Themes = Themes.Blue

    Public Sub New()
        CornerRadius = New CornerRadius(3)
        BorderThickness = New Thickness(1)
        Padding = New Thickness(10, 7, 10, 7)
        Child = LabText
        RefreshTheme()
    End Sub

    Public Property Text As String
        Get
            Return LabText.Text
        End Get
        Set(value As String)
            LabText.Text = value
        End Set
    End Property

    Public Property Theme As Themes
        Get
            Return _Theme
        End Get
        Set(value As Themes)
            _Theme = value
            RefreshTheme()
        End Set
    End Property

    Private Sub RefreshTheme()
        ' Each theme uses one main colour for the border, the text and the tinted fill.
        Dim Main = If(_Theme = Themes.Yellow, Color.FromRgb(&HD9, &H8A, &H0), Color.FromRgb(&H34, &H6D, &HD4))
        ' Same colour with alpha &H26, which is 38 of 255 or about 15%, giving a faint fill behind
        ' the text.
        Background = New SolidColorBrush(Color.FromArgb(&H26, Main.R, Main.G, Main.B))
        BorderBrush = New SolidColorBrush(Main)
        LabText.Foreground = New SolidColorBrush(Main)
    End Sub

End Class
