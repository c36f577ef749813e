''' <summary>
''' 与界面无关的基础信息。
''' </summary>
Public Module ModBase

    ''' <summary>正在运行的程序文件的完整路径。</summary>
    Public ReadOnly Property PathExe As String
        Get
            ' Read from the current process's main module on every access, with no caching.
            Return Process.GetCurrentProcess().MainModule.FileName
        End Get
    End Property

End Module
