' Automates a trifecta box bet on a web page by choosing the bet type and box method, clicking
' each horse, filling the unit amount, and pressing the set button once it is enabled.
Imports System.Text.Json
Imports System.Net.Http
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService

    Private Async Function SetTrifectaBoxAndSetAsync(page As IPage, umabans As IEnumerable(Of Integer), unitText As String) As Task
        ' Duplicates are dropped and the rest sorted ascending, so 5,2,5,7 clicks horses 2, 5 and
        ' 7; fewer than three distinct numbers throws.
        Dim selected = umabans.Distinct().OrderBy(Function(x) x).ToList()
        If selected.Count < 3 Then Throw New Exception("3連単ボックスは3頭以上必要です。")

        Await SelectByLabelFirstVisibleAsync(page, New String() {"#bet-basic-type", "select#bet-basic-type"}, "３連単")
        Await page.WaitForTimeoutAsync(300)
        Await SetTrifectaMethodBoxAsync(page)

        For Each u In selected
            Await ClickTrifectaBoxHorseAsync(page, u)
            Await page.WaitForTimeoutAsync(120)
        Next

        Await FillFirstVisibleAsync(page, New String() {"input[ng-model='vm.nUnit']", "input[aria-labelledby='select-list-amount-unit']"}, unitText)
        ' Tab moves focus out of the amount field after it is filled.
        Await page.Keyboard.PressAsync("Tab", Nothing)
        Await page.WaitForTimeoutAsync(150)

        ' Waits up to 10 seconds for the set button to exist and be enabled; if it never does, the
        ' wait throws and ends the method.
        Await page.WaitForFunctionAsync("() => { const b=document.querySelector(""button[ng-click='vm.onSet()']""); return b && !b.disabled; }", Nothing, New PageWaitForFunctionOptions With {.Timeout = 10000})
        Await ClickFirstVisibleAsync(page, New String() {"button[ng-click='vm.onSet()']", "button.btn-set:has-text('セット')"})
        Await page.WaitForTimeoutAsync(200)
    End Function

End Class
