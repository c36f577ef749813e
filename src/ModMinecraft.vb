Imports Newtonsoft.Json.Linq

''' <summary>
''' 当前选中的 .minecraft 文件夹与其中的版本（实例）。
''' </summary>
Public Module ModMinecraft

    ''' <summary>当前选中的 .minecraft 文件夹，以路径分隔符结尾。由启动流程设置。</summary>
    Public Property McFolderSelected As String = ""

    ''' <summary>当前选中的实例：versions 下第一个能正常加载的实例，没有则为 Nothing。</summary>
    Public ReadOnly Property McInstanceSelected As McInstance
        Get
            ' Recomputed on every read: each access rescans versions and parses JSON files.
            ' Callers should keep the result rather than read the property repeatedly.
            Dim VersionsDir = IO.Path.Combine(McFolderSelected, "versions")
            If String.IsNullOrEmpty(McFolderSelected) OrElse Not IO.Directory.Exists(VersionsDir) Then Return Nothing
            ' Folders are tried in case-insensitive name order, and the first one that loads wins.
            ' For example, "1.20" is tried before "Forge".
            For Each Folder In IO.Directory.GetDirectories(VersionsDir).OrderBy(Function(d) d, StringComparer.OrdinalIgnoreCase)
                Dim Instance As New McInstance(IO.Path.GetFileName(Folder))
                Instance.Load()
                If Instance.State <> McInstanceState.Error Then Return Instance
            Next
            Return Nothing
        End Get
    End Property

    Public Enum McInstanceState
        Unloaded
        Loaded
        [Error]
    End Enum

    ''' <summary>
    ''' versions\&lt;Name&gt; 下的一个实例。
    ''' </summary>
    Public Class McInstance
        Public Property Name As String
        ''' <summary>
        ''' Stays Unloaded until Load runs. Load always sets Loaded or Error.
        ''' </summary>
        Public Property State As McInstanceState = McInstanceState.Unloaded
        ''' <summary>加载失败的原因。</summary>
        Public Property Info As String = ""

        Public Sub New(Name As String)
            Me.Name = Name
        End Sub

        ''' <summary>实例文件夹，以路径分隔符结尾。</summary>
        Public ReadOnly Property PathIndie As String
            Get
                ' Built from the current McFolderSelected on every read. Changing the selected
                ' folder therefore changes this path for instances that already exist.
                Return IO.Path.Combine(McFolderSelected, "versions", Name) & IO.Path.DirectorySeparatorChar
            End Get
        End Property

        ''' <summary>读取 versions\&lt;Name&gt;\&lt;Name&gt;.json，设置 State 与 Info。</summary>
        Public Sub Load()
            Try
                Dim JsonPath = IO.Path.Combine(PathIndie, Name & ".json")
                If Not IO.File.Exists(JsonPath) Then
                    State = McInstanceState.Error
                    Info = "找不到版本 JSON 文件：" & JsonPath
                    Return
                End If
                ' Parsed only to check that the file is valid JSON. The parsed object is
                ' discarded.
                JObject.Parse(IO.File.ReadAllText(JsonPath))
                State = McInstanceState.Loaded
                ' Clears any failure reason left by an earlier Load.
                Info = ""
            Catch ex As Exception
                ' Any read or parse error becomes the Error state, with the message kept in Info
                ' instead of being thrown.
                State = McInstanceState.Error
                Info = "版本 JSON 无法读取：" & ex.Message
            End Try
        End Sub
    End Class

End Module
