' Runs one batch of bet orders through a safety check, an audit record and the bet assistant, then
' turns the outcome into ledger entries. PrepareBatchAsync holds a one-slot semaphore for its
' whole body, so calls run one at a time, and IsBusy reports whether that slot is taken. The guard
' is built from the same settings and clock given to the constructor. Refusals are left in
' LastRefusal and reported through LogMessage. When an audit log is set, a failed request write
' stops the purchase before the assistant is called.
Imports System.Text.Json.Nodes
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models

Namespace Purchase
    ''' <summary>
    ''' 自動購入サービス。承認済みの買い目を安全チェックで確認し、通れば PAT に渡します。
    ''' 自動購入は一度に 1 件だけ許可します（_single で直列化）。
    ''' 購入できなかった理由は <see cref="LastRefusal"/> に置きます（呼び出し側は操作パネルの状態行としてこれを案内する）。
    ''' </summary>
    Public NotInheritable Class PurchaseService

        Private ReadOnly _settings As PurchaseSettings
        Private ReadOnly _ledger As PurchaseLedger
        Private ReadOnly _guard As PurchaseGuard
        Private ReadOnly _assistant As IBetAssistant
        Private ReadOnly _clock As IClock
        ''' <summary>
        ''' One slot only. It is taken at the start of PrepareBatchAsync and released in its
        ''' Finally, so a second call waits until the first one ends.
        ''' </summary>
        Private ReadOnly _single As New SemaphoreSlim(1, 1)

        Public Event LogMessage As EventHandler(Of PurchaseLogEventArgs)

        ''' <summary>
        ''' 監査ログ。呼び出し側（メイン）が設定すると、購入の意思決定とその証跡を秘匿
        ''' 情報を含めずに記録する（書けない場合は購入しない —— fail closed）。
        ''' </summary>
        Public Property Audit As PurchaseAuditLog

        ''' <summary>
        ''' 直前の <see cref="PrepareBatchAsync"/> が購入しなかった理由（空なら理由なし）。
        ''' 呼び出し側はこれを「購入しませんでした（{理由}）」として状態行に表示する。
        ''' </summary>
        Public Property LastRefusal As String = ""

        Public Sub New(settings As PurchaseSettings, ledger As PurchaseLedger, assistant As IBetAssistant, clock As IClock)
            _settings = settings
            _ledger = ledger
            _assistant = assistant
            _clock = clock
            ' The guard shares this service's settings and clock, so its time checks use the same
            ' clock as the log timestamps.
            _guard = New PurchaseGuard(settings, clock)
        End Sub

        Public ReadOnly Property Guard As PurchaseGuard
            Get
                Return _guard
            End Get
        End Property

        ''' <summary>購入台帳。アプリが残高表示（即PAT の投票履歴からの更新）に使います。</summary>
        Public ReadOnly Property Ledger As PurchaseLedger
            Get
                Return _ledger
            End Get
        End Property

        Public ReadOnly Property IsBusy As Boolean
            Get
                ' The value is 0 only while a PrepareBatchAsync call holds the slot. It is a
                ' snapshot and can change right after it is read.
                Return _single.CurrentCount = 0
            End Get
        End Property

        Private Sub Log(message As String, isError As Boolean)
            ' Because of ConfigureAwait(False) earlier in the call, handlers may run on a
            ' thread-pool thread rather than the caller's thread.
            RaiseEvent LogMessage(Me, New PurchaseLogEventArgs With {.Time = _clock.Now, .Message = message, .IsError = isError})
        End Sub

        ''' <summary>
        ''' 買い目一式を購入します（即PAT）。まず安全チェックを行います。
        ''' 戻り値は台帳に記録されたエントリ（空なら購入しませんでした）。
        ''' </summary>
        Public Async Function PrepareBatchAsync(orders As IReadOnlyList(Of BetOrder), race As LanlaVo.Core.Models.RaceInfo, ct As CancellationToken, Optional balanceYen As Integer? = Nothing) As Task(Of IReadOnlyList(Of LedgerEntry))
            ' The wait sits outside the Try. A cancelled wait throws before the slot is held, and
            ' the Finally releases only a slot that was actually taken.
            Await _single.WaitAsync(ct).ConfigureAwait(False)
            ' Audit is read once, so if it is swapped during the call, this batch still uses the
            ' same log throughout.
            Dim auditLog = Me.Audit
            Try
                ' Cleared first, so a reason from an earlier call is never shown for this one.
                LastRefusal = ""
                Dim guardResult = _guard.CheckBatch(orders, race, balanceYen)
                Dim summary = If(orders IsNot Nothing AndAlso orders.Count <> 0,
                                 String.Join(" + ", orders.Select(Function(o) o.Describe())),
                                 "（買い目なし）")

                ' 安全チェックを通らなかった場合は購入しない（理由をそのままユーザーに案内する）
                If Not guardResult.Allowed Then
                    ' For example, the reasons {"A", "B"} become "A / B".
                    LastRefusal = String.Join(" / ", guardResult.Reasons)
                    Log($"購入しませんでした: {summary} 理由: {LastRefusal}", True)
                    If auditLog IsNot Nothing Then
                        auditLog.Write("purchase.blocked", $"購入しませんでした（安全チェック）: {summary} 理由: {LastRefusal}",
                                       New JsonObject From {
                                           {"orders", PurchaseAuditLog.OrdersJson(orders)},
                                           {"reasons", PurchaseAuditLog.Strings(guardResult.Reasons)},
                                           {"race", PurchaseAuditLog.RaceJson(race, _clock.Now)},
                                           {"settings", PurchaseAuditLog.SettingsJson(_settings)}
                                       })
                    End If
                    ' Nothing has been added to the ledger yet. An empty result is how callers
                    ' know nothing was bought.
                    Return Array.Empty(Of LedgerEntry)()
                End If

                ' Every order gets the same timestamp. It is reused for the rebuilt per-outcome
                ' orders and for the race JSON in the request record.
                Dim createdAt = _clock.Now
                For Each o In orders
                    o.CreatedAt = createdAt
                Next

                Dim dryRun = _settings.DryRun

                ' 購入の意思決定とその証跡を記録する。書けない場合は購入しない（fail closed）。
                If auditLog IsNot Nothing Then
                    ' Set before the request write and cleared in the Finally, so it covers both
                    ' the request and the result writes of this call only.
                    auditLog.CurrentPurchaseId = Guid.NewGuid.ToString("N")
                    If Not auditLog.Write("purchase.request", $"{If(dryRun, "動作確認モードで、即PAT の確認画面まで進めます", "即PAT で購入します")}: {summary}",
                                          New JsonObject From {
                                              {"dryRun", dryRun},
                                              {"orders", PurchaseAuditLog.OrdersJson(orders)},
                                              {"race", PurchaseAuditLog.RaceJson(race, createdAt)},
                                              {"balanceYen", If(balanceYen.HasValue, CType(balanceYen.Value, JsonNode), Nothing)},
                                              {"settings", PurchaseAuditLog.SettingsJson(_settings)}
                                          }) Then
                        auditLog.CurrentPurchaseId = ""
                        ' This return still goes through the Finally, which clears the id and
                        ' releases the slot.
                        LastRefusal = $"購入の証跡を書けませんでした（{auditLog.Directory}）。保存先のフォルダーの空き・書き込みの権限を確かめてください。"
                        Log($"購入しませんでした: {summary} 理由: {LastRefusal}", True)
                        Return Array.Empty(Of LedgerEntry)()
                    End If
                End If

                Log($"{If(dryRun, "動作確認モードで即PAT の確認画面まで進めます", "即PAT で購入します")}: {summary}", False)

                Dim result As BetPrepareResult
                Try
                    ' Any exception, including cancellation, becomes a failed result. The code
                    ' below still writes ledger entries for the batch.
                    result = Await _assistant.PrepareAsync(orders, ct).ConfigureAwait(False)
                Catch ex As Exception
                    result = New BetPrepareResult With {.Success = False, .Message = ex.Message}
                End Try

                Dim entries As New List(Of LedgerEntry)()

                ' 結果を台帳に記録する（取れた場合は 1 件ずつの詳細を含む）
                If result.Outcomes.Count = 0 Then
                    ' 買い目ごとの詳細が返らなかった場合のフォールバック
                    Dim status = If(Not result.Success, LedgerStatus.Unknown, If(dryRun, LedgerStatus.DryRun, LedgerStatus.Confirmed))
                    For Each o In orders
                        ' One entry per original order, each carrying the same overall message.
                        Dim entry = PurchaseLedger.FromOrder(o, dryRun, status, _clock.Now)
                        entry.Message = result.Message
                        _ledger.Append(entry)
                        entries.Add(entry)
                    Next
                Else
                    ' Each outcome becomes a new order that takes its race and source from the
                    ' first order, and its type, unit and combinations from the outcome.
                    Dim race0 = orders(0).Race
                    For Each detail In result.Outcomes
                        Dim sub_ As New BetOrder With {.Race = race0, .BetType = detail.BetType, .UnitYen = detail.UnitYen, .Source = orders(0).Source, .CreatedAt = createdAt}
                        sub_.Combinations.AddRange(detail.Combinations)
                        ' The dry-run flag comes from the outcome's own status here, not from the
                        ' settings.
                        Dim entry = PurchaseLedger.FromOrder(sub_, detail.Status = LedgerStatus.DryRun, detail.Status, _clock.Now)
                        entry.Message = detail.Message
                        _ledger.Append(entry)
                        entries.Add(entry)
                    Next
                End If

                ' Only Confirmed entries count as bought. For example, Confirmed 300 and 200 plus
                ' Unknown 100 give bought 500 and an unknown total of 100. The format #,0 turns
                ' 1500 into "1,500".
                Dim bought = entries.Where(Function(e) e.Status = LedgerStatus.Confirmed).Sum(Function(e) e.TotalYen)
                Dim unknown = entries.Where(Function(e) e.Status = LedgerStatus.Unknown).ToList()
                Dim failed = entries.Where(Function(e) e.Status = LedgerStatus.Failed).ToList()

                If entries.Any(Function(e) e.Status = LedgerStatus.DryRun) Then
                    Log($"動作確認モード: 即PAT の確認画面まで進めました（購入はしていません）。{result.Message}", False)
                End If

                If bought > 0 Then
                    Log($"購入しました（合計 {bought:#,0}円）。{result.Message}", False)
                End If

                If unknown.Count > 0 Then
                    Log($"投票結果を確認できなかった買い目があります（{unknown.Sum(Function(e) e.TotalYen):#,0}円分）。即PAT の投票履歴で確かめてください。", True)
                End If
                If failed.Count > 0 Then
                    ' Shows the first failed entry's message, or the overall result message when
                    ' that one is empty.
                    Log($"購入できませんでした（{failed.Sum(Function(e) e.TotalYen):#,0}円分）: {If(failed(0).Message = "", result.Message, failed(0).Message)}", True)
                End If

                ' 購入の結果を監査ログに書く
                If auditLog IsNot Nothing Then
                    Dim jEntries = New JsonArray()
                    For Each e In entries
                        jEntries.Add(PurchaseAuditLog.EntryJson(e))
                    Next
                    ' Joins only the non-empty parts with "・". For example, bought 500 and unknown
                    ' 100 give "購入済み 500円・要確認 100円", and an empty result is written as "（結果なし）".
                    Dim resultText = String.Join("・", {If(bought > 0, $"購入済み {bought:#,0}円", ""), If(unknown.Count > 0, $"要確認 {unknown.Sum(Function(e) e.TotalYen):#,0}円", ""), If(failed.Count > 0, $"失敗 {failed.Sum(Function(e) e.TotalYen):#,0}円", ""), If(entries.Any(Function(e) e.Status = LedgerStatus.DryRun), "動作確認（購入していません）", "")}.Where(Function(s) s <> ""))
                    auditLog.Write("purchase.result", $"購入の結果: {If(resultText = "", "（結果なし）", resultText)}",
                                   New JsonObject From {
                                       {"success", result.Success},
                                       {"message", If(result.Message, "")},
                                       {"boughtYen", bought},
                                       {"entries", jEntries}
                                   })
                End If

                Return entries
            Finally
                ' Runs on every exit, including refusals and exceptions, so the id never leaks
                ' into the next call before the slot is freed.
                If auditLog IsNot Nothing Then auditLog.CurrentPurchaseId = ""
                _single.Release()
            End Try
        End Function

    End Class
End Namespace
