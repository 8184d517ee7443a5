' Enters a fixed list of trifecta tickets on the normal-bet page in batches and opens the bet list
' after each batch. Venue, race and bet type are chosen once, then each ticket's three horses are
' clicked in finishing order and the unit is set. When a batch is full and real purchase is off,
' it records a note and stops after the first batch.
Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' fixedTickets を購入上限点数ごとに分割して３連単で投入し、分割ごとに購入画面へ進む。
    ''' </summary>
    Public Async Function BuyNiigataFixedTrifectaAsync(placeText As String, raceNoText As String,
                                                       fixedTickets As IEnumerable(Of Integer()),
                                                       unitText As String, Optional proceedPurchase As Boolean = False) As Task
        ' Copies each inner array, so the caller's arrays are not shared.
        Dim tickets As List(Of Integer()) = fixedTickets.Select(Function(t) t.ToArray()).ToList()
        If tickets.Count = 0 Then Throw New Exception("固定パターンがありません。")

        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAsync("３連単").ConfigureAwait(False)

        ' 購入単位に応じた上限点数で分割
        Dim batchSize As Integer = IpatBetLimits.MaxTicketsFor(ParseUnitsText(unitText))
        ' Example: 25 tickets with a limit of 10 gives 3 batches. Malformed tickets are counted
        ' here too.
        Dim batchCount As Integer = CInt(Math.Ceiling(tickets.Count / CDbl(batchSize)))
        Dim submittedTotal As Integer = 0
        Dim batchIndex As Integer = 0
        Dim purchaseSkipped As Boolean = False

        For Each tk As Integer() In tickets
            ' Tickets without exactly three horses are skipped and do not count toward the batch.
            If tk.Length <> 3 Then Continue For

            ' The full batch is flushed only when another ticket is waiting, so a leftover partial
            ' batch is handled after the loop.
            If submittedTotal >= batchSize Then
                Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
                batchIndex += 1
                submittedTotal = 0
                If DryRun OrElse Not proceedPurchase Then
                    LastSplitNote = SplitSkippedNote(batchCount, batchIndex)
                    purchaseSkipped = True
                    Exit For
                End If
                ' 次分割に向けて新規勝式へ復帰し、式別を再指定する
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
                Await SetBetTypeAsync("３連単").ConfigureAwait(False)
            End If

            ' Clears any earlier selection so the three clicks form exactly one ticket.
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, tk(0), 1).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120.0F).ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, tk(1), 2).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120.0F).ConfigureAwait(False)
            Await ClickTrifectaByUmabanScopedAsync(_page, tk(2), 3).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(180.0F).ConfigureAwait(False)
            Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
            submittedTotal += 1
        Next

        ' Skipped when the loop exited early, because that batch was already opened, or when no
        ' valid ticket was entered.
        If Not purchaseSkipped AndAlso submittedTotal > 0 Then
            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
        End If
    End Function

End Class
