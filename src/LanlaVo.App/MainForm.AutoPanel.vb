' Builds and drives the bottom auto-purchase panel of the main form. The panel has a header strip
' (title, state text, start/stop button, strategies button), a one-line detail label and a grid of
' strategies. ToggleAuto confirms with the user and checks credentials, then calls SetAutoOn,
' which is the only place here that flips _autoOn and writes the log and audit entry.
' ReloadStrategies refreshes _strategies from the store and stops auto mode once it can no longer
' run. Both reloading and toggling reset _autoCheckedAt to Date.MinValue so the next check starts
' from scratch.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' 自動購入の買い方。

    ' 処理中の無用な読み込みを避ける印。

    ''' <summary>
    ''' 自動購入の欄を作る。名前・状態のラベルが付き、「今日」は幅を固定して数字を右に揃えます。
    ''' </summary>
    Private Function BuildAutoPanel() As Panel
        ' Math.Max keeps the panel at AutoPanelMinHeight or more, even when the saved PanelHeight
        ' is smaller or zero.
        Dim autoPanel As New Panel() With {.Dock = DockStyle.Bottom,
                                           .Height = Math.Max(AutoPanelMinHeight, _settings.Strategy.PanelHeight),
                                           .Padding = New Padding(0, 2, 0, 0),
                                           .BackColor = Theme.BgColor}

        ' 1 行目は一つの帯に、ラベル・状態・操作ボタンを置く。
        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 28}
        Dim titleLabel As New Label() With {.Text = "自動購入",
                                            .AutoSize = True,
                                            .Dock = DockStyle.Left,
                                            .Font = Theme.UiFontBold,
                                            .ForeColor = Theme.AccentColor,
                                            .Padding = New Padding(0, 5, 8, 0)}
        ' 状態は帯の残りを使い、はみ出す分は省略する。
        _autoState.Dock = DockStyle.Fill
        _autoState.Font = Theme.UiFontBold
        _autoState.ForeColor = Theme.DimColor
        _autoState.TextAlign = ContentAlignment.MiddleLeft
        _autoState.AutoEllipsis = True
        ' Docked to the top of autoPanel, so the add order below places it between the header and
        ' the grid.
        _autoDetail.Dock = DockStyle.Top
        _autoDetail.Height = 18
        _autoDetail.Font = Theme.SmallFont
        _autoDetail.ForeColor = Theme.DimColor
        _autoDetail.TextAlign = ContentAlignment.MiddleLeft
        _autoDetail.AutoEllipsis = True

        ' The toggle starts labelled as a start button; nothing in this method changes its text.
        _autoToggle.Text = "▶ 開始"
        _autoToggle.Size = New Size(76, 24)
        _autoToggle.Dock = DockStyle.Right
        Theme.StyleButton(_autoToggle, Theme.AccentColor)
        _autoToggle.Font = Theme.SmallFont
        _toolTip.SetToolTip(_autoToggle, "自動購入を開始・停止します。開始しているあいだだけ、ON の買い方で購入します（起動したときは、いつも停止中です）。" & Environment.NewLine &
                                         "「テスト」の買い方は、開始しているあいだ、判定だけを行います（購入しません。即PAT にも触りません）。")
        ' A single handler serves both start and stop; ToggleAuto reads _autoOn to decide which
        ' one applies.
        AddHandler _autoToggle.Click, Sub(s, e) ToggleAuto()

        Dim strategyButton As New Button() With {
            .Text = "買い方…",
            .Size = New Size(72, 24),
            .Dock = DockStyle.Right
        }
        Theme.StyleButton(strategyButton, Nothing)
        strategyButton.Font = Theme.SmallFont
        _toolTip.SetToolTip(strategyButton, "買い方を作る・OFF / テスト / ON を切り替える画面を開きます。")
        AddHandler strategyButton.Click, Sub(s, e) ShowStrategies()

        ' Docking is laid out from the last-added control first. _autoToggle takes the far right,
        ' then the spacer, then strategyButton, then titleLabel on the left, and _autoState fills
        ' whatever width is left.
        header.Controls.Add(_autoState)
        header.Controls.Add(titleLabel)
        header.Controls.Add(strategyButton)
        header.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 6})   ' ボタンどうしの隙間
        header.Controls.Add(_autoToggle)

        ' 買い方の数だけ行が増えることがあるため縦のスクロールを付ける。
        Theme.StyleGrid(_autoGrid)
        _autoGrid.Dock = DockStyle.Fill
        _autoGrid.MultiSelect = False
        _autoGrid.ShowCellToolTips = True

        _autoGrid.RowTemplate.Height = 26
        _autoGrid.ColumnHeadersHeight = 24
        _autoGrid.ScrollBars = ScrollBars.Vertical
        _autoGrid.DefaultCellStyle.SelectionBackColor = Theme.PanelColor
        ' 「選んでいるレース」はここは収まる幅にしておき、空く幅は下の AutoSizeMode で広げて割く。
        For Each col In {("mode", "状態", 42, False),
                         ("name", "名前", 100, False),
                         ("ticket", "買い方", 90, False),
                         ("now", "選んでいるレース", 110, False),
                         ("today", "今日", 78, True)}
            ' Columns are NotSortable, so clicking a header never reorders the rows.
            Dim c As New DataGridViewTextBoxColumn() With {.Name = col.Item1, .HeaderText = col.Item2, .Width = col.Item3, .SortMode = DataGridViewColumnSortMode.NotSortable}
            ' Item4 is True only for "today", so the day's figures line up on the right.
            If col.Item4 Then c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            c.DefaultCellStyle.Font = Theme.SmallFont
            _autoGrid.Columns.Add(c)
        Next
        ' Only "now" stretches to take the leftover width; the other columns keep their fixed
        ' widths from the tuple list.
        _autoGrid.Columns("now").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        _autoGrid.Columns("name").DefaultCellStyle.Font = Theme.UiFontBold

        ' ダブルクリックで買い方の画面を開く。
        AddHandler _autoGrid.CellDoubleClick, Sub(s, e) ShowStrategies()

        ' The 4-pixel top padding separates the grid from the detail line above it.
        Dim gridPanel = New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 4, 0, 0)}
        gridPanel.Controls.Add(_autoGrid)

        ' 後から加えたものほど先に（上に）並ぶ。
        autoPanel.Controls.Add(gridPanel)
        autoPanel.Controls.Add(_autoDetail)
        autoPanel.Controls.Add(header)
        ' The field keeps a reference to the built panel for code elsewhere in the form.
        _autoPanel = autoPanel
        Return autoPanel
    End Function

    ''' <summary>
    ''' 買い方のファイルを読み直す。中身が変わるので、次の判定はやり直します。開けなくても落とさず、行にその旨を流す。
    ''' </summary>
    Private Sub ReloadStrategies()
        Try
            ' If the store throws an IO or access error, _strategies keeps its previous list and
            ' only a log line is added. Any other exception propagates.
            _strategies = _strategyStore.LoadAll()
        Catch ex As IO.IOException
            AppendLog(_clock.Now, $"[注意] [自動購入] 買い方のファイルを読めませんでした: {ex.Message}")
        Catch ex As UnauthorizedAccessException
            AppendLog(_clock.Now, $"[注意] [自動購入] 買い方のファイルを読めませんでした: {ex.Message}")
        End Try
        ' This is the same Date.MinValue sentinel that SetAutoOn uses, so the next check does not
        ' wait for the previous interval.
        _autoCheckedAt = Date.MinValue

        ' 買い方が無くなったら、動かしたままにしない。
        If _autoOn Then
            ' An empty list also lands here, because Any on an empty list is False.
            If Not _strategies.Any(Function(s) s.Mode <> StrategyMode.Off) Then
                SetAutoOn(False, "ON・テストの買い方が無くなったので、停止しました。")
            ElseIf _strategies.Any(Function(s) s.Mode = StrategyMode.Buy) AndAlso
                 LoadIpatCredentials(False) Is Nothing Then
                ' Only Buy strategies need saved credentials; a test-only set keeps running
                ' without them.
                SetAutoOn(False, "ON の買い方がありますが、即PAT のログイン情報が保存されていません。停止しました。保存してから、もう一度「開始」を押してください。")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the monitor has no race for the key. Otherwise it wraps the race with a
    ''' lookup that returns, for each bet type, the latest history entry for this race.
    ''' </summary>
    Private Function StrategyDataFor(key As RaceKey) As StrategyRaceData
        Dim race = _monitor.GetRace(key)
        If race Is Nothing Then Return Nothing
        Return StrategyRaceData.Create(race, Function(bt) _monitor.History.Latest(key, bt))
    End Function

    ''' <summary>
    ''' 買い方の一覧を開く。既に開いていれば前面へ出します。
    ''' </summary>
    Private Sub ShowStrategies()
        ' Only one strategy window exists at a time. A closed form is still referenced but
        ' disposed, so IsDisposed decides whether to reuse it or build a new one.
        If _strategyForm IsNot Nothing AndAlso Not _strategyForm.IsDisposed Then
            If _strategyForm.WindowState = FormWindowState.Minimized Then _strategyForm.WindowState = FormWindowState.Normal
            _strategyForm.Activate()
            Return
        End If
        ' The form receives delegates rather than values, so it reads the current selected race
        ' and _autoOn each time it asks, not a snapshot taken at opening.
        _strategyForm = New StrategyForm(_strategyStore, _settings, _clock, Function() If(_selectedRace.HasValue, StrategyDataFor(_selectedRace.Value), Nothing), Function() _autoOn, Sub(msg) AppendLog(_clock.Now, "[自動購入] " & msg))
        _strategyForm.Show(Me)
    End Sub

    ''' <summary>
    ''' 自動購入を開始・停止する。開始するときは、内容を目で確かめてから。
    ''' テストの買い方でも「動かしている」です（購入はしませんが、選んだレースを見張って判定します）。
    ''' </summary>
    Private Sub ToggleAuto()
        ' Stopping needs no confirmation; only starting is guarded.
        If _autoOn Then
            SetAutoOn(False, "停止しました。")
            Return
        End If
        ' Off strategies are ignored; only Buy and Test count toward starting.
        Dim autoStrategies = _strategies.Where(Function(s) s.Mode = StrategyMode.Buy).ToList()
        Dim testStrategies = _strategies.Where(Function(s) s.Mode = StrategyMode.Test).ToList()
        If autoStrategies.Count = 0 AndAlso testStrategies.Count = 0 Then
            ' The "not available yet" notice appears only when creation is locked and no
            ' strategies exist at all. Otherwise the user is told why and the strategies screen
            ' opens.
            If FeatureLock.StrategyCreationLocked AndAlso _strategies.Count = 0 Then
                MessageBox.Show(Me, "自動購入は、まだ使えません。" & Environment.NewLine & Environment.NewLine &
                                    "買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。" & Environment.NewLine &
                                    "準備ができしだい、アップデートでお知らせします。", "自動購入",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, "ON・テストの買い方がありません。" &
                                    If(FeatureLock.StrategyCreationLocked, "買い方を、テストか ON にしてください", "買い方を作って、テストか ON にしてください") &
                                    "（いまから、その画面を開きます）。", "自動購入",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                ShowStrategies()
            End If
            Return
        End If

        Dim settings0 = _settings.Strategy
        Dim purchase0 = _settings.Purchase
        ' decide is in seconds and divided as a floating value for the minutes text. For example,
        ' 150 seconds gives 2.5, shown as "約2.5分前".
        Dim decide = AutoBuyPlanner.EffectiveDecideSeconds(settings0, purchase0)

        ' どの買い方で買うかを先に知らせてから OK を求める。
        Dim names As Func(Of List(Of PurchaseStrategy), String) =
            Function(list As List(Of PurchaseStrategy))
                ' Joins quoted names, e.g. two strategies A and B become 「A」、「B」.
                Return String.Join("、", list.[Select](Function(s) $"「{s.Name}」"))
            End Function
        ' The test-only path skips the credential check and uses an Information icon with the
        ' default button left at Yes.
        If autoStrategies.Count = 0 Then
            ' 本番の買い方がない（テストの買い方だけ）ときは、実際のお金は動かない。
            Dim testLines As New List(Of String) From {
                "自動購入のテストを開始します。購入はしません。",
                "",
                $"・テストの買い方（{testStrategies.Count}件）: " & names(testStrategies),
                $"・締切の{decide}秒前（約{decide / 60:0.#}分前）に、オッズを取り直して、本番と同じに判定します。",
                "・条件に合っても、購入しません。即PAT にもログインしません。",
                "・「買っていたら」の買い目と当たり外れが、「今日の買い目」と「購入記録」に「テスト」として出ます。",
                "・対象は、今日のレースのうち、左上で表示している開催場のレースです。",
                "・アプリを閉じると止まります。次に起動したときは「停止中」から始まります。",
                "",
                "開始しますか？"
            }
            Dim ok = MessageBox.Show(Me, String.Join(Environment.NewLine, testLines), "自動購入（テスト）",
                                     MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes
            ' The audit records the full dialog text and the answer, whether it was yes or no.
            _audit.WriteConfirm("自動購入（テスト）", String.Join(Environment.NewLine, testLines), ok, Nothing)
            If ok Then
                SetAutoOn(True, $"テストを開始しました（テスト {testStrategies.Count}件。購入はしません）。")
            End If
            Return
        End If

        ' Credentials are checked before the dialog; if none come back, the method returns without
        ' starting or showing any further message here.
        If LoadIpatCredentials(True) Is Nothing Then Return
        Dim lines As New List(Of String) From {
            "自動購入を開始します。",
            "",
            $"・ON の買い方（{autoStrategies.Count}件）: " & names(autoStrategies),
            $"・締切の{decide}秒前（約{decide / 60:0.#}分前）に、オッズを取り直して判定し、条件に合えば即PAT で購入します。",
            $"・自動購入の1日の上限 {settings0.MaxAutoYenPerDay:#,0}円 ／ 1回の購入の上限 {purchase0.MaxPerRaceYen:#,0}円（どちらも「設定」で変えられます）",
            "・対象は、今日のレースのうち、左上で表示している開催場のレースです。",
            If(purchase0.DryRun, "・いまは動作確認モードです（即PAT の確定の OK は押しません＝購入しません）。", "・実際のお金で購入します。")
        }
        If testStrategies.Count > 0 Then lines.Add($"・テストの買い方（{testStrategies.Count}件）: {names(testStrategies)} は、判定だけを行い、購入しません。")
        lines.AddRange({"・アプリを閉じると止まります。次に起動したときは「停止中」から始まります。", "", "開始しますか？"})
        ' The Warning icon and Button2 as default mean that pressing Enter answers No, so real
        ' buying needs a deliberate Yes.
        Dim started = MessageBox.Show(Me, String.Join(Environment.NewLine, lines), "自動購入",
                                      MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) =
                      DialogResult.Yes
        _audit.WriteConfirm("自動購入", String.Join(Environment.NewLine, lines), started, Nothing)
        ' For example, ON 2, test 1 and a limit of 5000 give "開始しました（ON 2件・テスト 1件。1日の上限 5,000円）。".
        If started Then SetAutoOn(True, $"開始しました（ON {autoStrategies.Count}件{If(testStrategies.Count > 0, $"・テスト {testStrategies.Count}件", "")}。" &
                                        $"1日の上限 {settings0.MaxAutoYenPerDay:#,0}円{If(purchase0.DryRun, "。動作確認モード", "")}）。")
    End Sub

    ''' <summary>
    ''' Both timestamps reset on every call, on or off, so any timer logic restarts from the
    ''' sentinel. The log line and the auto.on or auto.off audit entry carry the same prefixed
    ''' message.
    ''' </summary>
    Private Sub SetAutoOn(isOn As Boolean, message As String)
        _autoOn = isOn
        _autoCheckedAt = Date.MinValue
        _autoTickAt = Date.MinValue
        AppendLog(_clock.Now, "[自動購入] " & message)
        Dim audit = SettingsAuditJson()
        ' どの買い方が動いているかは残しておく。
        audit("strategies") = AutoBuyPlanner.AuditStrategyList(_strategies)
        _audit.Write(If(isOn, "auto.on", "auto.off"), "[自動購入] " & message, audit)
    End Sub

    ''' <summary>
    ''' 自動購入の判定を、今日の行の文で表す。黙らない・購入未確定を買えたように見せない。
    ''' </summary>
    Private Shared Function AutoNowText(rec As AutoBuyRecord) As String
        ' Each outcome maps to a short label. Points and yen appear only where the record carries
        ' a purchase or simulated one; every other value falls to the final "判定できず".
        Select Case rec.Outcome
            Case AutoBuyOutcome.Test
                Return $"テスト {rec.Points}点 {rec.TotalYen:#,0}円"
            Case AutoBuyOutcome.Bought
                Return $"購入 {rec.Points}点 {rec.TotalYen:#,0}円"
            Case AutoBuyOutcome.DryRun
                Return $"動作確認 {rec.Points}点"
            Case AutoBuyOutcome.Skipped
                Return "見送り（条件）"
            Case AutoBuyOutcome.NoTickets
                Return "見送り（0点）"
            Case AutoBuyOutcome.OverBudget
                Return "見送り（上限）"
            Case AutoBuyOutcome.Failed
                ' A failed test record says that the real purchase could not have gone through,
                ' which is kept apart from an actual failed purchase.
                Return If(rec.IsTest, "本番は買えない", "購入できず")
            Case AutoBuyOutcome.Unknown
                Return $"要確認 {rec.Points}点"
            Case Else
                Return "判定できず"
        End Select
    End Function

End Class
