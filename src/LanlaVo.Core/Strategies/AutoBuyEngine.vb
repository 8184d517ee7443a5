' Decides, for each race whose timing says it is time to decide, what each active strategy should
' do, and records the outcome. TickAsync picks those races and the strategies not yet in
' AutoBuyLog, and spaces attempts on the same race by RetrySeconds through _lastAttempt.
' RunRaceAsync then reads odds once per needed bet type, evaluates each strategy and sends it to a
' no-data, skipped or no-ticket record, to BuyAsync for a real order or to RecordTest for a test
' ledger entry. Each final record is appended to the log, written to Audit when it is set,
' reported through LogMessage and raised as Recorded.
Imports System.Text.Json.Nodes
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase

Namespace Strategies
    ''' <summary>
    ''' 自動購入の判断役。レース一覧を受けて「いま判断する時か」を見きわめ、各レースのオッズを読み、
    ''' ルール（<c>StrategyEvaluator</c>）に当てはめ、買い目を発注する（設計 §5.5, §5.6, §5.7）。
    '''
    ''' <para>同時に走るのは 1 件まで（<c>_running</c> の CAS。再入は即 return）。</para>
    '''
    ''' <para>各動作を <c>LogMessage</c> で知らせ、判断の内容を分析のための記録（<c>Audit</c>）へ書く。</para>
    '''
    ''' <para>
    ''' 自動購入の 1 日の上限は「その日の自動購入の額の総和と今回の購入の額の合計が、あらかじめ設定された
    ''' 1 日の上限以下であること」として扱う（設計 §5.6）。
    ''' </para>
    ''' </summary>
    Public NotInheritable Class AutoBuyEngine
        ''' <summary>同じレースをもう一度判断するまであける秒数。</summary>
        Public Const RetrySeconds As Integer = 30

        Private ReadOnly _source As IHorseSource
        Private ReadOnly _purchase As PurchaseService
        Private ReadOnly _log As AutoBuyLog
        Private ReadOnly _clock As IClock
        Private ReadOnly _settings As StrategySettings
        Private ReadOnly _purchaseSettings As PurchaseSettings
        ''' <summary>
        ''' Holds the time of the last attempt per race, written only by TickAsync. Entries are only
        ''' added or overwritten, never removed here.
        ''' </summary>
        Private ReadOnly _lastAttempt As New Dictionary(Of RaceKey, DateTime)
        ''' <summary>
        ''' Holds 0 while idle and 1 while TickAsync runs. CompareExchange sets it and the
        ''' Volatile.Write in TickAsync's Finally clears it.
        ''' </summary>
        Private _running As Integer

        Public Event LogMessage As EventHandler(Of PurchaseLogEventArgs)
        ''' <summary>1 件の判断が決まるたび（買った／試作／飛ばした／未読めなど）発火する
        ''' （結果一覧の新規・更新）。</summary>
        Public Event Recorded As EventHandler(Of AutoBuyRecord)
        ''' <summary>分析用の記録（呼ぶ側が与える）。null なら記録しない（設計 第 18 章）。</summary>
        Public Property Audit As PurchaseAuditLog

        Public Sub New(source As IHorseSource, purchase As PurchaseService, log As AutoBuyLog, clock As IClock,
                       settings As StrategySettings, purchaseSettings As PurchaseSettings)
            _source = source
            _purchase = purchase
            _log = log
            _clock = clock
            _settings = settings
            _purchaseSettings = purchaseSettings
        End Sub

        Public ReadOnly Property Log As AutoBuyLog
            Get
                Return _log
            End Get
        End Property

        Public ReadOnly Property IsRunning As Boolean
            Get
                Return Volatile.Read(_running) <> 0
            End Get
        End Property

        ''' <summary>購入を実行しない試作の記録（<c>AutoBuyRecord.Outcome = Test</c>）。本物の購入には
        ''' つながらない。1 日の上限はテストのぶんを含めて確かめる。</summary>
        Private Sub RecordTest(s As PurchaseStrategy, result As StrategyEvalResult, race As RaceInfo,
                                   rec As AutoBuyRecord, balanceYen As Func(Of Integer?))
            ' Points are set before the budget check, so an OverBudget record still shows how many
            ' tickets were evaluated.
            rec.Points = result.Tickets.Count
            Dim total = result.TotalYen
            Dim raceDayToday = race.Key.RaceDate
            ' Test amounts count toward the daily limit here, while BuyAsync adds only SpentYen.
            ' For example, with a limit of 10,000, 6,000 spent, 3,000 already tested and this
            ' total of 2,000, the sum is 11,000, which is over the limit, so the result is
            ' OverBudget.
            Dim spent = _log.SpentYen(raceDayToday) + _log.TestYen(raceDayToday)
            If spent + total > _settings.MaxAutoYenPerDay Then
                rec.Outcome = AutoBuyOutcome.OverBudget
                rec.Message = $"自動購入の1日の上限 {_settings.MaxAutoYenPerDay:#,0}円を超えます" &
                              $"（今日 {spent:#,0}円（テストのぶんを含む）＋ この買い目 {total:#,0}円）"
                Return
            End If
            ' The last argument is True here and False in BuyAsync; this is the only difference in
            ' how the two paths build their order.
            Dim order = AutoBuyPlanner.BuildOrder(s, result, race.Key, True)
            ' If the balance callback is Nothing or returns Nothing, the guard gets a null
            ' balance.
            Dim check = _purchase.Guard.CheckBatch({order}, race, If(balanceYen?.Invoke(), CType(Nothing, Integer?)))
            If Not check.Allowed Then
                rec.Outcome = AutoBuyOutcome.Failed
                rec.Message = String.Join(" / ", check.Reasons)
                Return
            End If
            rec.Outcome = AutoBuyOutcome.Test
            ' The total is clamped to Integer.MaxValue before CInt, so the conversion cannot
            ' overflow.
            rec.TotalYen = CInt(Math.Min(total, Integer.MaxValue))
            ' Only a test that passes both checks reaches the ledger, with status Test.
            ' PrepareBatchAsync is never called on this path.
            _purchase.Ledger.Append(
                PurchaseLedger.FromOrder(order, True, LedgerStatus.Test, _clock.Now))
        End Sub

        ''' <summary>分析用の判断の記録（設計 第 18 章）。読んだ候補オッズ（券種・取得時刻・公式更新の時刻・
        ''' 状態・件数）、判断に使った出馬表（各馬の人気順位・単勝・複勝オッズ）、評価の結果と買い目、設定を
        ''' JSON にまとめる。結果の行があればその外形（outcome：件数・合計・メッセージ）も加える。</summary>
        Private Function DecisionJson(s As PurchaseStrategy, result As StrategyEvalResult, race As RaceInfo,
                                      data As StrategyRaceData, odds As Dictionary(Of BetType, OddsSnapshot),
                                      fetchError As String, rec As AutoBuyRecord) As JsonObject
            Dim now = _clock.Now
            Dim candidateOdds As New JsonArray()
            ' Each snapshot contributes only its metadata and the number of values, not the odds
            ' themselves.
            For Each kv In odds
                candidateOdds.Add(New JsonObject From {
                    {"betType", BetTypeInfo.DisplayName(kv.Key)},
                    {"fetchedAt", kv.Value.FetchedAt.ToString("yyyy-MM-dd'T'HH:mm:ss", Globalization.CultureInfo.InvariantCulture)},
                    {"siteUpdatedAt", If(kv.Value.SiteUpdatedAt.HasValue, kv.Value.SiteUpdatedAt.Value.ToString("hh\:mm"), "")},
                    {"state", kv.Value.State.ToString()},
                    {"values", kv.Value.Values.Count}})
            Next
            Dim runners As New JsonArray()
            For Each runner In data.Runners
                runners.Add(New JsonObject From {
                    {"no", runner.Number},
                    {"name", runner.Name},
                    {"popularity", runner.Popularity},
                    {"win", NumberOrNull(runner.WinOdds)},
                    {"placeMin", NumberOrNull(runner.PlaceMin)},
                    {"placeMax", NumberOrNull(runner.PlaceMax)}})
            Next
            Dim tickets As New JsonArray()
            For Each ticket In result.Tickets
                tickets.Add(New JsonObject From {
                    {"combination", ticket.Combination},
                    {"odds", ticket.Odds.ToString()},
                    {"popularity", ticket.Popularity}})
            Next
            Dim doc As New JsonObject From {
                {"strategy", AutoBuyPlanner.AuditStrategy(s)},
                {"race", PurchaseAuditLog.RaceJson(race, now)},
                {"oddsFetched", candidateOdds},
                {"fetchError", If(fetchError, "")},
                {"runners", runners},
                {"evaluation", New JsonObject From {
                    {"raceOk", result.RaceOk},
                    {"conditions", PurchaseAuditLog.Strings(result.FilterReasons)},
                    {"horseSets", PurchaseAuditLog.Strings(result.SetSummary)},
                    {"betType", BetTypeInfo.DisplayName(result.BetType)},
                    {"tickets", tickets},
                    {"droppedByFilter", result.DroppedByFilter},
                    {"messages", PurchaseAuditLog.Strings(result.Messages)},
                    {"problems", PurchaseAuditLog.Strings(result.Problems)},
                    {"amountYen", result.AmountYen},
                    {"totalYen", result.TotalYen}}},
                {"settings", AutoBuyPlanner.AuditSettings(_settings)}}
            ' Retry entries pass Nothing for rec, so their audit documents have no outcome
            ' section.
            If rec IsNot Nothing Then
                doc("outcome") = New JsonObject From {
                    {"outcome", rec.Outcome.ToString()},
                    {"text", rec.ShortText()},
                    {"message", rec.Message},
                    {"points", rec.Points},
                    {"totalYen", rec.TotalYen},
                    {"isTest", rec.IsTest}}
            End If
            Return doc
        End Function

        Private Shared Function NumberOrNull(v As Double) As JsonNode
            ' NaN and infinity have no JSON number form, so they are written as null.
            If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return Nothing
            Return CType(v, JsonNode)
        End Function

        ''' <summary>オッズと一緒に取れた出馬表でレース情報を組みなおす（頭数は多いほうをとる）。</summary>
        Private Shared Function WithHorses(race As RaceInfo, horses As IReadOnlyList(Of HorseEntry)) As RaceInfo
            Dim r = New RaceInfo With {
                .Key = race.Key, .Deadline = race.Deadline, .StartTime = race.StartTime, .TimeKnown = race.TimeKnown,
                .Status = race.Status, .StatusText = race.StatusText, .RaceName = race.RaceName,
                .ClassName = race.ClassName, .Grade = race.Grade, .ChangeNote = race.ChangeNote, .Course = race.Course}
            ' The larger of the listed count and the highest horse number wins. For example, a
            ' listed count of 16 with a horse numbered 18 gives 18. Max throws on an empty list,
            ' and the only caller passes a non-empty one.
            r.HorseCount = Math.Max(race.HorseCount, horses.Max(Function(h) h.Number))
            r.Horses = horses.ToList()
            r.Win5Leg = race.Win5Leg
            Return r
        End Function

        Private Sub Report(message As String, isError As Boolean)
            RaiseEvent LogMessage(Me, New PurchaseLogEventArgs With {
                .Time = _clock.Now, .Message = message, .IsError = isError})
        End Sub

        ''' <summary>レース一覧のうち「いま判断する時」のレースについて判断を行い、結果一覧へ書く（設計
        ''' §5.6）。同時にかかるのは 1 件まで。</summary>
        ''' <param name="balanceYen">残高。取れなかったら null。</param>
        Public Async Function TickAsync(races As IReadOnlyList(Of RaceInfo),
                                         strategies As IReadOnlyList(Of PurchaseStrategy),
                                         balanceYen As Func(Of Integer?),
                                         ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of AutoBuyRecord))
            Dim results As New List(Of AutoBuyRecord)()
            ' Strategies that are Off or have an empty FileId are dropped, because FileId is the
            ' key used to look up existing log records.
            Dim active = strategies.Where(Function(s) s.Mode <> StrategyMode.Off AndAlso s.FileId <> "").ToList()
            If active.Count = 0 OrElse races Is Nothing Then Return results
            ' A call made while another is running returns an empty list at once instead of
            ' waiting.
            If Interlocked.CompareExchange(_running, 1, 0) <> 0 Then Return results
            Try
                ' Races without a known time are skipped. The rest are visited in deadline order,
                ' so the nearest deadline is decided first.
                For Each race In races.Where(Function(r) r.TimeKnown).OrderBy(Function(r) r.Deadline).ToList()
                    ct.ThrowIfCancellationRequested()
                    Dim now = _clock.Now
                    ' Any timing other than Decide leaves the race for a later tick.
                    If AutoBuyPlanner.TimingOf(race, now, _settings, _purchaseSettings) <> AutoBuyTiming.Decide Then Continue For
                    ' まだ結果一覧に記録のないファイルだけを判断する。
                    Dim pending = active.Where(Function(s) _log.Find(race.Key, s.FileId) Is Nothing).ToList()
                    If pending.Count = 0 Then Continue For
                    ' 同じレースを短い間隔で繰り返し判断しない（RetrySeconds 秒あける）。
                    Dim last As Date
                    ' For example, if the last attempt was at 12:00:00 and it is now 12:00:20,
                    ' then 20 < 30 and the race is skipped. From 12:00:30 it is tried again.
                    If _lastAttempt.TryGetValue(race.Key, last) AndAlso
                            (now - last).TotalSeconds < RetrySeconds Then Continue For
                    ' The time is stored before the race runs, so a pass that only produces
                    ' retries still counts as an attempt.
                    _lastAttempt(race.Key) = now
                    results.AddRange(Await RunRaceAsync(race, pending, balanceYen, ct).ConfigureAwait(False))
                Next
            Finally
                ' The flag is cleared even on cancellation or an exception, so later ticks are not
                ' locked out.
                Volatile.Write(_running, 0)
            End Try
            Return results
        End Function

        ''' <summary>1 件のレースに対し、記録のないファイルを順に評価し、振り分けて記録を書く（設計
        ''' §5.7, §9）。</summary>
        Public Async Function RunRaceAsync(race As RaceInfo, pending As IReadOnlyList(Of PurchaseStrategy),
                                            balanceYen As Func(Of Integer?),
                                            ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of AutoBuyRecord))
            Dim results As New List(Of AutoBuyRecord)()
            ' 対象のファイルが必要とする券種のオッズを読む。
            Dim types = pending.SelectMany(Function(s) StrategyEvaluator.RequiredBetTypes(s)).Distinct().ToList()
            Dim odds As New Dictionary(Of BetType, OddsSnapshot)()
            ' オッズと一緒に出馬表が取れたら、それでレース情報を組みなおす。
            Dim raceForTimes = race
            Dim fetchError As String = ""
            For Each bt In types
                Try
                    Dim fetched = Await _source.GetOddsAsync(race.Key, bt, ct).ConfigureAwait(False)
                    For Each snapshot In fetched.Snapshots
                        ' One fetch may return snapshots for several bet types. A later snapshot
                        ' of the same type overwrites an earlier one.
                        odds(snapshot.BetType) = snapshot
                    Next
                    If fetched.Horses IsNot Nothing AndAlso fetched.Horses.Count > 0 Then
                        ' Each fetch that carries horses replaces the horse list, while HorseCount
                        ' keeps the largest value seen across fetches.
                        raceForTimes = WithHorses(raceForTimes, fetched.Horses)
                    End If
                Catch ex As Exception When TypeOf ex IsNot OperationCanceledException
                    fetchError = $"{BetTypeInfo.DisplayName(bt)}のオッズを読めませんでした（{ex.Message}）"
                End Try
            Next
            ' The lookup returns Nothing for bet types whose odds could not be read.
            Dim data = StrategyRaceData.Create(raceForTimes, Function(bt) As OddsSnapshot
                                                                      Dim snap As OddsSnapshot = Nothing
                                                                      odds.TryGetValue(bt, snap)
                                                                      Return snap
                                                                  End Function)

            ' 締切まで余裕があれば、判定できないときはあとでやり直す。
            Dim seconds = (race.Deadline - _clock.Now).TotalSeconds
            ' For example, with a DeadlineMarginSeconds of 60, retrying is allowed while at least
            ' 90 seconds remain. Closer than that, an open problem becomes a NoData record.
            Dim retryable = seconds >= _purchaseSettings.DeadlineMarginSeconds + RetrySeconds
            For Each s In pending
                ct.ThrowIfCancellationRequested()
                Dim isBuy = s.Mode = StrategyMode.Buy
                Dim result = StrategyEvaluator.Evaluate(s, data)
                ' A buyable result whose bet type has no odds gets a problem. The fetch error is
                ' preferred as its text because it explains why the odds are missing.
                If result.CanBuy AndAlso Not data.HasOdds(result.BetType) Then
                    result.Problems.Add(If(fetchError <> "", fetchError,
                        $"{BetTypeInfo.DisplayName(result.BetType)}のオッズがまだありません。"))
                End If
                Dim rec = New AutoBuyRecord With {
                    .Race = race.Key.ToString, .RaceName = race.Key.DisplayName,
                    .StrategyId = s.FileId, .StrategyName = s.Name,
                    .BetType = If(result.Problems.Count = 0, BetTypeInfo.DisplayName(result.BetType), s.Ticket.BetType),
                    .IsTest = Not isBuy}
                If result.Problems.Count > 0 Then
                    ' 問題が残っているが締切へ余裕があるとき、記録せずに残す（= つぎの検査でもう一度判断する）。
                    If retryable Then
                        Report($"{race.Key.DisplayName}「{s.Name}」: まだ判定できません（{result.Problems(0)}）。少しあとでやり直します。", True)
                        Audit?.Write("auto.retry",
                            $"自動購入: {race.Key.DisplayName}「{s.Name}」はまだ判定できません（{result.Problems(0)}）。少しあとでやり直します。",
                            DecisionJson(s, result, race, data, odds, fetchError, Nothing))
                        Continue For
                    End If
                    rec.Outcome = AutoBuyOutcome.NoData
                    rec.Message = result.Problems(0)
                ElseIf Not result.RaceOk Then
                    rec.Outcome = AutoBuyOutcome.Skipped
                    rec.Message = result.ShortText()
                ElseIf result.Tickets.Count = 0 Then
                    rec.Outcome = AutoBuyOutcome.NoTickets
                    rec.Message = result.ShortText()
                ElseIf isBuy Then
                    Await BuyAsync(s, result, raceForTimes, rec, balanceYen, ct).ConfigureAwait(False)
                Else
                    RecordTest(s, result, raceForTimes, rec, balanceYen)
                End If
                rec.Time = _clock.Now
                ' Appending here is what keeps TickAsync from choosing this race and strategy
                ' again, since pending excludes anything the log already holds.
                _log.Append(rec, race.Key.RaceDate)
                ' 分析用の記録 — 判断とその内容を残す（設計 第 18 章）。
                Audit?.Write("auto.decide",
                    $"自動購入の判定: {race.Key.DisplayName}「{s.Name}」（{If(isBuy, "ON", "テスト")}）→ {rec.ShortText()}" &
                    If(rec.Message = "", "", $"（{rec.Message}）"),
                    DecisionJson(s, result, race, data, odds, fetchError, rec))
                results.Add(rec)
                ' The error flag is set only for Failed, Unknown and NoData. OverBudget, Skipped
                ' and the other outcomes are reported as normal messages.
                Report($"{race.Key.DisplayName}「{s.Name}」: {rec.ShortText()}" &
                       If(rec.Message = "", "", $"（{rec.Message}）"),
                       rec.Outcome = AutoBuyOutcome.Failed OrElse rec.Outcome = AutoBuyOutcome.Unknown OrElse
                       rec.Outcome = AutoBuyOutcome.NoData)
                RaiseEvent Recorded(Me, rec)
            Next
            Return results
        End Function

        ''' <summary>1 本の買い目を発注して記録する（自動購入の On。発注の本来の処理は <c>PurchaseService</c>
        ''' が行う。1 日の上限はここで合計に対して確かめる）。</summary>
        Private Async Function BuyAsync(s As PurchaseStrategy, result As StrategyEvalResult, race As RaceInfo,
                                         rec As AutoBuyRecord, balanceYen As Func(Of Integer?),
                                         ct As Threading.CancellationToken) As Task
            ' For example, with a limit of 10,000, 9,000 spent and a total of 1,500, the sum is
            ' 10,500, so the result is OverBudget and no order is built.
            rec.Points = result.Tickets.Count
            Dim total = result.TotalYen
            Dim spent = _log.SpentYen(race.Key.RaceDate)
            If spent + total > _settings.MaxAutoYenPerDay Then
                rec.Outcome = AutoBuyOutcome.OverBudget
                rec.Message = $"自動購入の1日の上限 {_settings.MaxAutoYenPerDay:#,0}円を超えます" &
                              $"（今日 {spent:#,0}円 ＋ この買い目 {total:#,0}円）"
                Return
            End If
            Dim order = AutoBuyPlanner.BuildOrder(s, result, race.Key, False)
            ' The balance is read once, and the same value goes to both the guard and
            ' PrepareBatchAsync.
            Dim balance As Integer? = If(balanceYen?.Invoke(), CType(Nothing, Integer?))
            Dim guard = _purchase.Guard.CheckBatch({order}, race, balance)
            If Not guard.Allowed Then
                rec.Outcome = AutoBuyOutcome.Failed
                rec.Message = String.Join(" / ", guard.Reasons)
                Return
            End If
            ' 発注して結果を読みあわせる。
            Dim entries = Await _purchase.PrepareBatchAsync({order}, race, ct, balance).ConfigureAwait(False)
            Dim orderedYen = entries.Where(Function(e) e.Status = LedgerStatus.Confirmed).Sum(Function(e) e.TotalYen)
            Dim unknownYen = entries.Where(Function(e) e.Status = LedgerStatus.Unknown).Sum(Function(e) e.TotalYen)
            Dim firstProblem = entries.Where(Function(e) e.Status = LedgerStatus.Failed OrElse
                                                         e.Status = LedgerStatus.Unknown).
                Select(Function(e) e.Message).FirstOrDefault(Function(m) m <> "")
            ' 確定分と結果不明分を合わせて記録する。
            rec.TotalYen = CInt(Math.Min(orderedYen + unknownYen, Integer.MaxValue))
            If entries.Count = 0 Then
                rec.Outcome = AutoBuyOutcome.Failed
                rec.Message = "購入の直前の安全チェックで止まりました（締切が近い など）。"
            ElseIf unknownYen > 0 Then
                rec.Outcome = AutoBuyOutcome.Unknown
                rec.Message = "投票結果を確認できませんでした。即PAT の投票履歴で確かめてください。"
            ElseIf orderedYen > 0 Then
                rec.Outcome = AutoBuyOutcome.Bought
                ' Points are recounted from the combinations in confirmed entries, replacing the
                ' evaluated ticket count.
                rec.Points = entries.Where(Function(e) e.Status = LedgerStatus.Confirmed).
                    Sum(Function(e) e.Combinations.Count)
                If entries.Any(Function(e) e.Status = LedgerStatus.Failed) Then
                    rec.Message = "一部の買い目は購入できませんでした。" & firstProblem
                End If
            Else
                ' Only when every entry is a dry run is the outcome DryRun; any other mix is
                ' Failed. If no entry carries a message, firstProblem is Nothing and the default
                ' text is used.
                If entries.All(Function(e) e.Status = LedgerStatus.DryRun) Then
                    rec.Outcome = AutoBuyOutcome.DryRun
                Else
                    rec.Outcome = AutoBuyOutcome.Failed
                    rec.Message = If(firstProblem, "購入できませんでした。")
                End If
            End If
        End Function
    End Class
End Namespace
