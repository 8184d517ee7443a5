Imports System.ComponentModel
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports LanlaVo.App
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Settings
Imports LanlaVo.Stubs

''' <summary>
''' The jobs of the main window, each followed against the JRA stand-in through the window's own
''' parts (JraClient → OddsMonitor → race list, card, odds grid; ResultsService → results window,
''' today's bets). Expected values come from the stand-in's data for the same day.
''' </summary>
<Collection(WinForms.Collection)>
Public Class MainFormJobsTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this runs before every test body
    ''' in the class.
    ''' </summary>
    Public Sub New()
        ' Before any test body is compiled: the program reads its JRA address once per process.
        TestHosts.EnsureStarted()
    End Sub

    ''' <summary>
    ''' Looks up the site's own record of a race by date, place code and race number; the tests
    ''' compare what the window shows against it.
    ''' </summary>
    Private Shared Function SiteRace(key As RaceKey) As JraRace
        Return JraSite.FindRace(key.RaceDate, key.PlaceCode, key.RaceNo)
    End Function

    ''' <summary>
    ''' Builds the window's RaceKey from a site race in the order day, place code, race number, so
    ''' it can be compared with Selected or with result rows.
    ''' </summary>
    Private Shared Function KeyOf(r As JraRace) As RaceKey
        Return New RaceKey(r.Day, r.PlaceCode, r.RaceNo)
    End Function

    ''' <summary>
    ''' Reaches through the window's _raceList into that control's own _races field, so it returns
    ''' the list as the control currently holds it, after hiding and venue filtering.
    ''' </summary>
    Private Shared Function Races(w As MainWindow) As IReadOnlyList(Of RaceInfo)
        Return w.Field(Of IReadOnlyList(Of RaceInfo))("_races", w.Field(Of RaceListView)("_raceList"))
    End Function

    ''' <summary>
    ''' Both checks are needed: the monitor's flag alone could pass before any race is listed. A day
    ''' with no races would never count as loaded, so a wait on it would time out.
    ''' </summary>
    Private Shared Function Loaded(w As MainWindow) As Boolean
        Return w.Field(Of OddsMonitor)("_monitor").IsInitialLoadComplete AndAlso Races(w).Count > 0
    End Function

    ''' <summary>
    ''' Nothing while no race is selected; the drop-ranking test waits on HasValue before choosing
    ''' its own race.
    ''' </summary>
    Private Shared Function Selected(w As MainWindow) As RaceKey?
        Return w.Field(Of RaceKey?)("_selectedRace")
    End Function

    ''' <summary>
    ''' Rows the grid holds after any horse filter, so their count drops when a horse row is
    ''' clicked.
    ''' </summary>
    Private Shared Function GridRows(w As MainWindow) As List(Of OddsRow)
        Return w.Field(Of List(Of OddsRow))("_rows", w.Field(Of OddsGrid)("_grid"))
    End Function

    ''' <summary>Final win odds of a finished race as the site froze them, by horse number.</summary>
    Private Shared Function FinalWin(r As JraRace) As Double()
        ' Reads the site's win odds at the race's deadline; callers index the result by horse
        ' number, as in win(order(0)).
        Return JraSite.WinOdds(r, r.Deadline)
    End Function

    ''' <summary>
    ''' Payout in yen for a 100-yen stake: odds times 10 rounded to a whole number, then times 10.
    ''' For example, 3.4 gives 34 and then 340. Math.Round rounds an exact .5 to the even neighbour.
    ''' </summary>
    Private Shared Function PayoutYen(odds As Double) As Integer
        Return CInt(Math.Round(odds * 10)) * 10
    End Function

    <Fact>
    Public Sub DatePickerAndVenueTilesFillTheRaceListAndFinishedRacesHideAndShow()
        ' The whole body runs inside the delegate passed to RunSta, so the window is created, used
        ' and disposed there.
        RunSta(
            Sub()
                ' Using disposes the window at the end, even when an assertion fails part-way.
                Using w As New MainWindow()
                    Dim picker = w.Field(Of DateTimePicker)("_datePicker")
                    Dim strip = w.Field(Of FlowLayoutPanel)("_venueStrip")
                    Dim hide = w.Field(Of CheckBox)("_hideFinished")
                    ' The day comes from the picker's starting value, so the site's races are read
                    ' for the same day the window loads.
                    Dim today = picker.Value.Date
                    Dim site = JraSite.RacesOf(today)
                    ' t0 and the later t1 bracket the moment the window worked out each race's
                    ' status.
                    Dim t0 = JraSite.JstNow()
                    ' Waits for both the race list and the venue tiles, one tile per venue the
                    ' site holds that day.
                    MainWindow.WaitFor(Function() Loaded(w) AndAlso strip.Controls.Count = JraSite.VenuesOf(today).Count, "today's venues and races")
                    ' Tiles must carry the venue names in the same order as the site lists its
                    ' venues.
                    Assert.Equal(JraSite.VenuesOf(today).Select(Function(c) JraSite.VenueNames(c)), strip.Controls.Cast(Of Control)().Select(Function(c) c.Text))

                    ' Finished races are hidden by default; unticking shows the whole day.
                    Assert.True(hide.Checked)
                    ' Every race still listed while finished races are hidden must have a deadline
                    ' later than 5 s before t0.
                    Assert.All(Races(w), Sub(r) Assert.True(r.Deadline > t0.AddSeconds(-5), $"{r.Key} is over"))
                    hide.Checked = False
                    ' The list is complete only when it holds as many races as the site has that
                    ' day.
                    MainWindow.WaitFor(Function() Races(w).Count = site.Count, "every race of the day")
                    Dim t1 = JraSite.JstNow()
                    For Each r In Races(w)
                        Dim s = SiteRace(r.Key)
                        Assert.Equal(s.StartTime, r.StartTime)
                        Assert.Equal(s.Deadline, r.Deadline)
                        Assert.Equal(s.Name, r.RaceName)
                        Assert.Equal(s.Grade, r.Grade)
                        Assert.Equal($"{s.Surface}{s.Distance}m", r.Course)
                        Assert.Equal(s.Horses.Count, r.HorseCount)
                        ' The status may have been fixed at any instant between t0 and t1, so the
                        ' site's state at either moment is accepted. BeforeSale and OnSale map
                        ' across by name; any other site state maps to Closed.
                        Dim expected = {s.State(t0), s.State(t1)}.Select(
                            Function(st) If(st = JraSaleState.BeforeSale, RaceSaleStatus.BeforeSale,
                                         If(st = JraSaleState.OnSale, RaceSaleStatus.OnSale, RaceSaleStatus.Closed)))
                        Assert.Contains(r.Status, expected)
                    Next
                    ' Earliest deadline still ahead at t1; Nothing after the day's last deadline,
                    ' and then the header checks are skipped.
                    Dim nextRace = site.Where(Function(r) r.Deadline > t1).OrderBy(Function(r) r.Deadline).FirstOrDefault()
                    If nextRace IsNot Nothing Then
                        MainWindow.WaitFor(Function() w.Text("_nextLabel").Contains($"{nextRace.VenueName} {nextRace.RaceNo}R"), "the next deadline")
                        ' The countdown reads minutes and seconds, with an optional extra seconds
                        ' part, such as "12:05" or "1:02:05".
                        Assert.Matches("^\d+:\d\d(:\d\d)?$", w.Text("_countdownLabel"))
                    End If

                    ' A venue tile takes its venue out of the list and puts it back.
                    Dim tile = strip.Controls.OfType(Of CheckBox)().First()
                    ' The tile's Tag holds the venue's place code, which is matched against
                    ' RaceKey.PlaceCode.
                    Dim place = CInt(tile.Tag)
                    tile.Checked = False
                    Assert.DoesNotContain(Races(w), Function(r) r.Key.PlaceCode = place)
                    ' Dropping one venue removes exactly 12 races; the past-day check also expects
                    ' 12 races per venue.
                    Assert.Equal(site.Count - 12, Races(w).Count)
                    tile.Checked = True
                    Assert.Equal(site.Count, Races(w).Count)
                    ' Unticking every tile leaves no venue, not every venue.
                    For Each t In strip.Controls.OfType(Of CheckBox)() : t.Checked = False : Next
                    Assert.Empty(Races(w))
                    For Each t In strip.Controls.OfType(Of CheckBox)() : t.Checked = True : Next
                    Assert.Equal(site.Count, Races(w).Count)

                    ' A past day: every race listed, all closed; 今日 comes back to today.
                    Dim past = today.AddDays(-3)
                    picker.Value = past
                    ' Checking the first race's date keeps the wait from passing on the old day's
                    ' list, which would already count as loaded.
                    MainWindow.WaitFor(Function() Loaded(w) AndAlso Races(w)(0).Key.RaceDate = past AndAlso Races(w).Count = 12 * JraSite.VenuesOf(past).Count, "the past day's races")
                    Assert.All(Races(w), Sub(r) Assert.Equal(RaceSaleStatus.Closed, r.Status))
                    Assert.Equal(JraSite.VenuesOf(past).Select(Function(c) JraSite.VenueNames(c)), strip.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                    Assert.Equal("", w.Text("_gridInfo"))
                    ' AllControls searches the whole control tree, since the button is nested
                    ' below the form.
                    Dim todayButton = AllControls(w.Form).OfType(Of Button)().First(Function(b) b.Text = "今日")
                    todayButton.PerformClick()
                    ' Waiting on the first race's date proves the list was reloaded, not merely
                    ' that the picker moved.
                    MainWindow.WaitFor(Function() Loaded(w) AndAlso Races(w)(0).Key.RaceDate = today, "today again")
                    Assert.Equal(today, picker.Value.Date)
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Depth-first and lazy: each child comes before its own descendants, and c itself is not
    ''' included.
    ''' </summary>
    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    <Fact>
    Public Sub SelectingARaceShowsItsCardAndOddsPerTabAndHorseRowsFilterTheGrid()
        RunSta(
            Sub()
                ' The delegate adjusts the settings before the window starts; showing finished
                ' races keeps the day's first race, which may be over, in the list.
                Using w As New MainWindow(Sub(s) s.Ui.HideFinishedRaces = False)
                    Dim list = w.Field(Of RaceListView)("_raceList")
                    MainWindow.WaitFor(Function() Loaded(w), "the race list")
                    ' Auto-follow picks the next race to close.
                    Dim now = JraSite.JstNow()
                    ' The 5 s margin leaves out a race that could close while the wait is still
                    ' running.
                    Dim nextRace = JraSite.RacesOf(now.Date).Where(Function(r) r.Deadline > now.AddSeconds(5)).
                        OrderBy(Function(r) r.Deadline).FirstOrDefault()
                    If nextRace IsNot Nothing Then
                        ' Equals on a Nullable with no value returns False, so this also waits
                        ' until something is selected.
                        MainWindow.WaitFor(Function() Selected(w).Equals(KeyOf(nextRace)), "auto-follow to " & KeyOf(nextRace).ToString())
                    End If

                    ' Home (arrow keys), a click on the second row, Up: the first race of the day.
                    MainWindow.Key(list, Keys.Home)
                    Assert.Equal(Races(w)(0).Key, Selected(w))
                    ' With rows of RowHeight stacked from the top, y = RowHeight + 20 falls inside
                    ' the second row; with a RowHeight of 40 that is y = 60.
                    MainWindow.Click(list, 20, RaceListView.RowHeight + 20)
                    Assert.Equal(Races(w)(1).Key, Selected(w))
                    MainWindow.Key(list, Keys.Up)
                    Dim key = Races(w)(0).Key
                    Assert.Equal(key, Selected(w))
                    Assert.Equal($"{key.VenueName} {key.RaceNo}R", w.Text("_raceTitle"))

                    ' Horse card and win odds; the first race is over, so its odds are final.
                    Dim site = SiteRace(key)
                    Dim table = w.Field(Of HorseTable)("_horseTable")
                    ' The If(…, 0) covers the horse table's _race still being Nothing before the
                    ' card arrives.
                    MainWindow.WaitFor(Function() GridRows(w).Count = site.Horses.Count AndAlso If(w.Field(Of RaceInfo)("_race", table)?.Horses.Count, 0) = site.Horses.Count, "card and win odds")
                    Assert.Equal(site.Horses.Select(Function(h) h.Name), w.Field(Of RaceInfo)("_race", table).Horses.Select(Function(h) h.Name))
                    ' Only a race finished at this instant has frozen odds; otherwise the
                    ' final-odds checks are skipped.
                    If site.State(JraSite.JstNow()) = JraSaleState.Finished Then
                        MainWindow.WaitFor(Function() w.Text("_gridInfo").StartsWith("最終オッズ"), "final odds")
                        Dim win = FinalWin(site)
                        ' Rows without available odds are skipped, since they have no number to
                        ' compare.
                        For Each row In GridRows(w).Where(Function(r) r.Odds.IsAvailable)
                            ' For win odds the combination is the horse number, and the site's
                            ' value is formatted to one decimal to match the grid's text.
                            Assert.Equal(win(CInt(row.Combination)).ToString("0.0"), row.Odds.ToString())
                        Next
                        ' The favourite is the non-scratched horse with the lowest final odds;
                        ' OrderBy is stable, so on a tie the horse listed first wins.
                        Dim favourite = site.Horses.Where(Function(h) Not h.Scratched).OrderBy(Function(h) win(h.Number)).First().Number
                        Assert.Equal(favourite.ToString(), GridRows(w).First(Function(r) r.Popularity = 1).Combination)
                    End If

                    ' The 馬連 tab: every pair, and the monitor now fetches that type first.
                    Dim n = site.Horses.Count
                    Dim tab = w.Field(Of FlowLayoutPanel)("_betTabs").Controls.OfType(Of RadioButton)().First(Function(t) t.Text = "馬連")
                    tab.PerformClick()
                    ' One click both refocuses the monitor and stores the choice in the settings.
                    Assert.Equal(BetType.Quinella, w.Field(Of OddsMonitor)("_monitor").FocusBetType)
                    Assert.Equal(BetType.Quinella, w.Field(Of AppSettings)("_settings").Ui.SelectedBetType)
                    ' Unordered pairs of n horses: n(n-1)/2, so 16 horses give 120 rows; \ is
                    ' integer division.
                    MainWindow.WaitFor(Function() GridRows(w).Count = n * (n - 1) \ 2, "every 馬連 pair")

                    ' Clicking horse 1 keeps the pairs with 1; clicking it again lifts the filter.
                    MainWindow.Click(table, 20, HorseTable.HeaderHeight + 10)
                    ' Horse 1 pairs with each of the other n - 1 horses.
                    Assert.Equal(n - 1, GridRows(w).Count)
                    ' Pulls every number out of a combination such as "1-5" and requires 1 to be
                    ' among them.
                    Assert.All(GridRows(w), Sub(r) Assert.Contains(1, Regex.Matches(r.Combination, "\d+").Cast(Of Match)().Select(Function(m) CInt(m.Value))))
                    Assert.True(w.Field(Of Panel)("_filterBar").Visible)
                    ' A second click on the same horse removes the filter and restores every pair.
                    MainWindow.Click(table, 20, HorseTable.HeaderHeight + 10)
                    Assert.Equal(n * (n - 1) \ 2, GridRows(w).Count)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DropRankingAndBadgesFollowTheOddsHistoryRefreshedOnTheMonitorsSchedule()
        RunSta(
            Sub()
                ' Every drop counts and the basis is the first reading, so two readings are enough.
                Using w As New MainWindow(Sub(s)
                                              ' Reads the focus race every 2 s, watches races
                                              ' across a whole day, measures drops from the first
                                              ' reading and counts any drop of 0.01% or more.
                                              s.Monitor.FocusIntervalSeconds = 2
                                              s.Monitor.WatchWindowMinutes = 24 * 60
                                              s.Movers.TopBasis = TopMoverBasis.SinceStart
                                              s.Movers.TopMinDropPct = 0.01
                                          End Sub)
                    MainWindow.WaitFor(Function() Loaded(w), "the race list")
                    Dim now = JraSite.JstNow()
                    ' More than 2 minutes to the deadline keeps the race on sale while the
                    ' readings are gathered.
                    Dim live = JraSite.RacesOf(now.Date).Where(Function(r) r.State(now) = JraSaleState.OnSale AndAlso r.Deadline > now.AddMinutes(2)).
                        OrderBy(Function(r) r.Deadline).FirstOrDefault()
                    If live Is Nothing Then Return ' after the day's last deadline nothing is on sale
                    MainWindow.WaitFor(Function() Selected(w).HasValue, "a selected race")
                    ' Calls the window's private SelectRaceFromOutside by name with the chosen
                    ' race's key.
                    MainWindow.Call(w.Form, "SelectRaceFromOutside", KeyOf(live))
                    Dim history = w.Field(Of OddsMonitor)("_monitor").History
                    Dim key = KeyOf(live)
                    ' The site moves its odds every 10 s; the focus race is read every 2 s.
                    MainWindow.WaitFor(Function() history.Series(key, BetType.Win).Count >= 3, "three different win readings", 60)
                    ' Waiting for the caption to report the series' current count makes the grid's
                    ' ranking come from the same latest reading read below.
                    MainWindow.WaitFor(Function() w.Text("_gridInfo").Contains($"推移 {history.Series(key, BetType.Win).Count} 回"), "the grid to show the latest reading")

                    Dim series = history.Series(key, BetType.Win)
                    Dim first = series(0)
                    Dim latest = series(series.Count - 1)
                    ' Recomputes the ranking: percent change from the first reading to the latest,
                    ' for horses available in both. Only drops of at least 0.01% with odds up to
                    ' 200 count; the steepest drop comes first, ties go to the lower odds, and
                    ' only ten are kept. From 10.0 to 9.0 is -10%.
                    Dim drops = latest.Values.Where(Function(kv) kv.Value.IsAvailable AndAlso first.Values(kv.Key).IsAvailable).
                        Select(Function(kv) (Combo:=kv.Key, Odds:=kv.Value.Value, Pct:=(kv.Value.Value - first.Values(kv.Key).Value) / first.Values(kv.Key).Value * 100)).
                        Where(Function(d) d.Pct <= -0.01 AndAlso d.Odds <= 200).OrderBy(Function(d) d.Pct).ThenBy(Function(d) d.Odds).Take(10).ToList()
                    Assert.NotEmpty(drops)
                    Dim rows = GridRows(w)
                    For Each row In rows
                        ' FindIndex gives -1 for a combination outside the ranking, so unranked
                        ' rows must carry TopRank 0.
                        Dim rank = drops.FindIndex(Function(d) d.Combo = row.Combination) + 1
                        Assert.Equal(rank, row.TopRank)
                    Next
                    ' The badge column shows the rank.
                    Dim grid = w.Field(Of OddsGrid)("_grid")
                    Dim top = rows.FindIndex(Function(r) r.TopRank = 1)
                    ' Column 6 is the badge column; the top row must display "1".
                    Assert.Equal("1", grid(6, top).FormattedValue)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub OddsGraphDrawsLinesFromDoubleClickGridMenuAndToolbar()
        RunSta(
            Sub()
                Using w As New MainWindow(Sub(s) s.Ui.HideFinishedRaces = False)
                    MainWindow.WaitFor(Function() Loaded(w), "the race list")
                    ' Home selects the day's first race, which is listed because finished races
                    ' are shown.
                    MainWindow.Key(w.Field(Of RaceListView)("_raceList"), Keys.Home)
                    Dim key = Selected(w).Value
                    Dim n = SiteRace(key).Horses.Count
                    MainWindow.WaitFor(Function() GridRows(w).Count = n, "win odds")
                    Dim grid = w.Field(Of OddsGrid)("_grid")

                    grid.ClearSelection()
                    grid.Rows(0).Selected = True
                    ' Calls the grid's protected double-click handler by name for column 1 of the
                    ' selected row 0.
                    MainWindow.Call(grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, 0))
                    Dim graph = w.Field(Of OddsGraphForm)("_graphForm")
                    Assert.True(graph.Visible)
                    Dim caption = w.Field(Of Label)("_caption", graph)
                    Dim plot = w.Field(Of ScottPlot.WinForms.FormsPlot)("_plot", graph)
                    ' A function rather than a list, so each call reads the plot's current lines
                    ' after later actions.
                    Dim lines = Function() plot.Plot.GetPlottables().OfType(Of ScottPlot.Plottables.Scatter)().ToList()
                    Assert.StartsWith($"{key.DisplayName}  単勝", caption.Text)
                    Assert.Contains("人気上位", caption.Text)
                    ' The favourites view draws at most 8 lines, and fewer when fewer horses run.
                    Assert.Equal(Math.Min(8, SiteRace(key).Horses.Where(Function(h) Not h.Scratched).Count()), lines().Count)

                    ' The stand-in control paints the rendered plot: the first line's colour is there.
                    MainWindow.Pump(0.5)
                    Using bmp As New Bitmap(plot.Width, plot.Height)
                        plot.DrawToBitmap(bmp, New Rectangle(0, 0, plot.Width, plot.Height))
                        ' Three-argument FromArgb gives full alpha, so ToArgb compares opaque
                        ' colours exactly.
                        Dim gold = Color.FromArgb(&HE9, &HC2, &H5E)
                        Dim found = False
                        ' Samples every second pixel in both directions.
                        For x = 0 To bmp.Width - 1 Step 2
                            For y = 0 To bmp.Height - 1 Step 2
                                ' Exit For leaves only the inner loop; the next check leaves the
                                ' outer one.
                                If bmp.GetPixel(x, y).ToArgb() = gold.ToArgb() Then found = True : Exit For
                            Next
                            If found Then Exit For
                        Next
                        Assert.True(found, "no line drawn")
                    End Using

                    ' Grid menu with two rows selected: only those two.
                    grid.Rows(2).Selected = True
                    Dim menu = w.Field(Of ContextMenuStrip)("_gridMenu")
                    ' Runs the menu's Opening handler directly, as a real opening would, before
                    ' its item is clicked.
                    MainWindow.Call(w.Form, "OnGridMenuOpening", menu, New CancelEventArgs())
                    menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "推移グラフを見る").PerformClick()
                    Assert.Contains("選択した組番", caption.Text)
                    Assert.Equal(2, lines().Count)

                    ' Toolbar, nothing selected: the favourites again, one legend all along.
                    grid.ClearSelection()
                    ' The toolbar button is found anywhere in the form's control tree.
                    AllControls(w.Form).OfType(Of ToolButton)().First(Function(b) b.Text = "推移グラフ").PerformClick()
                    Assert.Contains("人気上位", caption.Text)
                    ' Redrawing the graph a third time must still leave exactly one legend panel.
                    Assert.Single(plot.Plot.Axes.GetPanels().OfType(Of ScottPlot.Panels.LegendPanel)())
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub ResultsWindowListsFinishedRacesWithPayoutsTogglesVenuesAndOpensARace()
        RunSta(
            Sub()
                Using w As New MainWindow(Sub(s) s.Ui.HideFinishedRaces = False)
                    MainWindow.WaitFor(Function() Loaded(w), "the race list")
                    Dim today = w.Field(Of DateTimePicker)("_datePicker").Value.Date
                    ' Judging 30 s back leaves out races that only just finished.
                    Dim finished = JraSite.RacesOf(today).Where(Function(r) r.State(JraSite.JstNow().AddSeconds(-30)) = JraSaleState.Finished).ToList()
                    If finished.Count = 0 Then Return ' early in the stand-in's day nothing has finished yet
                    AllControls(w.Form).OfType(Of ToolButton)().First(Function(b) b.Text = "レース結果").PerformClick()
                    Dim results = w.Field(Of ResultsForm)("_resultsForm")
                    Dim grid = w.Field(Of DataGridView)("_grid", results)
                    ' Each row's Tag holds its RaceResult; the function rereads the grid on every
                    ' call.
                    Dim rows = Function() grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) DirectCast(r.Tag, RaceResult)).ToList()
                    ' Up to 120 s for every finished race to appear with its detailed result.
                    MainWindow.WaitFor(Function() finished.All(Function(f) rows().Any(Function(r) r.Race = KeyOf(f) AndAlso r.IsDetailed)), "every finished race with its result", 120)

                    For Each f In finished
                        Dim row = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) DirectCast(r.Tag, RaceResult).Race = KeyOf(f))
                        Dim order = f.FinishOrder()
                        ' Column 2 holds the first three finishers' horse numbers as "a-b-c".
                        Assert.Equal($"{order(0)}-{order(1)}-{order(2)}", row.Cells(2).Value)
                        ' Horses are stored in horse-number order, so horse k sits at index k - 1.
                        Assert.Equal(f.Horses(order(0) - 1).Name, row.Cells(3).Value)
                        ' Column 4 is the win payout per 100 yen, derived from the final odds with
                        ' PayoutYen.
                        Assert.Equal(PayoutYen(FinalWin(f)(order(0))), row.Cells(4).Value)
                        ' Payout and popularity for 単勝 馬連 馬単 3連複 3連単.
                        For Each c In {4, 5, 8, 9, 10, 11, 13, 14, 15, 16}
                            Assert.True(CInt(row.Cells(c).Value) > 0, $"{f.VenueName}{f.RaceNo}R column {c}")
                        Next
                    Next

                    ' The amounts are drawn, not only held (Mono leaves monospace text out of short rows).
                    Using bmp As New Bitmap(grid.Width, grid.Height)
                        ' The colour just inside the cell's top-left corner is the background. A
                        ' pixel column counts as inked when any pixel between Y+1 and Y+Height-3
                        ' differs from it, and more than 5 such columns are required.
                        grid.DrawToBitmap(bmp, New Rectangle(0, 0, grid.Width, grid.Height))
                        Dim cell = grid.GetCellDisplayRectangle(4, 0, False)
                        Dim back = bmp.GetPixel(cell.X + 1, cell.Y + 1)
                        Dim inked = Enumerable.Range(cell.X + 1, cell.Width - 2).Count(
                            Function(x) Enumerable.Range(cell.Y + 1, cell.Height - 3).Any(Function(y) bmp.GetPixel(x, y) <> back))
                        Assert.True(inked > 5, "the 単勝 amount is not drawn")
                    End Using

                    ' A venue toggle hides its races; the summary counts what is shown.
                    Dim strip = w.Field(Of FlowLayoutPanel)("_venueStrip", results)
                    Dim tile = strip.Controls.OfType(Of CheckBox)().First()
                    Dim place = CInt(tile.Tag)
                    ' The count is taken before the toggle so the wait can see it fall and later
                    ' return.
                    Dim before = rows().Count
                    tile.Checked = False
                    MainWindow.WaitFor(Function() rows().Count < before, "the venue to go")
                    Assert.DoesNotContain(rows(), Function(r) r.PlaceCode = place)
                    ' The summary's count must match the rows still shown after the venue is
                    ' hidden.
                    Assert.StartsWith($"表示 {rows().Count} レース", w.Field(Of Label)("_summary", results).Text)
                    tile.Checked = True
                    MainWindow.WaitFor(Function() rows().Count = before, "the venue to come back")

                    ' Double-click opens the race in the main window.
                    Dim pick = KeyOf(finished.Last())
                    Dim index = rows().FindIndex(Function(r) r.Race = pick)
                    ' Calls the results grid's double-click handler for column 0 of the picked
                    ' race's row.
                    MainWindow.Call(grid, "OnCellDoubleClick", New DataGridViewCellEventArgs(0, index))
                    Assert.Equal(pick, Selected(w))
                    Assert.Equal($"{pick.VenueName} {pick.RaceNo}R", w.Text("_raceTitle"))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub TodaysBetsJoinLedgerLinesWithTheCollectedResults()
        ' The race and ledger lines are prepared before any window exists.
        Dim now = JraSite.JstNow()
        Dim done = JraSite.RacesOf(now.Date).FirstOrDefault(Function(r) r.State(now.AddSeconds(-30)) = JraSaleState.Finished)
        If done Is Nothing Then Return ' early in the stand-in's day nothing has finished yet
        Dim order = done.FinishOrder()
        ' The first running horse outside the top two, so a 馬連 pair of the winner and this horse
        ' cannot be the winning pair.
        Dim loser = Enumerable.Range(1, done.Horses.Count).First(Function(x) Not order.Take(2).Contains(x) AndAlso Not done.Horses(x - 1).Scratched)
        ' The lines are appended before the window is created, so its bets grid has them to show.
        Dim ledger As New PurchaseLedger(Path.Combine(New AppSettings().EffectiveDataDirectory, "Purchase"))
        ' Each line is one confirmed 100-yen ticket on a single combination.
        Dim line = Function(bt As BetType, combo As String) New LedgerEntry With {
            .OrderId = Guid.NewGuid().ToString("N"), .Race = KeyOf(done).ToString(), .BetType = bt,
            .Combinations = New List(Of String) From {combo}, .UnitYen = 100, .TotalYen = 100,
            .Status = LedgerStatus.Confirmed, .Time = now}
        Dim hit = line(BetType.Win, order(0).ToString())
        ' The pair is written lower number first: a winner of 7 and a loser of 3 give "3-7".
        Dim miss = line(BetType.Quinella, $"{Math.Min(order(0), loser)}-{Math.Max(order(0), loser)}")
        ledger.Append(hit)
        ledger.Append(miss)
        Dim yen = PayoutYen(FinalWin(done)(order(0)))
        RunSta(
            Sub()
                Using w As New MainWindow()
                    Dim bets = w.Field(Of DataGridView)("_betsGrid")
                    ' Returns the result text of the first bets row whose type cell shows that bet
                    ' type's name, or Nothing when no such row exists.
                    Dim result = Function(bt As BetType) bets.Rows.Cast(Of DataGridViewRow)().
                        Where(Function(r) r.Cells("type").Value.ToString() = BetTypeInfo.DisplayName(bt)).
                        Select(Function(r) r.Cells("result").Value.ToString()).FirstOrDefault()
                    ' Until the payouts are read the bets wait; they never show a miss without its order.
                    MainWindow.WaitFor(Function()
                                           Dim m = result(BetType.Quinella)
                                           Assert.NotEqual("はずれ（）", m)
                                           Return m IsNot Nothing AndAlso m.StartsWith("はずれ")
                                       End Function, "the result of the bets", 90)
                    ' A hit shows the payout with thousands separators: 340 as ¥340, 1230 as
                    ' ¥1,230.
                    Assert.Equal($"的中 ¥{yen:#,0}", result(BetType.Win))
                    Assert.Equal($"はずれ（{order(0)}-{order(1)}-{order(2)}）", result(BetType.Quinella))
                    Dim summary = w.Text("_betsSummary")
                    Assert.Contains($"払戻 ¥{yen:#,0}", summary)
                    ' Every counted entry for today is summed, including any an earlier run left
                    ' in the same ledger.
                    Dim mine = ledger.Entries(now.Date).Where(Function(e) e.CountsAsSpent).ToList()
                    Assert.StartsWith($"{mine.Select(Function(e) e.Race).Distinct().Count()}レース 計 ¥{mine.Sum(Function(e) e.TotalYen):#,0}", summary)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub StatusBarCountsRequestsAndClockSavesRawSamplesAndTheSiteLinkIsTheStandIn()
        RunSta(
            Sub()
                ' Raw files written from one second before the window was created count as this
                ' run's.
                Dim since = DateTime.UtcNow.AddSeconds(-1)
                Using w As New MainWindow()
                    MainWindow.WaitFor(Function() Loaded(w), "the race list")
                    Dim client = w.Field(Of JraClient)("_client")
                    ' Retries until the label equals the client's count read at the same moment,
                    ' since both keep rising.
                    MainWindow.WaitFor(Function() w.Text("_statusRequests") = $"通信 {client.RequestCount:#,0} 回（エラー 0）", "the request count")
                    Assert.True(client.RequestCount > 0)
                    ' The clock text looks like "PC時計のずれ +0.3 秒（補正済み）".
                    Assert.Matches("^PC時計のずれ [+-]?\d+\.\d 秒（補正済み）$", w.Text("_statusClock"))

                    ' SaveRawSamples is on by default: the pages read are kept, as text.
                    Dim raw = Path.Combine(w.Field(Of AppSettings)("_settings").LogDirectory, "Raw")
                    ' Only venue pages written during this run are checked.
                    Dim venues = New DirectoryInfo(raw).GetFiles("*_venues.html").Where(Function(f) f.LastWriteTimeUtc >= since).ToList()
                    Assert.NotEmpty(venues)
                    Assert.Contains("開催選択", File.ReadAllText(venues(0).FullName))

                    ' The site link of the race menu goes to the address the program reads from.
                    Assert.Equal(TestHosts.Url("jra"), JraUrls.TopPage)
                    ' Calls the list's private mouse-up handler with a right click at (20, 20) to
                    ' open the race menu.
                    MainWindow.Call(w.Form, "OnRaceListMouseUp", w.Field(Of RaceListView)("_raceList"), New MouseEventArgs(MouseButtons.Right, 1, 20, 20, 0))
                    Dim menu = w.Field(Of ContextMenuStrip)("_raceMenu")
                    menu.Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "公式サイト（JRA）を開く").PerformClick()
                    menu.Close()
                    ' The newest log line must record the address handed to the desktop.
                    Dim last = w.Field(Of List(Of String))("_logLines").Last()
                    ' The address is handed to the desktop (xdg-open under Mono) and logged.
                    Assert.Contains($"公式サイト（JRA）を開きました: {JraUrls.TopPage}", last)
                End Using
            End Sub)
    End Sub
End Class
