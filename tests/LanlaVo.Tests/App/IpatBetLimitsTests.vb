''' <summary>The 255-point and 1,000,000-yen limits of one IPAT submission and the column split that keeps to them.</summary>
Public Class IpatBetLimitsTests

    <Fact>
    Public Sub PointsASubmissionHoldsFollowTheUnitAndRefuseAPointOverTheYenLimit()
        ' Units of 0 and 10 both give the 255-point cap. 5000 units is 500,000 yen a point, so
        ' 1,000,000 / 500,000 allows only 2 points. A unit therefore counts hundreds of yen.
        Assert.Equal(255, IpatBetLimits.MaxPointsFor(0))
        Assert.Equal(255, IpatBetLimits.MaxPointsFor(10))
        Assert.Equal(2, IpatBetLimits.MaxPointsFor(5000))
        ' 10001 units is 1,000,100 yen for one point, already over the limit. MaxPointsFor throws
        ' instead of returning 0, and its message quotes that amount.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() IpatBetLimits.MaxPointsFor(10001))
        Assert.Contains("1,000,100円", ex.Message)
    End Sub

    <Fact>
    Public Sub CombosSkipRepeatedHorsesAndOrderlessRepeats()
        ' Ordered, the pairs from {1,2} x {1,2} give 1-1-3 and 2-2-3, which repeat a horse and are
        ' dropped. That leaves 1-2-3 and 2-1-3.
        Assert.Equal({"1-2-3", "2-1-3"}, IpatBetLimits.EnumerateCombos(True, {1, 2}, {1, 2}, {3}))
        ' Without order, 1-2-3 and 2-1-3 are the same set of horses, so only the first is kept.
        Assert.Equal({"1-2-3"}, IpatBetLimits.EnumerateCombos(False, {1, 2}, {1, 2}, {3}))
        ' The 8 repeated in the first column adds nothing, so the count is 8 x 7 x 6 = 336.
        Assert.Equal(336, IpatBetLimits.CountPoints(True, {1, 2, 3, 4, 5, 6, 7, 8, 8}, {1, 2, 3, 4, 5, 6, 7, 8}, {1, 2, 3, 4, 5, 6, 7, 8}))
    End Sub

    ''' <summary>Ordered: 8 x 8 x 10 horses, 406 points. Orderless: the 13-horse box, 286 points.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub FormationOverTheLimitSplitsIntoPlansCoveringItOnce(ordered As Boolean)
        Dim all = Enumerable.Range(1, If(ordered, 10, 13)).ToArray()
        Dim first = If(ordered, {1, 2, 3, 4, 5, 6, 7, 8}, all)
        Dim second = first
        Dim whole = IpatBetLimits.EnumerateCombos(ordered, first, second, all)
        Dim plans = IpatBetLimits.BuildFormationPlans(ordered, first, second, all, 1)
        ' Both shapes are over 255 points, so they must split.
        Assert.True(plans.Count > 1)
        Assert.All(plans, Sub(p) Assert.InRange(p.Points, 1, 255))
        ' Re-enumerating each plan's columns checks two things. The equal count shows that no
        ' combination falls in two plans. The equal set shows that none is lost.
        Dim covered = plans.SelectMany(Function(p) IpatBetLimits.EnumerateCombos(ordered, p.Col1, p.Col2, p.Col3)).ToList()
        Assert.Equal(whole.Count, covered.Count)
        Assert.True(New HashSet(Of String)(whole).SetEquals(covered))
        ' Each plan's Points must equal the number of combinations it enumerates.
        Assert.Equal(whole.Count, plans.Sum(Function(p) p.Points))
    End Sub

    <Fact>
    Public Sub BoxThatFitsOneSubmissionGivesOnePlan()
        ' A 6-horse ordered box is 6 x 5 x 4 = 120 points, under 255, so one plan is enough.
        Assert.Equal(120, Assert.Single(IpatBetLimits.BuildBoxPlans(True, {1, 2, 3, 4, 5, 6}, 1)).Points)
        ' An 8-horse box is 336 points, over 255, so it splits, but the plans still add up to 336.
        Assert.Equal(336, IpatBetLimits.BuildBoxPlans(True, {1, 2, 3, 4, 5, 6, 7, 8}, 1).Sum(Function(p) p.Points))
    End Sub
End Class
