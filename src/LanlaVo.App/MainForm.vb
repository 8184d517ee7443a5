' Main window: the constructor loads the settings, builds the shared services around one server
' clock, and gives a single audit log to purchase, auto-buy, the IPAT session and the strategy
' store. Events raised off the UI thread are passed through PostToUi, where they mostly append a
' log line, set a dirty flag or reset a check time. OnUiTick is attached to a 500 ms timer.
' BuildLayout assembles the docked panels from the Build helpers, and each helper adds its
' children in an order that decides which edge each docked control claims.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Results
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Updates
Imports LanlaVo.Core.Voting

''' <summary>いまの作りの主窓。ライブ（馬）・券・オッズ表を一つの窓にまとめたもの。</summary>
Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' ==== サービス ====
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' One clock instance is shared by the client, monitor, results collector, purchase service,
    ''' auto-buy engine, audit log and the race list's NowProvider, so all of them read the same
    ''' notion of now.
    ''' </summary>
    Private ReadOnly _clock As New ServerClock
    Private ReadOnly _client As JraClient
    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _results As ResultsService
    Private ReadOnly _resultsCollector As ResultsCollector
    ''' <summary>
    ''' The form fields that are not ReadOnly are left Nothing by the constructor.
    ''' </summary>
    Private _resultsForm As ResultsForm
    Private _graphForm As OddsGraphForm
    Private ReadOnly _purchaseLedger As PurchaseLedger
    Private ReadOnly _purchase As PurchaseService
    Private _buyForm As BuyTicketForm
    Private ReadOnly _win5Ledger As Win5Ledger
    Private _win5Form As Win5Form
    Private _purchaseHistoryForm As PurchaseHistoryForm
    Private ReadOnly _strategyStore As StrategyStore
    ''' <summary>
    ''' Starts empty and is filled by ReloadStrategies, which runs once at the end of the
    ''' constructor and again whenever the strategy store raises Changed.
    ''' </summary>
    Private _strategies As New List(Of PurchaseStrategy)
    Private ReadOnly _autoLog As AutoBuyLog
    Private ReadOnly _autoEngine As AutoBuyEngine
    Private ReadOnly _audit As PurchaseAuditLog
    Private _strategyForm As StrategyForm
    Private _autoOn As Boolean
    Private ReadOnly _ipat As New IpatSession
    Private ReadOnly _ipatStore As New IpatCredentialStore
    Private _ipatButton As ToolButton
    Private _ipatAutoChecked As Boolean
    Private _pendingResultCheckAt As Date = Date.MinValue

    ' ==== コントロール ====
    Private ReadOnly _datePicker As New DateTimePicker
    Private ReadOnly _nextLabel As New Label
    Private ReadOnly _countdownLabel As New Label
    Private ReadOnly _statusPill As New StatusPill
    Private ReadOnly _venueStrip As New FlowLayoutPanel
    Private ReadOnly _hideFinished As New CheckBox
    Private ReadOnly _autoFollow As New CheckBox
    Private ReadOnly _raceList As New RaceListView
    Private ReadOnly _raceTitle As New Label
    Private ReadOnly _raceMeta As New Label
    Private ReadOnly _horseTable As New HorseTable
    Private ReadOnly _betTabs As New FlowLayoutPanel
    Private ReadOnly _filterBar As New Panel
    Private ReadOnly _filterLabel As New Label
    Private ReadOnly _grid As New OddsGrid
    Private ReadOnly _gridInfo As New Label
    ''' <summary>
    ''' Each menu is created through Theme.CreateMenu, so all three share the theme's styling.
    ''' </summary>
    Private ReadOnly _raceMenu As ContextMenuStrip = Theme.CreateMenu()
    Private ReadOnly _ipatMenu As ContextMenuStrip = Theme.CreateMenu()
    Private ReadOnly _gridMenu As ContextMenuStrip = Theme.CreateMenu()
    Private _liveWindow As LiveWindow
    Private ReadOnly _betsGrid As New DataGridView
    Private ReadOnly _betsTitle As New Label
    Private ReadOnly _betsSummary As New Label
    Private ReadOnly _betsRaceLine As New Label
    Private ReadOnly _betsEmpty As New Label
    Private _betsSignature As String = ""
    Private ReadOnly _autoGrid As New DataGridView
    Private ReadOnly _autoState As New Label
    Private ReadOnly _autoDetail As New Label
    Private ReadOnly _autoToggle As New Button
    Private _autoPanel As Panel
    Private _autoSignature As String = ""
    Private _autoCheckedAt As Date = Date.MinValue
    Private _autoTickAt As Date = Date.MinValue
    Private ReadOnly _live As New LivePanel
    Private ReadOnly _autoLive As New CheckBox
    Private ReadOnly _foldTop As New Button
    Private _liveBar As Panel
    Private _topBand As Control

    ' ==== ログ／状態 ====
    Private ReadOnly _logLines As New List(Of String)
    Private _logWindow As LogWindow
    Private ReadOnly _statusRequests As New ToolStripStatusLabel
    Private ReadOnly _statusClock As New ToolStripStatusLabel
    Private ReadOnly _statusLog As New ToolStripStatusLabel
    Private ReadOnly _statusVersion As New ToolStripStatusLabel
    ''' <summary>
    ''' The constructor only attaches OnUiTick to this timer and does not start it.
    ''' </summary>
    Private ReadOnly _uiTimer As New Timer With {.Interval = 500}
    Private ReadOnly _toolTip As New ToolTip

    ' ==== 状態 ====
    Private _selectedBetType As BetType
    ''' <summary>
    ''' Stays Nothing until a race is chosen; the race list only calls SelectRace for a non-Nothing
    ''' selection.
    ''' </summary>
    Private _selectedRace As RaceKey?
    Private _oddsDirty As Boolean
    Private _listDirty As Boolean
    Private _scheduleDirty As Boolean
    Private _lastListRefresh As Date = Date.MinValue
    Private _venueStripKey As String = ""
    Private _shutdownDone As Boolean
    Private _followToday As Boolean = True
    Private _pendingSelect As RaceKey?
    Private _selectedWasLive As Boolean
    Private _updateResult As UpdateCheckResult
    Private _updateChecking As Boolean
    Private _licenseRechecking As Boolean
    Private _betsCheckedAt As Date = Date.MinValue
    Private _liveCheckedAt As Date = Date.MinValue
    ''' <summary>
    ''' Unlike _liveDismissed, these two sets are not ReadOnly, so the whole set can be replaced
    ''' rather than only edited.
    ''' </summary>
    Private _liveFinished As New HashSet(Of RaceKey)
    Private _liveBought As New HashSet(Of String)
    Private ReadOnly _liveDismissed As New HashSet(Of RaceKey)
    Private ReadOnly _liveResultClock As New ResultDisplayTracker
    Private _liveRace As RaceKey?

    ''' <summary>
    ''' Heading height plus gap gives 14 + 3 = 17 px, the vertical offset at which a tool group's
    ''' button row starts.
    ''' </summary>
    Private Const ToolHeadingHeight As Integer = 14
    Private Const ToolHeadingGap As Integer = 3
    ''' <summary>
    ''' Also used as the splitter's MinSize, so the auto-buy panel cannot be dragged below 110 px.
    ''' </summary>
    Private Const AutoPanelMinHeight As Integer = 110
    ''' <summary>
    ''' Shared, so one font object serves every MainForm and every tool-group heading.
    ''' </summary>
    Private Shared ReadOnly ToolHeadingFont As New Drawing.Font("Yu Gothic UI", 7.5F)
    Private Shared ReadOnly BalanceOkColor As Color = ColorTranslator.FromHtml("#F3DC9A")

    Public Sub New()
        ' Settings load first because every service and control below reads from them.
        _settings = SettingsStore.Load()

        ' The concurrency cap and the minimum gap between requests both come from the monitor
        ' settings; for example, MinRequestIntervalMs = 250 gives a MinInterval of 0.25 s.
        _client = New JraClient(_clock, _settings.Monitor.MaxConcurrentRequests) With
            {.MinInterval = TimeSpan.FromMilliseconds(_settings.Monitor.MinRequestIntervalMs)}
        ' Raw responses go to a Raw folder under the log directory, and DumpSamples decides
        ' whether they are written at all.
        _client.DumpDirectory = IO.Path.Combine(_settings.LogDirectory, "Raw")
        _client.DumpSamples = _settings.Monitor.SaveRawSamples
        _monitor = New OddsMonitor(_client, _clock, _settings.Monitor)
        _results = New ResultsService(_client, IO.Path.Combine(_settings.LogDirectory, "Results"))
        _resultsCollector = New ResultsCollector(_results, _clock)
        ' The purchase ledger, the Win5 ledger and the auto-buy log all use the same Purchase
        ' folder under the effective data directory.
        _purchaseLedger = New PurchaseLedger(IO.Path.Combine(_settings.EffectiveDataDirectory, "Purchase"))
        _win5Ledger = New Win5Ledger(IO.Path.Combine(_settings.EffectiveDataDirectory, "Purchase"))
        ' The IPAT session may log from any thread, so each message is posted back to the UI
        ' before it is appended.
        _ipat.LogSink = Sub(msg) PostToUi(Sub() AppendLog(msg))
        _ipat.DebugDirectory = _settings.LogDirectory
        ' The purchase-limit amount in yen reaches OnBalanceRead only on the UI thread.
        AddHandler _ipat.PurchaseLimitRead, Sub(s, yen) PostToUi(Sub() OnBalanceRead(yen))
        ' The purchase service drives IPAT through an assistant that is given this form, the
        ' session, the credential store and OddsForCart as its odds lookup.
        _purchase = New PurchaseService(_settings.Purchase, _purchaseLedger,
                                        New IpatAssistant(Me, _ipat, _ipatStore, _settings.Purchase,
                                                          AddressOf OddsForCart),
                                        _clock)
        _strategyStore = New StrategyStore(IO.Path.Combine(_settings.EffectiveDataDirectory, "Strategies"))
        _autoLog = New AutoBuyLog(IO.Path.Combine(_settings.EffectiveDataDirectory, "Purchase"))
        _autoEngine = New AutoBuyEngine(_client, _purchase, _autoLog, _clock, _settings.Strategy, _settings.Purchase)
        ' 監査証跡。購入・自動購入・登録を一本の時系列ログにする（操作記録）。
        _audit = New PurchaseAuditLog(IO.Path.Combine(_settings.EffectiveDataDirectory, "Purchase", "Audit"), _clock)
        ' The same audit instance is assigned to all four producers, so their entries form one
        ' timeline.
        _purchase.Audit = _audit
        _autoEngine.Audit = _audit
        _ipat.Audit = _audit
        _strategyStore.Audit = _audit

        ' The saved bet type is restored, and the monitor is given the same type so it starts in
        ' step with the grid.
        _selectedBetType = _settings.Ui.SelectedBetType
        _monitor.FocusBetType = _selectedBetType

        Text = "ZalriVan Horse"
        Theme.StyleForm(Me)
        MinimumSize = New Size(1280, 760)
        ' The default size and centring are set before RestoreWindowBounds, so any saved bounds
        ' override them.
        Size = New Size(1720, 1000)
        StartPosition = FormStartPosition.CenterScreen
        RestoreWindowBounds()

        ' The layout is built before any handler is attached, so posted callbacks always find
        ' their controls in place.
        BuildLayout()
        ' 裏スレッドは UI を触れないので、画面反映は UI スレッドへ回す。
        AddHandler _monitor.ScheduleUpdated, Sub() PostToUi(Sub() _scheduleDirty = True)
        ' Unlike the other handlers, OddsUpdated is not wrapped in PostToUi, so OnOddsUpdated is
        ' reached on the raising thread.
        AddHandler _monitor.OddsUpdated, AddressOf OnOddsUpdated
        AddHandler _monitor.LogMessage, Sub(s, e) PostToUi(Sub() AppendLog(e.Message))
        AddHandler _purchase.LogMessage, Sub(s, e) PostToUi(Sub() AppendLog(e.Message))
        AddHandler _results.LoadFailed, Sub(s, msg) PostToUi(Sub() AppendLog(msg))
        AddHandler _autoEngine.LogMessage, Sub(s, e) PostToUi(Sub() AppendLog(e.Message))
        AddHandler _autoEngine.Recorded, Sub(s, e)
                                             PostToUi(Sub()
                                                          ' Resetting to Date.MinValue, the field's starting
                                                          ' value, makes the auto-buy view look never checked
                                                          ' after each recorded entry.
                                                          _autoCheckedAt = Date.MinValue
                                                      End Sub)
                                         End Sub
        ' 戦略が編集されたら即反映する。
        AddHandler _strategyStore.Changed, Sub(s, e) PostToUi(AddressOf ReloadStrategies)
        ReloadStrategies()

        AddHandler _uiTimer.Tick, AddressOf OnUiTick
    End Sub

    Private Sub BuildLayout()
        ' ぶら下げるラベルだけ、自前のダブルバッファで描く。
        For Each c As Control In {_nextLabel, _countdownLabel, _raceTitle, _raceMeta, _gridInfo, _filterLabel}
            Theme.EnableDoubleBuffer(c)
        Next
        ' DockStyle.Fill は Controls への配置順で決まる。
        ' 下端のステータスバーに Fill のオッズ表が食い込まないよう、
        ' メイン → 左 → ヘッダ → ステータスバーの順に加えて置く。
        Dim main As Control = BuildMain()
        ' All four parts are built before any is added, so the add order below can follow docking
        ' rules rather than build order.
        Dim left As Control = BuildLeft()
        Dim header As Control = BuildHeader()
        Dim statusBar As Control = BuildStatusBar()
        Controls.Add(main)
        Controls.Add(left)
        Controls.Add(header)
        Controls.Add(statusBar)
    End Sub

    ''' <summary>大きい窓の中身：上に出馬表、その下にオッズ表と右の縦列を置く。
    ''' ライブを大きくしているときは出馬表を隠す。</summary>
    Private Function BuildMain() As Control
        ' The body fills the form; the top band is added after the odds band so it docks to the
        ' top first, and the Fill band takes what remains.
        Dim body As New Panel With {.Dock = DockStyle.Fill, .BackColor = Theme.BgColor}
        Dim band As Panel
        Dim side As Control
        band = New Panel With {.Dock = DockStyle.Fill}
        side = BuildSide()
        ' The odds view is added before the side column, so the side column docks first and the
        ' odds view gets the rest.
        band.Controls.Add(BuildOdds())
        band.Controls.Add(side)
        ' Every resize of the band hands both the band and the side column to LayoutBand.
        AddHandler band.Resize, Sub() LayoutBand(band, side)
        _topBand = BuildTop()
        body.Controls.Add(band)
        body.Controls.Add(_topBand)
        ' With LiveWide on, the horse table band starts hidden and the fold button's caption
        ' offers to bring it back.
        _topBand.Visible = Not _settings.Ui.LiveWide
        _foldTop.Text = If(_settings.Ui.LiveWide, "▼ 出馬表を戻す", "▲ ライブを大きく")
        Return body
    End Function

    ''' <summary>ツールボタンを一つ作る。</summary>
    Private Function MakeToolButton(kind As ToolButtonKind, caption As String, onClick As Action) As ToolButton
        Dim button As New ToolButton(kind, caption)
        ' The lambda drops the sender and event arguments so callers can pass a plain Action.
        AddHandler button.Click, Sub() onClick()
        Return button
    End Function

    ''' <summary>意味のある塊（レース／馬券種／オッズ）の見出しと中身を縦に束ねる。</summary>
    Private Shared Function ToolGroup(title As String, items As Control(), leftGap As Integer) As Control
        ' Vertically stacks a small grey heading above a horizontal row; leftGap sets only the
        ' group's left margin, with a fixed 10 px on the right.
        Dim group As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True,
            .Margin = New Padding(leftGap, 0, 10, 0), .BackColor = Theme.PanelColor}

        group.Controls.Add(New Label With {
            .Text = title, .AutoSize = False, .Size = New Size(60, ToolHeadingHeight),
            .Font = ToolHeadingFont, .ForeColor = ColorTranslator.FromHtml("#6F767B"),
            .Margin = New Padding(2, 0, 0, ToolHeadingGap)})

        Dim row As New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoSize = True,
            .Margin = New Padding(0), .BackColor = Theme.PanelColor}
        For i As Integer = 0 To items.Length - 1
            ' Items get a 6 px right margin except the last; three items, for example, get 6, 6
            ' and 0.
            items(i).Margin = New Padding(0, 0, If(i < items.Length - 1, 6, 0), 0)
            row.Controls.Add(items(i))
        Next
        group.Controls.Add(row)
        Return group
    End Function

    ''' <summary>塊と塊の間の薄い仕切り線。</summary>
    Private Shared Function ToolDivider() As Control
        ' The top margin of 17 equals ToolHeadingHeight plus ToolHeadingGap, so the 1 px line
        ' starts level with the button rows rather than the headings.
        Dim divider As New Panel With {.Size = New Size(1, 34), .BackColor = ColorTranslator.FromHtml("#2C3237"),
                                       .Margin = New Padding(0, 17, 10, 0)}
        Return divider
    End Function

    ''' <summary>左の列：開催場の帯、表示の切り替え、レース一覧、自動購入の欄。</summary>
    Private Function BuildLeft() As Control
        ' With 12 + 6 px of horizontal padding, the 440 px column leaves 422 px, enough for the
        ' venue strip's 420 px cap.
        Dim panel As New Panel With {.Dock = DockStyle.Left, .Width = 440,
                                     .Padding = New Padding(12, 12, 6, 12), .BackColor = Theme.BgColor}
        Dim heading As New Label With {.Text = "開催場（クリックで表示・監視の切り替え）", .Dock = DockStyle.Top,
                                       .Height = 22, .ForeColor = Theme.DimColor, .Font = Theme.SmallFont}
        _venueStrip.Dock = DockStyle.Top
        _venueStrip.AutoSize = True
        _venueStrip.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' A height of 0 in MaximumSize leaves the height unbounded, so the strip grows downward as
        ' venues wrap.
        _venueStrip.MaximumSize = New Size(420, 0)
        _venueStrip.Padding = New Padding(0, 0, 0, 6)

        Dim options As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 30, .WrapContents = False}
        _hideFinished.Text = "終了したレースを隠す"
        _hideFinished.AutoSize = True
        _hideFinished.ForeColor = Theme.DimColor
        _hideFinished.Checked = _settings.Ui.HideFinishedRaces
        ' Toggling updates the setting and redraws the list at once.
        AddHandler _hideFinished.CheckedChanged, Sub(s, e)
                                                     _settings.Ui.HideFinishedRaces = _hideFinished.Checked
                                                     RefreshRaceList()
                                                 End Sub
        _autoFollow.Text = "次の締切に自動で切り替え"
        _autoFollow.AutoSize = True
        _autoFollow.ForeColor = Theme.DimColor
        _autoFollow.Checked = _settings.Ui.AutoFollowNextRace
        ' Follow mode is only stored in the settings here.
        AddHandler _autoFollow.CheckedChanged, Sub(s, e) _settings.Ui.AutoFollowNextRace = _autoFollow.Checked
        options.Controls.Add(_hideFinished)
        options.Controls.Add(_autoFollow)

        _raceList.Dock = DockStyle.Fill
        _raceList.NowProvider = Function() _clock.Now
        ' A selection change that leaves no race selected is ignored, so the current race stays
        ' shown.
        AddHandler _raceList.SelectedRaceChanged, Sub(s, e)
                                                      Dim race As RaceInfo = _raceList.SelectedRace
                                                      If race IsNot Nothing Then
                                                          SelectRace(race.Key)
                                                      End If
                                                  End Sub
        AddHandler _raceList.MouseUp, AddressOf OnRaceListMouseUp

        Dim autoPanel = BuildAutoPanel()
        ' MinSize keeps the auto-buy panel at least AutoPanelMinHeight tall, and MinExtra keeps at
        ' least 200 px for the race list.
        Dim splitter As New Splitter With {.Dock = DockStyle.Bottom, .Height = 9, .MinSize = AutoPanelMinHeight,
                                           .MinExtra = 200, .BackColor = Theme.BgColor, .Cursor = Cursors.HSplit}
        AddHandler splitter.Paint, Sub(s, e) PaintAutoSplitter(splitter, e)
        ' The panel height is saved only after a drag ends, while FitAutoPanel runs on every
        ' resize of the column.
        AddHandler splitter.SplitterMoved, Sub(s, e) SaveAutoPanelHeight(autoPanel)
        _toolTip.SetToolTip(splitter, "上下にドラッグすると、「自動購入」の欄の高さを変えられます。")
        AddHandler panel.Resize, Sub(s, e) FitAutoPanel(panel)

        ' Later additions dock further out: the heading is topmost, then the venue strip and the
        ' options. The splitter is added just before the auto-buy panel, so it sits between that
        ' panel and the Fill race list.
        panel.Controls.Add(_raceList)
        panel.Controls.Add(splitter)
        panel.Controls.Add(autoPanel)
        panel.Controls.Add(options)
        panel.Controls.Add(_venueStrip)
        panel.Controls.Add(heading)
        Return panel
    End Function

    ''' <summary>上の帯：レース名と出馬表。</summary>
    Private Function BuildTop() As Control
        ' The height of 294 equals the 12 + 8 vertical padding, plus the 34 px title bar, plus the
        ' 240 px horse table.
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 294,
                                   .Padding = New Padding(6, 12, 12, 8), .BackColor = Theme.BgColor}
        Dim body As New Panel With {.Dock = DockStyle.Fill}
        Dim titleBar As New Panel With {.Dock = DockStyle.Top, .Height = 34}

        _raceTitle.Font = Theme.HeadingFont
        _raceTitle.ForeColor = Theme.TextColor
        _raceTitle.AutoSize = True
        _raceTitle.Location = New Point(0, 4)
        _raceTitle.Text = "レースを選んでください"
        _raceMeta.Font = Theme.UiFont
        _raceMeta.ForeColor = Theme.DimColor
        _raceMeta.AutoSize = True
        ' The 180 px position only holds until the title's size changes; after that the meta label
        ' follows 16 px after the title's right edge.
        _raceMeta.Location = New Point(180, 9)
        titleBar.Controls.Add(_raceTitle)
        titleBar.Controls.Add(_raceMeta)
        AddHandler _raceTitle.SizeChanged, Sub(s, e) _raceMeta.Left = _raceTitle.Right + 16

        _horseTable.Dock = DockStyle.Top
        _horseTable.Height = 240
        _toolTip.SetToolTip(_horseTable, "馬の行をクリックすると、その馬を含む組番だけにオッズ表を絞り込みます（何頭でも。もう一度クリックで外れます）。")
        ' Each change of horse selection refilters the odds grid through RefreshOdds.
        AddHandler _horseTable.SelectionChanged, Sub(s, e) RefreshOdds()

        ' The table is added before the title bar, so the title docks to the very top and the
        ' table sits under it.
        body.Controls.Add(_horseTable)
        body.Controls.Add(titleBar)
        top.Controls.Add(body)
        Return top
    End Function

End Class
