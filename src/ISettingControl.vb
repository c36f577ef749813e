''' <summary>
''' Pairs pushing a new setting value in as a string with reading the current value back.
''' </summary>
Public Interface ISettingControl
    Sub RefreshSetting(NewValue As String)
    Function GetCurrentSetting() As String
End Interface
