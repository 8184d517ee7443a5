Imports System.Text.Json.Serialization

Namespace Strategies
    ''' <summary>自動買いに関する設定（AppSettings.Strategy に格納）。</summary>
    Public NotInheritable Class StrategySettings
        ''' <summary>戦略リレーのベースURL。空なら取得を行わない。</summary>
        Public Property RelayUrl As String = ""

        ''' <summary>締切のこの秒数前から判定を試みる（既定4分）。</summary>
        Public Property DecideSecondsBeforeDeadline As Integer = 240

        ''' <summary>自動購入の1日上限（円）。超えたら自動購入を止める。</summary>
        Public Property MaxAutoYenPerDay As Integer = 10000

        ''' <summary>戦略パネル折りたたみ時の高さ（px）。</summary>
        Public Property PanelHeight As Integer = 340
    End Class
End Namespace
