''' <summary>
''' 主窗口右侧页面的基类：一个只放一个子元素的面板。
''' </summary>
Public Class MyPageRight
    Inherits Controls.Grid
End Class
