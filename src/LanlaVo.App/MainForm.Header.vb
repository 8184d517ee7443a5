' Builds the top strip of the main window. On the left are a title, a date picker with a today
' button, and next-race and countdown labels; on the right is a toolbar of grouped buttons.
' Changing the date restarts monitoring for that day and records whether the view should keep
' following the current date. The picker, the two labels, the status pill and the account button
' are form fields, so other parts of the form can update them after this panel is built.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Voting
Imports System.ComponentModel

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Returns a 70-pixel panel docked to the top. Every child except the toolbar sits at a fixed
    ''' absolute point, so widening an earlier control means shifting the X coordinates of the
    ''' controls after it. The toolbar docks right and sizes itself to its buttons.
    ''' </summary>
    Private Function BuildHeader() As Control
        Dim root As New Panel With {
                .Dock = DockStyle.Top,
                .Height = 70,
                .BackColor = Theme.PanelColor,
                .Padding = New Padding(16, 0, 12, 0)
            }

        Dim title As New Label With {
                .Text = "ZALRIVAN HORSE",
                .Font = Theme.TitleFont,
                .ForeColor = Theme.AccentColor,
                .AutoSize = True,
                .Location = New Point(16, 8)
            }

        Dim subtitle As New Label With {
                .Text = "中央競馬 リアルタイムオッズ",
                .Font = Theme.SmallFont,
                .ForeColor = Theme.DimColor,
                .AutoSize = True,
                .Location = New Point(19, 38)
            }

        _datePicker.Format = DateTimePickerFormat.Custom
        _datePicker.CustomFormat = "yyyy/MM/dd (ddd)"
        _datePicker.Font = Theme.UiFont
        _datePicker.Width = 150
        _datePicker.Location = New Point(220, 20)
        ' The start value is set before the ValueChanged handler is attached, so this assignment
        ' does not trigger a monitor restart.
        _datePicker.Value = _clock.Now.Date
        AddHandler _datePicker.ValueChanged, Async Sub(s, e)
                                                 ' Both sides are compared as dates only, so the time
                                                 ' of day is ignored. Choosing tomorrow sets
                                                 ' _followToday to False, and choosing the clock's
                                                 ' current day sets it back to True.
                                                 _followToday = _datePicker.Value.Date = _clock.Now.Date
                                                 Await RestartMonitorAsync(_datePicker.Value.Date)
                                             End Sub

        Dim todayButton As New Button With {
                .Text = "今日",
                .Size = New Size(56, 28),
                .Location = New Point(378, 18)
            }
        Theme.StyleButton(todayButton, Nothing)
        ' This goes through ValueChanged, so the today button reuses the same restart path. If the
        ' picker already holds that exact value, ValueChanged does not fire and monitoring is not
        ' restarted.
        AddHandler todayButton.Click, Sub() _datePicker.Value = _clock.Now.Date

        _nextLabel.AutoSize = True
        _nextLabel.Font = Theme.UiFont
        _nextLabel.ForeColor = Theme.DimColor
        _nextLabel.Location = New Point(470, 12)

        _countdownLabel.AutoSize = True
        _countdownLabel.Font = Theme.CountdownFont
        _countdownLabel.ForeColor = Theme.TextColor
        _countdownLabel.Location = New Point(466, 30)

        Dim toolbar As New FlowLayoutPanel With {
                .Dock = DockStyle.Right,
                .FlowDirection = FlowDirection.LeftToRight,
                .WrapContents = False,
                .AutoSize = True,
                .Padding = New Padding(0, 8, 0, 8),
                .BackColor = Theme.PanelColor
            }

        _toolTip.SetToolTip(_statusPill, "左: 監視の状態。右: 即PAT の購入限度額（起動時と購入のあとに読みます。クリックで、即PAT にログインして読み直します）。")
        ' The balance side starts as a placeholder, with one text when stored login data exists
        ' and another when it does not. Clicking it calls RefreshBalance.
        _statusPill.SetInfo("購入可能額", If(_ipatStore.Exists(), "未取得", "未ログイン"), Theme.DimColor)
        AddHandler _statusPill.InfoClicked, Sub() RefreshBalance()

        ' This button is kept in a field and is only placed in the management group further down.
        _ipatButton = MakeToolButton(ToolButtonKind.Quiet, "即PAT ▾", AddressOf ShowIpatMenu)

        toolbar.Controls.Add(ToolGroup("状態", {_statusPill}, 0))

        Dim winFiveButton = MakeToolButton(ToolButtonKind.View, "WIN5", AddressOf ShowWin5)
        _toolTip.SetToolTip(winFiveButton, "WIN5（指定された5レースの1着を全部当てる馬券）を、馬番のボタンで選んで即PAT で購入します。")
        Dim stratButton = MakeToolButton(ToolButtonKind.View, "自動購入", AddressOf ShowStrategies)
        _toolTip.SetToolTip(stratButton, "自動購入の買い方を作る・ON / OFF を切り替える画面を開きます（買い方を文章で伝えると、AI がアプリ用の買い方にします）。")
        toolbar.Controls.Add(ToolGroup("購入", {MakeToolButton(ToolButtonKind.Primary, "馬券を買う", AddressOf ShowBuyTicket), winFiveButton, stratButton}, 0))
        toolbar.Controls.Add(ToolDivider())
        toolbar.Controls.Add(ToolGroup("見る", {
            MakeToolButton(ToolButtonKind.View, "ライブ中継", AddressOf OpenLiveWindow),
            MakeToolButton(ToolButtonKind.View, "推移グラフ", AddressOf ShowGraph),
            MakeToolButton(ToolButtonKind.View, "レース結果", AddressOf ShowResults),
            MakeToolButton(ToolButtonKind.View, "購入記録", AddressOf ShowPurchaseHistory)}, 0))
        toolbar.Controls.Add(ToolGroup("管理", {
            _ipatButton,
            MakeToolButton(ToolButtonKind.Quiet, "ログ", AddressOf ShowLogWindow),
            MakeToolButton(ToolButtonKind.Quiet, "設定", AddressOf ShowSettings),
            MakeToolButton(ToolButtonKind.Quiet, "ライセンス", AddressOf ShowLicense),
            MakeToolButton(ToolButtonKind.Quiet, "ヘルプ", AddressOf ShowHelp)}, ToolHeadingHeight))

        ' The toolbar is docked and the other controls use absolute points, so the order in this
        ' array does not change where the positioned controls appear.
        root.Controls.AddRange({title, subtitle, _datePicker, todayButton, _nextLabel, _countdownLabel, toolbar})
        Return root
    End Function
End Class
