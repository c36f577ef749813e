''' <summary>
''' Declares an empty class: no members, no state, no logic and no required order of calls.
''' </summary>
Public Class PageDownloadPack

End Class
