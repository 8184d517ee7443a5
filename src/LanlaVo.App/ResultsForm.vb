' Shows one day's race results as a grid with one row per race and each main bet type's payout and
' popularity, plus a row of venue toggles and a summary line. The date picker, refresh button,
' service updates and venue toggles only set a dirty flag or start a fetch. A one-second timer
' then rebuilds the grid once per tick and rewrites the status text. Hidden venues are stored in
' the settings object. When the main screen's collector is already gathering the shown day, a
' refresh asks that collector to run instead of starting a second fetch.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Results
Imports LanlaVo.Core.Settings
Imports System.ComponentModel

''' <summary>
''' 競馬場 × 日付で切り替えるレース結果一覧。主要券種の配当を 1 レース 1 行で並べる。
''' 競馬場ボタンは開催のある場だけが出るトグルで、
''' 非表示にした場は Settings に保存するので次回も維持される。
''' </summary>
Friend NotInheritable Class ResultsForm
    Inherits Form

    ''' <summary>
    ''' Column indexes must match the order of the column definitions in BuildGrid, because cells
    ''' are addressed by these numbers.
    ''' </summary>
    Private Const ColVenue = 0
    Private Const ColRace = 1
    Private Const ColOrder = 2
    Private Const ColWinner = 3
    Private Const ColWin = 4
    Private Const ColWinPop = 5
    Private Const ColPlace = 6
    Private Const ColBracket = 7
    Private Const ColQui = 8
    Private Const ColQuiPop = 9
    Private Const ColExa = 10
    Private Const ColExaPop = 11
    Private Const ColWide = 12
    Private Const ColTrio = 13
    Private Const ColTrioPop = 14
    Private Const ColTri = 15
    Private Const ColTriPop = 16
    Private Const ColNote = 17
    ' 万馬券の閾値(本数の集計と配当の色分けに使う)
    Private Const BigPayout = 10000

    Private ReadOnly _service As ResultsService
    Private ReadOnly _collector As ResultsCollector
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _settings As AppSettings
    Private ReadOnly _clock As IClock
    Private ReadOnly _onSelectRace As Action(Of RaceKey)
    Private ReadOnly _datePicker As New DateTimePicker
    Private ReadOnly _status As New Label
    Private ReadOnly _venueStrip As New FlowLayoutPanel
    Private ReadOnly _grid As New DataGridView
    Private ReadOnly _summary As New Label
    ''' <summary>
    ''' Polls once a second, which batches any number of dirty requests into at most one Rebuild per
    ''' tick.
    ''' </summary>
    Private ReadOnly _uiTimer As New Timer With {.Interval = 1000}
    Private ReadOnly _cts As New Threading.CancellationTokenSource
    ''' <summary>
    ''' Starts True so the first tick fills the grid from whatever the service already holds.
    ''' </summary>
    Private _dirty As Boolean = True
    ''' <summary>
    ''' Comma-joined sorted venue codes of the toggles now shown, such as "5,6,9"; RefreshVenueStrip
    ''' recreates the buttons only when this changes.
    ''' </summary>
    Private _venueKey As String = ""
    ''' <summary>
    ''' Guards StartRefresh so only one fetch for this form runs at a time.
    ''' </summary>
    Private _refreshing As Boolean
    ' ユーザがクリックで選んだレースだけを記憶する(自動取得の進行では動かさない)
    Private _userSelected As RaceKey?

    Public Sub New(service As ResultsService, collector As ResultsCollector, monitor As OddsMonitor,
                   settings As AppSettings, clock As IClock, day As DateTime, onSelectRace As Action(Of RaceKey))
        _service = service
        _collector = collector
        _monitor = monitor
        _settings = settings
        _clock = clock
        _onSelectRace = onSelectRace
        Text = "レース結果"
        Theme.StyleForm(Me)
        Size = New Size(1480, 820)
        MinimumSize = New Size(900, 500)
        StartPosition = FormStartPosition.CenterParent

        ' 上部バー: タイトル / 日付選択 / 更新
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 52,
            .BackColor = Theme.PanelColor, .Padding = New Padding(12, 0, 12, 0)}
        Dim title As New Label With {.Text = "レース結果", .Font = Theme.HeadingFont,
            .ForeColor = Theme.AccentColor, .AutoSize = True, .Location = New Point(12, 14)}
        _datePicker.Format = DateTimePickerFormat.Custom
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Width = 150
        _datePicker.Location = New Point(130, 13)
        _datePicker.Value = day.Date
        ' A date change clears the venue key so the toggles are rebuilt, marks the grid dirty and
        ' fetches the new day.
        AddHandler _datePicker.ValueChanged, Sub()
                                                 _venueKey = ""   ' 日付が変わると開催構成も変わる
                                                 _dirty = True
                                                 RefreshNow()
                                             End Sub
        Dim refreshBtn As New Button With {.Text = "更新", .Size = New Size(64, 28),
            .Location = New Point(290, 12)}
        Theme.StyleButton(refreshBtn)
        AddHandler refreshBtn.Click, Sub() RefreshNow()
        _status.AutoSize = True
        _status.ForeColor = Theme.DimColor
        _status.Location = New Point(368, 18)
        top.Controls.AddRange({title, _datePicker, refreshBtn, _status})

        ' 競馬場バー: いま開催のある場だけが出るトグル。全選択/全解除ボタンは
        ' ドックで右端を確保し、開催の出方(件数・改行)に関わらず押せる位置に固定する
        Dim venueBar As New Panel With {.Dock = DockStyle.Top, .Height = 44,
            .Padding = New Padding(12, 8, 12, 4)}
        ' The Fill strip is added before the buttons. WinForms docks from the last-added control
        ' backwards, so showAll takes the right edge, hideAll sits to its left, and the strip gets
        ' the remaining width.
        _venueStrip.Dock = DockStyle.Fill
        _venueStrip.WrapContents = True   ' 場が多いと 2 行以上になる
        AddHandler _venueStrip.SizeChanged, Sub() FitVenueRow()   ' 幅が変わると折り返しも変わる
        Dim showAll As New Button With {.Text = "すべて表示", .Size = New Size(86, 28), .Dock = DockStyle.Right}
        Dim hideAll As New Button With {.Text = "すべて隠す", .Size = New Size(86, 28), .Dock = DockStyle.Right}
        Theme.StyleButton(showAll) : Theme.StyleButton(hideAll)
        AddHandler showAll.Click, Sub() SetAllVenues(True)
        AddHandler hideAll.Click, Sub() SetAllVenues(False)
        venueBar.Controls.Add(_venueStrip)
        venueBar.Controls.Add(hideAll)
        venueBar.Controls.Add(showAll)

        BuildGrid()

        ' グリッドの余白は外側のパネルで取る
        Dim gridHost As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 4, 12, 0)}
        gridHost.Controls.Add(_grid)

        _summary.Dock = DockStyle.Bottom
        _summary.Height = 34
        _summary.Padding = New Padding(14, 0, 0, 0)
        _summary.TextAlign = ContentAlignment.MiddleLeft
        _summary.ForeColor = Theme.TextColor
        _summary.BackColor = Theme.PanelColor

        ' Same docking rule: the summary docks to the bottom first, then the top bar, then the
        ' venue bar, and the grid host fills what is left.
        Controls.Add(gridHost)
        Controls.Add(venueBar)
        Controls.Add(top)
        Controls.Add(_summary)

        ' Service updates only mark the grid dirty; OnTick does the rebuild on the UI thread.
        AddHandler _service.Updated, AddressOf OnServiceUpdated
        AddHandler _uiTimer.Tick, AddressOf OnTick
    End Sub

    Private Sub BuildGrid()
        Theme.StyleGrid(_grid)
        _grid.Dock = DockStyle.Fill
        _grid.MultiSelect = False
        _grid.RowTemplate.Height = 28

        Dim cols As (String, Integer, Boolean, DataGridViewContentAlignment)() = {
            ("場", 70, False, DataGridViewContentAlignment.MiddleLeft),
            ("R", 36, False, DataGridViewContentAlignment.MiddleRight),
            ("着順", 110, False, DataGridViewContentAlignment.MiddleLeft),
            ("1着", 130, False, DataGridViewContentAlignment.MiddleLeft),
            ("単勝", 68, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 44, False, DataGridViewContentAlignment.MiddleRight),
            ("複勝", 150, False, DataGridViewContentAlignment.MiddleLeft),
            ("枠連", 68, True, DataGridViewContentAlignment.MiddleRight),
            ("馬連", 72, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 44, False, DataGridViewContentAlignment.MiddleRight),
            ("馬単", 78, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 44, False, DataGridViewContentAlignment.MiddleRight),
            ("ワイド", 190, False, DataGridViewContentAlignment.MiddleLeft),
            ("3連複", 80, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 44, False, DataGridViewContentAlignment.MiddleRight),
            ("3連単", 92, True, DataGridViewContentAlignment.MiddleRight),
            ("人気", 50, False, DataGridViewContentAlignment.MiddleRight),
            ("備考", 120, False, DataGridViewContentAlignment.MiddleLeft)}
        ' Columns flagged as payouts get an Integer value type and yen format, so automatic
        ' sorting compares numbers rather than text.
        For Each col In cols
            Dim c As New DataGridViewTextBoxColumn With {
                .HeaderText = col.Item1, .Width = col.Item2, .SortMode = DataGridViewColumnSortMode.Automatic}
            ' ヘッダーセルも揃える。列ヘッダーは列のセルスタイルを引き継がないため、
            ' 列だけのスタイル設定では値と見出しがずれる
            c.DefaultCellStyle.Alignment = col.Item4
            c.HeaderCell.Style.Alignment = col.Item4
            If col.Item3 Then
                c.ValueType = GetType(Integer)
                c.DefaultCellStyle.Format = "¥#,0"
                c.DefaultCellStyle.Font = Theme.MonoFont
            End If
            _grid.Columns.Add(c)
        Next
        ' Race number and popularity columns also get Integer so they sort numerically.
        For Each i In {1, ColWinPop, ColTriPop, ColTrioPop, ColExaPop, ColQuiPop}
            _grid.Columns(i).ValueType = GetType(Integer)
        Next
        _grid.Columns(ColNote).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        _grid.Columns(ColVenue).DefaultCellStyle.Padding = New Padding(10, 0, 0, 0)
        _grid.Columns(ColTri).DefaultCellStyle.Font = Theme.MonoFontBold

        AddHandler _grid.CellPainting, AddressOf OnCellPainting
        AddHandler _grid.CellFormatting, AddressOf OnCellFormatting
        ' Only a user click changes the remembered race, so Rebuild can keep that selection across
        ' automatic updates.
        AddHandler _grid.CellClick, Sub(s, e)
                                        If e.RowIndex >= 0 Then _userSelected = TryCast(_grid.Rows(e.RowIndex).Tag, RaceResult)?.Race
                                    End Sub
        ' Double-click passes the race key to the owner's callback, if one was given.
        AddHandler _grid.CellDoubleClick, Sub(s, e)
                                              If e.RowIndex >= 0 Then
                                                  Dim r = TryCast(_grid.Rows(e.RowIndex).Tag, RaceResult)
                                                  If r IsNot Nothing Then _onSelectRace?.Invoke(r.Race)
                                              End If
                                          End Sub
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' ビューが生成されたあとにダークスクロールバーを当てる(生成前に読んでも効かない)
        Theme.UseDarkScrollbars(_grid)
        ' Starts polling before the first fetch; the first tick shows cached results while the
        ' fetch runs.
        _uiTimer.Start()
        RefreshNow()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Unsubscribing stops the service from calling into a closed form. Cancelling the token
        ' ends any fetch in progress and stops StartRefresh from starting another.
        RemoveHandler _service.Updated, AddressOf OnServiceUpdated
        _uiTimer.Stop()
        _cts.Cancel()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>表示する日付を切り替える</summary>
    Public Sub ShowDay(day As DateTime)
        ' Compares dates only, so a call for the day already shown does nothing.
        If _datePicker.Value.Date = day.Date Then Return
        _datePicker.Value = day.Date   ' ValueChanged 経由で再構築・再取得される
    End Sub

    ''' <summary>
    ''' The event may arrive off the UI thread, so the flag is set through BeginInvoke.
    ''' </summary>
    Private Sub OnServiceUpdated(sender As Object, e As EventArgs)
        If Not IsDisposed AndAlso IsHandleCreated Then
            Try
                ' InvalidOperationException is swallowed because the handle can be destroyed
                ' between the check and the call.
                BeginInvoke(New Action(Sub() _dirty = True))
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        If _dirty Then
            _dirty = False
            Rebuild()
        End If
        ' Status example: busy, 3 details pending and refreshed at 14:05:09 gives "取得しています…
        ' 詳細を取得中（残り 3 レース）  最終更新 14:05:09".
        Dim day = _datePicker.Value.Date
        Dim pending = _service.PendingDetails(day)
        Dim updatedAt = _service.LastRefreshedAt(day)
        Dim busy = _service.IsRefreshing OrElse _refreshing
        Dim background = IsCollectedInBackground(day)
        _status.Text = (If(busy, "取得しています…", "")) & (If(pending > 0, $"  詳細を取得中（残り {pending} レース）", "")) &
            (If(updatedAt.HasValue, $"  最終更新 {updatedAt:HH:mm:ss}", "")) &
            (If(background, "  ※この日の結果はメイン画面が裏で自動取得しています", ""))
    End Sub

    ''' <summary>メイン画面がいまこの日の結果を自動収集している(重複取得しない材料)</summary>
    Private Function IsCollectedInBackground(day As DateTime) As Boolean
        ' The collector may be Nothing; it counts only if it is running and set to exactly this
        ' date.
        Return _collector IsNot Nothing AndAlso _collector.IsRunning AndAlso
            _collector.RaceDate = day.Date
    End Function

    ''' <summary>自動収集中の日で更新ボタンが押されたら、裏で走っている収集をすぐ回す</summary>
    Private Sub RefreshNow()
        If IsCollectedInBackground(_datePicker.Value.Date) Then
            _collector.RequestRefresh()   ' 収集が結果をイベントで伝え、一覧は自動で更新される
        Else
            StartRefresh()
        End If
    End Sub

    ''' <summary>
    ''' The venue set is the union of venues that have results and, when the monitor is on the same
    ''' day, the monitor's venues.
    ''' </summary>
    Private Sub RefreshVenueStrip(results As IReadOnlyList(Of RaceResult))
        Dim day = _datePicker.Value.Date

        ' 実際に開催のある場(モニタが分かっていればそれも加える)。使わない場まで
        ' 横いっぱいに並べると UI が窮屈なので、開催のある場だけをトグルで出す
        Dim active = New HashSet(Of Integer)(results.Select(Function(r) r.PlaceCode))
        Dim fromMonitor = If(_monitor.RaceDate = day, _monitor.GetVenues(), Array.Empty(Of VenueDay)())
        For Each v In fromMonitor
            active.Add(v.PlaceCode)
        Next
        Dim codes = active.OrderBy(Function(c) c).ToList()

        Dim key = String.Join(",", codes)
        If key = _venueKey Then Return   ' 開催構成が変わらなければボタンは作り直さない
        _venueKey = key

        ' Each toggle's initial state comes from the hidden-venue set. Its handler keeps that set
        ' in step and marks the grid dirty, so hiding a venue takes effect on the next tick.
        _venueStrip.SuspendLayout()
        _venueStrip.Controls.Clear()
        For Each code In codes
            Dim v = fromMonitor.FirstOrDefault(Function(x) x.PlaceCode = code)
            Dim cb As New CheckBox With {
                .Text = VenueCatalog.VenueName(code), .Tag = code,
                .Appearance = Appearance.Button, .FlatStyle = FlatStyle.Flat,
                .Size = New Size(84, 28), .TextAlign = ContentAlignment.MiddleCenter,
                .Margin = New Padding(0, 0, 4, 4), .Font = Theme.SmallFont,
                .Checked = Not _settings.Ui.ResultHiddenVenues.Contains(code), .Cursor = Cursors.Hand}
            StyleToggle(cb)
            AddHandler cb.CheckedChanged, Sub()
                                              StyleToggle(cb)
                                              If cb.Checked Then
                                                  _settings.Ui.ResultHiddenVenues.Remove(code)
                                              Else
                                                  _settings.Ui.ResultHiddenVenues.Add(code)
                                              End If
                                              _dirty = True   ' レース行の再構築要求
                                          End Sub
            _venueStrip.Controls.Add(cb)
        Next
        _venueStrip.ResumeLayout()
        ' Called after the buttons change because the number of wrapped rows may have changed.
        FitVenueRow()  ' 2 行になるときは高さを広げる(最後の競馬場が隠れない)
    End Sub

    ''' <summary>競馬場ストリップの表示に必要な高さへバーを広げる</summary>
    Private Sub FitVenueRow()
        ' Returns early before the strip is parented or sized.
        Dim venueBar = TryCast(_venueStrip.Parent, Control)
        If venueBar Is Nothing OrElse _venueStrip.Width <= 0 Then Return
        _venueStrip.PerformLayout()   ' 新しい幅での折り返しを反映させる
        ' Height example: one row of 28-pixel buttons with a 4-pixel bottom margin needs 32. With
        ' the bar's 12 pixels of vertical padding that gives 44, the initial height. A second row
        ' ends at 64 and gives 76.
        Dim needed = 32
        For Each b As Control In _venueStrip.Controls
            needed = Math.Max(needed, b.Bottom + b.Margin.Bottom)
        Next
        Dim barHeight = needed + venueBar.Padding.Vertical
        If venueBar.Height <> barHeight Then venueBar.Height = barHeight
    End Sub

    ''' <summary>競馬場トグルの枠と文字色は ON/OFF と場の色を反映する</summary>
    Private Shared Sub StyleToggle(cb As CheckBox)
        ' On: border in the venue colour and a 25% venue-tinted background. Off: plain border,
        ' panel background and faint text.
        Dim col = Theme.VenueColor(CInt(cb.Tag))
        cb.FlatAppearance.BorderColor = If(cb.Checked, col, Theme.BorderColor)
        cb.FlatAppearance.CheckedBackColor = Theme.Blend(Theme.PanelColor, col, 0.25)
        cb.BackColor = If(cb.Checked, Theme.Blend(Theme.PanelColor, col, 0.25), Theme.PanelColor)
        cb.ForeColor = If(cb.Checked, Theme.TextColor, Theme.FaintColor)
    End Sub

    ''' <summary>全場 表示/非表示の一括設定(変更のたびにレース行を再構築)</summary>
    Private Sub SetAllVenues(visible As Boolean)
        ' Each change raises CheckedChanged, which updates settings and sets the dirty flag. The
        ' grid is still rebuilt only once, on the next tick.
        For Each cb In _venueStrip.Controls.OfType(Of CheckBox)()
            cb.Checked = visible
        Next
    End Sub

    ''' <summary>
    ''' Reads results for the picked date, refreshes the toggles, then drops rows whose venue is
    ''' hidden.
    ''' </summary>
    Private Sub Rebuild()
        Dim results = _service.GetResults(_datePicker.Value.Date)
        RefreshVenueStrip(results)
        Dim visible = results.Where(Function(r) Not _settings.Ui.ResultHiddenVenues.Contains(r.PlaceCode)).ToList()

        ' データを差し替えても列の並び・向き・選択・見ていた行を保つ
        Dim sortCol = _grid.SortedColumn
        Dim sortDir = If(_grid.SortOrder = SortOrder.Descending, ListSortDirection.Descending, ListSortDirection.Ascending)
        Dim selected = _userSelected
        Dim scroll = _grid.FirstDisplayedScrollingRowIndex
        _grid.SuspendLayout()
        _grid.Rows.Clear()
        Dim rows As New List(Of DataGridViewRow)
        For Each r In visible
            ' Cloning RowTemplate keeps the 28-pixel row height. All rows are added in one
            ' AddRange call.
            Dim row = CType(_grid.RowTemplate.Clone(), DataGridViewRow)
            row.CreateCells(_grid)
            row.Tag = r
            row.Cells(ColVenue).Value = VenueCatalog.VenueName(r.PlaceCode)
            row.Cells(ColRace).Value = r.RaceNo
            row.Cells(ColOrder).Value = r.OrderText
            row.Cells(ColWinner).Value = If(r.Winner?.Name, "")
            SetPayout(row, ColWin, ColWinPop, r.PayoutOf(BetType.Win))
            row.Cells(ColPlace).Value = String.Join(" / ",
                r.PayoutsOf(BetType.Place).Select(Function(p) $"{p.Combination}:¥{p.PayoutYen:#,0}"))
            SetPayout(row, ColBracket, -1, r.PayoutOf(BetType.BracketQuinella))
            SetPayout(row, ColQui, ColQuiPop, r.PayoutOf(BetType.Quinella))
            SetPayout(row, ColExa, ColExaPop, r.PayoutOf(BetType.Exacta))
            row.Cells(ColWide).Value = String.Join(" / ",
                r.PayoutsOf(BetType.Wide).Select(Function(p) $"{p.Combination}:¥{p.PayoutYen:#,0}"))
            SetPayout(row, ColTrio, ColTrioPop, r.PayoutOf(BetType.Trio))
            SetPayout(row, ColTri, ColTriPop, r.PayoutOf(BetType.Trifecta))
            Dim notes As New List(Of String)
            ' Notes combine returned horse numbers, the result's own note, and a marker while
            ' details are still being fetched.
            If r.ReturnedNumbers.Count > 0 Then notes.Add("返還 " & String.Join(",", r.ReturnedNumbers))
            If r.Note <> "" Then notes.Add(r.Note)
            If Not r.IsDetailed Then notes.Add("詳細を取得中")
            row.Cells(ColNote).Value = String.Join("  ", notes)
            rows.Add(row)
        Next
        _grid.Rows.AddRange(rows.ToArray())
        ' Re-sorts so new data keeps the user's chosen order.
        If sortCol IsNot Nothing Then _grid.Sort(sortCol, sortDir)
        ' The selection is matched by race key, not by index, so it follows the race after sorting
        ' or when rows are added.
        If selected IsNot Nothing Then
            For Each row As DataGridViewRow In _grid.Rows
                If CType(row.Tag, RaceResult).Race = selected.Value Then
                    _grid.CurrentCell = row.Cells(ColVenue)   ' 行の背景は選択色で塗られる
                    Exit For
                End If
            Next
        End If
        ' Without a user selection, no cell is current, so the grid shows no highlighted row.
        If selected Is Nothing Then _grid.CurrentCell = Nothing
        ' Scroll position is restored only if that row index still exists.
        If scroll >= 0 AndAlso scroll < _grid.RowCount Then _grid.FirstDisplayedScrollingRowIndex = scroll
        _grid.ResumeLayout()
        UpdateSummary(visible)
    End Sub

    Private Shared Sub SetPayout(row As DataGridViewRow, payoutCol As Integer, popCol As Integer, p As PayoutEntry)
        ' Null, zero or negative payouts leave the cell empty. popCol -1 is used for bracket
        ' quinella, which has no popularity column. A popularity of 0 or less is also left blank.
        If p IsNot Nothing AndAlso p.PayoutYen > 0 Then
            row.Cells(payoutCol).Value = p.PayoutYen
            If popCol >= 0 AndAlso p.Popularity > 0 Then row.Cells(popCol).Value = p.Popularity
        End If
    End Sub

    Private Sub UpdateSummary(visible As List(Of RaceResult))
        If visible.Count = 0 Then
            _summary.Text = "結果はまだありません。"
            Return
        End If
        ' Statistics use only trifectas with a positive payout. The favourite-win rate is shown
        ' only when there is at least one such trifecta.
        Dim withWinner = visible.Where(Function(r) r.Winner IsNot Nothing).ToList()
        Dim trios = visible.Select(Function(r) r.PayoutOf(BetType.Trifecta)).
            Where(Function(p) p IsNot Nothing AndAlso p.PayoutYen > 0).ToList()
        Dim parts As New List(Of String) From {$"表示 {visible.Count} レース"}
        If trios.Count > 0 Then
            ' 中央値はソートした配列の中央(偶数個なら中央 2 値の平均)
            Dim sorted = trios.Select(Function(p) p.PayoutYen).OrderBy(Function(v) v).ToList()
            ' Integer median example: 1000, 3000, 5000, 9000 gives (3000 + 5000) \ 2 = 4000. 1000,
            ' 2500, 80000 gives 2500.
            Dim median = If(sorted.Count Mod 2 = 1, sorted(sorted.Count \ 2),
                (sorted(sorted.Count \ 2 - 1) + sorted(sorted.Count \ 2)) \ 2)
            parts.Add($"3連単 平均 ¥{sorted.Average():#,0} / 中央値 ¥{median:#,0}")
            parts.Add($"万馬券 {sorted.Where(Function(v) v >= BigPayout).Count()} 本")
            ' Favourite rate counts only winners with a known popularity. For example, 3 favourite
            ' wins out of 12 gives 25%.
            Dim fav = withWinner.Where(Function(r) r.Winner.Popularity > 0).ToList()
            If fav.Count > 0 Then
                Dim n = fav.AsEnumerable().Count(Function(r) r.Winner.Popularity = 1)
                parts.Add($"1番人気の勝利 {n} 回（{n * 100.0 / fav.Count:0}%）")
            End If
        End If
        _summary.Text = String.Join("    ", parts)
    End Sub

    Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Select Case e.ColumnIndex
            Case ColTri
                ' Trifecta colour: 12,340 yen is amber, 61,200 yen is red, and anything under
                ' 10,000 keeps the default colour.
                Dim amount = If(TypeOf e.Value Is Integer, CInt(e.Value), 0)
                If amount >= BigPayout Then
                    e.CellStyle.ForeColor = If(amount >= 50000, Theme.RedColor, Theme.AmberColor)
                End If
            Case ColWinPop, ColQuiPop, ColExaPop, ColTrioPop, ColTriPop
                ' 1 番人気はアクセントで目印、それ以外は薄色
                Dim pop = If(TypeOf e.Value Is Integer, CInt(e.Value), 0)
                e.CellStyle.ForeColor = If(pop = 1, Theme.AccentColor, Theme.DimColor)
            Case ColPlace, ColWide, ColNote
                e.CellStyle.ForeColor = Theme.DimColor
        End Select
        ' The selection text colour copies the chosen colour so highlighted rows keep their colour
        ' coding.
        e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
    End Sub

    Private Sub OnCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim r = TryCast(_grid.Rows(e.RowIndex).Tag, RaceResult)
        If r Is Nothing Then Return
        ' Venue cell: normal painting first, then a 4-pixel venue-coloured bar 2 pixels from the
        ' left, inset 4 pixels top and bottom.
        If e.ColumnIndex = ColVenue Then
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            Using brush As New SolidBrush(Theme.VenueColor(r.PlaceCode))   ' 場の色の帯
                e.Graphics.FillRectangle(brush, e.CellBounds.X + 2, e.CellBounds.Y + 4, 4, e.CellBounds.Height - 8)
            End Using
            e.Handled = True
        ElseIf e.ColumnIndex = ColOrder AndAlso r.OrderText <> "" Then
            e.PaintBackground(e.CellBounds, True)
            Dim bracket As Func(Of Integer, Integer) = Function(n As Integer) If(r.Finishers.FirstOrDefault(Function(f) f.Number = n)?.Bracket, 0)
            Theme.DrawCombination(e.Graphics, r.OrderText, e.CellBounds, Theme.UiFontBold, bracket)
            e.Handled = True
        End If
    End Sub

    ''' <summary>表示中の日付の結果を再取得する</summary>
    Private Async Sub StartRefresh()
        If _refreshing Then Return
        _refreshing = True
        Dim day = _datePicker.Value.Date
        Try
            ' The date is captured first so the result belongs to the day that was requested.
            Await Task.Run(Function() _service.RefreshAsync(day, _cts.Token))
        Catch ex As OperationCanceledException
        Finally
            _refreshing = False
            ' Always marks dirty, even on cancellation, so the grid shows whatever the service now
            ' holds.
            _dirty = True
        End Try
        ' If the date changed while this fetch ran, the new day's RefreshNow was turned away by
        ' the guard, so it is run again here.
        If Not _cts.IsCancellationRequested AndAlso _datePicker.Value.Date <> day Then RefreshNow()
    End Sub

End Class
