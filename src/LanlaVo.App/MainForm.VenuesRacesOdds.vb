' Keeps the main window's venue tiles, race list, selected-race header, odds grid, next-deadline
' countdown and live-race choice in step with the monitor's venues, races and odds history. Most
' views are filtered by the venue set in the monitor settings, so a tile toggle changes that set
' and then refreshes the race list. The selected race lives in _selectedRace, and SelectRace must
' store it before ShowRaceHeader runs, because UpdateRaceMeta reads it back. AutoFollow,
' UpdateHeader and UpdateLive take the same now value from their caller, so deadlines are compared
' consistently within one tick.
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase

Partial Friend NotInheritable Class MainForm
    Inherits Form

#Region "会場strip"

    ''' <summary>会場strip(タイル)を現在の会場状況に合わせて作り直す。</summary>
    Private Sub RefreshVenueStrip()
        ' Sorting by place code keeps the tile order stable, so the key below changes only when
        ' venue data changes, not when the monitor returns venues in another order.
        Dim venues = _monitor.GetVenues().OrderBy(Function(v) v.PlaceCode).ToList()
        ' The key joins code, title and status per venue, as in
        ' "code:title:status,code:title:status". Tiles are rebuilt only when it differs, so
        ' routine ticks keep the existing buttons.
        Dim key = String.Join(",", venues.Select(Function(v) $"{v.PlaceCode}:{v.Title}:{v.StatusText}"))
        If key = _venueStripKey Then Return
        _venueStripKey = key

        ' タイルは会場名。監視する会場はボタン形のチェックで選び、会場色で塗る
        ' (Theme.VenueColor)。開催名と発売状況はツールチップに出す。
        _venueStrip.SuspendLayout()
        ' The snapshot is taken before Clear, because Clear only detaches the controls; each old
        ' tile then has its tooltip removed and is disposed here.
        Dim oldTiles = _venueStrip.Controls.OfType(Of Control)().ToList()
        _venueStrip.Controls.Clear()
        For Each old In oldTiles
            _toolTip.SetToolTip(old, Nothing)
            old.Dispose()
        Next
        For Each v In venues
            Dim cb As New CheckBox() With {
                .Text = v.Name,
                .Tag = v.PlaceCode,
                .Appearance = Appearance.Button,
                .FlatStyle = FlatStyle.Flat,
                .AutoSize = False,
                .Size = New Size(96, 28),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Margin = New Padding(0, 0, 4, 4),
                .Font = Theme.UiFontBold,
                .Checked = _settings.Monitor.IsVenueEnabled(v.PlaceCode),
                .Cursor = Cursors.Hand
            }
            ' Blank parts are dropped, so a venue with no status text shows just its title with no
            ' trailing separator.
            Dim marks = String.Join(" / ", {v.Title, v.StatusText}.
                Where(Function(s) s.Trim() <> ""))
            _toolTip.SetToolTip(cb, marks)
            StyleVenueToggle(cb)
            ' VB's For Each gives each iteration its own cb, so each handler restyles its own tile
            ' before the settings are rewritten from all tiles.
            AddHandler cb.CheckedChanged,
                Sub()
                    StyleVenueToggle(cb)
                    OnVenueToggled()
                End Sub
            _venueStrip.Controls.Add(cb)
        Next
        _venueStrip.ResumeLayout()
    End Sub

    ''' <summary>
    ''' 会場チェックを会場色(Theme.VenueColor)で描く。チェック中は枠と背景に
    ''' 会場色を使い、外すと控えめな色に戻す。
    ''' </summary>
    Private Shared Sub StyleVenueToggle(cb As CheckBox)
        ' Tag holds the place code set when the tile was built, which selects the venue color.
        Dim accent = Theme.VenueColor(CInt(cb.Tag))
        cb.FlatAppearance.BorderColor = If(cb.Checked, accent, Theme.BorderColor)
        ' The pressed color is the same blend used for the checked background, so a checked
        ' button-style box looks alike whether or not the pointer is on it.
        cb.FlatAppearance.CheckedBackColor = Theme.Blend(Theme.PanelColor, accent, 0.25)
        cb.BackColor = If(cb.Checked, Theme.Blend(Theme.PanelColor, accent, 0.25), Theme.PanelColor)
        cb.ForeColor = If(cb.Checked, Theme.TextColor, Theme.FaintColor)
    End Sub

    Private Sub OnVenueToggled()
        ' 空の EnabledVenues はすべての会場を監視する意味(IsVenueEnabled)。
        ' すべてチェックなら空のままにし、一部だけならそのIDを保存する。
        Dim boxes As List(Of CheckBox) = _venueStrip.Controls.OfType(Of CheckBox)().ToList()
        Dim enabledIds = (From box In boxes
                          Where box.Checked).Select(Function(box) CInt(box.Tag)).ToList()
        _settings.Monitor.EnabledVenues.Clear()
        ' With 3 tiles and 2 checked, the set becomes those 2 codes. With all 3 checked, it stays
        ' empty, which means every venue.
        If enabledIds.Count < boxes.Count Then
            _settings.Monitor.EnabledVenues.UnionWith(enabledIds)
            ' With none checked, 0 (no venue's code) keeps the set from being empty, which means all.
            If enabledIds.Count = 0 Then _settings.Monitor.EnabledVenues.Add(0)
        End If

        ' The list is rebuilt at once, so races of a venue just turned off disappear without
        ' waiting for the next refresh.
        RefreshRaceList()
    End Sub

#End Region

#Region "レース一覧"

    ''' <summary>
    ''' The deadline test is strict, so with hiding on, a race whose deadline equals now is already
    ''' hidden.
    ''' </summary>
    Private Function VisibleRaces(now As Date) As List(Of RaceInfo)
        ' 監視対象の会場のレース。「終了したレースを隠す」なら締切済みは消す。
        Return _monitor.GetRaces().
            Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode) AndAlso
                               (Not _settings.Ui.HideFinishedRaces OrElse r.Deadline > now)).ToList()
    End Function

    ''' <summary>自動購入の対象にするレースか（監視対象の会場）。</summary>
    Private Function MatchesFilter(race As RaceInfo) As Boolean
        ' Only the venue setting is checked here; sale status and deadline play no part in this
        ' filter.
        Return _settings.Monitor.IsVenueEnabled(race.Key.PlaceCode)
    End Function

    ''' <summary>
    ''' The dirty flag is cleared and the refresh time recorded before filtering, and that same time
    ''' decides which finished races are hidden.
    ''' </summary>
    Private Sub RefreshRaceList()
        _listDirty = False
        _lastListRefresh = _clock.Now
        _raceList.SetRaces(VisibleRaces(_lastListRefresh))
    End Sub

    ''' <summary>次に締め切るレースへ追従する(自動追従が有効な場合)。</summary>
    Private Sub AutoFollow(now As Date)
        ' Example: a race selected before its deadline at 10:00 stays selected until 10:01:30;
        ' from then on the next race can take over. A race picked after its deadline leaves
        ' _selectedWasLive False and is never replaced. A selected race the monitor no longer
        ' knows is replaced at once.
        If Not _autoFollow.Checked Then Return
        ' 締切前から見ていた選択レースは、締切後 90 秒までは追従で切り替えない。
        ' 選択が無いときは、初回の読み込みが終わるまで待つ。
        If _selectedRace.HasValue Then
            If Not _selectedWasLive Then Return
            Dim selected = _monitor.GetRace(_selectedRace.Value)
            If selected IsNot Nothing AndAlso selected.Deadline.AddSeconds(90) > now Then Return
        ElseIf Not _monitor.IsInitialLoadComplete Then
            Return
        End If
        Dim nextRace = VisibleRaces(now).Where(Function(r) r.Deadline > now).
                           OrderBy(Function(r) r.Deadline).FirstOrDefault()
        If nextRace Is Nothing Then Return
        ' Re-selecting the current race is skipped, so the list is not rebuilt for nothing.
        If _selectedRace.HasValue AndAlso nextRace.Key = _selectedRace.Value Then Return
        SelectRace(nextRace.Key)
        ' The list is rebuilt before the row is marked, so the mark lands on the fresh rows.
        RefreshRaceList()
        _raceList.SelectRace(nextRace.Key)
    End Sub

    Private Sub SelectRace(key As RaceKey)
        ' Clicking the already-selected race would otherwise redraw the odds and retarget the
        ' graph for no change.
        If _selectedRace.HasValue AndAlso _selectedRace.Value = key Then Return
        _selectedRace = key
        _monitor.FocusRace = key
        Dim race = _monitor.GetRace(key)
        ' An unknown race counts as live, so AutoFollow may still move past it once a later race
        ' is due.
        _selectedWasLive = race Is Nothing OrElse race.Deadline > _clock.Now
        ShowRaceHeader(race)
        _betsCheckedAt = Date.MinValue
        RefreshOdds()
        ' The graph window may not be open; when it is, it follows the new race with the current
        ' bet type.
        _graphForm?.SetTarget(key, _selectedBetType, Nothing)
    End Sub

    Private Sub ShowRaceHeader(race As RaceInfo)
        If race Is Nothing Then
            _raceTitle.Text = "レースを選んでください"
            _raceMeta.Text = ""
            ' With no race, the horse table is emptied along with the title lines.
            _horseTable.SetData(Nothing, Nothing, Nothing, Nothing)
            Return
        End If
        _raceTitle.Text = $"{race.Key.VenueName} {race.Key.RaceNo}R"
        UpdateRaceMeta(_clock.Now)
    End Sub

    Private Sub UpdateRaceMeta(now As Date)
        If Not _selectedRace.HasValue Then Return
        Dim race = _monitor.GetRace(_selectedRace.Value)
        If race Is Nothing Then Return

        ' After the deadline this span is negative, which the coloring below excludes.
        Dim remain = race.Deadline - now
        Dim venue = _monitor.GetVenues().FirstOrDefault(Function(x) x.PlaceCode = race.Key.PlaceCode)

        ' グレード(GⅢ 等)が付くレースも付かないレースもある。付く場合
        ' だけ名前に重ねる — 空の "[] " を見せない。
        Dim grade = If(race.Grade <> "", $"[{race.Grade}] ", "")
        Dim name = $"{grade}{race.RaceName}"
        ' コース・頭数・クラス。サイトが載せていない値は出さない。
        Dim racecard = String.Join(" ", {race.Course,
                                If(race.HorseCount > 0, $"{race.HorseCount}頭", ""),
                                race.ClassName}.Where(Function(s) s <> ""))
        ' 時刻が分からないレースでは締切・残り時間を出さない。
        ' 00:00 (=いま締まった) と区別がつかず、締め切った扱いに化ける。
        Dim timing = If(race.TimeKnown,
            $"締切 {race.Deadline:HH:mm}  {Theme.FormatRemaining(remain)}    発走 {race.StartTime:HH:mm}",
            "発走時刻は取得中")
        SetText(_raceMeta, $"{name}    {timing}    {racecard}    {If(venue Is Nothing, "", venue.Title)}")
        ' 残り 5 分以内だけ残り時間の色を塗る。時刻が分からないレースでは塗らない。
        SetFore(_raceMeta, If(race.TimeKnown AndAlso remain > TimeSpan.Zero AndAlso
            remain.TotalSeconds <= 300, Theme.RemainingColor(remain), Theme.DimColor))
    End Sub

#End Region

#Region "オッズ表"

    ''' <summary>
    ''' 各馬の単勝オッズの変化率(5分前比、無ければ監視開始比)を馬番で引けるようにする。
    ''' 馬一覧の単勝・複勝の表示に使う。
    ''' </summary>
    Private Function WinChanges(race As RaceKey) _
        As IReadOnlyDictionary(Of Integer, Double)
        Dim be = _monitor.History.Series(race, BetType.Win)
        Dim changes As New Dictionary(Of Integer, Double)
        ' A change needs at least two snapshots, so an empty map is returned until then.
        If be.Count < 2 Then Return changes

        ' オッズ表の下落一覧と同じ比較を使う
        Dim rows = TopMovers.BuildRows(be, be.Count - 1, _settings.Movers)
        For Each r In rows
            Dim num As Integer
            ' Win combinations are single horse numbers; anything that does not parse as an
            ' integer is skipped.
            If Not Integer.TryParse(r.Combination, num) Then Continue For
            ' 5分前比を優先し、無ければ監視開始比
            Dim pct = If(Double.IsNaN(r.FiveMinPct), r.StartPct, r.FiveMinPct)
            If Not Double.IsNaN(pct) Then changes(num) = pct
        Next
        Return changes
    End Function

    ''' <summary>選択レース × 券種のオッズを表へ描く。印の再計算はここではしない。</summary>
    Private Sub RefreshOdds()
        If Not _selectedRace.HasValue Then
            _grid.SetRows(New List(Of OddsRow))
            _gridInfo.Text = ""
            _filterBar.Visible = False
            Return
        End If

        Dim race = _selectedRace.Value
        Dim history = _monitor.History
        Dim info = _monitor.GetRace(race)
        Dim betKind = _selectedBetType
        ' The horse table is refreshed from win and place snapshots on every odds redraw, even
        ' when the chosen bet type has no data.
        _horseTable.SetData(info, history.Latest(race, BetType.Win), history.Latest(race, BetType.Place), WinChanges(race))

        ' 枠の券種では組番そのものが枠番。馬番の券種では馬番から枠を引く。
        If BetTypeInfo.IsBracket(betKind) Then
            _grid.BracketOf = Function(n) n
        ElseIf info IsNot Nothing Then
            _grid.BracketOf = Function(n) info.BracketOf(n)
        Else
            ' Without race info, horse numbers cannot be mapped to brackets, so the grid gets no
            ' mapping.
            _grid.BracketOf = Nothing
        End If

        Dim latest = history.Latest(race, betKind)
        If latest Is Nothing Then
            _grid.SetRows(New List(Of OddsRow))
            _filterBar.Visible = False
            Dim sold = _monitor.GetSoldBetTypes(race)
            ' The message order is: not sold for this race, then before sale, then still fetching.
            ' A Nothing sold list skips the first case.
            _gridInfo.Text = If(sold IsNot Nothing AndAlso Not sold.Contains(betKind),
                $"このレースでは{BetTypeInfo.DisplayName(betKind)}を発売していません（8頭以下のレースには、枠連がありません）。",
                If(info IsNot Nothing AndAlso info.Status = RaceSaleStatus.BeforeSale,
                   "まだオッズが出ていません（発売前）。",
                   "オッズを取得しています…"))
            Return
        End If

        Dim series = history.Series(race, betKind)
        Dim thresholds = _settings.Movers
        Dim rows = TopMovers.BuildRows(series, series.Count - 1, thresholds).
            Select(Function(r) New OddsRow With {
                .Popularity = r.Popularity,
                .Combination = r.Combination,
                .Odds = r.Odds,
                .PrevPct = r.PrevPct,
                .FiveMinPct = r.FiveMinPct,
                .StartPct = r.StartPct,
                .TopPct = r.TopPct,
                .TopRank = r.TopRank
            }).ToList()
        ' The unfiltered count is kept for the "n / total" text in the filter label.
        Dim total = rows.Count

        ' 馬一覧で選んだ馬(枠の券種ではその枠)をすべて含む組番だけに絞る。
        Dim selected = _horseTable.SelectedNumbers
        If selected.Count > 0 Then
            ' For bracket bet types, the chosen horses become their brackets, and Distinct keeps a
            ' shared bracket only once, so two horses in one bracket filter on that bracket alone.
            Dim filterNums As List(Of Integer) = If(BetTypeInfo.IsBracket(betKind) AndAlso info IsNot Nothing,
                selected.Select(Function(n) info.BracketOf(n)).Distinct().ToList(),
                selected.ToList())
            rows = rows.Where(Function(row)
                                  ' Every digit run in the combination is read, so "3-7-12" gives
                                  ' 3, 7 and 12. A row stays only if it holds every filter number.
                                  Dim nums = Regex.Matches(row.Combination, "\d+").Cast(Of Match)().
                                      Select(Function(m) Integer.Parse(m.Value)).ToList()
                                  Return filterNums.All(Function(n) nums.Contains(n))
                              End Function).ToList()
            _filterLabel.Text = String.Format("絞り込み: {0}番{1}を含む{2}  {3}点 / 全{4}点",
                String.Join(Of Integer)("・", selected),
                If(BetTypeInfo.IsBracket(betKind), $"（{String.Join(Of Integer)("・", filterNums)}枠）", ""),
                BetTypeInfo.DisplayName(betKind), rows.Count, total) &
                If(filterNums.Count > BetTypeInfo.SlotCount(betKind),
                   $"　※{BetTypeInfo.DisplayName(betKind)}は{BetTypeInfo.SlotCount(betKind)}{If(BetTypeInfo.IsBracket(betKind), "枠", "頭")}までなので、当てはまる組番がありません",
                   "")
            _filterBar.Visible = True
        Else
            _filterBar.Visible = False
        End If
        ' The top count goes to the grid before the rows, so the drop marks use the current
        ' threshold.
        _grid.SetTopCount(thresholds.TopCount)
        _grid.SetRows(rows)

        Dim stateText As String
        Select Case latest.State
            Case OddsPageState.Live
                stateText = String.Format("発売中（サイトのオッズ更新 {0}）",
                    If(latest.SiteUpdatedAt.HasValue, latest.SiteUpdatedAt.Value.ToString("hh\:mm"), "-"))
            Case OddsPageState.Final
                stateText = "最終オッズ"
            Case Else
                stateText = "まだオッズがありません（発売前）"
        End Select

        Dim checkedAt = history.LastCheckedAt(race, betKind)
        ' The info line joins sale state, last check time, number of snapshots, and the threshold
        ' rules that pick the drop ranking.
        _gridInfo.Text = String.Format("{0}    最終確認 {1:HH:mm:ss}    推移 {2} 回    ", stateText, checkedAt, series.Count) &
            String.Format("※下落TOP{0}は{1}の下落が大きい順（{2:0}倍以下・{3:0.#}%以上の下落）",
                thresholds.TopCount, TopBasisName(thresholds.TopBasis), thresholds.MaxOdds, thresholds.TopMinDropPct)
    End Sub

    ''' <summary>下落TOPの比較基準の表示名。</summary>
    Friend Shared Function TopBasisName(basis As TopMoverBasis) As String
        ' Any basis other than the two named ones shows the five-minute label.
        Select Case basis
            Case TopMoverBasis.SinceStart
                Return "監視開始比"
            Case TopMoverBasis.Previous
                Return "前回比"
            Case Else
                Return "5分前比"
        End Select
    End Function

#End Region

#Region "ヘッダー・ライブ"

    ''' <summary>監視対象の会場で、次に締め切るレース。</summary>
    Private Function NextRaceOf(now As Date) As RaceInfo
        ' This matches AutoFollow's choice, and ignores the hide-finished setting, since a future
        ' deadline is required anyway.
        Return _monitor.GetRaces().
            Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode) AndAlso
                               r.Deadline > now).
            OrderBy(Function(r) r.Deadline).FirstOrDefault()
    End Function

    Private Sub UpdateHeader(now As Date)
        Dim nextRace = NextRaceOf(now)
        If nextRace Is Nothing Then
            SetText(_nextLabel, "次の締切")
            SetText(_countdownLabel, "--:--")
            SetFore(_countdownLabel, Theme.FaintColor)
        Else
            Dim remain = nextRace.Deadline - now
            SetText(_nextLabel, $"次の締切  {nextRace.Key.VenueName} {nextRace.Key.RaceNo}R  {nextRace.Deadline:HH:mm}")
            ' One hour or more shows as "h:mm:ss", such as 1:05:30; less shows as "mm:ss". Colors
            ' go red at 60 seconds or less and amber at 300 or less.
            SetText(_countdownLabel, If(remain.TotalHours >= 1, remain.ToString("h\:mm\:ss"), remain.ToString("mm\:ss")))
            SetFore(_countdownLabel, If(remain.TotalSeconds <= 60, Theme.RedColor,
                                        If(remain.TotalSeconds <= 300, Theme.AmberColor, Theme.TextColor)))
        End If
        Dim running = _monitor.IsRunning
        _statusPill.SetRunning(running)
    End Sub

    ''' <summary>ライブ表示で追うレースを選ぶ(自動ライブが有効な場合)。</summary>
    Private Sub UpdateLive(now As Date)
        If Not _autoLive.Checked Then Return

        ' 結果と購入記録は 2 秒おきに読み直す。
        If now - _liveCheckedAt >= TimeSpan.FromSeconds(2) Then
            _liveCheckedAt = now
            Dim day = _datePicker.Value.Date
            ' Only results with payouts count as finished. Keys use the date picker's day, not the
            ' clock's.
            _liveFinished = New HashSet(Of RaceKey)(
                _results.GetResults(day).
                    Where(Function(r) r.Payouts.Count > 0).
                    Select(Function(r) New RaceKey(day, r.PlaceCode, r.RaceNo)))
            ' Ledger races are kept as strings, and Pick tests them with RaceKey.ToString, so the
            ' two forms must match for a bought race to be recognized.
            _liveBought = New HashSet(Of String)(
                _purchaseLedger.Entries(day).
                    Where(Function(e) e.CountsAsSpent).
                    Select(Function(e) e.Race))
            ' Races the result clock returns are added to the dismissed set that Pick is given to
            ' skip.
            For Each finished In _liveResultClock.Update(_liveFinished, now)
                _liveDismissed.Add(finished)
            Next
        End If

        Dim pick = LiveFollow.Pick(
            _monitor.GetRaces().Where(Function(r) _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode)).ToList(),
            now,
            Function(r) _liveBought.Contains(r.Key.ToString()),
            _liveDismissed)
        ' The heading is updated every tick, even when no race is picked and _liveRace is cleared.
        _live.SetHeading(LiveHeading(now))
        If pick IsNot Nothing Then
            _liveRace = pick.Key
        Else
            _liveRace = Nothing
        End If
    End Sub

#End Region

End Class
