''' <summary>
''' Declares an empty class with no members, so it stores nothing and runs no logic of its own.
''' </summary>
Public Class PageDownloadShader

End Class
