' Automates entering a trio formation bet on a Playwright-driven betting page. The three column
' inputs are cleaned, and BuildFormationPlans splits them into one or more plans. Venue and race
' are selected once. Each plan then sets bet type and method, waits for the formation inputs,
' clicks every horse number into its column, sets the amount and opens the bet list. Without a
' real purchase, only the first of several plans is submitted.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService
    Public Async Function BuyTrioFormationNativeAsync(
    placeText As String,
    raceNoText As String,
    firstCol As IEnumerable(Of Integer),
    secondCol As IEnumerable(Of Integer),
    thirdCol As IEnumerable(Of Integer),
    amountText As String,
    Optional proceedPurchase As Boolean = False
) As Task

        ' A null column counts as empty, and each column is deduplicated and sorted, so {5,3,5}
        ' becomes {3,5}.
        Dim axisList = If(firstCol, Enumerable.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()
        Dim partnerList = If(secondCol, Enumerable.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()
        Dim thirdList = If(thirdCol, Enumerable.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()

        ' An empty column throws before the browser is touched.
        If axisList.Count = 0 OrElse partnerList.Count = 0 OrElse thirdList.Count = 0 Then
            Throw New Exception("3連複フォーメーション: 列データが不足しています。")
        End If

        Dim plans = IpatBetLimits.BuildFormationPlans(False, axisList, partnerList, thirdList, ParseUnitsText(amountText))

        Await EnsureNormalBetAsync().ConfigureAwait(False)

        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        ' Each plan is entered as a separate submission on the same race.
        For idx = 0 To plans.Count - 1
            Dim plan = plans(idx)

            ' From the second plan on, the previous submission is reset before new input is
            ' entered.
            If idx > 0 Then
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
            End If

            Await SetBetTypeAndWaitForMethodAsync("３連複").ConfigureAwait(False)

            If Not Await TrySetMethodAsync("フォーメーション").ConfigureAwait(False) Then
                Throw New Exception("3連複フォーメーション: 方式ドロップダウンが見つかりません。")
            End If

            ' Waits up to PurchaseStepTimeoutMs for the formation inputs, because clicking before
            ' they exist would miss.
            Await WaitTrifectaFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)

            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)

            For Each u In plan.Col1
                ' The third argument is the column (1 to 3); a 120 ms pause follows each click.
                Await ClickTrifectaByUmabanScopedAsync(_page, u, 1).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next

            For Each u In plan.Col2
                Await ClickTrifectaByUmabanScopedAsync(_page, u, 2).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next

            For Each u In plan.Col3
                Await ClickTrifectaByUmabanScopedAsync(_page, u, 3).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next

            Await SetUnitAndClickExpandSetAsync(amountText).ConfigureAwait(False)

            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)

            ' With 3 plans in a dry run, this records SplitSkippedNote(3, 1) and stops after the
            ' first plan.
            If plans.Count > 1 AndAlso (DryRun OrElse Not proceedPurchase) Then
                LastSplitNote = SplitSkippedNote(plans.Count, idx + 1)
                Exit For
            End If
        Next
    End Function

    Private Async Function WaitTrifectaFormationReadyAsync(timeoutMs As Integer) As Task
        Dim sw As Integer = Environment.TickCount
        While True
            For Each fr In _page.Frames.ToList()
                Try
                    ' Frames can detach during navigation, so a failing frame is skipped and
                    ' polling continues.
                    Dim c = Await fr.Locator("input#horse1_no1").CountAsync().ConfigureAwait(False)
                    If c > 0 Then Return
                Catch
                End Try
            Next

            ' TickCount wraps past Int32.MaxValue. Adding 2^32 to a negative difference restores
            ' it, so a start of 2147483000 and a now of -2147483000 give 1296 ms.
            Dim elapsed As Long = CLng(Environment.TickCount) - CLng(sw)
            If elapsed < 0 Then elapsed += 4294967296L
            If elapsed >= timeoutMs Then
                Throw New Exception("3連単フォーメーション: input#horse1_no1 が出ません（式別/方式が正しく切り替わっていない可能性）")
            End If
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
        End While
    End Function

End Class
