' Picks a venue and a race number on the bet-entry screen of the Playwright-driven page. Each
' picker first tries a visible select element through a script run in every frame, and only if
' that reports no match does it wait for and click a matching button. The script acts only while
' the visible #bet-basic-type element marks the bet-entry screen. Both pickers share _page and
' PurchaseStepTimeoutMs and pause 400 ms after a selection.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' 場名を選択する。まずドロップダウン(select)で選択を試み、できなければ場名のボタンをクリックする。
    ''' </summary>
    Private Async Function SelectPlaceAsync(placeText As String) As Task
        Dim needle = If(placeText, "")
        ' Text from the first full-width or ASCII opening parenthesis onward is dropped, so "Tokyo
        ' (2)" gives "Tokyo". Because the test is d > 0, a parenthesis at index 0 leaves the text
        ' whole.
        Dim d = needle.IndexOfAny(New Char() {"（"c, "("c})
        If d > 0 Then needle = needle.Substring(0, d)
        needle = needle.Trim()
        ' An empty needle skips the dropdown. The button selectors below use the untrimmed
        ' placeText, parentheses included, not the needle.
        If needle <> "" Then
            If Await TrySelectDropdownOptionAsync(needle, raceMode:=False).ConfigureAwait(False) Then
                Await _page.WaitForTimeoutAsync(400).ConfigureAwait(False)
                Return
            End If
        End If
        ' The wait and the click use the same selector list, so the click targets whatever became
        ' visible.
        Await WaitVisibleAnyAsync(_page, New String() {
            $"button:has(span.ng-binding:has-text('{placeText}'))",
            $"button:has-text('{placeText}')"
        }, PurchaseStepTimeoutMs).ConfigureAwait(False)
        Await ClickFirstVisibleAsync(_page, New String() {
            $"button:has(span.ng-binding:has-text('{placeText}'))",
            $"button:has-text('{placeText}')"
        }).ConfigureAwait(False)
        Await _page.WaitForTimeoutAsync(400).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' レース No. を選択する。まずドロップダウン(select)で選択を試み、できなければレースのボタンをクリックする。
    ''' </summary>
    Private Async Function SelectRaceAsync(raceNoText As String) As Task
        ' In race mode an option must start with one or two digits followed by R. Needle "1R"
        ' matches "1R" exactly and "1R 10:05" through the regex, but not "11R".
        If Await TrySelectDropdownOptionAsync(If(raceNoText, "").Trim(), raceMode:=True).ConfigureAwait(False) Then
            Await _page.WaitForTimeoutAsync(400).ConfigureAwait(False)
            Return
        End If
        Await WaitVisibleAnyAsync(_page, New String() {
            $"button:has-text('{raceNoText}')",
            $"div:has-text('{raceNoText}')"
        }, PurchaseStepTimeoutMs).ConfigureAwait(False)
        Await ClickFirstVisibleAsync(_page, New String() {
            $"button:has-text('{raceNoText}')",
            $"div:has-text('{raceNoText}')"
        }).ConfigureAwait(False)
        ' Only the button path waits for network idle here; the dropdown path already waits inside
        ' TrySelectDropdownOptionAsync.
        Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle, Nothing).ConfigureAwait(False)
        Await _page.WaitForTimeoutAsync(400).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' 投票入力画面の表示中の select から needle に一致する option を探して選択する。
    ''' 既に選択済み、または選択を変更した場合は True を返す。
    ''' </summary>
    Private Async Function TrySelectDropdownOptionAsync(needle As String, raceMode As Boolean) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(needle) Then
            Return False
        End If
        ' Frames are copied to a list before the loop, and an exception from one frame is
        ' swallowed so the next frame is still tried.
        For Each frame In _page.Frames.ToList()
            Try
                ' The script returns an empty string when the marker is hidden or no visible
                ' select has a matching option. The first visible select with a match wins, and a
                ' bubbling change event lets the page's own handlers react.
                Dim ans = Await frame.EvaluateAsync(Of String)(
                    "(args) => {
                       // 投票入力画面 ( bet/basic ) 以外では使わない。
                       // 投票メニューの「開催要項」にも場名 select があり誤マッチするため、
                       // 式別ドロップダウン ( #bet-basic-type ) の存在を画面判定に使う。
                       const marker = document.querySelector('#bet-basic-type');
                       if (!marker || !marker.offsetParent) return '';
                       const needle   = args.needle;
                       const raceMode = args.raceMode;
                       const matches = (t) => {
                         t = (t || '').trim();
                         if (t === '') return false;
                         if (raceMode) {
                           if (!/^[0-9]{1,2}R/.test(t)) return false;
                           if (t === needle) return true;
                           return new RegExp('^' + needle + '([^0-9R]|$)').test(t);
                         }
                         return t.indexOf(needle) >= 0;
                       };
                       const sels = Array.from(document.querySelectorAll('select'));
                       for (const sel of sels) {
                         if (!sel.offsetParent) continue;  // 非表示の select は対象外
                         const opts = Array.from(sel.options);
                         const idx = opts.findIndex(o => matches(o.textContent));
                         if (idx < 0) continue;
                         if (sel.selectedIndex === idx) return 'already';
                         sel.value = opts[idx].value;
                         sel.dispatchEvent(new Event('change', { bubbles: true }));
                         return 'changed';
                       }
                       return '';
                     }",
                    New With {.needle = needle, .raceMode = raceMode}).ConfigureAwait(False)
                If ans = "already" Then
                    Return True
                End If
                If ans = "changed" Then
                    ' A failed network-idle wait is ignored, and the fixed 600 ms pause still
                    ' runs.
                    Try
                        Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle, Nothing).ConfigureAwait(False)
                    Catch
                    End Try
                    Await _page.WaitForTimeoutAsync(600).ConfigureAwait(False)
                    Return True
                End If
            Catch
            End Try
        Next
        ' False lets the callers fall back to clicking buttons.
        Return False
    End Function
End Class
