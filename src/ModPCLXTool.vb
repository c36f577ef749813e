Imports System.Collections.Concurrent
Imports Newtonsoft.Json.Linq

''' <summary>
'''   PCL-X AI 工具中心：注册、校验与执行 AI 工具调用
''' </summary>
Public Module ModPCLXTool

#Region "工具注册表"

    ''' <summary>
    ''' Tool registry keyed by name with a case-insensitive comparer, so "File_Read" and "file_read"
    ''' find the same entry. Register assigns by indexer, so registering a second definition under
    ''' an existing name replaces the first rather than throwing. Every public query calls
    ''' EnsureRegistered before reading it, so callers never see it before the built-in tools are
    ''' added.
    ''' </summary>
    Private ReadOnly _Registry As New ConcurrentDictionary(Of String, PCLXToolDefinition)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _InitLock As New Object()
    ''' <summary>
    ''' Set only after RegisterBuiltins has returned. If registration throws, the flag stays False
    ''' and the next EnsureRegistered call runs RegisterBuiltins again, overwriting any entries the
    ''' failed attempt already stored.
    ''' </summary>
    Private _Inited As Boolean = False

    ''' <summary>
    '''   注册所有内置工具（懒加载，只执行一次）
    ''' </summary>
    Public Sub EnsureRegistered()
        ' Double-checked locking. The unlocked check skips the lock once initialisation is done.
        ' The second check inside the lock stops a thread that was waiting on the lock from
        ' registering everything a second time after another thread finished.
        If _Inited Then Exit Sub
        SyncLock _InitLock
            If _Inited Then Exit Sub
            RegisterBuiltins()
            ' The flag is raised only after all built-ins are stored, so a caller that passes the
            ' unlocked check finds a filled registry.
            _Inited = True
        End SyncLock
    End Sub

#End Region

#Region "公开查询"

    ''' <summary>
    '''   按名称获取工具定义，不存在则返回 Nothing
    ''' </summary>
    Public Function GetTool(Name As String) As PCLXToolDefinition
        EnsureRegistered()
        ' Nothing, empty or whitespace-only names return Nothing without a lookup. Other names are
        ' trimmed first, so " file_read " still matches the "file_read" entry.
        If String.IsNullOrWhiteSpace(Name) Then Return Nothing
        Dim Result As PCLXToolDefinition = Nothing
        If _Registry.TryGetValue(Name.Trim, Result) Then Return Result
        Return Nothing
    End Function

    ''' <summary>
    '''   获取所有已注册的工具定义
    ''' </summary>
    Public Function GetAllTools() As List(Of PCLXToolDefinition)
        EnsureRegistered()
        ' Sorted by Name so the order does not depend on the dictionary's internal order;
        ' GetToolSchemas and GetToolSummaryText use the same ordering, so the list, the schemas
        ' and the summary text line up.
        Return _Registry.Values.OrderBy(Function(t) t.Name).ToList()
    End Function

    ''' <summary>
    '''   生成所有工具的 OpenAI 格式 Schema 数组
    ''' </summary>
    Public Function GetToolSchemas() As JArray
        EnsureRegistered()
        Dim Arr As New JArray()
        For Each t In _Registry.Values.OrderBy(Function(x) x.Name)
            ' The JSON for each tool comes from the definition's ToSchema; this loop only collects
            ' those objects into one array in name order.
            Arr.Add(t.ToSchema())
        Next
        Return Arr
    End Function

    ''' <summary>
    '''   生成工具清单的文本摘要（用于注入系统消息）
    ''' </summary>
    Public Function GetToolSummaryText() As String
        EnsureRegistered()
        Dim Sb As New Text.StringBuilder()
        For Each t In _Registry.Values.OrderBy(Function(x) x.Name)
            ' One line per tool in the form "- name：description". TrimEnd removes the final
            ' newline so the text can be placed inside a system message without a trailing blank
            ' line.
            Sb.AppendLine($"- {t.Name}：{t.Description}")
        Next
        Return Sb.ToString().TrimEnd()
    End Function

#End Region

#Region "工具执行入口"

    ''' <summary>
    '''   执行指定工具（入口）。Name 为工具名，ArgumentsJson 为 JSON 格式的参数字符串
    ''' </summary>
    Public Function ExecuteTool(Name As String, ArgumentsJson As String) As String
        ' Every outcome is returned as text: unknown tool, unparsable arguments and exceptions
        ' from the tool all become messages starting with "错误：". This entry point does not call
        ' GetDanger, so any risk check has to happen in a separate call before execution.
        EnsureRegistered()
        Dim Def = GetTool(Name)
        ' If(Name, "（空）") only replaces Nothing; an empty or whitespace name was already rejected
        ' by GetTool and is printed as it is.
        If Def Is Nothing Then Return $"错误：未知工具 {If(Name, "（空）")}"

        Dim Args As JObject
        Try
            ' Blank argument text becomes an empty object, so tools without required parameters
            ' can be called with no arguments. Text that is valid JSON but not an object, such as
            ' "[1]", makes JObject.Parse throw and ends in the catch below.
            Args = If(String.IsNullOrWhiteSpace(ArgumentsJson), New JObject(), JObject.Parse(ArgumentsJson))
        Catch ex As Exception
            Return $"错误：工具参数不是合法 JSON（{ex.Message}）"
        End Try

        Try
            Dim Result = Def.Execute.Invoke(Args)
            ' A tool returning Nothing still yields readable text, so the caller always receives a
            ' non-null string.
            If Result Is Nothing Then Return "（工具没有返回内容）"
            Return Result
        Catch ex As Exception
            ' The logging call has its own Try so a failure while logging cannot replace the
            ' tool's error. The exception is not rethrown; its message goes back to the caller as
            ' text.
            Try : MeloongCore.Logger.Warn(ex, $"PCL-X AI 工具 {Name} 执行失败", MeloongCore.LogBehavior.ToastIfDebug) : Catch : End Try
            Return $"错误：{ex.Message}"
        End Try
    End Function

    ''' <summary>
    '''   解析 JSON 参数字符串为 JObject；失败时返回空 JObject
    ''' </summary>
    Public Function ParseArguments(ArgumentsJson As String) As JObject
        ' Unlike ExecuteTool, invalid or non-object JSON here silently becomes an empty object.
        ' GetDanger then finds no "path" or "command" and falls back to the risk registered on the
        ' tool definition.
        Try
            If String.IsNullOrWhiteSpace(ArgumentsJson) Then Return New JObject()
            Return JObject.Parse(ArgumentsJson)
        Catch
            Return New JObject()
        End Try
    End Function

#End Region

#Region "路径安全"

    ''' <summary>
    '''   检测给定路径是否在禁止范围内（返回禁止原因，空串表示安全）
    ''' </summary>
    Public Function GetForbiddenReason(FullPath As String) As String
        If String.IsNullOrWhiteSpace(FullPath) Then Return ""
        Dim Lower = FullPath.Replace("/", "\").ToLowerInvariant()
        ' Testing both "contains \.ssh\" and "ends with \.ssh" catches the directory itself and
        ' anything under it. A name such as "\.sshconfig" matches neither test.
        If Lower.Contains("\.ssh\") OrElse Lower.EndsWith("\.ssh") Then Return ".ssh 密钥目录"
        If Lower.Contains("api key.txt") OrElse Lower.Contains("apikey.txt") OrElse Lower.Contains("api_key.txt") OrElse Lower.Contains("apikeys.txt") Then Return "API Key 文件"
        If Lower.Contains("\.gnupg\") OrElse Lower.EndsWith("\.gnupg") Then Return "GnuPG 密钥目录"
        If Lower.Contains("\google\chrome\user data") Then Return "Chrome 浏览器数据目录"
        If Lower.Contains("\microsoft\edge\user data") Then Return "Edge 浏览器数据目录"
        If Lower.Contains("\mozilla\firefox\profiles") Then Return "Firefox 浏览器数据目录"
        If Lower.Contains("\bravesoftware\") Then Return "Brave 浏览器数据目录"
        If Lower.Contains("\opera software\") Then Return "Opera 浏览器数据目录"
        If Lower.Contains("\login data") Then Return "浏览器保存的密码文件"
        ' These key file names are matched anywhere in the text, so any path whose text merely
        ' contains them, such as "id_rsa.pub" or a folder named "old_id_rsa", is refused as well.
        If Lower.Contains("id_rsa") OrElse Lower.Contains("id_ed25519") OrElse Lower.Contains("id_ecdsa") Then Return "SSH 私钥文件"
        If Lower.EndsWith("\cookies") OrElse Lower.Contains("\cookies\") OrElse Lower.EndsWith("\cookies.sqlite") Then Return "浏览器 Cookies 文件"
        ' Only the last segment is tested here, so a "Local State" file is caught, while paths
        ' inside a folder of that name are judged by the earlier checks.
        If Lower.EndsWith("\local state") OrElse Lower.EndsWith("\local state.") Then Return "浏览器数据文件"
        Return ""
    End Function

    ''' <summary>
    '''   获取工具调用的风险分类：
    '''   1. 禁止操作
    '''   2. 高风险操作
    '''   3. 普通操作
    ''' </summary>
    Public Function GetDanger(Name As String, ArgumentsJson As String) As PCLXToolDanger
        ' Three outcomes: forbidden (returns at once), high risk, or normal. The starting values
        ' come from the definition's HighRisk and DangerHint, and the later checks only raise the
        ' level; none of them lowers it. An unknown tool name is reported as forbidden.
        EnsureRegistered()
        Dim Danger = New PCLXToolDanger()
        Dim Def = GetTool(Name)
        If Def Is Nothing Then
            Danger.IsForbidden = True
            Danger.ForbiddenReason = "未知工具"
            Return Danger
        End If
        Danger.IsHighRisk = Def.HighRisk
        Danger.Summary = Def.DangerHint

        ' Only the argument named "path" is examined for every tool. Tools whose target comes from
        ' other arguments, or from a default location when path is empty, keep the risk they were
        ' registered with.
        Dim Args = ParseArguments(ArgumentsJson)
        Dim Path As String = ArgStr(Args, "path")
        If Path <> "" Then
            ' ResolvePathSafe returns the raw text instead of throwing when the path cannot be
            ' resolved, for example because of illegal characters. The forbidden-path check then
            ' runs on that raw text, and GetDanger itself does not throw.
            Dim Full = ResolvePathSafe(Path)
            Dim ForbiddenReason = GetForbiddenReason(Full)
            If ForbiddenReason <> "" Then
                Danger.IsForbidden = True
                Danger.ForbiddenReason = ForbiddenReason
                Return Danger
            End If
            '写入/删除/截图保存如果在工作目录之外，升级为高风险
            If Name = "file_write" OrElse Name = "file_delete" OrElse Name = "screenshot" Then
                If Not IsUnderRoot(Full) Then
                    Danger.IsHighRisk = True
                    Danger.Summary = "修改工作目录之外的文件"
                End If
            End If
        End If

        If Name = "shell_exec" Then
            ' The command is normalised like a path (slashes to backslashes, lowercase) and then
            ' scanned for sensitive fragments. It is not parsed, so a fragment anywhere counts.
            ' Example: "type %USERPROFILE%/.ssh/id_rsa" becomes "...\.ssh\id_rsa", which contains
            ' "\.ssh" and is forbidden.
            Dim Cmd = ArgStr(Args, "command").Replace("/", "\").ToLowerInvariant()
            If Cmd.Contains("\.ssh") OrElse Cmd.Contains("api key.txt") OrElse Cmd.Contains("apikey.txt") OrElse Cmd.Contains("\user data") OrElse Cmd.Contains("id_rsa") OrElse Cmd.Contains("id_ed25519") OrElse Cmd.Contains("\cookies") OrElse Cmd.Contains("login data") Then
                Danger.IsForbidden = True
                Danger.ForbiddenReason = "命令涉及 SSH 密钥 / API Key / 浏览器数据等敏感路径"
                Return Danger
            End If
        End If

        Return Danger
    End Function

#End Region

#Region "路径解析"

    ''' <summary>
    '''   工具文件操作的根目录（默认取当前选中的 .minecraft 目录，找不到则回退到默认 .minecraft 目录或程序目录）
    ''' </summary>
    Public ReadOnly Property ToolRoot As String
        Get
            ' Recomputed on every read, trying in order: the selected Minecraft folder if it
            ' exists, the default .minecraft under ApplicationData, then the program's base
            ' directory. An exception in either lookup moves on to the next option. Changing the
            ' selected folder therefore changes the root for all later calls.
            Try
                Dim McPath = ModMinecraft.McFolderSelected
                If Not String.IsNullOrEmpty(McPath) AndAlso IO.Directory.Exists(McPath) Then Return McPath
            Catch : End Try
            Try
                Dim DefaultMc = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".minecraft")
                If IO.Directory.Exists(DefaultMc) Then Return DefaultMc
            Catch : End Try
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    ''' <summary>
    '''   把用户给的路径解析为完整路径（相对路径相对于 ToolRoot）
    ''' </summary>
    Public Function ResolvePath(Raw As String) As String
        ' Surrounding spaces and double quotes are stripped, so "\"C:\a b\"" becomes C:\a b. Empty
        ' text or "." means ToolRoot, and "~" alone means the user profile. "~\x" is not expanded
        ' and is treated as relative. "$" is replaced by ToolRoot with no separator added, so
        ' "$\mods" gives ToolRoot followed by "\mods", and the result of "$mods" depends on
        ' whether ToolRoot ends with a separator.
        Dim TrimmedPath = If(Raw, "").Trim().Trim(""""c)
        If TrimmedPath = "" OrElse TrimmedPath = "." Then TrimmedPath = ToolRoot
        If TrimmedPath = "~" Then TrimmedPath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        If TrimmedPath.StartsWith("$") Then TrimmedPath = ToolRoot & TrimmedPath.Substring(1)
        ' GetFullPath also collapses ".." segments, so a relative path like "..\..\x" can resolve
        ' outside ToolRoot. IsUnderRoot in GetDanger is what detects that case for some tools.
        If IO.Path.IsPathRooted(TrimmedPath) Then Return IO.Path.GetFullPath(TrimmedPath)
        Return IO.Path.GetFullPath(IO.Path.Combine(ToolRoot, TrimmedPath))
    End Function

    Private Function ResolvePathSafe(Raw As String) As String
        ' Any exception from ResolvePath, including a failure while reading ToolRoot, yields the
        ' unresolved text. Nothing becomes "".
        Try : Return ResolvePath(Raw) : Catch : Return If(Raw, "") : End Try
    End Function

    ''' <summary>
    ''' Both sides are normalised with GetFullPath, and the root is given a trailing backslash, so a
    ''' root "C:\mc" does not count "C:\mc2\f.txt" as inside it. The root directory itself ("C:\mc"
    ''' against "C:\mc\") counts as outside. Any exception also counts as outside.
    ''' </summary>
    Private Function IsUnderRoot(FullPath As String) As Boolean
        Try
            Dim Root = IO.Path.GetFullPath(ToolRoot)
            Dim Target = IO.Path.GetFullPath(FullPath)
            If Not Root.EndsWith("\") Then Root = Root & "\"
            Return Target.StartsWith(Root, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "内置工具注册"

    ''' <summary>
    ''' Each tool gets MakeSchema(required names, property objects). Optional parameters appear only
    ''' in the properties, for example max_chars on file_read. HighRisk and DangerHint are set only
    ''' on tools that change files or state, run commands or download. The single Tool variable is
    ''' reused, and each Register call stores the current reference before the variable is pointed
    ''' at a new definition.
    ''' </summary>
    Private Sub RegisterBuiltins()
        Dim Tool As New PCLXToolDefinition With {
            .Name = "file_read",
            .Description = "读取文本文件内容。path 可以是相对路径（相对当前 Minecraft 文件夹）。",
            .Parameters = MakeSchema({
                "path"
            }, New JObject(
                New JProperty("path", MakeProp("string", "要读取的文件路径")),
                 New JProperty("max_chars", MakeProp("integer", "最多读取的字符数，默认 200000"))
            )),
            .Execute = AddressOf DoFileRead
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "file_write",
            .Description = "写入文本文件（覆盖）。会自动创建父目录。",
            .Parameters = MakeSchema({
                "path", "content"
            }, New JObject(
                 New JProperty("path", MakeProp("string", "要写入的文件路径")),
                 New JProperty("content", MakeProp("string", "写入的文本内容"))
            )),
            .HighRisk = True,
            .DangerHint = "写入文件",
            .Execute = AddressOf DoFileWrite
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "file_list",
            .Description = "列出目录下的文件与子目录。",
            .Parameters = MakeSchema({}, New JObject(
                 New JProperty("path", MakeProp("string", "目录路径，默认当前 Minecraft 文件夹"))
            )),
            .Execute = AddressOf DoFileList
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "file_delete",
            .Description = "删除单个文件（或空目录）。不支持递归删除目录。",
            .Parameters = MakeSchema({"path"}, New JObject(
                 New JProperty("path", MakeProp("string", "要删除的文件路径"))
            )),
            .HighRisk = True,
            .DangerHint = "删除文件",
            .Execute = AddressOf DoFileDelete
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "shell_exec",
            .Description = "在系统命令行（cmd.exe）执行命令并返回输出。仅在用户明确要求或确有必要时使用。",
            .Parameters = MakeSchema({"command"}, New JObject(
                New JProperty("command", MakeProp("string", "要执行的命令")),
                New JProperty("timeout_seconds", MakeProp("integer", "超时秒数，默认 30，最大 120"))
            )),
            .HighRisk = True,
            .DangerHint = "执行系统命令",
            .Execute = AddressOf DoShellExec
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "download_url",
            .Description = "从网络下载文件到指定路径（URL 必须是 http/https）。",
            .Parameters = MakeSchema({"url"}, New JObject(
                     New JProperty("url", MakeProp("string", "下载地址")),
                     New JProperty("path", MakeProp("string", "保存路径（文件或目录），默认为 AI 下载目录"))
            )),
            .HighRisk = True,
            .DangerHint = "从网络下载文件",
            .Execute = AddressOf DoDownloadUrl
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "web_search",
            .Description = "联网搜索（优先走后端代理，失败时直连 DuckDuckGo）。",
            .Parameters = MakeSchema({"query"}, New JObject(
                 New JProperty("query", MakeProp("string", "搜索关键词"))
            )),
            .Execute = AddressOf DoWebSearch
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "web_fetch",
            .Description = "抓取网页正文（会去掉 HTML 标签）。",
            .Parameters = MakeSchema({"url"}, New JObject(
                 New JProperty("url", MakeProp("string", "网页地址"))
            )),
            .Execute = AddressOf DoWebFetch
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "mc_log_read",
            .Description = "读取 Minecraft 最新日志（logs/latest.log）。",
            .Parameters = MakeSchema({}, New JObject(
                 New JProperty("instance", MakeProp("string", "版本名，默认当前选中的版本（可留空）")),
                 New JProperty("lines", MakeProp("integer", "读取最后多少行，默认 300"))
            )),
            .Execute = AddressOf DoMcLogRead
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "crash_report_scan",
            .Description = "扫描 Minecraft 崩溃报告（crash-reports/*.txt）并返回最近几份的内容摘要。",
            .Parameters = MakeSchema({}, New JObject(
                  New JProperty("instance", MakeProp("string", "版本名，默认当前选中的版本（可留空）"))
            )),
            .Execute = AddressOf DoCrashReportScan
        }
        Register(Tool)

        ' Registered without HighRisk. GetDanger raises it only when an explicit path resolves
        ' outside ToolRoot, so the default AI screenshot folder stays at the normal level.
        Tool = New PCLXToolDefinition With {
            .Name = "screenshot",
            .Description = "截取当前屏幕并保存为 PNG。",
            .Parameters = MakeSchema({}, New JObject(
                 New JProperty("path", MakeProp("string", "保存路径，默认保存到 PCL-X AI 截图目录"))
            )),
            .Execute = AddressOf DoScreenshot
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "launch_game",
            .Description = "启动 Minecraft（调用 PCL 现有启动模块）。",
            .Parameters = MakeSchema({}, New JObject(
                 New JProperty("instance", MakeProp("string", "要启动的版本名，默认当前选中的版本（可留空）"))
            )),
            .HighRisk = True,
            .DangerHint = "启动 Minecraft",
            .Execute = AddressOf DoLaunchGame
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "install_version",
            .Description = "安装原版 Minecraft 版本（调用 PCL 下载模块，仅支持原版；安装会显示在 PCL 下载进度中）。",
            .Parameters = MakeSchema({"version"}, New JObject(
                            New JProperty("version", MakeProp("string", "Minecraft 版本号，例如 1.20.1"))
            )),
            .HighRisk = True,
            .DangerHint = "安装 Minecraft 版本",
            .Execute = AddressOf DoInstallVersion
        }
        Register(Tool)

        Tool = New PCLXToolDefinition With {
            .Name = "install_mod",
            .Description = "把指定的 jar 下载并安装到当前版本的 mods 文件夹（需要直接下载地址）。",
            .Parameters = MakeSchema({"url"}, New JObject(
                 New JProperty("url", MakeProp("string", "mod 的 jar 下载地址")),
                New JProperty("instance", MakeProp("string", "目标版本名，默认当前选中版本（可留空）")),
                New JProperty("filename", MakeProp("string", "保存的文件名，默认从 URL 推断"))
            )),
            .HighRisk = True,
            .DangerHint = "安装 mod",
            .Execute = AddressOf DoInstallMod
        }
        Register(Tool)
    End Sub

    ''' <summary>
    ''' Definitions that are Nothing or unnamed are ignored silently. A missing Parameters object is
    ''' replaced by an empty object schema, so every stored definition carries a Parameters object.
    ''' </summary>
    Private Sub Register(Def As PCLXToolDefinition)
        If Def Is Nothing OrElse String.IsNullOrEmpty(Def.Name) Then Exit Sub
        If Def.Parameters Is Nothing Then Def.Parameters = MakeSchema({}, New JObject())
        _Registry(Def.Name) = Def
    End Sub

    ''' <summary>
    ''' Produces {"type":"object","properties":{...},"required":[...]}. An empty Required array
    ''' gives "required": [], which marks every property as optional.
    ''' </summary>
    Private Function MakeSchema(Required As String(), Properties As JObject) As JObject
        Return New JObject(
            New JProperty("type", "object"),
            New JProperty("properties", Properties),
            New JProperty("required", New JArray(Required)))
    End Function

    Private Function MakeProp(TypeName As String, Description As String) As JObject
        Return New JObject(
            New JProperty("type", TypeName),
            New JProperty("description", Description))
    End Function

#End Region

#Region "参数读取辅助"

    ''' <summary>
    ''' A missing key, a JSON null or Args being Nothing all give "". Other tokens are converted
    ''' with ToString and trimmed, so the number 5 becomes "5" and an object becomes its JSON text.
    ''' Any exception also gives "", so callers only need to test for "".
    ''' </summary>
    Private Function ArgStr(Args As JObject, Key As String) As String
        Try
            If Args Is Nothing Then Return ""
            Dim Token = Args(Key)
            If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return ""
            Return Token.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Integer.TryParse on the token text is tried first, so both 300 and "300" work. CInt then
    ''' uses the JToken conversion for tokens whose text does not parse, such as floating-point
    ''' numbers. Text like "abc", or a value too large for Integer, throws and returns DefaultValue.
    ''' </summary>
    Private Function ArgInt(Args As JObject, Key As String, DefaultValue As Integer) As Integer
        Try
            If Args Is Nothing Then Return DefaultValue
            Dim Token = Args(Key)
            If Token Is Nothing OrElse Token.Type = JTokenType.Null Then Return DefaultValue
            Dim Result As Integer
            If Integer.TryParse(Token.ToString(), Result) Then Return Result
            Return CInt(Token)
        Catch
            Return DefaultValue
        End Try
    End Function

#End Region

#Region "工具：文件"

    ''' <summary>
    ''' The checks run in a fixed order: protected path, existence (a directory gets its own
    ''' message), size above 5 MB (5 × 1024 × 1024 = 5,242,880 bytes), zero bytes within the first 4
    ''' KB, and only then decoding. The bytes are always decoded as UTF-8.
    ''' </summary>
    Private Function DoFileRead(Args As JObject) As String
        Dim Raw As String = ArgStr(Args, "path")
        If Raw = "" Then Return "错误：缺少 path 参数"
        Dim Path = ResolvePath(Raw)

        Dim ForbiddenReason = GetForbiddenReason(Path)
        If ForbiddenReason <> "" Then Return $"错误：该路径受保护（{ForbiddenReason}），已拒绝访问。"
        If Not IO.File.Exists(Path) Then
            If IO.Directory.Exists(Path) Then Return $"错误：{Path} 是目录，请用 file_list 查看目录内容。"
            Return "错误：文件不存在：" & Path
        End If

        Dim Info As New IO.FileInfo(Path)
        If Info.Length > 5 * 1024 * 1024 Then Return "错误：文件过大（超过 5MB），请改用 shell_exec 分批查看。"

        Dim Bytes = IO.File.ReadAllBytes(Path)
        If IsBinary(Bytes) Then Return "错误：这是二进制文件，无法按文本读取：" & Path

        Dim MaxChars = ArgInt(Args, "max_chars", 200000)
        If MaxChars <= 0 Then MaxChars = 200000
        Dim Text = System.Text.Encoding.UTF8.GetString(Bytes)
        If Text.Length > MaxChars Then
            ' The note reports the length before truncation. Example: with the default of 200,000,
            ' a 250,000-character file returns its first 200,000 characters followed by a note
            ' giving 250000.
            Text = Text.Substring(0, MaxChars) & vbCrLf & $"……（已截断，共 {Text.Length} 字符）"
        End If
        Return "文件：" & Path & vbCrLf & Text
    End Function

    Private Function DoFileWrite(Args As JObject) As String
        Dim Raw As String = ArgStr(Args, "path")
        If Raw = "" Then Return "错误：缺少 path 参数"
        Dim Path = ResolvePath(Raw)

        Dim ForbiddenReason = GetForbiddenReason(Path)
        If ForbiddenReason <> "" Then Return $"错误：该路径受保护（{ForbiddenReason}），已拒绝写入。"
        Dim Content As String = ArgStr(Args, "content")
        ' The limit counts characters, not bytes: 2 × 1024 × 1024 = 2,097,152 characters. The file
        ' is then overwritten as UTF-8 without a byte order mark.
        If Content.Length > 2 * 1024 * 1024 Then Return "错误：内容过大（超过 2MB），请拆分写入。"

        ' Missing parent folders are created first, since WriteAllText does not create them.
        ' GetDirectoryName returns Nothing for a drive root, and that case is skipped.
        Dim Parent = IO.Path.GetDirectoryName(Path)
        If Not String.IsNullOrEmpty(Parent) AndAlso Not IO.Directory.Exists(Parent) Then
            IO.Directory.CreateDirectory(Parent)
        End If
        IO.File.WriteAllText(Path, Content, New System.Text.UTF8Encoding(False))
        Return $"已写入 {Path}（{Content.Length} 字符）"
    End Function

    ''' <summary>
    ''' An empty path lists ToolRoot through ResolvePath("."). One counter covers directories and
    ''' then files, with at most 200 entries in total. Example: 150 subdirectories and 100 files
    ''' list all 150 directories, the first 50 files and then the overflow note. Each group is
    ''' sorted by full path.
    ''' </summary>
    Private Function DoFileList(Args As JObject) As String
        Dim Raw As String = ArgStr(Args, "path")
        Dim Path = If(Raw = "", ".", Raw)
        Dim ResolvedPath = ResolvePath(Path)

        Dim ForbiddenReason = GetForbiddenReason(ResolvedPath)
        If ForbiddenReason <> "" Then Return $"错误：该路径受保护（{ForbiddenReason}），已拒绝访问。"
        If IO.File.Exists(ResolvedPath) Then Return "这是一个文件：" & ResolvedPath
        If Not IO.Directory.Exists(ResolvedPath) Then Return "错误：目录不存在：" & ResolvedPath

        Dim Sb As New Text.StringBuilder()
        Sb.AppendLine("目录：" & ResolvedPath)
        Dim Count = 0
        Try
            For Each SubDir In IO.Directory.EnumerateDirectories(ResolvedPath).OrderBy(Function(x) x)
                If Count >= 200 Then Exit For
                Sb.AppendLine("[目录] " & IO.Path.GetFileName(SubDir))
                Count += 1
            Next
            For Each F In IO.Directory.EnumerateFiles(ResolvedPath).OrderBy(Function(x) x)
                If Count >= 200 Then Exit For
                ' Failing to read one file's size (for example access denied) still lists its
                ' name, just without a size.
                Try
                    Dim Info As New IO.FileInfo(F)
                    Sb.AppendLine($"[文件] {IO.Path.GetFileName(F)}  ({FormatSize(Info.Length)})")
                Catch
                    Sb.AppendLine("[文件] " & IO.Path.GetFileName(F))
                End Try
                Count += 1
            Next
        Catch ex As Exception
            Sb.AppendLine("读取目录时出错：" & ex.Message)
        End Try
        If Count = 0 Then Sb.AppendLine("（空目录）")
        If Count >= 200 Then Sb.AppendLine("……（条目过多，仅显示前 200 项）")
        Return Sb.ToString().TrimEnd()
    End Function

    Private Function DoFileDelete(Args As JObject) As String
        Dim Raw = ArgStr(Args, "path")
        If Raw = "" Then Return "错误：缺少 path 参数"
        Dim Path = ResolvePath(Raw)
        Dim ForbiddenReason = GetForbiddenReason(Path)
        If ForbiddenReason <> "" Then Return $"错误：该路径受保护（{ForbiddenReason}），已拒绝删除。"

        ' Directories are checked first, so a directory path never reaches File.Delete. Only empty
        ' directories are removed; Delete with recursive False would throw on a non-empty one
        ' anyway, and the explicit check returns a message instead.
        If IO.Directory.Exists(Path) Then
            If IO.Directory.EnumerateFileSystemEntries(Path).Any Then
                Return "错误：目录非空，出于安全考虑不递归删除：" & Path
            End If
            IO.Directory.Delete(Path, False)
            Return "已删除空目录：" & Path
        End If

        If Not IO.File.Exists(Path) Then Return "错误：文件不存在：" & Path
        IO.File.Delete(Path)
        Return "已删除文件：" & Path
    End Function

    ''' <summary>
    ''' Looks only at the first 4096 bytes and treats any zero byte there as binary. Nothing or an
    ''' empty array counts as text. A zero byte after the first 4 KB is not seen.
    ''' </summary>
    Private Function IsBinary(Bytes As Byte()) As Boolean
        If Bytes Is Nothing Then Return False
        Dim Check = Math.Min(Bytes.Length, 4096)
        For I = 0 To Check - 1
            If Bytes(I) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Sizes below 1024 print as whole bytes ("512 B"). Larger values print with one decimal: 1536
    ''' gives "1.5 KB", 5,242,880 gives "5.0 MB". The decimal separator follows the current culture.
    ''' </summary>
    Private Function FormatSize(Bytes As Long) As String
        If Bytes < 1024 Then Return Bytes & " B"
        If Bytes < 1024 * 1024 Then Return (Bytes / 1024.0).ToString("0.0") & " KB"
        Return (Bytes / 1024.0 / 1024.0).ToString("0.0") & " MB"
    End Function

#End Region

#Region "工具：系统命令"

    ''' <summary>
    ''' The timeout is limited to 1–120 seconds, and non-positive values fall back to 30: 0 gives
    ''' 30, 500 gives 120. The command runs through "cmd.exe /c" in ToolRoot, and both streams are
    ''' decoded with the culture's OEM code page, the one console programs write in.
    ''' </summary>
    Private Function DoShellExec(Args As JObject) As String
        Dim Command = ArgStr(Args, "command")
        If Command = "" Then Return "错误：缺少 command 参数"
        Dim Timeout As Integer = ArgInt(Args, "timeout_seconds", 30)
        If Timeout <= 0 Then Timeout = 30
        If Timeout > 120 Then Timeout = 120

        Dim OemEncoding = System.Text.Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.OEMCodePage)
        Dim Start As New ProcessStartInfo("cmd.exe", "/c " & Command) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .StandardOutputEncoding = OemEncoding,
            .StandardErrorEncoding = OemEncoding,
            .WorkingDirectory = ToolRoot
        }
        Using Proc As Process = Process.Start(Start)
            If Proc Is Nothing Then Return "错误：无法启动命令行进程"
            ' Both streams start reading before the wait, so neither redirected pipe can fill up
            ' and block the child process while WaitForExit runs.
            Dim StdoutTask = Proc.StandardOutput.ReadToEndAsync()
            Dim StderrTask = Proc.StandardError.ReadToEndAsync()
            ' On timeout only the started cmd.exe process is sent Kill, and any failure is
            ' ignored. Output collected so far is dropped, and only the timeout message is
            ' returned.
            If Not Proc.WaitForExit(Timeout * 1000) Then
                Try : Proc.Kill() : Catch : End Try
                Return $"错误：命令执行超时（{Timeout} 秒），已终止。命令：{Command}"
            End If
            Dim StdOut As String = ""
            Dim StdErr As String = ""
            ' The read tasks are collected only after the process has exited. A failed read leaves
            ' that stream's text empty instead of failing the whole call.
            Try : StdOut = StdoutTask.GetAwaiter().GetResult() : Catch : End Try
            Try : StdErr = StderrTask.GetAwaiter().GetResult() : Catch : End Try
            Dim Sb As New Text.StringBuilder()
            Sb.AppendLine("命令：" & Command)
            Sb.AppendLine("退出码：" & Proc.ExitCode)
            If StdOut.Trim() <> "" Then Sb.AppendLine("--- 输出 ---").AppendLine(StdOut.Trim())
            If StdErr.Trim() <> "" Then Sb.AppendLine("--- 错误输出 ---").AppendLine(StdErr.Trim())
            Dim Res = Sb.ToString().TrimEnd()
            ' The limit is applied after the header lines are built, so the command and exit code
            ' always appear. Only the tail of the output can be cut.
            If Res.Length > 20000 Then Res = Res.Substring(0, 20000) & vbCrLf & "……（输出已截断）"
            Return Res
        End Using
    End Function

#End Region

#Region "工具：下载与网络"

    ''' <summary>
    ''' One HttpClient is shared by every network tool and created lazily under _HttpLock. Gzip and
    ''' deflate responses are decompressed automatically, and the 100-second timeout is set once,
    ''' when the client is created.
    ''' </summary>
    Private _Http As Net.Http.HttpClient = Nothing
    Private ReadOnly _HttpLock As New Object()

    Friend Function GetHttpClient() As Net.Http.HttpClient
        SyncLock _HttpLock
            If _Http Is Nothing Then
                Dim Handler As New Net.Http.HttpClientHandler() With {
                    .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate
                }
                _Http = New Net.Http.HttpClient(Handler)
                _Http.Timeout = TimeSpan.FromSeconds(100)
                Try
                    ' A version string that cannot be parsed as a User-Agent product leaves the
                    ' client without a custom User-Agent instead of failing creation.
                    _Http.DefaultRequestHeaders.UserAgent.ParseAdd("PCL-X/" & ModPCLX.ClientVersion)
                Catch : End Try
            End If
            Return _Http
        End SyncLock
    End Function

    ''' <summary>
    ''' The destination is chosen in this order. With no path, the file goes to the AI data
    ''' "downloads" folder under a name taken from the URL. A path that is an existing directory or
    ''' ends with a slash gets the URL's file name inside it. Any other path is the file itself.
    ''' Example: url ".../files/a.zip" with path "mods/" gives ToolRoot\mods\a.zip. HTTP exceptions
    ''' are not caught here and reach ExecuteTool.
    ''' </summary>
    Private Function DoDownloadUrl(Args As JObject) As String
        Dim Url = ArgStr(Args, "url")
        If Url = "" Then Return "错误：缺少 url 参数"
        If Not (Url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
            Return "错误：只支持 http/https 下载地址。"
        End If

        Dim RawPath As String = ArgStr(Args, "path")
        Dim Dest As String
        If RawPath = "" Then
            Dim DefaultName = GetFileNameFromUrl(Url)
            Dim DownloadDir = IO.Path.Combine(GetAiDataDir(), "downloads")
            IO.Directory.CreateDirectory(DownloadDir)
            Dest = IO.Path.Combine(DownloadDir, DefaultName)
        Else
            Dest = ResolvePath(RawPath)
            If IO.Directory.Exists(Dest) OrElse RawPath.EndsWith("\") OrElse RawPath.EndsWith("/") Then
                IO.Directory.CreateDirectory(Dest)
                Dest = IO.Path.Combine(Dest, GetFileNameFromUrl(Url))
            End If
        End If
        Dim ForbiddenReason = GetForbiddenReason(Dest)
        If ForbiddenReason <> "" Then Return $"错误：目标路径受保护（{ForbiddenReason}），已拒绝下载。"

        Dim ParentDir = IO.Path.GetDirectoryName(Dest)
        If Not String.IsNullOrEmpty(ParentDir) AndAlso Not IO.Directory.Exists(ParentDir) Then
            IO.Directory.CreateDirectory(ParentDir)
        End If
        ' The body is first written to a sibling ".pclxdownload" file. An interrupted transfer
        ' therefore leaves that temporary file behind, never a partial file at Dest.
        Dim TempFile As String = Dest & ".pclxdownload"
        Using Resp = GetHttpClient().GetAsync(Url, Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
            If Not Resp.IsSuccessStatusCode Then
                Return $"错误：下载失败，HTTP {CInt(Resp.StatusCode)}（{Url}）"
            End If
            Using Stream = Resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                Using Fs As New IO.FileStream(TempFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                    Stream.CopyTo(Fs)
                End Using
            End Using
        End Using
        ' File.Move does not overwrite, so an existing file at Dest is deleted just before the
        ' temporary file takes its name.
        If IO.File.Exists(Dest) Then IO.File.Delete(Dest)
        IO.File.Move(TempFile, Dest)
        Dim FinalSize As Long = 0
        Try : FinalSize = New IO.FileInfo(Dest).Length : Catch : End Try
        Return "已下载：" & Dest & "（" & FormatSize(FinalSize) & "）"
    End Function

    Private Function GetFileNameFromUrl(url As String) As String
        Try
            Dim ParsedUri = New Uri(url)
            Dim Name = IO.Path.GetFileName(ParsedUri.AbsolutePath)
            If String.IsNullOrWhiteSpace(Name) Then Name = "download.bin"
            For Each C In IO.Path.GetInvalidFileNameChars()
                Name = Name.Replace(C, "_"c)
            Next
            If Name.Length > 120 Then Name = Name.Substring(0, 120)
            Return Name
        Catch
            Return "download.bin"
        End Try
    End Function

    ''' <summary>
    ''' A non-success status throws, with the code in the message. MaxChars is applied after the
    ''' whole body has been read into memory, so it limits the returned text, not the amount
    ''' downloaded.
    ''' </summary>
    Friend Function HttpGetText(url As String, MaxChars As Integer) As String
        Using Resp = GetHttpClient().GetAsync(url).GetAwaiter().GetResult()
            If Not Resp.IsSuccessStatusCode Then Throw New Exception($"HTTP {CInt(Resp.StatusCode)}")
            Dim Text = Resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If Text.Length > MaxChars Then Text = Text.Substring(0, MaxChars)
            Return Text
        End Using
    End Function

    ''' <summary>
    ''' The order matters. Script and style blocks go first so their code is not left behind as
    ''' text. Line-break tags and closing block tags become CRLF before all other tags become
    ''' spaces. Entities are decoded only after tag removal, so a decoded "&amp;lt;" is never
    ''' stripped as a tag. Example: "&lt;p&gt;a&amp;amp;b&lt;/p&gt;&lt;p&gt;c&lt;/p&gt;" gives
    ''' "a&amp;b", a CRLF, then " c".
    ''' </summary>
    Public Function HtmlToText(Html As String) As String
        If String.IsNullOrEmpty(Html) Then Return ""
        Dim T = System.Text.RegularExpressions.Regex.Replace(Html, "<script[\s\S]*?</script>", " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        T = System.Text.RegularExpressions.Regex.Replace(T, "<style[\s\S]*?</style>", " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        T = System.Text.RegularExpressions.Regex.Replace(T, "<br\s*/?>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        T = System.Text.RegularExpressions.Regex.Replace(T, "</(p|div|li|h[1-6]|tr)>", vbCrLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        T = System.Text.RegularExpressions.Regex.Replace(T, "<[^>]+>", " ")
        T = System.Net.WebUtility.HtmlDecode(T)
        T = System.Text.RegularExpressions.Regex.Replace(T, "[ \t]+", " ")
        T = System.Text.RegularExpressions.Regex.Replace(T, "(\r?\n){3,}", vbCrLf & vbCrLf)
        Return T.Trim()
    End Function

    ''' <summary>
    ''' The backend proxy is tried first. It may answer with an object carrying "text" (or "content"
    ''' as a fallback) or with a bare string. Any exception or empty text falls through to a direct
    ''' fetch of up to 600,000 characters of HTML, converted to plain text. Both paths cap the
    ''' result at 12,000 characters, and the prefix shows which path produced it.
    ''' </summary>
    Private Function DoWebFetch(Args As JObject) As String
        Dim Url = ArgStr(Args, "url")
        If Url = "" Then Return "错误：缺少 url 参数"
        If Not (Url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then Return "错误：只支持 http/https 地址。"

        Try
            Dim Resp = ModPCLX.PclxApi("/api/ai/web_fetch", "POST",
                New JObject(New JProperty("url", Url)), True, True)
            Dim Text As String = ""
            If Resp IsNot Nothing AndAlso Resp.Type = JTokenType.Object Then
                Text = Resp.Value(Of String)("text")
                If String.IsNullOrEmpty(Text) Then Text = Resp.Value(Of String)("content")
            ElseIf Resp IsNot Nothing AndAlso Resp.Type = JTokenType.String Then
                Text = Resp.ToString()
            End If
            If Not String.IsNullOrEmpty(Text) Then
                If Text.Length > 12000 Then Text = Text.Substring(0, 12000) & vbCrLf & "……（内容已截断）"
                Return "网页：" & Url & vbCrLf & Text
            End If
        Catch : End Try

        Try
            Dim Html = HttpGetText(Url, 600000)
            Dim Text = HtmlToText(Html)
            If Text.Length > 12000 Then Text = Text.Substring(0, 12000) & vbCrLf & "……（内容已截断）"
            Return "网页（直连）：" & Url & vbCrLf & Text
        Catch ex As Exception
            Return "错误：抓取网页失败：" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' FormatSearchResults returning "" counts as a backend failure, just as an exception does, and
    ''' switches to scraping a search page. PCLX_SEARCH_URL, when set, replaces the default page,
    ''' and the escaped query is appended to it directly. The override must therefore end where the
    ''' query text belongs.
    ''' </summary>
    Private Function DoWebSearch(Args As JObject) As String
        Dim Query = ArgStr(Args, "query")
        If Query = "" Then Return "错误：缺少 query 参数"

        Try
            Dim Data = ModPCLX.PclxApi("/api/ai/web_search", "POST",
                New JObject(New JProperty("q", Query)), True, True)
            Dim Res = FormatSearchResults(Data)
            If Res <> "" Then Return "（后端搜索）" & vbCrLf & Res
        Catch : End Try

        Try
            Dim Html = HttpGetText(If(Environment.GetEnvironmentVariable("PCLX_SEARCH_URL"), "https://html.duckduckgo.com/html/?q=") & System.Uri.EscapeDataString(Query), 500000)
            Dim Sb As New Text.StringBuilder()
            ' Titles with links and snippets are matched separately and paired by position: the
            ' Nth snippet is shown under the Nth link. When there are fewer snippets, the later
            ' results have none. At most six results are kept.
            Dim LinkMatches = System.Text.RegularExpressions.Regex.Matches(Html, "<a[^>]*class=""result__a""[^>]*href=""([^""]+)""[^>]*>([\s\S]*?)</a>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim SnipMatches = System.Text.RegularExpressions.Regex.Matches(Html, "class=""result__snippet""[^>]*>([\s\S]*?)</a>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim Count = 0
            For Each M As System.Text.RegularExpressions.Match In LinkMatches
                If Count >= 6 Then Exit For
                Dim Href As String = System.Net.WebUtility.HtmlDecode(M.Groups(1).Value)
                If Href.Contains("uddg=") Then
                    Dim Start = Href.IndexOf("uddg=", StringComparison.OrdinalIgnoreCase)
                    Href = Href.Substring(Start + 5)
                    Dim Amp = Href.IndexOf("&"c)
                    If Amp > 0 Then Href = Href.Substring(0, Amp)
                    Href = Uri.UnescapeDataString(Href)
                End If
                Dim Title As String = System.Text.RegularExpressions.Regex.Replace(System.Net.WebUtility.HtmlDecode(M.Groups(2).Value), "<[^>]+>", "").Trim()
                Dim Snippet As String = ""
                If Count < SnipMatches.Count Then
                    Snippet = System.Text.RegularExpressions.Regex.Replace(System.Net.WebUtility.HtmlDecode(SnipMatches(Count).Groups(1).Value), "<[^>]+>", "").Trim()
                End If
                Sb.AppendLine($"{Count + 1}. {Title}")
                Sb.AppendLine("   " & Href)
                If Snippet <> "" Then Sb.AppendLine("   " & Snippet)
                Count += 1
            Next
            If Sb.Length > 0 Then Return "（直连搜索）" & vbCrLf & Sb.ToString().TrimEnd()
            Return "错误：搜索没有返回结果，可能是网络受限。"
        Catch ex As Exception
            Return "错误：联网搜索失败（后端未提供接口且直连不可用）：" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Accepted shapes are a bare array, an object with a "results" array, or an object with a
    ''' "content" string, which is returned as it is. Anything else returns "", which makes
    ''' DoWebSearch fall back to scraping. Up to six items are shown. Object items print title, then
    ''' "url" or "link", then "snippet" or "content"; other items print their JSON text.
    ''' </summary>
    Private Function FormatSearchResults(Data As JToken) As String
        If Data Is Nothing Then Return ""
        Dim Arr As JArray = Nothing
        If Data.Type = JTokenType.Array Then
            Arr = CType(Data, JArray)
        ElseIf Data.Type = JTokenType.Object Then
            Dim R = Data("results")
            If R IsNot Nothing AndAlso R.Type = JTokenType.Array Then Arr = CType(R, JArray)
            If Arr Is Nothing Then
                Dim Content = Data.Value(Of String)("content")
                If Not String.IsNullOrEmpty(Content) Then Return Content
            End If
        End If
        If Arr Is Nothing Then Return ""
        Dim Sb As New Text.StringBuilder()
        Dim Idx = 0
        For Each Item In Arr
            If Idx >= 6 Then Exit For
            If Item.Type = JTokenType.Object Then
                Sb.AppendLine($"{Idx + 1}. {Item.Value(Of String)("title")}")
                Dim U = Item.Value(Of String)("url")
                If String.IsNullOrEmpty(U) Then U = Item.Value(Of String)("link")
                If Not String.IsNullOrEmpty(U) Then Sb.AppendLine("   " & U)
                Dim S = Item.Value(Of String)("snippet")
                If String.IsNullOrEmpty(S) Then S = Item.Value(Of String)("content")
                If Not String.IsNullOrEmpty(S) Then Sb.AppendLine("   " & S)
            Else
                Sb.AppendLine($"{Idx + 1}. {Item.ToString()}")
            End If
            Idx += 1
        Next
        Return Sb.ToString().TrimEnd()
    End Function

#End Region

#Region "工具：Minecraft"

    ''' <summary>
    ''' With a name, the instance is loaded and its PathIndie returned unless its state is Error.
    ''' Without a name, the selected instance's PathIndie is used. If that gives nothing or throws,
    ''' a named instance falls back to McFolderSelected\versions\&lt;name&gt;\ whether or not it
    ''' exists. With no name and no selected instance, ToolRoot is returned.
    ''' </summary>
    Public Function GetInstanceFolder(InstanceName As String) As String
        Try
            If Not String.IsNullOrWhiteSpace(InstanceName) Then
                Dim Inst As New ModMinecraft.McInstance(InstanceName)
                Inst.Load()
                If Inst.State <> ModMinecraft.McInstanceState.[Error] Then Return Inst.PathIndie
            ElseIf ModMinecraft.McInstanceSelected IsNot Nothing Then
                Return ModMinecraft.McInstanceSelected.PathIndie
            End If
        Catch : End Try
        Try
            If Not String.IsNullOrWhiteSpace(InstanceName) Then
                Return IO.Path.Combine(ModMinecraft.McFolderSelected, "versions", InstanceName) & "\"
            End If
        Catch : End Try
        Return ToolRoot
    End Function

    ''' <summary>
    ''' The line count is limited to 1–3000, and non-positive values fall back to 300. The
    ''' instance's logs\latest.log is tried before ToolRoot's, and the first one that exists is
    ''' used. Its tail is cut to the last 40,000 characters, so the newest lines survive truncation.
    ''' </summary>
    Private Function DoMcLogRead(Args As JObject) As String
        Dim InstanceName = ArgStr(Args, "instance")
        Dim Lines As Integer = ArgInt(Args, "lines", 300)
        If Lines <= 0 Then Lines = 300
        If Lines > 3000 Then Lines = 3000

        Dim InstancePath = GetInstanceFolder(InstanceName)
        Dim Candidates As New List(Of String)
        Try : Candidates.Add(IO.Path.Combine(InstancePath, "logs", "latest.log")) : Catch : End Try
        Try : Candidates.Add(IO.Path.Combine(ToolRoot, "logs", "latest.log")) : Catch : End Try
        For Each C In Candidates
            Try
                If IO.File.Exists(C) Then
                    Dim AllLines = ReadAllLinesShared(C)
                    Dim Tail = AllLines.Skip(Math.Max(0, AllLines.Length - Lines)).ToArray()
                    Dim Text = String.Join(vbCrLf, Tail)
                    If Text.Length > 40000 Then Text = Text.Substring(Text.Length - 40000)
                    Return "日志文件：" & C & vbCrLf & Text
                End If
            Catch ex As Exception
                Return "错误：读取日志失败：" & ex.Message
            End Try
        Next
        ' Fallback when no latest.log exists: the most recently written *.log in the instance's
        ' logs folder. This branch returns the selected tail lines without the 40,000-character
        ' cut used above.
        Try
            Dim LogsDir = IO.Path.Combine(InstancePath, "logs")
            If IO.Directory.Exists(LogsDir) Then
                Dim LogFiles = IO.Directory.GetFiles(LogsDir, "*.log")
                Dim Latest = LogFiles.OrderByDescending(Function(f) IO.File.GetLastWriteTimeUtc(f)).FirstOrDefault()
                If Latest IsNot Nothing Then
                    Dim AllLines = ReadAllLinesShared(Latest)
                    Dim Tail = AllLines.Skip(Math.Max(0, AllLines.Length - Lines)).ToArray()
                    Return "日志文件：" & Latest & vbCrLf & String.Join(vbCrLf, Tail)
                End If
            End If
        Catch : End Try
        Return "错误：没有找到 Minecraft 日志（logs/latest.log）。可能还没有启动过游戏。"
    End Function

    ''' <summary>
    '''   按行读取文本文件；正在运行的游戏仍以写入方式打开日志时也能读取
    ''' </summary>
    Private Function ReadAllLinesShared(Path As String) As String()
        ' The ReadWrite share mode lets the file open while another process, such as a running
        ' game, still holds it for writing. The reader uses its default UTF-8 decoding with
        ' byte-order-mark detection.
        Dim Lines As New List(Of String)
        Using Reader As New IO.StreamReader(New IO.FileStream(Path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Dim Line = Reader.ReadLine()
            While Line IsNot Nothing
                Lines.Add(Line)
                Line = Reader.ReadLine()
            End While
        End Using
        Return Lines.ToArray()
    End Function

    ''' <summary>
    ''' Falls back to ToolRoot\crash-reports when the instance has no such folder. Up to five .txt
    ''' reports are included, newest first by last write time, each cut to 12,000 characters. A file
    ''' that cannot be read adds an inline error line and does not stop the scan.
    ''' </summary>
    Public Function ScanCrashReports(Optional InstanceName As String = "") As String
        Dim CrashDir = IO.Path.Combine(GetInstanceFolder(InstanceName), "crash-reports")
        If Not IO.Directory.Exists(CrashDir) Then
            Try : CrashDir = IO.Path.Combine(ToolRoot, "crash-reports") : Catch : End Try
        End If
        If Not IO.Directory.Exists(CrashDir) Then Return "错误：没有找到 crash-reports 目录。位置：" & CrashDir
        Dim CrashFiles = IO.Directory.GetFiles(CrashDir, "*.txt").OrderByDescending(Function(f) IO.File.GetLastWriteTimeUtc(f)).Take(5).ToList()
        If CrashFiles.Count = 0 Then Return "错误：crash-reports 目录里没有 .txt 崩溃报告：" & CrashDir
        Dim Sb As New Text.StringBuilder()
        Sb.AppendLine("崩溃报告目录：" & CrashDir)
        For Each C In CrashFiles
            Try
                Dim Content = IO.File.ReadAllText(C)
                If Content.Length > 12000 Then
                    Content = Content.Substring(0, 12000) & vbCrLf & "……（已截断）"
                End If
                Sb.AppendLine()
                Sb.AppendLine("===== " & IO.Path.GetFileName(C) & "（" & IO.File.GetLastWriteTime(C).ToString("yyyy-MM-dd HH:mm") _
                    & "）=====")
                Sb.AppendLine(Content.Trim())
            Catch ex As Exception
                Sb.AppendLine("读取失败：" & ex.Message)
            End Try
        Next
        Return Sb.ToString().TrimEnd()
    End Function

    Private Function DoCrashReportScan(Args As JObject) As String
        Return ScanCrashReports(ArgStr(Args, "instance"))
    End Function

    ''' <summary>
    ''' The destination rules match DoDownloadUrl, except that only a trailing "\" marks a directory
    ''' here. The default name uses local time to the second, so two screenshots taken in the same
    ''' second to the same folder share a name and the later one overwrites the earlier.
    ''' </summary>
    Private Function DoScreenshot(Args As JObject) As String
        Dim Raw = ArgStr(Args, "path")
        Dim Path As String
        If Raw = "" Then
            Dim ShotDir = IO.Path.Combine(GetAiDataDir(), "screenshots")
            IO.Directory.CreateDirectory(ShotDir)
            Path = IO.Path.Combine(ShotDir, "shot-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".png")
        Else
            Path = ResolvePath(Raw)
            If IO.Directory.Exists(Path) OrElse Raw.EndsWith("\") Then
                IO.Directory.CreateDirectory(Path)
                Path = IO.Path.Combine(Path, "shot-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".png")
            End If
        End If
        Dim Dir = IO.Path.GetDirectoryName(Path)
        If Not String.IsNullOrEmpty(Dir) AndAlso Not IO.Directory.Exists(Dir) Then IO.Directory.CreateDirectory(Dir)

        ' Only the primary screen is captured. Its bounds start at the origin, so copying from
        ' Point.Empty with its size covers exactly that screen.
        Dim Bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        Using Bmp As New Drawing.Bitmap(Bounds.Width, Bounds.Height)
            Using G = Drawing.Graphics.FromImage(Bmp)
                G.CopyFromScreen(Drawing.Point.Empty, Drawing.Point.Empty, Bounds.Size)
            End Using
            Bmp.Save(Path, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim Size As Long = 0
        Try : Size = New IO.FileInfo(Path).Length : Catch : End Try
        Return "截图已保存：" & Path & "（" & FormatSize(Size) & "）"
    End Function

#End Region

#Region "工具：启动与安装"

    ''' <summary>
    ''' The work runs through RunInUiWait. The lambda reports back only through the captured Started
    ''' and ErrMsg, which are read after RunInUiWait returns. Three outcomes: launch started, an
    ''' error message from a bad instance or an exception, or McLaunchStart returning False without
    ''' an exception.
    ''' </summary>
    Private Function DoLaunchGame(Args As JObject) As String
        Dim InstanceName = ArgStr(Args, "instance")
        Dim Started As Boolean = False
        Dim ErrMsg As String = ""
        RunInUiWait(Sub()
                        Try
                            Dim Options As New ModLaunch.McLaunchOptions()
                            If Not String.IsNullOrWhiteSpace(InstanceName) Then
                                Dim Inst As New ModMinecraft.McInstance(InstanceName)
                                Inst.Load()
                                If Inst.State = ModMinecraft.McInstanceState.[Error] Then
                                    ErrMsg = $"无法启动 {InstanceName}：{Inst.Info}"
                                    Exit Sub
                                End If
                                Options.Instance = Inst
                            End If
                            Started = ModLaunch.McLaunchStart(Options)
                        Catch ex As Exception
                            ErrMsg = ex.Message
                        End Try
                    End Sub)
        If Started Then Return "已开始启动 Minecraft，请等待 PCL 完成启动流程。"
        If ErrMsg <> "" Then Return "错误：启动失败：" & ErrMsg
        Return "错误：启动未开始（可能已有游戏正在启动，或当前没有选中的版本）。"
    End Function

    ''' <summary>
    ''' The version manifest (overridable with PCLX_VERSION_MANIFEST, up to 4,000,000 characters) is
    ''' searched for an entry whose "id" equals the argument exactly. That entry's "url" becomes
    ''' MinecraftJson for the install request. Network or parse failures and unknown ids each return
    ''' their own message before anything is installed.
    ''' </summary>
    Private Function DoInstallVersion(Args As JObject) As String
        Dim VersionName = ArgStr(Args, "version")
        If VersionName = "" Then Return "错误：缺少 version 参数（例如 1.20.1）"

        Dim JsonUrl = ""
        Try
            Dim Manifest = JObject.Parse(HttpGetText(If(Environment.GetEnvironmentVariable("PCLX_VERSION_MANIFEST"), "https://launchermeta.mojang.com/mc/game/version_manifest_v2.json"), 4000000))
            Dim Versions = Manifest("versions")
            If Versions IsNot Nothing Then
                For Each Item In Versions
                    If Item.Value(Of String)("id") = VersionName Then
                        JsonUrl = Item.Value(Of String)("url")
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            Return "错误：获取 Minecraft 版本清单失败（可能网络受限）：" & ex.Message
        End Try
        If JsonUrl = "" Then Return $"错误：Minecraft 版本清单中找不到版本 {VersionName}。"

        Dim Started As Boolean = False
        Dim ErrMsg As String = ""
        RunInUiWait(Sub()
                        Try
                            Dim Dest = IO.Path.Combine(ModMinecraft.McFolderSelected, "versions", VersionName) & "\"
                            ' The component set holds only the game version with an empty loader
                            ' dictionary, matching the vanilla-only description. The new instance
                            ' is named after the version and placed at
                            ' McFolderSelected\versions\<version>\.
                            Dim Components As New PCLCS.McComponents(VersionName, New Dictionary(Of PCLCS.ModLoaders, String), Nothing, Nothing, Nothing)
                            Dim InstallRequest As New ModDownloadLib.McInstallRequest()
                            InstallRequest.NewInstanceName = VersionName
                            InstallRequest.InstanceFolder = Dest
                            InstallRequest.Components = Components
                            InstallRequest.MinecraftJson = JsonUrl
                            Started = ModDownloadLib.McInstallStart(InstallRequest)
                        Catch ex As Exception
                            ErrMsg = ex.Message
                        End Try
                    End Sub)
        If Started Then Return $"已开始安装原版 Minecraft {VersionName}，进度可以在 PCL 的下载任务中查看（右下角）。安装完成后可用 launch_game 启动。"
        If ErrMsg <> "" Then Return "错误：启动安装失败：" & ErrMsg
        Return "错误：安装未能开始，请确认 PCL 主界面已加载完成。"
    End Function

    Private Function DoInstallMod(Args As JObject) As String
        Dim Url = ArgStr(Args, "url")
        If Url = "" Then Return "错误：缺少 url 参数（需要 jar 的直接下载地址）"
        If Not (Url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse Url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
            Return "错误：需要直接的 jar 下载地址（http/https）。可以先用 web_search 找到 Modrinth/CurseForge 的文件链接。"
        End If

        Dim InstanceName = ArgStr(Args, "instance")
        Dim FileName = ArgStr(Args, "filename")
        If FileName = "" Then FileName = GetFileNameFromUrl(Url)
        ' ".jar" is appended when the name lacks it, so "example" becomes "example.jar" and
        ' "a.zip" becomes "a.zip.jar". Invalid characters are replaced afterwards as well, since a
        ' caller-supplied filename has not been cleaned by GetFileNameFromUrl.
        If Not FileName.EndsWith(".jar", StringComparison.OrdinalIgnoreCase) Then FileName = FileName & ".jar"
        For Each C In IO.Path.GetInvalidFileNameChars()
            FileName = FileName.Replace(C, "_"c)
        Next

        ' The mods folder lives under GetInstanceFolder's result, so an unknown instance name can
        ' resolve to a versions\<name> folder that is created here.
        Dim ModsDir = IO.Path.Combine(GetInstanceFolder(InstanceName), "mods")
        IO.Directory.CreateDirectory(ModsDir)
        Dim Dest = IO.Path.Combine(ModsDir, FileName)
        Dim TempFile As String = Dest & ".pclxdownload"

        Try
            Using Resp = GetHttpClient().GetAsync(Url, Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                If Not Resp.IsSuccessStatusCode Then Return $"错误：下载 mod 失败，HTTP {CInt(Resp.StatusCode)}"
                Using Stream = Resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                    Using Fs As New IO.FileStream(TempFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
                        Stream.CopyTo(Fs)
                    End Using
                End Using
            End Using
            ' New Byte(3) declares an upper bound of 3, giving a four-byte buffer.
            Dim Header = New Byte(3) {}
            Using Fs As New IO.FileStream(TempFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                ' A file shorter than four bytes, or whose first two bytes differ from the zip
                ' signature the code expects, is discarded. Fs.Close releases the handle before
                ' the delete; the Using block disposing it again afterwards has no further effect.
                If Fs.Read(Header, 0, 4) < 4 OrElse Header(0) <> &H50 OrElse Header(1) <> &H4B Then
                    Fs.Close()
                    Try : IO.File.Delete(TempFile) : Catch : End Try
                    Return "错误：下载到的内容不是有效的 jar/zip 文件，已丢弃。"
                End If
            End Using
            ' As in DoDownloadUrl, the old file is removed before Move so a new download replaces
            ' an existing jar with the same name.
            If IO.File.Exists(Dest) Then IO.File.Delete(Dest)
            IO.File.Move(TempFile, Dest)
            Return "已安装 mod：" & Dest & "（重新启动游戏后生效）"
        Catch ex As Exception
            Return "错误：安装 mod 失败：" & ex.Message
        End Try
    End Function

#End Region

#Region "AI 数据目录"

    ''' <summary>
    ''' Resolves to ApplicationData\PCL-X\ai and creates it on every call. CreateDirectory does
    ''' nothing if the folder already exists, so callers can use the path immediately.
    ''' </summary>
    Private Function GetAiDataDir() As String
        Dim Path = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PCL-X", "ai")
        IO.Directory.CreateDirectory(Path)
        Return Path
    End Function

#End Region

End Module
