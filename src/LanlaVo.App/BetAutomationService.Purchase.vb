' Drives a browser page through Playwright to place a trio bet given as a three-column formation.
' The columns are first expanded into unique unordered trios. The page is then set to the venue,
' race, trio bet type and box method, and each trio is entered as a three-horse box with the given
' amount. Entries are grouped into submissions capped by a limit taken from the amount. Each full
' group is opened in the bet list and submitted before the page is reset for the next group. In
' dry-run mode, or when purchase is not requested, it stops after the first full group and records
' a note.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

#Region "Purchase Steps"
    ''' <summary>
    ''' Expands a 3連複 formation (three columns of horse numbers) into distinct
    ''' combinations and enters each one as a ボックス selection. When the number
    ''' of entries reaches the per-submission limit, the bet list is opened and
    ''' submitted before the next batch is prepared.
    ''' </summary>
    Public Async Function BuyTrioFormationAsync(placeText As String,
                                                raceNoText As String,
                                                firstCol As IEnumerable(Of Integer),
                                                secondCol As IEnumerable(Of Integer),
                                                thirdCol As IEnumerable(Of Integer),
                                                amountText As String,
                                                Optional proceedPurchase As Boolean = False) As Task
        ' A null column becomes empty and repeats within a column are dropped, so a column that
        ' ends up empty triggers the exception below.
        Dim firsts As List(Of Integer) = If(firstCol, Enumerable.Empty(Of Integer)()).Distinct().ToList()
        Dim seconds As List(Of Integer) = If(secondCol, Enumerable.Empty(Of Integer)()).Distinct().ToList()
        Dim thirds As List(Of Integer) = If(thirdCol, Enumerable.Empty(Of Integer)()).Distinct().ToList()
        If firsts.Count = 0 OrElse seconds.Count = 0 OrElse thirds.Count = 0 Then
            Throw New Exception("3連複フォーメーションの列データが不足しています。")
        End If

        ' Sorted keys drop formations that describe the same unordered trio.
        Dim seen As New HashSet(Of String)()
        Dim combos As New List(Of Integer())()
        For Each first In firsts
            For Each second As Integer In seconds
                ' Picks that reuse a horse are skipped. For example, columns {1}, {1,2} and {2,3}
                ' yield only 1-2-3, because 1-1-x and 1-2-2 are dropped.
                If second <> first Then
                    For Each third In thirds
                        If third <> first AndAlso third <> second Then
                            Dim trio As Integer() = New Integer() {first, second, third}
                            Array.Sort(trio)
                            Dim key As String = CStr(trio(0)) & "-" & CStr(trio(1)) & "-" & CStr(trio(2))
                            If seen.Add(key) Then
                                combos.Add(trio)
                            End If
                        End If
                    Next
                End If
            Next
        Next
        ' Reached when every candidate reuses a horse, for example when all three columns are {5}.
        If combos.Count = 0 Then
            Throw New Exception("3連複フォーメーション: 有効な組合せがありません ( 全列の馬番が重なっています )。")
        End If

        ' The page is set up once here. The bet type, method and readiness wait are repeated after
        ' each submission resets the page.
        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAsync("３連複").ConfigureAwait(False)
        Await SetMethodBoxAsync("ボックス").ConfigureAwait(False)
        Await WaitTrioBoxReadyAsync(_page, PurchaseStepTimeoutMs).ConfigureAwait(False)

        Dim maxPerSubmission As Integer = IpatBetLimits.MaxTicketsFor(ParseUnitsText(amountText))
        ' For example, 25 trios with a limit of 10 give 3 submissions. This count is used only for
        ' the skipped-submission note.
        Dim totalSubmissions As Integer = CInt(Math.Ceiling(CDbl(combos.Count) / CDbl(maxPerSubmission)))
        Dim inSubmission As Integer = 0
        Dim submitted As Integer = 0
        Dim stopped As Boolean = False

        For Each combo In combos
            If combo.Length <> 3 Then Continue For
            ' The limit is checked before a trio is added, so a full group is submitted only when
            ' another trio remains. The last group is sent after the loop.
            If inSubmission >= maxPerSubmission Then
                Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
                submitted += 1
                inSubmission = 0
                ' When not actually purchasing, the loop ends after the first full group, and the
                ' remaining trios are never entered.
                If DryRun OrElse Not proceedPurchase Then
                    LastSplitNote = SplitSkippedNote(totalSubmissions, submitted)
                    stopped = True
                    Exit For
                End If
                Await PrepareNextSubmissionAsync().ConfigureAwait(False)
                Await SetBetTypeAsync("３連複").ConfigureAwait(False)
                Await SetMethodBoxAsync("ボックス").ConfigureAwait(False)
                Await WaitTrioBoxReadyAsync(_page, PurchaseStepTimeoutMs).ConfigureAwait(False)
            End If

            ' Each trio starts from a cleared selection so that earlier clicks don't carry over.
            ' The short pauses give the page time to respond between clicks.
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, combo(0)).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(100).ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, combo(1)).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(100).ConfigureAwait(False)
            Await ClickTrioBoxHorseByIdAsync(_page, combo(2)).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(150).ConfigureAwait(False)
            Await SetUnitAndClickSetAsync(amountText).ConfigureAwait(False)
            inSubmission += 1
        Next

        ' The stopped flag prevents a second submission after an early exit. Otherwise this sends
        ' the final group, which holds up to maxPerSubmission trios.
        If Not stopped AndAlso inSubmission > 0 Then
            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
        End If
    End Function

#End Region

End Class
