' Buys a place formation bet by driving the Playwright page in a fixed order: normal betting,
' venue, race, bet type, formation method, horse clicks, unit, then the bet list. The horse
' numbers are first reduced to a sorted distinct list, and proceedPurchase is passed through to
' the final step.
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService

    '============================================================
    ' 複勝フォーメーション
    '============================================================
    Public Async Function BuyPlaceFormationAsync(
    placeText As String,
    raceNoText As String,
    umabans As IEnumerable(Of Integer),
    unitText As String,
    Optional proceedPurchase As Boolean = False
) As Task
        ' Each horse is clicked only once and in ascending order; for example, {5, 2, 5} gives
        ' clicks on 2 and then 5.
        Dim uList = umabans.Distinct().OrderBy(Function(x) x).ToList()
        If uList.Count = 0 Then Throw New Exception("複勝フォーメーション: 馬番が空です。")

        Await EnsureNormalBetAsync().ConfigureAwait(False)

        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        Await SetBetTypeAndWaitForMethodAsync("複勝").ConfigureAwait(False)

        ' メソッド「フォーメーション」を選択する
        Await TrySetMethodAsync("フォーメーション").ConfigureAwait(False)
        ' The formation layout must be ready before selections are cleared or horses are clicked.
        Await WaitWinPlaceFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)

        Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)

        ' 馬番を順にクリック
        For Each u In uList
            Await ClickTrioBoxHorseByIdAsync(_page, u).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(WinPlaceFormationAfterCheckBoxWaitMs).ConfigureAwait(False)
        Next

        Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)

        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function

End Class
