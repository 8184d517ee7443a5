' Resets the page's current selection, either by clicking a clear button or else by unchecking
' every checked radio and checkbox through page script, then pauses briefly so the page can
' settle.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService
    Private Async Function ClearSelectionIfPossibleAsync() As Task
        Dim selectors As String() = {
            "button[ng-click='vm.onClear()']",
            "button:has-text('クリア')",
            "button:has-text('選択解除')"
        }
        ' The script fallback below runs only when the helper reports no click for any of the
        ' three selectors.
        If Await TryClickFirstVisibleAsync(_page, selectors, 300).ConfigureAwait(False) Then
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Return
        End If
        Try
            ' Each unchecked box dispatches input and change events so the page model follows; errors
            ' are ignored.
            Await _page.EvaluateAsync("() => {" & vbLf &
"  const inputs = Array.from(document.querySelectorAll('input[type=radio],input[type=checkbox]'));" & vbLf &
"  for (const x of inputs) {" & vbLf &
"    if (x.checked) { x.checked = false; x.dispatchEvent(new Event('input', { bubbles: true })); x.dispatchEvent(new Event('change', { bubbles: true })); }" & vbLf &
"  }" & vbLf &
"}").ConfigureAwait(False)
        Catch
        End Try
        ' Reached after the script fallback even when the script threw, because its exception is
        ' swallowed.
        Await _page.WaitForTimeoutAsync(80).ConfigureAwait(False)
    End Function

End Class
