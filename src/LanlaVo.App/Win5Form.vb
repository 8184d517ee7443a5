' Builds the WIN5 picking screen. It shows five target races, each as a row of numbered toggle
' buttons plus an "all" button, and below them a unit-amount box, a points and total summary, a
' problem list and a ledger line. Picks flow from the check boxes through BuildOrder into a
' Win5Order, which Recalculate and UpdateGuardState use to fill the summary, run Win5Guard and
' enable the place button. A one-second timer refreshes the deadline title, re-reads the targets
' and rebuilds a leg's buttons when its race fingerprint changes. The _building flag mutes
' recalculation during bulk changes, and _placing blocks re-entry and closing while a purchase is
' awaited.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase

''' <summary>
''' WIN5（完全セレクト）用の画面。対象の 5 レース × 各レースの馬を選び、
''' 1点あたりの金額を決めて、確認のあと即PAT に投入する
''' （<see cref="_buy"/> が null の間は購入できない／動作確認モードでは購入はしない）。
''' 単勝オッズから、選んでいる馬の人気を表示する。
''' </summary>
Friend NotInheritable Class Win5Form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Called once in the constructor and again on every tick; a Nothing delegate or a Nothing
    ''' result is treated as an empty target list.
    ''' </summary>
    Private ReadOnly _getTargets As Func(Of IReadOnlyList(Of RaceInfo))
    ''' <summary>
    ''' Looked up per leg whenever leg texts are refreshed; a Nothing delegate or Nothing snapshot
    ''' makes the leg show the "odds not read yet" note instead of popularity.
    ''' </summary>
    Private ReadOnly _winOddsOf As Func(Of RaceKey, OddsSnapshot)
    Private ReadOnly _settings As PurchaseSettings
    ''' <summary>
    ''' May be Nothing; then TodaysEntries returns an empty list and the ledger line omits the file
    ''' path.
    ''' </summary>
    Private ReadOnly _ledger As Win5Ledger
    Private ReadOnly _clock As IClock
    ''' <summary>
    ''' When Nothing, the place button stays disabled and PlaceAsync returns immediately.
    ''' </summary>
    Private ReadOnly _buy As Func(Of Win5Order, Task(Of IReadOnlyList(Of Win5LedgerEntry)))

    ''' <summary>
    ''' 購入の確認を記録するための欄（<see cref="PurchaseAuditLog"/>）。呼び出し側が渡す。
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Audit As PurchaseAuditLog

    Private ReadOnly _banner As New Label()
    Private ReadOnly _title As New Label()
    Private ReadOnly _legsPanel As New TableLayoutPanel()
    Private ReadOnly _unitCombo As New ComboBox()
    Private ReadOnly _summary As New Label()
    Private ReadOnly _problems As New Label()
    Private ReadOnly _ledgerLine As New Label()
    Private ReadOnly _placeButton As New Button()
    Private ReadOnly _toolTip As New ToolTip()
    ''' <summary>
    ''' Started only once the form is shown and disposed on close; each tick drives OnTick.
    ''' </summary>
    Private ReadOnly _timer As New Timer() With {.Interval = 1000}

    ''' <summary>
    ''' One row per target race, in target order; LegRow.Index is the position in _targets used by
    ''' CurrentRace.
    ''' </summary>
    Private ReadOnly _legs As New List(Of LegRow)()
    ''' <summary>
    ''' Starts empty so Count checks work before the first read of the targets.
    ''' </summary>
    Private _targets As IReadOnlyList(Of RaceInfo) = Array.Empty(Of RaceInfo)()
    ''' <summary>
    ''' While True, CheckedChanged handlers and Recalculate skip their work, so a bulk change ends
    ''' with a single recalculation.
    ''' </summary>
    Private _building As Boolean
    ''' <summary>
    ''' True while the buy delegate is awaited; it blocks a second PlaceAsync, keeps the place
    ''' button disabled and cancels form closing.
    ''' </summary>
    Private _placing As Boolean
    ''' <summary>
    ''' Counts ticks so that every third tick runs a full Recalculate and the others only
    ''' UpdateGuardState.
    ''' </summary>
    Private _tick As Integer

    Public Sub New(getTargets As Func(Of IReadOnlyList(Of RaceInfo)),
                   winOddsOf As Func(Of RaceKey, OddsSnapshot),
                   settings As PurchaseSettings,
                   ledger As Win5Ledger,
                   clock As IClock,
                   buy As Func(Of Win5Order, Task(Of IReadOnlyList(Of Win5LedgerEntry))))
        _getTargets = getTargets
        _winOddsOf = winOddsOf
        _settings = settings
        _ledger = ledger
        _clock = clock
        _buy = buy

        Text = "WIN5"
        Theme.StyleForm(Me)
        Size = New Size(900, 960)
        MinimumSize = New Size(880, 760)
        StartPosition = FormStartPosition.CenterParent

        ' The eight row styles match the eight controls added below in order: banner, title, the
        ' legs panel that takes all spare height, then unit row, summary, problems, ledger line
        ' and buttons.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .Padding = New Padding(14, 10, 14, 10)
        }
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        For i = 1 To 5
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next

        _banner.AutoSize = True
        _banner.ForeColor = Theme.AmberColor
        _banner.Font = Theme.UiFontBold
        _banner.BackColor = Theme.RaisedColor
        _banner.Padding = New Padding(10, 8, 10, 8)
        _banner.Margin = New Padding(0, 0, 0, 8)
        _banner.MaximumSize = New Size(860, 0)
        ' The banner text is chosen once from DryRun; it is not updated if the settings change
        ' later.
        _banner.Text = If(_settings.DryRun,
            "【動作確認モード】「即PATで購入する」を押すと、確認のあと、即PAT にログインして WIN5（完全セレクト）の買い目と金額を入れ、「購入する」の手前で止めます（購入しません）。",
            "「即PATで購入する」を押すと、確認のあと、即PAT に自動でログインして WIN5（完全セレクト）を実際に購入します。購入した結果は「WIN5 の購入記録」に残ります。即PAT の投票履歴でも、購入できたかを必ず確かめてください。")
        layout.Controls.Add(_banner)

        _title.AutoSize = True
        _title.Font = Theme.HeadingFont
        _title.ForeColor = Theme.TextColor
        _title.Margin = New Padding(0, 0, 0, 6)
        layout.Controls.Add(_title)

        _legsPanel.Dock = DockStyle.Fill
        _legsPanel.ColumnCount = 1
        _legsPanel.AutoScroll = True
        _legsPanel.Margin = New Padding(0)
        layout.Controls.Add(_legsPanel)

        layout.Controls.Add(BuildUnitRow())

        _summary.AutoSize = True
        _summary.Font = Theme.HeadingFont
        _summary.ForeColor = Theme.AccentColor
        _summary.Margin = New Padding(0, 6, 0, 2)
        layout.Controls.Add(_summary)

        _problems.AutoSize = True
        _problems.ForeColor = Theme.RedColor
        _problems.MaximumSize = New Size(860, 0)
        _problems.Margin = New Padding(0, 2, 0, 2)
        layout.Controls.Add(_problems)

        _ledgerLine.AutoSize = True
        _ledgerLine.ForeColor = Theme.FaintColor
        _ledgerLine.Font = Theme.SmallFont
        _ledgerLine.MaximumSize = New Size(860, 0)
        _ledgerLine.Margin = New Padding(0, 2, 0, 4)
        layout.Controls.Add(_ledgerLine)

        layout.Controls.Add(BuildButtons())
        Controls.Add(layout)

        ' Targets are read before BuildLegs, and Recalculate runs afterwards so the summary,
        ' problems and button state are already set when the form first appears.
        _targets = If(_getTargets?.Invoke(), Array.Empty(Of RaceInfo)())
        BuildLegs()
        Recalculate()

        ' The timer is only started in Shown, so no tick runs before the form is on screen.
        AddHandler _timer.Tick, Sub(s, e) OnTick()
        AddHandler Shown, Sub(s, e) _timer.Start()
        ' Closing is refused while a purchase is being awaited.
        AddHandler FormClosing, Sub(s, e)
                                    If _placing Then e.Cancel = True
                                End Sub
        ' The timer and tooltip are not in the Controls collection, so they are disposed here
        ' explicitly.
        AddHandler FormClosed, Sub(s, e)
                                   _timer.Dispose()
                                   _toolTip.Dispose()
                               End Sub
    End Sub

    ''' <summary>
    ''' The unit row holds the per-point yen box between two labels; its value is read back through
    ''' UnitYen.
    ''' </summary>
    Private Function BuildUnitRow() As Control
        Dim row As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
        row.Margin = New Padding(0, 6, 0, 0)
        row.Controls.Add(New Label() With {
            .Text = "1点",
            .AutoSize = True,
            .ForeColor = Theme.DimColor,
            .Margin = New Padding(0, 9, 6, 0)
        })
        ' DropDown style lets the user type any amount; the preset list is only a shortcut, and
        ' UnitYen parses whatever text results.
        _unitCombo.DropDownStyle = ComboBoxStyle.DropDown
        _unitCombo.FlatStyle = FlatStyle.Flat
        _unitCombo.BackColor = Theme.RaisedColor
        _unitCombo.ForeColor = Theme.TextColor
        _unitCombo.Font = Theme.UiFont
        _unitCombo.Width = 100
        _unitCombo.Margin = New Padding(0, 5, 6, 0)
        For Each unit As Integer In {100, 200, 300, 500, 1000}
            _unitCombo.Items.Add(unit.ToString())
        Next
        ' Selects 100 as the default. The TextChanged handler is attached afterwards, so this does
        ' not trigger a Recalculate during construction.
        _unitCombo.SelectedIndex = 0
        ' TextChanged is used so that typed amounts, not only list picks, recalculate the summary.
        AddHandler _unitCombo.TextChanged, Sub(s, e) Recalculate()
        row.Controls.Add(_unitCombo)
        row.Controls.Add(New Label() With {
            .Text = "円（WIN5 は1点100円から。点数は5レースで選んだ頭数の積です）",
            .AutoSize = True,
            .ForeColor = Theme.DimColor,
            .Margin = New Padding(0, 9, 0, 0)
        })
        Return row
    End Function

    ''' <summary>
    ''' Rebuilds every leg row from _targets. _building stays True throughout so restoring check
    ''' states does not recalculate, and UpdateLegTexts fills headers and info once all rows exist.
    ''' It is called only from the constructor.
    ''' </summary>
    Private Sub BuildLegs()
        _building = True
        _legsPanel.SuspendLayout()
        _legsPanel.Controls.Clear()
        _legs.Clear()
        For i = 0 To _targets.Count - 1
            Dim race = _targets(i)
            Dim leg As New LegRow() With {
                .Index = i,
                .Race = race.Key
            }
            Dim box As New FlowLayoutPanel() With {
                .AutoSize = True,
                .FlowDirection = FlowDirection.TopDown,
                .WrapContents = False
            }
            box.Margin = New Padding(0, 0, 0, 10)
            box.BackColor = Theme.BgColor
            leg.Header.AutoSize = True
            leg.Header.Font = Theme.UiFontBold
            leg.Header.ForeColor = Theme.TextColor
            leg.Header.Margin = New Padding(0, 0, 0, 3)
            box.Controls.Add(leg.Header)
            leg.Host.AutoSize = True
            leg.Host.WrapContents = False
            leg.Host.Margin = New Padding(0, 0, 0, 2)
            box.Controls.Add(leg.Host)
            leg.Info.AutoSize = True
            leg.Info.Font = Theme.SmallFont
            leg.Info.ForeColor = Theme.DimColor
            leg.Info.MaximumSize = New Size(840, 0)
            leg.Info.Margin = New Padding(0, 0, 0, 0)
            box.Controls.Add(leg.Info)
            _legs.Add(leg)
            _legsPanel.Controls.Add(box)
            ' force=True builds the buttons regardless of the stored signature.
            RefreshLegButtons(leg, race, True)
        Next
        _legsPanel.ResumeLayout()
        _building = False
        UpdateLegTexts()
    End Sub

    ''' <summary>
    ''' Fingerprint of a leg's button layout: number of buttons, sorted scratched numbers and horse
    ''' count. For example, 16 buttons with horses 3 and 11 scratched among 16 entries gives
    ''' "16|3,11|16". RefreshLegButtons rebuilds only when this string changes.
    ''' </summary>
    Private Shared Function SignatureOf(race As RaceInfo) As String
        Dim numbers = String.Join(",", race.Horses.
            Where(Function(h) h.Scratched).
            Select(Function(h) h.Number).
            OrderBy(Function(n) n))
        Return $"{NumbersInRace(race)}|{numbers}|{race.Horses.Count}"
    End Function

    ''' <summary>
    ''' Button count for a leg: MaxNumber clamped to 2..18, or 18 when the race is Nothing or
    ''' MaxNumber is 0 or less. For example, MaxNumber 1 gives 2, 14 gives 14, 20 gives 18 and 0
    ''' gives 18.
    ''' </summary>
    Private Shared Function NumbersInRace(race As RaceInfo) As Integer
        Dim max = If(race Is Nothing, 0, race.MaxNumber)
        Return If(max > 0, Math.Max(2, Math.Min(18, max)), 18)
    End Function

    ''' <summary>
    ''' Replaces a leg's number buttons and its "all" button to match the race, keeping the current
    ''' picks where the numbers are still selectable.
    ''' </summary>
    Private Sub RefreshLegButtons(leg As LegRow, race As RaceInfo, Optional force As Boolean = False)
        Dim signature = SignatureOf(race)
        ' An unchanged layout keeps the existing buttons, so ticks with no scratchings or
        ' field-size change cost nothing.
        If Not force AndAlso signature = leg.Signature Then Return
        ' The caller's _building value is saved and restored, so a call from BuildLegs leaves the
        ' flag True and a call from OnTick returns it to False.
        Dim wasBuilding = _building
        _building = True
        ' Picks are captured before the old buttons are disposed so they can be reapplied to the
        ' new ones.
        Dim keep = leg.Selected()
        leg.Host.SuspendLayout()
        leg.Host.Controls.Clear()
        For Each btn In leg.Buttons
            btn.Dispose()
        Next
        leg.Buttons.Clear()
        leg.AllButton?.Dispose()
        ' Buttons are numbered 1..N in order, which is also the order that LegRow.Selected
        ' returns.
        For n = 1 To NumbersInRace(race)
            Dim capturedNumber = n
            Dim btn As New CheckBox()
            btn.Appearance = Appearance.Button
            btn.Text = n.ToString()
            btn.Tag = n
            btn.Size = New Size(34, 30)
            btn.Margin = New Padding(0, 0, 3, 0)
            btn.TextAlign = ContentAlignment.MiddleCenter
            btn.Font = NumberFont
            btn.FlatStyle = FlatStyle.Flat
            btn.Cursor = Cursors.Hand
            ' A number with no horse entry stays enabled; only a horse marked scratched disables
            ' its button.
            Dim horse = race.Horses.FirstOrDefault(Function(h) h.Number = capturedNumber)
            If horse IsNot Nothing AndAlso horse.Scratched Then
                btn.Enabled = False   ' 取消・除外の馬は選べない
            End If
            PaintNumberButton(btn, False, race)
            ' The race is looked up via CurrentRace at event time, so colours follow the latest
            ' _targets rather than the race seen when the button was built.
            AddHandler btn.CheckedChanged, Sub(s, e)
                                               PaintNumberButton(btn, btn.Checked, CurrentRace(leg.Index))
                                               UpdateAllButton(leg)
                                               If Not _building Then Recalculate()
                                           End Sub
            leg.Buttons.Add(btn)
            leg.Host.Controls.Add(btn)
        Next
        ' The "all" button is created after the number buttons, so it sits at the end of the row.
        Dim allButton As New Button()
        allButton.Text = "全"
        allButton.Size = New Size(46, 30)
        allButton.Margin = New Padding(4, 0, 0, 0)
        allButton.Font = NumberFont
        allButton.FlatStyle = FlatStyle.Flat
        allButton.Cursor = Cursors.Hand
        allButton.UseVisualStyleBackColor = False
        AddHandler allButton.Click, Sub(s, e) ToggleAll(leg)
        _toolTip.SetToolTip(allButton, "出走する馬すべてを選びます。取消・除外の馬は除きます（もう一度押すと外します）")
        leg.AllButton = allButton
        leg.Host.Controls.Add(allButton)
        ' A pick is restored only on an enabled button with the same number. A horse scratched
        ' since it was picked, or a number beyond the new count, is dropped.
        For Each cb In leg.Buttons
            cb.Checked = cb.Enabled AndAlso keep.Contains(CInt(cb.Tag))
        Next
        ' The signature is stored only after the rebuild completes, so the next tick compares
        ' against this layout.
        leg.Signature = signature
        UpdateAllButton(leg)
        leg.Host.ResumeLayout()
        _building = wasBuilding
    End Sub

    ''' <summary>
    ''' Returns Nothing for an index past the current target list; PaintNumberButton and
    ''' UpdateLegTexts both handle Nothing.
    ''' </summary>
    Private Function CurrentRace(index As Integer) As RaceInfo
        Return If(index < _targets.Count, _targets(index), Nothing)
    End Function

    ''' <summary>
    ''' Bracket comes from the race, or 0 when the race is unknown. Selected buttons take the
    ''' bracket colours with a thick accent border. Unselected ones use the panel background, with
    ''' text tinted toward the bracket colour for bracket 3 and above, otherwise dim.
    ''' </summary>
    Private Shared Sub PaintNumberButton(btn As ButtonBase, isOn As Boolean, race As RaceInfo)
        Dim bracket = If(race Is Nothing, 0, race.BracketOf(CInt(btn.Tag)))
        If isOn Then
            btn.BackColor = Theme.BracketBack(bracket)
            btn.ForeColor = Theme.BracketFore(bracket)
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.BorderSize = 2
        Else
            btn.BackColor = Theme.PanelColor
            btn.ForeColor = If(bracket >= 3,
                                Theme.Blend(Theme.FaintColor, Theme.BracketBack(bracket), 0.55),
                                Theme.DimColor)
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.BorderSize = 1
        End If
        ' Keeps the checked button-style box from using a different background than the one set
        ' above.
        btn.FlatAppearance.CheckedBackColor = btn.BackColor
    End Sub

    ''' <summary>
    ''' Numbers of enabled buttons only, so scratched horses are never candidates.
    ''' </summary>
    Private Shared Function AllCandidates(leg As LegRow) As List(Of Integer)
        Return leg.Buttons.Where(Function(b) b.Enabled).Select(Function(b) CInt(b.Tag)).ToList()
    End Function

    ''' <summary>
    ''' False when no button is enabled, so a leg with nothing selectable never shows its "all"
    ''' button as active.
    ''' </summary>
    Private Shared Function IsAllSelected(leg As LegRow) As Boolean
        Dim selected = leg.Selected()
        Dim candidates = AllCandidates(leg)
        Return candidates.Count > 0 AndAlso candidates.All(Function(n) selected.Contains(n))
    End Function

    ''' <summary>
    ''' Clears the leg when every candidate is already picked, otherwise picks every enabled number.
    ''' _building suppresses per-button recalculation so only the final Recalculate runs.
    ''' </summary>
    Private Sub ToggleAll(leg As LegRow)
        Dim selectAll = Not IsAllSelected(leg)
        _building = True
        For Each btn In leg.Buttons
            btn.Checked = selectAll AndAlso btn.Enabled
        Next
        _building = False
        UpdateAllButton(leg)
        Recalculate()
    End Sub

    ''' <summary>
    ''' Highlights the "all" button when every enabled number is picked and shows it dimmed
    ''' otherwise.
    ''' </summary>
    Private Shared Sub UpdateAllButton(leg As LegRow)
        Dim allButton = leg.AllButton
        ' AllButton is Nothing until the leg's first RefreshLegButtons.
        If allButton Is Nothing Then Return
        If IsAllSelected(leg) Then
            allButton.BackColor = Theme.AccentColor
            allButton.ForeColor = Theme.BgColor
            allButton.FlatAppearance.BorderColor = Theme.AccentColor
            allButton.FlatAppearance.MouseOverBackColor = Theme.AccentColor
            allButton.FlatAppearance.BorderSize = 2
        Else
            allButton.BackColor = Theme.PanelColor
            allButton.ForeColor = Theme.DimColor
            allButton.FlatAppearance.BorderColor = Theme.BorderColor
            allButton.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            allButton.FlatAppearance.BorderSize = 1
        End If
    End Sub

    ''' <summary>
    ''' Unchecks every leg under _building, then recalculates once.
    ''' </summary>
    Private Sub ClearAll()
        _building = True
        For Each leg In _legs
            For Each btn In leg.Buttons
                btn.Checked = False
            Next
            UpdateAllButton(leg)
        Next
        _building = False
        Recalculate()
    End Sub

    ''' <summary>
    ''' For each leg, refreshes the header, per-number tooltips and the info line. Each text is
    ''' assigned only when it differs from the current one.
    ''' </summary>
    Private Sub UpdateLegTexts()
        For Each leg In _legs
            Dim race = CurrentRace(leg.Index)
            If race Is Nothing Then Continue For
            ' Optional parts appear only when known: grade when non-empty, start time when
            ' TimeKnown, field size when MaxNumber is above 0, and a cancelled mark.
            Dim header = $"{leg.Index + 1}レース目　{race.Key.VenueName}{race.Key.RaceNo}R　{race.RaceName}" &
                If(race.Grade <> "", $"（{race.Grade}）", "") &
                If(race.TimeKnown, $"　発走 {race.StartTime:HH:mm}", "") &
                If(race.MaxNumber > 0, $"　{race.MaxNumber}頭", "") &
                If(race.Status = RaceSaleStatus.Cancelled, "　【中止】", "")
            If leg.Header.Text <> header Then leg.Header.Text = header

            Dim win = _winOddsOf?.Invoke(race.Key)
            ' Maps horse number to odds text and popularity; combinations that do not parse as an
            ' integer are skipped.
            Dim odds As New Dictionary(Of Integer, (Text As String, Popularity As Integer))
            If win IsNot Nothing Then
                For Each entry In win.Ranked()
                    Dim n As Integer
                    If Integer.TryParse(entry.Combination, n) Then
                        ' Unavailable odds are shown as "-" but keep their popularity.
                        odds(n) = (If(entry.Odds.IsAvailable, entry.Odds.ToString(), "-"), entry.Popularity)
                    End If
                Next
            End If
            For Each btn In leg.Buttons
                Dim number = CInt(btn.Tag)
                Dim info = race.HorseName(number)
                Dim oddsTip As (Text As String, Popularity As Integer) = Nothing
                Dim hasOdds = odds.TryGetValue(number, oddsTip)
                Dim horse = race.Horses.FirstOrDefault(Function(h) h.Number = number)
                ' The odds part is added only when popularity is above 0; scratched horses get
                ' their note, or "取消" when the note is empty.
                Dim tip = $"{number} {If(info = "", "（馬名はまだ読んでいません）", info)}" &
                    If(hasOdds AndAlso oddsTip.Popularity > 0, $"　単勝 {oddsTip.Text}（{oddsTip.Popularity}番人気）", "") &
                    If(horse IsNot Nothing AndAlso horse.Scratched, $"（{If(horse.Note = "", "取消", horse.Note)}）", "")
                If _toolTip.GetToolTip(btn) <> tip Then _toolTip.SetToolTip(btn, tip)
            Next

            Dim selected = leg.Selected()
            Dim detail As String
            If selected.Count > 0 Then
                ' At most eight picks are listed; for example, 10 picks show the first eight
                ' followed by "…".
                Dim shown = selected.Take(8).Select(Function(n) HorseText(race, n, odds)).ToList()
                detail = $"選んだ馬（{selected.Count}頭）: " & String.Join("　", shown) & If(selected.Count > 8, "　…", "")
            ElseIf odds.Count > 0 Then
                ' With nothing picked, shows the three most popular horses, ignoring popularity 0.
                Dim popular = odds.Where(Function(kv) kv.Value.Popularity > 0).
                    OrderBy(Function(kv) kv.Value.Popularity).Take(3).
                    Select(Function(kv) $"{kv.Value.Popularity}番人気 {HorseText(race, kv.Key, odds)}").ToList()
                detail = "単勝の人気: " & String.Join("　", popular)
            Else
                detail = "単勝オッズはまだ読んでいません（この画面を開いている間に、数分おきに読みます）。"
            End If
            ' The fetch time is appended whenever a snapshot exists, even when it yielded no
            ' parsed entries.
            If win IsNot Nothing Then detail &= $"　（単勝 {win.FetchedAt:HH:mm} 現在）"
            If leg.Info.Text <> detail Then leg.Info.Text = detail
        Next
    End Sub

    ''' <summary>
    ''' Formats "number name odds倍（popularity人気）"; the name is left out when empty, and the odds
    ''' part only appears when popularity is above 0.
    ''' </summary>
    Private Shared Function HorseText(race As RaceInfo, n As Integer,
                                      odds As Dictionary(Of Integer, (Text As String, Popularity As Integer))) As String
        Dim info = race.HorseName(n)
        Dim tip As (Text As String, Popularity As Integer) = Nothing
        Dim hasOdds = odds.TryGetValue(n, tip)
        Return $"{n} {If(info = "", "", info & " ")}" &
            If(hasOdds AndAlso tip.Popularity > 0, $"{tip.Text}倍（{tip.Popularity}人気）", "")
    End Function

    ''' <summary>
    ''' Reads the per-point amount from the box text; any text that does not parse as an integer
    ''' yields 0.
    ''' </summary>
    Private Function UnitYen() As Integer
        Dim text As String
        Try
            ' NFKC folds full-width digits and commas to ASCII, so "１，０００円" becomes "1,000円", and
            ' stripping the comma and 円 leaves 1000.
            text = _unitCombo.Text.Normalize(System.Text.NormalizationForm.FormKC)
        Catch ex As ArgumentException
            text = _unitCombo.Text
        End Try
        Dim value As Integer
        If Not Integer.TryParse(text.Replace(",", "").Replace("円", "").Trim(), value) Then
            Return 0
        End If
        Return value
    End Function

    ''' <summary>
    ''' One Win5Leg per leg row in screen order, including legs with no picks, with the unit from
    ''' UnitYen.
    ''' </summary>
    Private Function BuildOrder() As Win5Order
        Dim order As New Win5Order() With {
            .UnitYen = UnitYen()
        }
        For Each leg In _legs
            Dim item As New Win5Leg() With {
                .Race = leg.Race
            }
            For Each n In leg.Selected()
                item.Horses.Add(n)
            Next
            order.Legs.Add(item)
        Next
        Return order
    End Function

    ''' <summary>
    ''' The ledger date is taken from the first target race; with no targets or no ledger the list
    ''' is empty.
    ''' </summary>
    Private Function TodaysEntries() As IReadOnlyList(Of Win5LedgerEntry)
        If _targets.Count = 0 OrElse _ledger Is Nothing Then Return Array.Empty(Of Win5LedgerEntry)()
        Return _ledger.Entries(_targets(0).Key.RaceDate)
    End Function

    ''' <summary>
    ''' Does nothing while _building; otherwise refreshes leg texts, the summary and the guard
    ''' state.
    ''' </summary>
    Private Sub Recalculate()
        If _building Then Return
        UpdateLegTexts()
        Dim order = BuildOrder()
        Dim points As Long = order.Points()
        ' The full formula is shown only when there are exactly five legs; otherwise only the
        ' title word is shown.
        If _legs.Count = 5 Then
            _summary.Text = $"WIN5  {order.CountsText()} = {points:#,0}点 × {order.UnitYen:#,0}円 = {order.TotalYen():#,0}円"
        Else
            _summary.Text = "WIN5"
        End If
        UpdateGuardState()
    End Sub

    ''' <summary>
    ''' Collects the problems that block buying, enables or disables the place button, and refreshes
    ''' the ledger line.
    ''' </summary>
    Private Sub UpdateGuardState()
        Dim problems As New List(Of String)()
        Dim order = BuildOrder()
        Dim entries = TodaysEntries()
        ' Without exactly five targets only that problem is reported. With five targets, the other
        ' checks run only once any horse is picked, so an empty sheet shows no problems.
        If _targets.Count <> 5 Then
            problems.Add("WIN5 の対象レースが分かりません（JRA のレース一覧に、WIN5 の対象レースが5つそろっていません）")
        ElseIf order.Legs.Any(Function(l) l.Horses.Count > 0) Then
            problems.AddRange(Win5Guard.Check(order, _targets, _settings, _clock.Now, entries))
            If Not BetSelection.IsValidUnit(order.UnitYen) Then problems.Add("1点の金額は100円単位で入れてください")
        End If
        ' Duplicate messages are removed before they are bulleted.
        Dim text = String.Join(Environment.NewLine, problems.Distinct().Select(Function(r) "・" & r))
        If _problems.Text <> text Then _problems.Text = text
        ' The button needs a buy delegate, no purchase in progress, no problems and a positive
        ' point count.
        _placeButton.Enabled = _buy IsNot Nothing AndAlso Not _placing AndAlso problems.Count = 0 AndAlso order.Points() > 0

        ' Only entries with CountsAsSpent enter the count and yen total; the overall count
        ' includes all of today's entries.
        Dim spent = entries.Where(Function(e) e.CountsAsSpent).ToList()
        Dim ledgerText As String
        If entries.Count <> 0 Then
            ledgerText = $"今日の WIN5 の購入記録: {entries.Count}件（購入・要確認 {spent.Count}件 計 {spent.Sum(Function(e) e.TotalYen):#,0}円）"
        Else
            ledgerText = "今日の WIN5 の購入記録: まだありません"
        End If
        If _ledger IsNot Nothing AndAlso _targets.Count > 0 Then ledgerText &= $"   記録先: {_ledger.FilePath(_targets(0).Key.RaceDate)}"
        If _ledgerLine.Text <> ledgerText Then _ledgerLine.Text = ledgerText
    End Sub

    ''' <summary>
    ''' Shows the race date, weekday and first-leg deadline with the remaining time. Without targets
    ''' it shows a dimmed placeholder.
    ''' </summary>
    Private Sub UpdateTitle()
        Dim titleText As String
        If _targets.Count = 0 Then
            titleText = "WIN5（対象レースが分かりません）"
            _title.ForeColor = Theme.DimColor
        Else
            ' The deadline shown is the first target race's.
            Dim deadline = _targets(0).Deadline
            Dim remaining = deadline - _clock.Now
            titleText = $"WIN5　{_targets(0).Key.RaceDate:M月d日}（{"日月火水木金土".Chars(CInt(_targets(0).Key.RaceDate.DayOfWeek))}）　締切 {deadline:HH:mm}（1レース目の締切）　{Theme.FormatRemaining(remaining)}"
            ' Colour changes only in the last five minutes: 4 minutes left uses RemainingColor,
            ' while 6 minutes left or a passed deadline uses the normal text colour.
            _title.ForeColor = If(remaining > TimeSpan.Zero AndAlso remaining.TotalSeconds <= 300,
                                 Theme.RemainingColor(remaining),
                                 Theme.TextColor)
        End If
        If _title.Text <> titleText Then _title.Text = titleText
    End Sub

    ''' <summary>
    ''' Runs once a second: updates the title, adopts the refreshed targets and rebuilds legs whose
    ''' layout changed, then refreshes either everything or only the guard state.
    ''' </summary>
    Private Sub OnTick()
        Try
            _tick += 1
            UpdateTitle()
            Dim newTargets = If(_getTargets?.Invoke(), Array.Empty(Of RaceInfo)())
            ' New targets are adopted only when the count and every key match in order. A changed
            ' race list leaves the old targets and legs in place.
            If newTargets.Count = _targets.Count AndAlso Enumerable.Range(0, newTargets.Count).All(Function(i) newTargets(i).Key = _targets(i).Key) Then
                _targets = newTargets
                For Each leg In _legs
                    RefreshLegButtons(leg, _targets(leg.Index), False)
                Next
            End If
            ' Full recalculation, including odds and leg texts, runs every third tick (about every
            ' three seconds). The guard state, which depends on the clock, is checked on every
            ' tick.
            If _tick Mod 3 = 0 Then
                Recalculate()
            Else
                UpdateGuardState()
            End If
        Catch ex As Exception
            ' Any exception stops further ticks, disables buying and shows the message in the
            ' problem area.
            _timer.Stop()
            _placeButton.Enabled = False
            _problems.Text = $"・内部エラーのため、この画面の自動更新を止めました: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Controls and state for one leg. Race is fixed when the row is built, and Signature stays
    ''' empty until the first RefreshLegButtons.
    ''' </summary>
    Private NotInheritable Class LegRow
        Public Property Index As Integer
        Public Property Race As RaceKey
        Public Property Header As New Label()
        Public Property Host As New FlowLayoutPanel()
        Public Property Buttons As New List(Of CheckBox)()
        Public Property AllButton As Button
        Public Property Info As New Label()
        Public Property Signature As String = ""

        ''' <summary>
        ''' Checked numbers in button order, which is ascending.
        ''' </summary>
        Public Function Selected() As List(Of Integer)
            Return Buttons.Where(Function(b) b.Checked).Select(Function(b) CInt(b.Tag)).ToList()
        End Function
    End Class

    ''' <summary>
    ''' One shared font for all number and "all" buttons.
    ''' </summary>
    Private Shared ReadOnly NumberFont As Font = Theme.UiFontBold

    ''' <summary>
    ''' 買い目を確かめ、確認のあと即PAT に投入して、結果を表示する。
    ''' </summary>
    Private Async Function PlaceAsync() As Task
        ' Returns at once if there is no buy delegate or a purchase is already running.
        If _buy Is Nothing OrElse _placing Then Return
        Dim order = BuildOrder()
        Dim problems = Win5Guard.Check(order, _targets, _settings, _clock.Now, TodaysEntries())
        If problems.Count > 0 Then
            MessageBox.Show(Me, String.Join(Environment.NewLine, problems.Select(Function(r) "・" & r)),
                            "WIN5", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim legTexts = order.Legs.Select(Function(l, i) $"{i + 1}レース目　{l.Race.VenueName}{l.Race.RaceNo}R：{String.Join("・", l.Horses)}（{l.Horses.Count}頭）").ToList()
        ' The number of parts after splitting for limits; the confirmation mentions it only when
        ' it is more than one.
        Dim setCount = order.SplitForLimits().Count
        Dim message = "WIN5（完全セレクト）" & Environment.NewLine & Environment.NewLine &
            String.Join(Environment.NewLine, legTexts) & Environment.NewLine & Environment.NewLine &
            $"{order.CountsText()} = {order.Points():#,0}点 × {order.UnitYen:#,0}円 = {order.TotalYen():#,0}円" &
            If(setCount > 1, $"（1回の投票の上限を超えるので、{setCount}回に分けて投票します）", "") & Environment.NewLine & Environment.NewLine &
            If(_settings.DryRun,
               "動作確認モードです。即PAT で買い目と金額を入れ、「購入する」の手前で止めます（購入しません）。よろしいですか？",
               "即PAT にログインして、この WIN5 を購入します。よろしいですか？")
        ' Cancel is the default button, so pressing Enter does not confirm a purchase.
        Dim confirmed = MessageBox.Show(Me, message, "WIN5",
                                        MessageBoxButtons.OKCancel,
                                        If(_settings.DryRun, MessageBoxIcon.Information, MessageBoxIcon.Warning),
                                        MessageBoxDefaultButton.Button2) = DialogResult.OK
        ' The message and the decision are recorded whether or not the user confirmed.
        Audit?.WriteConfirm("WIN5", message, confirmed, Nothing)
        If Not confirmed Then Return
        ' Set before awaiting so that closing, a second click and the tick's button enabling are
        ' all blocked until the finally block.
        _placing = True
        _placeButton.Enabled = False
        Try
            Dim entries = Await _buy(order)
            ' If the form was disposed during the await, or nothing came back, no report is shown;
            ' the finally block still runs.
            If IsDisposed OrElse entries Is Nothing OrElse entries.Count = 0 Then Return
            ' Any failed entry switches the report icon to a warning.
            Dim problemEntries = entries.Where(Function(e) e.Status = LedgerStatus.Failed).ToList()
            Dim report As New System.Text.StringBuilder()
            For Each entry In entries
                ' Anything that is neither DryRun nor Failed is labelled as sent and to be
                ' checked.
                Dim label = If(entry.Status = LedgerStatus.DryRun, "動作確認", If(entry.Status = LedgerStatus.Failed, "失敗", "要確認（送信済み）"))
                report.AppendLine($"・{label}　{entry.Points:#,0}点 {entry.TotalYen:#,0}円　{entry.Message}")
            Next
            ' The reminder is added, and the selection later cleared, only when every entry is
            ' Unknown (sent, to be checked). After a dry run or a failure the picks stay for another try.
            If problemEntries.Count = 0 AndAlso entries.All(Function(e) e.Status = LedgerStatus.Unknown) Then
                report.AppendLine().Append("即PAT の投票履歴で、購入できたかを必ず確かめてください。")
            End If
            ' The report lists every returned entry with its points, yen and message.
            MessageBox.Show(Me, report.ToString().TrimEnd(), "WIN5",
                            MessageBoxButtons.OK, If(problemEntries.Count > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
            ' 全組とも送信できた場合は、選択をクリアする。
            If problemEntries.Count = 0 AndAlso entries.All(Function(e) e.Status = LedgerStatus.Unknown) Then ClearAll()
        Finally
            ' Always clears _placing, and refreshes the button and problem state only while the
            ' form still exists.
            _placing = False
            If Not IsDisposed Then UpdateGuardState()
        End Try
    End Function

    ''' <summary>
    ''' Buttons flow right to left, so the first-added place button ends up rightmost, followed by
    ''' clear and close.
    ''' </summary>
    Private Function BuildButtons() As Control
        Dim row As New FlowLayoutPanel() With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        row.Dock = DockStyle.Top
        _placeButton.Text = If(_settings.DryRun, "即PATで購入する（動作確認）", "即PATで購入する")
        Theme.StyleButton(_placeButton, Theme.AccentColor)
        _placeButton.AutoSize = True
        _placeButton.MinimumSize = New Size(210, 36)
        ' The async lambda awaits PlaceAsync so that its continuation runs back on the UI thread.
        AddHandler _placeButton.Click, Async Sub(s, e) Await PlaceAsync()
        row.Controls.Add(_placeButton)
        Dim clearButton As New Button()
        clearButton.Text = "選択をクリア"
        clearButton.AutoSize = True
        clearButton.MinimumSize = New Size(120, 36)
        clearButton.Margin = New Padding(8, 0, 0, 0)
        Theme.StyleButton(clearButton, Nothing)
        AddHandler clearButton.Click, Sub(s, e) ClearAll()
        row.Controls.Add(clearButton)
        Dim closeButton As New Button()
        closeButton.Text = "閉じる"
        closeButton.AutoSize = True
        closeButton.MinimumSize = New Size(100, 36)
        closeButton.Margin = New Padding(8, 0, 0, 0)
        Theme.StyleButton(closeButton, Nothing)
        AddHandler closeButton.Click, Sub(s, e) Close()
        row.Controls.Add(closeButton)
        Return row
    End Function
End Class
