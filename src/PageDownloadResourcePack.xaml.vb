''' <summary>
''' Holds no code of its own; the empty class body declares no fields, methods or handlers and
''' shares no state.
''' </summary>
Public Class PageDownloadResourcePack

End Class
