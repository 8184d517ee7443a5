' Walks the betting site's vote history in the shared `_page` browser session and saves one image
' per winning ticket into `outputDir`. It also reads the purchase summary into `LastSummary`. The
' flow is fixed: clear any notice, open the history tab, read the summary, and collect the starred
' receipt ids. Then, for each receipt, it opens the detail view, clicks each hit row's ticket
' button, captures the ticket dialog, closes it, and returns to the list. Each step relies on the
' page state left by the step before. The returned count is images written, not receipts
' processed.
Option Strict Off
Option Explicit On
Imports System.IO
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService



    ''' <summary>
    ''' 当選馬券を画像に保存する。
    '''   1. DismissNoticeIfPresentAsync で残置 popup を消す
    '''   2. 投票履歴タブへ移動し、 待機 + スクショで一覧状態を debug_list.png に残す
    '''   3. 購入状況を読み取り、 CollectWinningReceiptIdsAsync で当選マーク★付き受付のみ取得
    '''   4. 受付ごとに詳細クリック -> 「馬券表示」ボタン群を順に開く -> popup 安定待ち -> ipat-ticket 単位でスクショ
    '''   5. 一覧に戻って次へ
    ''' 詳細画面の状態は debug_detail_{id}.png で確認できる。
    ''' </summary>
    ''' <returns>最終的に保存できた当選馬券の総数 ( 件 )</returns>
    Public Async Function CaptureWinningTicketsAsync(outputDir As String, log As Action(Of String)) As Task(Of Integer)
        ' A null `log` is replaced by a do-nothing delegate, so `emit` can be called everywhere
        ' without null checks.
        Dim emit As Action(Of String) = If(log, Sub(s As String)
                                                 End Sub)
        ' A failure to create the folder is swallowed, so the run carries on and the problem only
        ' appears when a screenshot write fails later.
        Try
            Directory.CreateDirectory(outputDir)
        Catch
        End Try
        Dim saved As Integer = 0

        ' Step 1: Dismiss startup popup
        Await DismissNoticeIfPresentAsync().ConfigureAwait(False)

        ' Step 1b: Ensure we are on the vote history tab before reading purchase summary
        emit("投票履歴タブをクリックします...")
        ' The helper's Boolean result decides whether the history list is reachable; nothing below
        ' is read until that succeeds.
        Dim clickedHistoryEarly = Await TryClickFirstVisibleAsync(_page,
            New String() {
                "button:has-text('投票履歴')",
                "a:has-text('投票履歴')"
            }, 5000).ConfigureAwait(False)
        ' A second attempt is made only when `DismissNoticeIfPresentAsync` reports it removed
        ' something, since a notice may have covered the tab; otherwise there is no retry.
        If Not clickedHistoryEarly Then
            ' At home tab: dismiss popup, then try again
            If Await DismissNoticeIfPresentAsync().ConfigureAwait(False) Then
                clickedHistoryEarly = Await TryClickFirstVisibleAsync(_page,
                    New String() {
                        "button:has-text('投票履歴')",
                        "a:has-text('投票履歴')"
                    }, 5000).ConfigureAwait(False)
            End If
        End If
        ' With no history tab, it saves a diagnostic screenshot and returns 0 before any summary
        ' or receipt work, so `LastSummary` keeps its earlier value.
        If Not clickedHistoryEarly Then
            emit("[ERR] 投票履歴タブが見つかりません")
            Await DumpDebugScreenshotAsync(outputDir, "debug_no_history_tab.png", emit).ConfigureAwait(False)
            Return 0
        End If

        ' Step 2: Wait for the list to load
        Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
        ' Network idle alone may come before the list is drawn, so a fixed pause follows; the same
        ' pattern is used after every navigation below.
        Await _page.WaitForTimeoutAsync(1500).ConfigureAwait(False)

        ' Debug list screenshot
        Await DumpDebugScreenshotAsync(outputDir, "debug_list.png", emit).ConfigureAwait(False)

        ' Step 3: Read cumulative + daily purchase summary
        Dim purchaseInfo = Await ReadPurchaseSummaryAsync().ConfigureAwait(False)
        ' The summary is stored before winners are looked up, so it is kept even when the method
        ' later returns 0 for no winners.
        LastSummary = purchaseInfo
        emit("【購入状況】")
        emit("  累計購入金額: " & purchaseInfo.CumulativePurchase.ToString("N0") & " 円")
        emit("  累計払戻金額: " & purchaseInfo.CumulativeRefund.ToString("N0") & " 円")
        emit("  1日分購入金額: " & purchaseInfo.DailyPurchase.ToString("N0") & " 円")
        emit("  1日分払戻金額: " & purchaseInfo.DailyRefund.ToString("N0") & " 円")

        ' Step 4: Collect only winning ( ★ marked ) receipt IDs
        Dim ids = Await CollectWinningReceiptIdsAsync(emit).ConfigureAwait(False)

        emit("当選マーク★付きの受付 " & ids.Count & " 件を確認")
        ' An empty id list ends the run with 0; the list screenshot already taken is the evidence
        ' for checking detection.
        If ids.Count = 0 Then
            emit("★付き受付がありません ( 当選なし or DOM 検出ミス )。debug_list.png を確認してください。")
            Return 0
        End If

        ' Step 5: Process each winning receipt
        For Each receiptId In ids
            emit("受付 " & receiptId & " (★) を開きます...")
            ' Receipts whose link cannot be clicked are skipped without touching `saved`, and the
            ' loop stays on the list page.
            Dim opened = Await ClickReceiptByIdAsync(receiptId).ConfigureAwait(False)
            If Not opened Then
                emit("  [SKIP] " & receiptId & " のリンクが見つかりません")
                Continue For
            End If
            Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(1000).ConfigureAwait(False)
            Await DumpDebugScreenshotAsync(outputDir, "debug_detail_" & receiptId & ".png", emit).ConfigureAwait(False)

            ' ---- 的中行の馬券表示ボタン群を順に開く ----
            Dim hitLocators = Await CollectHitBetShowButtonsAsync(emit).ConfigureAwait(False)
            emit("  ' 的中' 行 = " & hitLocators.Count & " 件 ( 馬券表示ボタン )")

            ' The buttons are collected once per detail page, and their index sets the file
            ' number; with none found the loop body never runs.
            For hitIndex = 0 To hitLocators.Count - 1
                Dim btnLocator = hitLocators(hitIndex)

                Try
                    ' ステップ 1: ボタンが画面内にある事を確認 & 押す
                    Await btnLocator.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                    ' まず要素そのものを click する。
                    Dim jsClicked As Boolean = False
                    ' If clicking the button itself throws, the first inner img is clicked
                    ' instead; if that is also missing, nothing is clicked and the dialog wait
                    ' below just times out.
                    Try
                        Await btnLocator.ClickAsync().ConfigureAwait(False)
                        jsClicked = True
                    Catch
                        jsClicked = False
                    End Try
                    If Not jsClicked Then
                        ' フォールバック: 内側の img を押す
                        Try
                            Dim innerBtn = btnLocator.Locator("img").First
                            Dim innerCount = Await innerBtn.CountAsync().ConfigureAwait(False)
                            If innerCount > 0 Then
                                Await innerBtn.ClickAsync().ConfigureAwait(False)
                            End If
                        Catch
                        End Try
                    End If

                    ' The hit number is one-based and zero-padded to two digits: receipt "123"
                    ' with `hitIndex` 0 gives receipt_123_hit_01.png, and `hitIndex` 11 gives
                    ' receipt_123_hit_12.png.
                    Dim shotFileName = String.Format("receipt_{0}_hit_{1:00}.png", receiptId, hitIndex + 1)
                    Dim hitShotPath = Path.Combine(outputDir, shotFileName)
                    ' ステップ 2: ダイアログ(閉じるボタン) が出現するまで待機 ( 最大 6 秒)
                    Try
                        ' The visible close button inside ipat-ticket marks the dialog as open; a
                        ' timeout is only logged and capture is still attempted.
                        Await _page.Locator("ipat-ticket button:has-text('閉じる')").First.WaitForAsync(New LocatorWaitForOptions With {
                            .State = WaitForSelectorState.Visible,
                            .Timeout = 6000
                        }).ConfigureAwait(False)
                    Catch ex As Exception
                        emit("    popup ( ipat-ticket 閉じるボタン ) が現れない: " & ex.Message)
                    End Try
                    ' ダイアログ描画の安定待ち
                    Await _page.WaitForTimeoutAsync(500).ConfigureAwait(False)

                    ' ステップ 3: 候補要素を順に試し、 最初に見つかった要素だけを screenshot
                    Dim selectors As String() = {
                        "ipat-ticket > div > div",   ' 印刷用要素 本体
                        "ipat-ticket > div",         ' 印刷用要素 の wrapper
                        "ipat-ticket"                 ' 全体
                    }
                    ' Selectors go from the innermost ticket body out to the whole element, and
                    ' only the first usable match is captured.
                    Dim captured As Boolean = False
                    For Each sel In selectors
                        Try
                            Dim el = _page.Locator(sel).First
                            Dim cnt = Await el.CountAsync().ConfigureAwait(False)
                            If cnt <= 0 Then Continue For
                            Dim bbox = Await el.BoundingBoxAsync().ConfigureAwait(False)
                            If bbox Is Nothing Then Continue For
                            ' Tiny boxes are treated as not yet rendered: a 200x20 match fails the
                            ' height check, so the next, wider selector is tried.
                            If bbox.Width < 30 OrElse bbox.Height < 30 Then Continue For
                            Await el.ScreenshotAsync(New LocatorScreenshotOptions With {.Path = hitShotPath}).ConfigureAwait(False)
                            emit(String.Format("    保存({0} {1}x{2}): {3}", sel, CInt(bbox.Width), CInt(bbox.Height), shotFileName))
                            captured = True
                            Exit For
                        Catch ex As Exception
                            emit("    " & sel & " で失敗: " & ex.Message)
                        End Try
                    Next
                    ' If no element qualified, the whole page is captured under the same file name
                    ' so the hit still yields an image.
                    If Not captured Then
                        Try
                            Await _page.ScreenshotAsync(New PageScreenshotOptions With {.Path = hitShotPath, .FullPage = True}).ConfigureAwait(False)
                            emit("    保存(full fallback): " & shotFileName)
                            captured = True
                        Catch ex As Exception
                            emit("    full キャプチャ失敗: " & ex.Message)
                        End Try
                    End If
                    ' A full-page fallback also counts as saved.
                    If captured Then saved += 1

                    ' ステップ 4: 次のボタンが押せる様にダイアログを閉じる
                    Dim closedHit As Boolean = False
                    ' The dialog must close before the next button is clicked, so closing
                    ' escalates: first the ticket's own close button, then generic close
                    ' selectors, then the Escape key.
                    Try
                        Dim dialog = _page.Locator("ipat-ticket button:has-text('閉じる')").First
                        Dim dc = Await dialog.CountAsync().ConfigureAwait(False)
                        If dc > 0 Then
                            Await dialog.ClickAsync().ConfigureAwait(False)
                            closedHit = True
                        End If
                    Catch
                    End Try
                    If Not closedHit Then
                        Dim popupClosed = Await TryClickFirstVisibleAsync(_page,
                            New String() {
                                ".modal:visible button:has-text('閉じる')",
                                "[role='dialog']:visible button:has-text('閉じる')",
                                "button:has-text('閉じる')"
                            }, 1500).ConfigureAwait(False)
                        closedHit = popupClosed
                    End If
                    If Not closedHit Then
                        Try
                            Await _page.Keyboard.PressAsync("Escape").ConfigureAwait(False)
                        Catch
                        End Try
                    End If

                    ' ステップ 5: ダイアログが閉じるのを待つ
                    Try
                        ' It waits for the close button to disappear, and a timeout here is
                        ' ignored; a dialog left open may block the next click, which would
                        ' surface through the catch below.
                        Await _page.Locator("ipat-ticket button:has-text('閉じる')").First.WaitForAsync(New LocatorWaitForOptions With {
                            .State = WaitForSelectorState.Hidden,
                            .Timeout = 3000
                        }).ConfigureAwait(False)
                    Catch
                    End Try

                    ' ステップ 6: 次のボタンを押す前に少し待つ。
                    Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False)

                Catch ex As Exception
                    ' An error in one hit is logged and the loop moves on to the next button; if
                    ' it came after the capture, `saved` has already been increased.
                    emit("    [ERR] " & (hitIndex + 1) & " 件目の馬券表示で例外: " & ex.Message)
                End Try
            Next

            ' 詳細を閉じる
            Await TryClickFirstVisibleAsync(_page,
                New String() {
                    "button:has-text('一覧に戻る')",
                    "a:has-text('一覧に戻る')"
                }, 3000).ConfigureAwait(False)
            ' The return-to-list click result is not checked; these waits give the list time to
            ' render before the next `ClickReceiptByIdAsync`.
            Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(600).ConfigureAwait(False)
        Next

        ' This is the total number of ticket images written across all receipts, including
        ' full-page fallbacks.
        Return saved
    End Function

End Class
