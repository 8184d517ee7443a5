Imports LanlaVo.Core.Strategies

Public Class StrategyEvaluatorTests
    ''' <summary>
    ''' Race() sets its deadline 8 minutes and its start 10 minutes after this time.
    ''' </summary>
    Private Shared ReadOnly Now As New Date(2026, 4, 5, 15, 30, 0)
    Private Shared ReadOnly Key As New RaceKey(Now, 6, 11)

    ' Popularity by win odds: 2 (2.0), 4 (3.5), 1 (5.0), 3 (8.0), 6 (12.0), 5 (30.0).
    Private Shared ReadOnly WinOdds As OddsSnapshot = Snap(BetType.Win, "1:5.0", "2:2.0", "3:8.0", "4:3.5", "5:30.0", "6:12.0")
    ' Trio popularity: 1=2=4, 1=2=3, 2=3=4, 1=3=4, 1=2=5.
    Private Shared ReadOnly TrioOdds As OddsSnapshot = Snap(BetType.Trio, "1=2=3:10", "1=2=4:5.5", "1=3=4:20", "2=3=4:15", "1=2=5:50")

    ''' <summary>
    ''' Each pair is "combination:odds"; a "-" value gives odds that are not available, which the
    ''' drop tests rely on.
    ''' </summary>
    Private Shared Function Snap(bt As BetType, ParamArray pairs As String()) As OddsSnapshot
        Dim d As New Dictionary(Of String, OddsValue)
        For Each p In pairs
            Dim kv = p.Split(":"c)
            d(kv(0)) = OddsValue.Parse(kv(1))
        Next
        Return New OddsSnapshot(Key, bt, Now, OddsPageState.Live, Nothing, d)
    End Function

    ''' <summary>
    ''' Even numbers get 牝4 and odd ones 牡5, so among the favourites 2, 4, 1, 3 the mares are 2 and
    ''' 4; race 11, 芝1600m.
    ''' </summary>
    Private Shared Function Race(Optional horses As Integer = 6) As RaceInfo
        Dim list As New List(Of HorseEntry)
        For i = 1 To horses
            list.Add(New HorseEntry With {.Number = i, .Name = $"馬{i}", .SexAge = If(i Mod 2 = 0, "牝4", "牡5"), .Jockey = $"騎手{i}"})
        Next
        Return New RaceInfo With {.Key = Key, .Deadline = Now.AddMinutes(8), .StartTime = Now.AddMinutes(10), .TimeKnown = True,
            .Status = RaceSaleStatus.OnSale, .RaceName = "テストステークス", .Course = "芝1600m", .HorseCount = horses, .Horses = list}
    End Function

    ''' <summary>
    ''' Returns Nothing for a bet type with no snapshot, so leaving a type out means its odds are
    ''' not there yet.
    ''' </summary>
    Private Shared Function Data(race As RaceInfo, ParamArray snaps As OddsSnapshot()) As StrategyRaceData
        Return StrategyRaceData.Create(race, Function(bt) snaps.FirstOrDefault(Function(s) s.BetType = bt))
    End Function

    Private Shared Function Pop(id As String, ParamArray ranks As Integer()) As StrategyHorseSet
        Return New StrategyHorseSet With {.Id = id, .Selector = "popularity", .Ranks = ranks.ToList()}
    End Function

    Private Shared Function Uma(id As String, ParamArray numbers As Integer()) As StrategyHorseSet
        Return New StrategyHorseSet With {.Id = id, .Selector = "umaban", .Umabans = numbers.ToList()}
    End Function

    ''' <summary>
    ''' Columns list the set ids in the order given; nagashi takes the first as axis.
    ''' </summary>
    Private Shared Function Strategy(kind As String, structure_ As String, ParamArray sets As StrategyHorseSet()) As PurchaseStrategy
        Dim s As New PurchaseStrategy With {.Name = "テスト", .AmountYen = 100}
        s.HorseSets.AddRange(sets)
        s.Ticket = New StrategyTicket With {.BetType = kind, .Structure = structure_, .Columns = sets.Select(Function(h) h.Id).ToList()}
        Return s
    End Function

    Private Shared Function Eval(s As PurchaseStrategy, ParamArray snaps As OddsSnapshot()) As StrategyEvalResult
        Return StrategyEvaluator.Evaluate(s, Data(Race(), snaps))
    End Function

    ''' <summary>3連複 box of the four favourites (horses 2, 4, 1, 3).</summary>
    Private Shared Function TrioBox() As PurchaseStrategy
        Return Strategy("3連複", "box", Pop("A", 1, 2, 3, 4))
    End Function

    Private Shared Function Combos(r As StrategyEvalResult) As String()
        Return r.Tickets.Select(Function(t) t.Combination).ToArray()
    End Function

    ' ---- before evaluation ----

    <Fact>
    Public Sub AnInvalidStrategyReturnsTheValidatorProblemsAndNothingElse()
        Dim s = Strategy("3連複", "box", Pop("A", 1, 2, 3))
        s.AmountYen = 150
        Dim r = Eval(s, WinOdds, TrioOdds)
        ' Problems must equal the validator's own list exactly, and no tickets are built after it.
        Assert.Equal(StrategyValidator.Validate(s), r.Problems)
        Assert.Empty(r.Tickets)
        Assert.False(r.CanBuy)
    End Sub

    <Fact>
    Public Sub PopularityNeedsWinOdds()
        Dim r = Eval(Strategy("3連複", "box", Pop("A", 1, 2, 3)), TrioOdds)
        Assert.Equal({"単勝のオッズがまだ無いため、人気が分かりません。"}, r.Problems)
    End Sub

    <Fact>
    Public Sub HorseNumbersNeedNoOddsAndWithoutTicketOddsEveryComboIsKept()
        ' No snapshots at all: horse numbers resolve without odds, tickets come in ascending
        ' combination order, each without odds.
        Dim r = Eval(Strategy("3連複", "box", Uma("A", 1, 2, 3, 4)))
        Assert.Empty(r.Problems)
        Assert.Equal({"1=2=3", "1=2=4", "1=3=4", "2=3=4"}, Combos(r))
        Assert.All(r.Tickets, Sub(t) Assert.False(t.Odds.IsAvailable))
        Assert.True(r.CanBuy)
    End Sub

    ' ---- race conditions ----

    <Fact>
    Public Sub EveryRaceConditionIsListedAndOneFailureStopsTheRace()
        Dim s = Strategy("3連複", "box", Pop("A", 1, 2, 3))
        s.RaceFilters.Add(New StrategyCondition With {.Field = "race.raceNo", .Op = "==", .Value = "10"})
        s.RaceFilters.Add(New StrategyCondition With {.Field = "race.surface", .Op = "==", .Value = "芝"})
        ' The race is number 11, so the first condition fails while the turf one passes; both are
        ' listed with ×/○, and ShortText names only the failure.
        Dim r = Eval(s, WinOdds, TrioOdds)
        Assert.False(r.RaceOk)
        Assert.Equal({"× レース番号 ＝ 10（実際: 11）", "○ 芝 / ダート / 障害 ＝ 芝（実際: 芝）"}, r.FilterReasons)
        Assert.Empty(r.Tickets)
        Assert.Equal("条件に合いません：レース番号 ＝ 10（実際: 11）", r.ShortText())
    End Sub

    <Fact>
    Public Sub AValueNotYetKnownFailsEvenANegativeCondition()
        Dim s = Strategy("3連複", "box", Pop("A", 1, 2, 3))
        s.RaceFilters.Add(New StrategyCondition With {.Field = "race.startTime", .Op = "!=", .Value = "10:00"})
        Dim race0 = Race()
        race0.TimeKnown = False
        ' With TimeKnown False the start time has no value, and even the "!=" check fails instead
        ' of passing.
        Dim r = StrategyEvaluator.Evaluate(s, Data(race0, WinOdds, TrioOdds))
        Assert.False(r.RaceOk)
        Assert.EndsWith("（実際: まだ値がありません）", r.FilterReasons.Single())
    End Sub

    ' ---- horse sets ----

    <Fact>
    Public Sub PopularityBoxGetsTicketsWithTheirOddsAndPopularity()
        ' Tickets come in number order, not popularity: 1=2=4 at 5.5 ranks 1, 1=2=3 at 10 ranks 2,
        ' 2=3=4 at 15 ranks 3, 1=3=4 at 20 ranks 4; 4 × 100 = 400 yen.
        Dim r = Eval(TrioBox(), WinOdds, TrioOdds)
        Assert.True(r.CanBuy)
        Assert.Equal({"「A」2・4・1・3"}, r.SetSummary)
        Assert.Equal({"1=2=3", "1=2=4", "1=3=4", "2=3=4"}, Combos(r))
        Assert.Equal({10.0, 5.5, 20.0, 15.0}, r.Tickets.Select(Function(t) t.Odds.Low))
        Assert.Equal({2, 1, 4, 3}, r.Tickets.Select(Function(t) t.Popularity))
        Assert.Equal(400L, r.TotalYen)
    End Sub

    <Fact>
    Public Sub CombinationsWithoutOddsAreDroppedAndCounted()
        Dim partial_ = Snap(BetType.Trio, "1=2=3:10", "1=2=4:5.5", "1=3=4:-", "2=3=4:15")
        ' 1=3=4 with "-" odds is dropped as missing, not counted in DroppedByFilter.
        Dim r = Eval(TrioBox(), WinOdds, partial_)
        Assert.Equal({"1=2=3", "1=2=4", "2=3=4"}, Combos(r))
        Assert.Contains("オッズの無い組番を1点除きました。", r.Messages)
        Assert.Equal(0, r.DroppedByFilter)
    End Sub

    <Fact>
    Public Sub AMissingPopularityRankIsReported()
        Dim r = Eval(Strategy("単勝", "box", Pop("A", 1, 7)), WinOdds)
        ' Rank 1 is horse 2; rank 7 does not exist among six runners.
        Assert.Equal({"2"}, Combos(r))
        Assert.Contains("「A」：7番人気の馬がいません（このレースは6頭）。", r.Messages)
    End Sub

    <Fact>
    Public Sub RankBaseShiftsTheRanksAndWithoutItsValueNoHorseIsChosen()
        Dim shifted = Pop("A", 1)
        shifted.RankBase = "odds.win.countUnder10"  ' four horses under 10 → the 5th favourite
        Dim r = Eval(Strategy("単勝", "box", shifted), WinOdds)
        Assert.Equal({"6"}, Combos(r))

        Dim unknown = Pop("A", 1)
        unknown.RankBase = "odds.umaren.count"
        ' Only win odds are given, so the quinella count has no value and the set stays empty.
        r = Eval(Strategy("単勝", "box", unknown), WinOdds)
        Assert.Empty(r.Tickets)
        Assert.Contains("「A」：基準の 馬連 組合せ数 の値がまだ無いため、馬を選べません。", r.Messages)
    End Sub

    <Fact>
    Public Sub AHorseNumberNotRunningIsReported()
        Dim r = Eval(Strategy("単勝", "box", Uma("A", 1, 9)), WinOdds)
        Assert.Equal({"1"}, Combos(r))
        Assert.Contains("「A」：馬番 9 は出走していません。", r.Messages)
    End Sub

    <Fact>
    Public Sub FilterSelectorSortsAndTakes()
        Dim hs As New StrategyHorseSet With {.Id = "A", .Selector = "filter", .SortBy = "horse.winOdds", .SortDesc = True, .Take = 2}
        hs.Filter.Add(New StrategyCondition With {.Field = "horse.winOdds", .Op = "<", .Value = "10"})
        ' Under 10 are horses 2, 4, 1, 3; sorted by odds descending, 3 (8.0) and 1 (5.0) come
        ' first and Take 2 keeps them. The summary keeps that order; tickets go by number.
        Dim r = Eval(Strategy("単勝", "box", hs), WinOdds)
        Assert.Equal({"「A」3・1"}, r.SetSummary)
        Assert.Equal({"1", "3"}, Combos(r))
    End Sub

    <Fact>
    Public Sub AFilterOnAPopularitySetRemovesHorsesAndSaysHowMany()
        Dim hs = Pop("A", 1, 2, 3, 4)
        hs.Filter.Add(New StrategyCondition With {.Field = "horse.sex", .Op = "==", .Value = "牝"})
        Dim r = Eval(Strategy("単勝", "box", hs), WinOdds)
        ' Favourites 2, 4, 1, 3 filtered to mares leave 2 and 4.
        Assert.Equal({"2", "4"}, Combos(r))
        Assert.Contains("「A」：条件に合わない2頭を除きました。", r.Messages)
    End Sub

    ' ---- ticket structures ----

    <Fact>
    Public Sub SingleWithMoreHorsesThanSlotsIsBoxedAndSaysSo()
        Dim r = Eval(Strategy("3連複", "single", Pop("A", 1, 2, 3, 4)), WinOdds, TrioOdds)
        ' Four horses for a three-horse ticket, boxed, give C(4,3) = 4 tickets.
        Assert.Equal(4, r.Tickets.Count)
        Assert.Contains("「通常」ですが馬が4頭いるので、ボックスとして組みました。", r.Messages)
    End Sub

    <Fact>
    Public Sub NagashiRepeatsTheLastColumnForTheMissingSlots()
        Dim r = Eval(Strategy("3連複", "nagashi", Uma("axis", 2), Uma("others", 1, 3, 4)), TrioOdds)
        ' Axis 2 fills one slot and the others column fills both remaining ones, giving 2 with
        ' each pair from 1, 3, 4.
        Assert.Equal({"1=2=3", "1=2=4", "2=3=4"}, Combos(r))
    End Sub

    <Fact>
    Public Sub FixedPatternsPickHorsesByPopularityAndSkipMissingRanks()
        Dim s As New PurchaseStrategy With {.Name = "固定", .AmountYen = 100}
        s.Ticket = New StrategyTicket With {.BetType = "馬単", .Structure = "fixedPatterns", .FixedPatterns = {"2-1", "1-7"}.ToList()}
        Dim r = Eval(s, WinOdds)
        ' "2-1" is the second favourite (horse 4) then the favourite (horse 2); "1-7" has no 7th
        ' favourite.
        Assert.Equal({"4-2"}, Combos(r))
        Assert.Contains("人気の固定パターンのうち1つは、その人気の馬がいないため外しました。", r.Messages)
    End Sub

    <Fact>
    Public Sub BracketTicketsAreMadeFromTheHorsesFrames()
        ' Ten runners: frames 1–6 hold one horse each, 7 holds 7 and 8, 8 holds 9 and 10.
        Dim wakuren = Snap(BetType.BracketQuinella, "7=7:30", "7=8:12")
        Dim r = StrategyEvaluator.Evaluate(Strategy("枠連", "box", Uma("A", 7, 8, 9)), Data(Race(10), wakuren))
        ' Horses 7, 8, 9 sit in frames 7, 7, 8, so the box yields 7=7 and 7=8.
        Assert.Equal({"7=7", "7=8"}, Combos(r))
    End Sub

    ' ---- post filters ----

    <Fact>
    Public Sub OddsLimitsDropTicketsAndCountThem()
        Dim s = TrioBox()
        s.PostFilters.MinOdds = 6 : s.PostFilters.MaxOdds = 18
        Dim r = Eval(s, WinOdds, TrioOdds)
        ' Odds are 10, 5.5, 20, 15; only 10 and 15 lie between 6 and 18.
        Assert.Equal({"1=2=3", "2=3=4"}, Combos(r))
        Assert.Equal(2, r.DroppedByFilter)
    End Sub

    <Fact>
    Public Sub PointAndBudgetCapsKeepTheLowestOdds()
        Dim s = TrioBox()
        s.PostFilters.MaxPoints = 3
        Dim r = Eval(s, WinOdds, TrioOdds)
        ' The three lowest odds 5.5, 10, 15 survive and 1=3=4 at 20 goes; the result stays in
        ' combination order.
        Assert.Equal({"1=2=3", "1=2=4", "2=3=4"}, Combos(r))

        s.PostFilters.MaxTotalYen = 250  ' 250 \ 100 = 2 points, tighter than MaxPoints
        r = Eval(s, WinOdds, TrioOdds)
        Assert.Equal({"1=2=3", "1=2=4"}, Combos(r))
        ' Two cut, at 15 and 20, keeping 5.5 and 10.
        Assert.Equal(2, r.DroppedByFilter)
    End Sub

    <Fact>
    Public Sub FilteringWithoutTicketOddsIsAProblemAndLeavesTicketsUncut()
        Dim s = TrioBox()
        s.PostFilters.MaxPoints = 2
        Dim r = Eval(s, WinOdds)
        Assert.Equal({"3連複のオッズがまだ無いため、絞り込みができません。"}, r.Problems)
        Assert.Equal(4, r.Tickets.Count)
        Assert.False(r.CanBuy)
    End Sub

    ' ---- race data and comparisons ----

    <Fact>
    Public Sub RaceDataLeavesOutScratchedHorsesAndBreaksOddsTiesByNumber()
        Dim race0 = Race(7)
        ' Horses(6) is horse 7.
        race0.Horses(6).Scratched = True
        Dim win = Snap(BetType.Win, "1:4.0", "2:4.0", "3:2.0", "4:-", "5:9.0", "6:15.0", "7:3.0")
        Dim d = Data(race0, win)
        ' Horse 4 with "-" odds is left out along with scratched 7; 1 and 2 tie at 4.0 and the
        ' lower number ranks first.
        Assert.Equal({3, 1, 2, 5, 6}, d.Runners.Select(Function(x) x.Number))
        Assert.Equal({1, 2, 3, 4, 5}, d.Runners.Select(Function(x) x.Popularity))
        ' Horse 4 counts as scratched too, giving 2, and five runners remain.
        Assert.Equal("2", d.RaceValue("race.scratchCount"))
        Assert.Equal("5", d.RaceValue("race.headCount"))
        ' Favourite 3 at 2.0 and second 1 at 4.0 differ by 2.0; scratched horse 7's 3.0 plays no
        ' part.
        Assert.Equal("2.0", d.RaceValue("odds.win.gap12"))
    End Sub

    <Theory>
    <InlineData("1", "==", "１.0", True)>
    <InlineData("ダート", "==", "ダ", True)>
    <InlineData("はい", "!=", "true", False)>
    <InlineData("中山", "in", "東京、中山", True)>
    <InlineData("中山", "notin", "東京/阪神", True)>
    <InlineData("騎手 A", "contains", "騎手A", True)>
    <InlineData("騎手A", "contains", "", False)>
    <InlineData("騎手A", "notcontains", "", True)>
    <InlineData("15:40", "<", "15:45", True)>
    <InlineData("1,600m", ">=", "1600", True)>
    <InlineData("12abc", ">", "1", False)>
    <InlineData("5", "=~", "5", False)>
    Public Sub ComparisonRules(actual As String, op As String, expected As String, result As Boolean)
        ' From the cases: "１.0" equals "1" as a number, ダ matches ダート, in/notin split on 、 or /,
        ' contains ignores spaces and fails on empty, "1,600m" meets 1600, "12abc" is not greater
        ' than 1, an unknown operator gives false.
        Assert.Equal(result, StrategyEvaluator.Compare(actual, op, expected))
    End Sub

    <Fact>
    Public Sub RequiredOddsStartWithWinAndAddTheTicketAndConditionTypes()
        Dim s = Strategy("複勝", "box", Uma("A", 1))
        s.RaceFilters.Add(New StrategyCondition With {.Field = "odds.trio.rank1", .Op = "<", .Value = "10"})
        ' Win comes first even for a place ticket, then Trio from the condition's odds.trio field;
        ' no Place entry appears.
        Assert.Equal("Win,Trio", String.Join(",", StrategyEvaluator.RequiredBetTypes(s)))
    End Sub
End Class
