' Drives the final confirmation page of a Win5 purchase through the Playwright page held in _page.
' It waits for the buy button and stops if the page shows an over-limit notice or if the displayed
' total differs from order.TotalYen(). It then fills the total field and, when DryRun is set,
' returns before clicking. After the click it reads any error window and the dialog buttons to
' decide whether to return Failed, throw, or report Sent. Sent only means the button and any
' confirmation dialog were pressed.
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Friend NotInheritable Class Win5Automation

    ''' <summary>
    ''' Returns a result or throws; throwing is used for every stop that happens before the buy
    ''' button is clicked.
    ''' </summary>
    Private Async Function ConfirmPurchaseAsync(order As Core.Purchase.Win5Order) As Task(Of Win5SubmitResult)
        Log("購入予定リストを確かめています…")

        '即PAT 最後の確認画面 ( 「購入する」ボタンのある画面 ) が出るまで待つ。
        '【直接買えない予算オーバー時】その購入予定リストにはボタンが無く、「取消」ボタンだけになっている
        'ことがある ( 合計が100万円を超える等)。この場合「購入する」の手前の状態として止める。
        Dim confirmReady As Boolean
        ' Any exception from the wait, not only the 12-second timeout, counts as the buy button
        ' being absent.
        Try
            Await _page.WaitForSelectorAsync(SEL_BUY, New PageWaitForSelectorOptions With {
                .Timeout = 12_000, .State = WaitForSelectorState.Visible})
            confirmReady = True
        Catch
            confirmReady = False
        End Try

        If Not confirmReady Then
            '「取消」しか無いページ = 直接購入できない = 安全に止める。
            Dim cartState = Await CaptureFailureAsync("cart_not_shown")
            ' If the page shows an error window, its text is thrown instead of the generic
            ' message.
            Dim errA = Await ReadErrorWindowAsync()
            If errA <> "" Then
                Throw New Exception("JRA のエラー: " & errA)
            End If
            Throw New Exception(
                "購入予定リスト ( 「購入する」のボタン ) が出ませんでした。中止しました。" &
                If(cartState = "", "", Environment.NewLine & "調査用データ: " & cartState))
        End If

        '念のため、本当に直接買える画面かを二重に確かめる。「制限額を超えています」の表示があれば止める。
        If Await IsOverLimitShownAsync() Then
            Throw New Exception("合計金額が100万円を超えています。買い目・金額を見直してください。")
        End If

        '【全額との整合確認】画面に表示された合計金額と、アプリが計算した全額を照合してから送信する。
        Dim ourTotal As Long = order.TotalYen()
        Dim shownTotal = Await ReadDisplayedTotalYenAsync()
        If Not shownTotal.HasValue Then
            Dim t = Await CaptureFailureAsync("total_unreadable")
            Throw New Exception("画面の合計金額を読み取れませんでした。安全のため中止しました。" & _
                If(t = "", "", Environment.NewLine & "調査用データ: " & t))
        End If
        If shownTotal.Value <> ourTotal Then
            Dim t = Await CaptureFailureAsync("total_mismatch")
            Throw New Exception(String.Format("画面の合計金額 ( {0:#,0}円 ) とアプリの計算 ( {1:#,0}円 ) が一致しません。",
                shownTotal.Value, ourTotal) & _
                If(shownTotal.Value = 0L, Environment.NewLine & "( 画面が0円 = 買い目が購入予定リストに入っていません )", "") & _
                Environment.NewLine & "取消の馬などで買い目がずれた可能性があります。誤発注を防ぐため中止しました。" & _
                If(t = "", "", Environment.NewLine & "調査用データ: " & t))
        End If
        '画面の金額欄にも照合済みの合計金額を明示的に入れる。
        Await FillFieldAsync(SEL_TOTAL_INPUT, shownTotal.Value.ToString(), "合計金額")
        ' Tab moves focus off the total field after it is filled.
        Await PressTabAsync()

        '【動作確認】ここが実物の「購入する」の直前。ここで止めて不安を無くす。
        Await RaiseEvidenceAsync("win5_cart")
        ' The dry run returns after evidence is raised but before any click, with Sent and Failed
        ' left unset.
        If DryRun Then
            Log(String.Format("【動作確認】「購入する」の手前で止めました ( 購入していません。合計 {0:#,0}円 )。", shownTotal.Value))
            Return New Win5SubmitResult With {
                .DryRun = True, .ShownTotalYen = shownTotal.Value,
                .Message = String.Format("動作確認: 「購入する」の手前で止めました ( 合計 {0:#,0}円。購入していません )。", shownTotal.Value)}
        End If
        Await ClickButtonAsync(SEL_BUY, "購入する", 12000)
        '「購入する」を押した直後に出る注意などを取り込んでから、確認ダイアログを読む。
        Await _page.WaitForTimeoutAsync(1_200)
        Dim ePost = Await ReadErrorWindowAsync()
        If ePost <> "" Then
            '「購入する」を押しても続きの確認ダイアログが出なかった場合は「購入は止まった」と判断。
            '注意を残したまま進むと、続く「承諾のボタンが分かりません」の中止の時に、止めた理由として
            '誤表示される ( 目次 596 )。だから Throw する前にここで画面を片づける。
            Dim dlgsAfter As List(Of String) = Await ReadDialogButtonsAsync()
            ' A single button and text without either confirmation phrase means no follow-up
            ' dialog, so the method returns Failed instead of looking for an accept button.
            Dim noSecondDialog As Boolean =
                (dlgsAfter.Count < 2) AndAlso (Not ePost.Contains("よろしいですか")) AndAlso
                (Not ePost.Contains("送信しても"))
            If noSecondDialog Then
                Await CaptureFailureAsync("purchase_error")
                Await RaiseEvidenceAsync("win5_error")
                Return New Win5SubmitResult With {
                    .Failed = True, .Message = "購入できませんでした: " & ePost}
            End If

            '【動作確認】「購入する」を押した後の本物の確認画面を残す。
            Await CaptureFailureAsync("purchase_confirm")
            Await RaiseEvidenceAsync("win5_confirm")
            '承諾のボタンが読み取れないまま押してはならない。
            Log("確認のダイアログが出ました。承諾のボタンを押します。")
            ' The first array lists labels to accept and the second lists labels to avoid; False
            ' means no accept button was identified, and nothing may be pressed blindly.
            Dim proceeded As Boolean = Await ClickDialogButtonAsync(
                {"OK", "はい", "送信する", "実行", "確定"},
                {"キャンセル", "いいえ", "戻る", "中止"})
            If Not proceeded Then
                Await CaptureFailureAsync("confirm_button_notfound")
                Throw New Exception(
                    "確認のダイアログの承諾のボタンが分かりませんでした。投票は成立していません。" &
                    Environment.NewLine & "ダイアログの文: " & ePost &
                    Environment.NewLine & "ボタン: " & String.Join(" / ", dlgsAfter))
            End If
            Await _page.WaitForTimeoutAsync(1_500)

            '「購入する」を確定したあと画面に出るエラー・制限超過などを取り込んでからでないと、
            '成功報告が放置される ( 目次 496 の教訓 )。
            Dim e3 = Await ReadErrorWindowAsync()
            If e3 <> "" Then
                '注意でなくエラーが出たなら「購入は止まった」と判断し Failed にする。
                Dim dlgs As List(Of String) = Await ReadDialogButtonsAsync()
                ' This check uses a threshold of at most one button and tests only the first
                ' phrase, so it is looser than the check before the dialog.
                If dlgs.Count <= 1 AndAlso (Not e3.Contains("よろしいですか")) Then
                    Await CaptureFailureAsync("purchase_error_after_confirm")
                    Await RaiseEvidenceAsync("win5_error")
                    Return New Win5SubmitResult With {
                        .Failed = True, .Message = "購入できませんでした: " & e3}
                End If
            End If
        End If

        ' Reached when no error window followed the click, or after an accepted dialog with no
        ' blocking error.
        Await RaiseEvidenceAsync("win5_sent")
        Log("「購入する」を送りました。")
        Return New Win5SubmitResult With {
            .Sent = True, .ShownTotalYen = shownTotal.Value,
            .Message = String.Format("「購入する」を送りました ( 合計 {0:#,0}円 )。即PAT の投票履歴で、購入できたかを必ず確かめてください。", shownTotal.Value)}
    End Function


End Class
