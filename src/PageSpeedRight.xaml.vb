Public Class PageSpeedRight
    Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    ''' <summary>
    ''' Loaded can fire more than once, so each load scrolls PanBack back to its start.
    ''' </summary>
    Private Sub PageSpeedRight_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Init()
    End Sub

    Private Sub Init()
        PanBack.ScrollToHome()
    End Sub
End Class
