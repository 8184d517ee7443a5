' Prepares the Playwright runtime before first use. EnsureReadyAsync picks a root folder, unpacks
' the bundled zip there when the driver file is absent, and points PLAYWRIGHT_DRIVER_SEARCH_PATH
' at that root. Unless LANLAVO_BROWSER names a browser, it then compares installed browser folders
' with revisions read from browsers.json and runs the bundled CLI to download Chromium if they are
' missing. A flag guarded by a one-permit semaphore makes concurrent callers run this setup once,
' and progress text goes through Report.
Option Strict Off
Imports System.IO
Imports System.IO.Compression

Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Playwright 実行環境の自動ブートストラップ。
''' 初回起動時にバンドルの展開とブラウザ取得を自動で行う。
''' </summary>
Friend Module PlaywrightBootstrap

    Private ReadOnly _baseDir As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>publish 時に内容物 (.playwright/ + playwright.ps1) が格納される同梱 zip。</summary>
    Private ReadOnly _bundleZip As String = Path.Combine(_baseDir, "playwright_bundle.zip")

    ''' <summary>バンドル展開先のローカルフォールバック。Program Files 等への書き込み権限がない環境で使う。</summary>
    Private ReadOnly _localRoot As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LanlaVo")

    ''' <summary>
    ''' Becomes True only after every setup step has succeeded, and is read outside the gate as a
    ''' fast path, so a failed attempt leaves it False and the next call retries.
    ''' </summary>
    Private _ensured As Boolean = False
    Private ReadOnly _gate As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Order matters: an existing driver in the exe folder wins, then one already in LocalAppData,
    ''' then whichever is writable. Example: a fresh install under a read-only folder has no driver
    ''' in either place and fails the write probe, so LocalAppData\LanlaVo is chosen.
    ''' </summary>
    Private Function ResolveRootDir() As String
        ' PowerShell スクリプト直下の .playwright が書き込み可能ならそちらを使う
        If File.Exists(DriverProbePath(_baseDir)) Then Return _baseDir
        ' 既にローカルフォールバックにバンドルがあればそちらを使う
        If File.Exists(DriverProbePath(_localRoot)) Then Return _localRoot
        ' どちらも無ければ、書き込み可能な方を選んで展開させる
        If IsDirWritable(_baseDir) Then Return _baseDir
        Return _localRoot
    End Function

    ''' <summary>環境変数 LANLAVO_BROWSER: 使うブラウザの実行ファイル（Linux では Debian の chromium）。あればブラウザを取得しない。</summary>
    Friend ReadOnly BrowserPath As String = Environment.GetEnvironmentVariable("LANLAVO_BROWSER")

    ''' <summary>
    ''' The presence of this file is the sole test for whether the bundle has already been unpacked
    ''' under a root; on Linux (separator '/') the check is cli.js rather than node.exe.
    ''' </summary>
    Private Function DriverProbePath(root As String) As String
        ' Linux: the package's own .playwright folder beside the exe (no bundle, no node.exe).
        If Path.DirectorySeparatorChar = "/"c Then Return Path.Combine(root, ".playwright", "package", "cli.js")
        ' npm パッケージの node バイナリ (node_modules/playwright/... が実行時解決する正規パス)
        Return Path.Combine(root, ".playwright", "node", "win32_x64", "node.exe")
    End Function

    ''' <summary>
    ''' Creates the folder if needed, then writes and deletes an empty file with a GUID name; any
    ''' exception from these steps counts as not writable.
    ''' </summary>
    Private Function IsDirWritable(dir As String) As Boolean
        Try
            Directory.CreateDirectory(dir)
            Dim probe As String = Path.Combine(dir, ".pw_probe_" & Guid.NewGuid().ToString("N") & ".tmp")
            File.WriteAllText(probe, "")
            File.Delete(probe)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' publish に同梱した zip の内容物 (.playwright/ + playwright.ps1) を <paramref name="root"/> に展開する。
    ''' ユーザー環境や再ビルドに依存せず、zip に含まれるファイルが 1:1 で復元される。
    ''' 既存ファイルは上書きする（旧バージョンの中途半端なファイルを確実に正常化するため）。
    ''' </summary>
    Private Sub ExtractBundle(root As String, progress As Action(Of String))
        ' A missing zip throws before any folder is created.
        If Not File.Exists(_bundleZip) Then
            Throw New FileNotFoundException(
                "Playwright バンドル (playwright_bundle.zip) が見つかりません。" &
                "インストールが正しく完了しているか確認してください。", _bundleZip)
        End If

        Report(progress, "Playwright 実行ファイルを展開しています...")
        Directory.CreateDirectory(root)

        ' The trailing separator keeps the prefix check below from accepting a sibling folder.
        ' Example: root C:\App becomes C:\App\, so an entry "../x" resolves to C:\x and is
        ' skipped, and C:\AppX fails as well.
        Dim normalizedRoot As String = Path.GetFullPath(root)
        If Not normalizedRoot.EndsWith(Path.DirectorySeparatorChar) Then
            normalizedRoot &= Path.DirectorySeparatorChar
        End If

        Using archive As ZipArchive = ZipFile.OpenRead(_bundleZip)
            Dim totalEntries As Integer = archive.Entries.Count
            Dim processed As Integer = 0

            For Each entry As ZipArchiveEntry In archive.Entries
                processed += 1
                ' Backslashes are turned into forward slashes so the trailing "/" folder test
                ' below works for archives written with either separator.
                Dim fullName As String = entry.FullName.Replace("\"c, "/"c)
                Dim destPath As String = Path.GetFullPath(Path.Combine(normalizedRoot, fullName))

                ' 展開先がルート配下かを検証する (パストラバーサル対策)
                If Not destPath.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then Continue For

                ' A folder entry is recognised by a trailing slash or an empty file name.
                If fullName.EndsWith("/") OrElse String.IsNullOrEmpty(entry.Name) Then
                    ' フォルダエントリ
                    Directory.CreateDirectory(destPath)
                Else
                    ' ファイルエントリを展開（既存は上書き）
                    Directory.CreateDirectory(Path.GetDirectoryName(destPath))
                    ' A locked or read-only file is skipped so the remaining entries still
                    ' extract; the driver check after the loop is what catches a critical file
                    ' that was left missing.
                    Try
                        entry.ExtractToFile(destPath, overwrite:=True)
                    Catch ioEx As IOException
                        ' ファイルロック（実行中の PS1 プロセス等）で上書き失敗した場合はスキップ
                    Catch uaEx As UnauthorizedAccessException
                        ' ファイル属性（読み取り専用等）で失敗した場合はスキップ
                    End Try

                    ' The counter includes folder entries, but reporting happens only for file
                    ' entries. Example: with 120 entries, messages appear at 50, 100 and 120 when
                    ' those are files.
                    If processed Mod 50 = 0 OrElse processed = totalEntries Then
                        Report(progress, "Playwright 展開中... (" & processed.ToString() & "/" & totalEntries.ToString() & ")")
                    End If
                End If
            Next
        End Using

        ' 展開完了の検証
        If Not File.Exists(DriverProbePath(root)) Then
            ' Extraction is only judged successful by the probe file, not by the count of entries
            ' written.
            Throw New FileNotFoundException(
                "Playwright の展開に失敗しました ( node.exe が見つかりません )。" &
                "展開先: " & root & " 。ウイルス対策ソフトの除外設定を確認してください。",
                DriverProbePath(root))
        End If

        Report(progress, "Playwright の展開が完了しました。")
    End Sub

    ''' <summary>
    ''' Chromium ブラウザがダウンロード済みか確認する。
    ''' </summary>
    Private Function IsChromiumInstalled() As Boolean
        Dim roots As List(Of String) = BrowsersRoots()

        ' 形跡の有無だけでなく、pipeline が要求する Playwright 正規リビジョンが揃っている
        ' ことを判定する。旧バージョンの置き残しだけでは判定を通さず、再 install を促すため。
        Dim chromiumRev As String = ReadRequiredRevision("chromium")
        Dim headlessShellRev As String = ReadRequiredRevision("chromium-headless-shell")

        ' Both folders must be present. When a revision could not be read, the name ends in a bare
        ' "-", and ExistsInAnyRoot then falls back to a prefix match.
        Dim chromium As Boolean = ExistsInAnyRoot(
            roots, "chromium-" & chromiumRev, Path.Combine("chrome-win64", "chrome.exe"), chromiumRev)
        Dim headlessShell As Boolean = ExistsInAnyRoot(
            roots, "chromium_headless_shell-" & headlessShellRev, Path.Combine("chrome-headless-shell-win64", "chrome-headless-shell.exe"), headlessShellRev)

        Return chromium AndAlso headlessShell

    End Function

    ''' <summary>
    ''' An empty or unset PLAYWRIGHT_BROWSERS_PATH is ignored; the LocalAppData\ms-playwright folder
    ''' is always checked last.
    ''' </summary>
    Private Function BrowsersRoots() As List(Of String)
        Dim envPath As String = Environment.GetEnvironmentVariable("PLAYWRIGHT_BROWSERS_PATH")
        Dim roots As New List(Of String)

        If Not String.IsNullOrEmpty(envPath) Then
            roots.Add(envPath)
        End If
        roots.Add(Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "ms-playwright"))
        Return roots
    End Function
    ''' <summary>
    ''' pipeline が要求する Playwright バージョンを示す。
    ''' </summary>
    Private Function ReadRequiredRevision(browserName As String) As String
        ' Playwright 本体（npm パッケージ）の browsers.json から読む
        Try
            ' ResolveRootDir is evaluated again here, so the file is read from the same root that
            ' EnsureReadyAsync chose.
            Dim jsonPath As String = Path.Combine(ResolveRootDir(), ".playwright", "package", "browsers.json")
            If Not File.Exists(jsonPath) Then Return ""

            Dim json As String = File.ReadAllText(jsonPath)
            ' browsers 配下にあるため、名前を指定して revision を抽出する
            Dim pattern As String = "" &
                """name""\s*:\s*""" & Regex.Escape(browserName) & """\s*,\s*" &
                """revision""\s*:\s*""(\d+)"""

            ' The pattern needs "revision" to follow "name" with only a comma and whitespace in
            ' between. Example: {"name": "chromium", "revision": "1140"} yields "1140". The
            ' closing quote after the name keeps "chromium" from matching
            ' "chromium-headless-shell".
            Dim m As Match = Regex.Match(json, pattern)
            If m.Success Then Return m.Groups(1).Value

        Catch
            ' 読み取り失敗時はフォールバック
        End Try

        ' An empty string means unknown revision, which switches ExistsInAnyRoot to prefix
        ' matching.
        Return ""
    End Function

    ''' <summary>
    ''' Roots that do not exist are skipped. With a known revision the exact executable must be
    ''' present; without one, any folder starting with the name up to and including its last '-'
    ''' counts. Example: "chromium-" gives the prefix "chromium-", matching chromium-1140.
    ''' </summary>
    Private Function ExistsInAnyRoot(roots As List(Of String), dirName As String, relativeExe As String, revision As String) As Boolean
        For Each root As String In roots
            If Directory.Exists(root) Then
                If Not revision = "" Then
                    ' バージョンが判定できる場合、そのバージョンのブラウザであることを確認する。
                    If File.Exists(Path.Combine(root, dirName, relativeExe)) Then
                        Return True
                    End If
                Else
                    ' バージョンが判定できない場合は最新を取る。
                    Try
                        Dim prefix As String = dirName.Substring(0, dirName.LastIndexOf("-"c) + 1)
                        ' A failure to enumerate one root is ignored and the loop moves on to the
                        ' next root.
                        Dim hasAny As Boolean = Directory.EnumerateDirectories(root, prefix & "*").Any()
                        If hasAny Then Return True
                    Catch
                        ' 列挙失敗時は続行
                    End Try
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Exceptions from the callback are swallowed so a faulty progress handler cannot abort the
    ''' bootstrap.
    ''' </summary>
    Private Sub Report(progress As Action(Of String), message As String)
        If progress IsNot Nothing Then
            Try
                progress.Invoke(message)
            Catch
                ' 進捗コールバック側の例外はブートストラップ自体を失敗させない
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Chromium ブラウザを初回ダウンロードする。ネットワーク・ディスクを使うため
    ''' 数分かかる。同梱 cli.js をサブプロセスで実行し、stdout/stderr を UI に転送する。
    ''' </summary>
    Private Async Function InstallChromiumAsync(root As String, progress As Action(Of String)) As Task
        Dim nodeExe As String = DriverProbePath(root)
        Dim cliJs As String = Path.Combine(root, ".playwright", "package", "cli.js")
        If Not File.Exists(cliJs) Then
            Throw New FileNotFoundException(
                "Playwright CLI (cli.js) が見つかりません。" &
                "playwright_bundle.zip の展開が不完全です。", cliJs)
        End If

        Report(progress, "Chromium ブラウザを初回ダウンロードしています...(数分かかります)")
        ' The CLI path is quoted so roots containing spaces still pass as one argument; output is
        ' read as UTF-8 so the forwarded lines decode correctly.
        Dim psi As New ProcessStartInfo() With {
            .FileName = nodeExe,
            .Arguments = """" & cliJs & """ install chromium",
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .WorkingDirectory = root,
            .StandardOutputEncoding = System.Text.Encoding.UTF8,
            .StandardErrorEncoding = System.Text.Encoding.UTF8
        }


        Using proc As Process = Process.Start(psi)
            ' Handlers are attached before reading starts, and each non-empty line is forwarded;
            ' they run on background threads, so the progress callback is not called on the UI
            ' thread.
            AddHandler proc.OutputDataReceived, Sub(s, e)
                                                    If e.Data IsNot Nothing AndAlso e.Data.Length > 0 Then Report(progress, e.Data)
                                                End Sub
            AddHandler proc.ErrorDataReceived, Sub(s, e)
                                                   If e.Data IsNot Nothing AndAlso e.Data.Length > 0 Then Report(progress, e.Data)
                                               End Sub
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()
            ' The parameterless WaitForExit also waits for the redirected streams to drain, and
            ' running it via Task.Run keeps the caller's thread free during the download.
            Await Task.Run(Sub() proc.WaitForExit()).ConfigureAwait(False)
            If proc.ExitCode <> 0 Then
                Throw New InvalidOperationException(
                    "Chromium のインストールに失敗しました (ExitCode=" & proc.ExitCode & ")。" &
                    "インターネット接続を確認の上、再度起動してください。")
            End If
        End Using

    End Function
    ''' <summary>
    ''' Playwright 実行環境をセットアップし、Chromium がインストール済みの状態にする。
    ''' バンドルの再展開は行わず、必要なのは実行ルートの確保と Chromium の取得のみとする。
    ''' 実行中のシナリオ（verify_jra_fields.vbs 等）を意図せず上書きしないため。
    ''' </summary>
    Public Async Function EnsureReadyAsync(Optional progress As Action(Of String) = Nothing) As Task
        ' Fast path without taking the gate once setup has completed.
        If _ensured Then Return

        Await _gate.WaitAsync().ConfigureAwait(False)
        Try
            ' Checked again after acquiring the gate because another caller may have finished
            ' setup while this one was waiting.
            If _ensured Then Return

            ' (1) 実行ルートを自動判定 (通常 .playwright が存在しないため展開していない状態)
            Dim localRoot As String = ResolveRootDir()

            ' (2) バンドルを展開する。
            If Not File.Exists(DriverProbePath(localRoot)) Then
                ' Unpacking happens only when the probe file is absent, so an already populated
                ' root is never overwritten here; the zip work runs on the thread pool.
                Await Task.Run(Sub() ExtractBundle(localRoot, progress)).ConfigureAwait(False)
            End If

            ' (3) ドライバー検索パスを登録する
            Environment.SetEnvironmentVariable("PLAYWRIGHT_DRIVER_SEARCH_PATH", localRoot)

            ' (4) 必要な Chromium をインストールする（タイミング次第で失敗するため、先にファイルを確認すること）
            If String.IsNullOrEmpty(BrowserPath) AndAlso Not IsChromiumInstalled() Then
                ' Skipped entirely when LANLAVO_BROWSER is set, so no download happens in that
                ' case.
                Await InstallChromiumAsync(localRoot, progress).ConfigureAwait(False)
            End If

            ' Reached only if no step threw; any exception propagates through Finally with the
            ' flag still False.
            _ensured = True
        Finally
            ' Always released, even on failure, so later callers can retry instead of blocking
            ' forever.
            _gate.Release()
        End Try
    End Function

End Module
