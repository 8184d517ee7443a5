' Buys one cart item on the JRA betting site through a bet service that drives the shared page. It
' validates the amount, venue text and race number before touching the page, and can return to the
' betting home first. It then picks one purchase method by the item's shape and bet type, and
' handles the result dialog. The static failure text and insufficient-funds flag on
' BetAutomationService are cleared before the purchase and read after it, so the purchase call
' must be what sets them.
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

Partial Friend NotInheritable Class IpatSession

    Private Async Function ExecuteCartItemAsync(item As PurchaseCartItem, needReset As Boolean, handleResultDialog As Boolean) As Task

        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        ' The page must already be logged in and set on this session before any item is bought.
        If _page Is Nothing Then Throw New Exception("JRAにログインしていません。")

        Dim betSvc = CreateBetSvc()

        ' Units are hundreds of yen, so 300 yen gives "3"; a bad amount such as 150 still gives 1
        ' here but is rejected just below.
        Dim units As Integer = item.AmountYen \ 100
        Dim unitsText As String = units.ToString()

        ' 入力検証 (金額 / 場名 / レース番号)
        BetAutomationService.LastPurchaseFailure = ""
        ' Clearing both flags first keeps an earlier item's failure from steering the
        ' result-dialog branch for this item.
        BetAutomationService.LastPurchaseInsufficientFunds = False

        If item.AmountYen < 100 OrElse item.AmountYen Mod 100 <> 0 Then
            Throw New Exception($"金額 {item.AmountYen}円 は100円単位ではありません。")
        End If

        Dim placeText As String = If(item.PlaceText, "")
        ' Accepts a venue name matched by NamePattern followed by one weekday kanji in full-width
        ' parentheses; anything else, including a null PlaceText, fails.
        If Not Regex.IsMatch(placeText, "^(" & Core.Models.VenueCatalog.NamePattern & ")（[日月火水木金土]）$") Then
            Throw New Exception($"場名が判定できませんでした ( PlaceText='{item.PlaceText}' )")
        End If

        ' One or two digits then "R", so "11R" passes while "011R" and "R" fail.
        If Not Regex.IsMatch(If(item.RaceNoText, ""), "^\d{1,2}R$") Then
            Throw New Exception($"レース番号が判定できませんでした ( RaceNoText='{item.RaceNoText}' )")
        End If

        ' アイテムごとにホーム復帰（必要に応じて）
        If needReset Then
            Await GoBetHomeAsync().ConfigureAwait(True)
            Await DismissDiscardCartModalIfAnyAsync().ConfigureAwait(True)
            ' A timeout here is swallowed, so the purchase goes ahead even if the menu image never
            ' showed.
            Try
                Await WaitForAnyVisibleAsync(_page, {"img[src*='bet-menu-normal']", "button:has(img[src*='bet-menu-normal'])"}, 8000).ConfigureAwait(True)
            Catch
            End Try
        End If

        ' A ticket list is checked before a method bet, so an item flagged as both is bought as a
        ' ticket list.
        If item.IsTicketList Then
            ' 個別買い目リスト
            Select Case item.BetType
                Case "3連複"
                    Await betSvc.BuyFixedTrioAsync(placeText, item.RaceNoText, item.FixedTickets.ToList(), unitsText, True).ConfigureAwait(True)
                Case "3連単"
                    ' Each ticket string is parsed into three horse numbers and passed as a
                    ' three-element array.
                    Await betSvc.BuyFixedTrifectaAsync(placeText, item.RaceNoText, item.FixedTickets.Select(Function(ticket)
                                                                                                                         Dim tri = BetCart.ParseTripleCombo(ticket)
                                                                                                                         Return New Integer() {tri.Item1, tri.Item2, tri.Item3}
                                                                                                                     End Function).ToList(), unitsText, True).ConfigureAwait(True)
                Case Else
                    Throw New NotSupportedException($"{item.BetType} の個別買い目の一括投票には対応していません。")
            End Select
        ElseIf item.IsMethodBet Then
            ' 方式買い (ボックスや流しなど)
            Await betSvc.BuyNativeAsync(placeText, item.RaceNoText, item.BetType, item.Method,
                                  item.Columns.Select(Function(c) c.ToList()).ToList(), unitsText, True).ConfigureAwait(True)
        Else
            ' 単一点 / フォーメーション
            Select Case item.BetType
                Case "単勝"
                    ' A single horse number is wrapped in a one-element array, so the win
                    ' formation buys exactly one ticket.
                    Dim uma As Integer = BetCart.ParseSingleUmaban(item.Combo)
                    Await betSvc.BuyWinFormationAsync(placeText, item.RaceNoText, New Integer() {uma}, unitsText, True).ConfigureAwait(True)
                Case "複勝"
                    Dim uma As Integer = BetCart.ParseSingleUmaban(item.Combo)
                    Await betSvc.BuyPlaceFormationAsync(placeText, item.RaceNoText, New Integer() {uma}, unitsText, True).ConfigureAwait(True)
                Case "3連複"
                    Dim t = BetCart.ParseTripleCombo(item.Combo)
                    ' With one horse in each position the formation covers just one combination.
                    Await betSvc.BuyTrioFormationAsync(placeText, item.RaceNoText, New Integer() {t.Item1}, New Integer() {t.Item2}, New Integer() {t.Item3}, unitsText, True).ConfigureAwait(True)
                Case "3連単"
                    Dim t = BetCart.ParseTripleCombo(item.Combo)
                    Await betSvc.BuyTrifectaFormationAsync(placeText, item.RaceNoText, New Integer() {t.Item1}, New Integer() {t.Item2}, New Integer() {t.Item3}, unitsText, True).ConfigureAwait(True)
                Case "馬連", "ワイド", "枠連"
                    Dim pairCombo = BetCart.ParsePairCombo(item.Combo)
                    Await betSvc.BuyPairBetAsync(placeText, item.RaceNoText, item.BetType, pairCombo.Item1, pairCombo.Item2, unitsText, True).ConfigureAwait(True)
                Case "馬単"
                    Dim pairCombo = BetCart.ParsePairCombo(item.Combo)
                    Await betSvc.BuyUmatanAsync(placeText, item.RaceNoText, pairCombo.Item1, pairCombo.Item2, unitsText, True).ConfigureAwait(True)
                Case Else
                    Throw New NotSupportedException($"券種「{item.BetType}」は購入に対応していません。")
            End Select
        End If

        ' 結果ダイアログの処理
        ' 戻り値: True=正常完了, False=購入未確認(結果ダイアログ不可視)
        If handleResultDialog Then
            ' In a dry run no purchase is confirmed, so no result dialog is awaited.
            If Not betSvc.DryRun Then
                ' ドライランは購入確定がなく結果ダイアログが出ないため未確認にならない。
                If Not Await betSvc.DismissResultDialogAsync(10000).ConfigureAwait(True) Then
                    ' Insufficient funds, or an error the site shows (the エラー that closes its
                    ' dialog), gets a plain error. Any other missing dialog gets its own exception
                    ' type, because the bet may have gone through.
                    If BetAutomationService.LastPurchaseInsufficientFunds Then
                        Throw New Exception("購入金額が足りませんでした ( " & BetAutomationService.LastPurchaseFailure & " )")
                    ElseIf BetAutomationService.LastPurchaseFailure.Contains("エラー") Then
                        Throw New Exception("投票できませんでした ( " & BetAutomationService.LastPurchaseFailure & " )")
                    Else
                        ' This separate exception type lets callers tell a possibly completed
                        ' purchase apart from a plain failure.
                        Throw New PurchaseUnconfirmedException("購入の OK を押しましたが、投票結果の画面を確認できませんでした。買えている可能性があるため、JRA の投票履歴を確認してください ( 二重購入を防ぐため予約からは外します )。")
                    End If
                End If
                ' Clearing the flags after a confirmed purchase leaves nothing stale for code that
                ' reads them later.
                BetAutomationService.LastPurchaseFailure = ""
                BetAutomationService.LastPurchaseInsufficientFunds = False
            Else
                ' Dry-run branch: it backs out by clicking the first visible cancel, no or stop
                ' control, and any failure while doing so is ignored.
                Try
                    ' キャンセルや次へ行くための処理
                    Await ClickFirstVisibleIfExistsAsync(_page, New String() {
                "button:has-text('キャンセル')", "a:has-text('キャンセル')", "button:has-text('いいえ')", "button:has-text('やめる')"
            }).ConfigureAwait(True)
                    ' A short pause gives the page time to close the dialog before the next item
                    ' starts.
                    Await _page.WaitForTimeoutAsync(300).ConfigureAwait(True)
                Catch
                End Try
            End If
        End If

    End Function

End Class
