' Builds the bets view for the day chosen in the date picker: ledger entries are matched with race
' start times from the monitor and with posted results, turned into display rows, sorted,
' summarized and loaded into the grid. UpdateBets is meant to be called repeatedly with the
' current time. It runs at most once per two seconds, and it rebuilds the labels and grid only
' when a signature of the rows, the selected race and the live race changes, so _betsCheckedAt and
' _betsSignature carry state between calls. The other methods draw the splitter grip and keep the
' automatic-purchase panel's height saved in settings and within its parent's space.
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Results
Imports LanlaVo.Core.Settings

Partial Friend NotInheritable Class MainForm
    Inherits Form

    Private Sub UpdateBets(now As DateTime)
        ' A call less than two seconds after the last accepted one returns at once, and the
        ' timestamp moves only when a pass goes ahead.
        If now - _betsCheckedAt < TimeSpan.FromSeconds(2) Then Exit Sub
        _betsCheckedAt = now

        Dim day = _datePicker.Value.Date
        ' Prepared, DryRun and Failed entries are dropped here, so statuses such as Test and
        ' Unknown are what reach the loop below.
        Dim entries = _purchaseLedger.Entries(day).Where(
            Function(e) e.Status <> LedgerStatus.Prepared AndAlso e.Status <> LedgerStatus.DryRun AndAlso e.Status <> LedgerStatus.Failed).ToList()
        ' ToDictionary throws if two results or races produce the same key string. Only results on
        ' physical competition days are matched, and only once their payouts are in.
        Dim resultMap = _results.GetResults(day).Where(
            Function(r) CompetitionDay.IsPhysical(r.Race.RaceDate) AndAlso r.Payouts.Count > 0).
            ToDictionary(Function(r) r.Race.ToString())
        Dim raceMap = _monitor.GetRaces().ToDictionary(Function(r) r.Key.ToString())
        Dim rows As New List(Of BetRow)()
        For Each entry In entries
            Dim key = RaceKeyOfEntry(entry)
            ' Entries whose race key RaceKeyOfEntry can't derive are left out of the table and of
            ' every total.
            If key Is Nothing Then Continue For
            Dim row As New BetRow() With {.Entry = entry, .Race = key.Value}
            Dim race As RaceInfo = Nothing
            ' Start stays Nothing when the race isn't in the monitor's list or its time isn't
            ' known; such rows end in the 結果待ち branch and sort after timed rows.
            If raceMap.TryGetValue(entry.Race, race) AndAlso race.TimeKnown Then row.Start = race.StartTime
            Dim result As RaceResult = Nothing
            ' Test entries were not bought; dry switches hit and miss text to test wording and
            ' blue.
            Dim dry = entry.Status = LedgerStatus.Test
            If entry.Status = LedgerStatus.DryRun Then
                row.ResultText = "動作確認（購入なし）"
                row.ResultColor = Theme.FaintColor
            ElseIf resultMap.TryGetValue(entry.Race, result) Then
                row.Decided = True
                Dim hits = BetHits.Find(entry, result)
                row.PayoutYen = hits.Sum(Function(hit) hit.Item2)
                If hits.Count > 0 Then
                    row.ResultText = $"{If(dry, "テスト的中", "的中")} ¥{row.PayoutYen:#,0}"
                    row.ResultColor = If(dry, Theme.BlueColor, Theme.AccentColor)
                Else
                    row.ResultText = $"{If(dry, "テストはずれ", "はずれ")}（{result.OrderText}）"
                    row.ResultColor = Theme.FaintColor
                End If
                If entry.Status = LedgerStatus.Unknown Then row.ResultText &= " ※要確認"
            ElseIf dry Then
                row.ResultText = "テスト（購入なし）"
                row.ResultColor = Theme.BlueColor
            ElseIf entry.Status = LedgerStatus.Unknown Then
                row.ResultText = "要確認"
                row.ResultColor = Theme.AmberColor
            ElseIf row.Start IsNot Nothing AndAlso row.Start.Value > now Then
                row.ResultText = $"発走 {row.Start.Value:HH:mm}"
                row.ResultColor = Theme.DimColor
            Else
                row.ResultText = "結果待ち"
                row.ResultColor = Theme.DimColor
            End If
            rows.Add(row)
        Next
        ' Newest start first, and rows with no start come last because Nothing compares lower than
        ' any value; ties break by race string descending, then by bet type and entry time
        ' ascending.
        rows = rows.OrderByDescending(Function(r) r.Start).
                    ThenByDescending(Function(r) r.Race.ToString()).
                    ThenBy(Function(r) r.Entry.BetType).
                    ThenBy(Function(r) r.Entry.Time).ToList()
        ' The signature joins every row's Key with the selected race, the live race and the number
        ' of matched results; an equal signature leaves the labels and grid untouched.
        Dim signature = String.Join("|", rows.Select(Function(r) r.Key)) & $"#{ _selectedRace }#{ _liveRace }#{ resultMap.Count }"
        If signature = _betsSignature Then Exit Sub
        _betsSignature = signature

        Dim bought = rows.Where(Function(r) r.Bought).ToList()
        Dim totalYen = bought.Sum(Function(r) r.Entry.TotalYen)
        ' Payout and profit use only bought rows that have a result, so stakes on races still
        ' waiting don't count as a loss; e.g. ¥1,000 over two races, one decided costing ¥500 and
        ' paying ¥800, shows 収支 +300円 with 結果が出たぶん.
        Dim decided = bought.Where(Function(r) r.Decided).ToList()
        Dim payoutTotal = decided.Sum(Function(r) r.PayoutYen)
        Dim decidedCost = decided.Sum(Function(r) r.Entry.TotalYen)
        Dim dryEntries = rows.Where(Function(r) r.Entry.Status = LedgerStatus.Test).ToList()
        Dim dryPayout = ""
        If dryEntries.Count > 0 Then
            Dim dryDecided = dryEntries.Where(Function(r) r.Decided).ToList()
            ' Hypothetical profit of test picks counts only those with a result; the format
            ' +#,0;-#,0;0 prints 1200 as +1,200, -300 as -300 and zero as 0.
            Dim dryProfit = dryDecided.Sum(Function(r) r.PayoutYen) - dryDecided.Sum(Function(r) r.Entry.TotalYen)
            dryPayout = $"テスト { dryEntries.Select(Function(r) r.Race.ToString()).Distinct().Count() }レース ¥{ dryEntries.Sum(Function(r) r.Entry.TotalYen):#,0}ぶん" &
                If(dryDecided.Count = 0, "", $"（買っていたら { dryProfit:+#,0;-#,0;0}円）")
        End If
        Dim summaryText As String
        If bought.Count = 0 Then
            ' With nothing bought, なし means the day has no rows at all, while 購入なし means only test
            ' picks exist.
            summaryText = If(dryPayout = "", "なし", "購入なし")
        Else
            summaryText = $"{ bought.Select(Function(r) r.Race.ToString()).Distinct().Count() }レース 計 ¥{ totalYen:#,0}" &
                If(decided.Count = 0, "", $"　払戻 ¥{ payoutTotal:#,0}　収支 { payoutTotal - decidedCost:+#,0;-#,0;0}円") &
                If(decided.Count < bought.Count AndAlso decided.Count > 0, "（結果が出たぶん）", "")
        End If
        SetText(_betsSummary, summaryText & If(dryPayout = "", "", "　／　" & dryPayout))
        ' Dim until a bought race is decided, accent when decided payouts reach or exceed their
        ' cost, otherwise normal text.
        SetFore(_betsSummary, If(decided.Count = 0, Theme.DimColor, If(payoutTotal >= decidedCost, Theme.AccentColor, Theme.TextColor)))

        If _selectedRace IsNot Nothing Then
            Dim race = _selectedRace.Value
            ' Bought picks for the selected race are reported first; test picks are described only
            ' when nothing was bought for that race.
            Dim selected = rows.Where(Function(r) r.Race = race AndAlso r.Bought).ToList()
            Dim testPicks = rows.Where(
                Function(r) r.Race = race AndAlso r.Entry.Status = LedgerStatus.Test).ToList()
            Dim result As RaceResult = Nothing
            resultMap.TryGetValue(race.ToString(), result)
            Dim parts As New List(Of String)() From {$"選択中 {race.DisplayName}"}
            If selected.Count > 0 Then
                parts.Add($"買い目 { selected.Sum(Function(r) r.Entry.Combinations.Count) }点 ¥{ selected.Sum(Function(r) r.Entry.TotalYen):#,0}")
            ElseIf testPicks.Count > 0 Then
                parts.Add($"テストの買い目 { testPicks.Sum(Function(r) r.Entry.Combinations.Count) }点 ¥{ testPicks.Sum(Function(r) r.Entry.TotalYen):#,0}（購入なし）")
            Else
                parts.Add("買い目なし")
            End If
            If result IsNot Nothing Then
                ' Only the trifecta payout goes into the line; the tooltip set below lists each
                ' bet type that has a payout.
                Dim payout = result.PayoutOf(BetType.Trifecta)
                parts.Add($"結果 { result.OrderText }" & If(payout Is Nothing, "", $"（3連単 ¥{ payout.PayoutYen:#,0}）"))
                If selected.Count > 0 Then
                    Dim hit = selected.Sum(Function(r) r.PayoutYen)
                    parts.Add(If(hit > 0, $"的中 ¥{ hit:#,0}", "はずれ"))
                ElseIf testPicks.Count > 0 Then
                    Dim hit = testPicks.Sum(Function(r) r.PayoutYen)
                    parts.Add(If(hit > 0, $"テスト的中 ¥{ hit:#,0}", "テストはずれ"))
                End If
            End If
            SetText(_betsRaceLine, String.Join("　", parts))
            ' Accent colour is given only for a bought hit; a test hit keeps the normal text
            ' colour.
            Dim hadSelected = result IsNot Nothing AndAlso selected.Any(Function(r) r.PayoutYen > 0)

            SetFore(_betsRaceLine, If(hadSelected, Theme.AccentColor, Theme.TextColor))
            If result IsNot Nothing Then
                _toolTip.SetToolTip(_betsRaceLine,
                    String.Join(Environment.NewLine,
                        BetTypeInfo.AllBetTypes.
                            Where(Function(bt) result.PayoutOf(bt) IsNot Nothing).
                            Select(Function(bt) $"{ BetTypeInfo.DisplayName(bt) } { result.OrderTextOf(bt) }")))
            Else
                _toolTip.SetToolTip(_betsRaceLine, "")
            End If
        Else
            SetText(_betsRaceLine, "")
        End If

        ' The scroll position is remembered as an index because Rows.Clear resets it, and it is
        ' restored below only if that index still exists.
        Dim scrollIndex = If(_betsGrid.RowCount > 0, _betsGrid.FirstDisplayedScrollingRowIndex, -1)
        _betsGrid.SuspendLayout()
        _betsGrid.Rows.Clear()
        For Each row In rows
            Dim entry = row.Entry
            ' CLng makes the product a Long; when unit × count equals the total, e.g. 5 × ¥100 =
            ' ¥500, funds read 5点×100, otherwise just the total.
            Dim uniform = CLng(entry.UnitYen) * entry.Combinations.Count = entry.TotalYen
            Dim funds = If(uniform, $"{entry.Combinations.Count}点×{entry.UnitYen:#,0}", $"¥{entry.TotalYen:#,0}")
            Dim plainRace = $"{ row.Race.VenueName }{ row.Race.RaceNo }R"
            Dim isLive = _liveRace.HasValue AndAlso _liveRace.Value = row.Race
            Dim idx = _betsGrid.Rows.Add(If(isLive, "▶" & plainRace, plainRace),
                BetTypeInfo.DisplayName(entry.BetType),
                String.Join(" ", entry.Combinations), funds, row.ResultText)
            Dim r = _betsGrid.Rows(idx)
            r.Tag = row.Race
            r.Cells("combos").ToolTipText =
                $"{BetTypeInfo.DisplayName(entry.BetType)} {entry.Combinations.Count}点（計 ¥{entry.TotalYen:#,0}）" &
                Environment.NewLine & String.Join(" ", entry.Combinations)
            If entry.Status = LedgerStatus.Unknown Then
                r.Cells("result").ToolTipText = "確定の OK のあと、投票結果を確認できませんでした。即PAT の投票履歴で確かめてください。"
            End If
            r.Cells("result").Style.ForeColor = row.ResultColor
            ' SelectionForeColor is set too so the result colour stays when a row is selected.
            r.Cells("result").Style.SelectionForeColor = row.ResultColor
            If row.PayoutYen > 0 Then r.Cells("result").Style.Font = Theme.UiFontBold
            If isLive Then r.Cells("race").Style.ForeColor = Theme.AccentColor
            If entry.Status = LedgerStatus.DryRun Then r.DefaultCellStyle.ForeColor = Theme.FaintColor
            If entry.Status = LedgerStatus.Test Then
                r.DefaultCellStyle.ForeColor = Theme.DimColor
                ' A leading テスト: is stripped from Source to get the strategy name, e.g. テスト:A
                ' becomes A; a source without it is used as is.
                Dim strategy = If(entry.Source.StartsWith("テスト:", StringComparison.Ordinal),
                    entry.Source.Substring("テスト:".Length), entry.Source)
                r.Cells("result").ToolTipText =
                    $"自動購入のテスト「{strategy}」の買い目です。購入していません。" &
                    Environment.NewLine & "レースの結果が出ると、買っていたら当たっていたか・払戻はいくらだったかを出します。"
            End If
            If _selectedRace.HasValue AndAlso _selectedRace.Value = row.Race Then
                r.DefaultCellStyle.BackColor = Theme.RaisedColor
            End If
        Next
        ' Clearing both leaves no row shown as selected after the rebuild.
        _betsGrid.ClearSelection()
        _betsGrid.CurrentCell = Nothing
        If scrollIndex >= 0 AndAlso scrollIndex < _betsGrid.RowCount Then
            _betsGrid.FirstDisplayedScrollingRowIndex = scrollIndex
        End If
        _betsGrid.ResumeLayout()
        ' The empty-state label replaces the grid when no rows remain after filtering.
        _betsGrid.Visible = rows.Count > 0
        _betsEmpty.Visible = rows.Count = 0
    End Sub

    ''' <summary>仕切りの中央につまみの線を描く。</summary>
    Private Sub PaintAutoSplitter(splitter As Splitter, e As PaintEventArgs)
        Dim cx = splitter.ClientSize.Width \ 2, cy = splitter.ClientSize.Height \ 2
        Using pen As New Pen(Theme.FaintColor, 2)
            e.Graphics.DrawLine(pen, cx - 20, cy, cx + 20, cy)
        End Using
    End Sub

    ''' <summary>ドラッグで決めた「自動購入」の欄の高さを設定に残す。</summary>
    Private Sub SaveAutoPanelHeight(autoPanel As Control)
        ' The height is stored in the in-memory settings before saving, so this session keeps it
        ' even if the write fails.
        _settings.Strategy.PanelHeight = autoPanel.Height
        ' IO and access errors from the save are swallowed; any other exception still propagates.
        Try
            SettingsStore.Save(_settings, Nothing)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Clamps the panel to its saved height, between AutoPanelMinHeight and the parent's client
    ''' height less 320 pixels; e.g. a 700-pixel parent caps it at 380, and a parent too short for
    ''' that leaves the minimum. Nothing happens before _autoPanel exists.
    ''' </summary>
    Private Sub FitAutoPanel(left As Control)
        If _autoPanel Is Nothing Then Exit Sub
        Dim maxH = Math.Max(AutoPanelMinHeight, left.ClientSize.Height - 320)
        Dim h = Math.Max(AutoPanelMinHeight, Math.Min(_settings.Strategy.PanelHeight, maxH))
        If _autoPanel.Height <> h Then _autoPanel.Height = h
    End Sub

End Class
