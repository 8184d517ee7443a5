' Drives the left-hand card where a purchase strategy is drafted. Typed text reaches a draft in
' one of two ways: through the relay in RunAiAsync, or by copy and paste with another chat AI
' through CopyManualPrompt and then PasteManualAnswer. Every accepted result lands in _draft
' through AcceptDraft. UpdateMode and RenderDraft read the shared state (_draft, _editTarget,
' _draftImported, _busy and the feature lock), so every path that changes that state calls them
' afterwards. ApplyBoxes must run before a draft is sent, validated or saved, because the name and
' amount boxes are edited apart from the draft object.
Imports System.Runtime.InteropServices
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Updates

Partial Friend NotInheritable Class StrategyForm
    Inherits Form

    ''' <summary>
    ''' Shrinks the size and minimum size to the target screen's working area, then centres on the
    ''' owner's bounds, or on the working area under the cursor when there is no owner or it is
    ''' minimised. Example: an owner at 0,0 sized 1920×1080 and a 1360×960 window give x = 280 and y
    ''' = 60. The final Math.Max and Math.Min then keep the whole window inside the working area.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' 主画面のまん中へ出す（既定の置き方だと、主画面を塞ぐ）
        Dim ownerArea As Rectangle = If(Me.Owner IsNot Nothing AndAlso Me.Owner.WindowState <> FormWindowState.Minimized, Me.Owner.Bounds, Screen.FromPoint(Windows.Forms.Cursor.Position).WorkingArea)
        Dim area As Rectangle = Screen.FromRectangle(ownerArea).WorkingArea
        ' MinimumSize is lowered first; otherwise the 1120×820 minimum set in the constructor
        ' would push a smaller Size back up on small screens.
        MinimumSize = New Drawing.Size(Math.Min(MinimumSize.Width, area.Width), Math.Min(MinimumSize.Height, area.Height))
        Size = New Drawing.Size(Math.Min(Width, area.Width), Math.Min(Height, area.Height))
        Dim x As Integer = ownerArea.Left + (ownerArea.Width - Width) \ 2
        Dim y As Integer = ownerArea.Top + (ownerArea.Height - Height) \ 2
        Location = New Point(Math.Max(area.Left, Math.Min(x, area.Right - Width)), Math.Max(area.Top, Math.Min(y, area.Bottom - Height)))
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The auto-status timer runs only from here until OnFormClosing lets the close go ahead.
        ' LoadUsageAsync is not awaited, so the window appears without waiting for the network.
        _timer.Start()
        LoadUsageAsync()     ' 残りの回数を出す
    End Sub

    ''' <summary>窓を閉じるとき、AI が作っているあいだは閉じさせない（結果を受け止める所がない）。
    ''' 保存していない案があるときは、聞いてから閉じる。</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' A FormClosing handler reached through MyBase may already have cancelled; then neither
        ' the questions nor the cleanup below run.
        If e.Cancel Then Return
        If _busy Then
            e.Cancel = True
        ElseIf _draft IsNot Nothing AndAlso _editTarget Is Nothing AndAlso e.CloseReason = CloseReason.UserClosing Then
            If MessageBox.Show(Me, If(_draftImported <> "", "読み込んだ買い方を", "AI が作った案を") & "、まだ保存していません。保存せずに閉じますか？",
                               Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
            End If
        End If
        ' The timer is stopped and the store handler removed only when the close really goes
        ' ahead. Otherwise the store's Changed event would keep referring to this form.
        If e.Cancel Then Return
        _timer.Stop()
        RemoveHandler _store.Changed, AddressOf OnStoreChanged
    End Sub

    ''' <summary>今の状態（準備中・直している・読み込んだ・AI の案・なし）に合わせて、見出し・案内・ボタンを切り替える。</summary>
    Private Sub UpdateMode()
        ' In locked builds every input and button is disabled, and the method returns before the
        ' enabling block below, so nothing turns them back on.
        If FeatureLock.StrategyCreationLocked Then
            ' 「準備中」の版では案を作らせない
            _newHeading.SetTitle("新しく作る", "準備中", Nothing, Nothing)
            _guide.Text = "買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。" & Environment.NewLine &
                          "準備ができしだい、アップデートでお知らせします。"
            _input.SetPlaceholder("例：1番人気の単勝を毎レース100円")
            _input.ScrollBars = ScrollBars.None
            _draftTitle.Text = "AI が作った案"
            _aiButton.Text = "AI で作る"
            _discardButton.Text = "やめる"
            For Each c As Control In New Control() {_aiButton, _exampleButton, _manualButton, _input, _nameBox, _amountBox, _saveButton, _discardButton}
                c.Enabled = False
            Next
            Return
        End If
        Dim hasDraft As Boolean = _draft IsNot Nothing
        ' Editing is checked first, so an edit shows the edit texts even though _draft is also set
        ' then.
        If _editTarget IsNot Nothing Then
            _newHeading.SetTitle($"「{_editTarget.Name}」を直す", "", Nothing, Nothing)
            _guide.Text = "名前と1点の金額は、下の欄でそのまま直せます（AI は使いません）。" & Environment.NewLine &
                          "条件や買い目を変えるときは、どう直すかを文章で書いて「AI で直す」を押してください。"
            _input.SetPlaceholder("例：1点を300円にして、阪神のレースも対象にする")
            _draftTitle.Text = "直しているところ（保存するまでは、もとのままです）"
        ElseIf hasDraft AndAlso _draftImported <> "" Then
            _newHeading.SetTitle("新しく作る", "共有の買い方を確かめる", LightTheme.BlueChipBack, LightTheme.BlueChipText)
            _guide.Text = "ほかの人から受け取った買い方です。どのレースで・どの馬を・どの馬券で・いくら買うかを、下でよく確かめてください。" & Environment.NewLine &
                          "よければ「保存する」を押してください（OFF で保存します）。直すときは、どう直すかを文章で書いて「AI で直す」を押してください。"
            _input.SetPlaceholder("例：1点を100円にして、芝のレースだけにする")
            _draftTitle.Text = "読み込んだ買い方（保存するまでは、何も買いません）"
        ElseIf hasDraft Then
            _newHeading.SetTitle("新しく作る", "AI の案を確かめる", LightTheme.BlueChipBack, LightTheme.BlueChipText)
            _guide.Text = "下の案を確かめて、よければ「保存する」を押してください。" & Environment.NewLine &
                          "違うところがあれば、どう直すかを文章で書いて「AI で直す」を押してください。"
            _input.SetPlaceholder("例：相手は2〜6番人気にして。牝馬限定のレースは買わない")
            _draftTitle.Text = "AI が作った案（保存するまでは、何も買いません）"
        Else
            _newHeading.SetTitle("新しく作る", "", Nothing, Nothing)
            _guide.Text = "どのレースで、どの馬を、どの馬券で、いくら買うかを、ふつうの文章で書いて「AI で作る」を押してください。" & Environment.NewLine &
                          "AI がアプリ用の買い方にします。書き方に迷ったら「例文」を見てください。"
            _input.SetPlaceholder("例：中山の芝のレースで、1番人気から2〜5番人気へ馬連ながし。1点100円。")
            _draftTitle.Text = "AI が作った案"
        End If
        ' Enable states depend only on _busy and on whether a draft exists. While _busy every
        ' control is off, so neither a second request nor a save can start mid-run.
        _aiButton.Text = If(_busy, "AI が作成中…", If(hasDraft, "AI で直す", "AI で作る"))
        _aiButton.Enabled = Not _busy
        _exampleButton.Enabled = Not _busy
        _manualButton.Enabled = Not _busy
        _input.Enabled = Not _busy
        _nameBox.Enabled = hasDraft AndAlso Not _busy
        _amountBox.Enabled = hasDraft AndAlso Not _busy
        _saveButton.Enabled = hasDraft AndAlso Not _busy
        ' やめるは、案があるときも、文章を書きかけのときも使える
        _discardButton.Enabled = (hasDraft OrElse _input.TextLength > 0) AndAlso Not _busy
        _discardButton.Text = If(_editTarget IsNot Nothing, "直すのをやめる", "やめる")
    End Sub

    ' 選んだ例文を文章の欄にそのまま入れる
    Private Sub ShowExampleMenu()
        ' The one _menu is cleared and refilled on each use; it serves the example, manual, mode
        ' and share menus in turn.
        _menu.Items.Clear()
        For Each example As String In Examples
            LightTheme.AddMenuItem(_menu, example, Sub()
                                                       _input.Text = example
                                                       _input.Focus()
                                                       ' Called after filling the box because the discard
                                                       ' button's state depends on the input length, which
                                                       ' is only read when UpdateMode runs.
                                                       UpdateMode()
                                                   End Sub, True)
        Next
        ' Opens just below the button's left edge.
        _menu.Show(_exampleButton, New Point(0, _exampleButton.Height))
    End Sub

    Private Sub ShowManualMenu()
        _menu.Items.Clear()
        LightTheme.AddMenuItem(_menu, "① 指示文をコピーする（お使いの AI のチャットに貼り付けて送ります）", AddressOf CopyManualPrompt, True)
        LightTheme.AddMenuItem(_menu, "② AI の返事を貼り付ける（返事をコピーしてから、ここを押します）", AddressOf PasteManualAnswer, True)
        _menu.Items.Add(New ToolStripSeparator())
        LightTheme.AddMenuItem(_menu, "「AI で作る」の回数を使い切ったときや、お使いの AI で作りたいときの方法です", Nothing, False)
        _menu.Show(_manualButton, New Point(0, _manualButton.Height))
    End Sub

    ' 回数を使わない方法で AI へ渡す指示文をつくる（一度作った案を直すときは、今の案を添える）
    Private Sub CopyManualPrompt()
        ' Returns silently in locked builds, where UpdateMode has already disabled the button.
        If FeatureLock.StrategyCreationLocked Then Return
        Dim request As String = _input.Text.Trim()
        If request = "" Then
            MessageBox.Show(Me, "先に、買い方（または、どう直すか）を文章で書いてください。", Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Name and amount edits are copied into the draft first, so the prompt built from _draft
        ' carries them; _draft is Nothing for a first request.
        ApplyBoxes()
        Try
            ' ExternalException is raised when the clipboard cannot be opened, for example while
            ' another process holds it.
            Clipboard.SetText(StrategyPrompt.BuildManualPrompt(request, _draft))
        Catch ex As ExternalException
            MessageBox.Show(Me, "クリップボードにコピーできませんでした。もう一度お試しください。", Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Remembered only after the copy succeeded, so PasteManualAnswer pairs the answer with the
        ' request that went into the prompt, even if the input box changes meanwhile.
        _manualText = request
        MessageBox.Show(Me, "指示文をコピーしました。" & Environment.NewLine & Environment.NewLine &
                        "1. お使いの AI（Claude など）のチャットに貼り付けて、送ってください。" & Environment.NewLine &
                        "2. 返ってきた返事（{ から } まで）をコピーしてください。" & Environment.NewLine &
                        "3. この画面の「回数を使わない方法」→「② AI の返事を貼り付ける」を押してください。",
                        Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' 回数を使わない方法で貼り付けた返事を、案に直す
    Private Sub PasteManualAnswer()
        If FeatureLock.StrategyCreationLocked Then Return
        ' Stays empty when the clipboard has no text or cannot be read. The empty string is still
        ' passed on, and any failure FromPastedText reports is shown below.
        Dim pasted As String = ""
        Try
            If Clipboard.ContainsText() Then
                pasted = Clipboard.GetText()
            End If
        Catch ex As Exception When TypeOf ex Is ExternalException OrElse TypeOf ex Is Runtime.Serialization.SerializationException   ' Mono, when the owner answers formats it did not offer
        End Try
        ApplyBoxes()
        ' Prefers the request stored by CopyManualPrompt and falls back to the current input when
        ' no request has been stored.
        Dim request As String = If(_manualText <> "", _manualText, _input.Text.Trim())
        Dim res As StrategyAiResult = StrategyAiClient.FromPastedText(pasted, request, _draft, _clock.Now)
        If Not res.Ok Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Cleared only on success, so a failed paste can be retried against the same request.
        _manualText = ""
        AcceptDraft(res.Strategy, "")
    End Sub

    ' AI の中継先のアドレス（設定に入っていれば、そのアドレス）
    Private Function RelayUrl() As String
        ' A blank or whitespace setting falls back to the built-in relay address; a set value is
        ' trimmed before use.
        Dim url As String = _settings.Strategy.RelayUrl
        If Not String.IsNullOrWhiteSpace(url) Then
            Return url.Trim()
        End If
        Return "https://relay.example/horse/api/strategy.php"
    End Function

    ' 案として取り込む。共有から読み込んだとき（imported）は読み込み元を覚える
    Private Sub AcceptDraft(s As PurchaseStrategy, Optional imported As String = "")
        ' Single entry point for drafts from the relay, the manual paste and imports. An empty
        ' imported value marks an AI draft, which UpdateMode and the close and discard prompts use
        ' to pick their wording.
        _draft = s
        ' Nothing becomes "", so the <> "" checks elsewhere stay valid.
        _draftImported = If(imported, "")
        _input.Clear()
        _nameBox.Text = s.Name
        ' Rounds the amount down to whole hundreds and clamps it to the box range 100–400000. For
        ' example, 250 becomes 200; 50 becomes 0 and then 100; 500000 becomes 400000.
        _amountBox.Value = Math.Max(_amountBox.Minimum, Math.Min(_amountBox.Maximum, New Decimal((s.AmountYen \ 100) * 100)))
        UpdateMode()
        RenderDraft()
    End Sub

    ' 名前と 1 点の金額の欄を、案へ移す
    Private Sub ApplyBoxes()
        If _draft Is Nothing Then Return
        ' An empty name box leaves the draft's name unchanged; SaveDraft rejects an empty name
        ' itself before calling this.
        If _nameBox.Text.Trim() <> "" Then
            _draft.Name = _nameBox.Text.Trim()
        End If
        ' The box range 100–400000 always fits in an Integer.
        _draft.AmountYen = CInt(_amountBox.Value)
    End Sub

    ''' <summary>
    ''' Rebuilds the preview from scratch: the locked notice, the empty-state help, or the draft.
    ''' For the draft, validation problems are shown instead of the race evaluation.
    ''' </summary>
    Private Sub RenderDraft()
        _draftBox.Clear()
        If FeatureLock.StrategyCreationLocked Then
            Add(_draftBox, "買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。", LightTheme.WarnStrongColor, True)
            Add(_draftBox, "準備ができしだい、アップデートでお知らせします。")
            Add(_draftBox, "")
            Add(_draftBox, "・買い方（どのレースで・どの馬を・どの馬券で・いくら買うか）を文章で伝えると、AI がアプリ用の買い方にする機能です。")
            Add(_draftBox, "・作った買い方は、購入せずに判定だけを試す「テスト」と、実際に購入する「ON」を選べるようになります。")
        ElseIf _draft Is Nothing Then
            Add(_draftBox, "ここに、AI が作った買い方の中身が出ます。", LightTheme.MutedColor)
            Add(_draftBox, "")
            Add(_draftBox, "・AI を使うのは、作るとき・直すときだけです。レースの日の判定は、アプリの中だけで行います。", LightTheme.MutedColor)
            Add(_draftBox, "・保存しても、右の一覧で ON にして、メイン画面の「自動購入」を開始するまでは、何も買いません。", LightTheme.MutedColor)
            Add(_draftBox, "・右の一覧で「テスト」にすると、購入せずに、本番と同じ判定だけを試せます（当たり外れも出ます）。", LightTheme.MutedColor)
            Add(_draftBox, "・ほかの人から受け取った買い方は、右の「共有 ▾」→「共有された買い方を読み込む」で取り込めます。", LightTheme.MutedColor)
            Add(_draftBox, "・右上の「みんなの買い方」で、ほかの人が投稿した買い方を見て、取り込めます。", LightTheme.MutedColor)
        Else
            WriteStrategy(_draftBox, _draft, StrategyValidator.Validate(_draft))
        End If
        FinishBox(_draftBox)
    End Sub

    Private Sub SaveDraft()
        If _draft Is Nothing OrElse FeatureLock.StrategyCreationLocked Then Return
        If _nameBox.Text.Trim() = "" Then
            MessageBox.Show(Me, "名前を入れてください。", Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            _nameBox.Focus()
            Return
        End If
        ApplyBoxes()
        ' Validated after ApplyBoxes, so the values checked are the ones shown in the boxes.
        Dim problems As List(Of String) = StrategyValidator.Validate(_draft)
        ' The dialog lists at most six problems; the re-rendered preview shows them all.
        If problems.Count > 0 Then
            RenderDraft()
            MessageBox.Show(Me, "このままでは保存できません。" & Environment.NewLine & Environment.NewLine &
                            String.Join(Environment.NewLine, problems.Take(6).Select(Function(p) "・" & p)) &
                            Environment.NewLine & Environment.NewLine &
                            "足りないところを文章で書いて、「AI で直す」を押してください。",
                            Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' New and imported drafts, and edited strategies that were not in Test, are saved as Off;
        ' only Test survives an edit. Editing an ON strategy therefore switches it off, and the
        ' log line below says so.
        Dim previous As StrategyMode = If(_editTarget Is Nothing, StrategyMode.Off, _editTarget.Mode)
        _draft.Mode = If(previous = StrategyMode.Test, StrategyMode.Test, StrategyMode.Off)
        Try
            ' Only IO and access errors are caught; then the draft and edit state stay as they
            ' were for another try.
            _store.Save(_draft, _clock.Now)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, "保存できませんでした: " & ex.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        _log(String.Format("買い方「{0}」を保存しました（{1}）。", _draft.Name, If(_draft.Mode = StrategyMode.Test, "テストのまま", "OFF")) &
             If(previous = StrategyMode.Buy, "直す前は ON でした。中身を確かめてから、もう一度 ON にしてください。", ""))
        ' The id is read before _draft is cleared, so ReloadList can reselect the saved row.
        Dim savedId As String = _draft.FileId
        _draft = Nothing
        _draftImported = ""
        _editTarget = Nothing
        _nameBox.Clear()
        _input.Clear()
        UpdateMode()
        RenderDraft()
        ReloadList(savedId)
    End Sub

    Private Sub Discard()
        ' OrElse short-circuits the question. It is skipped when there is no draft, where only
        ' typed text is cleared, and while editing, where the stored original stays untouched;
        ' only an unsaved new or imported draft asks first.
        If _draft Is Nothing OrElse _editTarget IsNot Nothing OrElse
           MessageBox.Show(Me, If(_draftImported <> "", "読み込んだ買い方を捨てますか？（保存していません）", "AI が作った案を捨てますか？（保存していません）"),
                           Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            _draft = Nothing
            _draftImported = ""
            _editTarget = Nothing
            _manualText = ""
            _nameBox.Clear()
            _input.Clear()
            UpdateMode()
            RenderDraft()
        End If
    End Sub

    ''' <summary>
    ''' Status "limit" shows the count in the strong warning colour; an empty usage text clears the
    ''' label.
    ''' </summary>
    Private Sub ShowUsage(res As StrategyAiResult)
        Dim usageText As String = res.UsageText()
        _usage.ForeColor = If(res.Status = "limit", LightTheme.WarnStrongColor, LightTheme.MutedColor)
        _usage.Text = If(usageText = "", "", "「AI で作る」の回数: " & usageText)
    End Sub

    ''' <summary>
    ''' Started from the button's Async Sub. _busy is set before the await, and UpdateMode then
    ''' disables every control, so no second request, save, discard or edit can change _draft while
    ''' the relay call runs.
    ''' </summary>
    Private Async Function RunAiAsync() As Task
        If _busy OrElse FeatureLock.StrategyCreationLocked Then Return
        Dim request As String = _input.Text.Trim()
        If request = "" Then
            MessageBox.Show(Me, If(_draft Is Nothing, "買い方を文章で書いてください（「例文」も参考にしてください）。", "どう直すかを文章で書いてください。"), Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            _input.Focus()
            Return
        End If
        ApplyBoxes()
        _busy = True
        UpdateMode()
        _usage.ForeColor = LightTheme.AccentColor
        _usage.Text = "AI が作っています…（10〜30秒ほどかかります）"
        Dim res As StrategyAiResult
        Try
            ' The current draft, possibly Nothing, is sent along with the request text; there is
            ' no cancellation, so the call runs to completion.
            res = Await StrategyAiClient.GenerateAsync(Http, LicenseManager.HardwareId, _settings.License.Key, AppVersion.ToDisplay(AppUpdate.CurrentVersion), request, _draft, _clock.Now, Threading.CancellationToken.None, RelayUrl(), LicenseManager.AdminToken)
        Catch ex As Exception
            res = New StrategyAiResult With {.Status = "error", .Message = "AI で作れませんでした: " & ex.Message}
        End Try
        _busy = False
        ' If the form was disposed during the wait, nothing else is touched.
        If IsDisposed Then Return
        ' Usage is shown for both success and failure, so a used-up count appears even when
        ' generation fails.
        ShowUsage(res)
        If Not res.Ok Then
            UpdateMode()
            _log(String.Format("[注意] AI で買い方を作れませんでした: {0}", res.Message))
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            _log(String.Format("AI が買い方の案を作りました: 「{0}」{1}", res.Strategy.Name, If(res.UsageText() = "", "", "（" & res.UsageText() & "）")))
            AcceptDraft(res.Strategy, "")
        End If
    End Function

    ''' <summary>
    ''' Runs once from OnShown without being awaited. If an AI run is in progress when the answer
    ''' arrives, the label keeps the progress text; RunAiAsync shows the usage itself. Failures
    ''' leave the label empty.
    ''' </summary>
    Private Async Function LoadUsageAsync() As Task
        If FeatureLock.StrategyCreationLocked Then Return
        Try
            Dim res As StrategyAiResult = Await StrategyAiClient.GetUsageAsync(Http, LicenseManager.HardwareId, _settings.License.Key, AppVersion.ToDisplay(AppUpdate.CurrentVersion), Threading.CancellationToken.None, RelayUrl(), LicenseManager.AdminToken)
            If Not IsDisposed AndAlso Not _busy Then
                ShowUsage(res)
            End If
        Catch ex As Exception
            ' 回数が出せないときは、表示しないだけ
        End Try
    End Function

    ''' <summary>
    ''' Builds the left card. The controls are fields, so UpdateMode, AcceptDraft and the rest can
    ''' reach them later.
    ''' </summary>
    Private Function BuildNewCard() As Control
        Dim card As New LightCard With {.Dock = DockStyle.Fill, .Padding = New Padding(24)}
        _newHeading.Height = Math.Max(32, LineHeight(LightTheme.HeadingFont) + 4)
        Description(_guide, "")
        _input.Multiline = True
        _input.AcceptsReturn = True
        _input.ScrollBars = ScrollBars.Vertical
        _input.BorderStyle = BorderStyle.None
        _input.Font = LightTheme.BodyFont
        _input.ForeColor = LightTheme.TextColor
        ' The request is capped at 2000 characters and the name at 40.
        _input.MaxLength = 2000
        Dim inputField As New LightField(_input, True, Nothing, New Padding(14, 12, 4, 12), True) With {.Height = 120}
        ' ButtonHeight(10) is one body line plus 22 pixels. All three buttons share it so they
        ' line up in the row.
        Dim aiRowHeight As Integer = ButtonHeight(10)
        Dim aiRow As New FlowLayoutPanel With {.Height = aiRowHeight, .WrapContents = False}
        _aiButton.FitPadding = 22
        _aiButton.Text = "AI で作る"
        _exampleButton.FitPadding = 18
        _exampleButton.Text = "例文 ▾"
        _manualButton.FitPadding = 18
        _manualButton.Text = "回数を使わない方法 ▾"
        For Each rowButton As LightButton In New LightButton() {_aiButton, _exampleButton, _manualButton}
            rowButton.Height = aiRowHeight
            aiRow.Controls.Add(rowButton)
        Next
        AddHandler _aiButton.Click, Async Sub(s, e) Await RunAiAsync()
        AddHandler _exampleButton.Click, Sub(s, e) ShowExampleMenu()
        AddHandler _manualButton.Click, Sub(s, e) ShowManualMenu()
        Dim usageGap As Control = Gap(6)
        _usage.AutoSize = False
        _usage.Height = Math.Max(LineHeight(LightTheme.TinyFont), LightTheme.TinyFont.Height) + 2   ' Mono draws no line taller than the label
        _usage.Font = LightTheme.TinyFont
        _usage.ForeColor = LightTheme.MutedColor
        _usage.AutoEllipsis = True
        _usage.UseMnemonic = False
        ' In locked builds the usage line and its gap are hidden, and LoadUsageAsync returns
        ' early.
        usageGap.Visible = Not FeatureLock.StrategyCreationLocked
        _usage.Visible = Not FeatureLock.StrategyCreationLocked
        SubHeading(_draftTitle, "AI が作った案")
        Dim draftField As LightField = ContentField(_draftBox)
        Dim fieldHeight As Integer = Math.Max(40, LineHeight(LightTheme.BodyFont) + 20)
        _nameBox.BorderStyle = BorderStyle.None
        _nameBox.Font = LightTheme.BodyFont
        _nameBox.ForeColor = LightTheme.TextColor
        _nameBox.MaxLength = 40
        Dim nameField As New LightField(_nameBox, False, Nothing, Nothing, True) With {.Size = New Drawing.Size(240, fieldHeight), .Margin = New Padding(0, 0, 20, 0)}
        _amountBox.BorderStyle = BorderStyle.None
        _amountBox.Font = LightTheme.BodyFont
        _amountBox.ForeColor = LightTheme.TextColor
        ' Amounts run from 100 to 400000 yen in steps of 100, the same range AcceptDraft and
        ' StartEdit clamp to.
        _amountBox.Minimum = 100D
        _amountBox.Maximum = 400000D
        _amountBox.Increment = 100D
        _amountBox.ThousandsSeparator = True
        _amountBox.TextAlign = HorizontalAlignment.Right
        Dim amountField As New LightField(_amountBox, False, Nothing, New Padding(10, 0, 10, 0), True) With {.Size = New Drawing.Size(120, fieldHeight), .Margin = New Padding(0, 0, 8, 0)}
        Dim boxRow As New FlowLayoutPanel With {.Height = fieldHeight, .WrapContents = False}
        boxRow.Controls.AddRange(New Control() {RowLabel("名前", fieldHeight), nameField, RowLabel("1点", fieldHeight), amountField, RowLabel("円", fieldHeight)})
        Dim saveRowHeight As Integer = ButtonHeight(11)
        _saveButton.FitPadding = 28
        _saveButton.Text = "保存する"
        _saveButton.Height = saveRowHeight
        AddHandler _saveButton.Click, Sub(s, e) SaveDraft()
        _discardButton.FitPadding = 24
        _discardButton.Text = "やめる"
        _discardButton.Height = saveRowHeight
        AddHandler _discardButton.Click, Sub(s, e) Discard()
        Dim saveNote As WrapLabel = Description(New WrapLabel(), "保存した買い方は OFF で始まります。" & Environment.NewLine & "右の一覧で テスト / ON にします。")
        saveNote.Font = LightTheme.TinyFont
        saveNote.Width = saveNote.LongestLineWidth()
        ' Centres the note vertically in the save row: a 44-pixel row and a 30-pixel note give a
        ' top margin of 7. Math.Max keeps the margin at 0 when the note is taller than the row.
        saveNote.Margin = New Padding(6, Math.Max(0, (saveRowHeight - saveNote.Height) \ 2), 0, 0)
        Dim saveRow As New FlowLayoutPanel With {.Height = saveRowHeight, .WrapContents = False}
        saveRow.Controls.AddRange(New Control() {_saveButton, _discardButton, saveNote})
        ' The draft preview fills the space between the top controls and the two bottom rows, the
        ' name/amount row and the save row.
        Stack(card, New Control() {_newHeading, Gap(6), _guide, Gap(16), inputField, Gap(16), aiRow, usageGap, _usage, Gap(16), _draftTitle, Gap(8)}, draftField, New Control() {Gap(16), boxRow, Gap(16), saveRow})
        Return card
    End Function

End Class
