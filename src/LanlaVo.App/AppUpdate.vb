' Drives the update flow for the app itself. CheckAsync asks UpdateChecker about the running
' version over a short-lived HttpClient, and the caller hands the result to OfferAndInstall.
' OfferAndInstall either offers a download page, when the update can't be applied in the app, or
' on consent runs UpdateProgressForm, which downloads and replaces files. StartUpdatedApp then
' launches the replaced exe from the app folder and passes this process's id. IsCheckFailure lets
' callers treat network, timeout and JSON errors as transient, and IsWebUrl limits every browser
' open to absolute http or https links.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Updates

''' <summary>
''' アプリ本体の更新まわり。確認・ダウンロード・差し替え・起動のつなぎ役。
''' </summary>
Module AppUpdate

    ''' <summary>開発用ビルドか。</summary>
    Friend Const IsDevelopmentBuild As Boolean = False

    ''' <summary>管理者ビルドか。</summary>
    Friend Const IsAdminBuild As Boolean = False

    Private Const Caption As String = "ZalriVan Horse"
    Private Const ExeFileName As String = "LanlaVo.exe"

    Friend Const IsLicenseFree As Boolean = False

    Friend ReadOnly Property BuildName As String
        Get
            Dim name As String = "配布用ビルド"
            Return name
        End Get
    End Property

    ''' <summary>今動いているこのアプリのバージョン。</summary>
    Friend ReadOnly Property CurrentVersion As System.Version
        Get
            ' The version comes from MainForm's assembly and goes through AppVersion.Normalize, so
            ' display and CheckAsync use the same form.
            Return AppVersion.Normalize(GetType(MainForm).Assembly.GetName().Version)
        End Get
    End Property

    ''' <summary>アプリの本体が入っているフォルダ。</summary>
    Friend ReadOnly Property AppDirectory As String
        Get
            ' StartUpdatedApp builds both the exe path and the working directory from this folder.
            Return System.AppContext.BaseDirectory
        End Get
    End Property

    ''' <summary>ダウンロードした更新を一時的に置くフォルダ。</summary>
    Friend ReadOnly Property DownloadDirectory As String
        Get
            ' Only builds the path to an Updates subfolder of the settings directory; nothing here
            ' creates it.
            Return IO.Path.Combine(AppPaths.SettingsDirectory, "Updates")
        End Get
    End Property

    ''' <summary>タイトル表示用の文字列（バージョンの文字列とライセンスの状態）。</summary>
    ''' <param name="nowJst">今のJST時刻</param>
    Friend Function VersionText(nowJst As Date) As String
        Return $"Ver {AppVersion.ToDisplay(CurrentVersion)}（{LicenseManager.StatusText(nowJst)}）"
    End Function

    ''' <summary>更新確認の失敗が回線都合（一時的）かどうか。</summary>
    Friend Function IsCheckFailure(ex As System.Exception) As Boolean
        ' TaskCanceledException also covers the 10-second HttpClient timeout set in CheckAsync.
        ' Any other exception type returns False.
        Return TypeOf ex Is System.Net.Http.HttpRequestException _
            OrElse TypeOf ex Is System.Threading.Tasks.TaskCanceledException _
            OrElse TypeOf ex Is System.Text.Json.JsonException
    End Function

    ''' <summary>
    ''' 「新しいバージョンがあります」とたずねて、同意なら更新する。
    ''' </summary>
    ''' <param name="owner">たずねる窓</param>
    ''' <param name="result">チェックの結果</param>
    ''' <returns>更新を適用したなら True。</returns>
    Friend Function OfferAndInstall(owner As System.Windows.Forms.IWin32Window, result As UpdateCheckResult) As Boolean
        Dim latestText As String = AppVersion.ToDisplay(result.LatestVersion)
        Dim msg As New System.Text.StringBuilder()
        msg.AppendLine($"新しいバージョン {latestText} が公開されています（今のバージョン: {AppVersion.ToDisplay(result.CurrentVersion)}）。")

        ' Whitespace-only notes leave out the whole notes section.
        Dim notes As String = result.Manifest.Notes.Trim()
        If notes.Length > 0 Then
            msg.AppendLine()
            msg.AppendLine("【更新内容】")
            msg.AppendLine(notes)
        End If

        msg.AppendLine()
        If Not result.CanAutoUpdate Then
            ' アプリの中では更新できない版 – 入れ直してもらう。
            msg.AppendLine("このバージョンからは、アプリの中では更新できません。完全版をダウンロードして入れ直してください。")
            ' Without an http or https download link the message has only an OK button and no link
            ' is offered.
            If Not IsWebUrl(result.Manifest.DownloadUrl) Then
                System.Windows.Forms.MessageBox.Show(owner, msg.ToString(), Caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                Return False
            End If
            msg.AppendLine()
            msg.Append("ダウンロードページを開きますか？")
            If System.Windows.Forms.MessageBox.Show(owner, msg.ToString(), Caption, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Information) = System.Windows.Forms.DialogResult.Yes Then
                OpenWebPage(owner, result.Manifest.DownloadUrl)
            End If
            ' This branch returns False whatever the user picks, since nothing was installed.
            Return False
        End If

        ' For example, 5,242,880 bytes / 1,048,576 gives "5.0 MB を". A size of zero or less drops
        ' the size from the prompt.
        Dim sizeText As String = If(result.Manifest.UpdateZipSize > 0, $"{result.Manifest.UpdateZipSize / (1024.0 * 1024.0):0.0} MB を", "")
        msg.Append($"今すぐ更新しますか？（{sizeText}ダウンロードしたあと、自動で再起動します）")
        If System.Windows.Forms.MessageBox.Show(owner, msg.ToString(), "アップデートのお知らせ", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Information) <> System.Windows.Forms.DialogResult.Yes Then
            Return False
        End If

        ' 進捗ダイアログを出している間にダウンロードと差し替えを行う。
        Using progress As New UpdateProgressForm(result.Manifest)
            ' ShowDialog blocks until the form closes, so Succeeded is read after the work
            ' finishes and before Using disposes the form.
            progress.ShowDialog(owner)
            Return progress.Succeeded
        End Using
    End Function

    ''' <summary>更新版を単体EXEから起動する（差し替え後の起動）。</summary>
    Friend Sub StartUpdatedApp()
        Try
            Dim startInfo As New ProcessStartInfo(IO.Path.Combine(AppDirectory, ExeFileName))
            ' Passes this process's id, for example "--updated-from=4321".
            startInfo.Arguments = "--updated-from=" & Process.GetCurrentProcess().Id.ToString()
            startInfo.WorkingDirectory = AppDirectory
            ' With UseShellExecute off, the exe is started directly rather than through the shell.
            startInfo.UseShellExecute = False
            ' Launch failures from Win32Exception or InvalidOperationException are swallowed, so
            ' the caller gets no sign that the start failed.
            System.Diagnostics.Process.Start(startInfo)
        Catch ex As ComponentModel.Win32Exception
            ' 起動できなくても何もしない。
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>規約やダウンロードページをブラウザで開く。</summary>
    ''' <param name="owner">失敗時に知らせる窓</param>
    ''' <param name="url">開くURL</param>
    Friend Sub OpenWebPage(owner As System.Windows.Forms.IWin32Window, url As String)
        ' Relative or non-web URLs are ignored silently, with no message.
        If Not IsWebUrl(url) Then Return
        Try
            ShellOpen(url)
        Catch ex As ComponentModel.Win32Exception
            ' The message repeats the URL so the user can still open it by hand.
            System.Windows.Forms.MessageBox.Show(owner, $"ブラウザを開けませんでした。{Environment.NewLine}{url}", Caption, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function IsWebUrl(url As String) As Boolean
        Dim uri As System.Uri = Nothing
        Return System.Uri.TryCreate(url, System.UriKind.Absolute, uri) AndAlso (uri.Scheme = System.Uri.UriSchemeHttps OrElse uri.Scheme = System.Uri.UriSchemeHttp)
    End Function

#Region "更新の確認"

    ''' <summary>更新をチェックする（画面は出さない）。</summary>
    ''' <param name="ct">中止の合図</param>
    ''' <returns>チェック結果</returns>
    Friend Async Function CheckAsync(ct As Threading.CancellationToken) As Task(Of UpdateCheckResult)
        ' A new client is made for each check and disposed once the await completes.
        Using http As New System.Net.Http.HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
            Return Await UpdateChecker.CheckAsync(http, CurrentVersion, ct)
        End Using
    End Function

#End Region

End Module
