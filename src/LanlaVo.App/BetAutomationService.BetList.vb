' Drives the last stage of a purchase in a Playwright page: it opens the bet list, reads the
' displayed total, types that total back into the total-amount field, clicks purchase and, unless
' DryRun is set, presses OK and checks for the result screen. Until the OK click, any step that
' fails throws and stops the purchase. After the OK click, a missing result screen is reported
' through LastPurchaseWarning, LastPurchaseFailure and LastPurchaseInsufficientFunds instead of an
' exception. All steps act on the shared _page through the class's wait, click and fill helpers.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Threading.Tasks
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService


    ' =========================================================
    '  投票実行 ( 馬券購入ボタン ( icon-bet-list 画像 ) から最終確認まで )
    '  仕様 : 準備 ( ログイン～買い目セット～JRA選択～入力 ) のあと、この処理で投票を実行する.
    ' =========================================================
    ' 短い待機時間で進めなければ、例外で購入操作を中止する.

    Private Async Function OpenBetListAndPurchaseAsync(proceedPurchase As Boolean) As Task
        ' 1) 馬券購入ボタン ( icon-bet-list 画像を含む要素 ) を短時間待つ.
        '    ( a 要素・button 要素・img 要素のどれでも反応する )
        Await WaitVisibleAnyAsync(_page, {
            "a:has(img[src*='icon-bet-list'])",
            "button:has(img[src*='icon-bet-list'])",
            "img[src*='icon-bet-list']"
        }, PurchaseStepTimeoutMs).ConfigureAwait(False)
        ' The click uses the same three selectors as the wait, so whichever form the button takes
        ' (link, button or bare image) is the one clicked.
        Await ClickFirstVisibleAsync(_page, {
            "a:has(img[src*='icon-bet-list'])",
            "button:has(img[src*='icon-bet-list'])",
            "img[src*='icon-bet-list']"
        }).ConfigureAwait(False)
        ' SPA 遷移と Angular の描画を待つ.
        Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
        ' A fixed 300 ms pause follows network idle so the list view is rendered before the total
        ' is read.
        Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False)

        ' 2) 表示合計金額（getCalcTotalAmount の .number.ng-binding）を読み取る.
        Dim totalAmountText = Await _page.EvaluateAsync(Of String)("() => {
                  const el = document.querySelector('span.number[ng-bind*=""getCalcTotalAmount""]');
                  if (!el) return '';
                  return (el.textContent || '').replace(/,/g,'').trim();
                }").ConfigureAwait(False)
        ' The script returns an empty string when the total span is missing or has no text.
        If String.IsNullOrWhiteSpace(totalAmountText) Then Throw New Exception("表示合計金額（getCalcTotalAmount）が取得できませんでした。")
        Dim totalAmount As Double = 0
        ' Commas are stripped in the script, so "1,200" arrives as "1200" and parses to 1200 under
        ' the invariant culture.
        If Not Double.TryParse(totalAmountText, NumberStyles.Any, CultureInfo.InvariantCulture, totalAmount) Then
            Throw New Exception($"表示合計金額を数値として解釈できませんでした。( 取得値={totalAmountText} )")
        End If
        ' 合計 0 円の場合は買い目が画面に反映されていないため、ここで中止する.
        If totalAmount <= 0 Then Throw New Exception("購入予定リストが空です ( 合計 0 円 )。買い目のセットが画面に反映されていないため、購入操作を中止しました。")

        ' 3) 取得した表示合計金額を合計金額入力欄に入力し、Tab を押してフォーカスを移動する.
        Await FillFirstVisibleAsync(_page, {
            "input[ng-model='vm.cAmountTotal']",
            "input[aria-labelledby='cart-amount-total-unit']"
        }, totalAmountText).ConfigureAwait(False)
        ' Tab moves focus out of the input so the page takes in the typed value.
        Await _page.Keyboard.PressAsync("Tab").ConfigureAwait(False)
        ' Angular の再計算を待つ.
        Await _page.WaitForTimeoutAsync(200).ConfigureAwait(False)

        ' 4) 「購入する」ボタンが「投票可能」（非 disabled）になるまで短く待ってからクリックする.
        '    ( 可能にならなければ例外で中止する )
        Await WaitVisibleAnyAsync(_page, {
            "button[ng-click='vm.clickPurchase()']",
            "button.btn.btn-lg.btn-primary:has-text('購入する')"
        }, PurchaseStepTimeoutMs).ConfigureAwait(False)
        ' Only the first selector is checked for the disabled flag. The wait lasts up to 10
        ' seconds and throws on timeout, which aborts the purchase.
        Await _page.WaitForFunctionAsync("() => { const b=document.querySelector(""button[ng-click='vm.clickPurchase()']""); return b && !b.disabled; }",
                                     Nothing, New PageWaitForFunctionOptions() With {.Timeout = 10000}).ConfigureAwait(False)
        Await ClickFirstVisibleAsync(_page, {
            "button[ng-click='vm.clickPurchase()']",
            "button.btn.btn-lg.btn-primary:has-text('購入する')"
        }).ConfigureAwait(False)
        ' Evidence is captured before the DryRun check, so a dry run still records the confirm
        ' screen.
        Await RaiseEvidenceAsync("confirm").ConfigureAwait(False)

        ' ドライランではここ ( 確定操作の直前 ) で停止する.
        If DryRun Then Return

        Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False) ' 最終確認の表示を待つ.
        ' 5) 「OK」ボタンを押す.
        Dim okBtn = Await FindOkButtonAsync(_page).ConfigureAwait(False)
        ' A missing OK button throws, as the earlier steps do.
        If okBtn Is Nothing Then Throw New Exception("OKボタンが見つかりません。")
        Await okBtn.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
        Await okBtn.ClickAsync().ConfigureAwait(False)

        ' 6) 投票結果（「投票を受け付けました」＋「続けて投票する」「投票履歴」）を確認する.
        '    失敗時には画面に現れるエラー文面を拾って記録する。
        LastPurchaseWarning = ""
        ' Stays true unless none of the three result markers appears within 8 seconds. The timeout
        ' is caught so that the failure is reported through the properties.
        Dim resultConfirmed As Boolean = True
        Try
            Await WaitVisibleAnyAsync(_page, {
                "button:has-text('続けて投票する')",
                "button:has-text('投票履歴')",
                "text=投票を受け付けました"
            }, 8000).ConfigureAwait(False)
        Catch
            resultConfirmed = False
        End Try
        ' The evidence tag is "result" or "noresult" depending on the outcome.
        Await RaiseEvidenceAsync(If(resultConfirmed, "result", "noresult")).ConfigureAwait(False)
        If Not resultConfirmed Then
            ' 投票結果の画面を確認できなかった ( 漏れのリスクがある状態 )。
            ' 「購入済み」にはせず、警告理由を残す。
            LastPurchaseWarning = "投票結果画面を確認できませんでした ( IPAT側で購入が受け付けられていない可能性。投票履歴を確認してください )"
            ' Errors from the log sink are swallowed so that logging cannot interrupt failure
            ' handling.
            Try
                If LogSink IsNot Nothing Then LogSink.Invoke("[警告] " & LastPurchaseWarning)
            Catch
            End Try
            ' 表示中のダイアログ ( なければ本文 ) の文面を拾ってログ用に残す。
            Dim shownError As String = ""
            Try
                ' Whitespace is collapsed and the text is cut to 300 characters, so a dialog
                ' reading "残高が\n不足しています" yields "残高が 不足しています".
                shownError = Await _page.EvaluateAsync(Of String)("() => {
                      const dlg = document.querySelector('.modal-dialog, .modal, [role=""dialog""]');
                      const t = ((dlg && dlg.innerText) ? dlg.innerText : (document.body ? document.body.innerText : '')) || '';
                      return t.replace(/\s+/g, ' ').trim().slice(0, 300);
                    }").ConfigureAwait(False)
            Catch
            End Try
            ' If() turns a null result, or the empty value left by a failed evaluation, into an
            ' empty string.
            shownError = If(shownError, "").Trim
            ' Any of these words marks the failure as insufficient funds. This branch runs before
            ' the generic one, so a funds message wins.
            If shownError.Contains("限度額") OrElse shownError.Contains("残高") OrElse shownError.Contains("不足") _
                    OrElse shownError.Contains("投票可能金額") OrElse shownError.Contains("購入可能金額") Then
                LastPurchaseInsufficientFunds = True
                LastPurchaseFailure = "購入金額不足 ( 画面表示: " & shownError & " )"
            ElseIf shownError <> "" Then
                LastPurchaseFailure = "投票結果画面を確認できず ( 画面表示: " & shownError & " )"
            Else
                ' With no visible text, the failure message falls back to the warning text.
                LastPurchaseFailure = LastPurchaseWarning
            End If
            Try
                If LogSink IsNot Nothing Then LogSink.Invoke("[購入失敗] " & LastPurchaseFailure)
            Catch
            End Try

            ' 7) 金額不足やエラー表示の場合は、ダイアログを「閉じる」/「OK」で閉じる.
            If LastPurchaseInsufficientFunds OrElse shownError.Contains("エラー") Then
                ' The dialog is closed only for funds failures or text containing "エラー". The close
                ' attempt is limited to 2000 ms, and any error from it is ignored.
                Try
                    Await TryClickFirstVisibleAsync(_page, {
                        "button:has-text('閉じる')",
                        "a:has-text('閉じる')",
                        "button:has-text('OK')",
                        "button:has-text('ＯＫ')"
                    }, 2000).ConfigureAwait(False)
                Catch ex As Exception
                End Try
            End If
        End If
    End Function
End Class
