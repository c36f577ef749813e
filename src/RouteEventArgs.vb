''' <summary>
''' IMyRadio 的 Check 与 Changed 事件参数。
''' </summary>
Public Class RouteEventArgs
    Inherits RoutedEventArgs
End Class
