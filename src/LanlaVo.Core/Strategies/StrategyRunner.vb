' Holds the per-horse values that condition checks and bet expansion read. Missing values have
' distinct markers: NaN for odds and burden, 0 for popularity, an empty string for text fields,
' and Nothing for the weight change.
Namespace Strategies

    ''' <summary>
    ''' 条件判定・買い目展開に渡す1頭ぶんのデータ。
    ''' </summary>
    Public NotInheritable Class StrategyRunner

        ''' <summary>
        ''' The Integer fields default to 0 when unset, unlike the Double fields, which start as
        ''' NaN.
        ''' </summary>
        Public Property Number As Integer

        ''' <summary>枠番</summary>
        Public Property Bracket As Integer

        ''' <summary>馬名</summary>
        Public Property Name As String = ""

        ''' <summary>単勝の人気順位。確定前、未取得は 0</summary>
        Public Property Popularity As Integer

        ''' <summary>単勝オッズ。確定前、未取得は NaN</summary>
        Public Property WinOdds As Double = Double.NaN

        ''' <summary>複勝オッズの下限。未取得は NaN</summary>
        Public Property PlaceMin As Double = Double.NaN

        ''' <summary>複勝オッズの上限。未取得は NaN</summary>
        Public Property PlaceMax As Double = Double.NaN

        ''' <summary>性別。牡 / 牝 / セ。未取得は空</summary>
        Public Property Sex As String = ""

        ''' <summary>馬齢</summary>
        Public Property Age As Integer

        ''' <summary>騎手名</summary>
        Public Property Jockey As String = ""

        ''' <summary>調教師名</summary>
        Public Property Trainer As String = ""

        ''' <summary>斤量</summary>
        Public Property Burden As Double = Double.NaN

        ''' <summary>馬体重</summary>
        Public Property BodyWeight As Integer

        ''' <summary>馬体重の増減（kg）。不明は Nothing</summary>
        Public Property BodyWeightDelta As Integer?
    End Class

End Namespace
