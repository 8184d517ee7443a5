Imports System.Threading
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Monitoring

''' <summary>
''' Schedule and fetch planning of the odds monitor, driven by a manual clock and canned data.
''' Default card (2024-04-06): 中山 1R 10:10, 2R 10:40, 3R 10:20 (cancelled); 阪神 1R 10:25.
''' Sale closes one minute before the start.
''' </summary>
Public Class OddsMonitorTests
    ''' <summary>
    ''' Every time built by At falls on this day, and LoadAsync and Race use it too, so the card the
    ''' fake hands out and the keys the tests look up always match.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2024, 4, 6)
    Private Const Nakayama As Integer = 6
    Private Const Hanshin As Integer = 9

    ''' <summary>
    ''' Tests flip this fake's Sold, State, StartTime and Fail fields between rounds to change what
    ''' the next call returns.
    ''' </summary>
    Private ReadOnly _src As New FakeSource()
    ''' <summary>
    ''' The clock starts at 10:00, so LoadAsync sees that time unless a test moves it first, as the
    ''' after-deadline tests do with 10:08.
    ''' </summary>
    Private ReadOnly _clock As New ManualClock(At("10:00"))
    ''' <summary>
    ''' Tests change these settings after the monitor is built (enabled venues, background bet
    ''' types, final fetch delay) and expect the next plan to follow them.
    ''' </summary>
    Private ReadOnly _settings As New MonitorSettings()
    Private ReadOnly _m As OddsMonitor

    Public Sub New()
        _m = New OddsMonitor(_src, _clock, _settings)
    End Sub

    ''' <summary>
    ''' Parses "hh:mm" as a TimeSpan from midnight of Day; for example At("10:00", 59) is 10:00:59.
    ''' </summary>
    Private Shared Function At(hhmm As String, Optional seconds As Integer = 0) As Date
        Return Day.Add(TimeSpan.Parse(hhmm)).AddSeconds(seconds)
    End Function

    Private Shared Function Race(place As Integer, no As Integer) As RaceKey
        Return New RaceKey(Day, place, no)
    End Function

    ''' <summary>
    ''' Only fills the fake. Races given no status stay Unknown in the list, and the first test
    ''' shows the monitor turning such races into OnSale or Closed from their deadlines.
    ''' </summary>
    Private Sub DefaultCard()
        _src.Add(Nakayama, 1, "10:10")
        _src.Add(Nakayama, 2, "10:40")
        _src.Add(Nakayama, 3, "10:20", RaceSaleStatus.Cancelled)
        _src.Add(Hanshin, 1, "10:25")
    End Sub

    Private Async Function LoadAsync() As Task
        Await _m.LoadScheduleAsync(Day, CancellationToken.None)
    End Function

    ''' <summary>The plan at a time, as "place-race BetType" items; * marks focus work.</summary>
    Private Function Plan(t As Date) As String
        Return String.Join(", ", _m.PlanWork(t).Select(
            Function(w) $"{w.Race.PlaceCode}-{w.Race.RaceNo} {w.BetType}{If(w.IsFocus, "*", "")}"))
    End Function

    ''' <summary>Sets the clock, runs one fetch round, and returns what was fetched.</summary>
    Private Async Function FetchAt(t As Date) As Task(Of String)
        ' The clock is set before the round so these fetches happen at t, and later Plan calls
        ' measure intervals from that time.
        _clock.Now = t
        _src.Fetched.Clear()
        Await _m.FetchDueAsync(CancellationToken.None)
        Return String.Join(", ", _src.Fetched)
    End Function

    Private Function StatusOf(place As Integer, no As Integer) As RaceSaleStatus
        Return _m.GetRace(Race(place, no)).Status
    End Function

    ''' <summary>
    ''' Loaded at 10:00: 1R's deadline 09:49 has passed, so it is Closed; 2R's 10:39 is ahead, so it
    ''' is OnSale; the explicit BeforeSale and Cancelled statuses are kept.
    ''' </summary>
    <Fact>
    Public Async Function SaleStatusFollowsTheDeadline() As Task
        _src.Add(Nakayama, 1, "09:50")
        _src.Add(Nakayama, 2, "10:40")
        _src.Add(Nakayama, 3, "11:10", RaceSaleStatus.BeforeSale)
        _src.Add(Nakayama, 4, "10:20", RaceSaleStatus.Cancelled)
        Await LoadAsync()
        Assert.Equal(RaceSaleStatus.Closed, StatusOf(Nakayama, 1))
        Assert.Equal(RaceSaleStatus.OnSale, StatusOf(Nakayama, 2))
        Assert.Equal(RaceSaleStatus.BeforeSale, StatusOf(Nakayama, 3))
        Assert.Equal(RaceSaleStatus.Cancelled, StatusOf(Nakayama, 4))

        ' At 2R's deadline only 2R closes; a live page opens 3R before its deadline.
        Assert.True(_m.CloseByClock(At("10:39")))
        ' CloseByClock returned True with the clock exactly on 2R's 10:39 deadline, so a deadline
        ' reached to the second counts as passed.
        Assert.Equal(RaceSaleStatus.Closed, StatusOf(Nakayama, 2))
        Assert.Equal(RaceSaleStatus.BeforeSale, StatusOf(Nakayama, 3))
        Assert.Equal(RaceSaleStatus.Cancelled, StatusOf(Nakayama, 4))
        ' Focusing 3R makes it fetched although it is BeforeSale; the fake's default Live page
        ' state is what opens it.
        _m.FocusRace = Race(Nakayama, 3)
        Await FetchAt(At("10:39"))
        Assert.Equal(RaceSaleStatus.OnSale, StatusOf(Nakayama, 3))
        ' A final page closes the sale at once.
        _src.State = OddsPageState.Final
        ' 10:50 is still before 3R's deadline of 11:09, so only the Final page state closes it
        ' here.
        Await FetchAt(At("10:50"))
        Assert.Equal(RaceSaleStatus.Closed, StatusOf(Nakayama, 3))
    End Function

    <Fact>
    Public Async Function BackgroundFetchesWinOfOpenRacesInTheWatchWindowSoonestFirst() As Task
        ' Adding 9-2 (deadline 10:14) puts three races in the window at 10:00: 6-1 with 9 minutes
        ' left, 9-2 with 14 and 9-1 with 24, planned in that order.
        DefaultCard()
        _src.Add(Hanshin, 2, "10:15")
        Await LoadAsync()
        ' 中山2R (39 min left) is outside the 30-minute window; 中山3R is cancelled; place comes with win.
        Assert.Equal("6-1 Win, 9-2 Win, 9-1 Win", Plan(At("10:00")))
        ' With EnabledVenues empty every venue is planned; once it names venue 9, 6-1 drops out of
        ' the background plan.
        _settings.EnabledVenues.Add(Hanshin)
        Assert.Equal("9-2 Win, 9-1 Win", Plan(At("10:00")))
    End Function

    <Fact>
    Public Async Function RefetchWaitsForTheIntervalOfTheTimeBand() As Task
        DefaultCard()
        Await LoadAsync()
        ' The first round fetches both open races in the window; one second before the minute is
        ' up nothing is due yet.
        Assert.Equal("6-1 Win, 9-1 Win", Await FetchAt(At("10:00")))
        Assert.Equal("", Plan(At("10:00", 59)))
        ' 中山1R has 8 minutes left (60 s band), 阪神1R 23 minutes (120 s band).
        Assert.Equal("6-1 Win", Plan(At("10:01")))
        Assert.Equal("6-1 Win, 9-1 Win", Plan(At("10:02")))
    End Function

    <Fact>
    Public Async Function TypesNotSoldAreNotFetched() As Task
        DefaultCard()
        _settings.EnabledVenues.Add(Nakayama)
        _settings.BackgroundBetTypes = New List(Of BetType) From {BetType.Win, BetType.Exacta, BetType.Trio}
        _src.Sold = {BetType.Win, BetType.Place, BetType.Trio}
        Await LoadAsync()
        ' The plan lists Exacta before any sold list is read; the fetch round then skips it
        ' because the fake does not sell it, and Place, though sold, is not a background type.
        Assert.Equal("6-1 Win, 6-1 Exacta, 6-1 Trio", Plan(At("10:00")))
        Assert.Equal("6-1 Win, 6-1 Trio", Await FetchAt(At("10:00")))
        Assert.Equal("6-1 Win, 6-1 Trio", Await FetchAt(At("10:05")))
    End Function

    <Fact>
    Public Async Function EmptySoldListOnlyDelaysTheRace() As Task
        DefaultCard()
        _settings.EnabledVenues.Add(Nakayama)
        _src.Sold = Array.Empty(Of BetType)()
        Await LoadAsync()
        ' With an empty sold list no odds are requested, yet the race is not dropped: it comes
        ' back after its 60 s band interval, the sold list is read again and now gives Win.
        Assert.Equal("", Await FetchAt(At("10:00")))
        Assert.Equal("", Plan(At("10:00", 59)))
        _src.Sold = {BetType.Win, BetType.Place}
        Assert.Equal("6-1 Win", Await FetchAt(At("10:01")))
    End Function

    <Fact>
    Public Async Function FocusRaceComesFirstWithItsShownTypeAndAShortIntervalInTheWindow() As Task
        DefaultCard()
        _settings.EnabledVenues.Add(Hanshin)
        _src.Sold = {BetType.Win, BetType.Place, BetType.Quinella}
        Await LoadAsync()
        ' 中山2R: outside the watch window and on a disabled venue, yet fetched as focus.
        _m.FocusRace = Race(Nakayama, 2)
        _m.FocusBetType = BetType.Quinella
        ' Focus work comes first, the shown type Quinella ahead of Win and then the remaining
        ' types, each marked *; background 9-1 Win follows.
        Assert.StartsWith("6-2 Quinella*, 6-2 Win*, 6-2 BracketQuinella*", Plan(At("10:00")))
        Assert.EndsWith("6-2 Trifecta*, 9-1 Win", Plan(At("10:00")))
        ' Only Quinella and Win are requested because the fake sells just Win, Place and Quinella;
        ' the other focus types are skipped at fetch time.
        Assert.Equal("6-2 Quinella, 6-2 Win", Await FetchAt(At("10:00")))
        ' Outside the window the shown type keeps the time-band interval.
        Assert.Equal("9-1 Win", Plan(At("10:00", 15)))

        Assert.Equal("6-2 Quinella, 6-2 Win, 9-1 Win", Await FetchAt(At("10:20")))
        ' Inside the window (19 min left) only the shown type gets the 15 s focus interval.
        Assert.Equal("6-2 Quinella*", Plan(At("10:20", 15)))
        ' Two minutes on, focus Win is due again, while at 10:20:15 only Quinella was: inside the
        ' window just the shown type runs on the short interval.
        Assert.Equal("6-2 Quinella*, 6-2 Win*, 9-1 Win", Plan(At("10:22")))
    End Function

    <Fact>
    Public Async Function SelectedWinRacesAreFetchedOutsideTheWindowEveryTwoMinutes() As Task
        DefaultCard()
        _settings.EnabledVenues.Add(Nakayama)
        Await LoadAsync()
        ' 6-2's deadline 10:39 lies outside the 30-minute window, but as an extra win race it is
        ' fetched in the same round as 6-1.
        _m.SetExtraWinRaces({Race(Nakayama, 2)})
        Assert.Equal("6-1 Win, 6-2 Win", Await FetchAt(At("10:00")))
        Assert.Equal("6-1 Win", Plan(At("10:01", 59)))
        Assert.Equal("6-1 Win, 6-2 Win", Plan(At("10:02")))
    End Function

    <Fact>
    Public Async Function AfterTheDeadlineFetchedTypesAreFollowedUntilFinal() As Task
        _src.Add(Nakayama, 1, "10:10")
        _settings.FinalFetchDelaySeconds = 60
        ' The clock is set before loading so 1R (deadline 10:09) is still open when the schedule
        ' is read.
        _clock.Now = At("10:08")
        Await LoadAsync()
        Assert.Equal("6-1 Win", Await FetchAt(At("10:08")))
        ' Deadline 10:09: nothing until deadline + 60 s, then every 30 s, up to deadline + 30 min.
        Assert.Equal("", Plan(At("10:09", 59)))
        Assert.Equal("6-1 Win", Await FetchAt(At("10:10")))
        Assert.Equal("", Plan(At("10:10", 29)))
        Assert.Equal("6-1 Win", Plan(At("10:10", 30)))
        ' 10:39:00 is exactly deadline + 30 minutes and is still planned; one second later nothing
        ' is.
        Assert.Equal("6-1 Win", Plan(At("10:39")))
        Assert.Equal("", Plan(At("10:39", 1)))
        _src.State = OddsPageState.Final
        Assert.Equal("6-1 Win", Await FetchAt(At("10:11")))
        Assert.Equal("", Plan(At("10:12")))
    End Function

    <Fact>
    Public Async Function ThreeNoDataPagesInARowAfterTheDeadlineEndTheFollowing() As Task
        _src.Add(Nakayama, 1, "10:10")
        ' A zero delay lets the first follow-up come at the deadline itself, 10:09, then every 30
        ' s through the loop.
        _settings.FinalFetchDelaySeconds = 0
        _clock.Now = At("10:08")
        Await LoadAsync()
        Await FetchAt(At("10:08"))
        Dim t = At("10:09")
        ' The Live page in the middle resets the count, so the two NoData pages before it do not
        ' add to the two after it.
        For Each st In {OddsPageState.NoData, OddsPageState.NoData, OddsPageState.Live, OddsPageState.NoData, OddsPageState.NoData}
            _src.State = st
            Assert.Equal("6-1 Win", Await FetchAt(t))
            t = t.AddSeconds(30)
        Next
        ' Two in a row since the live page: still followed. The third ends it.
        _src.State = OddsPageState.NoData
        ' This third NoData in a row, at 10:11:30, is still fetched; only afterwards does the plan
        ' drop the race.
        Assert.Equal("6-1 Win", Await FetchAt(t))
        Assert.Equal("", Plan(t.AddSeconds(30)))
    End Function

    <Fact>
    Public Async Function FailuresBackOffFifteenSecondsEachAndSuccessClearsThem() As Task
        DefaultCard()
        _settings.EnabledVenues.Add(Nakayama)
        ' 1R's deadline 10:09 is inside the window, so as focus it would otherwise come round on
        ' the 15 s focus interval.
        _m.FocusRace = Race(Nakayama, 1)
        Await LoadAsync()
        _src.Fail = True
        Assert.Equal("6-1 Win", Await FetchAt(At("10:00")))
        ' After one failure the retry is 15 s later; after the second it waits 30 s more, so
        ' 10:00:44 is too early and 10:00:45 is due.
        Assert.Equal("6-1 Win", Await FetchAt(At("10:00", 15)))
        Assert.Equal("", Plan(At("10:00", 44)))
        _src.Fail = False
        Assert.Equal("6-1 Win", Await FetchAt(At("10:00", 45)))
        ' With the failures cleared the focus interval applies again: 15 s after 10:00:45 the race
        ' is due at 10:01.
        Assert.Equal("6-1 Win*", Plan(At("10:01")))
    End Function

    <Fact>
    Public Async Function StartTimeMissingFromTheListIsTakenFromTheOddsPage() As Task
        ' No start time: the fake gives the 00:05 placeholder with TimeKnown False, and only the
        ' odds page's 11:10 later yields the 11:09 deadline.
        _src.Add(Nakayama, 5, Nothing)
        _settings.EnabledVenues.Add(Nakayama)
        Await LoadAsync()
        _src.StartTime = At("11:10")
        _m.FocusRace = Race(Nakayama, 5)
        Await FetchAt(At("10:00"))
        Dim r = _m.GetRace(Race(Nakayama, 5))
        Assert.True(r.TimeKnown)
        Assert.Equal(At("11:09"), r.Deadline)
        ' From now on the background plans it by that deadline.
        _m.FocusRace = Nothing
        ' At 10:38 the 11:09 deadline is 31 minutes away, outside the 30-minute window; at 10:39
        ' it is exactly 30 minutes away and planned.
        Assert.Equal("", Plan(At("10:38")))
        Assert.Equal("6-5 Win", Plan(At("10:39")))
    End Function

    <Fact>
    Public Async Function ProgressEndsCancelsAndMovesRaces() As Task
        _src.Add(Nakayama, 1, "10:10")
        _src.Add(Nakayama, 2, "10:15")
        _src.Add(Nakayama, 3, "10:40")
        _src.Add(Nakayama, 4, "11:10")
        Await LoadAsync()
        Assert.True(_m.CloseByClock(At("10:16")))
        Dim p = _src.ProgressOf(Nakayama)
        p.CancelledRaces.Add(3)
        ' Progress moves 2R's start to 10:30 and 4R's from 11:10 to 15:10, and cancels 3R; 1R
        ' stays closed by the clock.
        p.StartTimes(2) = At("10:30")
        p.StartTimes(4) = At("15:10")
        _clock.Now = At("10:16")
        Await _m.RefreshScheduleAsync(False, CancellationToken.None)
        ' A delayed start moves the deadline and reopens a race closed by the clock.
        Dim r2 = _m.GetRace(Race(Nakayama, 2))
        Assert.Equal(At("10:29"), r2.Deadline)
        Assert.Equal(RaceSaleStatus.OnSale, r2.Status)
        Assert.Equal(RaceSaleStatus.Cancelled, StatusOf(Nakayama, 3))
        ' More than three hours away is taken as a misread.
        Assert.Equal(At("11:09"), _m.GetRace(Race(Nakayama, 4)).Deadline)
        Assert.Equal(RaceSaleStatus.Closed, StatusOf(Nakayama, 1))

        p.EndedRaces.Add(2)
        _clock.Now = At("10:31")
        Await _m.RefreshScheduleAsync(False, CancellationToken.None)
        Assert.Equal(RaceSaleStatus.Closed, StatusOf(Nakayama, 2))
    End Function

    <Fact>
    Public Async Function VenueWithEveryRaceCancelledStaysCancelled() As Task
        DefaultCard()
        Await LoadAsync()
        ' Venue 9 has a single race, so cancelling it cancels every race at that venue.
        _src.ProgressOf(Hanshin).CancelledRaces.Add(1)
        Await _m.RefreshScheduleAsync(False, CancellationToken.None)
        Assert.True(_m.GetVenues().Single(Function(v) v.PlaceCode = Hanshin).Cancelled)
        Assert.Equal(RaceSaleStatus.Cancelled, StatusOf(Hanshin, 1))
        ' A full reload brings fresh venue objects without the flag; it is carried over.
        Await _m.RefreshScheduleAsync(True, CancellationToken.None)
        Assert.True(_m.GetVenues().Single(Function(v) v.PlaceCode = Hanshin).Cancelled)
        Assert.False(_m.GetVenues().Single(Function(v) v.PlaceCode = Nakayama).Cancelled)
    End Function

    <Fact>
    Public Async Function RefreshReadsOnlyVenuesThatStillNeedIt() As Task
        _src.Add(Nakayama, 1, "10:10")
        _src.Add(Nakayama, 2, "10:40")
        _src.Add(Hanshin, 1, "11:30")
        Await LoadAsync()
        Assert.Equal("venues, races 6, races 9, progress 6, progress 9", String.Join(", ", _src.Calls))

        ' Progress only: a venue whose next deadline is more than 45 minutes away is not read.
        _src.Calls.Clear()
        Await _m.RefreshScheduleAsync(False, CancellationToken.None)
        ' At 10:00 venue 9's next deadline is 11:29, 89 minutes away, so only venue 6 (deadline
        ' 10:09) is read.
        Assert.Equal("progress 6", String.Join(", ", _src.Calls))

        ' A venue whose races have all ended is read no more, even on a full reload.
        _src.ProgressOf(Nakayama).EndedRaces.UnionWith({1, 2})
        _clock.Now = At("10:45")
        ' This refresh lets the monitor see both of venue 6's races ended; venue 9's deadline is
        ' now 44 minutes away, inside the 45.
        Await _m.RefreshScheduleAsync(False, CancellationToken.None)
        _src.Calls.Clear()
        Await _m.RefreshScheduleAsync(True, CancellationToken.None)
        Assert.Equal("venues, races 9, progress 9", String.Join(", ", _src.Calls))
    End Function

    ''' <summary>Canned venues, races and odds; every call hands out fresh objects.</summary>
    Private NotInheritable Class FakeSource
        Implements IHorseSource

        ''' <summary>
        ''' The canned card; GetVenueRacesAsync copies each entry, so status or deadline changes the
        ''' monitor makes do not reach these, and a full reload starts from the listed values.
        ''' </summary>
        Private ReadOnly _races As New List(Of RaceInfo)
        ''' <summary>
        ''' Made lazily per venue; tests edit the object ProgressOf returns, and the next
        ''' GetVenueProgressAsync copies those edits out.
        ''' </summary>
        Private ReadOnly _progress As New Dictionary(Of Integer, VenueProgress)
        ''' <summary>
        ''' Logs list reads only; sold-type and odds calls are not recorded.
        ''' </summary>
        Public ReadOnly Calls As New List(Of String)
        Public ReadOnly Fetched As New List(Of String)
        Public Sold As IReadOnlyList(Of BetType) = {BetType.Win, BetType.Place}
        Public State As OddsPageState = OddsPageState.Live
        Public StartTime As Date?
        Public Fail As Boolean

        ''' <summary>A race; no start time gives the list's placeholder (midnight + race number minutes).</summary>
        Public Sub Add(place As Integer, no As Integer, start As String, Optional status As RaceSaleStatus = RaceSaleStatus.Unknown)
            ' With "10:10": start 10:10, deadline 10:09, TimeKnown True. With Nothing for race 5:
            ' start and deadline both 00:05 on Day, TimeKnown False.
            Dim known = start IsNot Nothing
            Dim t = If(known, At(start), Day.AddMinutes(no))
            _races.Add(New RaceInfo With {.Key = Race(place, no), .StartTime = t, .TimeKnown = known,
                                          .Deadline = If(known, t.AddMinutes(-1), t), .Status = status})
        End Sub

        ''' <summary>
        ''' RaceCount counts the races added so far and is fixed when the entry is first made; the
        ''' first load already makes entries, so later Add calls are not counted.
        ''' </summary>
        Public Function ProgressOf(place As Integer) As VenueProgress
            Dim p As VenueProgress = Nothing
            If Not _progress.TryGetValue(place, p) Then
                p = New VenueProgress With {.PlaceCode = place, .RaceCount = _races.Where(Function(r) r.Key.PlaceCode = place).Count()}
                _progress(place) = p
            End If
            Return p
        End Function

        Public Function GetVenuesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of VenueDay)) Implements IHorseSource.GetVenuesAsync
            Calls.Add("venues")
            ' Only places with at least one race, in ascending code order, each a new VenueDay.
            Return Task.FromResult(Of IReadOnlyList(Of VenueDay))(_races.Select(Function(r) r.Key.PlaceCode).Distinct().OrderBy(Function(x) x).
                Select(Function(x) New VenueDay With {.PlaceCode = x, .RaceDate = raceDate}).ToList())
        End Function

        Public Function GetVenueRacesAsync(raceDate As Date, placeCode As Integer, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo)) Implements IHorseSource.GetVenueRacesAsync
            Calls.Add($"races {placeCode}")
            Return Task.FromResult(Of IReadOnlyList(Of RaceInfo))(_races.Where(Function(r) r.Key.PlaceCode = placeCode).
                Select(Function(r) New RaceInfo With {.Key = r.Key, .StartTime = r.StartTime, .Deadline = r.Deadline,
                                                      .TimeKnown = r.TimeKnown, .Status = r.Status}).ToList())
        End Function

        ''' <summary>
        ''' Copying the sets and start times keeps the monitor from changing the test's object, and
        ''' each call sees the edits made up to that moment.
        ''' </summary>
        Public Function GetVenueProgressAsync(raceDate As Date, placeCode As Integer, ct As CancellationToken) As Task(Of VenueProgress) Implements IHorseSource.GetVenueProgressAsync
            Calls.Add($"progress {placeCode}")
            Dim p = ProgressOf(placeCode)
            Dim copy As New VenueProgress With {.PlaceCode = placeCode, .RaceCount = p.RaceCount}
            copy.CancelledRaces.UnionWith(p.CancelledRaces)
            copy.EndedRaces.UnionWith(p.EndedRaces)
            For Each kv In p.StartTimes
                copy.StartTimes(kv.Key) = kv.Value
            Next
            Return Task.FromResult(copy)
        End Function

        Public Function GetSoldBetTypesAsync(race As RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of BetType)) Implements IHorseSource.GetSoldBetTypesAsync
            Return Task.FromResult(Sold)
        End Function

        Public Function GetOddsAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task(Of OddsFetchResult) Implements IHorseSource.GetOddsAsync
            ' Recorded before the Fail check, so FetchAt's result includes requests that then
            ' threw.
            Fetched.Add($"{race.PlaceCode}-{race.RaceNo} {bt}")
            If Fail Then Throw New JraParseException("page changed")
            Return Task.FromResult(New OddsFetchResult With {.Race = race, .BetType = bt, .State = State, .StartTime = StartTime})
        End Function
    End Class
End Class
