' Automates a betting page through Playwright. It holds a helper that ticks a bracket checkbox by
' its number in any frame of the page, and a 馬単 purchase routine. The purchase routine selects the
' venue and race, sets the bet type, waits for the form, marks the first-place and second-place
' horse numbers in their columns, enters the unit and opens the bet list. Every step awaits the
' one before it, because each step relies on page state left by the earlier step.
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService

#Region "購入サービス"

    ''' <summary>
    ''' Makes two passes over every frame and returns as soon as one checkbox is confirmed checked.
    ''' The first pass looks up ids built from the bracket number. The second pass picks the
    ''' checkbox by its position among the visible ones. If both passes fail in every frame, it
    ''' throws with the last recorded reason.
    ''' </summary>
    Private Shared Async Function ClickWakurenFrameAsync(page As IPage, wakuNo As Integer) As Task

        ' Only brackets 1 to 8 are accepted, so a value such as 0 or 9 throws before the page is
        ' touched.
        If wakuNo < 1 OrElse wakuNo > 8 Then
            Throw New ArgumentOutOfRangeException(NameOf(wakuNo))
        End If

        Dim lastReason = "チェックボックスが見つかりません"

        Dim allSelectors As New List(Of String) From {
            $"input#frameNo{wakuNo}",
            $"input#waku{wakuNo}",
            $"input#no{wakuNo}"
        }

        ' These selectors run from narrow to broad, and the first one whose visible count reaches
        ' the bracket number is used.
        Dim fallbackSelectors = {
            "tr[ng-repeat*='vm.oaRacecard'] input[type='checkbox']",
            "table input[type='checkbox']",
            "input[type='checkbox']"
        }

        For attempt As Integer = 0 To 1

            ' The frame list is copied first, so the loop works on a fixed snapshot of the frames.
            For Each frame As IFrame In page.Frames.ToList()

                Try
                    Dim cb As ILocator = Nothing

                    If attempt = 0 Then
                        ' ── 1回目: 枠数非依存セレクタ ──
                        For Each sel As String In allSelectors
                            Dim selLoc = frame.Locator(sel)
                            Dim cnt = Await selLoc.CountAsync().ConfigureAwait(False)
                            If cnt > 0 Then
                                Dim c = selLoc.First
                                If Await c.IsVisibleAsync().ConfigureAwait(False) Then
                                    cb = c
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        ' ── 2回目: フォールバック (visible filter) ──
                        For Each fallback As String In fallbackSelectors
                            Dim loc = frame.Locator($"{fallback}:visible")
                            Dim cnt = Await loc.CountAsync().ConfigureAwait(False)
                            ' The checkbox is chosen by position. For example, bracket 3 needs at
                            ' least 3 visible boxes and takes Nth(2), because the index is
                            ' zero-based.
                            If cnt >= wakuNo Then
                                cb = loc.Nth(wakuNo - 1)
                                Exit For
                            ElseIf cnt > 0 Then
                                ' A shortage is only recorded here, and the loop goes on to the
                                ' broader selectors.
                                lastReason = $"可視チェックボックス {cnt} 個 < 枠番 {wakuNo} ( selector={fallback} )"
                            End If
                        Next
                    End If

                    If cb Is Nothing Then Continue For

                    ' The script returns 'disabled' without clicking. Otherwise it clicks, and if
                    ' the box is still unchecked it uses the prototype setter and sends a bubbling
                    ' change event so page listeners see the change. It then returns the final
                    ' state.
                    Dim res As String = Await cb.EvaluateAsync(Of String)("el => {
                           if (el.disabled) return 'disabled';
                           if (!el.checked) { el.click(); }
                           if (!el.checked) {
                             const desc = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'checked');
                             if (desc && desc.set) { desc.set.call(el, true); } else { el.checked = true; }
                             el.dispatchEvent(new Event('change', { bubbles: true }));
                           }
                           return el.checked ? 'checked' : 'unchecked';
                         }").ConfigureAwait(False)

                    If res = "disabled" Then
                        Throw New Exception($"枠連: 枠{wakuNo} は選択不可 ( 欠場枠等 ) です")
                    ElseIf res = "checked" Then
                        ' After 150 ms the state is read again, because page script may clear the
                        ' check after the click.
                        Await page.WaitForTimeoutAsync(150).ConfigureAwait(False)
                        If Await cb.IsCheckedAsync().ConfigureAwait(False) Then
                            Return
                        Else
                            lastReason = "JSクリック後に Angular がチェックを取り消しました"
                        End If
                    Else
                        lastReason = $"JSクリックでもチェックされません ( res={res} )"
                    End If

                Catch ex2 As Exception
                    ' Only the not-selectable error is rethrown, matched by its message text.
                    ' Every other error is stored as the reason, and the next frame is tried.
                    If ex2.Message.Contains("選択不可") Then Throw
                    lastReason = ex2.Message
                End Try

            Next

        Next

        Throw New Exception($"枠連: 枠{wakuNo} のチェックに失敗しました ( {lastReason} )")
    End Function

    ''' <summary>
    ''' Buys 馬単 with first and second as horse numbers. proceedPurchase defaults to False and is
    ''' passed unchanged to OpenBetListAndPurchaseAsync.
    ''' </summary>
    Public Async Function BuyUmatanAsync(
        placeText As String,
        raceNoText As String,
        first As Integer,
        second As Integer,
        unitText As String,
        Optional proceedPurchase As Boolean = False) As Task

        ' Identical horse numbers are rejected before any page interaction.
        If first = second Then
            Throw New Exception($"馬単: 1着と2着が同じ馬番です ( {first} )")
        End If

        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        ' ======================================================
        '   券種選択を待ってから式別を選ぶ
        ' ======================================================
        Await SetBetTypeAndWaitForMethodAsync("馬単").ConfigureAwait(False)

        ' ① 式別が出現するまで待つ
        Await WaitTrifectaFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)

        ' ======================================================
        '   左列=1着, 右列=2着
        ' ======================================================
        Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
        ' Column 1 takes the first-place horse and column 2 the second-place horse, with a 120 ms
        ' pause after each click so the page can apply it.
        Await ClickTrifectaByUmabanScopedAsync(_page, first, 1).ConfigureAwait(False)
        Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
        Await ClickTrifectaByUmabanScopedAsync(_page, second, 2).ConfigureAwait(False)
        Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)

        ' ③ ユニット入力 & SET
        Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)

        ' ④ 買い目リストを開く & 購入
        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function

#End Region

End Class
