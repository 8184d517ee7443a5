' Drives the shared page through a two-number bet for one of three bet types, calling the shared
' steps in a fixed order: normal bet mode, place, race, then bet type. It then waits for that
' type's selection grid and clicks the two picks, pausing 120 ms after each click. Finally it sets
' the unit and hands proceedPurchase to the bet list step.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService
    Public Async Function BuyPairBetAsync(placeText As String, raceNoText As String, betTypeLabel As String, a As Integer, b As Integer, unitText As String, Optional proceedPurchase As Boolean = False) As Task
        ' Any label other than these three throws before any page step runs.
        If (betTypeLabel <> "馬連") AndAlso (betTypeLabel <> "ワイド") AndAlso (betTypeLabel <> "枠連") Then
            Throw New ArgumentException($"BuyPairBetAsync は 馬連/ワイド/枠連 専用です ( 指定: {betTypeLabel} )")
        End If

        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAndWaitForMethodAsync(betTypeLabel).ConfigureAwait(False)

        If betTypeLabel = "枠連" Then
            Await WaitWakurenReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            ' With equal frames, say a = b = 3, the repdigit control is clicked first and then
            ' frame 3 once; otherwise frame a and then frame b are clicked.
            If a = b Then
                Await ClickWakurenRepdigitAsync(_page).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
                Await ClickWakurenFrameAsync(_page, a).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Else
                Await ClickWakurenFrameAsync(_page, a).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
                Await ClickWakurenFrameAsync(_page, b).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            End If
        Else
            Await WaitWinPlaceFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, a).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)

            ' With equal numbers the horse is clicked only once, so a = b = 5 selects horse 5
            ' alone.
            If b <> a Then
                Await ClickTrioBoxHorseByIdAsync(_page, b).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            End If
        End If

        ' Both branches end here, so the unit is set only after the selections are made.
        Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function

End Class
