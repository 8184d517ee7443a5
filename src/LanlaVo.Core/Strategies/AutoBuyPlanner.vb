' Works out, from the seconds left before a race's sale deadline, whether auto-buy should wait,
' decide now or give up. It also builds JSON audit snapshots of strategies and settings, and turns
' a strategy evaluation into a bet order. TimingOf relies on EffectiveDecideSeconds, so the decide
' window is never shorter than the purchase margin plus 60 seconds. Each audit snapshot hashes the
' same serialized text it would embed. Nothing here keeps state, and "now" is passed in by the
' caller.
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Models

Namespace Strategies

    ''' <summary>
    ''' 自動購入の純粋ロジック（§4・§6.8）。
    ''' 発売締切までの残り秒から今の段階を測る TimingOf、その判断秒数を決める
    ''' EffectiveDecideSeconds、監査用のスナップショットを作る AuditStrategy・
    ''' AuditStrategyList・AuditSettings（§2-E-3）、評価結果を注文（BetOrder）へ
    ''' 組み立てる BuildOrder（§6.8）を置く。
    ''' UI・永続化・時計を持たない。
    ''' </summary>
    Public Module AutoBuyPlanner

        ''' <summary>自動購入の履歴（残高変動ログ等）が付ける source の前置き（§4）。</summary>
        Public Const SourcePrefix As String = "自動:"

        ''' <summary>テスト購入の履歴が付ける source の前置き（§2-E-2・§6.7）。</summary>
        Public Const TestSourcePrefix As String = "テスト:"

        ''' <summary>
        ''' この設定で実効する判断秒数（§6.3）。設定上の判断秒数と、購入の猶予秒数に
        ''' 余裕（固定 60 秒）を足した値の大きいほうを返す — 判断秒数を短くしても
        ''' この下限は守る。
        ''' </summary>
        Public Function EffectiveDecideSeconds(settings As StrategySettings, purchase As Purchase.PurchaseSettings) As Integer
            ' For example, a 30 s setting with a 20 s margin gives Max(30, 80) = 80, while a 120 s
            ' setting with the same margin stays 120.
            Return Math.Max(settings.DecideSecondsBeforeDeadline, purchase.DeadlineMarginSeconds + 60)
        End Function

        ''' <summary>
        ''' 終了（発売締切）までの残り秒から、今この時刻がどの段階かを返す（§6.3）：
        ''' 時刻が不明なら Before・締切済みか中止なら TooLate・残りが購入の猶予秒数未満なら
        ''' TooLate（判断しない）・実効判断秒数を超えていれば Before（まだ判断しない）・
        ''' それ以外は Decide（自動購入判断の対象）。
        ''' </summary>
        Public Function TimingOf(race As RaceInfo, now As Date, settings As StrategySettings, purchase As Purchase.PurchaseSettings) As AutoBuyTiming
            ' These checks run in order, so a race with unknown time reports Before even if its
            ' status is Closed.
            If race Is Nothing OrElse Not race.TimeKnown Then Return AutoBuyTiming.Before
            If race.Status = RaceSaleStatus.Closed OrElse race.Status = RaceSaleStatus.Cancelled Then Return AutoBuyTiming.TooLate
            ' This is a Double that goes negative once the deadline has passed and keeps
            ' fractional seconds.
            Dim toDeadline = (race.Deadline - now).TotalSeconds
            ' With a 20 s margin, 19.5 s left gives TooLate but exactly 20 s falls through.
            If toDeadline < purchase.DeadlineMarginSeconds Then Return AutoBuyTiming.TooLate
            ' With an effective 80 s, 80.0 s left gives Decide and 80.1 s gives Before, so the
            ' decide window is inclusive at both ends.
            If toDeadline > EffectiveDecideSeconds(settings, purchase) Then Return AutoBuyTiming.Before
            Return AutoBuyTiming.Decide
        End Function

        ''' <summary>
        ''' 監査用のスナップショット（§2-E-3）。戦略の JSON（StrategyJson.ToJson）と
        ''' その SHA-256（改変の検知のため）、識別情報（fileId・名前・モード）を持つ
        ''' JSON オブジェクトを返す。
        ''' </summary>
        Public Function AuditStrategy(s As PurchaseStrategy) As JsonObject
            ' The same string is hashed and stored, so "sha256" always matches "json" in this
            ' object.
            Dim json = StrategyJson.ToJson(s, False)
            Return New JsonObject From {
                {"fileId", s.FileId},
                {"name", s.Name},
                {"mode", s.Mode.ToString()},
                {"sha256", Purchase.PurchaseAuditLog.HashOf(json)},
                {"json", json}
            }
        End Function

        ''' <summary>複数の戦略の監査スナップショット（JSON 本体を含まない）のリスト。</summary>
        Public Function AuditStrategyList(list As IEnumerable(Of PurchaseStrategy)) As JsonArray
            Dim arr = New JsonArray
            For Each x As PurchaseStrategy In list
                ' The serialization call matches AuditStrategy, so the hashes agree with single
                ' snapshots of the same strategy.
                Dim json = StrategyJson.ToJson(x, False)
                arr.Add(New JsonObject From {
                    {"fileId", x.FileId},
                    {"name", x.Name},
                    {"mode", x.Mode.ToString()},
                    {"sha256", Purchase.PurchaseAuditLog.HashOf(json)}
                })
            Next
            Return arr
        End Function

        ''' <summary>自動購入の設定（判断秒数・1日の上限額）の監査スナップショット（§2-E-3）。</summary>
        Public Function AuditSettings(s As StrategySettings) As JsonObject
            ' Nothing settings yields an empty object instead of an exception.
            If s Is Nothing Then Return New JsonObject
            Return New JsonObject From {
                {"decideSecondsBeforeDeadline", s.DecideSecondsBeforeDeadline},
                {"maxAutoYenPerDay", s.MaxAutoYenPerDay}
            }
        End Function

        ''' <summary>
        ''' 評価結果を、購入に渡せる注文（BetOrder）へ組み立てる（§6.8）。券種と1点あたりの
        ''' 金額を評価結果から取り、買い目は組み合わせ文字列の列のまま渡す。
        ''' </summary>
        Public Function BuildOrder(strategy As PurchaseStrategy, result As StrategyEvalResult,
                                   race As RaceKey, Optional isTest As Boolean = False) As Purchase.BetOrder
            Dim order = New Purchase.BetOrder With {
                .Race = race,
                .BetType = result.BetType,
                .UnitYen = result.AmountYen
            }
            ' A strategy named X gives "自動:X", or "テスト:X" in a test; a Nothing name leaves only
            ' the prefix.
            order.Source = If(isTest, TestSourcePrefix, SourcePrefix) & strategy.Name
            ' Tickets keep their evaluated order, and duplicate combinations are not removed.
            order.Combinations.AddRange(result.Tickets.Select(Function(t) t.Combination))
            Return order
        End Function

    End Module

End Namespace
