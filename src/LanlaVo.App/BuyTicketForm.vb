' Builds a window for assembling horse-race bets on one race by bet type and method, showing each
' expanded combination with its amount, odds, popularity and payout, and submitting everything
' through PurchaseService. Choosing a bet type or method calls BuildInputs, which rebuilds the
' number-button rows. Every later edit funnels into Recalculate, which builds a BetSelection,
' expands it, gathers problems and fills _orders and the preview grid; UpdateGuardState then
' decides whether the purchase and add buttons can be pressed. The _building flag suppresses
' recalculation while controls are changed from code, and _placing blocks edits and closing while
' a vote runs. Orders moved to the pending list are merged with the current ones by AllOrders and
' sent together by PlaceAsync, while a timer refreshes the deadline and recalculates when newer
' odds arrive.
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase

''' <summary>馬券を買うための操作シート。券種ごとに入力欄が変わり、金額と請求額を常時表示する。組み立てた買い目はその場で購入（即PATを自動起動）できる。</summary>
Partial Friend NotInheritable Class BuyTicketForm
    Inherits Form

    ''' <summary>
    ''' Service used in two ways here: its Guard checks a whole batch before buying, and
    ''' PrepareBatchAsync performs the vote. When its Audit log is present, it records the answer to
    ''' the confirmation dialog.
    ''' </summary>
    Private ReadOnly _purchase As PurchaseService
    ''' <summary>
    ''' Read on every guard update to list what has already been recorded for this race on its race
    ''' date, and to show the file the records go to.
    ''' </summary>
    Private ReadOnly _ledger As PurchaseLedger
    ''' <summary>
    ''' Source of odds snapshots. Latest for this race and bet type feeds odds, popularity and
    ''' payouts. The identity of the object it returns is also compared in OnTick to detect newer
    ''' odds.
    ''' </summary>
    Private ReadOnly _history As OddsHistoryStore
    ''' <summary>
    ''' Invoked each time race data is needed rather than cached, so runner count, scratches,
    ''' brackets and deadline follow the latest race info. It may return Nothing, and every caller
    ''' here handles that case.
    ''' </summary>
    Private ReadOnly _getRace As Func(Of RaceInfo)
    ' Nothing = 発売している券種が分からない（発売の検査をしない）。
    Private ReadOnly _getSold As Func(Of IReadOnlyList(Of BetType))
    ''' <summary>
    ''' The race this form buys for, fixed for the life of the form and exposed through TargetRace.
    ''' </summary>
    Private ReadOnly _raceKey As RaceKey
    ''' <summary>
    ''' Used only to compute the time remaining before the deadline shown in the race label.
    ''' </summary>
    Private ReadOnly _clock As IClock

    Private ReadOnly _betTypeChoice As New ChoiceButtons(Of BetType)    ' 券種（単勝〜三連単）
    Private ReadOnly _methodChoice As New ChoiceButtons(Of BetMethod)   ' 買い方（フォーメーション／ながし／ボックス／組番入力）
    Private _lastSlotCount As Integer                                   ' 方式ボタンの並びを直す前の頭数（頭数1の券種はボタンが2つだけなので組み替わる）
    Private _lastWasBracket As Boolean                                  ' 直す前が枠連券種か（枠連との切り替えでは選択を引き継がない）

    ''' <summary>
    ''' Rebuilt whenever the bet type, method, axis pattern or Multi setting changes. A row is
    ''' identified by Role, Index and Position, and lookups such as Selected(role, index) take the
    ''' first matching row, so the order of rows in this list matters.
    ''' </summary>
    Private ReadOnly _rows As New List(Of NumberRow)                    ' 組ごと・軸・相手の選択ボタン行

    ' 直近の計算結果
    Private _building As Boolean
    ''' <summary>
    ''' The snapshot used by the last Recalculate. OnTick compares it by reference with the latest
    ''' one to decide whether a full recalculation is needed.
    ''' </summary>
    Private _lastSnapshot As OddsSnapshot
    ''' <summary>
    ''' Orders built from the current input only, with pending orders kept separately. It is empty
    ''' whenever the unit amount is invalid, and Recalculate replaces it on every run.
    ''' </summary>
    Private _orders As IReadOnlyList(Of BetOrder) = Array.Empty(Of BetOrder)()
    ''' <summary>
    ''' BuildSelection replaces this list on each call, so Recalculate copies it before adding
    ''' validation, race and unit problems of its own.
    ''' </summary>
    Private _inputProblems As New List(Of String)   ' 入力欄の読み取りで見つかった問題
    ''' <summary>
    ''' Set for the whole time PlaceAsync is voting. Presets, AddCombinations, both action buttons
    ''' and closing the form all check it.
    ''' </summary>
    Private _placing As Boolean
    Private _baseTitle As String = ""

    ' リストに追加した買い目（券種ごとに入力欄が変わるため、確定した途端に入力を畳む。まとめて選ぶにはリストが要る）
    Private ReadOnly _pendingOrders As New List(Of BetOrder)

    ' おすすめ（単勝の人気で組むフォーメーション）の設定の供給源。
    Private ReadOnly _getPresets As Func(Of IReadOnlyList(Of FormationPreset))

    ''' <summary>
    ''' Lets callers find out which race an open form belongs to.
    ''' </summary>
    Public ReadOnly Property TargetRace As RaceKey
        Get
            Return _raceKey
        End Get
    End Property

    ''' <param name="getSold">このレースで発売している券種（分からないときは Nothing）。</param>
    Public Sub New(purchase As PurchaseService, ledger As PurchaseLedger, history As OddsHistoryStore,
                   clock As IClock, raceKey As RaceKey, getRace As Func(Of RaceInfo),
                   initialBetType As BetType, Optional getSold As Func(Of IReadOnlyList(Of BetType)) = Nothing,
                   Optional getPresets As Func(Of IReadOnlyList(Of FormationPreset)) = Nothing)
        _getSold = getSold
        _getPresets = getPresets
        _purchase = purchase
        _ledger = ledger
        _history = history
        _clock = clock
        _raceKey = raceKey
        _getRace = getRace

        Text = $"馬券を買う - {raceKey.DisplayName}"
        _baseTitle = Text
        Theme.StyleForm(Me)
        Size = New Size(900, 920)
        MinimumSize = New Size(880, 760)
        StartPosition = FormStartPosition.CenterScreen

        ' One column only, so each control added below goes into the next row in turn.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .Padding = New Padding(14, 10, 14, 10)}
        ' Seven auto-sized rows hold the banner, race label, top controls, preset row, input
        ' panel, hint and note. The eighth row takes the remaining height for the preview grid,
        ' and the ninth is the pending list. The last five hold the summary, payout line,
        ' problems, ledger line and buttons.
        For i As Integer = 1 To 7
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))   ' 追加済みの買い目の一覧
        For i As Integer = 1 To 5
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        ' The order of these Add calls must match the row styles above. Moving a call would hand
        ' the stretching row to a different section.
        layout.Controls.Add(BuildBanner())
        layout.Controls.Add(BuildRaceLabel())
        layout.Controls.Add(BuildTopControls())
        layout.Controls.Add(BuildPresetRow())
        layout.Controls.Add(BuildInputPanel())
        layout.Controls.Add(BuildHint())
        layout.Controls.Add(BuildNote())
        layout.Controls.Add(BuildPreview())
        layout.Controls.Add(BuildPendingList())
        layout.Controls.Add(BuildSummary())
        layout.Controls.Add(BuildPayoutLine())
        layout.Controls.Add(BuildProblems())
        layout.Controls.Add(BuildLedgerLine())
        layout.Controls.Add(BuildButtons())
        Controls.Add(layout)

        ' The bet types, unit amounts and initial bet type are filled in with _building set, so
        ' the Changed callback and the unit TextChanged handler do nothing yet. OnBetTypeChanged
        ' is then run once explicitly.
        _building = True
        For Each bt In BetTypeInfo.AllBetTypes
            _betTypeChoice.Add(BetTypeInfo.DisplayName(bt), bt)
        Next
        ' Preset unit amounts in yen. The box also accepts typed text, which UnitYen parses.
        For Each u In {100, 200, 300, 500, 1000, 2000, 5000, 10000}
            _unitCombo.Items.Add(u.ToString())
        Next
        _unitCombo.SelectedIndex = 0
        ' When initialBetType is not among the buttons, IndexOf returns -1 and Math.Max falls back
        ' to the first bet type.
        _betTypeChoice.SelectIndex(Math.Max(0, _betTypeChoice.IndexOf(initialBetType)))
        _building = False
        ' Builds the method buttons and input rows, and runs the first calculation for the chosen
        ' bet type.
        OnBetTypeChanged()

        ' Each tick refreshes the deadline label and picks up new odds. The timer starts only
        ' after the form is shown and is disposed once the form has closed.
        AddHandler _timer.Tick, Sub(s, e) OnTick()
        AddHandler Shown, Sub(s, e)
                              ' 買い目のグリッドのスクロールバーも、ウィンドウの暗色に合わせる。
                              Theme.UseDarkScrollbars(_preview)
                              _timer.Start()
                          End Sub
        ' The close can be cancelled, either because a vote is running or because pending orders
        ' would be lost.
        AddHandler FormClosing, AddressOf ConfirmPendingListBeforeClose
        AddHandler FormClosed, Sub(s, e) _timer.Dispose()
        ' Fills the race label right away instead of waiting for the first tick.
        UpdateRaceLabel()
    End Sub

    ' ────────────────── レイアウト ──────────────────

    Private Function BuildBanner() As Control
        ' 「買う」と「押したら実際に買い目が通る」ことを、入力画面の最上段でも明言する。
        ' ここでの「購入」は必ず即PAT での投票を指す（下の本文と同じ用語に揃える）。
        Dim bannerText = "「即PATで購入する」を押すと、確認のあと、即PAT に自動でログインして、この買い目を実際に投票します（裏で開いたブラウザで操作します。進み具合のウィンドウが出ます）。" &
                         "購入した買い目は、ライブ映像の下と「購入記録」で、結果が出たあとの当たり外れと一緒に確かめられます。"
        ' AutoSize together with an 860-pixel MaximumSize makes the long text wrap inside the
        ' window width.
        Return New Label With {
            .Text = bannerText,
            .AutoSize = True,
            .ForeColor = Theme.AmberColor,
            .Font = Theme.UiFontBold,
            .BackColor = Theme.RaisedColor,
            .Padding = New Padding(10, 8, 10, 8),
            .Margin = New Padding(0, 0, 0, 8),
            .MaximumSize = New Size(860, 0)
        }
    End Function

    Private Function BuildRaceLabel() As Control
        _raceLabel.AutoSize = True
        _raceLabel.Font = Theme.HeadingFont
        _raceLabel.ForeColor = Theme.TextColor
        _raceLabel.Margin = New Padding(0, 0, 0, 6)
        Return _raceLabel
    End Function

    ''' <summary>券種と買い方を選ぶ列。段を縦に重ねて左端の高さをそろえる。</summary>
    Private Function BuildTopControls() As Control
        ' Stacks two lines: the bet-type buttons on top, and the method buttons with the
        ' per-combination amount below them.
        Dim rows As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 1}
        rows.Margin = New Padding(0, 0, 0, 6)

        ' 券種
        Dim betLine As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        betLine.Margin = New Padding(0, 0, 0, 4)
        With betLine
            .Controls.Add(RowLabel("券種", 34))
            ' The callback is ignored while _building is set. Code that selects a bet type itself
            ' (the constructor, ApplyPreset, AddCombinations) does so under that flag and then
            ' calls OnBetTypeChanged once, avoiding a double rebuild.
            _betTypeChoice.Changed = Sub()
                                         If _building Then Return
                                         OnBetTypeChanged()
                                     End Sub
            .Controls.Add(_betTypeChoice.Panel)
        End With
        rows.Controls.Add(betLine)

        ' 買い方
        Dim methodLine As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        methodLine.Margin = New Padding(0)
        With methodLine
            .Controls.Add(RowLabel("方式", 34))
            ' OnBetTypeChanged refills these buttons and selects one under _building, then calls
            ' OnMethodChanged itself. A user click, or a selection made without the flag, comes
            ' through here instead.
            _methodChoice.Changed = Sub()
                                        If _building Then Return
                                        OnMethodChanged()
                                    End Sub
            ' A minimum width keeps the amount field in place when the method line shrinks to two
            ' buttons for single-slot bet types.
            _methodChoice.Panel.MinimumSize = New Size(420, 0)
            .Controls.Add(_methodChoice.Panel)

            Dim unitLabel = FieldLabel("1点")
            unitLabel.Margin = New Padding(0, 9, 6, 0)
            .Controls.Add(unitLabel)
            ' StyleCombo makes the box a DropDownList, so the style is changed back right after to
            ' allow typed amounts.
            StyleCombo(_unitCombo, 100)
            _unitCombo.DropDownStyle = ComboBoxStyle.DropDown   ' 自由入力も受け付ける
            _unitCombo.Margin = New Padding(0, 5, 6, 0)
            ' Every keystroke recalculates. Text that does not parse becomes 0 in UnitYen, which
            ' IsValidUnit rejects, leaving _orders empty.
            AddHandler _unitCombo.TextChanged, Sub(s, e) Recalculate()
            .Controls.Add(_unitCombo)
            .Controls.Add(New Label With {.Text = "円", .AutoSize = True, .ForeColor = Theme.DimColor,
                                          .Margin = New Padding(0, 9, 0, 0)})
        End With
        rows.Controls.Add(methodLine)

        Return rows
    End Function

    ''' <summary>
    ''' Holds only what the current method needs; BuildInputs clears and refills it. The text box,
    ''' axis-pattern combo and Multi box are created once and reused across rebuilds, so their
    ''' handlers are attached only here.
    ''' </summary>
    Private Function BuildInputPanel() As Control
        _inputPanel.AutoSize = True
        _inputPanel.ColumnCount = 1
        _inputPanel.Margin = New Padding(0, 2, 0, 2)
        ' 自由入力欄：複数行。タイプ内容から金額と点数を取り出す。
        Theme.StyleTextBox(_textBox)
        _textBox.Multiline = True
        _textBox.ScrollBars = ScrollBars.Vertical
        _textBox.Size = New Size(620, 90)
        _textBox.Font = Theme.MonoFont
        ' Typing recalculates. The text is parsed by BetSelection.ParseText inside BuildSelection.
        AddHandler _textBox.TextChanged, Sub(s, e) Recalculate()

        ' ながしの軸の着の組み合わせ。
        StyleCombo(_axisPattern, 150)
        ' Changing which finishing positions hold axes rebuilds the axis rows. The handler is
        ' skipped while FillAxisPatterns repopulates the combo under _building.
        AddHandler _axisPattern.SelectedIndexChanged, Sub(s, e)
                                                          If _building Then Return
                                                          RebuildWheelRows()
                                                      End Sub
        _multi.Text = "マルチ（軸と相手の着順を問わない）"
        _multi.AutoSize = True
        _multi.ForeColor = Theme.TextColor
        _multi.Margin = New Padding(12, 6, 0, 0)
        ' Toggling Multi changes the pattern list itself (axis counts instead of positions), so
        ' the list is refilled first and the rows are rebuilt from the new selection.
        AddHandler _multi.CheckedChanged, Sub(s, e)
                                              If _building Then Return
                                              FillAxisPatterns()
                                              RebuildWheelRows()
                                          End Sub
        Return _inputPanel
    End Function

    Private Function BuildHint() As Control
        _hint.AutoSize = True
        _hint.ForeColor = Theme.DimColor
        _hint.Font = Theme.SmallFont
        _hint.MaximumSize = New Size(860, 0)
        _hint.Margin = New Padding(0, 2, 0, 6)
        Return _hint
    End Function

    Private Function BuildNote() As Control
        _note.AutoSize = True
        _note.ForeColor = Theme.AmberColor
        _note.Font = Theme.SmallFont
        _note.MaximumSize = New Size(860, 0)
        _note.Margin = New Padding(0, 0, 0, 4)
        Return _note
    End Function

    ''' <summary>
    ''' Each note is prefixed with a bullet. The label is assigned only when its text changes, which
    ''' avoids relayout on every recalculation.
    ''' </summary>
    Private Sub UpdateNote(notes As IReadOnlyList(Of String))
        Dim noteText = String.Join(Environment.NewLine, notes.Select(Function(n) "・" & n))
        If _note.Text <> noteText Then _note.Text = noteText
    End Sub

    ''' <summary>
    ''' A read-only grid with one row per expanded combination. Recalculate addresses cells by
    ''' column name and compares column 0 with the combinations to decide whether existing rows can
    ''' be reused.
    ''' </summary>
    Private Function BuildPreview() As Control
        _preview.Dock = DockStyle.Fill
        Theme.StyleGrid(_preview)
        _preview.AllowUserToAddRows = False
        _preview.AllowUserToDeleteRows = False
        _preview.ReadOnly = True
        _preview.RowHeadersVisible = False
        _preview.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _preview.Columns.Add(NewCol("combo", "買い目", 120))
        _preview.Columns.Add(NewCol("amount", "金額", 90, True))
        _preview.Columns.Add(NewCol("odds", "オッズ", 100, True))
        _preview.Columns.Add(NewCol("pop", "人気", 70, True))
        ' The payout column takes whatever width the other four leave over.
        Dim payout = NewCol("payout", "的中なら", 150, True)
        payout.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        _preview.Columns.Add(payout)
        Return _preview
    End Function

    Private Function BuildPendingList() As Control
        Dim wrap As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 1}
        wrap.Margin = New Padding(0, 4, 0, 0)
        With wrap
            Dim head As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
            head.Margin = New Padding(0, 0, 0, 2)
            With head
                _pendingLabel.Text = "追加済みの買い目: なし"
                _pendingLabel.AutoSize = True
                _pendingLabel.ForeColor = Theme.DimColor
                _pendingLabel.Font = Theme.SmallFont
                _pendingLabel.Margin = New Padding(0, 7, 12, 0)
                .Controls.Add(_pendingLabel)

                ' UpdateGuardState enables this button only while the current input produced
                ' orders and has no input problems.
                _addToListButton.Text = "この買い目をリストに追加"
                Theme.StyleButton(_addToListButton, Nothing)
                _addToListButton.AutoSize = True
                _addToListButton.MinimumSize = New Size(180, 30)
                AddHandler _addToListButton.Click, Sub(s, e) AddCurrentToPendingList()
                .Controls.Add(_addToListButton)

                _clearListButton.Text = "リストを空にする"
                Theme.StyleButton(_clearListButton, Nothing)
                _clearListButton.AutoSize = True
                _clearListButton.MinimumSize = New Size(120, 30)
                _clearListButton.Margin = New Padding(8, 3, 0, 3)
                AddHandler _clearListButton.Click, Sub(s, e) ClearPendingList()
                _toolTip.SetToolTip(_clearListButton, "一覧に出ている買い目と、追加済みの買い目を、すべて消します。")
                .Controls.Add(_clearListButton)
            End With
            wrap.Controls.Add(head)

            ' Shows one line per pending order, produced by BetOrder.Describe in
            ' UpdatePendingListUi.
            _pendingList.Height = 80
            _pendingList.Width = 620
            _pendingList.BackColor = Theme.RaisedColor
            _pendingList.ForeColor = Theme.TextColor
            _pendingList.BorderStyle = BorderStyle.FixedSingle
            _pendingList.Font = Theme.SmallFont
            wrap.Controls.Add(_pendingList)
        End With
        Return wrap
    End Function

    ''' <summary>現在の入力欄に出ている買い目を「追加済みの買い目」に移し、入力欄を白紙に戻す。</summary>
    Private Sub AddCurrentToPendingList()
        ' There is nothing to move when the current input produced no orders, which includes an
        ' invalid unit amount.
        If _orders.Count = 0 Then Return
        ' Orders are moved as they are, with no merging or duplicate removal here. AddCombinations
        ' is the path that skips combinations already in the list.
        _pendingOrders.AddRange(_orders)
        ' Blanking the inputs triggers a recalculation from empty selections, so the current
        ' orders are rebuilt from nothing.
        ClearInputs()
        ' Refreshes the list text and the guard state, which re-checks the pending orders together
        ' with any current ones.
        UpdatePendingListUi()
    End Sub

    ''' <summary>
    ''' Offers preset buttons for trifecta and trio only. A bet type with no matching preset gets
    ''' neither its label nor any buttons.
    ''' </summary>
    Private Function BuildPresetRow() As Control
        Dim outer As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.TopDown,
                                               .WrapContents = False, .Margin = New Padding(0, 0, 0, 6)}
        With outer
            Dim line As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
            line.Controls.Add(New Label With {.Text = "単勝の人気で組む", .AutoSize = True, .ForeColor = Theme.DimColor,
                                              .Margin = New Padding(0, 7, 10, 0)})
            For Each bt In {BetType.Trifecta, BetType.Trio}
                ' Local copies give each click handler its own bet type and preset.
                Dim p = bt
                ' Presets() is evaluated once per bet type here. It completes whatever the
                ' provider returns, and the provider itself may be absent.
                Dim matching = Presets().Where(Function(x) x.BetType = p).ToList()
                If matching.Count = 0 Then Continue For
                line.Controls.Add(New Label With {.Text = BetTypeInfo.DisplayName(p), .AutoSize = True,
                                                  .ForeColor = Theme.TextColor, .Font = Theme.UiFontBold,
                                                  .Margin = New Padding(If(p = BetType.Trifecta, 0, 10), 7, 6, 0)})
                For Each pr In matching
                    Dim preset = pr
                    Dim b As New Button With {.Text = preset.Name, .AutoSize = True, .MinimumSize = New Size(64, 30),
                                              .Margin = New Padding(0, 0, 4, 0)}
                    ' Trifecta presets use the accent color and trio presets use blue, matching
                    ' their labels.
                    Theme.StyleButton(b, If(p = BetType.Trifecta, Theme.AccentColor, Theme.BlueColor))
                    b.Font = Theme.UiFontBold
                    _toolTip.SetToolTip(b, PresetTip(preset))
                    AddHandler b.Click, Sub(s, e) ApplyPreset(preset)
                    line.Controls.Add(b)
                Next
            Next
            .Controls.Add(line)

            ' Shows the description of the last applied preset. It is cleared whenever the method
            ' changes or the inputs are cleared.
            _presetInfo.AutoSize = True
            _presetInfo.MaximumSize = New Size(860, 0)
            _presetInfo.ForeColor = Theme.AccentColor
            _presetInfo.Font = Theme.SmallFont
            _presetInfo.Margin = New Padding(0, 4, 0, 0)
            .Controls.Add(_presetInfo)
        End With
        Return outer
    End Function

    ''' <summary>
    ''' Passes Nothing through when the form was given no preset provider;
    ''' PopularityFormation.Complete receives that value as is.
    ''' </summary>
    Private Function Presets() As IReadOnlyList(Of FormationPreset)
        Return PopularityFormation.Complete(_getPresets?.Invoke())
    End Function

    ''' <summary>おすすめボタンの説明文。押すと何が起きるかと、どの人気を使うかを載せる。</summary>
    Private Shared Function PresetTip(p As FormationPreset) As String
        ' When Validate returns a message, the tooltip shows only a warning instead of the
        ' popularity ranges.
        Dim title = $"{BetTypeInfo.DisplayName(p.BetType)} {p.Name}"
        If PopularityFormation.Validate(p) IsNot Nothing Then Return $"{title}：設定の人気の範囲が正しくありません"
        ' Labels 0 to 2 line up with the preset's First, Second and Third ranges.
        Dim labels = PopularityFormation.ColumnLabels(p.BetType)
        Return $"{title}：" & $"{labels(0)} {PopularityFormation.RanksText(PopularityFormation.ParseRanks(p.First))}" &
               $"／{labels(1)} {PopularityFormation.RanksText(PopularityFormation.ParseRanks(p.Second))}" &
               $"／{labels(2)} {PopularityFormation.RanksText(PopularityFormation.ParseRanks(p.Third))}" &
               Environment.NewLine & $"押すと、{BetTypeInfo.DisplayName(p.BetType)}フォーメーションの欄に馬を入れます（購入はしません）。人気の範囲は設定で変えられます。"
    End Function

    ''' <summary>おすすめの馬をフォーメーションの入力欄に設定する。</summary>
    Private Sub ApplyPreset(p As FormationPreset)
        ' Ignored during a vote so the inputs do not change underneath it.
        If _placing Then Return
        Dim race = _getRace()
        ' Popularity comes from the latest win odds for this race, matched with the race's horse
        ' list, or with an empty list when there is no race info.
        Dim order = PopularityFormation.PopularityOrder(_history.Latest(_raceKey, BetType.Win), If(race?.Horses, New List(Of HorseEntry)))
        Dim built = PopularityFormation.Build(p, order)
        ' A missing selection means the preset could not be built from the current popularity. Its
        ' Problem is shown and nothing on the form changes.
        If built.Selection Is Nothing Then
            MessageBox.Show(Me, built.Problem, $"{BetTypeInfo.DisplayName(p.BetType)}フォーメーション",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' 入力中の買い目が確定済みなら、おすすめに切り替える前に「追加済みの買い目」に移す。
        Dim movedExisting = False
        ' The current input is moved to the pending list only when the bet type or method is about
        ' to change, since the rebuild would otherwise lose it. The add button's Enabled state
        ' stands in for "the current orders have no input problems".
        If SelectedBetType <> p.BetType OrElse SelectedMethod <> BetMethod.Formation Then
            If _orders.Count > 0 AndAlso _addToListButton.Enabled Then
                AddCurrentToPendingList()
                movedExisting = True
            End If
        End If
        ' The bet type is switched under _building so Changed stays silent, and then
        ' OnBetTypeChanged runs exactly once.
        If SelectedBetType <> p.BetType Then
            _building = True
            _betTypeChoice.SelectIndex(_betTypeChoice.IndexOf(p.BetType))
            _building = False
            OnBetTypeChanged()
        End If
        ' This selection is made without _building, so Changed fires, OnMethodChanged runs and the
        ' formation group rows are created before they are filled.
        If SelectedMethod <> BetMethod.Formation Then
            Dim i = _methodChoice.IndexOf(BetMethod.Formation)
            If i >= 0 Then _methodChoice.SelectIndex(i)
        End If
        ' The groups are filled under _building so each button toggle only repaints, and one
        ' Recalculate follows. The earlier flag value is restored rather than forced off.
        Dim wasBuilding = _building
        _building = True
        ' Group rows with Index 0, 1 and 2 receive First, Second and Third; a row that does not
        ' exist is skipped.
        Dim groups = New List(Of Integer)() {built.Selection.First, built.Selection.Second, built.Selection.Third}
        For i = 0 To 2
            Dim row = _rows.FirstOrDefault(Function(x) x.Role = RowRole.Group AndAlso x.Index = i)
            If row IsNot Nothing Then SetSelected(row, groups(i))
        Next
        _building = wasBuilding
        Recalculate()
        _presetInfo.Text = built.Description & If(movedExisting, "（入力中だった買い目は「追加済みの買い目」に移しました）", "")
    End Sub

    ''' <summary>指定の券種の買い目を「組番を入力」の欄に追加する。
    ''' 別の券種・買い方で確定済みの買い目があれば、「追加済みの買い目」に移してから切り替える。
    ''' すでに入っている買い目は足さない。結果のメッセージを返す。</summary>
    Public Function AddCombinations(bt As BetType, combos As IReadOnlyList(Of String)) As String
        ' Used from outside the form, for example when combinations are picked on the main odds
        ' table. The returned message reports what was added, skipped or moved.
        Dim typeName = BetTypeInfo.DisplayName(bt)
        ' Nothing changes while a vote is running.
        If _placing Then Return $"{typeName} の買い目は入れませんでした（購入している途中です）。"

        ' The incoming strings are joined with spaces and parsed like typed text, so they are
        ' normalized and validated the same way. When nothing is readable, the raw strings are
        ' echoed back.
        Dim additions = BetSelection.ParseText(bt, String.Join(" ", combos)).Combinations
        If additions.Count = 0 Then Return $"{typeName} の買い目を読めませんでした: {String.Join(" ", combos)}"

        Dim movedNote = ""
        ' A switch happens only when either the bet type or the method differs from what is
        ' wanted.
        If SelectedBetType <> bt OrElse SelectedMethod <> BetMethod.Text Then
            ' Current orders move to the pending list only when they have no input problems, the
            ' same test used by ApplyPreset.
            If _orders.Count > 0 AndAlso _addToListButton.Enabled Then
                movedNote = $"（入力中だった{BetTypeInfo.DisplayName(SelectedBetType)}の買い目は「追加済みの買い目」に移しました）"
                AddCurrentToPendingList()
            End If
            ' The text box is cleared before the switch so that text typed for another bet type is
            ' not parsed as this one. The switch runs under _building, followed by a single
            ' OnBetTypeChanged.
            _building = True
            _textBox.Clear()
            _betTypeChoice.SelectIndex(_betTypeChoice.IndexOf(bt))
            _building = False
            OnBetTypeChanged()
            ' Selected without _building, so Changed rebuilds the inputs to show the text box.
            ' When Text is already selected, nothing fires.
            Dim i = _methodChoice.IndexOf(BetMethod.Text)
            If i >= 0 Then _methodChoice.SelectIndex(i)
        End If

        ' Duplicates are checked against the combinations already in the text box and against
        ' pending orders of the same bet type.
        Dim existing = BetSelection.ParseText(bt, _textBox.Text).Combinations.ToHashSet()
        existing.UnionWith(_pendingOrders.Where(Function(x) x.BetType = bt).SelectMany(Function(x) x.Combinations))
        Dim added = additions.Where(Function(c) Not existing.Contains(c)).ToList()
        ' For example, adding "1-2 1-3" while "1-2" is already listed gives added = {1-3} and dup
        ' = 1.
        Dim dup = additions.Count - added.Count
        If added.Count > 0 Then
            Dim t = _textBox.Text.TrimEnd()
            ' New combinations go on a new line after the trimmed existing text. Setting Text
            ' fires TextChanged, which recalculates and refills the grid before it is scrolled
            ' below.
            _textBox.Text = If(t = "", "", t & Environment.NewLine) & String.Join(" ", added)
            _textBox.SelectionStart = _textBox.TextLength
            _textBox.ScrollToCaret()
            Try
                ' Scrolls the preview to its last row so the new combinations are visible. An
                ' InvalidOperationException from that scroll is ignored.
                If _preview.RowCount > 0 Then _preview.FirstDisplayedScrollingRowIndex = _preview.RowCount - 1
            Catch ex As InvalidOperationException
            End Try
        End If
        ' When every combination was already present, the message lists them all and nothing was
        ' added.
        If added.Count = 0 Then Return $"{typeName} {String.Join(" ", additions)} は、すでに馬券の画面に入っています。"
        Return $"{typeName} {String.Join(" ", added)} を馬券の画面に入れました（{added.Count}点）。" &
               If(dup > 0, $"すでに入っていた{dup}点は足していません。", "") & movedNote
    End Function

    ''' <summary>「追加済みの買い目」を空にして、入力欄も白紙に戻す。</summary>
    Private Sub ClearPendingList()
        ' Pending orders are dropped first, then the list is redrawn, then the inputs are blanked,
        ' which recalculates and updates the guard state once more.
        _pendingOrders.Clear()
        UpdatePendingListUi()
        ClearInputs()
    End Sub

    Private Sub UpdatePendingListUi()
        ' Redraws the whole list from _pendingOrders each time rather than editing it.
        _pendingList.Items.Clear()
        For Each o In _pendingOrders
            _pendingList.Items.Add(o.Describe())
        Next
        If _pendingOrders.Count = 0 Then
            _pendingLabel.Text = "追加済みの買い目: なし"
        Else
            ' Totals are summed as Long through TotalYenLong.
            Dim total = _pendingOrders.Sum(Function(o) o.TotalYenLong)
            _pendingLabel.Text = $"追加済みの買い目: {_pendingOrders.Count}セット  合計 {total:#,0}円"
        End If
        ' The guard must re-check because AllOrders now returns a different set of orders.
        UpdateGuardState()
    End Sub

    Private Function BuildSummary() As Control
        _summary.AutoSize = True
        _summary.Font = Theme.HeadingFont
        _summary.ForeColor = Theme.AccentColor
        _summary.Margin = New Padding(0, 8, 0, 2)
        Return _summary
    End Function

    Private Function BuildPayoutLine() As Control
        _payoutLine.AutoSize = True
        _payoutLine.ForeColor = Theme.DimColor
        _payoutLine.MaximumSize = New Size(860, 0)
        _payoutLine.Margin = New Padding(0, 0, 0, 2)
        Return _payoutLine
    End Function

    Private Function BuildProblems() As Control
        _problems.AutoSize = True
        _problems.ForeColor = Theme.RedColor
        _problems.MaximumSize = New Size(860, 0)
        _problems.Margin = New Padding(0, 2, 0, 2)
        Return _problems
    End Function

    Private Function BuildLedgerLine() As Control
        _ledgerLine.AutoSize = True
        _ledgerLine.ForeColor = Theme.FaintColor
        _ledgerLine.Font = Theme.SmallFont
        _ledgerLine.MaximumSize = New Size(860, 0)
        _ledgerLine.Margin = New Padding(0, 2, 0, 4)
        Return _ledgerLine
    End Function

    ' ────────────────── 共通操作 ──────────────────

    Private ReadOnly Property SelectedBetType As BetType
        Get
            ' When no button is checked, SelectedValue is the enum's default value, so Recalculate
            ' checks HasSelection first.
            Return _betTypeChoice.SelectedValue
        End Get
    End Property

    Private ReadOnly Property SelectedMethod As BetMethod
        Get
            ' Falls back to Text when no method is checked, so BuildSelection and BuildInputs
            ' always have a method to work with.
            Return If(_methodChoice.HasSelection, _methodChoice.SelectedValue, BetMethod.Text)
        End Get
    End Property

    Private Sub OnBetTypeChanged()
        ' The slot count decides which method buttons exist: single-slot bet types get two, the
        ' others four.
        Dim slots = BetTypeInfo.SlotCount(SelectedBetType)
        ' -1 stands for "no earlier choice". When IndexOf does not find it, the first method is
        ' chosen.
        Dim preferred = If(_methodChoice.HasSelection, SelectedMethod, CType(-1, BetMethod))

        ' 買い方のボタンを、今の頭数に合わせて並べ直す。頭数1の券種は
        ' 「馬を選ぶ（ボックス）／組番を入力」の2つだけ。
        _building = True
        ' Clearing disposes the old buttons. This runs under _building because checking a new
        ' button fires Changed.
        _methodChoice.Clear()
        If slots = 1 Then
            _methodChoice.Add("馬を選ぶ", BetMethod.Box)
            _methodChoice.Add("組番を入力", BetMethod.Text)
        Else
            _methodChoice.Add("フォーメーション", BetMethod.Formation)
            _methodChoice.Add("ながし", BetMethod.Wheel)
            _methodChoice.Add("ボックス", BetMethod.Box)
            _methodChoice.Add("組番を入力", BetMethod.Text)
        End If
        Dim idx = _methodChoice.IndexOf(preferred)
        ' ボックスのまま頭数1の券種とそれ以外を行き来したときは、先頭の買い方に戻す。
        If idx < 0 OrElse (preferred = BetMethod.Box AndAlso (_lastSlotCount = 1) <> (slots = 1)) Then idx = 0
        ' Box means picking single horses for a one-slot bet type but a box of combinations for
        ' the others. So moving from a single-slot bet type's horse picking to trifecta lands on
        ' Formation, while moving from exacta Box to trifecta Box keeps Box.
        _methodChoice.SelectIndex(idx)
        _lastSlotCount = slots
        _building = False
        ' Called directly because Changed was suppressed while the buttons were refilled.
        OnMethodChanged()
    End Sub

    Private Sub OnMethodChanged()
        ' The preset description no longer fits the rebuilt inputs. ApplyPreset sets it again
        ' after its rebuild.
        _presetInfo.Text = ""
        BuildInputs()
        Recalculate()
    End Sub

    ''' <summary>券種＋買い方に応じて選択ボタン行を作り直す。枠連とそれ以外を切り替えたときは選択をクリアする。</summary>
    Private Sub BuildInputs()
        ' The whole rebuild runs under _building with layout suspended. The flag is set to False
        ' at the end regardless of its value on entry.
        _building = True
        _inputPanel.SuspendLayout()
        Dim bt = SelectedBetType
        Dim slots = BetTypeInfo.SlotCount(bt)
        Dim typeName = BetTypeInfo.DisplayName(bt)
        Dim isBracket = BetTypeInfo.IsBracket(bt)
        Dim numberWord = If(isBracket, "枠", "馬")
        Dim seatWord = If(isBracket, "枠", "頭")
        ' 枠連とそれ以外を切り替えたときは選択を残さない（枠番と馬番は別物）。
        Dim keep As List(Of KeptRow)
        ' Selections are captured before the rows are disposed, keyed by role, index and position,
        ' so matching rows in the new layout get them back. For example, going from exacta
        ' formation to trifecta formation keeps groups 0 and 1 and leaves the new third group
        ' empty.
        If isBracket <> _lastWasBracket Then keep = New List(Of KeptRow)() Else keep = _rows.Select(Function(r) New KeptRow() With {.Role = r.Role, .Index = r.Index, .Position = r.Position, .Numbers = r.Selected()}).ToList()
        _lastWasBracket = isBracket

        ' The holder of the axis-pattern combo exists only while an ordered wheel is shown;
        ' otherwise the combo has no parent.
        Dim axisBox = _axisPattern.Parent
        ' The text box is simply taken out here and put back only when the Text method is chosen.
        _inputPanel.Controls.Clear()
        For Each r In _rows
            DisposeRow(r)
        Next
        _rows.Clear()
        ' The axis-pattern combo and the Multi box are reused, so they are taken out before their
        ' old holder is disposed.
        If axisBox IsNot Nothing Then
            axisBox.Controls.Clear()
            axisBox.Dispose()
        End If

        ' Each case sets the hint text and adds the rows that BuildSelection later reads for the
        ' same method.
        Select Case SelectedMethod
            Case BetMethod.Text
                If isBracket Then
                    _hint.Text =
                        $"枠番（1〜8）の組番を空白・改行で区切って入力します（例：{ExampleCombos(bt)}）。" &
                        "行の中に「500円」と書くと、その行の買い目だけ1点500円になります。" &
                        "メイン画面のオッズ表で行を右クリックしても入れられます。" &
                        "枠をボタンで選ぶときは「フォーメーション」などを使います。"
                Else
                    _hint.Text =
                        $"組番を空白・改行で区切って入力します（例：{ExampleCombos(bt)}）。" &
                        $"{(If(slots = 1, "", If(BetTypeInfo.IsOrdered(bt), "着順どおりに「-」で区切ります。", "着順なしなので順番は問いません（「1=2=3」「1-2-3」）。")))}" &
                        "行の中に「500円」と書くと、その行の買い目だけ1点500円になります。" &
                        "メイン画面のオッズ表で行を右クリックしても入れられます（Ctrl・Shift で何行でも選べます）。" &
                        $"馬をボタンで選ぶときは「{If(slots = 1, "馬を選ぶ", "フォーメーション")}」などを使います。"
                End If
                ' The text method has no button rows, so nothing is restored for it.
                _inputPanel.Controls.Add(_textBox)

            Case BetMethod.Box
                ' With one slot, Box is plain horse picking: each chosen horse is one combination.
                If slots = 1 Then
                    _hint.Text = $"{typeName}で買う馬を押します（1頭1点）。「全」で出走する馬すべてを選びます（取消・除外の馬は除きます）。"
                    AddRow(RowRole.Box, 0, 0, "買う馬", False)
                Else
                    _hint.Text = $"押した{numberWord}の全ての{(If(BetTypeInfo.IsOrdered(bt), "並び", "組み合わせ"))}を買います（{slots}{seatWord}以上）。" &
                                 If(isBracket, "同じ枠どうし（4=4 など）は入りません。「全」でこのレースのすべての枠を選びます。",
                                    "「全」で出走する馬すべてを選びます（取消・除外の馬は除きます）。")
                    AddRow(RowRole.Box, 0, 0, "ボックス", False)
                End If

            Case BetMethod.Formation
                Dim names = BetSelection.FormationLabels(bt)
                _hint.Text = $"{If(BetTypeInfo.IsOrdered(bt), "着ごとに馬を押します（何頭でも）。「全」でその着に出走する馬すべてを選びます（もう一度押すと外します）。同じ馬が2つの着に入る並びは自動で除きます。1点だけ買うときは、着ごとに1頭ずつ押します。", $"組ごとに{numberWord}を押し、各組から1つずつ取った組み合わせを買います（着順なし。同じ組み合わせは1点にまとめます）。「全」でその組の{(If(isBracket, "枠", "出走する馬"))}すべてを選びます（もう一度押すと外します）。")}" &
                             $"{(If(isBracket, "ゾロ目（4=4 など）は、1組目と2組目の両方で同じ枠を押します（その枠に走る馬が2頭以上いるときだけ。ゾロ目は1点ずつ購入します）。", $"例：{FormationExample(bt)}"))}"
                ' One group row per slot, with Index equal to the slot number and labels from
                ' FormationLabels.
                For i = 0 To slots - 1
                    AddRow(RowRole.Group, i, 0, names(i), False)
                Next

            Case BetMethod.Wheel
                ' Ordered wheels need the axis-pattern combo and one radio row per axis position;
                ' unordered wheels use a single multi-select axis row.
                If BetTypeInfo.IsOrdered(bt) Then
                    _hint.Text =
                        "軸の着を選び、その着に置く馬と相手を押します。「全」で軸以外の馬をすべて相手にします" &
                        $"（例：1着 軸① 相手「全」→ {(If(slots = 3, "1-全-全", "1-全"))}）。" &
                        "マルチにすると軸と相手の着順を問いません。"

                    Dim box As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
                    box.Margin = New Padding(0, 0, 0, 2)
                    With box
                        .Controls.Add(RowLabel("軸の着", 30))
                        .Controls.Add(_axisPattern)
                        .Controls.Add(_multi)
                    End With
                    _inputPanel.Controls.Add(box)
                    ' FillAxisPatterns must run before AddWheelRows, because the axis rows are
                    ' created from the selected pattern's positions.
                    FillAxisPatterns()

                    AddWheelRows()
                Else
                    _hint.Text =
                        $"軸（{slots - 1}{seatWord}まで）と相手を押します。軸を必ず含む組み合わせを買います。「全」で軸以外の{numberWord}をすべて相手にします。" &
                        $"{(If(isBracket, "軸と同じ枠を相手にも押すと、ゾロ目（4=4 など）も買います（その枠に走る馬が2頭以上いるときだけ）。", ""))}"
                    ' The label states the axis limit of slots minus one, for example up to two
                    ' horses for trio.
                    AddRow(RowRole.Axis, 0, 0, $"軸（{slots - 1}{seatWord}まで）", False)
                    AddRow(RowRole.Opponents, 0, 0, "相手", False)
                End If
        End Select

        ' Radio rows allow a single choice, so only the first kept number is restored into them.
        For Each row In _rows
            Dim prev = keep.FirstOrDefault(Function(k) k.Role = row.Role AndAlso k.Index = row.Index AndAlso k.Position = row.Position)
            If prev IsNot Nothing AndAlso prev.Numbers.Count <> 0 Then SetSelected(row, If(TypeOf row.Buttons(0) Is RadioButton, prev.Numbers.Take(1).ToList(), prev.Numbers))
        Next

        ' Repaints the "全" buttons after the restore. The restore's own toggle handlers only
        ' repaint, because _building is still set.
        UpdateAllButtons()
        _inputPanel.ResumeLayout()
        _building = False
    End Sub

    Private Shared Function FormationExample(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "1着①・2着「全」・3着「全」→ 1-全-全"
            Case BetType.Trio : Return "1組目①・2組目「全」・3組目「全」→ 1=全=全"
            Case BetType.Exacta : Return "1着①・2着「全」→ 1-全"
            Case Else : Return "1組目①・2組目「全」→ 1=全"
        End Select
    End Function

    ''' <summary>軸の着の組み合わせを詰め直す。マルチなら軸の頭数、そうでなければ軸を置く着の組み合わせを並べる。</summary>
    Private Sub FillAxisPatterns()
        ' Refills the combo while keeping the same number of axes where possible.
        Dim slots = BetTypeInfo.SlotCount(SelectedBetType)
        ' The earlier pattern's axis count is carried over. For example, with 1・2着 selected
        ' (length 2), turning Multi on selects 軸2頭.
        Dim before = If(_axisPattern.SelectedItem IsNot Nothing, CType(_axisPattern.SelectedItem, Item(Of Integer())).Value.Length, 1)
        Dim wasBuilding = _building
        _building = True
        _axisPattern.Items.Clear()
        ' With Multi, items run from 軸1頭 to 軸(slots-1)頭 and their values are 1..n, so they count
        ' axes rather than name finishing places.
        If _multi.Checked Then
            For n = 1 To slots - 1
                _axisPattern.Items.Add(New Item(Of Integer())($"軸{n}頭", Enumerable.Range(1, n).ToArray()))
            Next
        ElseIf slots = 3 Then
            ' Three-slot ordered bet types offer six patterns: one axis in any place, or two axes
            ' in any two places.
            For Each c In {New Integer() {1}, New Integer() {2}, New Integer() {3}, New Integer() {1, 2}, New Integer() {1, 3}, New Integer() {2, 3}}
                _axisPattern.Items.Add(New Item(Of Integer())(String.Join(Of Integer)("・", c) & "着", c))
            Next
        Else
            ' The only other ordered case here has two slots, giving 1着 or 2着; with Multi it
            ' offers only 軸1頭.
            For Each c In {New Integer() {1}, New Integer() {2}}
                _axisPattern.Items.Add(New Item(Of Integer())(c(0) & "着", c))
            Next
        End If
        Dim sel = -1
        For i = 0 To _axisPattern.Items.Count - 1
            If CType(_axisPattern.Items(i), Item(Of Integer())).Value.Length = before Then
                sel = i
                Exit For
            End If
        Next
        ' Falls back to the first item when no item has the earlier axis count.
        _axisPattern.SelectedIndex = If(sel >= 0, sel, 0)
        _building = wasBuilding
    End Sub

    ''' <summary>
    ''' Defaults to position 1 when nothing is selected, so AddWheelRows always creates at least one
    ''' axis row.
    ''' </summary>
    Private ReadOnly Property AxisPositions As Integer()
        Get
            Return If(_axisPattern.SelectedItem Is Nothing, New Integer() {1}, CType(_axisPattern.SelectedItem, Item(Of Integer())).Value)
        End Get
    End Property

    ' ながしの軸・相手の行を入れる。
    Private Sub AddWheelRows()
        ' One radio axis row per position. All of them share Index 0 and differ by Position, which
        ' holds either the finishing place or the axis number under Multi.
        For Each p In AxisPositions
            AddRow(RowRole.Axis, 0, p, If(_multi.Checked, $"軸{p}", $"軸（{p}着）"), True)
        Next
        ' Every wheel layout gets a single multi-select opponents row.
        AddRow(RowRole.Opponents, 0, 0, "相手", False)
    End Sub

    ' 軸の着の組み合わせやマルチを変えたときに、軸と相手の行を作り直す（選択は引き継ぐ）。
    Private Sub RebuildWheelRows()
        Dim wasBuilding = _building
        _building = True
        _inputPanel.SuspendLayout()
        ' Axis selections are captured in row order, together with the opponents.
        Dim axes = _rows.Where(Function(r) r.Role = RowRole.Axis).Select(Function(r) r.Selected()).ToList()
        Dim opponents = Selected(RowRole.Opponents)
        ' A copy of the list is iterated because rows are removed inside the loop. Each row's
        ' panel is taken out of the input panel and disposed.
        For Each r In _rows.ToList()
            _inputPanel.Controls.Remove(r.Buttons(0).Parent)
            DisposeRow(r)
            _rows.Remove(r)
        Next
        AddWheelRows()
        ' Axis picks are restored by order, not by position. Going from 1・2着 to 1・3着, the horse
        ' picked for 2着 moves to the 3着 row; picks beyond the new row count are dropped, and Take
        ' keeps the index inside the captured list.
        For Each row In _rows.Where(Function(r) r.Role = RowRole.Axis).ToList().Take(axes.Count)
            SetSelected(row, axes(_rows.Where(Function(x) x.Role = RowRole.Axis).ToList().IndexOf(row)))
        Next
        Dim opponentsRow = _rows.FirstOrDefault(Function(r) r.Role = RowRole.Opponents)
        If opponentsRow IsNot Nothing Then SetSelected(opponentsRow, opponents)
        _inputPanel.ResumeLayout()
        _building = wasBuilding
        ' Runs once after the restore, because the restore itself ran under _building.
        Recalculate()
    End Sub

    ''' <summary>行のボタンの説明文を外し、行の枠ごとボタンを破棄する。</summary>
    Private Sub DisposeRow(r As NumberRow)
        ' Tooltips are removed first so the shared ToolTip holds no entries for buttons that are
        ' about to be disposed.
        For Each b In r.Buttons
            _toolTip.SetToolTip(b, Nothing)
        Next
        If r.AllButton IsNot Nothing Then _toolTip.SetToolTip(r.AllButton, Nothing)
        ' Disposing the panel that holds the row disposes its label, number buttons and "全" button
        ' together.
        r.Buttons(0).Parent.Dispose()
    End Sub

    ''' <summary>
    ''' Checks exactly the numbers in cars and unchecks every other button. Each assignment fires
    ''' the row's CheckedChanged handlers, which recalculate unless _building is set.
    ''' </summary>
    Private Shared Sub SetSelected(row As NumberRow, cars As List(Of Integer))
        For Each b As ButtonBase In row.Buttons
            Dim chosen = cars.Contains(CInt(b.Tag))
            Dim cb = TryCast(b, CheckBox)
            If cb IsNot Nothing Then
                cb.Checked = chosen
            Else
                CType(b, RadioButton).Checked = chosen
            End If
        Next
    End Sub

    ''' <summary>ボタンに並べる数字の数（レースの頭数。分からないときは券種の最大数）。</summary>
    Private Function NumbersInRace(bt As BetType) As Integer
        ' With 12 runners this gives 12 horse buttons and 8 bracket buttons. Without race info, or
        ' with MaxNumber 0, it gives 18 and 8. There are always at least two horse buttons.
        Dim race = _getRace()
        Dim maxN = If(race Is Nothing, 0, race.MaxNumber)
        If BetTypeInfo.IsBracket(bt) Then Return If(maxN <= 0, 8, Math.Min(8, maxN))
        Return If(maxN <= 0, 18, Math.Max(2, Math.Min(18, maxN)))
    End Function

    ''' <summary>ボタン <paramref name="number"/> の枠（色を決める）。枠連では数字＝枠。</summary>
    Private Function BracketOfButton(number As Integer) As Integer
        ' For horse bet types the bracket comes from the race; without race info it is 0, which is
        ' passed to the theme as is.
        If BetTypeInfo.IsBracket(SelectedBetType) Then Return number
        Dim race = _getRace()
        Return If(race Is Nothing, 0, race.BracketOf(number))
    End Function

    ''' <summary>行を新規追加する。<paramref name="radio"/> なら単一選択（ながしの軸用）。</summary>
    Private Sub AddRow(role As RowRole, index As Integer, position As Integer, title As String, radio As Boolean)
        ' Creates a labelled row of number buttons. Each button's Tag holds its number as an
        ' Integer, which Selected, SetSelected and the painting code all read.
        Dim row As New NumberRow With {.Role = role, .Index = index, .Position = position}
        Dim panel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        panel.Margin = New Padding(0, 1, 0, 1)
        panel.Controls.Add(RowLabel(title, 30))

        Dim race = _getRace()
        For n = 1 To NumbersInRace(SelectedBetType)
            Dim b As ButtonBase
            If radio Then
                b = New RadioButton With {.Appearance = Appearance.Button}
            Else
                b = New CheckBox With {.Appearance = Appearance.Button}
            End If
            b.Text = n.ToString()
            b.Tag = n
            b.Size = New Size(34, 30)
            b.Margin = New Padding(0, 0, 3, 0)
            b.TextAlign = ContentAlignment.MiddleCenter
            b.Font = Theme.UiFontBold
            b.FlatStyle = FlatStyle.Flat
            b.Cursor = Cursors.Hand

            Dim number = n
            ' 取り消し・除外の馬は押せないようにする（検査に抜かれるのを待たず、選ぶそばで止める）
            Dim horse = If(BetTypeInfo.IsBracket(SelectedBetType), Nothing, race?.Horses?.FirstOrDefault(Function(h) h.Number = number))
            If horse IsNot Nothing Then
                _toolTip.SetToolTip(b, $"{n} {horse.Name}" &
                                    $"{(If(horse.Scratched, $"（{(If(horse.Note = "", "取消", horse.Note))}）", ""))}")
                If horse.Scratched Then b.Enabled = False
            End If

            ' Every button starts unselected; a restore or preset may check it right afterwards.
            PaintNumberButton(b, False)
            ' Shared by every button in the row. It repaints the button and all "全" buttons, since
            ' the opponents' candidates depend on the axis picks, and recalculates unless
            ' _building is set.
            Dim toggled As EventHandler = Sub(s, e)
                                              PaintNumberButton(CType(s, ButtonBase), IsChecked(s))
                                              UpdateAllButtons()
                                              If Not _building Then Recalculate()
                                          End Sub
            If radio Then
                AddHandler CType(b, RadioButton).CheckedChanged, toggled
            Else
                AddHandler CType(b, CheckBox).CheckedChanged, toggled
            End If

            row.Buttons.Add(b)
            panel.Controls.Add(b)
        Next

        ' Only checkbox rows other than axis rows get "全", so the unordered wheel's axis row has
        ' none either.
        If Not radio AndAlso role <> RowRole.Axis Then
            Dim allButton As New Button With {.Text = "全", .Size = New Size(46, 30), .Margin = New Padding(4, 0, 0, 0),
                                              .Font = Theme.UiFontBold, .FlatStyle = FlatStyle.Flat,
                                              .Cursor = Cursors.Hand, .UseVisualStyleBackColor = False}
            AddHandler allButton.Click, Sub(s, e) ToggleAll(row)
            Dim seat = If(BetTypeInfo.IsBracket(SelectedBetType), "枠", "馬")
            _toolTip.SetToolTip(allButton, If(role = RowRole.Opponents,
                                      $"軸以外の{seat}をすべて相手にします（もう一度押すと外します）",
                                      If(BetTypeInfo.IsBracket(SelectedBetType), "このレースのすべての枠を選びます（もう一度押すと外します）",
                                         "出走する馬すべてを選びます。取消・除外の馬は除きます（もう一度押すと外します）")))
            PaintAllButton(allButton, False)
            row.AllButton = allButton
            panel.Controls.Add(allButton)
        End If

        ' Rows are appended in creation order, which the axis restore and the first-match lookups
        ' depend on.
        _rows.Add(row)
        _inputPanel.Controls.Add(panel)
    End Sub

    ' 「全」で選ぶ番号一覧（押せるボタンの番号。ながしの相手は軸に選んだ番号を除く）。
    Private Function AllCandidates(row As NumberRow) As List(Of Integer)
        ' Only enabled buttons count, so scratched horses are left out. For opponents, numbers
        ' picked in any axis row are also excluded: with 12 runners, horse 5 scratched and axis 3,
        ' the candidates are 1, 2, 4 and 6 to 12.
        Dim numbers = row.Buttons.Where(Function(b) b.Enabled).Select(Function(b) CInt(b.Tag))
        If row.Role = RowRole.Opponents Then
            Dim axis = _rows.Where(Function(r) r.Role = RowRole.Axis).SelectMany(Function(r) r.Selected()).ToHashSet()
            Return numbers.Where(Function(n) Not axis.Contains(n)).ToList()
        End If
        Return numbers.ToList()
    End Function

    Private Function IsAllSelected(row As NumberRow) As Boolean
        Dim selectedNumbers = row.Selected()
        Dim candidates = AllCandidates(row)
        ' A row with no candidates never counts as fully selected. Extra picks outside the
        ' candidates do not change the result.
        Return candidates.Count > 0 AndAlso candidates.All(Function(n) selectedNumbers.Contains(n))
    End Function

    Private Sub ToggleAll(row As NumberRow)
        Dim wasBuilding = _building
        _building = True
        ' When all candidates are already on, the whole row is cleared, extra picks included.
        ' Otherwise exactly the candidates are selected, which also unticks any axis number in the
        ' opponents row.
        SetSelected(row, If(IsAllSelected(row), New List(Of Integer)(), AllCandidates(row)))
        _building = wasBuilding
        UpdateAllButtons()
        ' Per-button recalculation was suppressed during the toggle, so a single one follows here.
        Recalculate()
    End Sub

    Private Sub UpdateAllButtons()
        For Each row In _rows
            ' Rows without a "全" button are skipped.
            If row.AllButton Is Nothing Then Continue For
            PaintAllButton(row.AllButton, IsAllSelected(row))
        Next
    End Sub

    Private Shared Sub PaintAllButton(btn As Button, isOn As Boolean)
        If isOn Then
            btn.BackColor = Theme.AccentColor
            btn.ForeColor = Theme.BgColor
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.MouseOverBackColor = Theme.AccentColor
        Else
            btn.BackColor = Theme.PanelColor
            btn.ForeColor = Theme.DimColor
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
        End If
        btn.FlatAppearance.BorderSize = If(isOn, 2, 1)
    End Sub

    Private Sub PaintNumberButton(btn As ButtonBase, isOn As Boolean)
        ' The selected color follows the bracket of the button's number, as given by
        ' BracketOfButton.
        Dim bk = BracketOfButton(CInt(btn.Tag))
        If isOn Then
            btn.BackColor = Theme.BracketBack(bk)
            btn.ForeColor = Theme.BracketFore(bk)
            btn.FlatAppearance.BorderColor = Theme.AccentColor
            btn.FlatAppearance.BorderSize = 2
        Else
            btn.BackColor = Theme.PanelColor
            ' 未選択のときは、3枠以上は枠の色を薄く混ぜた字色にする。
            btn.ForeColor = If(bk >= 3, Theme.Blend(Theme.FaintColor, Theme.BracketBack(bk), 0.55), Theme.DimColor)
            btn.FlatAppearance.BorderColor = Theme.BorderColor
            btn.FlatAppearance.BorderSize = 1
        End If
        ' 押された状態の背景色も、いまの背景色にそろえる。
        btn.FlatAppearance.CheckedBackColor = btn.BackColor
    End Sub

    ''' <summary>
    ''' Number rows hold either radio buttons or checkboxes, and both kinds share this handler.
    ''' </summary>
    Private Shared Function IsChecked(sender As Object) As Boolean
        Dim cb = TryCast(sender, CheckBox)
        Return If(cb IsNot Nothing, cb.Checked, CType(sender, RadioButton).Checked)
    End Function

    ''' <summary>
    ''' Keeps the bet type, method and unit amount. Only the text and the button picks are cleared,
    ''' all under _building, followed by one recalculation.
    ''' </summary>
    Private Sub ClearInputs()
        _presetInfo.Text = ""
        Dim wasBuilding = _building
        _building = True
        _textBox.Clear()
        For Each row In _rows
            SetSelected(row, New List(Of Integer)())
        Next
        _building = wasBuilding
        Recalculate()
    End Sub

    ' ────────────────── 入力から買い目を組み立てる ──────────────────

    Private Function BuildSelection() As BetSelection
        ' Reads only the inputs of the current method, and starts a new _inputProblems list each
        ' time.
        Dim s As New BetSelection With {.BetType = SelectedBetType, .Method = SelectedMethod}
        _inputProblems = New List(Of String)
        Select Case s.Method
            Case BetMethod.Text
                ' Text input supplies combinations, per-line amounts and parse errors.
                Dim parsed = BetSelection.ParseText(s.BetType, _textBox.Text)
                s.Combinations.AddRange(parsed.Combinations)
                For Each pair In parsed.Amounts
                    s.Amounts(pair.Key) = pair.Value
                Next
                _inputProblems.AddRange(parsed.Errors)
            Case BetMethod.Box
                ' Box, for both single-slot horse picking and multi-slot boxes, reads the one Box
                ' row.
                s.BoxNumbers.AddRange(Selected(RowRole.Box))
            Case BetMethod.Formation
                ' Formation reads groups 0 to 2; a group row that does not exist yields an empty
                ' list.
                s.First.AddRange(Selected(RowRole.Group, 0))
                s.Second.AddRange(Selected(RowRole.Group, 1))
                s.Third.AddRange(Selected(RowRole.Group, 2))
            Case BetMethod.Wheel
                If BetTypeInfo.IsOrdered(s.BetType) Then
                    s.Multi = _multi.Checked
                    ' Axis rows are ordered by position so axis numbers and positions line up.
                    Dim axes = _rows.Where(Function(x) x.Role = RowRole.Axis).OrderBy(Function(x) x.Position).ToList()
                    ' Axes are recorded only when every axis row has exactly one pick. Under
                    ' Multi, positions are left out because order is not fixed.
                    If axes.All(Function(r) r.Selected().Count = 1) Then
                        ' 各軸の行は、その着に置く馬1頭だけを選ぶ。
                        For Each r In axes
                            s.AxisNumbers.Add(r.Selected()(0))
                            If Not s.Multi Then s.AxisPositions.Add(r.Position)
                        Next
                    ElseIf axes.Any(Function(r) r.Selected().Count = 1) Then
                        ' Some but not all axis rows are picked, so the message names the missing
                        ' rows. When no axis row is picked at all, no message is added here and
                        ' the selection simply has no axis numbers.
                        _inputProblems.Add($"軸は{axes.Count}頭とも選んでください（{String.Join("・", axes.Select(Function(r) If(_multi.Checked, $"軸{r.Position}", $"{r.Position}着")))}）")
                    End If
                Else
                    ' Unordered wheels take the axis row's picks as they are.
                    s.AxisNumbers.AddRange(Selected(RowRole.Axis))
                End If
                ' Both wheel kinds take the single opponents row.
                s.Opponents.AddRange(Selected(RowRole.Opponents))
        End Select
        Return s
    End Function

    ''' <summary>指定の行で選ばれている番号。</summary>
    Private Function Selected(role As RowRole, Optional index As Integer = 0) As List(Of Integer)
        ' Returns an empty list when no such row exists, for example group 2 on a two-slot bet
        ' type.
        Dim row = _rows.FirstOrDefault(Function(r) r.Role = role AndAlso r.Index = index)
        Return If(row Is Nothing, New List(Of Integer)(), row.Selected())
    End Function

    ''' <summary>
    ''' Parses the per-combination amount, returning 0 for anything unreadable.
    ''' </summary>
    Private Function UnitYen() As Integer
        Dim input As String
        Try
            ' NFKC turns full-width digits and commas into ASCII ones, so "１,０００円" becomes 1000
            ' after the cleanup below. Normalize throws ArgumentException on malformed text, and
            ' the raw text is used instead.
            input = _unitCombo.Text.Normalize(System.Text.NormalizationForm.FormKC)
        Catch ex As ArgumentException
            input = _unitCombo.Text
        End Try
        ' Commas and 円 are removed before parsing.
        input = input.Replace(",", "").Replace("円", "").Trim()
        Dim amount As Integer
        If Integer.TryParse(input, amount) Then Return amount
        Return 0
    End Function

    ''' <summary>このレースでは買えない買い目（発売していない券種・頭数を超える馬番・取消・除外の馬・レースにない枠など）を拾う。</summary>
    Private Function RaceProblems(bt As BetType, combos As IReadOnlyList(Of String)) As List(Of String)
        ' Checks the expanded combinations against this race's data and returns messages; it never
        ' changes the selection.
        Dim list As New List(Of String)
        Dim race = _getRace()
        ' An empty expansion has nothing to check.
        If combos.Count = 0 Then Return list

        ' 発売していない券種は、オッズや発券の前に止める（発売している券種が分からないときは検査しない）。
        Dim sold = _getSold?.Invoke()
        ' When the bet type is not sold, one message is returned and no further checks run.
        If sold IsNot Nothing AndAlso Not sold.Contains(bt) Then
            list.Add($"このレースでは{BetTypeInfo.DisplayName(bt)}を発売していません")
            Return list
        End If

        ' Without race info or a runner count, nothing further can be checked.
        If race Is Nothing OrElse race.MaxNumber = 0 Then Return list
        Dim maxNumber = race.MaxNumber

        If Not BetTypeInfo.IsBracket(bt) Then
            ' 頭数を超える馬番と、取消・除外の馬を拾う。
            Dim outOfRange = combos.Where(Function(c) BetTypeInfo.ParseCombination(c).Any(Function(n) n > maxNumber)).ToList()
            If outOfRange.Count > 0 Then
                list.Add($"このレースは{maxNumber}頭立てです。出走しない馬番が入っています: {String.Join(" ", outOfRange.Take(8))}")
            End If
            ' The scratched numbers are listed in ascending order in the message.
            Dim scratched = race.Horses.Where(Function(h) h.Scratched).Select(Function(h) h.Number).ToHashSet()
            If scratched.Count > 0 Then
                Dim hasScratched = combos.Where(Function(c) BetTypeInfo.ParseCombination(c).Any(Function(n) scratched.Contains(n))).ToList()
                If hasScratched.Count > 0 Then
                    list.Add($"取消・除外の馬（{String.Join(Of Integer)("・", scratched.OrderBy(Function(n) n))}番）が入っています: {String.Join(" ", hasScratched.Take(8))}")
                End If
            End If
            ' Horse bet types end here; the rest applies only to bracket bets.
            Return list
        End If

        ' 枠連は9頭立て以上のレースで発売する。
        If maxNumber < 9 Then
            ' A bracket bet needs at least nine runners, so a smaller field stops here with one
            ' message.
            list.Add($"このレースは{maxNumber}頭立てなので、枠連を発売していません")
            Return list
        End If

        ' レースにある枠と、枠ごとに走る馬（取消・除外を除く）の数。
        Dim bracketsInRace = Enumerable.Range(1, maxNumber).GroupBy(Function(n) race.BracketOf(n)).ToDictionary(Function(g) g.Key, Function(g) g.Count())
        Dim scratchedNumbers = race.Horses.Where(Function(h) h.Scratched).Select(Function(h) h.Number).ToHashSet()
        Dim aliveByBracket = Enumerable.Range(1, maxNumber).Where(Function(n) Not scratchedNumbers.Contains(n)).GroupBy(Function(n) race.BracketOf(n)).ToDictionary(Function(g) g.Key, Function(g) g.Count())
        Dim missing As New List(Of String)
        Dim zoro As New List(Of String)
        For Each c In combos
            Dim picks = BetTypeInfo.ParseCombination(c)
            ' A bracket with no horses in the race is reported first. Same-bracket pairs are
            ' checked only otherwise; TryGetValue leaves alive at 0 when every horse in that
            ' bracket is scratched.
            If picks.Any(Function(n) Not bracketsInRace.ContainsKey(n)) Then
                missing.Add(c)
            ElseIf picks.Length = 2 AndAlso picks(0) = picks(1) Then
                Dim alive = 0
                aliveByBracket.TryGetValue(picks(0), alive)
                If alive < 2 Then zoro.Add(c)
            End If
        Next
        If missing.Count > 0 Then
            list.Add($"このレースにない枠が入っています: {String.Join(" ", missing)}")
        End If
        If zoro.Count > 0 Then
            list.Add($"同じ枠どうし（ゾロ目）は、その枠に走る馬が2頭以上いるときだけ買えます: {String.Join(" ", zoro)}")
        End If
        Return list
    End Function

    ''' <summary>券種・選んだ馬から、点数・金額・オッズと的中時の払戻を計算して画面へ反映する。
    ''' 1点の金額が正しいときだけ、買い目（_orders）を組み立てる。</summary>
    Private Sub Recalculate()
        ' Does nothing while controls are being rearranged from code or before any bet type is
        ' selected.
        If _building OrElse _betTypeChoice.HasSelection = False Then Return

        Dim bt = SelectedBetType
        ' Must run before the problems are gathered, because it refreshes _inputProblems.
        Dim selection = BuildSelection()
        Dim unit = UnitYen()
        Dim combos = selection.Expand()

        ' Problems are merged from input parsing, selection validation, race checks and the unit
        ' amount, skipping exact duplicates.
        Dim problems = New List(Of String)(_inputProblems)
        For Each p In selection.Validate()
            If Not problems.Contains(p) Then problems.Add(p)
        Next
        For Each race In RaceProblems(bt, combos)
            If Not problems.Contains(race) Then problems.Add(race)
        Next
        ' The message states the rule that amounts are set in 100-yen steps.
        If BetSelection.IsValidUnit(unit) = False Then problems.Add("1点の金額は100円単位で入れてください")

        UpdateNote(selection.Notes())
        ' Orders are built whenever the unit is valid, even when other problems exist;
        ' UpdateGuardState then blocks them using the stored problems. All orders made here carry
        ' the source 手動.
        _orders = If(BetSelection.IsValidUnit(unit), selection.ToOrders(_raceKey, unit, "手動"), Array.Empty(Of BetOrder)())
        Dim snapshot = _history.Latest(_raceKey, bt)
        _lastSnapshot = snapshot
        ' Maps each combination to its popularity rank, ignoring entries with a rank of 0 or less.
        Dim popularity = If(snapshot IsNot Nothing,
                            snapshot.Ranked().Where(Function(r) r.Popularity > 0).ToDictionary(Function(r) r.Combination, Function(r) r.Popularity),
                            New Dictionary(Of String, Integer))

        ' Amounts are summed as Long and capped at Integer.MaxValue. For example, 1-2 at 500 yen
        ' from a text line plus 1-3 at the 100-yen default gives 600.
        Dim total = CInt(Math.Min(combos.Sum(Function(c) CLng(selection.AmountOf(c, unit))), Integer.MaxValue))
        Dim payouts = New List(Of Double)()
        Dim payoutsHi = New List(Of Double)()
        Dim stuck = 0
        ' 買い目の並びが変わっていなければ行は作り直さず、値だけ書き換える。
        Dim sameShape = _preview.Rows.Count = combos.Count
        ' Rows are reused only when the count and every combination in column 0 match. Otherwise
        ' the grid is rebuilt, so the values-only path keeps the selection and scroll position.
        If sameShape Then
            For j = 0 To combos.Count - 1
                If CStr(_preview.Rows(j).Cells(0).Value) <> combos(j) Then
                    sameShape = False
                    Exit For
                End If
            Next
        End If
        If Not sameShape Then
            _preview.Rows.Clear()
            For Each c In combos
                _preview.Rows.Add(c, "", "", "", "")
            Next
        End If
        _preview.SuspendLayout()
        For i = 0 To combos.Count - 1
            Dim combo = combos(i)

            Dim amount = selection.AmountOf(combo, unit)
            Dim odds = "-", pop = "-", paid = "-"
            Dim warn = _preview.DefaultCellStyle.ForeColor
            Dim ov As OddsValue = Nothing
            ' Odds, payout and popularity are shown only when the snapshot has the combination and
            ' marks it available; the rest stay "-".
            If snapshot IsNot Nothing AndAlso snapshot.Values.TryGetValue(combo, ov) AndAlso ov.IsAvailable Then
                odds = ov.ToString()
                ' Range odds produce a low and a high payout. Only the low one decides the warning
                ' below.
                Dim p1 = Payout(ov.Low, amount)
                Dim p2 = Payout(ov.High, amount)
                paid = If(ov.IsRange, $"{p1:#,0}〜{p2:#,0}円", $"{p1:#,0}円")
                payouts.Add(p1)
                payoutsHi.Add(p2)
                ' A combination whose low payout is below the total stake of the whole set is
                ' marked amber. For example, 100 yen at odds 8.5 pays 850, which is below a
                ' 1,000-yen total.
                If p1 < total Then
                    stuck += 1
                    warn = Theme.AmberColor
                End If
                Dim n As Integer = 0
                If popularity.TryGetValue(combo, n) Then pop = $"{n}番"
            End If
            With _preview.Rows(i)
                .Cells("amount").Value = $"{amount:#,0}円"
                .Cells("odds").Value = odds
                .Cells("pop").Value = pop
                .Cells("payout").Value = paid
                .Cells("payout").Style.ForeColor = warn
            End With
        Next
        _preview.ResumeLayout()

        ' 合計額。1点の金額が行ごとに違うときは内訳も出す。
        If _orders.Count > 1 OrElse (_orders.Count = 1 AndAlso _orders(0).UnitYen <> unit) Then
            ' ToOrders can return several orders when lines carry their own amounts, and then a
            ' breakdown is shown. For example, 1-2 at 500 and 1-3 at 100 reads "500円×1点、100円×1点".
            Dim parts = _orders.Select(Function(o) $"{o.UnitYen:#,0}円×{o.Combinations.Count}点")
            _summary.Text = $"{BetTypeInfo.DisplayName(bt)}  {combos.Count}点  合計 {total:#,0}円（" & String.Join("、", parts) & "）"
        Else
            _summary.Text = $"{BetTypeInfo.DisplayName(bt)}  {combos.Count}点 × {unit:#,0}円 = {total:#,0}円"
        End If
        ' Empty input clears the line. Without a snapshot, the line explains that these odds have
        ' not been fetched yet.
        If combos.Count = 0 Then
            _payoutLine.Text = ""
        ElseIf snapshot Is Nothing Then
            _payoutLine.Text = "この券種のオッズはまだ取得していません（オッズ表でこの券種を表示すると取得します）。"
            _payoutLine.ForeColor = Theme.DimColor
        Else
            ' Final odds are labelled as such; otherwise the fetch time is shown.
            Dim basis = If(snapshot.State = OddsPageState.Final, "確定オッズ", $"{snapshot.FetchedAt:HH:mm:ss} 取得のオッズ")
            Dim line = $"的中時の払戻（{basis}）: "
            If payouts.Count = 0 Then
                line &= "オッズなし"
            ElseIf payouts.Min() = payoutsHi.Max() Then
                ' A single amount is shown when the lowest low payout equals the highest high
                ' payout.
                line &= $"{payouts.Min():#,0}円  /  合計 {total:#,0}円"
            Else
                line &= $"{payouts.Min():#,0}〜{payoutsHi.Max():#,0}円  /  合計 {total:#,0}円"
            End If
            ' Counts the combinations that have no usable odds.
            If payouts.Count < combos.Count Then line &= $"  ※ {combos.Count - payouts.Count}点はオッズなし"
            If stuck > 0 Then
                line &= $"  ※ {stuck}点は当たっても合計額を下回ります（トリガミ）"
                _payoutLine.ForeColor = Theme.AmberColor
            Else
                _payoutLine.ForeColor = Theme.DimColor
            End If
            _payoutLine.Text = line
        End If
        ' Problems are kept in the label's Tag so that UpdateGuardState, which OnTick also calls,
        ' sees them between recalculations.
        _problems.Tag = problems
        UpdateGuardState()
    End Sub

    ''' <summary>追加済みの買い目と、入力中の買い目を合わせたもの。</summary>
    Private Function AllOrders() As IReadOnlyList(Of BetOrder)
        ' Returns _orders itself when nothing is pending. Otherwise a new list is built, with
        ' pending orders first.
        If _pendingOrders.Count = 0 Then Return _orders
        Dim list = New List(Of BetOrder)(_pendingOrders)
        list.AddRange(_orders)
        Return list
    End Function

    ''' <summary>購入前の検査の結果を出し、購入ボタンと追加ボタンを押せるかどうかを決める。このレースの購入記録も表示する。</summary>
    Private Sub UpdateGuardState()
        ' Input problems count only when the current input produced orders. Blank input therefore
        ' does not stop the pending list from being bought.
        Dim problems = TryCast(_problems.Tag, List(Of String)), input = If(_orders.Count > 0, If(problems, New List(Of String)()), New List(Of String)())
        Dim reasons As New List(Of String)(input)
        Dim additional = AllOrders()
        ' The guard checks the whole batch only when the input itself is clean. Its reasons are
        ' merged without duplicates.
        If input.Count = 0 AndAlso additional.Count > 0 Then
            For Each r In _purchase.Guard.CheckBatch(additional, _getRace(), Nothing).Reasons
                If Not reasons.Contains(r) Then reasons.Add(r)
            Next
        End If

        Dim problemText = String.Join(Environment.NewLine, reasons.Select(Function(r) "・" & r))
        If _problems.Text <> problemText Then _problems.Text = problemText
        ' Buying needs no reasons and at least one order. Adding to the list needs current orders
        ' without input problems; guard reasons do not disable it.
        _placeButton.Enabled = (Not _placing) AndAlso reasons.Count = 0 AndAlso additional.Count > 0
        _addToListButton.Enabled = (Not _placing) AndAlso _orders.Count > 0 AndAlso input.Count = 0

        ' Only entries for this race that count as spent are shown, and at most six are listed by
        ' type.
        Dim entries = _ledger.Entries(_raceKey.RaceDate).Where(Function(e) e.Race = _raceKey.ToString() AndAlso e.CountsAsSpent).ToList()
        Dim bought As String = If(entries.Count <> 0,
            $"このレースで購入した買い目: {entries.Count}件  計 {entries.Sum(Function(e) CLng(e.TotalYen)):#,0}円（{String.Join("、", entries.Take(6).Select(Function(e) $"{BetTypeInfo.DisplayName(e.BetType)} {e.Combinations.Count}点×{e.UnitYen:#,0}円"))}{If(entries.Count > 6, " …", "")}）",
            "このレースで購入した買い目: まだありません")
        ' The record file path for the race date is always shown.
        Dim ledgerText = bought & $"   記録先: {_ledger.FilePath(_raceKey.RaceDate)}"
        If _ledgerLine.Text <> ledgerText Then _ledgerLine.Text = ledgerText
    End Sub

    Private Sub UpdateRaceLabel()
        Dim race = _getRace()
        Dim labelText As String
        If race Is Nothing Then
            labelText = $"{_raceKey.DisplayName}  （レース情報がありません）"
            _raceLabel.ForeColor = Theme.DimColor
        Else
            ' The color changes only within the last 300 seconds before the deadline, while time
            ' still remains.
            Dim remaining = race.Deadline - _clock.Now
            labelText = $"{_raceKey.DisplayName}  締切 {race.Deadline:HH:mm}  {Theme.FormatRemaining(remaining)}"
            ' Once the deadline has passed, remaining is zero or negative and the normal text
            ' color is used.
            _raceLabel.ForeColor = If(remaining > TimeSpan.Zero AndAlso remaining.TotalSeconds <= 300, Theme.RemainingColor(remaining), Theme.TextColor)
        End If
        If _raceLabel.Text <> labelText Then _raceLabel.Text = labelText
    End Sub

    Private Sub OnTick()
        ' 予期しない例外が出たら、タイマーを止めて画面に知らせる。
        Try
            UpdateRaceLabel()
            ' A full recalculation runs only when the latest snapshot object changed. Otherwise
            ' only the guard state refreshes, which still re-runs the guard check and reads the
            ' ledger on every tick.
            If _betTypeChoice.HasSelection AndAlso Not Object.ReferenceEquals(_history.Latest(_raceKey, SelectedBetType), _lastSnapshot) Then
                Recalculate()
            Else
                UpdateGuardState()
            End If
        Catch ex As Exception
            ' Any exception stops the timer and disables buying, and the problems label shows the
            ' message.
            _timer.Stop()
            _placeButton.Enabled = False
            _problems.Text = $"・内部エラーのため、この画面の自動更新を止めました: {ex.Message}"
        End Try
    End Sub

    ''' <summary>追加済みの買い目があるまま閉じるときは確かめる。購入している途中は閉じさせない。</summary>
    Private Sub ConfirmPendingListBeforeClose(sender As Object, e As FormClosingEventArgs)
        ' Closing is refused outright while a vote is running.
        If _placing Then
            ' 購入している途中で画面が消えると、投票がすんだあとの記録がどこに残るかわからなくなる。
            e.Cancel = True
            Return
        End If
        ' With an empty pending list the form closes without a question.
        If _pendingOrders.Count = 0 Then Return

        Dim answer = MessageBox.Show(Me, $"リストに追加した買い目（{_pendingOrders.Count}セット）を、まだ購入していません。閉じるとリストは消えます。閉じてよいですか？",
                                     "馬券を買う", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        ' Any answer other than Yes keeps the form open.
        If answer <> DialogResult.Yes Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Multiplies in Decimal before flooring. Odds of 2.3 on 100 yen give 230, where Double
    ''' arithmetic lands just under 230 and would floor to 229.
    ''' </summary>
    Friend Shared Function Payout(odds As Double, amountYen As Integer) As Double
        Return CDbl(Math.Floor(CDec(odds) * amountYen))
    End Function

    ''' <summary>
    ''' Sample combinations shown in the text-input hint for each bet type.
    ''' </summary>
    Private Shared Function ExampleCombos(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "1-12-3 1-3-12"
            Case BetType.Trio : Return "1=2=13 1=2=4"
            Case BetType.Exacta : Return "1-12 12-1"
            Case BetType.Quinella, BetType.Wide : Return "1=12 1=3"
            Case BetType.BracketQuinella : Return "1=2 3=8"
            Case Else : Return "1 3 12"
        End Select
    End Function

    Private Shared Function FieldLabel(caption As String) As Label
        Return New Label With {.Text = caption, .AutoSize = True, .ForeColor = Theme.DimColor,
                               .Margin = New Padding(0, 7, 6, 0)}
    End Function

    ''' <summary>
    ''' A fixed 110-pixel width lines up the buttons of stacked rows.
    ''' </summary>
    Private Shared Function RowLabel(caption As String, Optional rowHeight As Integer = 30) As Label
        Return New Label With {.Text = caption, .AutoSize = False, .Size = New Size(110, rowHeight),
                               .ForeColor = Theme.DimColor, .TextAlign = ContentAlignment.MiddleLeft,
                               .Margin = New Padding(0, 0, 6, 0)}
    End Function

    ''' <summary>
    ''' Columns cannot be sorted, so the row order stays the combination order that the reuse check
    ''' in Recalculate compares against.
    ''' </summary>
    Private Shared Function NewCol(columnName As String, header As String, columnWidth As Integer,
                                   Optional alignRight As Boolean = False) As DataGridViewTextBoxColumn
        Dim c As New DataGridViewTextBoxColumn With {.Name = columnName, .HeaderText = header, .Width = columnWidth,
                                                     .SortMode = DataGridViewColumnSortMode.NotSortable}
        If alignRight Then c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Return c
    End Function

    Private Shared Sub StyleCombo(c As ComboBox, comboWidth As Integer)
        ' Every combo becomes a fixed list here; callers that need typing change the style
        ' afterwards.
        c.DropDownStyle = ComboBoxStyle.DropDownList
        c.FlatStyle = FlatStyle.Flat
        c.BackColor = Theme.RaisedColor
        c.ForeColor = Theme.TextColor
        c.Font = Theme.UiFont
        c.Width = comboWidth
        c.Margin = New Padding(0, 3, 14, 3)
    End Sub

    ' ────────────────── 画面部品 ──────────────────

    Private NotInheritable Class NumberRow
        ''' <summary>
        ''' Box, Group, Axis or Opponents; lookups combine it with Index and Position.
        ''' </summary>
        Public Property Role As RowRole
        Public Property Index As Integer
        Public Property Position As Integer
        Public Property Buttons As New List(Of ButtonBase)
        Public Property AllButton As Button   ' 「全」ボタン（ない行は Nothing）
        ''' <summary>この行のチェックが入っている数字。</summary>
        Public Function Selected() As List(Of Integer)
            ' Numbers come out in button order, so they are ascending.
            Return Buttons.Where(Function(b) IsOn(b)).Select(Function(b) CInt(b.Tag)).ToList()
        End Function

        Private Shared Function IsOn(b As ButtonBase) As Boolean
            Dim r = TryCast(b, RadioButton)
            ' A row holds either radio buttons or checkboxes.
            Return If(r IsNot Nothing, r.Checked, CType(b, CheckBox).Checked)
        End Function
    End Class

    ''' <summary>
    ''' A row's identity and its picks, captured before BuildInputs disposes the rows.
    ''' </summary>
    Private NotInheritable Class KeptRow
        Public Property Role As RowRole
        Public Property Index As Integer
        Public Property Position As Integer
        Public Property Numbers As List(Of Integer)
    End Class

    ''' <summary>
    ''' Pairs a display caption with a value. ToString returns the caption, which is what the combo
    ''' box shows.
    ''' </summary>
    Private NotInheritable Class Item(Of T)
        Public Sub New(caption As String, itemValue As T)
            Me.Text = caption
            Me.Value = itemValue
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Value As T
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>券種や買い方などを同時に1つだけ選ぶ、ラジオボタンの列。</summary>
    Private NotInheritable Class ChoiceButtons(Of T)
        ''' <summary>
        ''' Holds the buttons in a single unwrapped line.
        ''' </summary>
        Public ReadOnly Property Panel As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0)}
        Public Property Changed As Action

        Private ReadOnly _buttons As New List(Of RadioButton)
        Private ReadOnly _values As New List(Of T)

        Public Sub Add(text As String, value As T)
            Dim b As New RadioButton With {.Appearance = Appearance.Button, .Text = text, .AutoSize = True,
                                           .MinimumSize = New Size(64, 34), .Padding = New Padding(8, 0, 8, 0),
                                           .Margin = New Padding(0, 0, 4, 0), .TextAlign = ContentAlignment.MiddleCenter,
                                           .FlatStyle = FlatStyle.Flat, .Font = Theme.UiFontBold, .Cursor = Cursors.Hand,
                                           .UseVisualStyleBackColor = False, .TabStop = False}
            PaintChoice(b)
            ' Changed runs only for the button that becomes checked, so one switch triggers it
            ' once rather than also for the unchecked sibling.
            AddHandler b.CheckedChanged, Sub(s, e)
                                             PaintChoice(b)
                                             If b.Checked Then Changed?.Invoke()
                                         End Sub
            _buttons.Add(b)
            _values.Add(value)
            Panel.Controls.Add(b)
        End Sub

        ''' <summary>
        ''' Disposes the buttons; there is no selection until SelectIndex is called again.
        ''' </summary>
        Public Sub Clear()
            Panel.Controls.Clear()
            For Each b In _buttons
                b.Dispose()
            Next
            _buttons.Clear()
            _values.Clear()
        End Sub

        Public ReadOnly Property SelectedIndex As Integer
            Get
                ' Returns -1 when no button is checked.
                Return _buttons.FindIndex(Function(b) b.Checked)
            End Get
        End Property

        Public ReadOnly Property HasSelection As Boolean
            Get
                Return SelectedIndex >= 0
            End Get
        End Property

        Public ReadOnly Property SelectedValue As T
            Get
                Dim i = SelectedIndex
                ' Returns the type's default value when nothing is checked.
                Return If(i < 0, Nothing, _values(i))
            End Get
        End Property

        Public Function IndexOf(value As T) As Integer
            Return _values.IndexOf(value)
        End Function

        Public Sub SelectIndex(index As Integer)
            ' Out-of-range indexes, such as -1 from IndexOf, are ignored.
            If index >= 0 AndAlso index < _buttons.Count Then _buttons(index).Checked = True
        End Sub

        Private Shared Sub PaintChoice(b As RadioButton)
            If b.Checked Then
                b.BackColor = Theme.AccentColor
                b.ForeColor = Theme.BgColor
                b.FlatAppearance.BorderColor = Theme.AccentColor
                b.FlatAppearance.MouseOverBackColor = Theme.AccentColor
            Else
                b.BackColor = Theme.PanelColor
                b.ForeColor = Theme.DimColor
                b.FlatAppearance.BorderColor = Theme.BorderColor
                b.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            End If
            ' The checked background matches the current color, so a pressed button looks the same
            ' as the painted one.
            b.FlatAppearance.CheckedBackColor = b.BackColor
        End Sub
    End Class

    ''' <summary>「即PATで購入する」の確認と実行。買い目と合計を確かめたあと、即PAT で自動で投票し、結果を知らせる。</summary>
    Private Async Function PlaceAsync() As Task
        ' Buys the pending orders together with the current ones.
        Dim orders = AllOrders()
        If orders.Count = 0 Then Return
        ' Dry-run mode changes the dialog wording and icon. It is read from the guard settings.
        Dim dry = _purchase.Guard.Settings.DryRun
        ' The total counts combinations, while the money sums TotalYenLong as Long.
        Dim total = orders.Sum(Function(o) o.Combinations.Count)
        Dim money = orders.Sum(Function(o) o.TotalYenLong)
        ' Lists the first 12 orders and summarizes the rest in a single line.
        Dim listing = orders.Take(12).Select(Function(o) $"・{BetTypeInfo.DisplayName(o.BetType)}  {o.Combinations.Count}点 × {o.UnitYen:#,0}円 = {o.TotalYenLong:#,0}円").ToList()
        If orders.Count > 12 Then listing.Add($"　…ほか {orders.Count - 12} 件")
        Dim args = $"{_raceKey.DisplayName}" & Environment.NewLine & Environment.NewLine &
                   String.Join(Environment.NewLine, listing) & Environment.NewLine & Environment.NewLine &
                   $"合計 {total}点  {money:#,0}円" & Environment.NewLine & Environment.NewLine &
                   If(dry, "動作確認モードです。即PAT の「購入する」まで進めて、確定の OK は押しません（購入しません）。よろしいですか？",
                      "即PAT にログインして、この買い目を購入します。よろしいですか？")
        ' Cancel is the default button, so pressing Enter does not buy.
        Dim confirm = MessageBox.Show(Me, args, "即PATで購入する", MessageBoxButtons.OKCancel,
                                      If(dry, MessageBoxIcon.Information, MessageBoxIcon.Warning),
                                      MessageBoxDefaultButton.Button2)
        Dim answered = (confirm = DialogResult.OK)
        ' The confirmation is written to the audit log, when one exists, with its answer and the
        ' orders, whether the answer was OK or Cancel.
        _purchase.Audit?.WriteConfirm("即PATで購入する", args, answered, New JsonObject From {{"orders", PurchaseAuditLog.OrdersJson(orders)}})
        If Not answered Then Return

        ' While _placing is set, presets, AddCombinations, both buttons and closing are all
        ' blocked. It is reset in Finally even if the vote throws, and before the form closes.
        _placing = True
        ' The button is disabled at once; UpdateGuardState in Finally sets it again.
        _placeButton.Enabled = False
        Try
            ' 時間のかかる自動投票を、画面を止めずに走らせる。
            Dim list = Await _purchase.PrepareBatchAsync(orders, _getRace(), System.Threading.CancellationToken.None, Nothing)
            ' Returns early if the form was disposed while the vote ran.
            If IsDisposed Then Return
            ' An empty result means nothing was prepared. The guard is re-run to explain why,
            ' falling back to the service's LastRefusal.
            If list.Count = 0 Then
                Dim g = _purchase.Guard.CheckBatch(orders, _getRace(), Nothing)
                Dim reason = If(g.Reasons.Count > 0, String.Join(Environment.NewLine, g.Reasons), _purchase.LastRefusal)
                MessageBox.Show(Me, $"購入しませんでした。{Environment.NewLine}{reason}", "即PATで購入する", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                ' Confirmed and DryRun entries count as placed, Unknown as uncertain and Failed as
                ' missed.
                Dim placed = list.Where(Function(e) e.Status = LedgerStatus.Confirmed OrElse e.Status = LedgerStatus.DryRun).ToList()
                Dim uncertain = list.Where(Function(e) e.Status = LedgerStatus.Unknown).ToList()
                Dim missed = list.Where(Function(e) e.Status = LedgerStatus.Failed).ToList()
                ' When everything went through, the list is emptied and the form closes. _placing
                ' is reset before Close because the closing handler refuses to close while it is
                ' set.
                If missed.Count = 0 AndAlso uncertain.Count = 0 Then
                    _pendingOrders.Clear()
                    UpdatePendingListUi()
                    _placing = False
                    Close()
                Else
                    Dim report As New List(Of String) From {_raceKey.DisplayName}
                    If placed.Count > 0 Then report.Add($"購入できた買い目: {placed.Sum(Function(e) e.Combinations.Count)}点  {placed.Sum(Function(e) CLng(e.TotalYen)):#,0}円")
                    If uncertain.Count > 0 Then report.Add($"投票結果を確認できなかった買い目: {uncertain.Sum(Function(e) e.Combinations.Count)}点  {uncertain.Sum(Function(e) CLng(e.TotalYen)):#,0}円" & Environment.NewLine & "　買えている可能性があります。即PAT の投票履歴で確かめてください（リストからは外します）。")
                    If missed.Count > 0 Then report.Add($"購入できなかった買い目: {missed.Sum(Function(e) e.Combinations.Count)}点  {missed.Sum(Function(e) CLng(e.TotalYen)):#,0}円" & Environment.NewLine & $"　{missed(0).Message}" & Environment.NewLine & "　（買えなかった買い目は、リストに残しています）")
                    ' The pending list is replaced by retry orders for failed entries only.
                    ' Uncertain entries are not re-added, since the report says they may already
                    ' be bought.
                    _pendingOrders.Clear()
                    For Each entry In missed
                        ' Retry orders are rebuilt from the ledger entries with this race, the
                        ' same unit amount and the source 手動.
                        Dim retry As New BetOrder With {.Race = _raceKey, .BetType = entry.BetType, .UnitYen = entry.UnitYen, .Source = "手動"}
                        retry.Combinations.AddRange(entry.Combinations)
                        _pendingOrders.Add(retry)
                    Next
                    ' The current input was part of the batch, so it is blanked.
                    ClearInputs()
                    UpdatePendingListUi()
                    MessageBox.Show(Me, String.Join(Environment.NewLine & Environment.NewLine, report), "即PATで購入する", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Finally
            ' Runs on every exit path, including an exception from the vote.
            _placing = False
            ' Skipped when the form is already disposed, for example after the successful Close.
            If Not IsDisposed Then UpdateGuardState()
        End Try
    End Function

    Private Function BuildButtons() As Control
        ' Right-to-left flow puts the first button added, the purchase button, at the right edge.
        Dim panel As New FlowLayoutPanel With {.AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
        panel.Dock = DockStyle.Top
        _placeButton.Text = "即PATで購入する"
        Theme.StyleButton(_placeButton, Theme.AccentColor)
        _placeButton.AutoSize = True
        _placeButton.MinimumSize = New Size(210, 36)
        ' The async handler awaits PlaceAsync so the window stays responsive during the vote.
        AddHandler _placeButton.Click, Async Sub(s, e) Await PlaceAsync()
        panel.Controls.Add(_placeButton)

        Dim clearButton As New Button With {.Text = "選択をクリア", .AutoSize = True, .MinimumSize = New Size(120, 36),
                                            .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(clearButton, Nothing)
        AddHandler clearButton.Click, Sub(s, e) ClearInputs()
        panel.Controls.Add(clearButton)

        Dim closeButton As New Button With {.Text = "閉じる", .AutoSize = True, .MinimumSize = New Size(100, 36),
                                            .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(closeButton, Nothing)
        AddHandler closeButton.Click, Sub(s, e) Close()
        panel.Controls.Add(closeButton)
        Return panel
    End Function

    ''' <summary>選択ボタン行の役割。</summary>
    Private Enum RowRole
        ''' <summary>
        ''' A single row: horse picking for one-slot bet types, or the box members for the others.
        ''' </summary>
        Box
        Group
        ''' <summary>
        ''' One radio row per position in ordered wheels, or one checkbox row in unordered wheels.
        ''' </summary>
        Axis
        ''' <summary>
        ''' A single checkbox row whose "全" button excludes the horses picked as axes.
        ''' </summary>
        Opponents
    End Enum

End Class
