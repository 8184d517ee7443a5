' Types a unit count into the purchase form's unit input and then presses the "セット" button,
' driving the page with Playwright. It searches every frame for the first visible unit input. It
' writes the value with FillAsync and, if the field does not show it, with a script that sets it
' directly and fires events. After Tab moves focus away, it checks that the value survived. It
' then waits for the button to appear and become enabled before clicking.
Option Strict On
Option Explicit On

Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService
    ''' <summary>
    ''' 口数入力欄に値を入れ、Tab でフォーカスを外してから「セット」の活性化を待ってクリックする。
    ''' </summary>
    Private Async Function SetUnitAndClickSetAsync(unitText As String) As Task
        ' 入力欄を取得（ng-model=vm.nUnit）
        Dim unitSels = {"input[ng-model='vm.nUnit']", "input[aria-labelledby='select-list-amount-unit']"}
        ' This wait is page-wide and only proves some match is visible; the loop below decides
        ' which frame and selector are used.
        Await WaitVisibleAnyAsync(_page, unitSels, PurchaseStepTimeoutMs).ConfigureAwait(False)
        Dim unitInput As ILocator = Nothing
        Dim unitFrame As IFrame = Nothing
        ' Overwritten with the selector that matched, so the script fallback queries the same
        ' selector in the same frame.
        Dim unitSel As String = unitSels(0)
        ' Frames are tried in list order and selectors in array order; a lookup that throws is
        ' skipped. Exit For only leaves the inner loop, so the check after it stops the outer one.
        For Each f In _page.Frames.ToList()
            For Each sel In unitSels
                Try
                    Dim loc = f.Locator(sel)
                    If Await loc.CountAsync().ConfigureAwait(False) > 0 Then
                        Dim first = loc.First
                        If Await first.IsVisibleAsync().ConfigureAwait(False) Then
                            unitInput = first : unitFrame = f : unitSel = sel
                            Exit For
                        End If
                    End If
                Catch
                End Try
            Next
            If unitInput IsNot Nothing Then Exit For
        Next
        If unitInput Is Nothing Then Throw New Exception("口数入力欄 ( vm.nUnit ) が見つかりません")

        ' トリプルクリックで既存値を全選択 → FillAsync で上書きする。
        Try : Await unitInput.ClickAsync(New LocatorClickOptions With {.ClickCount = 3}).ConfigureAwait(False) : Catch : End Try
        ' Errors are swallowed here because the value is read back and compared right after.
        Try : Await unitInput.FillAsync(unitText).ConfigureAwait(False) : Catch : End Try
        Dim beforeUnitVal As String = ""
        ' If(..., "") turns Nothing into an empty string so the comparison is always defined.
        Try : beforeUnitVal = If(Await unitInput.InputValueAsync().ConfigureAwait(False), "") : Catch : beforeUnitVal = "" : End Try
        If beforeUnitVal <> unitText Then
            ' DOM に直接書き込みつつ input/change/blur で Angular に通知。
            ' Angular の ng-model 追従（style 計算 → 「セット」有効化）が走るよう全部発火。
            Try
                ' The prototype setter writes the value through the native property, not any
                ' override on the element; the returned value is ignored and re-read below.
                Await unitFrame.EvaluateAsync("(args) => {
                       const sel = args.sel;
                       const v   = args.v;
                       const el  = document.querySelector(sel);
                       if (!el) return null;
                       const desc = Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype, 'value');
                       if (desc && desc.set) { desc.set.call(el, v); } else { el.value = v; }
                       el.dispatchEvent(new Event('input',  {bubbles:true}));
                       el.dispatchEvent(new Event('change', {bubbles:true}));
                       el.dispatchEvent(new Event('blur',   {bubbles:true}));
                       return el.value;
                     }", New With {.sel = unitSel, .v = unitText}).ConfigureAwait(False)
            Catch
            End Try
            ' This value is not checked yet; the decisive check comes after Tab.
            Try : beforeUnitVal = If(Await unitInput.InputValueAsync().ConfigureAwait(False), "") : Catch : beforeUnitVal = "" : End Try
        End If
        ' blur の代わりに Tab キーでフォーカスを移す。
        ' 口数 input 内部の選択状態を解除するため、Tab による遷移が確実。
        Await _page.Keyboard.PressAsync("Tab").ConfigureAwait(False)
        ' A short pause so handlers fired by losing focus can run before the value is read again.
        Await _page.WaitForTimeoutAsync(180).ConfigureAwait(False)
        ' Tab 後に値を再読込し、正しい値が残っているか確認
        Dim afterTabVal As String = ""
        Try : afterTabVal = If(Await unitInput.InputValueAsync().ConfigureAwait(False), "") : Catch : afterTabVal = "" : End Try
        ' For example, unitText "5" with the field reading "" after Tab throws, reporting both
        ' values.
        If afterTabVal <> unitText Then
            Throw New Exception($"口数入力の確定に失敗しました ( 指定={unitText} 実際={afterTabVal} )")
        End If

        ' 「セット」ボタンが表示されるまで待機
        Await WaitVisibleAnyAsync(_page, {"button[ng-click='vm.onSet()']", "button.btn-set:has-text('セット')"},
            PurchaseStepTimeoutMs).ConfigureAwait(False)
        ' JS が「セット」の disabled を解除するまで待機
        Await unitFrame.WaitForFunctionAsync(
            "() => { const b=document.querySelector(""button[ng-click='vm.onSet()']"") || Array.from(document.querySelectorAll('button.btn-set')).find(x => (x.textContent || '').includes('セット')); return b && !b.disabled; }",
            Nothing, New FrameWaitForFunctionOptions With {.Timeout = 10000}).ConfigureAwait(False)

        ' If the button stays disabled for 10 seconds, the wait above throws and this click never
        ' runs.
        Await ClickFirstVisibleAsync(_page, {
            "button[ng-click='vm.onSet()']",
            "button.btn-set:has-text('セット')"
        }).ConfigureAwait(False)
        ' A brief pause so the page can react to the set before control returns.
        Await _page.WaitForTimeoutAsync(140).ConfigureAwait(False)
    End Function

End Class
