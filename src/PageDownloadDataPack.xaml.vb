''' <summary>
''' Declares an empty class with no fields, methods or event handlers, so it keeps no state and
''' needs no call order.
''' </summary>
Public Class PageDownloadDataPack

End Class
