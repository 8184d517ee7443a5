' Parses trio ticket strings into sorted, deduplicated horse-number triples, then drives the
' shared Playwright page through place, race, bet type and box method selection before clicking
' each triple's horses and setting its amount. Tickets are grouped into chunks whose size comes
' from the amount text. Each full chunk is submitted before the form is rebuilt for the next. In
' dry-run or non-purchase mode, processing stops after the first chunk is submitted and a split
' note is recorded.
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' 3連複の固定買い目を各チケットでボックス選択し、「式別・方式確定」で確定してから「発行」するルート。
    ''' 各チケットごとに馬券種類設定 → 「方式ボックス」 → 馬番クリックを一旦完了させてから次チケットへ。
    ''' </summary>
    Public Async Function BuyFixedTrioAsync(
        placeText As String, raceNoText As String,
        trioTickets As IEnumerable(Of String), amountText As String,
        Optional proceedPurchase As Boolean = False) As Task

        ' ---- チケット解析 ----
        Dim seen As New HashSet(Of String)()
        Dim validTickets As New List(Of Integer())()
        ' A null ticket sequence is treated as empty, which then ends in the no-valid-tickets
        ' exception.
        For Each ticketRaw In If(trioTickets, Enumerable.Empty(Of String)())
            Dim ticket = If(ticketRaw, "").Trim()
            If ticket = "" Then Continue For
            Dim horses = ticket.Split("-"c)
            ' Only exactly three dash-separated parts pass, such as "3-1-7". Anything else is
            ' skipped silently.
            If horses.Length <> 3 Then Continue For
            Dim ids As New List(Of Integer)()
            Dim isValid = True
            For Each h In horses
                Dim n As Integer
                ' Each part must parse and lie within 1 to 18. One bad part discards the whole
                ' ticket.
                If Not Integer.TryParse(h.Trim(), n) OrElse n < 1 OrElse n > 18 Then
                    isValid = False
                    Exit For
                End If
                ids.Add(n)
            Next
            If Not isValid OrElse ids.Distinct().Count() <> 3 Then Continue For
            ' Sorting makes the key order-independent, so "7-3-1" and "1-3-7" both become "1-3-7"
            ' and the second is dropped by seen.Add.
            Dim arr = ids.OrderBy(Function(x) x).ToArray()
            Dim key = CStr(arr(0)) & "-" & CStr(arr(1)) & "-" & CStr(arr(2))
            If seen.Add(key) Then validTickets.Add(arr)
        Next
        If validTickets.Count = 0 Then
            Throw New Exception("3連複固定買い目: 有効なチケットがありません。")
        End If

        ' ---- プレ場選択 ----
        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAsync("３連複").ConfigureAwait(False)
        Await SetMethodBoxAsync("ボックス").ConfigureAwait(False)

        Await WaitTrioBoxReadyAsync(_page, PurchaseStepTimeoutMs).ConfigureAwait(False)
        Dim unit As Integer = IpatBetLimits.MaxTicketsFor(ParseUnitsText(amountText))
        ' For example, 7 tickets with a unit of 3 give Ceiling(7 / 3) = 3 chunks.
        Dim splitTotal As Integer = CInt(Math.Ceiling(validTickets.Count / CDbl(unit)))
        Dim splitCount As Integer = 0, chunkTicketIndex As Integer = 0

        ' ---- 各チケット処理 ----
        For Each ticket In validTickets
            ' The check runs before the next ticket, so a full chunk is submitted here only when
            ' another ticket is still waiting.
            If chunkTicketIndex >= unit Then
                Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
                splitCount += 1
                chunkTicketIndex = 0
                ' The counter was already reset to 0, so the final submission below does not run
                ' again after this exit.
                If DryRun OrElse Not proceedPurchase Then
                    LastSplitNote = SplitSkippedNote(splitTotal, splitCount)
                    Exit For
                End If
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
                Await SetBetTypeAsync("３連複").ConfigureAwait(False)
                Await SetMethodBoxAsync("ボックス").ConfigureAwait(False)
                Await WaitTrioBoxReadyAsync(_page, PurchaseStepTimeoutMs).ConfigureAwait(False)
            End If

            ' Clearing first keeps the box to only this ticket's three horses.
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, ticket(0)).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(100.0F).ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, ticket(1)).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(100.0F).ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, ticket(2)).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(150.0F).ConfigureAwait(False)
            Await SetUnitAndClickSetAsync(amountText).ConfigureAwait(False)
            chunkTicketIndex += 1
        Next

        ' Submits the last chunk, whether it is full or partial.
        If chunkTicketIndex > 0 Then
            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
        End If
    End Function

End Class
