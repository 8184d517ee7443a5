' Connects the main window to its helper windows and keeps the running activity log. Each helper
' window (graph, results, purchase history, log, ticket purchase) lives in a field and is reused
' while not disposed, otherwise created again. Windows that jump to a race call back through
' SelectRaceFromOutside, which either selects the race at once or stores it in _pendingSelect and
' changes the date picker. Every log line passes through AppendLog, which feeds the status bar, an
' in-memory list, any open log window and a daily file.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Results
Imports LanlaVo.Core.Settings

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Builds a JSON description of a Win5 order, one object per leg. Horse numbers are formatted
    ''' with the invariant culture, and raceName joins venue name, race number and "R", so a leg at
    ''' race 11 ends in "11R".
    ''' </summary>
    Private Shared Function Win5OrderJson(order As Win5Order) As JsonObject
        Dim legs As New JsonArray
        For Each leg In order.Legs
            legs.Add(New JsonObject From {
                {"race", leg.Race.ToString},
                {"raceName", $"{leg.Race.VenueName}{leg.Race.RaceNo}R"},
                {"horses", PurchaseAuditLog.Strings(leg.Horses.Select(Function(h) h.ToString(Globalization.CultureInfo.InvariantCulture)))}})
        Next
        Return New JsonObject From {
            {"orderId", order.OrderId},
            {"legs", legs},
            {"counts", order.CountsText()},
            {"points", order.Points()},
            {"unitYen", order.UnitYen},
            {"totalYen", order.TotalYen()}}
    End Function

    ''' <summary>
    ''' Reads only the newest odds snapshot for the race and bet type; returns Nothing when no
    ''' snapshot exists yet or the combination is not in it.
    ''' </summary>
    Private Function OddsForCart(race As RaceKey, bt As BetType, combination As String) As OddsValue?
        Dim snap = _monitor.History.Latest(race, bt)
        If snap Is Nothing Then Return Nothing
        Dim v As OddsValue = Nothing
        If snap.Values.TryGetValue(combination, v) Then Return v
        Return Nothing
    End Function

    Private Sub CheckPendingResults(now As DateTime)
        ' Runs at most once a minute; the stamp is updated before any work, so a check that finds
        ' nothing still waits the full minute.
        If now - _pendingResultCheckAt < TimeSpan.FromMinutes(1) Then Return
        _pendingResultCheckAt = now
        Dim day = _datePicker.Value.Date

        ' A result with no payouts counts as unpublished; races are compared by their key text
        ' because ledger entries hold the race as a string.
        Dim published = _results.GetResults(day).Where(Function(r) r.Payouts.Count > 0).Select(Function(r) r.Race.ToString).ToHashSet
        ' Confirmed purchases whose race has no payouts yet, each race listed once.
        Dim pending As List(Of String) = _purchaseLedger.Entries(day) _
                              .Where(Function(e) e.Status = LedgerStatus.Confirmed AndAlso Not published.Contains(e.Race)) _
                              .Select(Function(e) e.Race).Distinct.ToList()
        For Each raceText In pending
            Dim info = _monitor.GetRaces().FirstOrDefault(Function(r) r.Key.ToString = raceText)
            ' Races whose start time is unknown cannot be placed in the window below and are
            ' skipped.
            If info Is Nothing OrElse Not info.TimeKnown Then Continue For
            ' Window runs from 8 minutes after the start to just under 2 hours after it: a race
            ' starting at 15:40 triggers from 15:48 until before 17:40. Returning after the first
            ' match means at most one pair of refresh requests per check.
            If info.StartTime.AddMinutes(8) <= now AndAlso info.StartTime.AddHours(2) > now Then
                _monitor.RequestScheduleRefresh()
                _resultsCollector.RequestRefresh()
                Return
            End If
        Next
    End Sub

    Private Sub ShowGraph()
        If _selectedRace Is Nothing Then AppendLog(_clock.Now, "推移グラフ: 先にレースを選んでください。") : Return
        If _graphForm Is Nothing OrElse _graphForm.IsDisposed Then
            _graphForm = New OddsGraphForm(_monitor)
            _graphForm.Show(Me)
        End If
        Dim selected = _grid.SelectedCombinations()
        ' A selection of zero or one combination passes Nothing, so only a multi-row selection
        ' narrows the graph.
        _graphForm.SetTarget(_selectedRace.Value, _selectedBetType, If(selected.Count > 1, selected, Nothing))
        _graphForm.Activate()
    End Sub

    Private Sub ShowResults()
        If _resultsForm Is Nothing OrElse _resultsForm.IsDisposed Then
            ' A new window starts on the picker's date; an existing one is moved to that date with
            ' ShowDay.
            _resultsForm = New ResultsForm(_results, _resultsCollector, _monitor, _settings, _clock, _datePicker.Value.Date, AddressOf SelectRaceFromOutside)
            _resultsForm.Show(Me)
        Else
            _resultsForm.ShowDay(_datePicker.Value.Date)
        End If
        _resultsForm.Activate()
    End Sub

    Private Sub ShowPurchaseHistory()
        If _purchaseHistoryForm Is Nothing OrElse _purchaseHistoryForm.IsDisposed Then
            ' Besides the shared data, the window gets callbacks to jump to a race and to resolve
            ' bracket numbers, plus the audit directory.
            _purchaseHistoryForm = New PurchaseHistoryForm(
                _purchaseLedger, _results, _clock, _datePicker.Value.Date,
                AddressOf SelectRaceFromOutside, AddressOf BracketResolver, _audit.Directory)
            _purchaseHistoryForm.Show(Me)
        Else
            _purchaseHistoryForm.ShowDay(_datePicker.Value.Date)
        End If
        _purchaseHistoryForm.Activate()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the race is unknown or MaxNumber is 0; otherwise the function captures
    ''' the race object fetched now and maps a horse number through BracketOf.
    ''' </summary>
    Private Function BracketResolver(key As RaceKey) As Func(Of Integer, Integer)
        Dim race = _monitor.GetRace(key)
        If race Is Nothing OrElse race.MaxNumber = 0 Then Return Nothing
        Return Function(n) race.BracketOf(n)
    End Function

    Private Sub SelectRaceFromOutside(key As RaceKey)
        ' A race on another day is stored and the picker's date is changed.
        If key.RaceDate <> _datePicker.Value.Date Then
            _pendingSelect = key
            _datePicker.Value = key.RaceDate
        Else
            ' The monitor does not know this race yet, so the key is stored instead of selected.
            If _monitor.GetRace(key) Is Nothing Then _pendingSelect = key : Return
            SelectRace(key)
            RefreshRaceList()
            _raceList.SelectRace(key)
            Activate()
        End If
    End Sub

    Private Sub OpenOfficialSite()
        OpenUrl(JraUrls.TopPage, "公式サイト（JRA）")
    End Sub

    ''' <summary>
    ''' Only Win32Exception is caught; the failure line carries "[注意]", which turns the status bar
    ''' amber in AppendLog.
    ''' </summary>
    Private Sub OpenUrl(url As String, what As String)
        Try
            ShellOpen(url)
            AppendLog(_clock.Now, $"{what}を開きました: {url}")
        Catch ex As ComponentModel.Win32Exception
            AppendLog(_clock.Now, $"[注意] {what}を開けませんでした: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' The race menu is rebuilt on each right-click; the key is captured so the item acts on the
    ''' race under the pointer.
    ''' </summary>
    Private Sub OnRaceListMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        Dim race = _raceList.RaceAt(e.Location)
        If race Is Nothing Then Return
        Dim key = race.Key
        _raceMenu.Items.Clear()
        Theme.AddMenuItem(_raceMenu, $"{key.DisplayName} の馬券を買う", Sub() OpenBuyTicketFor(key), "", True)
        _raceMenu.Items.Add(New ToolStripSeparator)
        Theme.AddMenuItem(_raceMenu, "公式サイト（JRA）を開く", AddressOf OpenOfficialSite, "", True)
        _raceMenu.Show(_raceList, e.Location)
    End Sub

    Private Sub OnGridMenuOpening(sender As Object, e As CancelEventArgs)
        _gridMenu.Items.Clear()
        Dim selected = _grid.SelectedCombinations()
        ' With no race or no selected rows the menu does not open at all.
        If _selectedRace Is Nothing OrElse selected.Count = 0 Then e.Cancel = True : Return
        ' Race and bet type are captured when the menu opens, so the buy item keeps that target
        ' even if the selection changes before it is clicked.
        Dim race = _selectedRace.Value, bt = _selectedBetType
        ' One combination is shown as is; several show their count, e.g. 3 rows give "3点".
        Dim comboText = If(selected.Count = 1, selected(0), $"{selected.Count}点")
        Theme.AddMenuItem(_gridMenu, $"{BetTypeInfo.DisplayName(bt)} {comboText} を馬券の画面に入れる", Sub() AddToBuyTicket(race, bt, selected), "", True)
        Theme.AddMenuItem(_gridMenu, "推移グラフを見る", AddressOf ShowGraph, "ダブルクリック", True)
        _gridMenu.Items.Add(New ToolStripSeparator)
        Theme.AddMenuItem(_gridMenu, "Ctrl・Shift を押しながらクリックすると、何行でも選べます", Nothing, "", False)
    End Sub

    Private Sub AddToBuyTicket(race As RaceKey, bt As BetType, combos As IReadOnlyList(Of String))
        Dim form = OpenBuyTicketFor(race)
        If form Is Nothing Then Return
        ' Logs whatever text AddCombinations returns for the added rows.
        AppendLog(_clock.Now, $"{race.DisplayName} {form.AddCombinations(bt, combos)}")
    End Sub

    Private Sub ShowBuyTicket()
        If _selectedRace Is Nothing Then
            MessageBox.Show(Me, "先に左の一覧からレースを選んでください。", "馬券を買う",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        OpenBuyTicketFor(_selectedRace.Value)
    End Sub

    ''' <summary>
    ''' Keeps at most one purchase window: returns Nothing for a race the monitor does not know,
    ''' reuses a window already on the same race, and otherwise closes the old one first.
    ''' </summary>
    Private Function OpenBuyTicketFor(key As RaceKey) As BuyTicketForm
        If _monitor.GetRace(key) Is Nothing Then Return Nothing
        If _buyForm IsNot Nothing AndAlso Not _buyForm.IsDisposed AndAlso
           _buyForm.TargetRace = key Then
            If _buyForm.WindowState = FormWindowState.Minimized Then _buyForm.WindowState = FormWindowState.Normal
            _buyForm.Activate()
            Return _buyForm
        End If
        If _buyForm IsNot Nothing AndAlso Not _buyForm.IsDisposed Then
            _buyForm.Close()
            ' If the close was refused, the old window stays in front and no new one is made.
            If Not _buyForm.IsDisposed Then _buyForm.Activate() : Return Nothing
        End If
        ' Keeps the main window's selection on the race being bought.
        If _selectedRace Is Nothing OrElse _selectedRace.Value <> key Then SelectRaceFromOutside(key)
        ' Race info, sold bet types and formation presets are passed as functions, so the window
        ' reads current values each time instead of a copy.
        _buyForm = New BuyTicketForm(_purchase, _purchaseLedger, _monitor.History, _clock, key, _
            Function() _monitor.GetRace(key), _
            _selectedBetType, _
            Function() _monitor.GetSoldBetTypes(key), _
            Function() _settings.Ui.FormationPresets)
        _buyForm.Show(Me)
        _buyForm.Activate()
        Return _buyForm
    End Function

    Private Sub ShowHelp()
        Using form As New HelpForm
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ShowSettings()
        ' Old log directory and purchase-related settings are captured before the dialog so
        ' changes can be detected afterwards.
        Dim oldLogDir = _settings.LogDirectory
        Dim oldAudit = SettingsAuditJson()
        Using form As New SettingsForm(_settings)
            ' Cancelling returns before anything is applied or saved.
            If form.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using

        ' After OK the values are read back from _settings and pushed to the HTTP client before
        ' saving.
        _client.MinInterval = TimeSpan.FromMilliseconds(_settings.Monitor.MinRequestIntervalMs)
        _client.DumpSamples = _settings.Monitor.SaveRawSamples
        SettingsStore.Save(_settings, Nothing)

        Dim newAudit = SettingsAuditJson()
        ' Compared as serialized JSON text; an audit entry is written only when purchase-related
        ' settings differ, with both versions.
        If oldAudit.ToJsonString <> newAudit.ToJsonString Then
            _audit.Write("settings.changed",
                $"購入にかかわる設定を変えました。{If(_settings.Purchase.DryRun, "（動作確認モード）", "（実際に購入するモード）")}",
                New JsonObject From {{"before", oldAudit}, {"after", newAudit}})
        End If

        AppendLog(_clock.Now,
            "設定を保存しました。" &
            If(_settings.Purchase.DryRun, "（動作確認モード: 即PAT の確定の OK を押しません）", ""))
        If oldLogDir <> _settings.LogDirectory Then _
            AppendLog(_clock.Now, "保存先の変更はアプリの再起動後に反映されます。")

        _venueStripKey = ""
        RefreshVenueStrip()
        RefreshRaceList()
    End Sub

    Private Sub OpenLogFolder()
        Dim dir = AppPaths.EnsureDir(_settings.LogDirectory)
        ' The shell opens the folder itself: Explorer on Windows, the desktop's file manager elsewhere.
        ShellOpen(dir)
    End Sub

    ''' <summary>
    ''' Assigns only when the value differs.
    ''' </summary>
    Private Shared Sub SetText(c As Control, text As String)
        If c.Text <> text Then c.Text = text
    End Sub

    Private Shared Sub SetFore(c As Control, color As Drawing.Color)
        If c.ForeColor <> color Then c.ForeColor = color
    End Sub

    Private Sub AppendLog(message As String)
        AppendLog(_clock.Now, message)
    End Sub

    Private Sub AppendLog(time As DateTime, message As String)
        ' Each line is prefixed with the given time as HH:mm:ss.
        Dim line = $"{time:HH:mm:ss} {message}"
        _logLines.Add(line)
        ' When the list passes 3000 lines the oldest are dropped down to 2000: at 3001 lines, 1001
        ' are removed.
        If _logLines.Count > 3000 Then _logLines.RemoveRange(0, _logLines.Count - 2000)
        ' The status bar shows one line, so line breaks become spaces.
        _statusLog.Text = line.Replace(vbCr, " ").Replace(vbLf, " ")
        _statusLog.ForeColor = If(message.Contains("[注意]"), Theme.AmberColor, Theme.DimColor)
        If _logWindow IsNot Nothing AndAlso Not _logWindow.IsDisposed Then _logWindow.Append(line)
        Try
            ' The file name uses the system clock's date while the line uses the given time;
            ' written as UTF-8 with BOM.
            File.AppendAllText(
                Path.Combine(AppPaths.EnsureDir(_settings.LogDirectory), $"App_{DateTime.Now:yyyyMMdd}.log"),
                line & Environment.NewLine, CsvUtil.Utf8Bom)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
        End Try
    End Sub

    Private Sub ShowLogWindow()
        If _logWindow IsNot Nothing AndAlso Not _logWindow.IsDisposed Then
            If _logWindow.WindowState = FormWindowState.Minimized Then _logWindow.WindowState = FormWindowState.Normal
            _logWindow.Activate()
            Return
        End If
        ' The new window starts with a copy of the lines so far; later lines reach it through
        ' AppendLog.
        _logWindow = New LogWindow(_logLines.ToList, AddressOf OpenLogFolder)
        _logWindow.Show(Me)
    End Sub

    ''' <summary>
    ''' Row model for a placed bet; Key combines order id, status and result text, so a row counts
    ''' as changed when any of the three changes.
    ''' </summary>
    Private NotInheritable Class BetRow
        Public Entry As LedgerEntry
        Public Race As RaceKey
        Public Start As DateTime?
        Public ResultText As String = ""
        Public ResultColor As Drawing.Color
        Public PayoutYen As Long
        Public Decided As Boolean

        ''' <summary>行の変化を見分けるキー（注文・状態・結果の表示）。</summary>
        Public ReadOnly Property Key As String
            Get
                Return $"{Entry.OrderId}:{Entry.Status}:{ResultText}"
            End Get
        End Property

        ''' <summary>実際に買った（支出に数える）行か。テストや動作確認は含まない。</summary>
        Public ReadOnly Property Bought As Boolean
            Get
                Return Entry.CountsAsSpent
            End Get
        End Property
    End Class

    Private Async Function RunStartupChecksAsync() As Task
        Await CheckForUpdateAsync(False)
    End Function

    ''' <summary>
    ''' Nothing happens when the day is unchanged and the monitor is running. Otherwise both
    ''' background workers are awaited to stop before selection, race list, venue strip, header and
    ''' odds are cleared, and only then restarted for the new day.
    ''' </summary>
    Private Async Function RestartMonitorAsync(ByVal day As Date) As Task
        If day <> _monitor.RaceDate OrElse Not _monitor.IsRunning Then
            Await _monitor.StopAsync()
            Await _resultsCollector.StopAsync()

            _selectedRace = Nothing : _betsCheckedAt = Date.MinValue : _liveRace = Nothing
            _monitor.FocusRace = Nothing
            _raceList.SetRaces({})
            _venueStripKey = ""
            _venueStrip.Controls.Clear()
            ShowRaceHeader(Nothing)
            RefreshOdds()
            _monitor.Start(day)
            _resultsCollector.Start(day)
        End If
    End Function

End Class
