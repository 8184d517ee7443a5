Option Strict On
Option Explicit On

Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase

Namespace Purchase

    ''' <summary>
    ''' Which combinations of a settled race a bought ticket hits. The rule: the same bet type and
    ''' the same number set, read from that race's OWN payout grid. Each hit carries the bought
    ''' combination that matched and its return.
    ''' </summary>
    Public Module BetHits

        ''' <summary>
        ''' The combinations <paramref name="entry"/> bought that <paramref name="result"/> actually
        ''' paid out. Each carries the bought combination and the return (payout × unit / 100, whole
        ''' yen). Unordered types compare number SETS: a reversed trio still wins. Payout lines of
        ''' another bet type are ignored.
        ''' </summary>
        Public Function Find(entry As LedgerEntry,
                             result As RaceResult) As IReadOnlyList(Of (Combination As String,
                                                                        PayoutYen As Long))
            Dim hits As New List(Of (Combination As String, PayoutYen As Long))
            ' A missing result, or an entry that does not track results, yields an empty list
            ' rather than Nothing.
            If result Is Nothing OrElse Not entry.TracksResult Then Return hits
            For Each p In result.Payouts.
                Where(Function(x) x.BetType = entry.BetType AndAlso x.PayoutYen > 0)
                Dim key = NumbersKey(entry.BetType, p.Combination)
                Dim mine = entry.Combinations.
                    FirstOrDefault(Function(c) NumbersKey(entry.BetType, c) = key)
                ' The multiply is done in Long before the integer division, so the result is whole
                ' yen, truncated. A 355 payout on a 150 yen unit gives 53250 \ 100 = 532.
                If mine IsNot Nothing Then hits.Add((mine, CLng(p.PayoutYen) * CLng(entry.UnitYen) \ 100))
            Next
            Return hits
        End Function

        ' The combination written as its horse numbers — hyphen- or equals-separated — with the
        ' grammar applied: an unordered type is a SET (card order is immaterial), an ordered one
        ' keeps its slot order.
        Private Function NumbersKey(bt As BetType, combination As String) As String
            Dim nums As New List(Of Integer)
            For Each part In If(combination, "").Split({"-"c, "="c},
                StringSplitOptions.RemoveEmptyEntries)
                Dim n As Integer
                ' If any part is not a number, the whole raw string becomes the key. Such a
                ' combination matches only an identical payout string.
                If Not Integer.TryParse(part.Trim(), n) Then Return If(combination, "")
                nums.Add(n)
            Next
            ' On an unordered type "3=1" becomes "1-3" and matches a bought "1-3". An ordered type
            ' keeps "3-1" distinct from "1-3".
            If Not BetTypeInfo.IsOrdered(bt) Then nums.Sort()
            Return String.Join("-", nums)
        End Function

    End Module

End Namespace
