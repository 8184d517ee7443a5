' Holds the plain data passed through a purchase: safety limits, one ledger line per bet, and the
' per-order and batch results of preparing bets. LedgerEntry also sorts its Status into classes:
' CountsAsSpent covers Confirmed, Unknown, Prepared and Reserved. TracksResult covers those four
' statuses plus Test.
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>投票の安全設定（記録と安全弁）。</summary>
    Public NotInheritable Class PurchaseSettings
        ''' <summary>
        ''' Units are yen per race, combinations per order and seconds before the deadline.
        ''' </summary>
        Public Property MaxPerRaceYen As Integer = 10000
        Public Property MaxPointsPerOrder As Integer = 500
        Public Property DeadlineMarginSeconds As Integer = 90
        ''' <summary>ドライラン（記録のみ・投票しない）。初期値 False＝本番投票。</summary>
        Public Property DryRun As Boolean
    End Class

    ''' <summary>台帳に記録する1エントリ。1行=1投票。</summary>
    Public NotInheritable Class LedgerEntry
        Public Property OrderId As String = ""
        ''' <summary>
        ''' Filled by PurchaseLedger.FromOrder from BetOrder.Fingerprint.
        ''' </summary>
        Public Property Fingerprint As String = ""
        ''' <summary>検索インデックス用レースキー（yyyyMMddJJRR）。</summary>
        Public Property Race As String = ""
        Public Property RaceName As String = ""
        Public Property BetType As BetType
        Public Property Combinations As List(Of String) = New List(Of String)
        Public Property UnitYen As Integer
        ''' <summary>
        ''' This is the capped display total, so a total above Integer.MaxValue is stored as
        ''' 2,147,483,647.
        ''' </summary>
        Public Property TotalYen As Integer
        Public Property IsDryRun As Boolean
        ''' <summary>
        ''' The ledger keeps only the last line per OrderId. A status change is therefore recorded
        ''' by appending a new entry with the same OrderId.
        ''' </summary>
        Public Property Status As LedgerStatus
        Public Property Time As Date
        Public Property ReceiptNo As String = ""
        Public Property Message As String = ""
        Public Property Source As String = ""

        ''' <summary>支出に数える状態か（Unknown・Confirmed・Prepared・Reserved）＝担保中。</summary>
        Public ReadOnly Property CountsAsSpent As Boolean
            Get
                ' Unknown counts as spent, so a bet whose result is unclear still holds its
                ' amount. Prepared and Reserved also hold it before confirmation.
                Return Status = LedgerStatus.Confirmed OrElse Status = LedgerStatus.Unknown OrElse
                       Status = LedgerStatus.Prepared OrElse Status = LedgerStatus.Reserved
            End Get
        End Property

        ''' <summary>的中集計の対象か（支出に数える状態・記録のみ）。拒否・失敗は対象外。</summary>
        Public ReadOnly Property TracksResult As Boolean
            Get
                ' Test entries are counted for results but not as spending. Any status outside
                ' these five is excluded from both.
                Return CountsAsSpent OrElse Status = LedgerStatus.Test
            End Get
        End Property
    End Class

    ''' <summary>投票結果（器）。</summary>
    Public NotInheritable Class BetOutcome
        Public Property BetType As BetType
        Public Property Combinations As List(Of String) = New List(Of String)
        Public Property UnitYen As Integer
        Public Property Status As LedgerStatus
        Public Property Message As String = ""
    End Class

    ''' <summary>オーダー束の投票結果。合計金額を示す（担保額の根拠）。</summary>
    Public NotInheritable Class BetPrepareResult
        Public Property Success As Boolean
        ''' <summary>
        ''' RecordOnlyAssistant fills this with the summed order totals, capped to Integer range.
        ''' </summary>
        Public Property TotalYen As Integer
        Public Property Message As String = ""
        ''' <summary>
        ''' RecordOnlyAssistant leaves this list empty.
        ''' </summary>
        Public Property Outcomes As List(Of BetOutcome) = New List(Of BetOutcome)
    End Class

End Namespace
