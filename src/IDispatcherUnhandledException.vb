''' <summary>
''' Declares one handler whose signature matches WPF's dispatcher unhandled-exception event.
''' </summary>
Public Interface IDispatcherUnhandledException
    Sub DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
End Interface
