' Picks a runner by its number on the page and fills text inputs, searching every frame of the
' page. The click routine looks in each frame for rows repeated over vm.oaRacecard whose number
' cell matches, clicks the row's label or else its input, then waits until the input is checked.
' Any failure in a frame records a reason and moves on to the next frame, so only the last frame's
' reason appears in the final exception. The fill routine tries selectors in order and frames
' within each selector, so selector order outranks frame order.
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' 馬番 umaban (1-based) の行で label を、無ければ input を 1 度クリックする。
    ''' </summary>
    Private Async Function ClickTrioByUmabanScopedAsync(page As IPage, umaban As Integer) As Task

        ' Only numbers 1 to 18 are accepted; anything else throws before the page is touched.
        If umaban < 1 OrElse umaban > 18 Then Throw New ArgumentOutOfRangeException(NameOf(umaban))

        Dim inputId As String = "horse_no" & umaban.ToString()
        ' Anchored with optional leading zeros: for 3 it matches "3" and " 03 " but not "13".
        Dim okRx As Regex = New Regex("^\s*0*" & umaban.ToString() & "\s*$")
        Dim reason As String = ""

        ' The frame list is captured once, so frames attached later are not searched.
        Dim frames As List(Of IFrame) = page.Frames.ToList()

        For Each fr As IFrame In frames

            Dim rows As ILocator = fr.Locator("tr[ng-repeat*='vm.oaRacecard']")
            Dim rowAll As ILocator = rows.Filter(New LocatorFilterOptions With {
                .Has = fr.Locator("td.racer-no span").Filter(New LocatorFilterOptions With {.HasTextRegex = okRx})
            })
            Dim row As ILocator = rowAll.First
            If Await row.CountAsync().ConfigureAwait(False) <= 0 Then
                reason = "対象行なし ( td.racer-no span が '" & umaban.ToString() & "' に一致せず )"
                Continue For
            End If

            Try
                Await row.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000}).ConfigureAwait(False)
                Await row.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)

                ' A label is preferred; clicking it toggles its associated input.
                Dim label As ILocator = row.Locator("label[for='" & inputId & "']").First
                If Await label.CountAsync().ConfigureAwait(False) > 0 Then
                    Await label.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                    Await label.ClickAsync().ConfigureAwait(False)
                Else
                    Dim input As ILocator = row.Locator("input#" & inputId).First
                    If Await input.CountAsync().ConfigureAwait(False) <= 0 Then
                        reason = "行は見つかったが label[for='" & inputId & "'] / input#" & inputId & " が無い ( 出走取消の可能性 )"
                        Continue For
                    End If

                    Await input.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                    Await input.ClickAsync().ConfigureAwait(False)
                End If

                Try
                    ' This looks up the id across the whole frame document, not just the row, and
                    ' allows 3 seconds.
                    Await fr.WaitForFunctionAsync("() => { const x=document.querySelector('#" & inputId & "'); return x && x.checked; }", Nothing, New FrameWaitForFunctionOptions With {.Timeout = 3000}).ConfigureAwait(False)
                Catch ex As Exception
                    reason = "クリック後 #" & inputId & " がチェックされない ( 3秒タイムアウト )"
                    Continue For
                End Try
                Return
            Catch ex As Exception
                ' Catches the 10-second visibility wait and click failures, keeping the message
                ' for the final error.
                reason = "クリック処理で例外: " & ex.Message
            End Try

        Next

        Throw New Exception("ClickTrioByUmabanScopedAsync 失敗: umaban=" & umaban.ToString() & " / " & reason)

    End Function


    Private Shared Async Function FillFirstVisibleAsync(page As IPage, selectors As IEnumerable(Of String), value As String) As Task
        Dim frames As List(Of IFrame) = page.Frames.ToList()
        For Each sel As String In selectors
            For Each fr As IFrame In frames
                Dim all As ILocator = fr.Locator(sel)
                If Await all.CountAsync().ConfigureAwait(False) <= 0 Then Continue For
                Dim one As ILocator = all.First
                ' A failed wait or fill silently falls through to the next frame, then the next
                ' selector.
                Try
                    Await one.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000}).ConfigureAwait(False)
                    Await one.FillAsync(value).ConfigureAwait(False)
                    Return
                Catch
                End Try
            Next
        Next
        Throw New Exception("入力欄が見つかりませんでした。")
    End Function

End Class
