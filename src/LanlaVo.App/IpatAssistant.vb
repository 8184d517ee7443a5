' Adapts bet orders for one race to the session's manual-cart purchase and maps the purchase
' result back to per-combination outcomes. PrepareAsync marshals onto the UI thread, then RunAsync
' validates the orders and loads credentials. RunAsync builds cart items through BuildCart,
' applies the DryRun setting, runs the purchase, and expands each cart item through OutcomesOf.
' The odds resolver and the purchase both run on the UI thread that owns the control.
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Voting

''' <summary>
''' IBetAssistant の即PAT 実装。既存の手動カート購入
''' （<see cref="IpatSession.RunManualCartPurchaseAsync"/>）を、購入支援の
''' 呼び出し面に合わせて薄くラップする。
'''
''' 本クラスは <see cref="BetOrder"/> からカートを組み立て、購入結果を
''' <see cref="BetOutcome"/> に展開する橋渡しを引き受ける。
''' 購入は UI スレッド上で行い、<paramref name="oddsOf"/>
''' （既存オッズの解決、UI 所有）もそこから呼ぶ。
''' </summary>
Friend NotInheritable Class IpatAssistant
    Implements IBetAssistant

    ''' <summary>
    ''' Used to marshal work onto the UI thread and to find the form that owns the purchase.
    ''' </summary>
    Private ReadOnly _ui As Control
    Private ReadOnly _session As IpatSession
    Private ReadOnly _store As IpatCredentialStore
    Private ReadOnly _settings As PurchaseSettings
    ''' <summary>既存オッズの解決関数（UI スレッドのみ）。</summary>
    Private ReadOnly _oddsOf As Func(Of RaceKey, BetType, String, OddsValue?)

    Public Sub New(ui As Control, session As IpatSession, store As IpatCredentialStore, settings As PurchaseSettings, oddsOf As Func(Of RaceKey, BetType, String, OddsValue?))
        _ui = ui
        _session = session
        _store = store
        _settings = settings
        _oddsOf = oddsOf
    End Sub

    Public Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), ct As Threading.CancellationToken) As Threading.Tasks.Task(Of BetPrepareResult) Implements IBetAssistant.PrepareAsync
        ' Continuations run asynchronously so that awaiting callers do not resume inline on the UI
        ' thread inside the invoked delegate.
        Dim completion As New Threading.Tasks.TaskCompletionSource(Of BetPrepareResult)(Threading.Tasks.TaskCreationOptions.RunContinuationsAsynchronously)
        ' With a disposed control or no handle, BeginInvoke cannot run, so the task fails at once
        ' instead of never completing.
        If _ui.IsDisposed OrElse Not _ui.IsHandleCreated Then
            completion.SetResult(Failure("画面が閉じられています。"))
            Return completion.Task
        End If
        ' The async lambda catches everything, because an exception escaping an Async Sub would
        ' not reach the returned task. ArgumentException from cart building is already turned into
        ' a failure result, so only other errors arrive here.
        _ui.BeginInvoke(New Action(Async Sub()
                                       Try
                                           completion.TrySetResult(Await RunAsync(orders))
                                       Catch ex As Exception
                                           completion.TrySetException(ex)
                                       End Try
                                   End Sub))
        Return completion.Task
    End Function

    Private Shared Function Failure(message As String) As BetPrepareResult
        Return New BetPrepareResult() With {.Success = False, .Message = message}
    End Function

    ''' <summary>
    ''' 即PAT の入力欄が求める場所表記（「高崎（木）」）。
    ''' 競馬場略称 + 曜日 1 文字。
    ''' </summary>
    Friend Shared Function PlaceText(race As RaceKey) As String
        Const DayKanji As String = "日月火水木金土"
        ' DayOfWeek counts from Sunday as 0, matching the string's order. A Thursday race has the
        ' value 4, which gives "木", so Takasaki becomes "高崎（木）".
        Return $"{race.VenueName}（{DayKanji(CInt(race.RaceDate.DayOfWeek))}）"
    End Function

    ''' <summary>
    ''' 買い目を手動カート項目と賭式のペア列に組み立てる（UI スレッドのみ）。
    ''' 組み立ては <see cref="BetCart"/> を通し、失敗時は賭式名を付けた
    ''' <see cref="ArgumentException"/> を投げる。
    ''' </summary>
    Friend Shared Function BuildCart(orders As IReadOnlyList(Of BetOrder), oddsOf As Func(Of BetType, String, OddsValue?)) As List(Of (Item As PurchaseCartItem, BetType As BetType))
        ' Place and race number come from the first order only, so callers must pass a non-empty
        ' list for one race; RunAsync checks both.
        Dim race As RaceKey = orders(0).Race
        Dim place As String = PlaceText(race)
        Dim race2 As String = $"{race.RaceNo}R"
        Dim result As New List(Of (PurchaseCartItem, BetType))
        For Each order As BetOrder In orders
            Dim label As String = BetTypeInfo.DisplayName(order.BetType)
            ' Combinations are rewritten with "-" in place of "=", so "3=5" becomes "3-5" for the
            ' cart.
            Dim combos As List(Of String) = order.Combinations.Select(Function(c) c.Replace("="c, "-"c)).ToList()
            ' 組み合わせごとの既存オッズ（extra）と補足（notes）を取り、カート項目に載せる。
            Dim extra As New Dictionary(Of String, String)()
            If oddsOf IsNot Nothing Then
                For i As Integer = 0 To combos.Count - 1
                    ' Odds are looked up with the original combination text but stored under the
                    ' rewritten key. Unavailable or missing odds are simply left out.
                    Dim odds As OddsValue? = oddsOf(order.BetType, order.Combinations(i))
                    If odds.HasValue AndAlso odds.Value.IsAvailable Then
                        extra(combos(i)) = odds.Value.ToString()
                    End If
                Next
            End If
            Dim notes As New List(Of String)()
            Dim items As List(Of PurchaseCartItem)
            Try
                items = BetCart.BuildItemsFromCombos(label, combos, order.UnitYen, place, race2, race.DisplayName, extra, notes)
            Catch ex As Exception
                Throw New ArgumentException($"{label}: {ex.Message}", ex)
            End Try
            ' Any note from the builder counts as a rejection of the whole order, even when items
            ' were produced.
            If notes.Count > 0 Then
                Throw New ArgumentException($"{label}: {String.Join(" ", notes)}")
            End If
            ' 組み立てただけで実体のないカートは購入できない。
            If items.Count = 0 Then
                Throw New ArgumentException($"{label}: 購入できる買い目がありません。")
            End If
            For Each item As PurchaseCartItem In items
                ' One order may yield several cart items, and each item keeps the order's bet type
                ' so its result can be mapped back.
                result.Add((item, order.BetType))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' 1 件のカート項目に対応する結果を組み立てる: 成功なら全組み合わせを購入済み
    ''' （DryRun なら入力のみ）、それ以外は残りと未確認の状態に応じて、
    ''' 投票済みの金額と失敗した金額に分けて返す。
    ''' </summary>
    Friend Shared Function OutcomesOf(item As PurchaseCartItem, bt As BetType, result As IpatSession.ManualCartPurchaseResult) As List(Of BetOutcome)
        Dim outcomes As New List(Of BetOutcome)()
        Dim allCombos As List(Of String) = BetCart.ExpandCartItemCombos(item)
        ' A fully succeeded item yields one outcome covering every combination at the item's full
        ' amount.
        If result.Succeeded.Contains(item) Then
            outcomes.Add(MakeOutcome(bt, allCombos, item.AmountYen, If(result.WasDryRun, LedgerStatus.DryRun, LedgerStatus.Confirmed), ""))
            Return outcomes
        End If
        ' 項目ごとのエラーがなければ全体の最初のエラーを使う。
        Dim message As String = Nothing
        ' If the item has no error of its own, the result's first error is used.
        If Not result.Errors.TryGetValue(item, message) Then message = result.FirstError
        Dim unconfirmed As Boolean = result.Unconfirmed.Contains(item)
        Dim remaining As List(Of PurchaseCartItem) = Nothing
        Dim remainingFound As Boolean = result.Remaining.TryGetValue(item, remaining)
        ' 組み合わせごとに投票できなかった金額を集計する。
        Dim failedPerCombo As New Dictionary(Of String, Integer)()
        ' Remaining sub-items are those not yet voted. Their amounts are summed per combination,
        ' since one combination can appear in several sub-items.
        If remainingFound Then
            For Each rc As PurchaseCartItem In remaining
                For Each c As String In BetCart.ExpandCartItemCombos(rc)
                    Dim existing As Integer = 0
                    failedPerCombo.TryGetValue(c, existing)
                    failedPerCombo(c) = existing + rc.AmountYen
                Next
            Next
        ElseIf Not unconfirmed Then
            For Each c As String In allCombos
                failedPerCombo(c) = item.AmountYen
            Next
        End If
        Dim baseStatus As LedgerStatus = If(unconfirmed, LedgerStatus.Unknown, LedgerStatus.Confirmed)
        ' 投票できた金額ごとにまとめる。
        For Each grp As IGrouping(Of Integer, String) In allCombos.
                GroupBy(Function(c) item.AmountYen - (If(failedPerCombo.ContainsKey(c), failedPerCombo(c), 0))).
                Where(Function(g) g.Key > 0)
            ' Combinations are grouped by the amount actually voted, and groups at zero are
            ' dropped. For an item of 1000 yen with combos A and B, where 300 yen of A remains,
            ' this gives A at 700 and B at 1000, and A at 300 is then recorded as failed.
            outcomes.Add(MakeOutcome(bt, grp.ToList(), grp.Key, baseStatus, If(unconfirmed, message, "上限を超えるため分けて投票した途中で止まりました（この買い目は投票済み）。")))
        Next
        ' 投票できなかった金額ごとにまとめて失敗とする。
        For Each grp As IGrouping(Of Integer, String) In allCombos.
                Where(Function(c) failedPerCombo.ContainsKey(c) AndAlso failedPerCombo(c) > 0).
                GroupBy(Function(c) failedPerCombo(c))
            outcomes.Add(MakeOutcome(bt, grp.ToList(), grp.Key, LedgerStatus.Failed, message))
        Next
        Return outcomes
    End Function

    Private Shared Function MakeOutcome(bt As BetType, combos As IEnumerable(Of String), unitYen As Integer, status As LedgerStatus, message As String) As BetOutcome
        ' A Nothing message becomes an empty string.
        Dim o As New BetOutcome() With {.BetType = bt, .UnitYen = unitYen, .Status = status, .Message = If(message, "")}
        For Each c As String In combos
            Dim nums As IEnumerable(Of Integer) = BetCart.ParseComboNumbers(c)
            ' For unordered bet types the numbers are sorted, so "5-3" and "3-5" are formatted the
            ' same way.
            If Not BetTypeInfo.IsOrdered(bt) Then nums = nums.OrderBy(Function(n) n)
            o.Combinations.Add(BetTypeInfo.FormatCombination(bt, nums))
        Next
        Return o
    End Function

    ''' <summary>
    ''' 買い目のカートを組み立てて即PAT の手動カート購入を行い、
    ''' 買い目ごとの結果（BetOutcome）と購入合計額を返す。
    ''' </summary>
    Private Async Function RunAsync(orders As IReadOnlyList(Of BetOrder)) As Threading.Tasks.Task(Of BetPrepareResult)
        If orders.Count = 0 Then Return Failure("買い目がありません。")
        Dim race As RaceKey = orders(0).Race
        ' All orders must share the first order's race, because BuildCart takes place and race
        ' number from it.
        If orders.Any(Function(o) o.Race <> race) Then Return Failure("別のレースの買い目が混ざっています。")

        Dim cred As IpatCredentials = _store.TryLoad()
        If cred Is Nothing OrElse Not cred.IsComplete Then Return Failure("即PAT のログイン情報が保存されていません。ツールバーの「即PAT ▾」→「ログイン情報」で保存してください。")

        ' 買い目のカート構築。
        Dim carts As List(Of (Item As PurchaseCartItem, BetType As BetType))
        Try
            ' Only ArgumentException becomes a failure result. Other exceptions reach
            ' PrepareAsync's task as faults.
            carts = BuildCart(orders, Function(bt, c) _oddsOf(race, bt, c))
        Catch ex As ArgumentException
            Return Failure(ex.Message)
        End Try

        ' 保存済みの一時停止（DryRun）設定を毎回反映してから購入する。
        _session.DryRun = _settings.DryRun

        ' The owning form and a race-specific title are passed along with the items and
        ' credentials.
        Dim res As IpatSession.ManualCartPurchaseResult = Await _session.RunManualCartPurchaseAsync(carts.Select(Function(x) x.Item).ToList(), cred, _ui.FindForm(), $"{race.DisplayName} 馬券購入")

        ' An aborted purchase is reported as a failure, with no per-combination outcomes.
        If res.Aborted Then Return Failure(res.FirstError)

        ' カート項目ごとの結果を買い目の結果へ展開する。
        Dim outcome As New BetPrepareResult() With {.Success = True, .Message = res.FirstError}
        For Each cart As (Item As PurchaseCartItem, BetType As BetType) In carts
            outcome.Outcomes.AddRange(OutcomesOf(cart.Item, cart.BetType, res))
        Next
        ' Only Confirmed outcomes count toward the total, so DryRun, Unknown and Failed outcomes
        ' are excluded. Two combinations at 100 yen each add 200.
        Dim total As Long = outcome.Outcomes.Where(Function(o) o.Status = LedgerStatus.Confirmed).Sum(Function(o As BetOutcome) As Long
                                                                                                             Return CLng(o.UnitYen) * o.Combinations.Count
                                                                                                         End Function)
        ' The sum is kept as a Long and capped at Int32.MaxValue before narrowing, so the
        ' conversion cannot overflow.
        outcome.TotalYen = CInt(Math.Min(total, 2147483647L))
        Return outcome
    End Function

End Class
