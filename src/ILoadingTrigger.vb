''' <summary>
''' Exposes a settable loading state, an IsLoader flag, and events that report state and progress
''' changes with both new and old values.
''' </summary>
Public Interface ILoadingTrigger
    ReadOnly Property IsLoader As Boolean
    Property LoadingState As MyLoading.MyLoadingState
    Event LoadingStateChanged(NewState As MyLoading.MyLoadingState, OldState As MyLoading.MyLoadingState)
    Event ProgressChanged(NewProgress As Double, OldProgress As Double)
End Interface
