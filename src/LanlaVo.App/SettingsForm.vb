' Builds a settings dialog that edits an AppSettings instance in place, laying out labelled inputs
' in a three-column TableLayoutPanel. Each helper (Number, Choice, Check, PresetRow) adds its
' controls in reading order and registers a closure in _apply that later copies the control's
' value into the settings object; PresetRow also registers a check in _validate. Nothing is
' written back while the user edits. Clicking OK runs every validator first and only then every
' apply closure, so a failed check leaves the settings untouched. The one early write is the
' completed formation preset list assigned in the constructor.
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies

''' <summary>
''' 設定ダイアログ。監視・オッズ表下落上位（動く人気）・即PAT起動時ログイン・購入上限・自動購入・ボタン
''' フォーメーション（名前付き3列）・保存先を1枚にまとめる。OK で確定。
''' 保存先（DataDirectory）の変更は再起動後に反映される。
''' フォーメーション欄は券種ごとの列名で名前付きに置く（行ごとの券種は表示で、変更はしない）。
''' </summary>
Friend NotInheritable Class SettingsForm
    Inherits Form

    ''' <summary>
    ''' Shared with the caller by reference; the apply closures mutate its sub-objects (Monitor,
    ''' Movers, Purchase, Strategy, Ui) directly, so the caller sees changes without any return
    ''' value.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' Write-back closures in registration order, executed only from the OK handler after all
    ''' validators pass.
    ''' </summary>
    Private ReadOnly _apply As New List(Of Action)
    ''' <summary>
    ''' Each entry returns Nothing when its input is acceptable, or a message to show; the OK
    ''' handler stops at the first message.
    ''' </summary>
    Private ReadOnly _validate As New List(Of Func(Of String))
    ''' <summary>
    ''' Cells fill left to right, three per row, so every helper must occupy exactly three columns
    ''' (through column spans) or later rows shift out of alignment.
    ''' </summary>
    Private ReadOnly _layout As New TableLayoutPanel()

    Public Sub New(settings As AppSettings)
        _settings = settings
        Text = "設定"
        Theme.StyleForm(Me)
        Size = New Size(640, 820)
        MinimumSize = New Size(560, 500)
        StartPosition = FormStartPosition.CenterParent

        _layout.Dock = DockStyle.Fill
        _layout.ColumnCount = 3
        _layout.AutoScroll = True
        _layout.Padding = New Padding(16, 8, 24, 16)
        _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300))
        _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim m = _settings.Monitor
        Section("オッズの取得")
        ' Number clamps the stored value into the given range before showing it, so an
        ' out-of-range saved value (e.g. 200 minutes here) appears as 180 and is saved as 180 on
        ' OK.
        Number("締切の何分前から自動で取得するか", m.WatchWindowMinutes, 5, 180, "分", Sub(v) m.WatchWindowMinutes = v)
        Number("取得間隔：締切まで15分超", m.IntervalFarSeconds, 30, 600, "秒", Sub(v) m.IntervalFarSeconds = v)
        Number("取得間隔：締切まで5〜15分", m.IntervalMidSeconds, 15, 600, "秒", Sub(v) m.IntervalMidSeconds = v)
        Number("取得間隔：締切まで2〜5分", m.IntervalNearSeconds, 10, 300, "秒", Sub(v) m.IntervalNearSeconds = v)
        Number("取得間隔：締切まで2分以内", m.IntervalLastSeconds, 10, 120, "秒", Sub(v) m.IntervalLastSeconds = v)
        Number("取得間隔：選択中のレースの、表示している券種", m.FocusIntervalSeconds, 10, 120, "秒", Sub(v) m.FocusIntervalSeconds = v)
        Number("場の進み具合（終わったレース・発走時刻の変更・中止）を読み直す間隔", m.ProgressRefreshSeconds, 20, 600, "秒", Sub(v) m.ProgressRefreshSeconds = v)
        Number("開催場と全レースの発走時刻を読み直す間隔", m.ScheduleRefreshMinutes, 5, 120, "分", Sub(v) m.ScheduleRefreshMinutes = v)
        Number("リクエストの最低間隔（サイトへの負荷対策）", m.MinRequestIntervalMs, 300, 5000, "ミリ秒", Sub(v) m.MinRequestIntervalMs = v)
        Number("同時に取得する最大数（再起動後に反映）", m.MaxConcurrentRequests, 1, 3, "本", Sub(v) m.MaxConcurrentRequests = v)
        Check("調査用に、公式サイトの応答を数件だけ保存する（ログフォルダの Raw）", m.SaveRawSamples, Sub(v) m.SaveRawSamples = v)
        Note("JRA のオッズは、1レース・1券種ごとに1回の通信が要ります（単勝と複勝は同じページなので、あわせて1回）。選んでいるレースは発売している全券種を、選んでいないレースは下でチェックした券種だけを取得します。3連単のページは大きい（18頭立てで約1MB）ので、選んでいないレースでは外しておくのがおすすめです。間隔を短くしすぎたり券種を増やしすぎたりすると、公式サイトに負荷をかけます。")

        ' 選んでいないレースで取得する券種
        Note("選んでいないレースで取得する券種")
        For Each bt In BetTypeInfo.AllBetTypes
            ' Copy of the loop variable so each checkbox's closure keeps its own bet type rather
            ' than sharing one iteration variable.
            Dim current = bt
            Check(BetTypeInfo.DisplayName(current), m.BackgroundBetTypes.Contains(current), Sub(isOn) SetBackgroundType(m, current, isOn), True)
        Next

        Dim mv = _settings.Movers
        Section("オッズ表の下落TOP（レース内で、オッズが大きく下がった順の順位）")
        Number("表示する数", mv.TopCount, 1, 30, "位", Sub(v) mv.TopCount = v)
        ' CInt rounds any fractional stored percentage to a whole number, and the whole number is
        ' what gets written back on OK.
        Number("これより小さい下落は順位をつけない", CInt(mv.TopMinDropPct), 0, 50, "%", Sub(v) mv.TopMinDropPct = v)
        ' The selected index is cast straight to TopMoverBasis, so the option order here must
        ' match the enum's underlying values.
        Choice("順位の基準", {"5分前比（序盤は監視開始比）", "監視開始比", "前回比"}, CInt(mv.TopBasis), Sub(i) mv.TopBasis = CType(i, TopMoverBasis))
        Number("これより高いオッズは順位をつけない", CInt(mv.MaxOdds), 5, 10000, "倍", Sub(v) mv.MaxOdds = v)

        Dim p = _settings.Purchase
        Section("即PAT")
        Dim ui = _settings.Ui
        Check("起動時に即PAT にログインして、購入限度額をメイン画面に出す（裏でログインし、読んだらブラウザを閉じます）", ui.AutoOpenVoteSite, Sub(v) ui.AutoOpenVoteSite = v)
        Note("即PAT の「ログイン情報」を保存しているときだけ動きます（開催のある日だけ）。")

        Section("購入するときの安全装置")
        Note("「即PATで購入する」は、確認のあと、即PAT にログインして実際に投票します。下の上限を超える買い目や、締切が近すぎる買い目は購入しません。")
        ' Increment 100 makes the arrows step in 100-yen units; typed values between steps are
        ' still accepted.
        Number("1回の購入の上限", p.MaxPerRaceYen, 100, 10000000, "円", Sub(v) p.MaxPerRaceYen = v, 100)
        Number("1回の購入の最大点数", p.MaxPointsPerOrder, 1, 4896, "点", Sub(v) p.MaxPointsPerOrder = v)
        Number("締切の何秒前を過ぎたら購入を始めないか", p.DeadlineMarginSeconds, 30, 600, "秒", Sub(v) p.DeadlineMarginSeconds = v)
        Check("動作確認モード（即PAT の「購入する」まで進めて、確定の OK は押さない＝購入しない）", p.DryRun, Sub(v) p.DryRun = v)
        Note("動作確認モードでは、購入記録には「動作確認」として残ります（買った馬券としては数えません）。")

        Dim st = _settings.Strategy
        Section("自動購入（ツールバーの「自動購入」で作った買い方）")
        Note("メイン画面の「自動購入」を「開始」にしているあいだ、ON の買い方を、締切の少し前にオッズを取り直して判定し、条件に合えば即PAT で購入します。上の「購入するときの安全装置」（1回の購入の上限・最大点数・締切前の秒数・動作確認モード）は、自動購入にもそのまま効きます。")
        Number("締切の何秒前に判定して買うか", st.DecideSecondsBeforeDeadline, 120, 1800, "秒", Sub(v) st.DecideSecondsBeforeDeadline = v, 10)
        Number("自動購入の1日の上限", st.MaxAutoYenPerDay, 100, 10000000, "円", Sub(v) st.MaxAutoYenPerDay = v, 100)
        Note("1日の上限を超える買い目は、買わずに見送ります。判定は、1レース・1つの買い方につき1回だけです（買ったあとにオッズが変わっても、買い足しません）。")

        ' ボタンフォーメーションを名前付きの列で編集
        Section("フォーメーションのボタン（「馬券を買う」の 3連単・3連複 の 無難・中荒れ・大荒れ）")
        Note("1着・2着・3着（3連複は1頭目・2頭目・3頭目）に入れる馬を、単勝の人気の範囲で書きます（「1-3」は1〜3番人気。「1,3,5-7」のようにも書けます）。ボタンを押すと、そのレースの人気に当てはめて、フォーメーションの欄に入れます（購入はしません）。頭数が少ないレースでは、いない人気は外します。")
        Note("既定（点数は18頭立てのとき）: 3連単は勝つ馬の人気で分けます。無難 1-2／1-3／1-5（12点）・中荒れ 3-5／1-5／1-7（60点）・大荒れ 6-10／1-5／1-5（100点）。3連複は人気薄（6番人気より下）が何頭入るかで分けます。無難 1-2／1-5／1-5（9点・上位5頭で決まる）・中荒れ 1-3／1-5／6-10（45点・人気薄1頭）・大荒れ 1-3／6-10／6-12（60点・人気薄2頭）。")
        ' 券種 × 無難/中荒れ/大荒れ を、券種ごとの名前付き列で並べる
        _settings.Ui.FormationPresets = PopularityFormation.Complete(_settings.Ui.FormationPresets)
        ' Keeps each preset paired with its three text boxes so the reset button can find the
        ' boxes for a given bet type and name.
        Dim presetRows = New List(Of (Preset As FormationPreset, Boxes As TextBox()))
        For Each preset In _settings.Ui.FormationPresets
            presetRows.Add((preset, PresetRow(preset)))
        Next
        ' 既定に戻す（設定 → 「OK」で保存。即時には保存されない）
        Dim resetButton = New Button() With {.Text = "既定に戻す", .AutoSize = True, .Margin = New Padding(0, 4, 0, 0)}
        StyleButton(resetButton)
        ' Reset only rewrites text box contents; the presets themselves change only when OK runs
        ' the apply closures, and rows whose bet type and name match no default keep their text.
        AddHandler resetButton.Click, Sub()
                                          For Each def In PopularityFormation.DefaultPresets()
                                              For Each row In presetRows
                                                  If row.Preset.BetType = def.BetType AndAlso row.Preset.Name = def.Name Then
                                                      row.Boxes(0).Text = def.First
                                                      row.Boxes(1).Text = def.Second
                                                      row.Boxes(2).Text = def.Third
                                                  End If
                                              Next
                                          Next
                                      End Sub
        ' The button takes a full row (span 3), keeping the following Section aligned to column 0.
        _layout.Controls.Add(resetButton)
        _layout.SetColumnSpan(resetButton, 3)

        Section("保存先")
        Dim dataDirBox = New TextBox With {.Text = _settings.DataDirectory, .Width = 300}
        StyleTextBox(dataDirBox)
        Dim browseButton = New Button() With {.Text = "参照…", .AutoSize = True}
        StyleButton(browseButton)
        AddHandler browseButton.Click, Sub()
                                           ' The browser opens at the effective directory rather
                                           ' than the raw setting, which may be empty.
                                           Using dialog = New FolderBrowserDialog With {.SelectedPath = _settings.EffectiveDataDirectory}
                                               If dialog.ShowDialog(Me) = DialogResult.OK Then dataDirBox.Text = dialog.SelectedPath
                                           End Using
                                       End Sub
        Note("レース結果・購入記録の保存先（空欄なら %LOCALAPPDATA%\LanlaVo）。変更は再起動後に反映されます。")
        Dim dataDirRow = New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        dataDirRow.Controls.Add(dataDirBox)
        dataDirRow.Controls.Add(browseButton)
        _layout.Controls.Add(dataDirRow)
        _layout.SetColumnSpan(dataDirRow, 3)
        ' Trimmed text is stored as-is; the note above explains that an empty value means the
        ' default location.
        _apply.Add(Sub() _settings.DataDirectory = dataDirBox.Text.Trim())

        Dim buttonBar = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 52, .Padding = New Padding(12, 10, 12, 10), .BackColor = PanelColor}
        Dim okButton = New Button() With {.Text = "OK", .Size = New Size(100, 30), .DialogResult = DialogResult.OK}
        Dim cancelBtn = New Button() With {.Text = "キャンセル", .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}
        StyleButton(okButton, Theme.AccentColor)
        StyleButton(cancelBtn)
        ' Validation runs before any write so a bad formation entry cannot leave the settings
        ' half-applied.
        AddHandler okButton.Click, Sub(s, e)
                                       For Each validateCheck In _validate
                                           Dim err = validateCheck()
                                           If err IsNot Nothing Then
                                               MessageBox.Show(Me, err, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                               ' Resetting DialogResult to None cancels the close
                                               ' that the OK button's own DialogResult would
                                               ' otherwise trigger, keeping the user's edits on
                                               ' screen.
                                               DialogResult = DialogResult.None
                                               Return
                                           End If
                                       Next
                                       For Each apply In _apply
                                           apply()
                                       Next
                                   End Sub
        buttonBar.Controls.Add(okButton)
        buttonBar.Controls.Add(cancelBtn)
        ' Pressing Enter clicks okButton, so it goes through the same validate-then-apply path.
        AcceptButton = okButton
        CancelButton = cancelBtn

        ' The Fill panel is added before the Bottom bar so the bar claims its strip first and the
        ' scrolling area stops above it instead of running underneath.
        Controls.Add(_layout)
        Controls.Add(buttonBar)

        ' Scrollbar styling waits for Shown, when the form and its layout panel are on screen.
        AddHandler Shown, Sub()
                              UseDarkScrollbars(_layout)
                          End Sub
    End Sub

    ''' <summary>「選んでいないレースで取得する券種」のON/OFFを反映する。</summary>
    Private Shared Sub SetBackgroundType(m As MonitorSettings, bt As BetType, isOn As Boolean)
        ' Removing first and re-adding only when checked means a type that was already present is
        ' not added a second time, and an unchecked type is dropped.
        m.BackgroundBetTypes.Remove(bt)
        If isOn Then m.BackgroundBetTypes.Add(bt)
    End Sub

    ''' <summary>ボタンフォーメーションの1プリセット行（「<券種名>  <プリセット名>」＋3列の入力ボックス）を並べ、そのボックスを返す。</summary>
    Private Function PresetRow(preset As FormationPreset) As TextBox()
        ' The heading label takes column 0 alone; the input row below spans the other two columns,
        ' together filling one three-cell table row.
        Dim headLabel = New Label With {.Text = $"{BetTypeInfo.DisplayName(preset.BetType)}  {preset.Name}", .AutoSize = True, .ForeColor = Theme.TextColor, .Font = UiFontBold, .Margin = New Padding(0, 8, 0, 0)}
        _layout.Controls.Add(headLabel)
        Dim row = New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 2, 0, 2)}
        Dim boxes As New List(Of TextBox)()
        ' 名前付きの列（券種ごとの列名）と、末尾の「番人気」（人気の範囲で書く）
        Dim columnLabels = PopularityFormation.ColumnLabels(preset.BetType)
        ' Pairs each caption with the preset's current text so the three boxes are built in First,
        ' Second, Third order; boxes(0..2) rely on that order.
        Dim columns = {(columnLabels(0), preset.First), (columnLabels(1), preset.Second), (columnLabels(2), preset.Third)}
        For Each column In columns
            row.Controls.Add(New Label With {.Text = column.Item1, .AutoSize = True, .ForeColor = DimColor, .Margin = New Padding(0, 6, 4, 0)})
            Dim box = New TextBox With {.Text = column.Item2, .Width = 76, .Margin = New Padding(0, 2, 14, 0)}
            StyleTextBox(box)
            row.Controls.Add(box)
            boxes.Add(box)
        Next
        row.Controls.Add(New Label With {.Text = "番人気", .AutoSize = True, .ForeColor = DimColor, .Margin = New Padding(0, 6, 0, 0)})
        _layout.Controls.Add(row)
        _layout.SetColumnSpan(row, 2)
        ' 書き戻し（参照型なので、同じ FormationPreset に反映される）
        Dim read = Function() New FormationPreset() With {
            .BetType = preset.BetType, .Name = preset.Name,
            .First = boxes(0).Text.Trim(), .Second = boxes(1).Text.Trim(), .Third = boxes(2).Text.Trim()}
        ' Validators are registered in preset order, so the first invalid row in display order is
        ' the one reported.
        _validate.Add(Function() PopularityFormation.Validate(read()))
        ' Copies only the three range fields into the original preset object, which lives in
        ' Ui.FormationPresets, so the change lands in the settings by reference; BetType and Name
        ' are left unchanged.
        _apply.Add(Sub()
                       Dim updated As FormationPreset = read()
                       preset.First = updated.First
                       preset.Second = updated.Second
                       preset.Third = updated.Third
                   End Sub)
        ' Returned so the constructor can pair the boxes with the preset for the reset button.
        Return boxes.ToArray()
    End Function

    Private Sub Section(title As String)
        Dim heading = New Label With {.Text = title, .AutoSize = True, .Font = UiFontBold, .ForeColor = Theme.AccentColor, .Margin = New Padding(0, 16, 0, 6)}
        _layout.Controls.Add(heading)
        _layout.SetColumnSpan(heading, 3)
    End Sub

    Private Sub Note(noteText As String)
        Dim noteLabel = New Label With {.Text = noteText, .AutoSize = True, .MaximumSize = New Size(560, 0), .ForeColor = DimColor, .Font = Theme.SmallFont, .Margin = New Padding(0, 4, 0, 4)}
        _layout.Controls.Add(noteLabel)
        _layout.SetColumnSpan(noteLabel, 3)
    End Sub

    Private Sub Number(caption As String, value As Integer, min As Integer, max As Integer, unit As String, apply As Action(Of Integer), Optional increment As Integer = 1)
        _layout.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .ForeColor = Theme.TextColor, .Margin = New Padding(0, 6, 0, 0)})
        ' The clamp is needed because NumericUpDown rejects a Value outside Minimum..Maximum;
        ' ThousandsSeparator shows large yen amounts with separators.
        Dim box = New NumericUpDown() With {.Minimum = min, .Maximum = max, .Value = Math.Max(min, Math.Min(max, value)), .Increment = increment, .Width = 100, .ThousandsSeparator = True}
        box.TextAlign = HorizontalAlignment.Right
        box.BackColor = PanelColor
        box.ForeColor = Theme.TextColor
        box.BorderStyle = BorderStyle.FixedSingle
        _layout.Controls.Add(box)
        _layout.Controls.Add(New Label With {.Text = unit, .AutoSize = True, .ForeColor = DimColor, .Margin = New Padding(0, 6, 0, 0)})
        ' The NumericUpDown value is a Decimal; CInt converts it back to the Integer the settings
        ' property expects.
        _apply.Add(Sub() apply(CInt(box.Value)))
    End Sub

    Private Sub Choice(caption As String, options() As String, selectedIndex As Integer, apply As Action(Of Integer))
        _layout.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .ForeColor = Theme.TextColor, .Margin = New Padding(0, 6, 0, 0)})
        Dim combo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220, .BackColor = PanelColor, .ForeColor = Theme.TextColor, .FlatStyle = FlatStyle.Flat}
        combo.Items.AddRange(options)
        ' The index is clamped into the options list, so with three options a stored 5 is shown as
        ' index 2 and saved as 2 on OK.
        combo.SelectedIndex = Math.Max(0, Math.Min(options.Length - 1, selectedIndex))
        _layout.Controls.Add(combo)
        ' Label plus a two-column combo fills the three cells of one row.
        _layout.SetColumnSpan(combo, 2)
        _apply.Add(Sub() apply(combo.SelectedIndex))
    End Sub

    Private Sub Check(caption As String, value As Boolean, apply As Action(Of Boolean), Optional enabled As Boolean = True)
        ' The optional enabled flag lets a caller show a checkbox as read-only; its apply closure
        ' still runs and writes back the unchanged value.
        Dim box = New CheckBox() With {.Text = caption, .Checked = value, .AutoSize = True, .ForeColor = Theme.TextColor, .Margin = New Padding(0, 4, 0, 0), .Enabled = enabled}
        _layout.Controls.Add(box)
        _layout.SetColumnSpan(box, 3)
        _apply.Add(Sub() apply(box.Checked))
    End Sub

End Class
