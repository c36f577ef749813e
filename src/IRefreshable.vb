''' <summary>
''' Declares one parameterless Refresh method with no return value.
''' </summary>
Public Interface IRefreshable
    Sub Refresh()
End Interface
