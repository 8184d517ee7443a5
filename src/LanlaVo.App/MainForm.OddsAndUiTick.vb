' Builds the odds area (bet-type tabs, filter bar, odds grid, info line) and the right-hand column
' (live-video bar, live view, today's bets grid), and runs the form's periodic refresh.
' Odds-updated events only set dirty flags, handed to the UI thread through PostToUi. Each timer
' tick in OnUiTick turns those flags into refreshes, follows the date change, resolves a pending
' race selection, then calls a fixed sequence of update, auto-buy and status methods with one
' shared timestamp. OnShown writes the start audit record and starts the monitor and results
' collector before the timer. Window bounds round-trip through settings as an "X,Y,W,H" string.
Imports System.ComponentModel
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Results
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Updates

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' ---------------------------------------------------------------------------
    '  Fields
    ' ---------------------------------------------------------------------------

    ' ライブを大きくする操作（_foldTop）を押すと畳まれる、出馬表の上半分。

    ' 起動時チェックで見つかった更新（あれば画面下にお知らせを出す）。

    Private Function BuildOdds() As Control
        ' Controls added later dock first, so the add order at the end places _betTabs at the very
        ' top, _filterBar under it, _gridInfo at the bottom, and lets _grid fill what remains.
        Dim host As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 0, 6, 12),
            .BackColor = Theme.BgColor
        }
        _betTabs.Dock = DockStyle.Top
        _betTabs.Height = 36
        _betTabs.WrapContents = False
        Dim clearButton As Button
        ' One button-styled RadioButton per bet type, all in _betTabs, so checking one unchecks
        ' the rest; Tag carries the bet type read back in the handler.
        For Each betType As BetType In BetTypeInfo.AllBetTypes
            Dim tab As New RadioButton With {
                .Text = BetTypeInfo.DisplayName(betType),
                .Tag = betType,
                .Appearance = Appearance.Button,
                .FlatStyle = FlatStyle.Flat,
                .Size = New Size(72, 30),
                .TextAlign = ContentAlignment.MiddleCenter,
                .Margin = New Padding(0, 0, 5, 0),
                .Font = Theme.UiFontBold,
                .Checked = (betType = _selectedBetType),
                .Cursor = Cursors.Hand
            }
            tab.FlatAppearance.BorderColor = Theme.BorderColor
            tab.FlatAppearance.CheckedBackColor = Theme.RaisedColor
            tab.FlatAppearance.MouseOverBackColor = Theme.RaisedColor
            ' Checked is set in the initializer before the handler is attached, so no
            ' CheckedChanged fires for it and the starting colors must be applied here.
            UpdateTabColors(tab)
            ' CheckedChanged fires on both the newly checked and the unchecked tab; both repaint,
            ' but only the checked one updates the selection, the monitor's focus, the saved
            ' setting and the odds.
            AddHandler tab.CheckedChanged,
                Sub(s, e)
                    UpdateTabColors(tab)
                    If tab.Checked Then
                        _selectedBetType = CType(tab.Tag, BetType)
                        _monitor.FocusBetType = _selectedBetType
                        _settings.Ui.SelectedBetType = _selectedBetType
                        RefreshOdds()
                    End If
                End Sub
            _betTabs.Controls.Add(tab)
        Next

        _filterBar.Dock = DockStyle.Top
        _filterBar.Height = 28
        ' The filter bar starts hidden and has no visibility change in this code.
        _filterBar.Visible = False
        clearButton = New Button With {
            .Text = "絞り込みを解除",
            .Size = New Size(110, 24),
            .Dock = DockStyle.Right
        }
        Theme.StyleButton(clearButton, Nothing)
        clearButton.Font = Theme.SmallFont
        AddHandler clearButton.Click, Sub(s, e) _horseTable.ClearSelection(True)
        _filterLabel.Dock = DockStyle.Fill
        _filterLabel.ForeColor = Theme.AccentColor
        _filterLabel.Font = Theme.UiFontBold
        _filterLabel.TextAlign = ContentAlignment.MiddleLeft
        _filterBar.Controls.Add(_filterLabel)
        _filterBar.Controls.Add(clearButton)

        _gridInfo.Dock = DockStyle.Bottom
        _gridInfo.Height = 24
        _gridInfo.ForeColor = Theme.DimColor
        _gridInfo.Font = Theme.SmallFont
        _gridInfo.TextAlign = ContentAlignment.MiddleLeft

        _grid.Dock = DockStyle.Fill
        ' Double-clicking a cell opens the graph; right-click uses _gridMenu, whose items are
        ' prepared in OnGridMenuOpening.
        AddHandler _grid.CellDoubleClick, Sub(s, e) ShowGraph()
        _grid.ContextMenuStrip = _gridMenu
        AddHandler _gridMenu.Opening, AddressOf OnGridMenuOpening

        host.Controls.Add(_grid)
        host.Controls.Add(_gridInfo)
        host.Controls.Add(_filterBar)
        host.Controls.Add(_betTabs)
        Return host
    End Function

    ''' <summary>
    ''' Checked tabs get the raised background with accent text and border; unchecked ones get the
    ''' panel background, dim text and the normal border.
    ''' </summary>
    Private Shared Sub UpdateTabColors(rb As RadioButton)
        rb.BackColor = If(rb.Checked, Theme.RaisedColor, Theme.PanelColor)
        rb.ForeColor = If(rb.Checked, Theme.AccentColor, Theme.DimColor)
        rb.FlatAppearance.BorderColor = If(rb.Checked, Theme.AccentColor, Theme.BorderColor)
    End Sub

    ''' <summary>オッズ表と右の列の幅を配る。右の列は帯の半分まで、360〜660px。</summary>
    Private Sub LayoutBand(band As Panel, side As Control)
        ' Band 1000px gives 500; band 600px gives 300, raised to 360; band 1600px gives 800,
        ' capped at 660. Width is written only when it differs, so an unchanged value triggers no
        ' relayout.
        Dim w = Math.Max(360, Math.Min(660, band.ClientSize.Width \ 2))
        If side.Width <> w Then side.Width = w
    End Sub

    Private Function BuildSide() As Control
        ' Starts at the 660px maximum until LayoutBand sizes it against the band.
        Dim side As New Panel With {
            .Dock = DockStyle.Right,
            .Width = 660,
            .Padding = New Padding(6, 0, 12, 12),
            .BackColor = Theme.BgColor
        }

        _autoLive.Text = "ライブ映像（グリーンチャンネル）を表示"
        _autoLive.AutoSize = True
        _autoLive.Location = New Point(0, 4)
        _autoLive.ForeColor = Theme.DimColor
        _autoLive.Font = Theme.SmallFont
        ' Loaded from settings before the handler is attached, so startup does not write the
        ' setting back or call ApplyAutoLive.
        _autoLive.Checked = _settings.Ui.AutoLive
        AddHandler _autoLive.CheckedChanged,
            Sub(s, e)
                _settings.Ui.AutoLive = _autoLive.Checked
                ApplyAutoLive()
            End Sub

        _foldTop.Size = New Size(138, 22)
        _foldTop.Dock = DockStyle.Right
        Theme.StyleButton(_foldTop, Nothing)
        _foldTop.Font = Theme.SmallFont
        _toolTip.SetToolTip(_foldTop, "上の出馬表を畳んで、ライブ映像を大きくします（もう一度押すと戻ります）")
        AddHandler _foldTop.Click,
            Sub(s, e)
                ' Each click flips LiveWide, and ApplyFold updates the top band, button text and
                ' live layout to match.
                _settings.Ui.LiveWide = Not _settings.Ui.LiveWide
                ApplyFold()
            End Sub

        Dim bar As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 26
        }
        bar.Controls.Add(_autoLive)
        bar.Controls.Add(_foldTop)
        _liveBar = bar

        _live.Dock = DockStyle.Top
        ' Starts visible only if automatic live display is enabled in settings.
        _live.Visible = _settings.Ui.AutoLive
        AddHandler _live.LogMessage, Sub(s, msg) AppendLog(_clock.Now, msg)
        AddHandler _live.PopOutRequested, Sub(s, e) OpenLiveWindow()
        AddHandler _live.BetsHeightChanged, Sub(s, e) LayoutLive()
        ' LayoutLive is re-run when the column resizes or the live view reports a new bets height.
        AddHandler side.Resize, Sub(s, e) LayoutLive()

        ' Reverse docking order: bar (added last) takes the top, _live sits below it, and the bets
        ' panel fills the rest.
        side.Controls.Add(BuildBets())
        side.Controls.Add(_live)
        side.Controls.Add(bar)
        Return side
    End Function

    Private Function BuildBets() As Control
        Dim host As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0, 8, 0, 0),
            .BackColor = Theme.BgColor
        }
        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 26
        }

        _betsTitle.Text = "今日の買い目"
        _betsTitle.AutoSize = True
        _betsTitle.Dock = DockStyle.Left
        _betsTitle.Font = Theme.UiFontBold
        _betsTitle.ForeColor = Theme.AccentColor
        _betsTitle.Padding = New Padding(0, 4, 12, 0)

        _betsSummary.Dock = DockStyle.Fill
        _betsSummary.Font = Theme.UiFont
        _betsSummary.ForeColor = Theme.DimColor
        _betsSummary.TextAlign = ContentAlignment.MiddleLeft
        _betsSummary.AutoEllipsis = True

        Dim historyButton As New Button With {
            .Text = "購入記録",
            .Size = New Size(84, 24),
            .Dock = DockStyle.Right
        }
        Theme.StyleButton(historyButton, Nothing)
        historyButton.Font = Theme.SmallFont
        _toolTip.SetToolTip(historyButton, "購入記録の画面（失敗した買い目・過去の日も見られます）")
        AddHandler historyButton.Click, Sub(s, e) ShowPurchaseHistory()

        header.Controls.Add(_betsSummary)
        header.Controls.Add(_betsTitle)
        header.Controls.Add(historyButton)

        _betsRaceLine.Dock = DockStyle.Top
        _betsRaceLine.Height = 24
        _betsRaceLine.Font = Theme.UiFont
        _betsRaceLine.ForeColor = Theme.TextColor
        _betsRaceLine.TextAlign = ContentAlignment.MiddleLeft
        _betsRaceLine.AutoEllipsis = True

        Theme.StyleGrid(_betsGrid)
        _betsGrid.Dock = DockStyle.Fill
        _betsGrid.MultiSelect = False
        _betsGrid.ShowCellToolTips = True
        _betsGrid.RowTemplate.Height = 26

        Dim gridHost As Panel
        ' Column names are used below to look up "combos" and "amount"; widths are starting values
        ' and every column is unsortable.
        Dim columns As (Name As String, Header As String, Width As Integer, RightAlign As Boolean)() = {
            ("race", "レース", 78, False),
            ("type", "券種", 54, False),
            ("combos", "買い目", 160, False),
            ("amount", "金額", 78, True),
            ("result", "結果", 150, False)
        }
        For Each col In columns
            Dim column As New DataGridViewTextBoxColumn With {
                .Name = col.Name,
                .HeaderText = col.Header,
                .Width = col.Width,
                .SortMode = DataGridViewColumnSortMode.NotSortable
            }
            If col.RightAlign Then
                column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            _betsGrid.Columns.Add(column)
        Next
        ' The combos column takes whatever width the fixed columns leave, never under 100px.
        _betsGrid.Columns("combos").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        _betsGrid.Columns("combos").MinimumWidth = 100
        _betsGrid.Columns("amount").DefaultCellStyle.Font = Theme.MonoFont
        AddHandler _betsGrid.CellDoubleClick,
            Sub(s, e)
                ' RowIndex -1 is the header row; only rows whose Tag is a RaceKey open a race, any
                ' other tag is ignored.
                If e.RowIndex >= 0 Then
                    Dim tag As Object = _betsGrid.Rows(e.RowIndex).Tag
                    If TypeOf tag Is RaceKey Then
                        SelectRaceFromOutside(DirectCast(tag, RaceKey))
                    End If
                End If
            End Sub
        _toolTip.SetToolTip(_betsGrid, "行をダブルクリックすると、そのレースを開きます。")

        _betsEmpty.Dock = DockStyle.Fill
        _betsEmpty.TextAlign = ContentAlignment.MiddleCenter
        _betsEmpty.ForeColor = Theme.FaintColor
        _betsEmpty.Font = Theme.UiFont
        _betsEmpty.BackColor = Theme.PanelColor
        _betsEmpty.Text = "まだ買い目はありません。" & Environment.NewLine & "「馬券を買う」から購入すると、ここに出ます（結果が出たら、当たり外れも出ます）。"

        ' The grid and the empty-state label both fill gridHost and overlap in the same area.
        gridHost = New Panel With {.Dock = DockStyle.Fill}
        gridHost.Controls.Add(_betsGrid)
        gridHost.Controls.Add(_betsEmpty)

        ' Reverse docking again: header on top, race line under it, gridHost filling the rest.
        host.Controls.Add(gridHost)
        host.Controls.Add(_betsRaceLine)
        host.Controls.Add(header)
        Return host
    End Function

    ''' <summary>
    ''' _topBand is checked for Nothing, so this can run before the band is assigned; the button
    ''' text always shows the action the next click will take.
    ''' </summary>
    Private Sub ApplyFold()
        Dim wide As Boolean = _settings.Ui.LiveWide
        If _topBand IsNot Nothing Then
            _topBand.Visible = Not wide
        End If
        _foldTop.Text = If(wide, "▼ 出馬表を戻す", "▲ ライブを大きく")
        LayoutLive()
    End Sub

    ''' <summary>
    ''' Dark scrollbars are applied here, once handles exist. The monitor and results collector
    ''' start for the picked date before the UI timer, so the first tick sees running services.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        For Each ctl As Control In New Control() {_raceList, _grid, _betsGrid, _autoGrid}
            Theme.UseDarkScrollbars(ctl)
        Next
        AppendLog(_clock.Now, String.Format("ZalriVan Horse を起動しました。ログの保存先: {0}", _settings.LogDirectory))
        WriteAppStartAudit()
        _monitor.Start(_datePicker.Value.Date)
        _resultsCollector.Start(_datePicker.Value.Date)
        _uiTimer.Start()
        ApplyAutoLive()
        RunStartupChecksAsync()
    End Sub

    Private Sub WriteAppStartAudit()
        Dim data As JsonObject = SettingsAuditJson()
        data("version") = AppVersion.ToDisplay(AppUpdate.CurrentVersion)
        data("build") = "Release"
        data("os") = Environment.OSVersion.VersionString
        ' Only the first 12 characters of the hardware id are recorded; Math.Min keeps Substring
        ' in range, so an 8-character id is written whole.
        data("pcId") = LicenseManager.HardwareId.Substring(0, Math.Min(12, LicenseManager.HardwareId.Length))
        data("license") = LicenseManager.StatusText(_clock.Now)
        data("strategies") = AutoBuyPlanner.AuditStrategyList(_strategies)
        ' Write returns False when the record cannot be written; the log warning says purchasing
        ' is impossible until the audit folder is writable.
        If Not _audit.Write("app.start", String.Format("アプリを起動しました（{0}）。", AppVersion.ToDisplay(AppUpdate.CurrentVersion)), data) Then
            AppendLog(_clock.Now, String.Format("[注意] 購入の証跡（{0}）を書けません。このままでは馬券を購入できません。保存先のフォルダーに書き込めるか確かめてください。", _audit.Directory))
        End If
    End Sub

    ''' <summary>
    ''' Shared base payload: purchase settings, strategy settings and the effective data directory;
    ''' WriteAppStartAudit adds version, OS, license and strategy fields on top.
    ''' </summary>
    Private Function SettingsAuditJson() As JsonObject
        Return New JsonObject() From {
            {"purchase", PurchaseAuditLog.SettingsJson(_settings.Purchase)},
            {"strategy", AutoBuyPlanner.AuditSettings(_settings.Strategy)},
            {"dataDirectory", _settings.EffectiveDataDirectory}
        }
    End Function

    Private Sub SaveWindowSettings()
        ' When maximized or minimized, RestoreBounds gives the normal-state rectangle, so the
        ' saved size is the restorable one, e.g. "100,50,1280,800".
        _settings.Ui.Maximized = (WindowState = FormWindowState.Maximized)
        Dim r As Rectangle = If(WindowState = FormWindowState.Normal, Bounds, RestoreBounds)
        _settings.Ui.WindowBounds = String.Format("{0},{1},{2},{3}", r.X, r.Y, r.Width, r.Height)
        Try
            ' Only IO and access-denied errors are swallowed; the window settings are then just
            ' not persisted, and any other exception propagates.
            SettingsStore.Save(_settings, Nothing)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    Private Sub RestoreWindowBounds()
        ' Needs exactly four integers; "10,20,abc,40" fails TryParse and the saved bounds are
        ' ignored. The rectangle is used only if it overlaps some screen's working area, keeping
        ' the window off invisible positions.
        Dim parts As String() = _settings.Ui.WindowBounds.Split(","c)
        If parts.Length = 4 Then
            Dim values(3) As Integer
            If Enumerable.Range(0, 4).All(Function(i) Integer.TryParse(parts(i), values(i))) Then
                Dim rect As New Rectangle(values(0), values(1), values(2), values(3))
                If Screen.AllScreens.Any(Function(sc) sc.WorkingArea.IntersectsWith(rect)) Then
                    StartPosition = FormStartPosition.Manual
                    Bounds = rect
                End If
            End If
        End If
        ' Runs in every case, so the form always opens maximized and the parsed rectangle only
        ' becomes the bounds it restores to.
        WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Queues the action on the UI thread without waiting. It is dropped if the form is disposed or
    ''' has no handle yet, and an InvalidOperationException from BeginInvoke is ignored.
    ''' </summary>
    Private Sub PostToUi(action As Action)
        If Not IsDisposed AndAlso IsHandleCreated Then
            Try
                BeginInvoke(action)
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only marks the list and odds as stale; the next tick does the refresh, so a burst of updates
    ''' costs one refresh.
    ''' </summary>
    Private Sub OnOddsUpdated(sender As Object, e As OddsUpdatedEventArgs)
        PostToUi(Sub()
                     _listDirty = True
                     _oddsDirty = True
                 End Sub)
    End Sub

    Private Sub OnUiTick(sender As Object, e As EventArgs)
        Dim current As Date = _clock.Now
        ' A schedule change wins and rebuilds the venue strip and race list. A stale list is
        ' rebuilt only after more than 2 seconds since _lastListRefresh: last at 10:00:00, a tick
        ' at 10:00:01.5 just repaints, one at 10:00:02.1 rebuilds.
        If _scheduleDirty Then
            _scheduleDirty = False
            RefreshVenueStrip()
            RefreshRaceList()
        ElseIf _listDirty AndAlso current - _lastListRefresh > TimeSpan.FromSeconds(2) Then
            RefreshRaceList()
        Else
            _raceList.Invalidate()
        End If
        ' The flag is cleared first, so at most one odds refresh runs per tick however many
        ' updates arrived.
        If _oddsDirty Then
            _oddsDirty = False
            RefreshOdds()
        End If
        ' The date switch waits until 06:00; at 05:59 on the new day the picker keeps the old
        ' date, from 06:00 it jumps to today.
        If _followToday AndAlso current.Hour >= 6 Then
            If current.Date > _datePicker.Value.Date Then
                AppendLog(current, "日付が変わったので、今日の開催に切り替えます。")
                _datePicker.Value = current.Date
            End If
        End If
        ' A requested race is held until the monitor knows it, and cleared before selecting so it
        ' runs only once.
        If _pendingSelect.HasValue AndAlso _monitor.GetRace(_pendingSelect.Value) IsNot Nothing Then
            Dim key As RaceKey = _pendingSelect.Value
            _pendingSelect = Nothing
            SelectRaceFromOutside(key)
        End If
        ' Every per-tick step below receives the same timestamp taken at the top of the tick.
        AutoFollow(current)
        UpdateLive(current)
        UpdateBets(current)
        UpdateAutoPanel(current)
        RunAutoBuy(current)
        AutoCheckIpatBalance()
        CheckPendingResults(current)
        UpdateHeader(current)
        UpdateRaceMeta(current)
        _statusRequests.Text = String.Format("通信 {0:#,0} 回（エラー {1}）", _client.RequestCount, _client.ErrorCount)
        ' The format forces a sign: an offset of 0.34 seconds shows "+0.3", -1.24 shows "-1.2",
        ' and zero shows "0.0".
        _statusClock.Text = If(_clock.IsSynced, String.Format("PC時計のずれ {0:+0.0;-0.0;0.0} 秒（補正済み）", _clock.Offset.TotalSeconds), "時刻補正: 未取得")
        UpdateVersionStatus(current)
        ' No new recheck starts while _licenseRechecking is set.
        If Not _licenseRechecking AndAlso LicenseManager.PassedExpiry(current) Then
            RecheckLicenseAsync()
        End If
    End Sub

    ''' <summary>
    ''' A newer update appends a notice in the accent color; otherwise a near license expiry turns
    ''' the text amber; otherwise it stays dim. Properties are assigned only on change to avoid
    ''' repainting every tick.
    ''' </summary>
    Private Sub UpdateVersionStatus(now As Date)
        Dim text As String = AppUpdate.VersionText(now)
        Dim color As Color = Theme.DimColor
        If _updateResult IsNot Nothing AndAlso _updateResult.IsNewer Then
            text &= String.Format("　★新しいバージョン {0} があります（クリックで更新）", AppVersion.ToDisplay(_updateResult.LatestVersion))
            color = Theme.AccentColor
        ElseIf LicenseManager.IsNearExpiry(now) Then
            color = Theme.AmberColor
        End If
        If _statusVersion.Text <> text Then
            _statusVersion.Text = text
        End If
        If _statusVersion.ForeColor <> color Then
            _statusVersion.ForeColor = color
        End If
    End Sub

    ''' <summary>
    ''' Refuses while a purchase is in progress. If the installer reports success it flags a restart
    ''' and closes the form; otherwise it only logs that updating can be done later.
    ''' </summary>
    Private Sub OfferUpdate()
        If _purchase.IsBusy Then
            MessageBox.Show(Me, "馬券の購入の処理中です。終わってから、画面下のバージョン表示をクリックして更新してください。", "ZalriVan Horse", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If AppUpdate.OfferAndInstall(Me, _updateResult) Then
            AppendLog(_clock.Now, "更新を適用しました。再起動します。")
            Program.RestartAfterUpdate = True
            Close()
            Return
        End If
        AppendLog(_clock.Now, "更新はあとからでもできます（画面下のバージョン表示をクリック）。")
    End Sub

    ''' <summary>
    ''' The license dialog is modal to this form and disposed when it closes.
    ''' </summary>
    Private Sub ShowLicense()
        Using dlg As New LicenseForm(_settings, False)
            dlg.ShowDialog(Me)
        End Using
    End Sub
End Class
