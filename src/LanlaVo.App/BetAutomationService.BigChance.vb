' Drives the betting page through Playwright to enter a set of trifecta tickets for one venue and
' race, then opens the bet list. The purchase method first makes sure the normal bet entry screen
' is showing. It then selects venue, race and bet type, and enters each three-horse ticket one at
' a time. Both methods work on the shared _page and search all of its frames.
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService


#Region "BIG CHANCE"
    ''' <summary>
    ''' １着=BOX軸 / ３着=残り7頭 / 3連単
    ''' boxTickets を「軸ごとの [1着, 2着, 3着]」として受け取る
    ''' </summary>
    Public Async Function BuyBigChanceBoxTrifectaAsync(
    placeText As String,
    raceNoText As String,
    boxTickets As IEnumerable(Of Integer()),
    unitText As String,
    Optional proceedPurchase As Boolean = False
) As Task

        ' Each array is copied before use, and an empty sequence is refused before any page
        ' action.
        Dim tickets = boxTickets.Select(Function(a) a.ToArray()).ToList()
        If tickets.Count = 0 Then
            Throw New Exception("BOX買い目がありません。")
        End If

        Await EnsureNormalBetAsync().ConfigureAwait(False)

        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)

        Await SetBetTypeAsync("３連単").ConfigureAwait(False)

        For Each a In tickets
            ' Entries that are not exactly three horse numbers are skipped silently rather than
            ' failing the run.
            If a.Length <> 3 Then Continue For

            ' Selection is cleared per ticket so the previous ticket's marks do not merge into
            ' this one; the short waits let the page register each click before the next.
            Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)

            Await ClickTrifectaByUmabanScopedAsync(_page, a(0), 1).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)

            Await ClickTrifectaByUmabanScopedAsync(_page, a(1), 2).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)

            Await ClickTrifectaByUmabanScopedAsync(_page, a(2), 3).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(180).ConfigureAwait(False)

            Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
        Next

        ' The bet list is opened only after all tickets are set; proceedPurchase is passed on and
        ' defaults to False.
        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function
#End Region


    Private Async Function EnsureNormalBetAsync() As Task

        ' If any frame already shows the bet type control, the entry screen is up and no menu
        ' navigation is done; errors from a frame are ignored.
        For Each fr As IFrame In _page.Frames.ToList()
            Try
                If Await fr.Locator("#bet-basic-type").CountAsync().ConfigureAwait(False) > 0 Then
                    ' 買い目選択画面にいる時の処理
                    Return
                End If
            Catch
            End Try
        Next

        Dim menuT0 = Environment.TickCount

        Do
            Dim clickedNormal = Await TryClickFirstVisibleAsync(_page, {"button:has(img[src*='bet-menu-normal'])", "a:has(img[src*='bet-menu-normal'])", "img[src*='bet-menu-normal']"}, 2000).ConfigureAwait(False)

            If clickedNormal Then
                Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(400).ConfigureAwait(False)
                Await DismissNoticeIfPresentAsync().ConfigureAwait(False)
                Exit Do
            End If

            Dim menuElapsed = CLng(Environment.TickCount) - CLng(menuT0)
            ' TickCount is a 32-bit value that wraps to negative, so adding 2^32 repairs the
            ' difference: start 2147483000 and now -2147483000 give -4294966000 + 4294967296 =
            ' 1296 ms.
            If menuElapsed < 0L Then menuElapsed += 4294967296L

            If menuElapsed >= MenuGraceMs Then
                Dim normalMenuFound As Boolean = False

                For Each fr As IFrame In _page.Frames.ToList()
                    Try
                        If Await fr.Locator("img[src*='bet-menu-normal']").CountAsync().ConfigureAwait(False) > 0 Then
                            normalMenuFound = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next

                ' After the grace period, if the menu image is absent, a dismissed notice restarts
                ' the attempt at once and skips the 6000 ms check; with nothing to dismiss, the
                ' loop ends.
                If Not normalMenuFound Then
                    Dim dismissed = Await DismissNoticeIfPresentAsync().ConfigureAwait(False)
                    If Not dismissed Then Exit Do
                    Continue Do
                End If
            End If

            ' Otherwise attempts stop after about 6 seconds, with 200 ms between them.
            If menuElapsed >= 6000 Then Exit Do

            Await _page.WaitForTimeoutAsync(200).ConfigureAwait(False)
        Loop
    End Function


End Class
