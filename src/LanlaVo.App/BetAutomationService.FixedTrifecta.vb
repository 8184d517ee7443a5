' Enters fixed trifecta combinations through the Playwright-driven betting page after choosing
' venue, race and bet type. Tickets are entered one at a time and submitted in batches capped by
' the ticket limit for the stake unit. In a dry run, or when purchase is off, only the first full
' batch is submitted and a note on the skipped batches is recorded.
Imports Microsoft.Playwright
Imports System.Drawing.Drawing2D
Partial Public NotInheritable Class BetAutomationService

    Public Async Function BuyFixedTrifectaAsync(placeText As String, raceNoText As String, fixedTickets As IEnumerable(Of Integer()), unitText As String, Optional proceedPurchase As Boolean = False) As Task
        Dim list = fixedTickets.Select(Function(t) t.ToArray()).ToList()
        If list.Count = 0 Then Throw New Exception("固定パターンがありません。")
        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAsync("３連単").ConfigureAwait(False)
        ' 単位(100円/200円/...)ごとの上限点数に達したら自動的に入力→開く→購入を実行
        Dim limit = IpatBetLimits.MaxTicketsFor(ParseUnitsText(unitText))
        ' Batch count for the note, e.g. 25 tickets with a limit of 10 gives Ceiling(2.5) = 3;
        ' skipped malformed tickets still count here.
        Dim splitTotal = CInt(Math.Ceiling(list.Count / CDbl(limit)))
        Dim submittedInBatch = 0
        Dim submittedTotal = 0
        Dim splitTriggered = False

        For Each t In list
            ' Combinations without exactly three horse numbers are skipped and do not use a batch
            ' slot.
            If t.Length <> 3 Then Continue For
            ' A full batch is only submitted when another valid ticket arrives, so a last full
            ' batch is left to the submission after the loop.
            If submittedInBatch >= limit Then
                Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
                submittedTotal += 1
                submittedInBatch = 0
                If DryRun OrElse Not proceedPurchase Then
                    LastSplitNote = SplitSkippedNote(splitTotal, submittedTotal)
                    splitTriggered = True
                    Exit For
                End If
                ' After a real purchase the page is reset and the bet type chosen again before the
                ' next batch is entered.
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
                Await SetBetTypeAsync("３連単").ConfigureAwait(False)
            End If
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            ' Positions 1, 2 and 3 are the first, second and third place columns, with short
            ' pauses between clicks.
            Await ClickTrifectaByUmabanScopedAsync(_page, t(0), 1).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, t(1), 2).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, t(2), 3).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(180).ConfigureAwait(False)
            Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
            submittedInBatch += 1
        Next

        ' A final partial or full batch is submitted unless the loop stopped early; with no valid
        ' tickets nothing is opened.
        If Not splitTriggered AndAlso submittedInBatch > 0 Then
            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
        End If
    End Function

End Class
