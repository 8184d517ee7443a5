' Shows a live race video in an embedded WebView2, with a header row of buttons above it and a
' strip of bets and results below it. Callers use ShowLive and ShowWaiting to set _wanted and then
' call Sync. Sync creates the WebView2 on first need from the shared environment and navigates
' either to the live page or to about:blank, so that _shown follows _wanted. Each successful load
' while the video is wanted starts EnsurePlayingAsync, which polls StartVideoScript until playback
' runs and then widens the video with FocusScriptTemplate. UpdateHeight sizes the panel from the
' header, VideoHeight and the wrapped bets text, unless the panel is docked Fill.
Option Strict On
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports LanlaVo.Core.Infrastructure

''' <summary>
''' レース時間帯に映すグリーンチャンネル（無料版）のライブパネル（見出しのボタン列・映像・買い目と結果の行）。
'''
''' WebView2 にグリーンチャンネルWeb 無料版（https://sp.gch.jp/jra）を映す。消音は WebView2 の IsMuted で当てる。
''' 読み込みが終わると StartVideoScript で再生を始め、止まっていれば数秒おきに掛け直し、5 分たっても始まらなければ
''' 読み込み直す。
''' WebView2 ランタイムが無い PC では映さず、ブラウザで見るよう案内する。
''' </summary>
''' <remarks>
''' WebView2 の環境（_environment）は静的に共有し、作成に失敗した時とブラウザのプロセスが落ちた時だけ作り直す。
''' </remarks>
Friend NotInheritable Class LivePanel
    Inherits Panel

    ''' <summary>
    ''' UpdateHeight counts this header height in the panel's total height, together with
    ''' Padding.Vertical, the video height and the bets block.
    ''' </summary>
    Public Const HeaderHeight As Integer = 30

    ''' <summary>買い目 1 行が長いレースでも画面を押し下げないため、買い目ブロックの高さにも上限を設ける。</summary>
    Private Const MaxBetsTextHeight As Integer = 112

    Private ReadOnly _tip As New ToolTip
    ''' <summary>
    ''' Holds a single Task shared by every instance, so concurrent callers await the same creation.
    ''' It is replaced when it has faulted and set to Nothing when the browser process exits.
    ''' </summary>
    Private Shared _environment As Task(Of CoreWebView2Environment)
    Private ReadOnly _title As New Label
    Private ReadOnly _focusButton As New Button
    Private ReadOnly _muteButton As New Button
    Private ReadOnly _homeButton As New Button
    Private ReadOnly _reloadButton As New Button
    Private ReadOnly _popOutButton As New Button
    Private ReadOnly _body As New Panel 'ライブ映像
    Private ReadOnly _placeholder As New Label
    Private ReadOnly _betsPanel As New Panel
    Private ReadOnly _betsLabel As New Label
    Private ReadOnly _resultLabel As New Label
    ''' <summary>
    ''' Stays Nothing until CreateWebAsync succeeds, which only happens once _wanted is True. It
    ''' goes back to Nothing after a browser-process crash.
    ''' </summary>
    Private _web As WebView2
    ''' <summary>WebView2 の作成中（非同期）に多重作成を防ぐ。</summary>
    Private _initializing As Boolean
    ''' <summary>ランタイム不足と分かっていれば True（以降の試行をしない）。</summary>
    Private _unavailable As Boolean
    ''' <summary>映像の高さ（枠内ピクセル）。</summary>
    Private _videoHeight As Integer = 270
    ''' <summary>買い目行が出ている間 True。</summary>
    Private _hasBets As Boolean
    ''' <summary>ライブを映したい時間帯の中にいる間 True。</summary>
    Private _wanted As Boolean
    ''' <summary>WebView2 がライブの画面を表示している間 True。</summary>
    Private _shown As Boolean
    ''' <summary>独立窓として出ている間 True（別ウィンドウのボタンを出さない）。</summary>
    Private _standalone As Boolean
    ''' <summary>消音の意思表示。WebView2 を作った時にも当てる。</summary>
    Private _muted As Boolean
    ''' <summary>「映像だけ」で WebView2 の中の映像を枠いっぱいに広げている間 True。</summary>
    Private _focused As Boolean

    ''' <summary>
    ''' Failures and playback milestones are reported as text through this event instead of being
    ''' thrown.
    ''' </summary>
    Public Event LogMessage As EventHandler(Of String)
    ''' <summary>別ウィンドウのボタンが押された（別ウィンドウに映してほしい）。</summary>
    Public Event PopOutRequested As EventHandler
    ''' <summary>
    ''' Raised only when SetBets changes the text or colour, after UpdateHeight has already resized
    ''' the bets block.
    ''' </summary>
    Public Event BetsHeightChanged As EventHandler

    ''' <summary>ページの中で一番大きな映像を枠いっぱいに広げる／元に戻す（MODE は on か toggle）。</summary>
    Friend Const FocusScriptTemplate As String = "(function(mode){var K='__oeFocus';if(window[K]){if(mode==='on')return 'on';var s=document.getElementById(K);if(s)s.remove();if(window[K].el)window[K].el.classList.remove('oe-focus-video');window[K]=null;return 'off';}var best=document.querySelector('#streaksplayer-area .video-js');if(!best){var area=0;[].slice.call(document.querySelectorAll('video')).forEach(function(v){var r=v.getBoundingClientRect();var a=r.width*r.height;if(a>area){area=a;best=v;}});}if(!best)return 'novideo';var st=document.createElement('style');st.id=K;st.textContent='.oe-focus-video{position:fixed!important;left:0!important;top:0!important;width:100vw!important;height:100vh!important;max-width:none!important;max-height:none!important;z-index:2147483000!important;background:#000!important;object-fit:contain!important;}html,body{overflow:hidden!important;}';document.head.appendChild(st);best.classList.add('oe-focus-video');window[K]={el:best};return 'on';})('MODE')"
    ''' <summary>再生が始まっているかを聞き、止まっていれば再生ボタンを押す（無ければ play() を掛ける）。</summary>
    Friend Const StartVideoScript As String = "(function(){var area=document.querySelector('#streaksplayer-area');if(!area)return 'waiting';var v=area.querySelector('video');if(!v)return area.querySelector('.p_overlay')?'unavailable':'waiting';if(!v.paused&&!v.ended)return 'playing';var t=area.querySelector('.streaksplayer-play-toggle')||area.querySelector('.vjs-large-play-button');if(t){t.click();return 'started';}try{var p=v.play();if(p&&typeof p.catch==='function')p.catch(function(){});}catch(e){return 'error:'+e.message;}return 'started';})()"

    ''' <summary>
    ''' 再生の試みを世代で打ち切る印。試みを始めるたびに増やし、古い試みが残っていたら自らほどく。
    ''' </summary>
    Private _playGeneration As Integer

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property Standalone As Boolean
        Get
            Return _standalone
        End Get
        Set(value As Boolean)
            ' Changing this shows or hides the pop-out button immediately.
            _standalone = value
            UpdateButtons()
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VideoHeight As Integer
        Get
            Return _videoHeight
        End Get
        Set(value As Integer)
            ' Setting the same value again does nothing, so the panel is not resized needlessly.
            If _videoHeight <> value Then
                _videoHeight = value
                UpdateHeight()
            End If
        End Set
    End Property

    Public ReadOnly Property BetsHeight As Integer
        Get
            ' The hidden panel keeps its last Height, so the result is forced to 0 while no bets
            ' are shown.
            If Not _hasBets Then Return 0
            Return _betsPanel.Height
        End Get
    End Property

    Public Sub ShowLive()
        ' The flag is set first because both UpdateButtons and Sync read _wanted.
        _wanted = True
        UpdateButtons()
        Sync()
    End Sub

    ''' <summary>見出しを差し替える。</summary>
    Public Sub SetHeading(text As String)
        If _title.Text <> text Then _title.Text = text
    End Sub

    Private Sub UpdateButtons()
        ' The page-control buttons only make sense while the live page is wanted. The pop-out
        ' button is also hidden in standalone mode.
        For Each b In {_focusButton, _muteButton, _homeButton, _reloadButton}
            b.Visible = _wanted
        Next
        _popOutButton.Visible = _wanted AndAlso Not _standalone
    End Sub

    ''' <summary>映像を出さないときの案内に差し替える。</summary>
    Public Sub ShowWaiting(message As String)
        ' Once the runtime is known to be missing, the placeholder keeps that guidance and is not
        ' overwritten by waiting messages.
        If _placeholder.Text <> message AndAlso Not _unavailable Then _placeholder.Text = message
        ' Empty texts hide the bets panel and raise BetsHeightChanged if anything was shown
        ' before.
        SetBets("", "", False) '次を映すまで下（買い目・確定結果）を出さない
        _wanted = False
        UpdateButtons()
        Sync()
    End Sub

    ''' <summary>買い目と着順を下に出す。変わった時は枠の高さも見直す。</summary>
    Public Sub SetBets(betsText As String, resultText As String, isHit As Boolean, Optional fullText As String = Nothing)
        Dim resultColor = If(isHit, Theme.AccentColor, Theme.DimColor)
        'In general, save work so that it's calculated only when necessary.
        If _betsLabel.Text <> betsText OrElse _resultLabel.Text <> resultText OrElse _resultLabel.ForeColor <> resultColor Then
            _tip.SetToolTip(_betsLabel, If(fullText, betsText)) '全文ぶんのホバーを出す
            _tip.SetToolTip(_resultLabel, resultText)
            _betsLabel.Text = betsText
            _resultLabel.Text = resultText
            _resultLabel.ForeColor = resultColor
            ' Visibility depends only on the bets text. For example, SetBets("", "1-2-3", True)
            ' hides the panel and BetsHeight returns 0.
            _hasBets = betsText <> ""
            _betsPanel.Visible = _hasBets
            UpdateHeight()
            RaiseEvent BetsHeightChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        UpdateHeight()
    End Sub

    ''' <summary>買い目ブロックの高さを文の折り返しに合わせ、Fill で置かれていない間は枠の高さも合わせる。</summary>
    Private Sub UpdateHeight()
        ' Example: with a client width of 400, w is 400 and cw is 400 - 16 = 384 (never below 50).
        ' If the bets text wraps to 60 px and the result to 20 px, betsH is 60 + (20 + 4) + 12 =
        ' 96.
        Dim w = ClientSize.Width - Padding.Horizontal
        Dim betsH = 0
        If _hasBets Then
            Dim cw = Math.Max(w - _betsPanel.Padding.Horizontal, 50)
            ' The bets text is capped at 112 px and the result at 40 px plus 4. The labels use
            ' AutoEllipsis, so longer text is cut off rather than pushing the video down.
            _betsLabel.Height = Math.Min(TextHeight(_betsLabel, cw), MaxBetsTextHeight)
            _resultLabel.Height = If(_resultLabel.Text = "", 0, Math.Min(TextHeight(_resultLabel, cw), 40) + 4)
            betsH = _betsLabel.Height + _resultLabel.Height + _betsPanel.Padding.Vertical
            _betsPanel.Height = betsH
        End If
        If Dock = DockStyle.Fill Then Exit Sub '枠が場所を占めている間は大きさを任せる
        ' Continuing the example with Padding 4 + 4: 8 + 30 + 270 + 96 gives a height of 404.
        Dim h = Padding.Vertical + HeaderHeight + _videoHeight + betsH
        If Height <> h Then Height = h
    End Sub

    Private Shared Function TextHeight(l As Label, width As Integer) As Integer
        ' WordBreak with an unbounded height returns the height of the text wrapped at that width.
        Return TextRenderer.MeasureText(l.Text, l.Font, New Size(width, Integer.MaxValue), TextFormatFlags.WordBreak).Height
    End Function

    Private Sub ToggleMute()
        ' The choice is kept in _muted even when no WebView exists yet, and CreateWebAsync applies
        ' it later through ApplyMute.
        _muted = Not _muted
        _muteButton.ForeColor = If(_muted, Theme.AmberColor, Theme.TextColor)
        _muteButton.Text = If(_muted, "消音中", "消音")
        ApplyMute()
    End Sub

    Private Sub ApplyMute()
        Try
            If _web?.CoreWebView2 IsNot Nothing Then _web.CoreWebView2.IsMuted = _muted
        Catch ex As InvalidOperationException
            '消音できなくても、映像と買い目の表示は続ける
        End Try
    End Sub

    Private Sub Navigate(url As String)
        Try
            If _web?.CoreWebView2 Is Nothing Then Exit Sub
            ' A new document loses the injected focus style, so the button state is reset before
            ' navigating.
            SetFocused(False)
            _web.CoreWebView2.Navigate(url)
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is COMException
            RaiseEvent LogMessage(Me, $"[注意] [ライブ] 画面を開けませんでした: {ex.Message}")
        End Try
    End Sub

    Private Sub Reload()
        Try
            If _web?.CoreWebView2 Is Nothing Then Exit Sub
            SetFocused(False)
            _web.CoreWebView2.Reload()
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is COMException
            RaiseEvent LogMessage(Me, $"[注意] [ライブ] 読み込み直せませんでした: {ex.Message}")
        End Try
    End Sub

    Private Sub SetFocused(isOn As Boolean)
        ' This only updates the flag and the button. The page-side state is changed by the script
        ' in SetFocusAsync.
        _focused = isOn
        _focusButton.Text = If(isOn, "元に戻す", "映像だけ")
        _focusButton.ForeColor = If(isOn, Theme.AccentColor, Theme.TextColor)
    End Sub

    Private Function ToggleFocusAsync() As Task
        ' Passing quiet=False means a click with no video on the page is logged for the user.
        Return SetFocusAsync("toggle", False)
    End Function

    ''' <summary>ユーザー操作なしの自動再生を許す環境を、設定フォルダの WebView2 に作って共有する（失敗していたら作り直す）。</summary>
    Friend Shared Function GetEnvironmentAsync() As Task(Of CoreWebView2Environment)
        ' An existing task, whether finished or still running, is reused. A new one is built only
        ' when there is none or the last attempt faulted.
        If _environment Is Nothing OrElse _environment.IsFaulted Then
            ' This flag allows StartVideoScript's play() call and the autoplay of the stream to
            ' run without a user gesture.
            Dim options As New CoreWebView2EnvironmentOptions("--autoplay-policy=no-user-gesture-required")
            ' A Nothing browser folder uses the installed runtime. User data goes into a
            ' "WebView2" folder under the settings directory.
            _environment = CoreWebView2Environment.CreateAsync(Nothing, IO.Path.Combine(LanlaVo.Core.Infrastructure.AppPaths.SettingsDirectory, NameOf(WebView2)), options)
        End If
        Return _environment
    End Function

    ''' <summary>WebView2 がスクリプトの結果に返す JSON（文字列は引用符に包まれている）を素の文字列にする。</summary>
    Private Shared Function ReadString(json As String) As String
        Try
            ' ExecuteScriptAsync returns JSON, so "\"playing\"" becomes playing. A Nothing,
            ' non-string or malformed result becomes "", which none of the callers' states match.
            Using doc = System.Text.Json.JsonDocument.Parse(If(json, ""))
                Return If(doc.RootElement.ValueKind = System.Text.Json.JsonValueKind.String, doc.RootElement.GetString(), "")
            End Using
        Catch ex As System.Text.Json.JsonException
            Return ""
        End Try
    End Function

    ''' <summary>WebView2 のプロセスが落ちた。ブラウザのプロセスごと落ちたなら WebView2 を作り直し、表示を開き直す。</summary>
    Private Sub OnProcessFailed(kind As CoreWebView2ProcessFailedKind)
        If _web Is Nothing Then Exit Sub
        RaiseEvent LogMessage(Me, $"[注意] ライブ映像の表示が止まったので開き直します（{kind}）。")
        ' If the browser process exited, both the control and the shared environment are unusable,
        ' so both are discarded and the next Sync rebuilds them. For other failure kinds the
        ' control is kept and only reloaded.
        If kind = CoreWebView2ProcessFailedKind.BrowserProcessExited Then
            _body.Controls.Remove(_web)
            _web.Dispose()
            _web = Nothing
            _environment = Nothing 'WebView2 と一緒に建て直す
        End If
        ' While the video is wanted, resetting _shown makes Sync navigate again. While it is not
        ' wanted, Sync finds the two equal and does nothing.
        _shown = False
        Sync()
    End Sub

    Private Sub OnWebProcessFailed(s As Object, e As CoreWebView2ProcessFailedEventArgs)
        ' BeginInvoke queues the handling on the UI message loop, so the WebView is disposed only
        ' after this event handler has returned.
        BeginInvoke(New Action(Sub() OnProcessFailed(e.ProcessFailedKind)))
    End Sub

    Private Sub OnWebNavigationStarting(s As Object, e As CoreWebView2NavigationStartingEventArgs)
        ' Any navigation, including ones started by the page itself, drops the focused state
        ' because the new document has no injected style.
        SetFocused(False)
    End Sub

    ''' <summary>再生が始まるまで聞き続け、始まったら映像を枠いっぱいに広げる。</summary>
    Private Async Function EnsurePlayingAsync() As Task
        ' Incrementing the generation makes any earlier loop stop at its next check, so only the
        ' newest page load keeps polling.
        _playGeneration += 1
        Dim generation = _playGeneration
        Dim startedAt = DateTime.UtcNow
        Dim reportedUnavailable = False
        Dim state = ""
        Do
            Try
                ' The wait before each check is 2 s normally, 5 s after a click ("started") so the
                ' player has time to start, and 10 s while nothing is streaming ("unavailable").
                Await Task.Delay(If(state = "started", 5000, If(state = "unavailable", 10000, 2000)))
                ' The loop stops if it has been superseded, the video is no longer wanted, or the
                ' WebView is gone.
                If generation <> _playGeneration OrElse Not _wanted OrElse _web?.CoreWebView2 Is Nothing Then Return
                ' The script returns "waiting" when there is no player area or no video yet,
                ' "unavailable" when an overlay shows no stream, "playing", "started" after
                ' clicking the play toggle or calling play(), or "error:" followed by the message.
                state = ReadString(Await _web.CoreWebView2.ExecuteScriptAsync(StartVideoScript))
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
                Return
            End Try
            If state = "playing" Then
                RaiseEvent LogMessage(Me, "[ライブ] グリーンチャンネル（無料版）の再生を始めました。")
                ' quiet=True so that a missing video element at this point is not logged.
                Await SetFocusAsync("on", True)
                Return
            End If
            If state = "unavailable" AndAlso Not reportedUnavailable Then
                reportedUnavailable = True
                RaiseEvent LogMessage(Me, "[ライブ] いまは映像が配信されていません（配信が始まったら、自動で再生します）。")
            End If
            ' After 5 minutes without playback the page is reloaded. The NavigationCompleted from
            ' the reload starts a fresh loop, so polling continues in 5-minute cycles.
            If DateTime.UtcNow - startedAt > TimeSpan.FromMinutes(5) Then
                Reload()
                Return
            End If
        Loop
    End Function

    Private Async Function SetFocusAsync(mode As String, quiet As Boolean) As Task
        If _web?.CoreWebView2 Is Nothing Then Return
        Try
            ' MODE is replaced textually. The script stores its state in window.__oeFocus, so "on"
            ' is idempotent and "toggle" on an active state removes the style and class and
            ' returns "off". It prefers the player's .video-js element, otherwise the video with
            ' the largest on-screen area, and returns "novideo" if there is none.
            Dim result = ReadString(Await _web.CoreWebView2.ExecuteScriptAsync(FocusScriptTemplate.Replace("MODE", mode)))
            If result = "on" Then
                SetFocused(True)
            ElseIf result = "off" Then
                SetFocused(False)
            Else
                ' "novideo" or an unreadable result leaves the page unfocused, so the button is
                ' reset to match.
                SetFocused(False)
                If Not quiet Then
                    RaiseEvent LogMessage(Me, "[ライブ] 広げられる映像が見つかりませんでした（映像が出てから押してください）。")
                End If
            End If
        Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is COMException
        End Try
    End Function

    ''' <summary>映したいかどうか（_wanted）に表示を合わせる。必要なら WebView2 を作る。</summary>
    Private Async Sub Sync()
        Try
            ' There is nothing to do once the runtime is known to be missing or when the display
            ' already matches the wish.
            If _unavailable OrElse _wanted = _shown Then Return
            If _web Is Nothing Then
                ' A WebView is never created just to hide it. _initializing stops a second call
                ' from creating another one while this Async Sub is waiting.
                If Not _wanted OrElse _initializing Then Return
                _initializing = True
                Try
                    Await CreateWebAsync()
                Finally
                    _initializing = False
                End Try
                ' The WebView is still Nothing here when the runtime is missing; CreateWebAsync
                ' has already shown the guidance.
                If _web Is Nothing Then Return
            End If
            ' This is checked again because _wanted may have changed during the await.
            If _wanted = _shown Then Return
            _shown = _wanted
            SetFocused(False)
            ' Hiding navigates to about:blank, which unloads the live page and stops the stream
            ' instead of leaving it playing behind the placeholder.
            _web.CoreWebView2.Navigate(If(_wanted, "https://sp.gch.jp/jra", "about:blank"))
            _web.Visible = _wanted
            _placeholder.Visible = Not _wanted
        Catch ex As Exception
            RaiseEvent LogMessage(Me, $"[注意] ライブ映像を表示できませんでした: {ex.Message}")
        End Try
    End Sub

    Private Async Function CreateWebAsync() As Task
        Dim web As New WebView2 With {
            .Dock = DockStyle.Fill,
            .DefaultBackgroundColor = Theme.PanelColor,
            .Visible = False
        }
        Try
            Dim environment = Await GetEnvironmentAsync()
            _body.Controls.Add(web)
            ' This puts the WebView in front of the placeholder that shares _body.
            web.BringToFront()
            Await web.EnsureCoreWebView2Async(environment)
        ' Without the native WebView2Loader.dll (not on Windows) there is no runtime either.
        Catch ex As Exception When TypeOf ex Is WebView2RuntimeNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' When the runtime is missing, the control is discarded and _unavailable stays True
            ' for the life of the panel, so Sync never retries.
            web.Dispose()
            _unavailable = True
            _placeholder.Text = "この PC には WebView2 ランタイム（Edge）がないため、ここにライブを映せません。ブラウザでグリーンチャンネルWeb 無料版（https://sp.gch.jp/jra）をご覧ください。"
            _placeholder.Visible = True
            RaiseEvent LogMessage(Me, "[注意] WebView2 ランタイムが見つからないため、ライブ映像を画面の中に映せません。")
            Return
        Catch
            ' For other failures the control is removed and the error is passed up. _web stays
            ' Nothing, so a later Sync can try again.
            _body.Controls.Remove(web)
            web.Dispose()
            Throw
        End Try
        With web.CoreWebView2.Settings
            .AreDevToolsEnabled = False
            .IsStatusBarEnabled = False
        End With
        AddHandler web.CoreWebView2.ProcessFailed, AddressOf OnWebProcessFailed
        AddHandler web.CoreWebView2.NavigationStarting, AddressOf OnWebNavigationStarting
        AddHandler web.CoreWebView2.NavigationCompleted, AddressOf OnWebNavigationCompleted
        ' The field is assigned only after initialisation succeeded and the handlers are attached,
        ' so other methods see either Nothing or a ready CoreWebView2.
        _web = web
        ' This applies a mute choice that was made before the WebView existed.
        ApplyMute()
    End Function

    Public Sub New()
        Padding = New Padding(0, 4, 0, 4)
        BackColor = Theme.BgColor

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = HeaderHeight}
        _title.Dock = DockStyle.Fill
        _title.Font = Theme.UiFontBold
        _title.ForeColor = Theme.TextColor
        _title.TextAlign = ContentAlignment.MiddleLeft
        _title.AutoEllipsis = True

        ' Each tuple holds the button, its caption, its width in px and its tooltip.
        Dim buttons = {
            (_popOutButton, "別ウィンドウ", 82, "グリーンチャンネルを、大きさを変えられる別のウィンドウでも開きます"),
            (_reloadButton, "再読込", 56, "グリーンチャンネルの画面を読み込み直します（映像が止まったときに）"),
            (_homeButton, "トップ", 52, "グリーンチャンネルWeb 無料版のライブの画面を開き直します"),
            (_muteButton, "消音", 48, "音を消します（もう一度押すと戻ります）"),
            (_focusButton, "映像だけ", 66, "ページの中の映像を、この枠いっぱいに広げます（もう一度押すと戻ります）")
        }
        For Each b In buttons
            b.Item1.Text = b.Item2
            b.Item1.Size = New Size(b.Item3, 24)
            b.Item1.Dock = DockStyle.Right
            Theme.StyleButton(b.Item1, Nothing)
            b.Item1.Font = Theme.SmallFont
            _tip.SetToolTip(b.Item1, b.Item4)
        Next
        AddHandler _focusButton.Click, Async Sub(s, e) Await ToggleFocusAsync()
        AddHandler _muteButton.Click, Sub(s, e) ToggleMute()
        AddHandler _homeButton.Click, Sub(s, e) Navigate("https://sp.gch.jp/jra")
        AddHandler _reloadButton.Click, Sub(s, e) Reload()
        AddHandler _popOutButton.Click, Sub(s, e) RaiseEvent PopOutRequested(Me, EventArgs.Empty)
        header.Controls.Add(_title)
        ' WinForms docks controls starting from the one added last. The first tuple (pop-out)
        ' therefore sits at the far right, and _title, added first, fills the remaining space.
        For Each b In Enumerable.Reverse(buttons)
            header.Controls.Add(b.Item1)
        Next

        _body.Dock = DockStyle.Fill
        _body.BackColor = Theme.PanelColor
        _placeholder.Dock = DockStyle.Fill
        _placeholder.TextAlign = ContentAlignment.MiddleCenter
        _placeholder.ForeColor = Theme.FaintColor
        _placeholder.Font = Theme.SmallFont
        _body.Controls.Add(_placeholder)

        _betsPanel.Dock = DockStyle.Bottom
        _betsPanel.Padding = New Padding(8, 6, 8, 6)
        _betsPanel.BackColor = Theme.RaisedColor
        _betsPanel.Visible = False
        For Each l In {_betsLabel, _resultLabel}
            l.Dock = DockStyle.Top
            l.AutoSize = False
            l.AutoEllipsis = True
        Next
        _betsLabel.Font = Theme.UiFont
        _betsLabel.ForeColor = Theme.TextColor
        _resultLabel.Font = Theme.UiFontBold
        _betsPanel.Controls.Add(_resultLabel)
        ' _betsLabel is added last, so it docks first and appears above _resultLabel.
        _betsPanel.Controls.Add(_betsLabel)

        Controls.Add(_body)
        Controls.Add(_betsPanel)
        ' The header is added last so that it takes the top, the bets panel takes the bottom, and
        ' _body fills the space between them.
        Controls.Add(header)
        UpdateButtons()
    End Sub

    Private Async Sub OnWebNavigationCompleted(s As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' Only successful loads while the video is wanted start polling. The about:blank load used
        ' for hiding runs with _wanted False and is skipped.
        If e.IsSuccess AndAlso _wanted Then
            Await EnsurePlayingAsync()
        End If
    End Sub
End Class
