' Holds one editable three-column formation preset. It has a bet type, a name that Complete uses
' to match it to a default slot, and three popularity-range strings that PopularityFormation
' parses and resolves.
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 推奨機能2: 3連単・3連複用の「人気ベースの3列定型」。
    ''' 着順表現（1着/2着/3着 または 1頭目/2頭目/3頭目）ごとに人気レンジを指定し、
    ''' 買い目を作る時に単勝オッズの人気から馬番号に解決する。
    ''' </summary>
    Public NotInheritable Class FormationPreset
        Public Property BetType As BetType = BetType.Trifecta
        Public Property Name As String = ""
        ' 各列の人気入力（例: "1-3" / "4" / "1-3,6-7" / "1,3,5-8"）
        Public Property First As String = ""
        Public Property Second As String = ""
        Public Property Third As String = ""
    End Class

End Namespace
