' Holds one WIN5 race and its chosen horse numbers; the SortedSet keeps them ascending and without
' duplicates.
Option Strict On
Option Explicit On
Imports LanlaVo.Core.Models

Namespace Purchase
''' <summary>WIN5 の 1 レース分 = そのレースで選んだ馬の集合。</summary>
Public NotInheritable Class Win5Leg
    Public Property Race As RaceKey

    ''' <summary>選んでいる馬番。</summary>
    Public Property Horses As New SortedSet(Of Integer)

    ''' <summary>同じレースの写しを作る。horses を渡せばその馬番を、省けば今の馬番を引き継ぐ。</summary>
    Public Function Clone(Optional horses As IEnumerable(Of Integer) = Nothing) As Win5Leg
        Dim c As New Win5Leg With {.Race = Race}
        ' Falls back to the current horses only when horses is Nothing; an empty list gives an
        ' empty copy.
        For Each h In If(horses, Me.Horses) : c.Horses.Add(h) : Next
        Return c
    End Function
End Class
End Namespace
