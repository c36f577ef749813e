''' <summary>
''' Two integer-backed permission modes: Ask (0) and AllowAll (1).
''' </summary>
Public Enum PCLXPermissionMode As Integer
    Ask = 0
    AllowAll = 1
End Enum
