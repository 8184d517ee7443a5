''' <summary>投票実行フォーム (別スレッド処理用モードレス)</summary>
Partial Public Class FormPurchaseProgress
    Inherits Form

    Private _total As Integer = 0
    Private _done As Integer = 0
    Private _resultShown As Boolean = False
    ' 結果表示後に任意秒数で自動クローズする為のタイマー / 残り秒数
    Private ReadOnly _autoCloseTimer As New Timer()
    Private _autoCloseRemain As Integer = 0
    Private _autoCloseTitle As String = ""

    Public Sub New()
        BuildUi()
        ' 購入後 任意秒で自動クローズ用タイマー
        _autoCloseTimer.Interval = 1000
        AddHandler _autoCloseTimer.Tick, AddressOf AutoCloseTimer_Tick
    End Sub

    Private Sub BuildUi()
        ' The form is a fixed-size dialog with no maximize or minimize boxes and no taskbar entry;
        ' its size leaves room for the stacked panels docked below.
        Text = "ZalriVan - 購入"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(560, 520)
        BackColor = IpatTheme.Bg
        ForeColor = IpatTheme.Text
        Font = New Font("Yu Gothic UI", 9.75F)

        ' The header colour is not fixed: SetHeaderColor repaints it for each phase and result,
        ' and picks a readable title colour for the new background.
        _panelHeader.Dock = DockStyle.Top
        _panelHeader.Height = 54
        _panelHeader.BackColor = IpatTheme.Blue
        _labelTitle.Dock = DockStyle.Fill
        _labelTitle.TextAlign = ContentAlignment.MiddleLeft
        _labelTitle.Padding = New Padding(18, 0, 0, 0)
        _labelTitle.Font = New Font("Yu Gothic UI", 15.0F, FontStyle.Bold)
        _labelTitle.ForeColor = Color.White
        _labelTitle.Text = "購入準備中..."
        _panelHeader.Controls.Add(_labelTitle)

        _panelRace.Dock = DockStyle.Top
        _panelRace.Height = 74
        _panelRace.BackColor = IpatTheme.Panel
        _panelRace.Padding = New Padding(18, 10, 18, 8)
        _labelRace.Dock = DockStyle.Top
        _labelRace.Height = 32
        _labelRace.Font = New Font("Yu Gothic UI", 14.0F, FontStyle.Bold)
        _labelRace.ForeColor = IpatTheme.Text
        _labelRace.Text = "-"
        _labelStatus.Dock = DockStyle.Top
        _labelStatus.Height = 22
        _labelStatus.Font = New Font("Yu Gothic UI", 9.75F)
        _labelStatus.ForeColor = IpatTheme.TextDim
        _labelStatus.Text = ""
        ' Docking is laid out from the last-added control backwards, so _labelRace is added after
        ' _labelStatus to take the top slot, with the status line under it.
        _panelRace.Controls.Add(_labelStatus)
        _panelRace.Controls.Add(_labelRace)

        _panelCurrent.Dock = DockStyle.Top
        _panelCurrent.Height = 116
        _panelCurrent.BackColor = IpatTheme.Inset
        _panelCurrent.Padding = New Padding(18, 10, 18, 10)
        _labelBetName.Dock = DockStyle.Top
        _labelBetName.Height = 26
        _labelBetName.Font = New Font("Yu Gothic UI", 11.5F, FontStyle.Bold)
        _labelBetName.ForeColor = IpatTheme.Accent
        _labelBetName.Text = ""
        _labelTickets.Dock = DockStyle.Fill
        _labelTickets.Font = New Font("Consolas", 11.0F)
        _labelTickets.ForeColor = IpatTheme.Text
        _labelTickets.Text = ""
        _labelAmount.Dock = DockStyle.Bottom
        _labelAmount.Height = 24
        _labelAmount.Font = New Font("Yu Gothic UI", 10.5F, FontStyle.Bold)
        _labelAmount.ForeColor = IpatTheme.AccentDeep
        _labelAmount.Text = ""
        ' _labelTickets fills whatever space is left after _labelBetName docks to the top and
        ' _labelAmount to the bottom, so it has to be added before them.
        _panelCurrent.Controls.Add(_labelTickets)
        _panelCurrent.Controls.Add(_labelAmount)
        _panelCurrent.Controls.Add(_labelBetName)

        _panelProgress.Dock = DockStyle.Top
        _panelProgress.Height = 46
        _panelProgress.BackColor = IpatTheme.Panel
        _panelProgress.Padding = New Padding(18, 12, 18, 12)
        _labelProgress.Dock = DockStyle.Right
        _labelProgress.Width = 70
        _labelProgress.TextAlign = ContentAlignment.MiddleRight
        _labelProgress.ForeColor = IpatTheme.TextSub
        _labelProgress.Text = ""
        _progressBar.Dock = DockStyle.Fill
        _progressBar.BackColor = IpatTheme.InsetDeep
        ' The bar's look comes entirely from ProgressBar_Paint, driven by _total and _done, so
        ' each change to those fields is followed by Invalidate.
        AddHandler _progressBar.Paint, AddressOf ProgressBar_Paint
        _panelProgress.Controls.Add(_progressBar)
        _panelProgress.Controls.Add(_labelProgress)

        _textLog.Dock = DockStyle.Fill
        _textLog.Multiline = True
        _textLog.ReadOnly = True
        _textLog.ScrollBars = ScrollBars.Vertical
        _textLog.BorderStyle = BorderStyle.None
        _textLog.BackColor = IpatTheme.InsetDeep
        _textLog.ForeColor = IpatTheme.TextSub
        _textLog.Font = New Font("Consolas", 9.5F)

        _panelResult.Dock = DockStyle.Bottom
        _panelResult.Height = 62
        _panelResult.Visible = False
        _panelResult.BackColor = IpatTheme.Accent
        _labelResult.Dock = DockStyle.Fill
        _labelResult.TextAlign = ContentAlignment.MiddleCenter
        _labelResult.Font = New Font("Yu Gothic UI", 12.0F, FontStyle.Bold)
        _labelResult.ForeColor = Color.White
        _panelResult.Controls.Add(_labelResult)

        _panelFooter.Dock = DockStyle.Bottom
        _panelFooter.Height = 50
        _panelFooter.BackColor = IpatTheme.Bg
        _buttonClose.Text = "閉じる"
        _buttonClose.Size = New Size(110, 32)
        ' Keeps the close button right-aligned with an 18 px margin, but never left of x = 8; for
        ' a 560 px footer it sits at 560 - 110 - 18 = 432.
        AddHandler _panelFooter.Resize, Sub()
                                            _buttonClose.Location = New Point(Math.Max(8, _panelFooter.ClientSize.Width - _buttonClose.Width - 18), 9)
                                        End Sub
        _buttonClose.FlatStyle = FlatStyle.Flat
        _buttonClose.BackColor = IpatTheme.BtnBg
        _buttonClose.ForeColor = IpatTheme.Text
        _buttonClose.FlatAppearance.BorderColor = IpatTheme.BtnBorder
        _buttonClose.Visible = False
        AddHandler _buttonClose.Click, Sub() Close()
        _panelFooter.Controls.Add(_buttonClose)

        ' Add order sets docking: the footer (added last) claims the bottom first, then the result
        ' panel sits above it, the header and the three Top panels stack downward, and _textLog
        ' (added first) fills what remains.
        Controls.Add(_textLog)
        Controls.Add(_panelProgress)
        Controls.Add(_panelCurrent)
        Controls.Add(_panelRace)
        Controls.Add(_panelHeader)
        Controls.Add(_panelResult)
        Controls.Add(_panelFooter)
    End Sub

    ''' <summary>進捗バー描画 (背景/塗り/枠)</summary>
    Private Sub ProgressBar_Paint(sender As Object, e As PaintEventArgs)
        ' The bar is drawn in three layers: background, then the filled share, then the border on
        ' top.
        Dim r = _progressBar.ClientRectangle
        ' A client area of 2 px or less has no interior inside the 1 px border, so nothing is
        ' drawn.
        If r.Width <= 2 OrElse r.Height <= 2 Then Return
        Using b As New SolidBrush(IpatTheme.InsetDeep)
            e.Graphics.FillRectangle(b, r)
        End Using
        ' The fill covers the interior in proportion to done/total, capped at 1: with total 5,
        ' done 2 and width 302, it draws Floor(300 × 0.4) = 120 px starting 1 px in.
        If _total > 0 AndAlso _done > 0 Then
            Dim ratio As Double = Math.Min(1.0, _done / CDbl(_total))
            Dim w = CInt(Math.Floor((r.Width - 2) * ratio))
            If w > 0 Then
                Using b As New SolidBrush(IpatTheme.Accent)
                    e.Graphics.FillRectangle(b, New Rectangle(r.X + 1, r.Y + 1, w, r.Height - 2))
                End Using
            End If
        End If
        Using p As New Pen(IpatTheme.Border)
            ' DrawRectangle covers its right and bottom edges too, so the size is shrunk by 1 to
            ' keep the border inside the client area.
            e.Graphics.DrawRectangle(p, New Rectangle(r.X, r.Y, r.Width - 1, r.Height - 1))
        End Using
    End Sub

    ''' <summary>背景色に対して読みやすい文字色を返す (簡易)</summary>
    Private Shared Function OnColor(bg As Color) As Color
        ' Perceived brightness uses the 0.299/0.587/0.114 RGB weights, scaled to 0–1; white gives
        ' 1.0 and gets near-black text, while anything at 0.6 or below gets white text.
        Dim lum = (0.299 * bg.R + 0.587 * bg.G + 0.114 * bg.B) / 255.0
        Return If(lum > 0.6, Color.FromArgb(16, 24, 20), Color.White)
    End Function

    Private Sub SetHeaderColor(bg As Color)
        _panelHeader.BackColor = bg
        _labelTitle.ForeColor = OnColor(bg)
    End Sub

    ''' <summary>
    ''' Resets everything for a new run: it stops any countdown, clears the result flag and
    ''' counters, and puts the ticket area into a dimmed waiting state.
    ''' </summary>
    Public Sub ShowPreparing(raceLabel As String)
        InvokeSafe(Sub()
                       CancelAutoClose()
                       _resultShown = False
                       _total = 0
                       _done = 0
                       _progressBar.Invalidate()
                       _labelTitle.Text = "購入準備中..."
                       SetHeaderColor(IpatTheme.Blue)
                       ' A null or blank race label is shown as "-" so the line never looks empty.
                       _labelRace.Text = If(String.IsNullOrWhiteSpace(raceLabel), "-", raceLabel)
                       _labelStatus.Text = "JRAへログインしています..."
                       _labelBetName.Text = "買い目"
                       _labelBetName.ForeColor = IpatTheme.TextDim
                       _labelTickets.ForeColor = IpatTheme.TextDim
                       _labelTickets.Text = "( 判定を待っています )"
                       _labelAmount.Text = ""
                       _labelProgress.Text = ""
                       _panelResult.Visible = False
                       _buttonClose.Visible = False
                   End Sub)
    End Sub

    Public Sub SetStatus(text As String)
        InvokeSafe(Sub() _labelStatus.Text = If(text, ""))
    End Sub

    ''' <summary>
    ''' Starts counting. A negative count is clamped to 0, and with a total of 0 the bar stays empty
    ''' because the paint step needs _total &gt; 0.
    ''' </summary>
    Public Sub BeginPurchase(totalItems As Integer)
        InvokeSafe(Sub()
                       CancelAutoClose()
                       _resultShown = False
                       _total = Math.Max(0, totalItems)
                       _done = 0
                       _labelTitle.Text = "購入中..."
                       SetHeaderColor(IpatTheme.Accent)
                       _labelStatus.Text = "買い目をセットしています..."
                       _progressBar.Invalidate()
                       _labelProgress.Text = $"{_done} / {_total}"
                   End Sub)
    End Sub

    ''' <summary>
    ''' Restores the normal colours that ShowPreparing dimmed, and reflows the ticket list through
    ''' FormatTickets.
    ''' </summary>
    Public Sub UpdateCurrentItem(betName As String, ticketsText As String, amountText As String)
        InvokeSafe(Sub()
                       _labelBetName.Text = If(betName, "")
                       _labelBetName.ForeColor = IpatTheme.Accent
                       _labelTickets.ForeColor = IpatTheme.Text
                       _labelTickets.Text = FormatTickets(ticketsText)
                       _labelAmount.Text = If(amountText, "")
                       _labelStatus.Text = "買い目をセットしています..."
                   End Sub)
    End Sub

    ''' <summary>
    ''' Splits the ticket text on " | ", "|" or ",", trims the pieces, and lays them out four per
    ''' line on up to four lines; for example, 20 tickets give four lines of four plus "... 他 4 点 (
    ''' 全 20 点 )".
    ''' </summary>
    Private Shared Function FormatTickets(ticketsText As String) As String
        If String.IsNullOrWhiteSpace(ticketsText) Then Return ""
        Dim parts = ticketsText.Split(New String() {" | ", "|", ","}, StringSplitOptions.RemoveEmptyEntries) _
            .Select(Function(s) s.Trim()) _
            .Where(Function(s) s.Length > 0) _
            .ToList()
        ' Text that is only separators yields no pieces, so the raw text is shown unchanged.
        If parts.Count = 0 Then Return ticketsText
        Dim lines As New List(Of String)()
        Dim i = 0
        ' At most 16 tickets are printed; i stops on a multiple of 4, and anything from there on
        ' is summarised in the extra line.
        While i < parts.Count AndAlso lines.Count < 4
            lines.Add(String.Join("   ", parts.Skip(i).Take(4)))
            i += 4
        End While
        If i < parts.Count Then lines.Add($"... 他 {parts.Count - i} 点 ( 全 {parts.Count} 点 )")
        Return String.Join(Environment.NewLine, lines)
    End Function

    Public Sub AppendLog(text As String, Optional isError As Boolean = False)
        InvokeSafe(Sub()
                       Try
                           ' Each entry gets an HH:mm:ss timestamp and a marker ("NG " for
                           ' errors), then the caret moves to the end so the newest line stays in
                           ' view.
                           _textLog.AppendText($"[{Date.Now:HH:mm:ss}] {If(isError, "NG ", "・")}{text}{Environment.NewLine}")
                           _textLog.SelectionStart = _textLog.TextLength
                           _textLog.ScrollToCaret()
                       Catch
                       End Try
                   End Sub)
    End Sub

    Public Sub AdvanceProgress()
        InvokeSafe(Sub()
                       ' The count is capped at _total, so extra calls, or calls before
                       ' BeginPurchase while _total is 0, leave it unchanged.
                       _done = Math.Min(_total, _done + 1)
                       _progressBar.Invalidate()
                       _labelProgress.Text = $"{_done} / {_total}"
                   End Sub)
    End Sub

    Public Sub ShowSuccess(message As String)
        ' The four public result methods differ only in title and colour; all of them funnel into
        ' ShowResult.
        ShowResult("購入完了", IpatTheme.Accent, message)
    End Sub

    Public Sub ShowPartial(message As String)
        ShowResult("一部未完了", IpatTheme.Amber, message)
    End Sub

    Public Sub ShowError(message As String)
        ShowResult("エラー", IpatTheme.Red, message)
    End Sub

    Public Sub ShowNoTarget(message As String)
        ShowResult("購入なし", IpatTheme.TextDim, message)
    End Sub

    ''' <summary>
    ''' Marks the run as finished, so that FinishIfPending does nothing afterwards, and remembers
    ''' the title that UpdateAutoCloseCaption rebuilds during a countdown. It does not start a
    ''' countdown itself.
    ''' </summary>
    Private Sub ShowResult(title As String, color As Color, message As String)
        InvokeSafe(Sub()
                       _resultShown = True
                       _labelTitle.Text = title
                       _autoCloseTitle = title
                       SetHeaderColor(color)
                       _panelResult.BackColor = color
                       _labelResult.ForeColor = OnColor(color)
                       _labelResult.Text = If(message, "")
                       _panelResult.Visible = True
                       _buttonClose.Visible = True
                       _labelStatus.Text = ""
                   End Sub)
    End Sub

    ''' <summary>
    ''' A fallback for runs that ended without any result: if none was shown, it reports "no
    ''' purchase" and can start a countdown. Calls nested here run directly because this already
    ''' runs on the UI thread.
    ''' </summary>
    Public Sub FinishIfPending(message As String, Optional autoCloseSeconds As Integer = 0)
        InvokeSafe(Sub()
                       If _resultShown Then Return
                       ShowNoTarget(message)
                       If autoCloseSeconds > 0 Then
                           AutoCloseAfter(autoCloseSeconds)
                       End If
                   End Sub)
    End Sub

    ''' <summary>
    ''' Zero or negative seconds are ignored. Calling it again while counting restarts from the new
    ''' value, since Start on a running timer only keeps it going.
    ''' </summary>
    Public Sub AutoCloseAfter(seconds As Integer)
        InvokeSafe(Sub()
                       If seconds > 0 Then
                           _autoCloseRemain = seconds
                           UpdateAutoCloseCaption()
                           _autoCloseTimer.Start()
                       End If
                   End Sub)
    End Sub

    ''' <summary>
    ''' With 3 seconds the caption first shows 3, the ticks show 2 and then 1, and the third tick
    ''' reaches 0 and closes the form, about 3 seconds after the start.
    ''' </summary>
    Private Sub AutoCloseTimer_Tick(sender As Object, e As EventArgs)
        ' A tick that arrives during or after disposal only stops the timer and touches no
        ' controls.
        If IsDisposed OrElse Disposing Then
            _autoCloseTimer.Stop()
            Return
        End If
        _autoCloseRemain -= 1
        If _autoCloseRemain <= 0 Then
            CancelAutoClose()
            Try
                Close()
            Catch
            End Try
        Else
            UpdateAutoCloseCaption()
        End If
    End Sub

    Private Sub UpdateAutoCloseCaption()
        _buttonClose.Text = $"閉じる ({_autoCloseRemain})"
        ' The header shows the countdown only once a result title exists; otherwise only the
        ' button text changes.
        If _autoCloseTitle <> "" Then
            _labelTitle.Text = $"{_autoCloseTitle} ( {_autoCloseRemain}秒後に閉じます )"
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer and restores the button caption; the header text is left for the caller to
    ''' set.
    ''' </summary>
    Private Sub CancelAutoClose()
        _autoCloseTimer.Stop()
        _autoCloseRemain = 0
        _buttonClose.Text = "閉じる"
    End Sub

    ''' <summary>
    ''' Lets a worker thread close the form; failures while closing are swallowed.
    ''' </summary>
    Public Sub CloseSafely()
        InvokeSafe(Sub()
                       Try
                           Close()
                       Catch
                       End Try
                   End Sub)
    End Sub

    ''' <summary>
    ''' The timer is stopped, unhooked and disposed before the base handling, so a pending tick
    ''' cannot reach a closed form.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Try
            _autoCloseTimer.Stop()
            RemoveHandler _autoCloseTimer.Tick, AddressOf AutoCloseTimer_Tick
            _autoCloseTimer.Dispose()
        Catch
        End Try
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Runs the action on the UI thread. From another thread it is queued with BeginInvoke, so the
    ''' caller does not wait for it; on the UI thread it runs at once. After disposal, or on any
    ''' exception, the update is silently dropped.
    ''' </summary>
    Private Sub InvokeSafe(a As Action)
        If a Is Nothing OrElse IsDisposed Then Return
        Try
            If InvokeRequired Then
                BeginInvoke(a)
            Else
                a.Invoke()
            End If
        Catch
        End Try
    End Sub
End Class
