Option Strict On
Option Explicit On

Imports LanlaVo.Core.Models

Namespace Monitoring

    ''' <summary>One change: the combination, its current odds, and the percentage change (positive = rises, negative = drops).</summary>
    Public Structure ChangeSample
        Public Property Combination As String
        Public Property Odds As Double
        Public Property ChangePct As Double
    End Structure

    ''' <summary>
    ''' One row of the top movers display, pre-computed from the series once.
    ''' </summary>
    Public NotInheritable Class TopMoverRow

        Public Property Popularity As Integer
        Public Property Combination As String = ""
        ''' <summary>The current (destination) odds.</summary>
        Public Property Odds As OddsValue
        ''' <summary>vs the immediately-previous interval.</summary>
        Public Property PrevPct As Double = Double.NaN
        ''' <summary>vs ~5 minutes ago (latest snapshot at or before now − 5 min).</summary>
        Public Property FiveMinPct As Double = Double.NaN
        ''' <summary>vs the series' earliest snapshot with a value.</summary>
        Public Property StartPct As Double = Double.NaN
        ''' <summary>The basis-resolved change used for ranking.</summary>
        Public Property TopPct As Double = Double.NaN
        ''' <summary>The shared top-N rank (1-based, biggest drop = 1); 0 when outside the set.</summary>
        Public Property TopRank As Integer
    End Class

    Public Module TopMovers

        ''' <summary>
        ''' The popularity-ordered rows of <paramref name="series"/>(<paramref name="index"/>) with
        ''' all baselines, resolved basis and shared top ranking.
        ''' </summary>
        Public Function BuildRows(series As IReadOnlyList(Of OddsSnapshot),
                                  index As Integer,
                                  settings As MoverThresholds) As IReadOnlyList(Of TopMoverRow)
            Dim cur = series(index)
            ' At index 0 there is no previous snapshot, so PrevPct comes out NaN. StartPct is NaN
            ' there too because first is cur.
            Dim prev = If(index > 0, series(index - 1), Nothing)
            ' The snapshot at or before five minutes before now (series is fetch-ascending).
            Dim fiveMinAgo As Date = cur.FetchedAt.AddMinutes(-5)
            Dim atFive As OddsSnapshot = Nothing
            ' Walks back from the current index. The series ascends by fetch time, so the first
            ' match is the latest snapshot at or before five minutes ago. If no snapshot is that
            ' old, atFive stays Nothing and FiveMinPct is NaN.
            For i = index To 0 Step -1
                If series(i).FetchedAt <= fiveMinAgo Then
                    atFive = series(i)
                    Exit For
                End If
            Next
            Dim first = series(0)

            Dim rows As New List(Of TopMoverRow)
            For Each r In cur.Ranked()
                Dim row As New TopMoverRow With {
                    .Popularity = r.Popularity, .Combination = r.Combination, .Odds = r.Odds,
                    .PrevPct = PctFrom(prev, r),
                    .FiveMinPct = If(atFive Is Nothing OrElse atFive Is cur, Double.NaN, PctFrom(atFive, r)),
                    .StartPct = If(first Is cur, Double.NaN, PctFrom(first, r))
                }
                Select Case settings.TopBasis
                    Case TopMoverBasis.SinceStart
                        row.TopPct = row.StartPct
                    Case TopMoverBasis.Previous
                        row.TopPct = row.PrevPct
                    Case Else
                        ' The default basis uses the five-minute change and falls back to the
                        ' change since start while no snapshot is five minutes old yet.
                        row.TopPct = If(Double.IsNaN(row.FiveMinPct), row.StartPct, row.FiveMinPct)
                End Select
                rows.Add(row)
            Next

            ' ONE ranking feeds BOTH badges and BOTH row lists.
            Dim ranks = RankDrops((From r In rows Where r.Odds.IsAvailable Select New ChangeSample With {
                .Combination = r.Combination, .Odds = r.Odds.Value, .ChangePct = r.TopPct}),
                settings.TopCount, settings.MaxOdds, settings.TopMinDropPct)
            For Each row In rows
                Dim rank As Integer
                ' Rows outside the top set, including those with unavailable odds, keep rank 0.
                row.TopRank = If(ranks.TryGetValue(row.Combination, rank), rank, 0)
            Next
            Return rows
        End Function

        Private Function PctFrom(baseline As OddsSnapshot, r As RankedOdds) As Double
            ' NaN marks a missing baseline or an unavailable value at either end. RankDrops
            ' filters NaN out, so such rows never get a rank.
            If baseline Is Nothing OrElse Not r.Odds.IsAvailable Then Return Double.NaN
            Dim before As OddsValue
            If Not baseline.Values.TryGetValue(r.Combination, before) OrElse Not before.IsAvailable Then Return Double.NaN
            Return MoverMath.ChangePct(before.Value, r.Odds.Value)
        End Function

        ''' <summary>
        ''' Ranks change candidates for the TOP badge. A candidate needs odds within maxOdds and a drop
        ''' of at least minDropPct; the candidate ORDER is ascending (biggest drop first, ties by lower
        ''' odds), ranked 1..topCount by that order. Only combinations within the top count are
        ''' returned (rank 1..N).
        ''' </summary>
        Public Function RankDrops(samples As IEnumerable(Of ChangeSample),
                                  topCount As Integer,
                                  maxOdds As Double, minDropPct As Double) As IReadOnlyDictionary(Of String, Integer)
            ' Drops are negative, so a minimum drop of 10 admits only changes of -10 or lower.
            ' Ascending order puts the deepest drop first, ties go to the lower odds, and a
            ' negative topCount takes nothing.
            Dim candidates = samples.
                Where(Function(s) Not Double.IsNaN(s.ChangePct) AndAlso Not Double.IsNaN(s.Odds) AndAlso
                                  s.Odds > 0 AndAlso s.Odds <= maxOdds AndAlso s.ChangePct <= -minDropPct).
                OrderBy(Function(s) s.ChangePct).
                ThenBy(Function(s) s.Odds).
                Take(Math.Max(0, topCount)).
                ToList()
            Dim result As New Dictionary(Of String, Integer)
            For i = 0 To candidates.Count - 1
                ' A combination that appears twice keeps the rank of its later, lower position.
                result(candidates(i).Combination) = i + 1
            Next
            Return result
        End Function

    End Module

End Namespace
