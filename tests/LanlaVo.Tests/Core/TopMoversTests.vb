Imports LanlaVo.Core.Monitoring

Public Class TopMoversTests
    Private Shared ReadOnly Race As New RaceKey(New Date(2024, 4, 6), 6, 11)
    Private Shared ReadOnly T0 As New Date(2024, 4, 6, 15, 0, 0)

    ''' <summary>A win snapshot at T0 + minutes; values are odds of horses 1, 2, 3…, NaN = no odds.</summary>
    Private Shared Function Snap(minutes As Integer, ParamArray odds As Double()) As OddsSnapshot
        Dim values As New Dictionary(Of String, OddsValue)
        For i = 0 To odds.Length - 1
            values((i + 1).ToString()) = If(Double.IsNaN(odds(i)), OddsValue.Unavailable, New OddsValue(odds(i), odds(i)))
        Next
        Return New OddsSnapshot(Race, BetType.Win, T0.AddMinutes(minutes), OddsPageState.Live, Nothing, values)
    End Function

    Private Shared Function Ranks(rows As IEnumerable(Of TopMoverRow)) As String
        Return String.Join(" ", rows.OrderBy(Function(r) CInt(r.Combination)).Select(Function(r) $"{r.Combination}:{r.TopRank}"))
    End Function

    ''' <summary>
    ''' Horse 1 drops most over the last five minutes, horse 2 since the start, horse 3 since the
    ''' previous reading. The last reading repeats the one before and is not stored.
    ''' </summary>
    <Theory>
    <InlineData(TopMoverBasis.FiveMinutes, 3, "1:1 2:0 3:2")>
    <InlineData(TopMoverBasis.SinceStart, 3, "1:2 2:1 3:3")>
    <InlineData(TopMoverBasis.Previous, 3, "1:0 2:0 3:1")>
    <InlineData(TopMoverBasis.FiveMinutes, 1, "1:0 2:1 3:0")>
    Public Sub BasisChoosesTheBaselineOfTheRanking(basis As TopMoverBasis, index As Integer, expected As String)
        Dim store As New OddsHistoryStore()
        For Each s In {Snap(0, 10, 20, 5), Snap(3, 10, 10, 5), Snap(6, 6, 10, 5), Snap(8, 6, 10, 4), Snap(9, 6, 10, 4)}
            store.Add(s)
        Next
        Dim series = store.Series(Race, BetType.Win)
        Assert.Equal(4, series.Count)
        ' At index 1 (3 minutes in) no reading is five minutes old, so the start is used.
        Dim rows = TopMovers.BuildRows(series, index, New MoverThresholds With {.TopBasis = basis})
        Assert.Equal(expected, Ranks(rows))
    End Sub

    <Fact>
    Public Sub RankingKeepsCheapDeepDropsUpToTheTopCount()
        ' Horse 2 drops 50 % but is above the odds cap; horse 3 drops only 2 %; horse 6 rises;
        ' horses 1 and 4 tie at -10 %, the cheaper first; horse 7 lost its odds.
        Dim series = {Snap(0, 10, 300, 10, 20, 8, 5, 10), Snap(1, 9, 150, 9.8, 18, 4, 6, Double.NaN)}
        Dim settings As New MoverThresholds With {.TopBasis = TopMoverBasis.Previous, .MaxOdds = 100, .TopMinDropPct = 3, .TopCount = 4}
        Dim rows = TopMovers.BuildRows(series, 1, settings)
        Assert.Equal("1:2 2:0 3:0 4:3 5:1 6:0 7:0", Ranks(rows))
        Assert.Equal(-10, rows.Single(Function(r) r.Combination = "1").TopPct, 6)

        settings.TopCount = 2
        Assert.Equal("1:2 2:0 3:0 4:0 5:1 6:0 7:0", Ranks(TopMovers.BuildRows(series, 1, settings)))
    End Sub
End Class
