' Thresholds for ranking odds movers, plus a percentage-change helper used to measure each move.
Namespace Monitoring

Public NotInheritable Class MoverThresholds
    Public Property MaxOdds As Double = 200
    ''' <summary>上位N件の表示件数。</summary>
    Public Property TopCount As Integer = 10
    ''' <summary>上位件数を選ぶ基準の時間幅。既定は直近5分。</summary>
    Public Property TopBasis As TopMoverBasis = TopMoverBasis.FiveMinutes
    ''' <summary>上位N件で下落として扱う下落率のしきい値（%）。</summary>
    Public Property TopMinDropPct As Double = 3
End Class

Public Module MoverMath
    ''' <summary>前回→今回のオッズの変動率（%）。上昇が正、下落が負。</summary>
    Public Function ChangePct(fromValue As Double, toValue As Double) As Double
        ' 10 to 8 gives -20 and 8 to 10 gives 25. A non-positive or NaN input returns 0, which
        ' reads as no change.
        If fromValue <= 0 OrElse Double.IsNaN(fromValue) OrElse Double.IsNaN(toValue) Then Return 0
        Return (toValue - fromValue) / fromValue * 100
    End Function
End Module

End Namespace
