''' <summary>
''' Declares two events, Check and Changed, each passing a sender and RoutedEventArgs.
''' </summary>
Public Interface IMyRadio
    Event Check(sender As Object, e As RoutedEventArgs)
    Event Changed(sender As Object, e As RoutedEventArgs)
End Interface
