Imports LanlaVo.Core.Purchase

Public Class PurchaseGuardTests
    ''' <summary>
    ''' The guard's clock stands still at Now, so Race(secondsLeft) fixes the time left to the
    ''' second.
    ''' </summary>
    Private Shared ReadOnly Now As New Date(2026, 4, 5, 15, 0, 0)
    Private Shared ReadOnly Key As New RaceKey(Now, 6, 11)

    ''' <summary>
    ''' Defaults to an open race with 600 s left, well past the 90 s margin the deadline test shows.
    ''' </summary>
    Private Shared Function Race(Optional secondsLeft As Double = 600, Optional status As RaceSaleStatus = RaceSaleStatus.OnSale) As RaceInfo
        Return New RaceInfo With {.Key = Key, .Deadline = Now.AddSeconds(secondsLeft), .TimeKnown = True, .Status = status}
    End Function

    ''' <summary>
    ''' With no combos the order has an empty list, which the no-combinations test uses.
    ''' </summary>
    Private Shared Function Order(bt As BetType, unitYen As Integer, ParamArray combos As String()) As BetOrder
        Dim o As New BetOrder With {.Race = Key, .BetType = bt, .UnitYen = unitYen}
        o.Combinations.AddRange(combos)
        Return o
    End Function

    Private Shared Function Guard(Optional settings As PurchaseSettings = Nothing) As PurchaseGuard
        Return New PurchaseGuard(If(settings, New PurchaseSettings()), New ManualClock(Now))
    End Function

    ''' <summary>
    ''' A missing race falls back to Race(), so the missing-race case calls Check directly; with
    ''' balance left Nothing the tests get no balance reason.
    ''' </summary>
    Private Shared Function Reasons(orders As BetOrder(), Optional race As RaceInfo = Nothing, Optional balance As Integer? = Nothing,
                                    Optional settings As PurchaseSettings = Nothing) As List(Of String)
        Return Guard(settings).CheckBatch(orders, If(race, PurchaseGuardTests.Race()), balance).Reasons
    End Function

    <Fact>
    Public Sub AWellFormedOrderInTimeAndWithinLimitsIsAllowed()
        Dim r = Guard().Check(Order(BetType.Trio, 100, "1=2=3", "1=2=4"), Race(), 1000)
        Assert.True(r.Allowed, String.Join(" / ", r.Reasons))
    End Sub

    <Fact>
    Public Sub NoOrdersIsRefusedWithOnlyThatReason()
        ' With no orders only this one reason comes back, even though the race is Nothing too.
        Dim r = Guard().CheckBatch(New BetOrder() {}, Nothing)
        Assert.Equal({"買い目がありません"}, r.Reasons)
    End Sub

    <Fact>
    Public Sub AnOrderWithoutCombinationsIsRefused()
        Assert.Contains("買い目がありません", Reasons({Order(BetType.Win, 100)}))
    End Sub

    <Theory>
    <InlineData(150)>
    <InlineData(0)>
    Public Sub StakeMustBeAPositiveMultipleOf100(unitYen As Integer)
        ' 0 fails as well, so the stake must be positive, not just divisible by 100.
        Assert.Contains($"1点の金額が100円単位ではありません（{unitYen}円）", Reasons({Order(BetType.Win, unitYen, "1")}))
    End Sub

    <Fact>
    Public Sub TheSameBadStakeInSeveralOrdersIsReportedOnce()
        Dim r = Reasons({Order(BetType.Win, 150, "1"), Order(BetType.Place, 150, "1")})
        Assert.Single(r, Function(x) x.StartsWith("1点の金額が100円単位"))
    End Sub

    <Fact>
    Public Sub AMalformedCombinationIsRefusedAndNamed()
        Assert.Contains("買い目の形式が正しくありません（馬連 2=1）", Reasons({Order(BetType.Quinella, 100, "1=3", "2=1")}))
    End Sub

    <Fact>
    Public Sub OrdersForDifferentRacesCannotBeMixed()
        Dim other = Order(BetType.Win, 100, "2")
        ' The second order is race 12, so it breaks two rules: the batch mixes races, and it
        ' differs from Race()'s key.
        other.Race = New RaceKey(Now, 6, 12)
        Dim r = Reasons({Order(BetType.Win, 100, "1"), other})
        Assert.Contains("別のレースの注文が混ざっています", r)
        Assert.Contains("注文とレース情報が一致しません", r)
    End Sub

    <Fact>
    Public Sub DuplicateCombinationsAcrossOrdersAreRefusedButNotAcrossBetTypes()
        ' Different stakes do not hide the duplicate; only bet type and combination matter.
        Dim dup = Reasons({Order(BetType.Quinella, 100, "1=2"), Order(BetType.Quinella, 200, "1=2")})
        Assert.Contains("同じ買い目が重複しています（馬連 1=2）", dup)

        Dim sameNumbersOtherType = Reasons({Order(BetType.Quinella, 100, "1=2"), Order(BetType.Wide, 100, "1=2")})
        Assert.DoesNotContain(sameNumbersOtherType, Function(x) x.StartsWith("同じ買い目"))
    End Sub

    <Fact>
    Public Sub AtMost500PointsAreAllowedCountedAcrossTheWholeBatch()
        Dim all = BetTypeInfo.AllCombinations(BetType.Trifecta)
        ' The money cap is lifted so 501 points at 100 yen adds no money reason; 300 + 200 = 500
        ' points passes, 300 + 201 fails on the point limit alone.
        Dim settings As New PurchaseSettings With {.MaxPerRaceYen = Integer.MaxValue}
        Dim batch = Function(second As Integer) Reasons({Order(BetType.Trifecta, 100, all.Take(300).ToArray()),
                                                         Order(BetType.Trifecta, 100, all.Skip(300).Take(second).ToArray())}, settings:=settings)
        Assert.Empty(batch(200))
        Assert.Equal({"点数が上限を超えています（501点 > 500点。上限は設定で変えられます）"}, batch(201))
    End Sub

    <Fact>
    Public Sub MissingRaceInformationIsRefused()
        Dim r = Guard().Check(Order(BetType.Win, 100, "1"), Nothing)
        Assert.Equal({"レース情報がありません"}, r.Reasons)
    End Sub

    <Fact>
    Public Sub CancelledAndClosedRacesAreRefused()
        Assert.Contains("レースは中止です", Reasons({Order(BetType.Win, 100, "1")}, Race(status:=RaceSaleStatus.Cancelled)))
        Assert.Contains("発売は終了しています", Reasons({Order(BetType.Win, 100, "1")}, Race(status:=RaceSaleStatus.Closed)))
    End Sub

    <Fact>
    Public Sub TheDeadlineMarginPassesExactlyAndRefusesOneSecondLess()
        Assert.Empty(Reasons({Order(BetType.Win, 100, "1")}, Race(90)))
        Assert.Contains("締切90秒前を過ぎています（残り89秒）", Reasons({Order(BetType.Win, 100, "1")}, Race(89)))
    End Sub

    <Fact>
    Public Sub TheTotalPerPurchaseIsCapped()
        Dim settings As New PurchaseSettings With {.MaxPerRaceYen = 1000}
        ' 2 × 500 = 1,000 yen equals the cap and passes; the extra 100-yen Place order makes
        ' 1,100.
        Assert.Empty(Reasons({Order(BetType.Win, 500, "1", "2")}, settings:=settings))
        Assert.Contains("1回の購入の上限を超えます（1,100円 > 上限1,000円。上限は設定で変えられます）",
                        Reasons({Order(BetType.Win, 500, "1", "2"), Order(BetType.Place, 100, "1")}, settings:=settings))
    End Sub

    <Fact>
    Public Sub AHugeTotalDoesNotOverflowPastTheCap()
        ' 2,000,000,000 yen × 2 points would wrap to a negative Integer.
        Dim r = Reasons({Order(BetType.Win, 2000000000, "1", "2")})
        ' The message shows the full 4,000,000,000, so the total is summed wider than Integer.
        Assert.Contains(r, Function(x) x.StartsWith("1回の購入の上限を超えます（4,000,000,000円"))
    End Sub

    <Fact>
    Public Sub TheBalanceMustCoverTheTotal()
        ' 2 × 100 = 200 yen; a balance of exactly 200 passes.
        Assert.Empty(Reasons({Order(BetType.Win, 100, "1", "2")}, balance:=200))
        Assert.Contains("購入可能額が足りません（199円 < 200円）", Reasons({Order(BetType.Win, 100, "1", "2")}, balance:=199))
    End Sub

    <Fact>
    Public Sub EveryBrokenRuleIsListedNotJustTheFirst()
        ' Five rules break at once: a 150-yen stake, "1" twice, a closed race, 10 s left against
        ' the 90 s margin, and balance 0 against 300 yen.
        Dim r = Reasons({Order(BetType.Win, 150, "1", "1")}, Race(10, RaceSaleStatus.Closed), balance:=0)
        Assert.Equal(5, r.Count)
    End Sub

    <Theory>
    <InlineData(BetType.Win, "1", True)>
    <InlineData(BetType.Win, "18", True)>
    <InlineData(BetType.Win, "19", False)>
    <InlineData(BetType.Win, "01", False)>
    <InlineData(BetType.Win, "1-2", False)>
    <InlineData(BetType.Win, " ", False)>
    <InlineData(BetType.Exacta, "3-1", True)>
    <InlineData(BetType.Exacta, "1=3", False)>
    <InlineData(BetType.Quinella, "1-3", False)>
    <InlineData(BetType.Quinella, "3=1", False)>
    <InlineData(BetType.Quinella, "3=3", False)>
    <InlineData(BetType.BracketQuinella, "3=3", True)>
    <InlineData(BetType.BracketQuinella, "3=9", False)>
    <InlineData(BetType.Trio, "1=3=5", True)>
    Public Sub CombinationGrammar(bt As BetType, combination As String, valid As Boolean)
        ' From the cases: win numbers run 1–18 with no leading zero; exacta joins two with "-",
        ' quinella two different numbers with "=" in rising order; bracket quinella allows a
        ' repeated frame but not 9; trio joins three with "=".
        Assert.Equal(valid, PurchaseGuard.IsValidCombination(bt, combination))
    End Sub
End Class
