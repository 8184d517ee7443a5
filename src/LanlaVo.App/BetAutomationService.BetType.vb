' Selects the bet type and the trifecta method in the purchase page's dropdowns through
' Playwright. SetBetTypeAsync first waits for the bet-type select, then asks
' IsBetTypeAlreadySelectedAsync whether the label is already shown, and changes the selection only
' if it is not. Both paths end with a fixed pause.
Imports Microsoft.Playwright
Imports LanlaVo.Core.Infrastructure

Partial Public NotInheritable Class BetAutomationService

    Private Async Function SetBetTypeAsync(betTypeLabel As String) As Task
        Await WaitVisibleAnyAsync(_page, {"#bet-basic-type", "select#bet-basic-type"}, PurchaseStepTimeoutMs).ConfigureAwait(False)

        ' 既に選択済みならスキップ（誤選択による意図しない通知を防止）
        If Await IsBetTypeAlreadySelectedAsync(betTypeLabel).ConfigureAwait(False) Then
            ' Waits the same 350 ms as after a real selection, so callers see one timing either
            ' way.
            Await _page.WaitForTimeoutAsync(350).ConfigureAwait(False)
            Return
        End If

        Await SelectByLabelFirstVisibleAsync(_page, {"#bet-basic-type", "select#bet-basic-type"}, betTypeLabel).ConfigureAwait(False)
        Await _page.WaitForTimeoutAsync(350).ConfigureAwait(False)
    End Function

    Private Async Function IsBetTypeAlreadySelectedAsync(betTypeLabel As String) As Task(Of Boolean)
        ' Frames are checked in order, and the first frame whose visible select reports non-empty
        ' text decides the result. A missing or hidden select yields '' so the scan moves on, and
        ' frames that throw are skipped.
        For Each frame In _page.Frames.ToList()
            Try
                Dim current = Await frame.EvaluateAsync(Of String)(
                    "() => {
                       const el = document.querySelector('#bet-basic-type');
                       if (!el || !el.offsetParent) return '';
                       const o = el.options[el.selectedIndex];
                       return o ? (o.textContent || '').trim() : '';
                     }").ConfigureAwait(False)
                If current = betTypeLabel Then Return True
                If current <> "" Then Exit For
            Catch
            End Try
        Next
        Return False
    End Function

    Private Async Function SetTrifectaMethodBoxAsync(page As IPage) As Task
        Await WaitVisibleAnyAsync(page, {"#bet-basic-method", "select#bet-basic-method"}, PurchaseStepTimeoutMs)
        ' Selects the method option whose label is "ボックス".
        Await SelectByLabelFirstVisibleAsync(page, {"#bet-basic-method", "select#bet-basic-method"}, "ボックス")
        Await page.WaitForTimeoutAsync(300)
    End Function


End Class
