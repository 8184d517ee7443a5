' Drives the parts of the main form that deal with automatic buying, the account balance, the 即PAT
' login and the WIN5 window. UpdateAutoPanel reads the live strategies, today's judgement log and
' the selected race's data, builds one row per strategy, and rebuilds the grid only when the
' visible texts change. The 即PAT helpers share _ipatStore: the menu, credential dialog and
' LoadIpatCredentials all re-read it, so each reflects whatever was last saved or cleared.
' ShowWin5 keeps at most one WIN5 window open and makes the monitor watch its target races until
' that window closes.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Voting

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>自動購入の買い方一覧を再描画する。</summary>
    Private Sub UpdateAutoPanel(now As Date)
        ' Throttle: the panel is redrawn at most once per two seconds. For example, calls at
        ' 10:00:00.0 and 10:00:01.5 redraw once, while a call at 10:00:02.0 proceeds because the
        ' gap is no longer less than two seconds.
        If now - _autoCheckedAt < TimeSpan.FromSeconds(2) Then
            Return
        End If

        _autoCheckedAt = now
        ' Only Buy and Test strategies are listed. Ordering by a Boolean descending puts Buy
        ' (True) rows before Test rows, and LINQ's stable sort keeps the original order within
        ' each group.
        Dim isLive = _strategies.Where(Function(s) s.Mode = StrategyMode.Buy OrElse s.Mode = StrategyMode.Test).
                                 OrderByDescending(Function(s) s.Mode = StrategyMode.Buy).
                                 ToList()
        Dim active = isLive.AsEnumerable().Count(Function(s) s.Mode = StrategyMode.Buy)
        ' The test count can be derived by subtraction because isLive holds only Buy and Test
        ' strategies. With 3 live and 2 Buy, armed becomes "ON 2件・テスト 1件"; empty parts are
        ' filtered out, so no Buy strategies gives just "テスト 1件".
        Dim testing = isLive.Count - active
        Dim armed = String.Join("・", {
            If(active > 0, $"ON {active}件", ""),
            If(testing > 0, $"テスト {testing}件", "")}.Where(Function(t) t <> ""))

        ' 今日の実績（このPC の今日の判定ログ）。
        ' サマリバー（上の静かな文）
        Dim todayRecords = _autoLog.Records(_clock.Now.Date)
        ' Totals come from the log for today's date, whatever date the picker shows.
        Dim primaryYen = todayRecords.Where(Function(r) r.CountsAsSpent).Sum(Function(r) r.TotalYen)
        ' primaryYen is shown against the daily cap while buying; testYen is shown only in the
        ' test-only state.
        Dim testYen = todayRecords.Where(Function(r) r.Outcome = AutoBuyOutcome.Test).Sum(Function(r) r.TotalYen)

        ' There are three states: started with at least one Buy strategy, started with no Buy
        ' strategy, and stopped.
        If _autoOn AndAlso active > 0 Then
            SetText(_autoState, "● 動作中" & If(_settings.Purchase.DryRun, "（動作確認モード）", ""))
            SetFore(_autoState, Theme.AccentColor)
            SetText(_autoDetail, $"{armed}。締切の前に自動で買います。今日 {primaryYen:#,0}円 / 上限 {_settings.Strategy.MaxAutoYenPerDay:#,0}円")
        ElseIf _autoOn Then
            SetText(_autoState, "● テスト中（購入しません）")
            SetFore(_autoState, Theme.BlueColor)
            SetText(_autoDetail, $"{armed}。締切の前に判定だけします。今日のテスト {testYen:#,0}円ぶん")
        Else
            SetText(_autoState, "停止中")
            SetFore(_autoState, Theme.DimColor)
            Dim idleText As String
            ' When strategy creation is locked, the idle text tells having no strategies at all
            ' apart from having none set to ON or Test.
            If FeatureLock.StrategyCreationLocked Then
                idleText = If(_strategies.Count = 0, "準備中です（買い方を作る機能は、この版では使えません）。", "ON・テストの買い方がありません。「買い方…」で選んでください。")
            Else
                idleText = "ON・テストの買い方がありません。「買い方…」で作ってください。"
            End If
            ' In the stopped state: no live strategies shows the idle text, Test-only says Start
            ' begins testing, and any Buy strategy warns that nothing is bought until Start.
            SetText(_autoDetail, If(isLive.Count = 0, idleText,
                If(active = 0, $"{armed}。「開始」でテストが始まります（購入しません）。",
                $"{armed}。「開始」を押すまでは、自動では買いません。")))
        End If

        SetText(_autoToggle, If(_autoOn, "■ 停止", "▶ 開始"))

        ' 一覧（1行=1買い方。状態＝いま選んでいるレースでの判定）
        Dim selData = If(_selectedRace.HasValue, StrategyDataFor(_selectedRace.Value), Nothing)
        Dim rows As New List(Of (IsTest As Boolean, Name As String, Ticket As String, [Now] As String,
                                 Result As String, Today As String, Detail As String,
                                 NowFore As Color, TodayFore As Color))()
        For Each s In isLive
            Dim nowText = ""
            Dim resultDetail = ""
            Dim nowFore = Theme.DimColor
            If selData IsNot Nothing Then
                ' A logged decision for this race and strategy takes precedence over live
                ' evaluation, so once judged, the row shows the recorded outcome instead of
                ' current odds.
                Dim logged = _autoLog.Find(_selectedRace.Value, s.FileId)
                If logged IsNot Nothing Then
                    ' 実際に判定済み
                    nowText = AutoNowText(logged)
                    resultDetail = $"{logged.Time:HH:mm:ss} に判定しました。" & Environment.NewLine & logged.ShortText() &
                        If(logged.Message = "", "", Environment.NewLine & logged.Message)
                    ' Bought is accent, Test is blue, and Skipped, OverBudget and NoTickets are
                    ' amber; any other outcome keeps the dim default.
                    Select Case logged.Outcome
                        Case AutoBuyOutcome.Bought
                            nowFore = Theme.AccentColor
                        Case AutoBuyOutcome.Test
                            nowFore = Theme.BlueColor
                        Case AutoBuyOutcome.Skipped, AutoBuyOutcome.OverBudget, AutoBuyOutcome.NoTickets
                            nowFore = Theme.AmberColor
                    End Select
                Else
                    ' 未判定。すぐに買わずにチャンスを待つためのライブ試算（発売締切に近づけば買える）。
                    Dim e = StrategyEvaluator.Evaluate(s, selData)
                    ' The tooltip lines run in a fixed order: filter reasons, then set summaries
                    ' prefixed with "馬 ", then evaluator messages.
                    Dim msgs = e.FilterReasons.Concat(e.SetSummary.Select(Function(t) "馬 " & t)).Concat(e.Messages).ToList()

                    ' Problems are checked before RaceOk, and only the first problem is put in the
                    ' tooltip.
                    If e.Problems.Count > 0 Then
                        ' オッズの取得を待っている（条件を付ける前に止めている）
                        nowText = "オッズ待ち"
                        resultDetail = e.Problems(0)
                    ElseIf Not e.RaceOk Then
                        nowText = "× 条件に合わない"
                        resultDetail = String.Join(Environment.NewLine, msgs)
                    ElseIf e.Tickets.Count = 0 Then
                        nowText = "○ 買い目なし"
                        resultDetail = String.Join(Environment.NewLine, msgs)
                    Else
                        ' まだ買わない。この候補は、いまのオッズだと次を満たしているという意味。
                        nowText = $"○ {e.Tickets.Count}点 {e.TotalYen:#,0}円"
                        nowFore = Theme.TextColor
                        ' The tooltip lists at most 30 tickets; with 45 tickets, it shows the
                        ' first 30 followed by " …".
                        msgs.Add("買い目 " & String.Join(" ", e.Tickets.Take(30).Select(Function(t) t.DisplayText)) & If(e.Tickets.Count > 30, " …", ""))
                        msgs.Add("（いまのオッズでの試算。締切の少し前に、オッズを取り直して判定します）")
                        resultDetail = String.Join(Environment.NewLine, msgs)
                    End If
                End If
            End If

            ' 今日の実績（このPC の今日の判定ログ）
            Dim todayOfStrategy = todayRecords.Where(Function(r) r.StrategyId = s.FileId).ToList()
            Dim primaryRaces = todayOfStrategy.Where(Function(r) r.CountsAsSpent).ToList()
            Dim testRaces = todayOfStrategy.Where(Function(r) r.Outcome = AutoBuyOutcome.Test).ToList()
            Dim primaryYen2 = primaryRaces.Sum(Function(r) r.TotalYen)
            Dim testYen2 = testRaces.Sum(Function(r) r.TotalYen)
            Dim todayText = "―"
            Dim todayFore = Theme.DimColor
            ' The Today column follows a priority: purchases, then tests (blue), then the dry-run
            ' count, then the count of other judgements; with no records it stays "―".
            If primaryRaces.Count > 0 Then
                todayText = $"{primaryRaces.Count}R {primaryYen2:#,0}円"
            ElseIf testRaces.Count > 0 Then
                todayText = $"{testRaces.Count}R {testYen2:#,0}円"
                todayFore = Theme.BlueColor
            ElseIf todayOfStrategy.Any(Function(r) r.Outcome = AutoBuyOutcome.DryRun) Then
                todayText = $"動作確認 {todayOfStrategy.AsEnumerable().Count(Function(r) r.Outcome = AutoBuyOutcome.DryRun)}R"
            ElseIf todayOfStrategy.Count > 0 Then
                todayText = $"見送り {todayOfStrategy.Count}R"
            End If

            ' The last line is the remainder. With 5 records, 2 counted as spent and 1 test, it
            ' shows 5 - 2 - 1 = 2R.
            Dim todayDetail =
                If(todayOfStrategy.Count = 0, "今日は、まだ判定していません。",
                   $"今日 判定したレース {todayOfStrategy.Count}R" & Environment.NewLine &
                   $"・購入 {primaryRaces.Count}R {primaryYen2:#,0}円" & Environment.NewLine &
                   $"・テスト（購入なし） {testRaces.Count}R {testYen2:#,0}円ぶん" & Environment.NewLine &
                   $"・見送り・判定できず など {todayOfStrategy.Count - primaryRaces.Count - testRaces.Count}R")

            rows.Add((s.Mode = StrategyMode.Test, s.Name, $"{s.Ticket.BetType} {StrategyCatalog.StructureDisplay(s.Ticket.Structure)}",
                      nowText, resultDetail, todayText, todayDetail,
                      nowFore, todayFore))
        Next

        ' The signature covers only the visible cell texts. A change in tooltip text or colour
        ' alone does not trigger a rebuild.
        Dim signature = String.Join("|", rows.Select(Function(t) $"{t.IsTest}~{t.Name}~{t.Ticket}~{t.Now}~{t.Today}"))
        ' The grid is cleared and refilled only when the signature or the row count changes, so an
        ' unchanged list is not rebuilt on every two-second tick.
        If signature <> _autoSignature OrElse _autoGrid.Rows.Count <> rows.Count Then
            _autoSignature = signature
            _autoGrid.Rows.Clear()

            For Each t In rows
                ' Add returns the new row's index, which is used to style that row's cells.
                Dim index = _autoGrid.Rows.Add(If(t.IsTest, "テスト", "ON"), t.Name, t.Ticket, t.Now, t.Today)
                ' 動作確認モードの行は「動作確認（テスト）」だと分かるように、色と説明を付けておく。
                Dim row = _autoGrid.Rows(index)
                Dim modeColor = If(t.IsTest, Theme.BlueColor, Theme.AccentColor)
                row.Cells("mode").ToolTipText = If(t.IsTest,
                    "テスト：開始しているあいだ、本番と同じに判定します。購入はしません（即PAT にも触りません）。",
                    "ON：開始しているあいだ、条件に合えば、実際に購入します。")
                row.Cells("mode").Style.ForeColor = modeColor
                ' The selection colour is set to match so the mode colour still shows when the row
                ' is selected.
                row.Cells("mode").Style.SelectionForeColor = modeColor
                row.Cells("name").ToolTipText = t.Name & Environment.NewLine &
                    "（ダブルクリックで、買い方の画面を開きます）"
                row.Cells("ticket").ToolTipText = t.Ticket
                row.Cells("now").ToolTipText = t.Result
                row.Cells("now").Style.ForeColor = t.NowFore
                row.Cells("now").Style.SelectionForeColor = t.NowFore
                ' その他の列は少し控えめな色で、見やすくする。
                row.Cells("ticket").Style.ForeColor = Theme.DimColor
                row.Cells("ticket").Style.SelectionForeColor = Theme.DimColor
                row.Cells("today").ToolTipText = t.Detail
                row.Cells("today").Style.ForeColor = t.TodayFore
                row.Cells("today").Style.SelectionForeColor = t.TodayFore
            Next

            ' Clearing the selection after a rebuild leaves no row highlighted by default.
            _autoGrid.ClearSelection()
        End If
    End Sub

    ''' <summary>ステータスバーの「購入可能額」（右のピル）の文面と色を更新する。</summary>
    Private Sub SetBalanceText(text As String, color As Color)
        _statusPill.SetInfo("購入可能額", text, color)
    End Sub

    Private Sub OnBalanceRead(yen As Integer)
        ' A positive balance uses BalanceOkColor, while zero or less is amber. For example, 12345
        ' is shown as "12,345円".
        SetBalanceText($"{yen:#,0}円", If(yen > 0, BalanceOkColor, Theme.AmberColor))
        ' The tooltip records the time of the reading, so a stale amount can be recognised.
        _toolTip.SetToolTip(_statusPill,
            $"左: 監視の状態。右: 即PAT の購入限度額 {yen:#,0}円（{_clock.Now:HH:mm:ss} に読んだ額）" & Environment.NewLine &
            "クリックすると、即PAT にログインして読み直します。")
        AppendLog(_clock.Now, $"[即PAT] 購入限度額 {yen:#,0}円")
    End Sub

    Private Function LoadIpatCredentials(askIfMissing As Boolean) As IpatCredentials
        ' Stored credentials are returned only when complete; incomplete ones are treated the same
        ' as missing.
        Dim credentials = _ipatStore.TryLoad()
        If credentials IsNot Nothing AndAlso credentials.IsComplete Then
            Return credentials
        End If

        ' Callers passing False get Nothing silently, with no dialog shown.
        If Not askIfMissing Then
            Return Nothing
        End If

        If MessageBox.Show(Me, "即PAT のログイン情報（INET-ID・加入者番号・暗証番号・P-ARS番号）が保存されていません。いま保存しますか？", "即PAT", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ShowIpatCredentials()
            ' The store is read again because the dialog saves through _ipatStore rather than
            ' returning values. Declining, cancelling or saving incomplete data all end in
            ' Nothing.
            credentials = _ipatStore.TryLoad()
            If credentials IsNot Nothing AndAlso credentials.IsComplete Then
                Return credentials
            End If
        End If

        Return Nothing
    End Function

    Private Sub ShowIpatMenu()
        ' The menu is rebuilt on every open, so enabled states follow the current credentials and
        ' whether _ipat is busy.
        _ipatMenu.Items.Clear()
        Dim hasCredentials = _ipatStore.Exists()
        ' Opening 即PAT needs saved credentials and an idle connection, and re-reading the balance
        ' needs only an idle connection. The credentials item is always enabled and labelled 保存済み
        ' or 未保存.
        Theme.AddMenuItem(_ipatMenu, "即PAT を開く（ログインして、ブラウザで表示）", AddressOf OpenIpatVisible, "", hasCredentials AndAlso Not _ipat.IsBusy)
        Theme.AddMenuItem(_ipatMenu, "購入限度額を読み直す", AddressOf RefreshBalance, "", Not _ipat.IsBusy)
        _ipatMenu.Items.Add(New ToolStripSeparator())
        Theme.AddMenuItem(_ipatMenu, "ログイン情報…", AddressOf ShowIpatCredentials, If(hasCredentials, "保存済み", "未保存"), True)
        ' The menu drops down directly below the button.
        _ipatMenu.Show(_ipatButton, New Point(0, _ipatButton.Height))
    End Sub

    Private Sub ShowIpatCredentials()
        Using dialog As New IpatCredentialForm(_ipatStore)
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                ' The log text depends on whether credentials exist after OK, because OK can mean
                ' either saving or clearing them.
                AppendLog(_clock.Now, If(_ipatStore.Exists(), "[即PAT] ログイン情報を保存しました。", "[即PAT] 保存したログイン情報を消しました。"))
            End If
        End Using
    End Sub

    Private Sub ShowWin5()
        ' Only one WIN5 window exists at a time; a live one is brought to the front instead of
        ' opening another.
        If _win5Form IsNot Nothing AndAlso Not _win5Form.IsDisposed Then
            _win5Form.Activate()
            Return
        End If

        Dim day = _datePicker.Value.Date
        ' The picker must show today's date, which is compared against the clock's date.
        If day <> _clock.Now.Date Then
            MessageBox.Show(Me, "WIN5 は、今日の分だけ購入できます。日付を今日にしてから押してください。", "WIN5", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' If no target races are found, the message depends on whether the monitor has finished
        ' its first load of the race list.
        Dim targets = Win5Rules.TargetRaces(_monitor.GetRaces(), day)
        If targets.Count = 0 Then
            Dim reason = If(Not _monitor.IsInitialLoadComplete,
                "レース一覧を読み込んでいるところです。少し待ってから、もう一度押してください。",
                $"今日（{day:M月d日}）は WIN5 の発売がありません（JRA のレース一覧に、WIN5 の対象レースが5つそろっていません）。")
            MessageBox.Show(Me, reason, "WIN5", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The target races are added to the monitor's extra win-odds watching; closing the form
        ' resets this to Nothing.
        _monitor.SetExtraWinRaces(targets.Select(Function(r) r.Key))
        ' Target races are passed as a function, so the form recomputes them from the latest
        ' monitor data. The date is fixed to the day the window was opened.
        _win5Form = New Win5Form(Function() Win5Rules.TargetRaces(_monitor.GetRaces(), day),
                                 Function(key) _monitor.History.Latest(key, BetType.Win),
                                 _settings.Purchase,
                                 _win5Ledger,
                                 _clock,
                                 AddressOf BuyWin5Async) With {.Audit = _audit}
        AddHandler _win5Form.FormClosed, Sub()
                                             _monitor.SetExtraWinRaces(Nothing)
                                         End Sub
        AppendLog(_clock.Now, "WIN5 の対象レース: " & String.Join(" / ", targets.Select(Function(r) $"{r.Win5Leg}. {r.Key.VenueName}{r.Key.RaceNo}R")))
        _win5Form.Show(Me)
    End Sub

End Class
