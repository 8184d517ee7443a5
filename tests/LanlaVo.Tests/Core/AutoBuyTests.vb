Imports System.Threading
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Strategies

''' <summary>
''' The engine here uses a real ledger and log in a temp folder, a RecordOnlyAssistant and a
''' FakeSource. The daily cap is 400 yen, and each fav2 strategy costs 200 yen, so it fits exactly
''' twice.
''' </summary>
Public Class AutoBuyTests
    Implements IDisposable

    Private Shared ReadOnly Day As New Date(2026, 4, 5)
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "autobuy-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The clock starts at 15:00 on Day; every Race deadline is counted from its current time.
    ''' </summary>
    Private ReadOnly _clock As New ManualClock(Day.AddHours(15))
    Private ReadOnly _source As New FakeSource()
    Private ReadOnly _settings As New StrategySettings With {.MaxAutoYenPerDay = 400}
    Private ReadOnly _purchaseSettings As New PurchaseSettings()
    Private ReadOnly _ledger As PurchaseLedger
    Private ReadOnly _log As AutoBuyLog
    Private ReadOnly _engine As AutoBuyEngine

    Public Sub New()
        _ledger = New PurchaseLedger(Path.Combine(_dir, "ledger"))
        _log = New AutoBuyLog(Path.Combine(_dir, "auto"))
        Dim service As New PurchaseService(_purchaseSettings, _ledger, New RecordOnlyAssistant(), _clock)
        _engine = New AutoBuyEngine(_source, service, _log, _clock, _settings, _purchaseSettings)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Only the odds lookup works; every other member throws, so a test that reaches one fails.
    ''' Calls shows whether a race was actually looked at.
    ''' </summary>
    Private NotInheritable Class FakeSource
        Implements IHorseSource
        Public ReadOnly Odds As New List(Of OddsSnapshot)
        Public Calls As Integer

        Public Function GetOddsAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task(Of OddsFetchResult) Implements IHorseSource.GetOddsAsync
            Calls += 1
            ' Filtering on both race and bet type keeps snapshots added for other races out of a
            ' lookup.
            Dim snaps = Odds.Where(Function(s) s.BetType = bt AndAlso s.Race = race).ToArray()
            Return Task.FromResult(New OddsFetchResult With {.Race = race, .BetType = bt, .Snapshots = snaps})
        End Function

        Public Function V1(d As Date, c As CancellationToken) As Task(Of IReadOnlyList(Of VenueDay)) Implements IHorseSource.GetVenuesAsync
            Throw New NotSupportedException()
        End Function
        Public Function V2(d As Date, p As Integer, c As CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo)) Implements IHorseSource.GetVenueRacesAsync
            Throw New NotSupportedException()
        End Function
        Public Function V3(d As Date, p As Integer, c As CancellationToken) As Task(Of VenueProgress) Implements IHorseSource.GetVenueProgressAsync
            Throw New NotSupportedException()
        End Function
        Public Function V4(r As RaceKey, c As CancellationToken) As Task(Of IReadOnlyList(Of BetType)) Implements IHorseSource.GetSoldBetTypesAsync
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>A race on sale whose win odds the fake source serves (unless withOdds is False).</summary>
    Private Function Race(raceNo As Integer, secondsLeft As Double, Optional withOdds As Boolean = True) As RaceInfo
        Dim key As New RaceKey(Day, 6, raceNo)
        If withOdds Then
            Dim values As New Dictionary(Of String, OddsValue)
            ' Horse i gets i×2.5 in both values, so horse 1 has the lowest odds (2.5) and horse 6
            ' the highest (15).
            For i = 1 To 6 : values(i.ToString()) = New OddsValue(i * 2.5, i * 2.5) : Next
            _source.Odds.Add(New OddsSnapshot(key, BetType.Win, _clock.Now, OddsPageState.Live, Nothing, values))
        End If
        Return New RaceInfo With {.Key = key, .Deadline = _clock.Now.AddSeconds(secondsLeft), .TimeKnown = True,
            .Status = RaceSaleStatus.OnSale, .HorseCount = 6}
    End Function

    ''' <summary>単勝 on the two favourites: 2 points × 100 yen.</summary>
    Private Function Strategy(mode As StrategyMode, Optional id As String = "fav2") As PurchaseStrategy
        Dim s As New PurchaseStrategy With {.Name = "人気2頭の単勝", .AmountYen = 100, .Mode = mode,
            .FilePath = Path.Combine(_dir, id & ".json")}
        ' A box over column A, which holds popularity ranks 1 and 2, gives 2 単勝 points. At 100 yen
        ' each that is 200 yen per run.
        s.HorseSets.Add(New StrategyHorseSet With {.Id = "A", .Selector = "popularity", .Ranks = {1, 2}.ToList()})
        s.Ticket = New StrategyTicket With {.BetType = "単勝", .Structure = "box", .Columns = {"A"}.ToList()}
        Return s
    End Function

    Private Function Run(race As RaceInfo, s As PurchaseStrategy) As AutoBuyRecord
        ' Single() throws if the engine returned no record, for example when it left the race to
        ' look at again later.
        Return _engine.RunRaceAsync(race, {s}, Nothing, CancellationToken.None).GetAwaiter().GetResult().Single()
    End Function

    Private Sub Earlier(outcome As AutoBuyOutcome, yen As Integer)
        ' The earlier spend is on another race (venue 5, race 1) and another strategy, so it only
        ' changes the day's total.
        _log.Append(New AutoBuyRecord With {.Race = New RaceKey(Day, 5, 1).ToString(), .StrategyId = "other",
                    .Outcome = outcome, .TotalYen = yen}, Day)
    End Sub

    ' ---- timing ----

    <Fact>
    Public Sub TimingOfTheDecisionWindow()
        Dim st As New StrategySettings With {.DecideSecondsBeforeDeadline = 240}
        Dim ps As New PurchaseSettings With {.DeadlineMarginSeconds = 90}
        Dim at = Function(x As RaceInfo) AutoBuyPlanner.TimingOf(x, _clock.Now, st, ps)
        ' With 240 and 90: 241 s left is Before, 240 down to 90 is Decide, and 89 is TooLate. Both
        ' ends of the window are inclusive.
        Assert.Equal(AutoBuyTiming.Before, at(Race(1, 241, False)))
        Assert.Equal(AutoBuyTiming.Decide, at(Race(1, 240, False)))
        Assert.Equal(AutoBuyTiming.Decide, at(Race(1, 90, False)))
        Assert.Equal(AutoBuyTiming.TooLate, at(Race(1, 89, False)))
        Dim r = Race(1, 200, False)
        r.TimeKnown = False
        Assert.Equal(AutoBuyTiming.Before, at(r))              ' unknown time: look again later
        r.TimeKnown = True : r.Status = RaceSaleStatus.Closed
        Assert.Equal(AutoBuyTiming.TooLate, at(r))
        r.Status = RaceSaleStatus.Cancelled
        Assert.Equal(AutoBuyTiming.TooLate, at(r))
        ' The window is at least 60 s wide past the margin, whatever the setting says.
        st.DecideSecondsBeforeDeadline = 30 : ps.DeadlineMarginSeconds = 45
        Assert.Equal(105, AutoBuyPlanner.EffectiveDecideSeconds(st, ps))
        Assert.Equal(AutoBuyTiming.Decide, at(Race(1, 105, False)))
    End Sub

    ' ---- daily cap ----

    <Fact>
    Public Sub BuysUpToTheDailyCapInclusiveThenStopsBeforeBuying()
        ' The first two runs bring the day to 200 and then 400 yen, which is allowed because the
        ' cap is inclusive. The third would reach 600, so it stops before buying.
        Dim first = Run(Race(1, 200), Strategy(StrategyMode.Buy))
        Dim second = Run(Race(2, 200), Strategy(StrategyMode.Buy))
        Dim third = Run(Race(3, 200), Strategy(StrategyMode.Buy))
        Assert.Equal(AutoBuyOutcome.Bought, first.Outcome)
        Assert.Equal(AutoBuyOutcome.Bought, second.Outcome)
        Assert.Equal(AutoBuyOutcome.OverBudget, third.Outcome)
        Assert.Equal("自動購入の1日の上限 400円を超えます（今日 400円 ＋ この買い目 200円）", third.Message)
        Assert.Equal(400L, _log.SpentYen(Day))
        Assert.Equal(2, _ledger.Entries(Day).Count)
        Assert.Equal({"自動:人気2頭の単勝"}, _ledger.Entries(Day).Select(Function(e) e.Source).Distinct())
    End Sub

    <Theory>
    <InlineData(AutoBuyOutcome.Unknown, True)>
    <InlineData(AutoBuyOutcome.Test, False)>
    Public Sub OnlyBoughtAndUnknownSpendingCountsTowardTheCapForRealBuys(earlierOutcome As AutoBuyOutcome, blocks As Boolean)
        ' Earlier 300 plus this 200 makes 500, over 400. That blocks when the earlier outcome was
        ' Unknown; earlier Test spending is ignored for a real buy.
        Earlier(earlierOutcome, 300)
        Dim rec = Run(Race(1, 200), Strategy(StrategyMode.Buy))
        Assert.Equal(If(blocks, AutoBuyOutcome.OverBudget, AutoBuyOutcome.Bought), rec.Outcome)
    End Sub

    <Fact>
    Public Sub TestRunsCountTestSpendingTooAndWriteOnlyATestLedgerEntry()
        Earlier(AutoBuyOutcome.Test, 300)
        ' In Test mode the earlier 300 test yen do count: 300 + 200 = 500, over 400, so there is
        ' no ledger entry.
        Assert.Equal(AutoBuyOutcome.OverBudget, Run(Race(1, 200), Strategy(StrategyMode.Test)).Outcome)
        Assert.Empty(_ledger.Entries(Day))

        _settings.MaxAutoYenPerDay = 500
        ' With the cap at 500, 300 + 200 = 500 fits. The test entry does not count as spent, and
        ' SpentYen stays 0.
        Dim rec = Run(Race(2, 200), Strategy(StrategyMode.Test))
        Assert.Equal(AutoBuyOutcome.Test, rec.Outcome)
        Dim entry = _ledger.Entries(Day).Single()
        Assert.Equal(LedgerStatus.Test, entry.Status)
        Assert.False(entry.CountsAsSpent)
        Assert.StartsWith("テスト:", entry.Source)
        Assert.Equal(0L, _log.SpentYen(Day))
    End Sub

    <Fact>
    Public Sub AGuardRefusalIsRecordedAsFailedWithoutBuying()
        ' The 200-yen order is over the 100-yen per-race limit, so it is recorded as Failed and
        ' nothing goes into the ledger.
        _purchaseSettings.MaxPerRaceYen = 100
        Dim rec = Run(Race(1, 200), Strategy(StrategyMode.Buy))
        Assert.Equal(AutoBuyOutcome.Failed, rec.Outcome)
        Assert.StartsWith("1回の購入の上限を超えます", rec.Message)
        Assert.Empty(_ledger.Entries(Day))
    End Sub

    ' ---- retries and ticks ----

    <Fact>
    Public Sub AProblemIsRetriedWhileTimeAllowsAndRecordedAsNoDataAfter()
        Dim s = Strategy(StrategyMode.Buy)
        ' With no odds at 120 s left, the engine returns nothing and logs nothing, so the race
        ' stays open for another try. At 119 s it records NoData instead.
        Dim early = _engine.RunRaceAsync(Race(1, 120, False), {s}, Nothing, CancellationToken.None).GetAwaiter().GetResult()
        Assert.Empty(early)
        Assert.Null(_log.Find(New RaceKey(Day, 6, 1), s.FileId))

        Dim late = Run(Race(1, 119, False), s)
        Assert.Equal(AutoBuyOutcome.NoData, late.Outcome)
        Assert.Equal("単勝のオッズがまだ無いため、人気が分かりません。", late.Message)
        Assert.NotNull(_log.Find(New RaceKey(Day, 6, 1), s.FileId))
    End Sub

    <Fact>
    Public Sub TicksJudgeOnlyRacesInTheWindowOnceEachAndRetryAfterThirtySeconds()
        Dim tick = Function(races As RaceInfo(), strategies As PurchaseStrategy())
                       Return _engine.TickAsync(races, strategies, Nothing, CancellationToken.None).GetAwaiter().GetResult()
                   End Function
        Dim good = Strategy(StrategyMode.Buy)
        ' At 300 s left the race is outside the window, and an Off strategy is never judged; in
        ' both cases no odds are fetched.
        Assert.Empty(tick({Race(1, 300)}, {good}))
        Assert.Equal(0, _source.Calls)
        Assert.Empty(tick({Race(1, 200)}, {Strategy(StrategyMode.Off)}))
        Assert.Equal(0, _source.Calls)

        Assert.Single(tick({Race(1, 200)}, {good}))
        ' The first tick decides this race for this strategy; a second tick finds the decision and
        ' skips it.
        Assert.Empty(tick({Race(1, 200)}, {good}))                 ' already decided

        Dim waiting = Strategy(StrategyMode.Buy, "waiting")
        Dim noOdds = Race(2, 200, False)
        Dim calls = _source.Calls
        ' The missing odds are fetched and then left unrecorded. They are not fetched again until
        ' 30 s have passed: nothing at 29 s, a fetch at 30 s.
        Assert.Empty(tick({noOdds}, {waiting}))                     ' a problem, left for later
        Assert.True(_source.Calls > calls)
        calls = _source.Calls
        _clock.Advance(TimeSpan.FromSeconds(29))
        tick({noOdds}, {waiting})
        Assert.Equal(calls, _source.Calls)
        _clock.Advance(TimeSpan.FromSeconds(1))
        tick({noOdds}, {waiting})
        Assert.True(_source.Calls > calls)
    End Sub
End Class
