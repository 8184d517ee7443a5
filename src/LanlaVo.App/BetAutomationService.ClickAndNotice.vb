' Finds and clicks page controls across every frame, and gets past an important-notice screen
' before normal page work. ClickFirstVisibleAsync tries selectors in the given order, and
' DismissNoticeIfPresentAsync polls the shared _page until it either sees a notice or sees a
' ready-page marker. Only a detected notice leads to an OK click, followed by a wait for network
' idle.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService
    ''' <summary>
    ''' Selector order wins over frame order, and the frame list is taken once at the start. Only
    ''' the first match in each frame is tried. If it does not become visible within 10 seconds or
    ''' the click fails, the error is swallowed and the next frame or selector is tried. The method
    ''' throws only when no candidate was clicked.
    ''' </summary>
    Private Shared Async Function ClickFirstVisibleAsync(page As IPage, selectors As IEnumerable(Of String)) As Task
        Dim pages As List(Of IFrame) = page.Frames.ToList()

        For Each sel In selectors
            For Each fr In pages
                Dim matches As ILocator = fr.Locator(sel)
                Dim count As Integer = Await matches.CountAsync().ConfigureAwait(False)
                If count > 0 Then
                    Dim loc As ILocator = matches.First
                    Try
                        Await loc.WaitForAsync(New LocatorWaitForOptions() With {
                     .State = WaitForSelectorState.Visible, .Timeout = 10000}).ConfigureAwait(False)
                        Await loc.ClickAsync().ConfigureAwait(False)
                        Return
                    Catch
                    End Try
                End If
            Next
        Next

        Throw New Exception("ボタンが見つかりませんでした。")
    End Function

    Private Async Function DismissNoticeIfPresentAsync() As Task(Of Boolean)
        Try
            Dim hasNotice As Boolean = False

            ' There are at most six checks, with a 300 ms wait after each one that finds nothing.
            ' For example, if the voting-history control is visible on the second check, the loop
            ' ends with hasNotice still False and the method returns False.
            For attempt As Integer = 1 To 6
                Try
                    If _page.Url.IndexOf("announce", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        hasNotice = True
                    End If
                Catch
                End Try

                If Not hasNotice Then
                    For Each fr In _page.Frames.ToList()
                        ' The empty default keeps Contains from failing when reading the text
                        ' throws, for example for a detached frame.
                        Dim bodyText As String = ""
                        Try
                            bodyText = Await fr.Locator("body").InnerTextAsync().ConfigureAwait(False)
                        Catch
                        End Try
                        If bodyText.Contains("重要なお知らせ") Then
                            hasNotice = True
                            Exit For
                        End If
                    Next
                End If

                If hasNotice Then Exit For

                ' A visible ready marker means the normal page has loaded, so polling stops
                ' without looking for a notice.
                Dim foundReadySelector As Boolean = False

                Dim candidateReadySelectors As String() = {
                    "#bet-basic-type",
                    "button:has-text('投票履歴')",
                    "a:has-text('投票履歴')"
                }
                For Each rs In candidateReadySelectors
                    For Each fr In _page.Frames.ToList()
                        Try
                            Dim loc As ILocator = fr.Locator(rs)
                            If Await loc.CountAsync().ConfigureAwait(False) > 0 AndAlso
                               Await loc.First.IsVisibleAsync().ConfigureAwait(False) Then
                                foundReadySelector = True
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                    If foundReadySelector Then Exit For
                Next
                If foundReadySelector Then Exit For

                Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False)
            Next

            If Not hasNotice Then Return False

            LogLine("JRAのお知らせ画面を検出したのでOKで通過します。")
            Dim noticeOkClicked As Boolean = Await TryClickFirstVisibleAsync(_page,
                New String() {
                    "button:has-text('OK')",
                    "input[type='submit'][value='OK']",
                    "input[type='button'][value='OK']",
                    "a:has-text('OK')"
                }, 3000).ConfigureAwait(False)
            If noticeOkClicked Then
                Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False)
                LogLine("お知らせ画面をOKで通過しました。")
            Else
                LogLine("お知らせ画面のOKボタンを押せませんでした。")
            End If
            ' False here means the notice was seen but its OK button could not be clicked, so
            ' callers cannot tell this apart from no notice at all.
            Return noticeOkClicked
        Catch
            Return False
        End Try
    End Function

End Class
