''' <summary>下拉框。</summary>
Public Class MyComboBox
    Inherits Controls.ComboBox
End Class

''' <summary>下拉框的一项。</summary>
Public Class MyComboBoxItem
    Inherits Controls.ComboBoxItem
End Class
