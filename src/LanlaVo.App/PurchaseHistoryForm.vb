' Shows the purchase ledger for one chosen day in a grid and joins each entry with that day's
' published results to show hits, payouts and a profit summary. Rebuild runs when the date
' changes, when the refresh button is clicked, and every two seconds on a timer. It redraws the
' grid only when a digest of the displayed text changes. The combination column is custom-painted
' as cards, and LayoutCombos does the wrapping both for painting and for row heights. Row heights
' are recalculated after width changes through a deferred BeginInvoke call, and the audit buttons
' appear only when an audit directory is given.
Imports System.ComponentModel
Imports System.IO
Imports System.Globalization
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Results

''' <summary>購入した買い目の台帳を日付ごとに表示する読み取り専用の画面。結果が出たレースは払戻と収支も示す。行をダブルクリックするとそのレースへ移る。</summary>
Friend NotInheritable Class PurchaseHistoryForm
    Inherits Form

    ''' <summary>
    ''' These indices must follow the order of the columns in BuildLedgerSection and the order of
    ''' the values passed to Rows.Add in Rebuild.
    ''' </summary>
    Private Const ColTime As Integer = 0
    Private Const ColVenue As Integer = 1
    Private Const ColRace As Integer = 2
    Private Const ColBetType As Integer = 3
    Private Const ColCombos As Integer = 4
    Private Const ColPoints As Integer = 5
    Private Const ColAmount As Integer = 6
    Private Const ColStatus As Integer = 7
    Private Const ColResult As Integer = 8

    Private ReadOnly _ledger As PurchaseLedger
    Private ReadOnly _results As ResultsService
    Private ReadOnly _clock As IClock
    ''' <summary>
    ''' Called with the parsed race key when a row is double-clicked; it may be Nothing, because the
    ''' call uses ?.Invoke.
    ''' </summary>
    Private ReadOnly _onSelectRace As Action(Of RaceKey)
    ''' <summary>
    ''' Optional: for a race, it gives a function that maps a number to its bracket number for card
    ''' painting; when it is Nothing, non-bracket bet types are drawn with no bracket function.
    ''' </summary>
    Private ReadOnly _bracketOf As Func(Of RaceKey, Func(Of Integer, Integer))
    ''' <summary>
    ''' If this is empty, the verify and open-folder buttons are never created.
    ''' </summary>
    Private ReadOnly _auditDirectory As String

    Private ReadOnly _datePicker As New DateTimePicker()
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _summary As New Label()
    ''' <summary>
    ''' Each tick calls Rebuild so that newly published results appear; the timer is started in
    ''' OnShown and stopped in OnFormClosed.
    ''' </summary>
    Private ReadOnly _uiTimer As New Timer() With {.Interval = 2000}

    ''' <summary>組番列のカードが改行で折り返す1行の高さ。</summary>
    Private Const ComboLineHeight As Integer = 26

    Public Sub New(ledger As PurchaseLedger, results As ResultsService, clock As IClock,
                   day As Date, onSelectRace As Action(Of RaceKey),
                   Optional bracketOf As Func(Of RaceKey, Func(Of Integer, Integer)) = Nothing,
                   Optional auditDirectory As String = "")
        _ledger = ledger
        _results = results
        _clock = clock
        _onSelectRace = onSelectRace
        _bracketOf = bracketOf
        ' The two-argument If turns an explicit Nothing into an empty string, so later comparisons
        ' with "" hold.
        _auditDirectory = If(auditDirectory, "")
        Text = "購入記録"
        Theme.StyleForm(Me)
        Size = New Size(1100, 640)
        MinimumSize = New Size(760, 420)
        StartPosition = FormStartPosition.CenterParent

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 78, .BackColor = Theme.PanelColor,
                                      .Padding = New Padding(12, 0, 12, 0)}
        Dim head As New Label With {.Text = "購入記録", .Font = Theme.HeadingFont, .ForeColor = Theme.AccentColor,
                                    .AutoSize = True, .Location = New Point(12, 14)}
        _datePicker.Format = DateTimePickerFormat.Custom
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Width = 150
        _datePicker.Location = New Point(130, 13)
        ' The value is set before the ValueChanged handler is attached, so construction does not
        ' trigger Rebuild; the first build happens in OnShown.
        _datePicker.Value = day.Date
        AddHandler _datePicker.ValueChanged, Sub(s, e) Rebuild()
        Dim refresh As New Button With {.Text = "更新", .Size = New Size(64, 28), .Location = New Point(300, 12)}
        Theme.StyleButton(refresh)
        AddHandler refresh.Click, Sub(s, e) Rebuild()
        Dim note As New Label With {
            .Text = "「要確認」は、確定の OK のあと投票結果を確認できなかった買い目です。即PAT の投票履歴で確かめてください。",
            .AutoSize = True, .ForeColor = Theme.DimColor, .Font = Theme.SmallFont, .Location = New Point(14, 52)}
        header.Controls.AddRange({head, _datePicker, refresh, note})

        If _auditDirectory <> "" Then
            ' 証跡の保存先があるときだけ、照合とフォルダーを開くボタンを出す。
            Dim verifyButton As New Button With {.Text = "証跡を確かめる", .Size = New Size(130, 28),
                                                 .Location = New Point(380, 12)}
            Theme.StyleButton(verifyButton)
            AddHandler verifyButton.Click, Sub(s, e) VerifyAudit()
            Dim openButton As New Button With {.Text = "証跡のフォルダー", .Size = New Size(130, 28),
                                               .Location = New Point(518, 12)}
            Theme.StyleButton(openButton)
            AddHandler openButton.Click, Sub(s, e) OpenAuditFolder()
            header.Controls.AddRange({verifyButton, openButton})
        End If

        Dim body As New Panel With {.Dock = DockStyle.Fill}
        BuildLedgerSection(body)
        ' The Fill body is added before the Top header so that docking gives the header its strip
        ' first and the body fills the rest.
        Controls.Add(body)
        Controls.Add(header)

        AddHandler _uiTimer.Tick, Sub(s, e) Rebuild()
    End Sub

    ''' <summary>購入の証跡を照合し、結果をそのまま見せる。</summary>
    Private Sub VerifyAudit()
        Me.Cursor = Cursors.WaitCursor
        Dim v As AuditVerifyResult
        Try
            ' Only I/O and access errors are caught and reported; any other exception propagates,
            ' and Finally restores the cursor either way.
            v = PurchaseAuditLog.Verify(_auditDirectory)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, "証跡を読めませんでした: " & ex.Message, "購入の証跡",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try

        Dim lines As New List(Of String) From {v.Summary()}
        If v.Records = 0 Then lines.Add("まだ記録がありません（購入・自動購入・確認の画面の答えを、ここに残します）。")
        ' At most 15 problems are listed; for example, 20 problems give 15 bullet lines followed
        ' by a "…ほか 5件" line.
        For Each p In v.Problems.Take(15)
            lines.Add("・" & p)
        Next
        If v.Problems.Count > 15 Then lines.Add($"・…ほか {v.Problems.Count - 15}件")
        lines.Add("")
        lines.Add("お問い合わせのときは、「証跡のフォルダー」で開いたフォルダー（Audit）を、まるごと zip にして送ってください。")
        lines.Add("保存先: " & _auditDirectory)
        ' The icon is Information when the verification result is Ok, and Warning otherwise.
        MessageBox.Show(Me, String.Join(Environment.NewLine, lines), "購入の証跡",
                        MessageBoxButtons.OK, If(v.Ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    ''' <summary>証跡のフォルダーをエクスプローラーで開く。</summary>
    Private Sub OpenAuditFolder()
        Try
            ' Creating the folder first lets the file manager open it even before any record has
            ' been written.
            Directory.CreateDirectory(_auditDirectory)
            ' ShellOpen failures arrive as Win32Exception, which is why that type is included in
            ' the filter below.
            ShellOpen(_auditDirectory)
        Catch ex As Exception When TypeOf ex Is IOException OrElse
            TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Win32Exception
            MessageBox.Show(Me, "フォルダーを開けませんでした: " & ex.Message, "購入の証跡",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub BuildLedgerSection(host As Control)
        Theme.StyleGrid(_grid)
        _grid.Dock = DockStyle.Fill
        _grid.MultiSelect = False
        _grid.RowTemplate.Height = 28
        _grid.AllowUserToResizeRows = False  ' 行の高さは組番の数に応じて自動で決まるので手では動かさない
        AddColumns(_grid, {("時刻", 70, DataGridViewContentAlignment.MiddleCenter),
                           ("場", 70, DataGridViewContentAlignment.MiddleLeft),
                           ("R", 36, DataGridViewContentAlignment.MiddleRight),
                           ("券種", 56, DataGridViewContentAlignment.MiddleCenter),
                           ("組番", 260, DataGridViewContentAlignment.MiddleLeft),
                           ("点数", 50, DataGridViewContentAlignment.MiddleRight),
                           ("金額", 90, DataGridViewContentAlignment.MiddleRight),
                           ("状態", 80, DataGridViewContentAlignment.MiddleCenter),
                           ("結果", 240, DataGridViewContentAlignment.MiddleLeft)})
        ' The format works because TotalYen is stored in the cell as a number, not as text; for
        ' example, 1200 displays as ¥1,200.
        _grid.Columns(ColAmount).DefaultCellStyle.Format = "¥#,0"
        _grid.Columns(ColAmount).DefaultCellStyle.Font = Theme.MonoFont
        Dim combosColumn As DataGridViewColumn = _grid.Columns(ColCombos)
        combosColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill  ' 表幅に合わせて広がり、広くなると行が折り返す
        combosColumn.MinimumWidth = 260
        ' Only the result column wraps text natively; the combination column wraps through its own
        ' card layout instead.
        _grid.Columns(ColResult).DefaultCellStyle.WrapMode = DataGridViewTriState.True

        ' 組番は1行に収まらないことがある。行はカードが折り返したときだけ
        ' 伸ばし、組番の列の幅が変わったら折り返し方も変わるのでそのぶん伸ばし直す。
        AddHandler _grid.CellPainting, AddressOf OnCombosCellPainting
        ' Only width changes to the combination column affect wrapping, so other columns do not
        ' trigger a re-height.
        AddHandler _grid.ColumnWidthChanged, Sub(s, e)
                                                 If e.Column.Index = ColCombos Then ScheduleRowHeights()
                                             End Sub
        AddHandler _grid.CellFormatting, AddressOf OnCellFormatting
        AddHandler _grid.CellDoubleClick, Sub(s, e)
                                              ' A double-click on the header row gives a row index
                                              ' of -1 and is ignored.
                                              If e.RowIndex < 0 Then Return
                                              Dim data = TryCast(_grid.Rows(e.RowIndex).Tag, RowData)
                                              If data IsNot Nothing Then _onSelectRace?.Invoke(RaceKeyOf(data.Entry))
                                          End Sub

        Dim caption = SectionCaption("このアプリから購入した買い目（状態が「テスト」の行は、自動購入のテストの買い目です。購入していません）")
        StyleSummary(_summary)
        Dim bottom As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 0, 12, 0)}
        bottom.Controls.Add(_grid)

        ' The Fill panel is added before the Top caption and the Bottom summary so that both
        ' docked labels claim their strips first.
        host.Controls.Add(bottom)
        host.Controls.Add(caption)
        host.Controls.Add(_summary)
    End Sub

    ''' <summary>組番を、表の幅に収まる数だけ左から並べ、収まらなくなったら次の行へ送る。
    ''' 描くときと行の高さを見積もるときのどちらでも同じ数え方を使うための共通の式。
    ''' 戻り値: 各組番のカードの矩形と、使う行の数。</summary>
    Private Shared Function LayoutCombos(combos As IReadOnlyList(Of String),
                                         width As Integer) As (Rects As List(Of Rectangle), Lines As Integer)
        ' For each combination, one rectangle is added in order, so index i of Rects matches index
        ' i of the combinations list, which the painter relies on.
        Dim rects As New List(Of Rectangle)
        Dim x = 0, line = 0
        For Each combo In combos
            ' Math.Max(1, …) keeps a combination that parses to zero numbers at the width of a
            ' one-number card.
            Dim n = Math.Max(1, BetTypeInfo.ParseCombination(combo).Length)
            ' Worked example: a three-number combination gives 6+72+22+8 = 108 pixels, and a
            ' two-number one gives 6+48+11+8 = 73.
            Dim w = 6 + n * 24 + (n - 1) * 11 + 8  ' 左余白 + 頭カード列 + 区切り + 右パディング
            If x > 0 AndAlso x + w > width Then
                x = 0
                line += 1
            End If
            rects.Add(New Rectangle(x, line * ComboLineHeight, w, ComboLineHeight))
            x += w
        Next
        ' An empty list still reports one line, so the row keeps the minimum height.
        Return (rects, line + 1)
    End Function

    ''' <summary>組番の列の幅に合わせて、各行の高さを折り返し方に合わせて伸ばし直す。</summary>
    Private Sub UpdateRowHeights()
        ' Subtracting 4 matches the painter's CellBounds.Width - 4, so height estimation and
        ' drawing wrap at exactly the same points.
        Dim width = _grid.Columns(ColCombos).Width - 4
        For Each row As DataGridViewRow In _grid.Rows
            Dim data = TryCast(row.Tag, RowData)
            If data Is Nothing Then Continue For
            Dim lines = LayoutCombos(data.Entry.Combinations, width).Lines
            ' The height never drops below 28, the template height; for example, 2 lines give
            ' 2*26+4 = 56.
            Dim h = Math.Max(28, lines * ComboLineHeight + 4)
            ' Assigning only when the value differs avoids triggering another grid layout pass for
            ' unchanged rows.
            If row.Height <> h Then row.Height = h
        Next
    End Sub

    ''' <summary>
    ''' True while an update is queued; it folds several width-change events into one
    ''' UpdateRowHeights call.
    ''' </summary>
    Private _rowHeightsPending As Boolean

    ''' <summary>描画の途中で行の高さを変えると列の幅をもういちど開くやり直しになるので、
    ''' 描画を終えた直後（次のメッセージ）に伸ばす。</summary>
    Private Sub ScheduleRowHeights()
        ' BeginInvoke needs a window handle, so before the handle exists nothing is queued.
        If _rowHeightsPending OrElse Not _grid.IsHandleCreated Then Return
        _rowHeightsPending = True
        _grid.BeginInvoke(Sub()
                              _rowHeightsPending = False
                              ' The queued call can run after the form has closed, hence the
                              ' IsDisposed check.
                              If Not _grid.IsDisposed Then UpdateRowHeights()
                          End Sub)
    End Sub

    ''' <summary>組番の列を角丸のカードで描き、表の幅に収まらない分は改行する。</summary>
    Private Sub OnCombosCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex <> ColCombos Then Return
        Dim data = TryCast(_grid.Rows(e.RowIndex).Tag, RowData)
        If data Is Nothing Then Return

        ' Passing True also paints the selection background, so selected rows keep their highlight
        ' behind the cards.
        e.PaintBackground(e.CellBounds, True)
        Dim layout = LayoutCombos(data.Entry.Combinations, e.CellBounds.Width - 4)
        Dim bracket As Func(Of Integer, Integer) = Nothing
        ' For bracket bet types the numbers are already bracket numbers, so the identity function
        ' is used instead of _bracketOf.
        If BetTypeInfo.IsBracket(data.Entry.BetType) Then
            bracket = Function(n) n  ' 枠番指定、その番号自体が枠番
        ElseIf _bracketOf IsNot Nothing Then
            bracket = _bracketOf(RaceKeyOf(data.Entry))
        End If
        ' Clipping keeps an overflowing card, such as a first card wider than the cell, from
        ' drawing into neighbouring cells.
        e.Graphics.SetClip(e.CellBounds)
        For i = 0 To layout.Rects.Count - 1
            Dim rc = layout.Rects(i)
            ' The 2-pixel offset matches the 4 pixels removed from the layout width, giving equal
            ' insets on both sides.
            rc.Offset(e.CellBounds.X + 2, e.CellBounds.Y + 2)
            Theme.DrawCombination(e.Graphics, data.Entry.Combinations(i), rc, Theme.UiFontBold, bracket)
        Next
        e.Graphics.ResetClip()
        ' Marking the event handled suppresses the default painting of the space-joined
        ' combination text stored in the cell.
        e.Handled = True
    End Sub

    Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim data = TryCast(_grid.Rows(e.RowIndex).Tag, RowData)
        If data Is Nothing Then Return
        If e.ColumnIndex = ColStatus Then
            e.CellStyle.ForeColor = StatusColor(data.Entry.Status)
        ElseIf e.ColumnIndex = ColResult Then
            ' A row with a payout is coloured blue for a test row and accent colour otherwise; a
            ' zero payout, whether pending or a miss, is dimmed.
            e.CellStyle.ForeColor = If(data.PayoutYen > 0, If(data.Entry.Status = LedgerStatus.Test,
                                                              Theme.BlueColor, Theme.AccentColor), Theme.DimColor)
        End If
    End Sub

    Private Sub Rebuild()
        Dim day = _datePicker.Value.Date

        ' Newest entries come first, and the columns are not sortable, so this order is what the
        ' user sees.
        Dim entries = _ledger.Entries(day).OrderByDescending(Function(e) e.Time).ToList()
        ' Only results with at least one payout are kept, keyed by the race's string form; each
        ' race must appear once for ToDictionary, and entry.Race must use the same string form for
        ' the lookup below to match.
        Dim results = _results.GetResults(day).Where(Function(r) r.Payouts.Count > 0).
            ToDictionary(Function(r) r.Race.ToString())

        ' 金額と状態は常に表示し、結果は該当レースの結果が公開されたら表内で更新する
        ' （毎回画面を作り直さないよう、表示に使う文字列を比べてから反映する）。
        Dim items As New List(Of (Row As RowData, Result As String))
        For Each entry In entries
            Dim data As New RowData With {.Entry = entry}
            Dim result = ""
            Dim result_decided As RaceResult = Nothing
            ' テストの行は購入していないので、結果は「買っていたら …」の形で示す。
            Dim simulated = (entry.Status = LedgerStatus.Test)
            ' A published result takes priority over every status branch below, so a Failed or
            ' DryRun entry that tracks results still shows its hit or miss.
            If entry.TracksResult AndAlso results.TryGetValue(entry.Race, result_decided) Then
                data.Decided = True
                Dim body = BetHits.Find(entry, result_decided)
                ' Item1 is the label and Item2 is the amount of each hit; for example, hits of
                ' 1,230 and 540 yen give a PayoutYen of 1,770.
                data.PayoutYen = body.Sum(Function(h) h.Item2)
                result = If(body.Count <= 0, $"はずれ（{result_decided.OrderText}）",
                           "的中 " & String.Join("、", body.Select(Function(h) $"{h.Item1} {h.Item2:#,0}円")))
                If simulated Then result = "買っていたら " & result
            ElseIf entry.Status = LedgerStatus.Failed Then
                result = entry.Message
            ElseIf entry.Status = LedgerStatus.DryRun Then
                result = "購入していません（動作確認モード）"
            ElseIf simulated Then
                result = "購入していません（結果待ち）"
            ElseIf entry.CountsAsSpent Then
                result = "結果待ち"
            End If
            ' 自動購入（「自動:」）とテスト（「テスト:」）の行は、Source を結果の前に付けて示す。
            If entry.Source.StartsWith("自動:", StringComparison.Ordinal) OrElse
               entry.Source.StartsWith("テスト:", StringComparison.Ordinal) Then
                result = $"［{entry.Source}］{result}"
            End If
            items.Add((data, result))
        Next

        ' 表示する内容が変わったときだけ表を作り直す。
        Dim digest = String.Join("|", items.Select(Function(it) $"{it.Row.Entry.OrderId}:{it.Row.Entry.Status}:{it.Result}"))
        If digest <> CStr(_grid.Tag) OrElse _grid.Rows.Count <> items.Count Then
            _grid.Tag = digest
            _grid.SuspendLayout()
            _grid.Rows.Clear()
            For Each it In items
                Dim entry = it.Row.Entry
                ' Race is split on '-' in the same way as in RaceKeyOf: the second part is the
                ' venue number, and the third is the race number with leading zeros removed, so
                ' "07" shows as 7. With fewer than two parts, the whole Race string is shown as
                ' the venue.
                Dim parts = entry.Race.Split("-"c)
                Dim venue = If(parts.Length >= 2, VenueCatalog.VenueName(CInt(parts(1))), entry.Race)
                Dim race = If(parts.Length >= 3, parts(2).TrimStart("0"c), "")
                Dim index = _grid.Rows.Add(entry.Time.ToString("HH:mm:ss"), venue, race,
                             BetTypeInfo.DisplayName(entry.BetType),
                             String.Join(" ", entry.Combinations), entry.Combinations.Count, entry.TotalYen,
                             StatusText(entry.Status), it.Result)
                _grid.Rows(index).Tag = it.Row
            Next
            ' Called directly rather than scheduled, because the rows were just replaced and
            ' layout is suspended.
            UpdateRowHeights()
            _grid.ResumeLayout()

            ' Only entries that count as spent enter the totals, and profit uses only those with a
            ' result. For example, 3,000 yen spent and 4,500 yen paid out show "+1,500", and the
            ' third format section prints an even result as "0".
            Dim paid = items.Where(Function(it) it.Row.Entry.CountsAsSpent).ToList()
            Dim spent = paid.Sum(Function(it) it.Row.Entry.TotalYen)
            Dim decided = paid.Where(Function(it) it.Row.Decided).ToList()
            Dim spentDecided = decided.Sum(Function(it) it.Row.Entry.TotalYen)
            Dim payoutDecided = decided.Sum(Function(it) it.Row.PayoutYen)
            ' This counts Unknown entries among all rows, not only among those counted as spent.
            Dim gross = items.AsEnumerable().Count(Function(it) it.Row.Entry.Status = LedgerStatus.Unknown)
            ' テストの行は収支に含めず、別に示す。
            Dim simulated = items.Where(Function(it) it.Row.Entry.Status = LedgerStatus.Test).ToList()
            Dim line = ""
            If simulated.Count > 0 Then
                Dim simulatedDecided = simulated.Where(Function(it) it.Row.Decided).ToList()
                Dim simulatedPayout = simulatedDecided.Sum(Function(it) it.Row.PayoutYen)
                line = $"　　テスト（購入なし） {simulated.Count}件 {simulated.Sum(Function(it) it.Row.Entry.TotalYen):#,0}円ぶん" &
                       If(simulatedDecided.Count = 0, "", $"（結果が出たぶん: 買っていたら 払戻 {simulatedPayout:#,0}円　収支 {simulatedPayout - simulatedDecided.Sum(Function(it) it.Row.Entry.TotalYen):+#,0;-#,0;0}円）")
            End If
            ' 要確認の件数は別に示す。
            _summary.Text = $"購入 {paid.Count}件 計 {spent:#,0}円" &
                            If(gross = 0, "", $"（うち要確認 {gross}件）") &
                            If(decided.Count = 0, "", $"　　結果が出たぶん: 購入 {spentDecided:#,0}円　払戻 {payoutDecided:#,0}円　収支 {payoutDecided - spentDecided:+#,0;-#,0;0}円") &
                            line
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Theme.UseDarkScrollbars(_grid)
        _uiTimer.Start()
        ' The timer starts before the first Rebuild, and both run only once the form is visible.
        Rebuild()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The timer is stopped first so that no tick calls Rebuild on a closing form.
        _uiTimer.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>表示する日を切り替える。</summary>
    Public Sub ShowDay(day As Date)
        ' Assigning a new date fires ValueChanged, which runs Rebuild; the comparison skips the
        ' assignment when the day is already shown.
        If _datePicker.Value.Date <> day.Date Then _datePicker.Value = day.Date
    End Sub

    Private Shared Sub AddColumns(grid As DataGridView, cols() As (Title As String, Width As Integer, Align As DataGridViewContentAlignment))
        For Each col In cols
            Dim tc As New DataGridViewTextBoxColumn With {.HeaderText = col.Title, .Width = col.Width,
                                                          .SortMode = DataGridViewColumnSortMode.NotSortable}
            tc.DefaultCellStyle.Alignment = col.Align
            tc.HeaderCell.Style.Alignment = col.Align
            grid.Columns.Add(tc)
        Next
    End Sub

    Private Shared Function SectionCaption(text As String) As Label
        Return New Label With {.Text = text, .Dock = DockStyle.Top, .Height = 32, .Font = Theme.UiFontBold,
                               .ForeColor = Theme.AccentColor, .Padding = New Padding(12, 8, 0, 0)}
    End Function

    Private Shared Sub StyleSummary(l As Label)
        l.Dock = DockStyle.Bottom
        l.Height = 32
        l.Padding = New Padding(14, 0, 0, 0)
        l.TextAlign = ContentAlignment.MiddleLeft
        l.ForeColor = Theme.TextColor
        l.BackColor = Theme.PanelColor
    End Sub

    ''' <summary>
    ''' Expects a Race with at least three '-'-separated parts: a yyyyMMdd date, a venue number and
    ''' a race number. Anything else throws from the indexing, ParseExact or CInt.
    ''' </summary>
    Private Shared Function RaceKeyOf(entry As LedgerEntry) As RaceKey
        Dim parts = entry.Race.Split("-"c)
        Dim day = Date.ParseExact(parts(0), "yyyyMMdd", CultureInfo.InvariantCulture)
        Return New RaceKey(day, CInt(parts(1)), CInt(parts(2)))
    End Function

    Private Shared Function StatusText(s As LedgerStatus) As String
        Select Case s
            Case LedgerStatus.Confirmed : Return "購入済み"
            Case LedgerStatus.Unknown : Return "要確認"
            Case LedgerStatus.DryRun : Return "動作確認"
            Case LedgerStatus.Failed : Return "失敗"
            Case LedgerStatus.Prepared : Return "入力のみ"
            Case LedgerStatus.Test : Return "テスト"
            ' Any status not listed falls back to the enum member's name.
            Case Else : Return s.ToString()
        End Select
    End Function

    Private Shared Function StatusColor(s As LedgerStatus) As Color
        Select Case s
            Case LedgerStatus.Confirmed : Return Theme.AccentColor
            Case LedgerStatus.Unknown : Return Theme.AmberColor
            Case LedgerStatus.DryRun : Return Theme.DimColor
            Case LedgerStatus.Failed : Return Theme.FaintColor
            Case LedgerStatus.Prepared : Return Theme.AmberColor
            Case LedgerStatus.Test : Return Theme.BlueColor
            ' Unlisted statuses use the normal text colour.
            Case Else : Return Theme.TextColor
        End Select
    End Function

    ''' <summary>行に保持する値。</summary>
    Private NotInheritable Class RowData
        Public Entry As LedgerEntry
        Public Decided As Boolean
        Public PayoutYen As Long
    End Class
End Class
