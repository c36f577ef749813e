' Update work runs in stages: CheckAtStartup fetches the latest release record, compares versions
' with IsNewer, and picks an asset with GetPreferredAsset. It downloads through the asset's
' mirrors before its primary URL, then keeps the file only if its SHA-256 matches the record. A
' verified file is recorded in PendingUpdatePath and PendingUpdateVersion, the shared state that
' ApplyPendingUpdate later reads to launch a script that swaps the exe once the launcher has
' exited. CheckByButton runs the same check on a worker task. Exceptions are caught and logged or
' hinted rather than rethrown.
Imports MeloongCore

''' <summary>
''' Checks the release feed, downloads and verifies a newer launcher, and replaces the running exe
''' after exit. CheckAtStartup and CheckByButton both compare against ModPCLX.ClientVersion.
''' </summary>
Public Module ModPCLXUpdate

    ''' <summary>
    ''' Empty means no verified update is waiting; ApplyPendingUpdate acts only when this names an
    ''' existing file.
    ''' </summary>
    Public Property PendingUpdatePath As String = ""
    Public Property PendingUpdateVersion As String = ""

    ''' <summary>
    ''' One HttpClient reused for every download attempt rather than one per source.
    ''' </summary>
    Private ReadOnly _Client As New System.Net.Http.HttpClient()

    ''' <summary>
    ''' Blocks its thread with a fixed 4-second sleep, the feed request and synchronous downloads,
    ''' so call it from a background thread; the final hint is posted back through RunInUi.
    ''' </summary>
    Public Sub CheckAtStartup()
        Try
            Threading.Thread.Sleep(4000)
            Dim Latest = ModPCLX.GetLatestLauncher()
            ' A missing record or missing version ends the check silently, with nothing logged.
            If Latest Is Nothing Then Return
            Dim LatestVersion As String = Latest.Value(Of String)("version")
            If String.IsNullOrEmpty(LatestVersion) Then Return

            If Not IsNewer(LatestVersion, ModPCLX.ClientVersion) Then
                Logger.Info($"PCL-X 当前已是最新版本（{ModPCLX.ClientVersion}）", LogBehavior.None)
                Return
            End If
            Logger.Info($"发现 PCL-X 新版本 {LatestVersion}，当前 {ModPCLX.ClientVersion}", LogBehavior.None)

            Dim Asset = GetPreferredAsset(Latest)
            If Asset Is Nothing Then Return
            Dim DownloadUrl As String = Asset.Value(Of String)("url")
            If String.IsNullOrEmpty(DownloadUrl) Then Return
            Dim ExpectedHash As String = Asset.Value(Of String)("sha256") 'SHA256
            ' An asset without a sha256 value is never downloaded; the update is skipped with only
            ' a warning.
            If String.IsNullOrEmpty(ExpectedHash) Then
                Logger.Warn($"PCL-X 更新包 {LatestVersion} 缺少 SHA256 校验值，已跳过更新", LogBehavior.ToastIfDebug)
                Return
            End If

            ' Every character outside letters, digits, dot, underscore and hyphen becomes '_' so
            ' the version is usable in a file name, e.g. 'v1.2/3 beta' gives 'v1.2_3_beta' and the
            ' temp file PCL-X-update-v1.2_3_beta.exe.
            Dim SafeVersion = System.Text.RegularExpressions.Regex.Replace(LatestVersion, "[^0-9A-Za-z._-]", "_")
            Dim DownloadPath = IO.Path.Combine(IO.Path.GetTempPath(), $"PCL-X-update-{SafeVersion}.exe")
            Dim Downloaded = DownloadWithMirrors(DownloadUrl, Asset, DownloadPath)
            If Not Downloaded Then Return

            Dim ActualHash = GetSha256(DownloadPath)
            ' Case is ignored and the expected value is trimmed, because GetSha256 always returns
            ' lowercase hex.
            If Not ActualHash.Equals(ExpectedHash.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Logger.Warn($"PCL-X 更新包校验失败：期望 {ExpectedHash}，实际 {ActualHash}", LogBehavior.ToastIfDebug)
                ' The rejected file is removed; a failed delete is swallowed so the method still
                ' returns normally.
                Try : IO.File.Delete(DownloadPath) : Catch : End Try
                Return
            End If

            ' These two fields are set only here, after the hash check passes.
            PendingUpdatePath = DownloadPath
            PendingUpdateVersion = LatestVersion
            RunInUi(Sub() Hint($"PCL-X 新版本 {LatestVersion} 已下载完成，退出启动器后自动更新。", HintType.Blue, True), False)
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X 检查更新失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    Private Function IsNewer(latest As String, current As String) As Boolean
        Try
            Dim LatestV As Version = Nothing
            Dim CurrentV As Version = Nothing
            If Version.TryParse(Normalize(latest), LatestV) AndAlso
               Version.TryParse(Normalize(current), CurrentV) Then
                Return LatestV > CurrentV
            End If
            Return String.CompareOrdinal(latest, current) > 0
        Catch
            Return False
        End Try
    End Function

    Private Function Normalize(v As String) As String
        v = v.Trim().TrimStart("v"c, "V"c)
        Dim Parts = v.Split("."c)
        While Parts.Length < 4
            v &= ".0"
            Parts = v.Split("."c)
        End While
        Return v
    End Function

    ''' <summary>
    ''' Returns the first asset whose platform is exactly 'win-x64', otherwise the first asset;
    ''' Nothing only when 'assets' is missing, not an array, or empty.
    ''' </summary>
    Private Function GetPreferredAsset(latest As Newtonsoft.Json.Linq.JToken) As Newtonsoft.Json.Linq.JToken
        Dim Assets = latest("assets")
        If Assets Is Nothing OrElse Assets.Type <> Newtonsoft.Json.Linq.JTokenType.Array OrElse
           Assets.Count = 0 Then Return Nothing
        For Each Asset In Assets
            If Asset.Value(Of String)("platform") = "win-x64" Then Return Asset
        Next
        Return Assets(0)
    End Function

    ''' <summary>
    ''' Tries each non-empty mirror in listed order and the primary url last; the first source that
    ''' returns a success status and copies completely wins. Each attempt recreates savePath, so a
    ''' partial file from a failed source is truncated.
    ''' </summary>
    Private Function DownloadWithMirrors(url As String, asset As Newtonsoft.Json.Linq.JToken, savePath As String) As Boolean
        Dim Sources As New List(Of String)
        Dim Mirrors = asset("mirrors")
        If Mirrors IsNot Nothing AndAlso Mirrors.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
            For Each Mirror In Mirrors
                Dim MirrorUrl = Mirror.ToString()
                If Not String.IsNullOrEmpty(MirrorUrl) Then Sources.Add(MirrorUrl)
            Next
        End If
        Sources.Add(url)

        For Each Source In Sources
            Try
                Logger.Info($"PCL-X 下载更新：{Source}", LogBehavior.None)
                ' ResponseHeadersRead streams the body straight to disk instead of buffering it in
                ' memory; the async calls are blocked on synchronously.
                Using Response = _Client.GetAsync(Source, System.Net.Http.HttpCompletionOption.ResponseHeadersRead).GetAwaiter().GetResult()
                    ' A non-success status throws here, and the catch moves on to the next source.
                    Response.EnsureSuccessStatusCode()
                    Using fs = IO.File.Create(savePath)
                        Response.Content.ReadAsStreamAsync().GetAwaiter().GetResult().CopyTo(fs)
                    End Using
                End Using
                Logger.Info($"PCL-X 更新包下载完成：{savePath}", LogBehavior.None)
                Return True
            Catch ex As Exception
                Logger.Warn(ex, $"PCL-X 更新包下载失败：{Source}", LogBehavior.ToastIfDebug)
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns 64 lowercase hex characters, with BitConverter's dashes removed, or an empty string
    ''' on any read or hash error.
    ''' </summary>
    Public Function GetSha256(path As String) As String
        Try
            Using sha = System.Security.Cryptography.SHA256.Create()
                Using Stream = IO.File.OpenRead(path)
                    Dim Hash = sha.ComputeHash(Stream)
                    Return BitConverter.ToString(Hash).Replace("-", "").ToLowerInvariant()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns False when nothing is pending or the file has vanished; otherwise it starts the
    ''' script and returns True at once without waiting for it.
    ''' </summary>
    Public Function ApplyPendingUpdate() As Boolean
        If String.IsNullOrEmpty(PendingUpdatePath) OrElse Not IO.File.Exists(PendingUpdatePath) Then Return False
        Try
            Dim CurrentExePath = PathExe
            Dim ScriptPath = IO.Path.Combine(IO.Path.GetTempPath(), "PCL-X-update.cmd")
            ' After 3 seconds the script polls once a second while tasklist still shows a process
            ' with the exe's file name (find sets errorlevel 0 on a match). It then copies the
            ' update over the exe, relaunches it and deletes itself through %~f0; chcp 65001
            ' switches the console to UTF-8.
            Dim Script = $"@echo off
chcp 65001 >nul
timeout /t 3 /nobreak >nul
:wait
tasklist /fi ""imagename eq {IO.Path.GetFileName(CurrentExePath)}"" | find /i ""{IO.Path.GetFileName(CurrentExePath)}"" >nul
if not errorlevel 1 (timeout /t 1 /nobreak >nul & goto wait)
copy /y ""{PendingUpdatePath}"" ""{CurrentExePath}"" >nul
start """" ""{CurrentExePath}""
del ""%~f0""
"
            IO.File.WriteAllText(ScriptPath, Script, System.Text.Encoding.Default)

            ' UseShellExecute False with CreateNoWindow runs the script without a visible console.
            Dim startInfo As New ProcessStartInfo("cmd.exe", $"/c ""{ScriptPath}""") With {
                .UseShellExecute = False,
                .CreateNoWindow = True
            }

            Process.Start(startInfo)
            Logger.Info($"PCL-X 将在退出后更新到 {PendingUpdateVersion}", LogBehavior.None)
            Return True
        Catch ex As Exception
            Logger.Warn(ex, "PCL-X 应用更新失败", LogBehavior.ToastIfDebug)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 点击按钮时检查更新
    ''' </summary>
    Public Sub CheckByButton()
        ' Runs on a thread-pool task so the button handler returns immediately; every outcome,
        ' failures included, is shown as a hint through RunInUi. For a newer version it calls
        ' CheckAtStartup, which fetches the record again and waits its 4 seconds before
        ' downloading.
        System.Threading.Tasks.Task.Run(
            Sub()
            Try
                Dim Latest = ModPCLX.GetLatestLauncher()
                ' The ?. operator turns a missing record into a null version, which gets the same
                ' 'unavailable' hint as an empty one.
                Dim LatestVersion As String = Latest?.Value(Of String)("version")

                If String.IsNullOrEmpty(LatestVersion) Then
                    RunInUi(Sub() Hint("暂时无法获取更新信息。", HintType.Red, True), False)
                    Return
                End If

                If IsNewer(LatestVersion, ModPCLX.ClientVersion) Then
                    RunInUi(Sub() Hint($"发现新版本 {LatestVersion}，正在后台下载……", HintType.Blue, True), False)
                    CheckAtStartup()
                Else
                    RunInUi(Sub() Hint($"当前已是最新版本（{ModPCLX.ClientVersion}）。", HintType.Blue, True), False)
                End If
            Catch ex As Exception
                RunInUi(Sub() Hint("检查更新失败：" & ex.Message, HintType.Red, True), False)
            End Try
        End Sub)

    End Sub


End Module
