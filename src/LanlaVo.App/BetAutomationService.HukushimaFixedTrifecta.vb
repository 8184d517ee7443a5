' Buys a fixed list of trifecta tickets by choosing the place, race and bet type, then clicking
' three horse numbers for each ticket and setting its unit. Tickets are submitted in batches, each
' capped at IpatBetLimits.MaxTicketsFor for the parsed unit.
Partial Public NotInheritable Class BetAutomationService

    Public Async Function BuyHukushimaFixedTrifectaAsync(placeText As String, raceNoText As String, fixedTickets As IEnumerable(Of Integer()), unitText As String, Optional proceedPurchase As Boolean = False) As Task
        Dim tickets = fixedTickets.Select(Function(a) a.ToArray()).ToList()
        If tickets.Count = 0 Then Throw New Exception("固定パターンがありません。")

        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAsync("３連単").ConfigureAwait(False)

        Dim maxTickets As Integer = IpatBetLimits.MaxTicketsFor(ParseUnitsText(unitText))
        Dim totalSubmissions As Integer = CInt(Math.Ceiling(tickets.Count / CDbl(maxTickets)))
        Dim bufferedTicketCount As Integer = 0
        Dim submitCount As Integer = 0
        Dim skippedSubmission As Boolean = False

        For Each t In tickets
            ' Tickets without exactly three numbers are dropped without any notice.
            If t.Length <> 3 Then Continue For

            If bufferedTicketCount >= maxTickets Then
                Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
                submitCount += 1
                bufferedTicketCount = 0
                ' In dry run or without purchase, only the first batch is opened. The loop stops
                ' and records how many of the planned submissions were done.
                If DryRun OrElse Not proceedPurchase Then
                    LastSplitNote = SplitSkippedNote(totalSubmissions, submitCount)
                    skippedSubmission = True
                    Exit For
                End If
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
                Await SetBetTypeAsync("３連単").ConfigureAwait(False)
            End If

            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            ' Positions 1, 2 and 3 are first, second and third place, with short pauses between
            ' clicks.
            Await ClickTrifectaByUmabanScopedAsync(_page, t(0), 1).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, t(1), 2).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, t(2), 3).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(180).ConfigureAwait(False)
            Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
            bufferedTicketCount += 1
        Next

        ' skippedSubmission(全て安全スキップ中) の時と、現在のバッファが空の時は
        ' 最後のOpen/Purchaseを呼ばない。
        If skippedSubmission OrElse bufferedTicketCount <= 0 Then Exit Function

        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function

End Class
