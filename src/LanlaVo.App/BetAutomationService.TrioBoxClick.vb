' Ticks the checkbox for one horse number on a trio-box betting form in a Playwright page by
' searching every frame for an input whose id is "no" followed by the number. Only the first frame
' that contains that input is tried. If the box is already checked the method returns at once, and
' if it is disabled the method throws. Otherwise it makes up to two rounds of three click
' strategies, checking after each one by reading the DOM checked state through
' IsCheckedInFrameAsync.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    Private Shared Async Function ClickTrioBoxHorseByIdAsync(page As IPage, umaban As Integer) As Task
        If umaban < 1 OrElse umaban > 18 Then
            Throw New ArgumentOutOfRangeException(NameOf(umaban))
        End If

        ' For example, umaban 7 gives id "no7" and selector "input#no7", which the label and row
        ' lookups below also reuse.
        Dim id As String = "no" & umaban.ToString()

        Dim selInput As String = "input#" & id

        ' ToList copies the frame collection into a list before the loop's awaits begin.
        For Each fr In page.Frames.ToList()
            Dim l = fr.Locator(selInput)

            Dim cnt As Integer = 0
            Try
                ' A count failure, such as from a detached frame, is treated as zero so the search
                ' moves on to the next frame.
                cnt = Await l.CountAsync().ConfigureAwait(False)
            Catch
                cnt = 0
            End Try
            If cnt <= 0 Then Continue For

            Dim first = l.First

            Dim already As Boolean = False
            Dim readOk As Boolean = False
            Try
                already = Await first.IsCheckedAsync().ConfigureAwait(False)
                readOk = True
            Catch
                ' 読み間違い：既チェック扱いにしない
                readOk = False
            End Try

            ' Only a confirmed read returns early; an unreadable state falls through to the click
            ' attempts.
            If readOk AndAlso already Then Return

            Dim disabled As Boolean = False
            Dim disabledOk As Boolean = False
            Try
                disabled = Await first.IsDisabledAsync().ConfigureAwait(False)
                disabledOk = True
            Catch
                disabledOk = False
            End Try

            ' Likewise, only a confirmed disabled state throws; an unknown state still attempts
            ' the click.
            If disabledOk AndAlso disabled Then
                Throw New Exception($"3連複BOX: {id} は disabled です（欠場等の可能性）")
            End If

            For attempt As Integer = 1 To 2

                Try
                    Await first.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                Catch
                End Try

                Try
                    ' Force skips Playwright's actionability checks, and errors are swallowed
                    ' because success is judged only by the DOM read that follows.
                    Await first.CheckAsync(New LocatorCheckOptions() With {
                        .Force = True,
                        .Timeout = 1200
                    }).ConfigureAwait(False)
                Catch
                End Try

                Dim now As Boolean = Await IsCheckedInFrameAsync(fr, selInput).ConfigureAwait(False)
                If now Then Return

                Try
                    ' The second strategy clicks the label bound to the input by its for
                    ' attribute, then waits 150 ms before re-reading.
                    Dim span = fr.Locator($"label[for='{id}']")
                    If Await span.CountAsync().ConfigureAwait(False) > 0 Then
                        Await span.First.ClickAsync(New LocatorClickOptions() With {.Timeout = 1500}).ConfigureAwait(False)
                        Await page.WaitForTimeoutAsync(150).ConfigureAwait(False)
                    End If

                Catch
                End Try

                Dim now2 As Boolean = Await IsCheckedInFrameAsync(fr, selInput).ConfigureAwait(False)
                If now2 Then
                    Return
                End If

                Try
                    ' The third strategy clicks a styled check element inside the table row that
                    ' contains the input.
                    Dim tr = fr.Locator($"tr:has(input#{id})")
                    If Await tr.CountAsync().ConfigureAwait(False) > 0 Then
                        Dim td = tr.First
                        Dim box = td.Locator("td.select span.check, td.select .check, span.check").First
                        If Await box.CountAsync().ConfigureAwait(False) > 0 Then
                            Await box.ClickAsync(New LocatorClickOptions() With {.Timeout = 1500}).ConfigureAwait(False)
                            Await page.WaitForTimeoutAsync(150).ConfigureAwait(False)
                        End If
                    End If
                Catch
                End Try

                Dim ok As Boolean = Await IsCheckedInFrameAsync(fr, selInput).ConfigureAwait(False)
                If ok Then Return

                ' A short pause comes before the second round; after two failed rounds the loop
                ' ends and the throw below applies.
                Await page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next

            ' This is reached only in the first frame that had the input, so later frames are
            ' never tried.
            Throw New Exception($"3連複BOX: チェック失敗 umaban={umaban}（id='{id}'）")
        Next

        Throw New Exception($"3連複BOX: input#{id} が見つかりません（フレーム/画面違い or id規則違い）")
    End Function

    ''' <summary>
    ''' Reads the checked property in page JavaScript via querySelector, so only the first match in
    ''' the frame counts; a missing element or an evaluation error yields False.
    ''' </summary>
    Private Shared Async Function IsCheckedInFrameAsync(fr As IFrame, css As String) As Task(Of Boolean)
        Try
            Return Await fr.EvaluateAsync(Of Boolean)(
            "(sel) => { const x = document.querySelector(sel); return !!(x && x.checked === true); }",
            css
        ).ConfigureAwait(False)
        Catch
            Return False
        End Try
    End Function


End Class
