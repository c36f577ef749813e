''' <summary>
''' 加载状态的载体（ILoadingTrigger 使用其状态枚举）。
''' </summary>
Public Class MyLoading
    Public Enum MyLoadingState
        Unloaded
        Run
        [Stop]
        [Error]
    End Enum
End Class
