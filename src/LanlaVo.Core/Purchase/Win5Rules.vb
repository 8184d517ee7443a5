' Picks a day's five WIN5 target races and gives the deadline of the first one. Deadline reads
' element 0 of the list TargetRaces returns, which is leg 1 because the legs are sorted.
Option Strict On
Option Explicit On
Imports LanlaVo.Core.Models

Namespace Purchase
Public Module Win5Rules
    Public Const LegCount As Integer = 5
    ''' <summary>1 件の投票にできる上限額(円)。</summary>
    Public Const MaxYenPerSubmission As Long = 1_000_000

    ''' <summary>指定日の WIN5 対象 5 レース(枠内 1〜5 の各 1)を、その枠の先頭を
    ''' 採用して返す。揃わなければ空配列。</summary>
    Public Function TargetRaces(races As IEnumerable(Of RaceInfo), day As Date) As IReadOnlyList(Of RaceInfo)
        ' Drops null races, other dates and legs outside 1–5. Legs are then sorted so index 0 is
        ' leg 1, and a repeated leg keeps its first race.
        Dim list = (If(races, Enumerable.Empty(Of RaceInfo)())).
                   Where(Function(r) r IsNot Nothing AndAlso
                                     r.Key.RaceDate.Date = day.Date AndAlso
                                     r.Win5Leg >= 1 AndAlso r.Win5Leg <= LegCount).
                   GroupBy(Function(r) r.Win5Leg).OrderBy(Function(g) g.Key).
                   Select(Function(g) g.First()).ToList()
        ' With only four legs, for example when leg 3 is missing, an empty array is returned
        ' instead of a partial list.
        Return If(list.Count = LegCount, list, CType(Array.Empty(Of RaceInfo)(), IReadOnlyList(Of RaceInfo)))
    End Function

    ''' <summary>対象の先頭レースの締切時刻。対象が無ければ Nothing。</summary>
    Public Function Deadline(targets As IReadOnlyList(Of RaceInfo)) As Date?
        ' Nothing or an empty list, such as a failed TargetRaces result, gives Nothing.
        Return If(targets Is Nothing OrElse targets.Count = 0, CType(Nothing, Date?), targets(0).Deadline)
    End Function
End Module
End Namespace
