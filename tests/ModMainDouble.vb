''' <summary>
''' Test double of the UI members of ModMain (src/ModMain.vb needs WPF, which Linux lacks).
''' Hints are recorded, a message box answers MsgBoxAnswer, and UI actions run at once.
''' </summary>
Public Module ModMain

    Public Enum HintType
        Blue
        Red
    End Enum

    Public ReadOnly Hints As New Concurrent.ConcurrentQueue(Of String)
    Public MsgBoxAnswer As Integer = 2
    Public MsgBoxCount As Integer = 0

    Public Sub Hint(Text As String, Optional Type As HintType = HintType.Blue, Optional Log As Boolean = True)
        Hints.Enqueue(Text)
    End Sub

    Public Function MyMsgBox(Caption As String, Title As String, Optional Button1 As String = "确定", Optional Button2 As String = "", Optional Button3 As String = "", Optional IsWarn As Boolean = False, Optional HighLight As Boolean = True, Optional ForceWait As Boolean = False, Optional Button1Action As Action = Nothing, Optional Button2Action As Action = Nothing, Optional Button3Action As Action = Nothing) As Integer
        Threading.Interlocked.Increment(MsgBoxCount)
        Return MsgBoxAnswer
    End Function

    Public Sub RunInUi(Action As Action, Optional ForceWait As Boolean = False)
        Action()
    End Sub

    Public Sub RunInUiWait(Action As Action)
        Action()
    End Sub

End Module
