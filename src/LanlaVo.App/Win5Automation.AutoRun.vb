' Clears leftovers from an earlier session before an automated run, so a previous selection is
' never ordered without confirmation, and makes sure the WIN5 menu is on screen.
' ResetSpaStateAsync works in a fixed order on the shared _page: first it closes any open dialog,
' then it empties a leftover purchase list, and finally it reroutes the page if that list is still
' visible. The first two steps throw to abort the run, while the last one swallows its errors.
Imports System.Text.Json
Imports Microsoft.Playwright

Partial Friend NotInheritable Class Win5Automation

#Region "状態のリセット"

    Private Async Function ResetSpaStateAsync() As Task
        ' 自動操作で START を飛ばす前に、以前のダイアログ/購入カートが残っていると
        ' 確認せずにまとめて発注してしまいます。確実に閉じられた時だけ続行します。
        '1) 残っているブラウザダイアログを先に閉じる（キャンセル側を好む）。
        Dim dialogText = Await ReadErrorWindowAsync().ConfigureAwait(True)
        If dialogText <> "" Then
            ' The buttons are read before any click, so the count reflects the dialog as it was
            ' shown.
            Dim buttons = Await ReadDialogButtonsAsync().ConfigureAwait(True)
            Log("前のダイアログが残っています。閉じます。")
            Dim clicked = Await ClickDialogButtonAsync(
                {"キャンセル", "いいえ", "戻る", "中止"}, {}).ConfigureAwait(True)
            ' 「よろしいですか？」系・複数選択肢のダイアログでは OK を押さず、
            ' 意図しない操作を避けます。
            If Not clicked AndAlso Not (buttons.Count > 1 OrElse dialogText.Contains("よろしいですか") OrElse dialogText.Contains("送信しても")) Then
                clicked = Await ClickDialogButtonAsync({"OK"}, {}).ConfigureAwait(True)
            End If
            If Not clicked Then
                Await CaptureFailureAsync("stale_dialog").ConfigureAwait(True)
                Throw New Exception("前の確認のダイアログが残っていて、安全に閉じられませんでした。" _
                                    & Environment.NewLine & "誤ってその買い目を発注しないよう中止します。アプリを起動し直してから、もう一度お試しください。" & Environment.NewLine & "ダイアログの文: " & dialogText)
            End If
            Await _page.WaitForTimeoutAsync(400).ConfigureAwait(True)
        End If

        '2) 前の購入予定リストが残っていれば、勝手に発注されないよう空にする。
        Try
            Dim cartHasItems = Await IsVisibleAsync("win5-bet-list-cart .content").ConfigureAwait(True)
            ' A visible content element in either list counts as leftover items.
            If cartHasItems OrElse Await IsVisibleAsync("win5-bet-list .content").ConfigureAwait(True) Then
                Log("前の購入予定リストが残っています。閉じます。")
                Dim cartCleared As Boolean = True
                Try
                    Await _page.Locator( _
                        "button[ng-click='vm.clickCancelPurchase()']").First.ClickAsync(New LocatorClickOptions With {.Timeout = 5000}).ConfigureAwait(True)
                Catch
                    ' A failed or timed-out click (5000 ms) isn't fatal here; the root hash
                    ' navigation below is used instead.
                    cartCleared = False
                End Try

                ' カートが閉じられなかった場合は、画面をトップへ戻します。
                If Not cartCleared Then
                    Await _page.EvaluateAsync("() => { window.location.hash = '#!/'; }").ConfigureAwait(True)
                    Await _page.WaitForTimeoutAsync(400).ConfigureAwait(True)
                End If

                Await _page.WaitForTimeoutAsync(600).ConfigureAwait(True)
            End If
        Catch ex As Exception
            ' Any failure in this step is rethrown, so the run stops rather than going on with a
            ' possibly filled cart.
            Throw New Exception("前の購入予定リストを確実に閉じられませんでした。" _
                                & Environment.NewLine & "誤ってその買い目を発注しないよう中止します。アプリを起動し直してから、もう一度お試しください。", ex)
        End Try

        '3) 購入予定リストがまだ見えていれば、画面を WIN5 のホームへ戻し直す。
        Try
            If Await IsVisibleAsync("win5-bet-list-cart .content").ConfigureAwait(True) Then
                ' Passing through '#!/' before '#!/win5/home' makes sure the hash actually changes
                ' even if the page is already at home.
                Await _page.EvaluateAsync("() => { window.location.hash = '#!/'; }").ConfigureAwait(True)
                Await _page.WaitForTimeoutAsync(400).ConfigureAwait(True)
                Await _page.EvaluateAsync("h => { window.location.hash = h; }", "#!/win5/home").ConfigureAwait(True)
                Await _page.WaitForTimeoutAsync(600).ConfigureAwait(True)
            End If
        Catch
        End Try
    End Function

#End Region

#Region "WIN5 ガイドの読み込み（メニュー経由）"
    Private Async Function EnsureWin5GuideLoadedAsync() As Task
        ' Navigation happens only when SEL_MENU isn't visible; otherwise the method returns at
        ' once.
        If Not Await IsVisibleAsync(SEL_MENU).ConfigureAwait(True) Then
            Log("WIN5 のメニューを通って、レースの情報を読み込みます…")
            Await NavHashAsync("#!/win5/home", SEL_MENU).ConfigureAwait(True)
            Await _page.WaitForTimeoutAsync(400).ConfigureAwait(True)
        End If
    End Function

#End Region

End Class
