' Buys a trifecta formation through the betting page in one or more batches, and can wait for the
' win/place formation number inputs to appear. The purchase normalizes the three columns and
' splits them into plans with IpatBetLimits. It picks the venue and race once. For each plan it
' sets bet type and method, clicks horse numbers column by column, sets the unit and opens the bet
' list.
Option Strict On
Option Explicit On
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' Checks every frame about every 120 ms and returns as soon as any frame has input#no1;
    ''' otherwise throws once timeoutMs has passed.
    ''' </summary>
    Private Async Function WaitWinPlaceFormationReadyAsync(timeoutMs As Integer) As Task
        Dim start = Environment.TickCount
        While True
            ' iframe内の数字入力欄（例: input#no1）が出る = 券種入力UIが有効
            For Each fr In _page.Frames.ToList()
                ' An exception from one frame's query is ignored, so that frame counts as not
                ' ready and polling goes on.
                Try
                    Dim n = Await fr.Locator("input#no1").CountAsync().ConfigureAwait(False)
                    If n > 0 Then
                        Exit While
                    End If
                Catch
                End Try
            Next

            Dim elapsed = CLng(Environment.TickCount) - CLng(start)
            ' TickCount is a wrapping Int32, so widening and adding 2^32 restores the true gap:
            ' start 2147483000, now -2147483000 gives -4294966000 + 4294967296 = 1296 ms.
            If elapsed < 0 Then elapsed += 4294967296L
            If elapsed >= timeoutMs Then
                Throw New Exception("単勝/複勝フォーメーション: input#no1 が出ません（式別/方式が正しく切り替わっていない可能性）")
            End If
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
        End While
    End Function

    Public Async Function BuyTrifectaFormationNativeAsync(
        placeText As String,
        raceNoText As String,
        firstCol As IEnumerable(Of Integer),
        secondCol As IEnumerable(Of Integer),
        thirdCol As IEnumerable(Of Integer),
        amountText As String,
        Optional proceedPurchase As Boolean = False) As Task
        ' Nothing becomes empty, and numbers are de-duplicated and sorted, e.g. {3,1,3} becomes
        ' [1,3].
        Dim col1 = If(firstCol, Array.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()
        Dim col2 = If(secondCol, Array.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()
        Dim col3 = If(thirdCol, Array.Empty(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()

        ' Any empty column aborts before the page is touched.
        If col1.Count = 0 OrElse col2.Count = 0 OrElse col3.Count = 0 Then
            Throw New Exception("3連単フォーメーション: 列データが不足しています。")
        End If

        ' Each plan is one submission built from the normalized columns and the parsed units.
        Dim plans = IpatBetLimits.BuildFormationPlans(True, col1, col2, col3, ParseUnitsText(amountText))

        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        For batchIndex = 0 To plans.Count - 1
            Dim plan = plans(batchIndex)
            ' From the second batch on, the page is prepared for a new entry first.
            If batchIndex > 0 Then
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
            End If

            Await SetBetTypeAndWaitForMethodAsync("３連単").ConfigureAwait(False)
            If Not Await TrySetMethodAsync("フォーメーション").ConfigureAwait(False) Then
                Throw New Exception("3連単フォーメーション: 方式ドロップダウンが見つかりません。")
            End If

            Await WaitTrifectaFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)

            ' Clears any earlier selection so only this plan's numbers end up marked.
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)

            For Each v In plan.Col1
                ' The third argument is the column index (1 to 3).
                Await ClickTrifectaByUmabanScopedAsync(_page, v, 1).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next
            For Each v In plan.Col2
                Await ClickTrifectaByUmabanScopedAsync(_page, v, 2).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next
            For Each v In plan.Col3
                Await ClickTrifectaByUmabanScopedAsync(_page, v, 3).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next

            Await SetUnitAndClickExpandSetAsync(amountText).ConfigureAwait(False)
            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)

            ' With several plans, a dry run or no purchase stops after the first batch and records
            ' a note with the plan count and batch number.
            If plans.Count > 1 Then
                If DryRun OrElse Not proceedPurchase Then
                    LastSplitNote = SplitSkippedNote(plans.Count, batchIndex + 1)
                    Exit For
                End If
            End If
        Next
    End Function
End Class
