Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Windows.Forms
Imports LanlaVo.Core.Updates

''' <summary>
''' Progress dialog for the in-app updater. Drives
''' <see cref="UpdateInstaller.DownloadAndApplyAsync"/> and reports each stage on
''' the UI thread. On any outcome the dialog closes in the state the caller
''' expects: <see cref="Succeeded"/> is true only when the new version was applied.
''' </summary>
Partial Friend NotInheritable Class UpdateProgressForm
    Inherits Form

    Private ReadOnly _manifest As UpdateManifest
    Private ReadOnly _cts As New Threading.CancellationTokenSource()
    Private _busy As Boolean

    Public Sub New(manifest As UpdateManifest)
        _manifest = manifest
        Text = "ZalriVan Horse の更新"
        Theme.StyleForm(Me)
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' Set before the window exists: changing it in OnLoad recreates the window, and under Mono the
        ' first one stays on screen and later gets messages after the dialog is disposed.
        ShowInTaskbar = False
        ClientSize = New Size(460, 124)

        _label.SetBounds(16, 16, 428, 24)
        _label.AutoEllipsis = True
        _label.ForeColor = Theme.TextColor
        _label.Text = $"バージョン {manifest.Version} をダウンロードしています…"
        _bar.SetBounds(16, 46, 428, 20)
        _bar.Style = ProgressBarStyle.Continuous
        _cancel.Text = "中止"
        _cancel.SetBounds(344, 80, 100, 30)
        Theme.StyleButton(_cancel)
        ' This only signals the token, and the installer decides when to stop.
        AddHandler _cancel.Click, Sub() _cts.Cancel()
        Controls.AddRange({_label, _bar, _cancel})
    End Sub

    ' true once the update has been applied
    Public ReadOnly Property Succeeded As Boolean

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' without an owner the dialog centers itself on the screen and shows in
        ' the taskbar; when owned it simply centers on the owner.
        If Owner Is Nothing Then
            StartPosition = FormStartPosition.CenterScreen
            ShowInTaskbar = True
        Else
            ShowInTaskbar = False
        End If
        MyBase.OnLoad(e)
    End Sub

    ' a failed or cancelled update reports a message; when a download page is
    ' known, the user is offered a manual download
    Private Sub ShowFailure(failure As String)
        Dim msg = failure & Environment.NewLine & "（今のファイルは元のままです）"
        ' A blank URL means no download page, so only an OK message is shown.
        Dim page = _manifest.DownloadUrl.Trim()
        If page.Length = 0 Then
            MessageBox.Show(Me, msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        msg &= Environment.NewLine & Environment.NewLine & "ダウンロードページを開いて、手動で入れ直しますか？"
        If MessageBox.Show(Me, msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            AppUpdate.OpenWebPage(Me, page)
        End If
    End Sub

    Private Sub ShowProgress(p As UpdateProgress)
        ' Progress(Of T) posts reports to the UI thread, so one can arrive after the form is
        ' disposed.
        If IsDisposed Then
            Return
        End If
        Select Case p.Stage
            Case UpdateStage.Downloading
                ' the bar turns determinate once download sizes are reported
                Dim doneMb = p.DoneBytes / 1048576.0
                If p.TotalBytes > 0 Then
                    ' Integer division gives whole percents, e.g. 3,145,728 of 4,194,304 bytes is
                    ' 75. Math.Min caps the bar at 100 if more bytes arrive than reported.
                    _bar.Value = CInt(Math.Min(100, p.DoneBytes * 100 \ p.TotalBytes))
                    _label.Text = $"ダウンロード中… {doneMb:0.0} / {p.TotalBytes / 1048576.0:0.0} MB"
                Else
                    _label.Text = $"ダウンロード中… {doneMb:0.0} MB"
                End If
            Case UpdateStage.Verifying
                ' cancelling is no longer offered from this stage on
                _cancel.Enabled = False
                _label.Text = "ダウンロードしたファイルを確かめています…"
            Case UpdateStage.Applying
                _cancel.Enabled = False
                _bar.Value = 100
                _label.Text = "更新を適用しています…"
        End Select
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' While the update runs, every close request is refused, including Alt+F4 and closing by
        ' the owner.
        If _busy Then
            e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _busy = True
        Dim failure As String = Nothing
        Try
            Using http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(10)}
                ' Nothing means the update was applied. Any other result is a message for the
                ' user.
                failure = Await UpdateInstaller.DownloadAndApplyAsync(http, _manifest, AppUpdate.AppDirectory, AppUpdate.DownloadDirectory, New Progress(Of UpdateProgress)(AddressOf ShowProgress), _cts.Token)
            End Using
        Catch ex As OperationCanceledException When _cts.IsCancellationRequested
            failure = "更新を中止しました。"
        Catch ex As Exception When TypeOf ex Is HttpRequestException _
            OrElse TypeOf ex Is Threading.Tasks.TaskCanceledException _
            OrElse TypeOf ex Is IOException _
            OrElse TypeOf ex Is UnauthorizedAccessException _
            OrElse TypeOf ex Is InvalidOperationException
            failure = "更新に失敗しました: " & ex.Message
        End Try
        ' This must be cleared before Close, or OnFormClosing would cancel the close and leave the
        ' dialog open.
        _busy = False
        If failure Is Nothing Then
            _Succeeded = True
        Else
            ShowFailure(failure)
        End If
        Close()
    End Sub
End Class
