Imports LanlaVo.Core.Purchase

''' <summary>
''' Each test gets its own instance and so its own temp folder, which Dispose removes; ledgers
''' written in one test never show up in another.
''' </summary>
Public Class LedgerTests
    Implements IDisposable

    Private Shared ReadOnly Day As New Date(2026, 4, 5)
    ''' <summary>
    ''' Both entry times and deadlines are derived from 14:00 on the race day, so everything
    ''' recorded here falls on Day.
    ''' </summary>
    Private Shared ReadOnly Now As Date = Day.AddHours(14)
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ledger-" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder may not exist, for example when Append refused an entry before creating it.
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ' ---- purchase ledger ----

    Private Shared Function Entry(id As String, status As LedgerStatus, minute As Integer) As LedgerEntry
        ' Builds a 100-yen single-combination Win entry on a fixed race of Day; the minute offset
        ' from Now sets its place in the day's time order.
        Return New LedgerEntry With {.OrderId = id, .Race = New RaceKey(Day, 6, 11).ToString(), .BetType = BetType.Win,
            .Combinations = {"1"}.ToList(), .UnitYen = 100, .TotalYen = 100, .Status = status, .Time = Now.AddMinutes(minute)}
    End Function

    <Fact>
    Public Sub TheLastLineForAnOrderWinsAndEntriesComeInTimeOrder()
        ' "b" is appended first at minute 5 and "a" later at minutes 1 and 2, so the result shows
        ' ordering by Time, not by append order, with only a's latest line kept.
        Dim ledger As New PurchaseLedger(_dir)
        ledger.Append(Entry("b", LedgerStatus.Confirmed, 5))
        ledger.Append(Entry("a", LedgerStatus.Reserved, 1))
        ledger.Append(Entry("a", LedgerStatus.Failed, 2))
        ' A new instance reads only from disk, and any time on the day (23:00 here) selects the
        ' same day's file.
        Dim fresh = New PurchaseLedger(_dir).Entries(Day.AddHours(23))
        Assert.Equal({"a", "b"}, fresh.Select(Function(e) e.OrderId))
        Assert.Equal(LedgerStatus.Failed, fresh(0).Status)
        Assert.Equal(LedgerStatus.Failed, ledger.Entries(Day)(0).Status)
    End Sub

    <Fact>
    Public Sub BrokenLinesAreSkipped()
        Dim ledger As New PurchaseLedger(_dir)
        ledger.Append(Entry("a", LedgerStatus.Confirmed, 1))
        ' A malformed line between two good ones; the count of 2 shows reading skips it and still
        ' reaches the line after it.
        File.AppendAllText(ledger.FilePath(Day), "{not json" & Environment.NewLine)
        ledger.Append(Entry("b", LedgerStatus.Confirmed, 2))
        Assert.Equal(2, New PurchaseLedger(_dir).Entries(Day).Count)
    End Sub

    <Fact>
    Public Sub LinesAddedByAnotherWriterAreSeen()
        Dim mine As New PurchaseLedger(_dir)
        mine.Append(Entry("a", LedgerStatus.Confirmed, 1))
        Assert.Single(mine.Entries(Day))
        ' A second instance appends to the same file; the first instance's next read includes that
        ' line, so Entries reflects the file rather than only its own appends.
        Call New PurchaseLedger(_dir).Append(Entry("b", LedgerStatus.Unknown, 2))
        Assert.Equal(2, mine.Entries(Day).Count)
    End Sub

    <Fact>
    Public Sub AnEntryWithoutARaceDateIsRefusedBeforeWriting()
        Dim bad = Entry("a", LedgerStatus.Confirmed, 1)
        ' A race string with no readable date cannot name a day file, and the missing folder
        ' afterwards shows nothing was created first.
        bad.Race = "x"
        Assert.ThrowsAny(Of Exception)(Sub() Call New PurchaseLedger(_dir).Append(bad))
        Assert.False(Directory.Exists(_dir))
    End Sub

    ''' <summary>
    ''' Spent means the status counts against money used; scored means the result is still tracked.
    ''' Test is scored but not spent, and DryRun is neither.
    ''' </summary>
    <Theory>
    <InlineData(LedgerStatus.Confirmed, True, True)>
    <InlineData(LedgerStatus.Unknown, True, True)>
    <InlineData(LedgerStatus.Prepared, True, True)>
    <InlineData(LedgerStatus.Reserved, True, True)>
    <InlineData(LedgerStatus.Test, False, True)>
    <InlineData(LedgerStatus.DryRun, False, False)>
    Public Sub WhichStatusesAreSpentAndWhichAreScored(status As LedgerStatus, spent As Boolean, scored As Boolean)
        Dim e = Entry("a", status, 0)
        Assert.Equal(spent, e.CountsAsSpent)
        Assert.Equal(scored, e.TracksResult)
    End Sub

    ' ---- WIN5 order ----

    Private Shared Function Targets() As List(Of RaceInfo)
        Dim list As New List(Of RaceInfo)
        For i = 1 To 5
            ' Leg i uses place 9 when i is odd and 5 when even, race 8+i; for example, leg 1 is
            ' place 9 race 9 and leg 2 is place 5 race 10. All legs are on sale with a deadline 30
            ' minutes after Now.
            list.Add(New RaceInfo With {.Key = New RaceKey(Day, If(i Mod 2 = 0, 5, 9), 8 + i), .Win5Leg = i, .HorseCount = 18,
                     .Deadline = Now.AddMinutes(30), .TimeKnown = True, .Status = RaceSaleStatus.OnSale})
        Next
        Return list
    End Function

    ''' <summary>
    ''' Each count fills the matching leg with horses 1 to count on the next target race; passing
    ''' fewer than five counts yields fewer legs.
    ''' </summary>
    Private Shared Function Win5(unitYen As Integer, ParamArray counts As Integer()) As Win5Order
        Dim o As New Win5Order With {.UnitYen = unitYen}
        Dim t = Targets()
        For i = 0 To counts.Length - 1
            Dim leg As New Win5Leg With {.Race = t(i).Key}
            For h = 1 To counts(i) : leg.Horses.Add(h) : Next
            o.Legs.Add(leg)
        Next
        Return o
    End Function

    <Fact>
    Public Sub PointsAreTheProductOfFiveFilledLegs()
        ' 4 × 18 × 3 × 2 × 4 = 1,728 points, and at 100 yen each that is 172,800 yen.
        Assert.Equal(1728L, Win5(100, 4, 18, 3, 2, 4).Points())
        Assert.Equal(172800L, Win5(100, 4, 18, 3, 2, 4).TotalYen())
        ' A missing fifth leg or an empty leg gives zero points rather than a partial product.
        Assert.Equal(0L, Win5(100, 4, 18, 3, 2).Points())
        Assert.Equal(0L, Win5(100, 4, 18, 0, 2, 4).Points())
    End Sub

    <Fact>
    Public Sub AnOrderWithinTheLimitIsOnePart()
        Dim o = Win5(100, 4, 18, 3, 2, 4)
        Dim parts = o.SplitForLimits()
        ' An order that fits stays one part with the same fingerprint.
        Assert.Equal(o.Fingerprint, parts.Single().Fingerprint)
    End Sub

    <Fact>
    Public Sub AnOrderOverTheLimitSplitsIntoPartsThatEachFitAndTogetherCoverItOnce()
        Dim o = Win5(1000, 4, 18, 3, 2, 4)          ' 1,728 points, 1,000 allowed per vote
        Dim before = o.Fingerprint
        Dim parts = o.SplitForLimits()
        Assert.Equal(2, parts.Count)
        Assert.All(parts, Sub(p)
                              Assert.True(p.TotalYen() <= Win5Rules.MaxYenPerSubmission)
                              Assert.Equal(1000, p.UnitYen)
                              Assert.Equal(o.Legs.Select(Function(l) l.Race), p.Legs.Select(Function(l) l.Race))
                          End Sub)
        ' The parts' points add up to the original's, and the 18-horse leg's horses are shared out
        ' with each appearing exactly once.
        Assert.Equal(o.Points(), parts.Sum(Function(p) p.Points()))
        Assert.Equal(Enumerable.Range(1, 18), parts.SelectMany(Function(p) p.Legs(1).Horses).OrderBy(Function(h) h))
        ' Splitting leaves the source order's fingerprint untouched, and every part gets a new
        ' OrderId distinct from the parent's.
        Assert.Equal(before, o.Fingerprint)
        Assert.Equal(3, parts.Select(Function(p) p.OrderId).Append(o.OrderId).Distinct().Count())
    End Sub

    <Fact>
    Public Sub SplittingHalvesTheLargestLegSmallerHalfFirstAndTheEarliestOnATie()
        Dim odd = Win5(250000, 5, 1, 1, 1, 1).SplitForLimits()     ' 4 points allowed
        ' The 5-horse first leg is halved into 2 then 3 horses, 4 points per part at most.
        Assert.Equal({2, 3}, odd.Select(Function(p) p.Legs(0).Horses.Count))

        Dim tie = Win5(500000, 1, 2, 2, 1, 1).SplitForLimits()     ' 2 points allowed
        ' Legs 1 and 2 tie at 2 horses; only the earlier one, leg 1, is split into 1 + 1, so each
        ' part has 2 points.
        Assert.Equal({1, 1}, tie.Select(Function(p) p.Legs(1).Horses.Count))
        Assert.Equal({2, 2}, tie.Select(Function(p) p.Legs(2).Horses.Count))
    End Sub

    <Fact>
    Public Sub SplittingLeavesSubHundredUnitsAloneAndRefusesUnitsAboveOneVote()
        Dim small = Win5(50, 18, 18, 18, 18, 18)
        ' With a unit under 100 yen the same object comes back unsplit, even at 18^5 points.
        Assert.Same(small, small.SplitForLimits().Single())
        ' When the unit alone exceeds one vote's cap, no split can fit, so it throws.
        Assert.Throws(Of InvalidOperationException)(Sub() Win5(1000100, 1, 1, 1, 1, 1).SplitForLimits())
    End Sub

    ' ---- WIN5 guard and ledger ----

    <Theory>
    <InlineData(LedgerStatus.Confirmed, True)>
    <InlineData(LedgerStatus.Unknown, True)>
    <InlineData(LedgerStatus.Failed, False)>
    Public Sub TheSameWin5OrderIsBlockedOnlyWhenAnEarlierOneCountsAsSpent(status As LedgerStatus, blocked As Boolean)
        ' o has 2 horses in its second leg, while the earlier 1-point order is stored under o's
        ' fingerprint, so only the fingerprint links them.
        Dim o = Win5(100, 1, 2, 1, 1, 1)
        ' Parts of a split order are recorded under the parent's fingerprint.
        Dim earlier = Win5LedgerEntry.FromOrder(Win5(100, 1, 1, 1, 1, 1), False, status, Now, o.Fingerprint)
        Dim warnings = Win5Guard.Check(o, Targets(), New PurchaseSettings(), Now, {earlier})
        Assert.Equal(blocked, warnings.Contains("同じ WIN5 の買い目を、今日すでに購入しています（購入記録を確かめてください）"))
        ' A different 3-point order gets no warnings at all, so default settings pass every other
        ' check here.
        Assert.Empty(Win5Guard.Check(Win5(100, 1, 3, 1, 1, 1), Targets(), New PurchaseSettings(), Now, {earlier}))
    End Sub

    <Fact>
    Public Sub Win5GuardChecksEachLegBeforeLimitsDeadlineAndDuplicates()
        Dim t = Targets()
        t(1).Status = RaceSaleStatus.Cancelled
        t(2).HorseCount = 10
        t(3).Horses = {New HorseEntry With {.Number = 1, .Scratched = True}, New HorseEntry With {.Number = 2}}.ToList()
        ' Leg 0 now points at another race, t(1) is cancelled, 12 horses go into a 10-runner race,
        ' and horse 1 is scratched; 24 points over a limit of 1 and an hour past the deadline
        ' would otherwise also warn.
        Dim o = Win5(100, 1, 1, 12, 2, 1)
        o.Legs(0).Race = New RaceKey(Day, 6, 1)
        Dim w = Win5Guard.Check(o, t, New PurchaseSettings With {.MaxPointsPerOrder = 1}, Now.AddHours(1))
        ' Limits and the (passed) deadline are not looked at while a leg is wrong.
        Assert.Collection(w, Sub(x) Assert.Equal("1レース目（阪神9R）の対象レースが変わりました。画面を開き直してください", x),
                          Sub(x) Assert.EndsWith("（東京10R）は中止です", x),
                          Sub(x) Assert.EndsWith("は10頭立てです。出走しない馬番が入っています（11・12）", x),
                          Sub(x) Assert.EndsWith("に取消・除外の馬が入っています（1番）", x))
    End Sub

    <Fact>
    Public Sub Win5GuardChecksLimitsAndTheFirstLegDeadline()
        Dim settings As New PurchaseSettings With {.MaxPointsPerOrder = 4, .MaxPerRaceYen = 300, .DeadlineMarginSeconds = 60}
        ' 5 points exceed 4, 500 yen exceeds 300, and 45 seconds remain inside the 60-second
        ' margin.
        Dim w = Win5Guard.Check(Win5(100, 5, 1, 1, 1, 1), Targets(), settings, Now.AddMinutes(30).AddSeconds(-45))
        Assert.Collection(w, Sub(x) Assert.StartsWith("点数が上限を超えています（5点 > 4点", x),
                          Sub(x) Assert.StartsWith("1回の購入の上限を超えます（500円 > 上限300円", x),
                          Sub(x) Assert.EndsWith("の60秒前を過ぎています（残り45秒）", x))
        ' 3 points and 300 yen sit at or under the limits, and exactly 60 seconds left is not
        ' flagged.
        Assert.Empty(Win5Guard.Check(Win5(100, 3, 1, 1, 1, 1), Targets(), settings, Now.AddMinutes(29)))
    End Sub

    <Fact>
    Public Sub Win5LedgerKeepsTheLastLinePerOrderUnderTheRaceDay()
        Dim ledger As New Win5Ledger(_dir)
        Dim o = Win5(100, 2, 1, 1, 1, 1)
        ' Recorded after midnight, yet the entry is filed under the race's day, so the recorded
        ' date's query is empty.
        Dim recordedNextDay = Day.AddDays(1).AddHours(1)
        ledger.Append(Win5LedgerEntry.FromOrder(o, False, LedgerStatus.Unknown, recordedNextDay))
        File.AppendAllText(ledger.FilePath(Day), "garbage" & Environment.NewLine)
        ledger.Append(Win5LedgerEntry.FromOrder(o, False, LedgerStatus.Confirmed, recordedNextDay.AddMinutes(1)))
        Dim e = ledger.Entries(Day).Single()
        Assert.Equal(LedgerStatus.Confirmed, e.Status)
        Assert.Equal(o.Fingerprint, e.Fingerprint)
        Assert.Equal(2L, e.Points)
        Assert.Empty(ledger.Entries(recordedNextDay))
    End Sub
End Class
