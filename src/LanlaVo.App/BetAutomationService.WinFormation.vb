' Drives a browser page through Playwright to place a win (単勝) formation bet. BuyWinFormationAsync
' moves the page through normal voting, venue, race, bet type and method, then clicks each chosen
' horse, sets the unit count and hands off to the bet list and purchase step. Every step acts on
' the shared _page, so the steps must run in this order on a page that nothing else is driving at
' the same time.
Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService


    ''' <summary>
    ''' Fills the unit field, which is matched by either of two selector forms. It then clicks the
    ''' expand-set button if one can be clicked within 3 seconds, and otherwise clicks the plain set
    ''' button.
    ''' </summary>
    Private Async Function SetUnitAndClickExpandSetAsync(unitText As String) As Task

        Await WaitVisibleAnyAsync(
        _page,
        New String() {
            "input[ng-model='vm.nUnit']",
            "input[aria-labelledby='select-list-amount-unit']"},
        PurchaseStepTimeoutMs).ConfigureAwait(False)

        Await FillFirstVisibleAsync(
        _page,
        New String() {
            "input[ng-model='vm.nUnit']",
            "input[aria-labelledby='select-list-amount-unit']"},
        unitText).ConfigureAwait(False)

        ' Tab moves focus off the input so the page picks up the typed value before the buttons
        ' are checked, and the 120 ms pause gives it time to do so.
        Await _page.Keyboard.PressAsync("Tab").ConfigureAwait(False)
        Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)

        ' Waits up to 8 seconds for either set button to exist and be enabled. A timeout or error
        ' here is swallowed, so the click attempts below still run.
        Try
            Await _page.WaitForFunctionAsync("() => { const b = document.querySelector(""button[ng-click='vm.onExpandSet()']"")         || document.querySelector(""button[ng-click='vm.onSet()']"");         return b && !b.disabled; }",
                Nothing,
                New PageWaitForFunctionOptions() With {.Timeout = 8000}).ConfigureAwait(False)
        Catch
        End Try

        Dim expandBtns As String() = New String() {
            "button[ng-click='vm.onExpandSet()']",
            "button.btn-set:has-text('展開セット')",
            "button:has-text('展開セット')"}

        Dim clicked As Boolean
        clicked = Await TryClickFirstVisibleAsync(_page, expandBtns, 3000).ConfigureAwait(False)

        ' Fallback for when no expand-set button could be clicked. Unlike the attempt above, its
        ' result is not checked here.
        If Not clicked Then
            Await ClickFirstVisibleAsync(
            _page,
            New String() {
                "button[ng-click='vm.onSet()']",
                "button.btn-set:has-text('セット')"}).ConfigureAwait(False)
        End If

        Await _page.WaitForTimeoutAsync(180).ConfigureAwait(False)

    End Function

    Public Async Function BuyWinFormationAsync(
        placeText As String,
        raceNoText As String,
        umabans As IEnumerable(Of Integer),
        unitText As String,
        Optional proceedPurchase As Boolean = False) As Task

        ' Removes duplicates and sorts in ascending order, so input 5, 2, 5 clicks horse 2 and
        ' then horse 5, each only once.
        Dim horses As List(Of Integer) = umabans.Distinct().OrderBy(Function(x) x).ToList()

        ' An empty selection throws before any page action is taken.
        If horses.Count = 0 Then
            Throw New Exception("単勝フォーメーション: 馬番が空です。")
        End If

        ' -----------------------------
        ' 1) 通常投票
        ' -----------------------------
        Await EnsureNormalBetAsync().ConfigureAwait(False)

        ' -----------------------------
        ' 2) 開催場所
        ' -----------------------------
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)

        ' -----------------------------
        ' 3) レース番号
        ' -----------------------------
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        ' -----------------------------
        ' 4) 券種：単勝（これ以外クリックしない）
        ' -----------------------------
        Await SetBetTypeAndWaitForMethodAsync("単勝").ConfigureAwait(False)

        ' -----------------------------
        ' 5) 方式：フォーメーション
        ' -----------------------------
        Await TrySetMethodAsync("フォーメーション").ConfigureAwait(False)

        ' The formation layout must be ready before the selection is cleared and horses are
        ' clicked.
        Await WaitWinPlaceFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)

        ' 既に選択されている場合の解除（念のため）
        Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)

        ' -----------------------------
        ' 7) 馬番クリック（複数選択）
        ' -----------------------------
        For Each ub As Integer In horses
            Await ClickTrioBoxHorseByIdAsync(_page, ub).ConfigureAwait(False)
            ' The fixed pause after each click spaces out the checkbox clicks.
            Await _page.WaitForTimeoutAsync(WinPlaceFormationAfterCheckBoxWaitMs).ConfigureAwait(False)
        Next

        ' -----------------------------
        ' 8) 枚数確認 → 購入
        ' -----------------------------
        Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
        ' proceedPurchase, which is False unless the caller sets it, is passed on unchanged.
        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function


End Class
