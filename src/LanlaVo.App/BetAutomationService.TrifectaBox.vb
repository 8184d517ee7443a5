' Automates a trifecta box bet on the IPAT page through Playwright. BuyTrifectaBoxAsync removes
' duplicate horse numbers and compares the combination count with a limit derived from the unit
' amount. Over the limit, it hands the same horses to the formation purchase. Otherwise it
' switches to normal betting, selects venue and race, sets the box and opens the bet list.
' ClickTrifectaBoxHorseAsync searches every frame for a horse's race-card row and clicks its check
' mark, while WarmUpToRaceAsync runs the same navigation early and reports whether the bet-type
' element exists in any frame.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ' =========================================================
    '  3連単ボックス（IPAT）
    ' =========================================================

    ''' <summary>
    ''' 類似IDの誤爆を避けつつ、指定馬番の行内チェックを押す
    ''' </summary>
    Private Async Function ClickTrifectaBoxHorseAsync(page As IPage, umaban As Integer) As Task
        ' Numbers outside 1 to 18 throw before any page work starts.
        If umaban < 1 OrElse umaban > 18 Then Throw New ArgumentOutOfRangeException(NameOf(umaban))

        ' 表記ゆれ対策：0埋め/前後空白/改行を吸収して厳密一致
        Dim numRx = New Regex("^\s*0*" & umaban.ToString() & "\s*$")

        ' Frames are copied with ToList, so the loop works over a snapshot; the first frame where
        ' the whole click sequence succeeds returns at once.
        For Each fr In page.Frames.ToList()

            ' race行→馬番一致行（filter）
            ' ※IPATの馬番列は <td class="racer-no"> 内の span に入っている
            Dim rows = fr.Locator("tr[ng-repeat*='vm.oaRacecard']")
            ' For umaban 5 the pattern accepts "5", "05" or " 5 " with a line break, but rejects
            ' "15", because only whitespace and zeros may come before the digits.
            Dim specificRow = rows.Filter(New LocatorFilterOptions With {
                .Has = fr.Locator("td.racer-no span").Filter(New LocatorFilterOptions With {.HasTextRegex = numRx})
            }).First

            ' A count of zero means this frame has no matching row, so the next frame is tried.
            If (Await specificRow.CountAsync().ConfigureAwait(False)) > 0 Then
                ' Any failure in this block is swallowed by the empty Catch, and the loop moves on
                ' to the next frame: a visibility timeout of 10 s, a missing check span or no
                ' checked state within 3 s. Only when every frame fails does the final exception
                ' surface.
                Try
                    Await specificRow.WaitForAsync(New LocatorWaitForOptions With {
                        .State = WaitForSelectorState.Visible,
                        .Timeout = 10000
                    }).ConfigureAwait(False)

                    Await specificRow.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                    ' 速度重視：待機を短縮
                    Await page.WaitForTimeoutAsync(200).ConfigureAwait(False)

                    ' ★ ボックスのチェックは単一のspan.check要素
                    Dim box = specificRow.Locator("td.select span.check, td.select .check, span.check").First
                    ' This exception is absorbed by the same Catch, so it only skips the frame.
                    If (Await box.CountAsync().ConfigureAwait(False)) <= 0 Then
                        Throw New Exception("ボックス方式：行内に span.check が見つかりませんでした（セレクタ見直しが必要）。")
                    End If
                    Await box.ClickAsync().ConfigureAwait(False)

                    ' クリック反映待ち
                    Await fr.WaitForFunctionAsync(
"() => {
                              const rows = Array.from(document.querySelectorAll(""tr[ng-repeat*='vm.oaRacecard']""));
                              const hasChecked =
                                document.querySelector(""input[type=checkbox]:checked"") ||
                                document.querySelector(""span.check.checked"") ||
                                document.querySelector(""span.check.is-checked"") ||
                                document.querySelector(""span.check.on"") ||
                                document.querySelector(""span.check[aria-checked='true']"") ||
                                document.querySelector(""td.select.selected span.check"") ||
                                document.querySelector(""td.select.on span.check"");
                              return !!hasChecked;
                            }",
                        Nothing,
                        New FrameWaitForFunctionOptions With {.Timeout = 3000}
                    ).ConfigureAwait(False)

                    ' The checked-state script looks at the whole frame document, not just the
                    ' clicked row, so any checked mark there satisfies the wait.
                    Return
                Catch
                End Try
            End If
        Next

        Throw New Exception($"ClickTrifectaBoxHorseAsync 失敗: umaban={umaban}")
    End Function
    ''' <summary>
    ''' 3連単「ボックス」購入
    ''' 1) 通常投票へ遷移 → 競馬場/レース選択
    ''' 2) ボックスの馬番と UnitAmount を設定
    ''' 3) 買い目一覧を開き、（任意）購入まで進める
    ''' </summary>
    Public Async Function BuyTrifectaBoxAsync(placeText As String,
                                          raceNoText As String,
                                          umabans As IEnumerable(Of Integer),
                                          unitText As String,
                                          Optional proceedPurchase As Boolean = False) As Task
        ' Distinct collapses repeats, so {3,3,5,7} becomes three horses.
        Dim boxList = umabans.Distinct().ToList()
        If boxList.Count < 3 Then Throw New Exception("3連単ボックスは3頭以上必要です。")

        ' 点数上限（組数ベース）を適用
        If IpatBetLimits.CountPoints(True, boxList, boxList, boxList) > IpatBetLimits.MaxPointsFor(ParseUnitsText(unitText)) Then
            ' 上限超過時は3連単フォーメーションに委譲
            Await BuyTrifectaFormationNativeAsync(placeText, raceNoText, boxList, boxList, boxList, unitText, proceedPurchase).ConfigureAwait(False)
            ' Returning here keeps the box steps below from running after the formation path has
            ' placed the bet.
            Return
        End If

        ' Mode, venue, race and box setup run strictly in this order, each awaited before the
        ' next.
        Await EnsureNormalBetAsync().ConfigureAwait(False)

        ' 会場・レース
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        Await SetTrifectaBoxAndSetAsync(_page, boxList, unitText).ConfigureAwait(False)

        ' With proceedPurchase left False, the flow stops once the bet list is open.
        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' 採用直前に短時間だけ事前ウォームアップを行う。
    ''' 通常投票モードへの切替・会場・レース選択まで済ませておく。
    ''' </summary>
    Public Async Function WarmUpToRaceAsync(placeText As String, raceNoText As String) As Task(Of Boolean)
        ' Any navigation error lands in the outer Catch and yields False, so callers get a result
        ' instead of an exception.
        Try
            Await EnsureNormalBetAsync().ConfigureAwait(False)
            Await SelectPlaceAsync(placeText).ConfigureAwait(False)
            Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

            ' ★ 投票画面の要素がいずれかのフレームに存在するか確認
            Dim ready As Boolean = False
            For Each fr In _page.Frames.ToList()
                Try
                    ' Errors in a single frame, such as a detached one, are ignored so the
                    ' remaining frames are still checked.
                    If (Await fr.Locator("#bet-basic-type").CountAsync().ConfigureAwait(False)) > 0 Then
                        ready = True
                        Exit For
                    End If
                Catch
                End Try
            Next
            ' True only when #bet-basic-type was found in at least one frame.
            Return ready
        Catch ex As Exception
            Try
                ' The log call has its own guard so a failing sink cannot replace the False result
                ' with an exception.
                If LogSink IsNot Nothing Then LogSink.Invoke($"[警告] 事前ウォームアップに失敗: {ex.Message}")
            Catch
            End Try
            Return False
        End Try
    End Function
End Class
