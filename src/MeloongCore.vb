Imports System.IO

Namespace Global.MeloongCore

    ''' <summary>
    ''' 日志记录后的额外行为。
    ''' </summary>
    Public Enum LogBehavior
        ''' <summary>只写日志。</summary>
        None
        ''' <summary>写日志，Debug 版本下再弹出提示。</summary>
        ToastIfDebug
        ''' <summary>写日志，并弹窗告知用户。</summary>
        AlertThenFeedback
    End Enum

    ''' <summary>
    ''' 线程安全的日志：写入 PCL-X 数据目录下的 log.txt 与调试输出，从不抛出异常。
    ''' </summary>
    Public NotInheritable Class Logger

        ''' <summary>
        ''' Serialises file appends across threads. The debug output line is written outside the
        ''' lock.
        ''' </summary>
        Private Shared ReadOnly _Lock As New Object()

        Public Shared Sub Info(Message As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write("INFO", Message, Nothing, Behavior)
        End Sub

        Public Shared Sub Warn(Message As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write("WARN", Message, Nothing, Behavior)
        End Sub

        ''' <param name="SourcePath">调用方源文件路径，由编译器填入。</param>
        Public Shared Sub Warn(Ex As Exception, Message As String, Optional Behavior As LogBehavior = LogBehavior.None, <System.Runtime.CompilerServices.CallerFilePath> Optional SourcePath As String = "")
            Write("WARN", Message, Ex, Behavior)
        End Sub

        Public Shared Sub [Error](Ex As Exception, Message As String, Optional Behavior As LogBehavior = LogBehavior.None)
            Write("ERROR", Message, Ex, Behavior)
        End Sub

        ''' <summary>日志文件：%APPDATA%\PCL-X\log.txt。</summary>
        Public Shared ReadOnly Property LogFile As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PCL-X", "log.txt")
            End Get
        End Property

        Private Shared Sub Write(Level As String, Message As String, Ex As Exception, Behavior As LogBehavior)
            ' Any failure, whether from the file system or the UI calls, is swallowed by the empty
            ' Catch, so logging never throws into its caller.
            Try
                ' The file line carries the full exception ToString. The user-facing text below
                ' carries only Ex.Message after a full-width colon.
                Dim Line = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}] [{Level}] {Message}" & If(Ex Is Nothing, "", ": " & Ex.ToString())
                Debug.WriteLine(Line)
                SyncLock _Lock
                    ' The folder is created on every write, so logging continues even if the
                    ' folder is removed while running.
                    Directory.CreateDirectory(Path.GetDirectoryName(LogFile))
                    File.AppendAllText(LogFile, Line & Environment.NewLine)
                End SyncLock
                Dim Text = Message & If(Ex Is Nothing, "", "：" & Ex.Message)
                ' None shows nothing. ToastIfDebug shows a red hint only in Debug builds, and in
                ' Release that case does nothing.
                Select Case Behavior
                    Case LogBehavior.ToastIfDebug
#If DEBUG Then
                        PCL.RunInUi(Sub() PCL.Hint(Text, PCL.HintType.Red, False), False)
#End If
                    Case LogBehavior.AlertThenFeedback
                        ' RunInUi is not awaited here, so a background caller continues while the
                        ' message box is shown on the UI thread.
                        PCL.RunInUi(Sub() PCL.MyMsgBox(Text & vbCrLf & vbCrLf & "如果问题反复出现，请带上日志文件反馈：" & vbCrLf & LogFile, "出现错误", "确定", "", "", True, True, False, Nothing, Nothing, Nothing), False)
                End Select
            Catch
            End Try
        End Sub

    End Class

End Namespace
