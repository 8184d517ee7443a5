' Models for a settled race result: one finishing-order row per runner, one payout row per bet
' type and combination, and a RaceResult that holds both lists. Lookups on RaceResult filter the
' payout list by bet type. OrderText prefers the top-three horse numbers taken from the finishers
' and falls back to the trifecta combination. Race, OrderText and Winner are computed on each read
' and marked JsonIgnore, so JSON carries only the stored fields.
Imports System.Text.Json.Serialization

Namespace Models

''' <summary>1着〜N着の1行。Position は "1" "2" ... または "取消"・"競走中止"。</summary>
Public NotInheritable Class FinisherEntry
    Public Property Position As String = ""
    Public Property Number As Integer
    Public Property Bracket As Integer
    Public Property Name As String = ""
    Public Property Jockey As String = ""
    Public Property Time As String = ""
    Public Property Margin As String = ""
    Public Property Popularity As Integer
End Class

''' <summary>払戻行。Combination は "5-6-15" や "4=5" など（same-pair="="）。</summary>
Public NotInheritable Class PayoutEntry
    Public Property BetType As BetType
    Public Property Combination As String = ""
    Public Property PayoutYen As Integer
    Public Property Popularity As Integer
End Class

''' <summary>
''' 確定後のレース結果（着順と払戻）。
''' </summary>
Public NotInheritable Class RaceResult
    Public Property RaceDate As Date
    Public Property PlaceCode As Integer
    Public Property RaceNo As Integer
    Public Property IsDetailed As Boolean
    Public Property Finishers As New List(Of FinisherEntry)
    Public Property Payouts As New List(Of PayoutEntry)
    Public Property ReturnedNumbers As New List(Of Integer)
    Public Property Note As String = ""

    <JsonIgnore>
    Public ReadOnly Property Race As RaceKey
        Get
            ' Built fresh from the three stored fields on every read, so it cannot drift from
            ' them.
            Return New RaceKey(RaceDate, PlaceCode, RaceNo)
        End Get
    End Property

    Public Function PayoutOf(bt As BetType) As PayoutEntry
        ' When several rows share a bet type, only the first in list order is returned; Nothing if
        ' none match.
        Return Payouts.FirstOrDefault(Function(p) p.BetType = bt)
    End Function

    Public Function PayoutsOf(bt As BetType) As IReadOnlyList(Of PayoutEntry)
        Return Payouts.Where(Function(p) p.BetType = bt).ToList()
    End Function

    ''' <summary>その式別の払戻の組番（複数あれば " / " でつなぐ）。無ければ空文字。</summary>
    Public Function OrderTextOf(bt As BetType) As String
        ' With no matching rows, Join gives an empty string; rows "4-5" and "4-6" give "4-5 /
        ' 4-6".
        Return String.Join(" / ", PayoutsOf(bt).Select(Function(p) p.Combination))
    End Function

    ''' <summary>上位3頭の馬番（例 "5-6-15"）。揃わなければ3連単の組番、それも無ければ空文字。</summary>
    <JsonIgnore>
    Public ReadOnly Property OrderText As String
        Get
            ' Positions 1, 2 and 3 with numbers 5, 6 and 15 give "5-6-15". A missing or shared
            ' position makes the count differ from 3 and forces the fallback.
            Dim top3 = Finishers.
                Where(Function(f) f.Position = "1" OrElse f.Position = "2" OrElse f.Position = "3").
                OrderBy(Function(f) f.Position).Select(Function(f) f.Number).ToList()
            If top3.Count = 3 Then Return String.Join("-", top3)
            Dim tri = PayoutOf(BetType.Trifecta)
            Return If(tri Is Nothing, "", tri.Combination)
        End Get
    End Property

    <JsonIgnore>
    Public ReadOnly Property Winner As FinisherEntry
        Get
            ' Nothing when no row has Position "1", for example before finishers are filled.
            Return Finishers.FirstOrDefault(Function(f) f.Position = "1")
        End Get
    End Property
End Class

End Namespace
