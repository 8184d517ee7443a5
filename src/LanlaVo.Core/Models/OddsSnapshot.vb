Option Strict On
Option Explicit On

Namespace Models
''' <summary>ある時点の 1 レース 1 式別のオッズ（組番 → オッズ）。</summary>
Public NotInheritable Class OddsSnapshot
    Public ReadOnly Property Race As RaceKey
    Public ReadOnly Property BetType As BetType
    Public ReadOnly Property FetchedAt As Date
    Public ReadOnly Property State As OddsPageState
    ''' <summary>サイトの「H時M分現在」。確定後などは Nothing。</summary>
    Public ReadOnly Property SiteUpdatedAt As TimeSpan?
    Public ReadOnly Property Values As IReadOnlyDictionary(Of String, OddsValue)

    Public Sub New(race As RaceKey, betType As BetType, fetchedAt As Date, state As OddsPageState,
                   siteUpdatedAt As TimeSpan?, values As IReadOnlyDictionary(Of String, OddsValue))
        _Race = race
        _BetType = betType
        _FetchedAt = fetchedAt
        _State = state
        _SiteUpdatedAt = siteUpdatedAt
        ' A Nothing dictionary becomes an empty one, so Values is never Nothing.
        _Values = If(values, New Dictionary(Of String, OddsValue)())
    End Sub

    ''' <summary>
    ''' オッズの低い順に人気を付けた一覧。同じオッズは同じ人気。オッズの無い組番は人気 0 で末尾。
    ''' </summary>
    Public Function Ranked() As IReadOnlyList(Of RankedOdds)
        ' Equal odds are ordered by BetTypeInfo.CombinationOrder, so ties keep a fixed order by
        ' combination.
        Dim avail = Values.Where(Function(kv) kv.Value.IsAvailable).
            OrderBy(Function(kv) kv.Value.Value).ThenBy(Function(kv) BetTypeInfo.CombinationOrder(kv.Key)).ToList()
        Dim list As New List(Of RankedOdds)
        For i = 0 To avail.Count - 1
            ' Equal odds reuse the previous entry's popularity, and the next distinct odds take
            ' position i + 1: odds 2.0, 3.5, 3.5, 5.0 get 1, 2, 2, 4. list(i - 1) lines up with
            ' avail(i - 1) because only available entries have been added so far.
            Dim pop = If(i > 0 AndAlso avail(i).Value.Value = avail(i - 1).Value.Value, list(i - 1).Popularity, i + 1)
            list.Add(New RankedOdds With {.Combination = avail(i).Key, .Odds = avail(i).Value, .Popularity = pop})
        Next
        ' Unavailable combinations follow in the dictionary's own order.
        For Each kv In Values.Where(Function(x) Not x.Value.IsAvailable)
            list.Add(New RankedOdds With {.Combination = kv.Key, .Odds = kv.Value, .Popularity = 0})
        Next
        Return list
    End Function

    ''' <summary>組番とオッズがすべて同じか。</summary>
    Public Function HasSameValues(other As OddsSnapshot) As Boolean
        ' Equal counts, plus every key being found, mean the two key sets match.
        If other Is Nothing OrElse other.Values.Count <> Values.Count Then Return False
        For Each kv In Values
            Dim o As OddsValue
            If Not other.Values.TryGetValue(kv.Key, o) Then Return False
            ' Only each combination's Low and High are compared; Race, BetType, the times and
            ' State are ignored.
            If Not SameNumber(o.Low, kv.Value.Low) OrElse Not SameNumber(o.High, kv.Value.High) Then Return False
        Next
        Return True
    End Function

    Private Shared Function SameNumber(a As Double, b As Double) As Boolean
        ' NaN never equals NaN, so here two NaNs are treated as the same number.
        Return a = b OrElse (Double.IsNaN(a) AndAlso Double.IsNaN(b))
    End Function
End Class
End Namespace
