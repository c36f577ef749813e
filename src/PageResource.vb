''' <summary>
''' 下载页面的资源列表。
''' </summary>
Public Class PageResource
    Inherits Controls.UserControl
End Class
