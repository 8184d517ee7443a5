' Helpers that look for an element by trying each selector in turn against every frame of a
' Playwright page, including the top level and iframes, and then click it, wait for it or choose a
' dropdown option. Selectors are tried in the order given, and within each selector the frames are
' tried in page.Frames order, so the first success wins. A failure inside a frame is caught and
' the search moves on. When nothing succeeds, the click helper returns False, while the wait and
' select helpers throw.
Imports System.Threading
Imports PwLocator = Microsoft.Playwright.ILocator
Imports PwPage = Microsoft.Playwright.IPage
Imports PwWaitForSelectorState = Microsoft.Playwright.WaitForSelectorState
Imports PwLocatorWaitForOptions = Microsoft.Playwright.LocatorWaitForOptions
Imports PwLocatorIsDisabledOptions = Microsoft.Playwright.LocatorIsDisabledOptions
Imports PwLocatorClickOptions = Microsoft.Playwright.LocatorClickOptions
Imports PwLocatorIsVisibleOptions = Microsoft.Playwright.LocatorIsVisibleOptions
Imports PwSelectOptionValue = Microsoft.Playwright.SelectOptionValue
Imports PwFrameLocatorOptions = Microsoft.Playwright.FrameLocatorOptions
Imports PwIFrame = Microsoft.Playwright.IFrame

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' Returns True after clicking the first match that is visible and enabled. A disabled match is
    ''' skipped without an error. timeoutMs applies to each wait and each click separately, so the
    ''' whole search can take longer than timeoutMs.
    ''' </summary>
    Private Shared Async Function TryClickFirstVisibleAsync(page As PwPage, selectors As IEnumerable(Of String), timeoutMs As Integer) As Task(Of Boolean)
        ' The frame list is captured once, so iframes attached during the search are not searched.
        Dim allFrames = page.Frames.ToList()
        For Each sel In selectors
            ' トップレベルとiframe内の両方を検索
            For Each frame In allFrames
                Dim loc = frame.Locator(sel)
                Dim cnt = Await loc.CountAsync().ConfigureAwait(False)
                If cnt > 0 Then
                    Dim first = loc.First
                    Try
                        Await first.WaitForAsync(New PwLocatorWaitForOptions() With {.State = PwWaitForSelectorState.Visible, .Timeout = timeoutMs}).ConfigureAwait(False)
                        If Not Await first.IsDisabledAsync().ConfigureAwait(False) Then
                            Await first.ClickAsync(New PwLocatorClickOptions() With {.Timeout = timeoutMs}).ConfigureAwait(False)
                            Return True
                        End If
                    Catch
                        ' 次のフレーム/セレクタへ
                    End Try
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Polls every 150 ms until the first match of any selector is visible in any frame. The frame
    ''' list is read again on each pass, so iframes that load later are found.
    ''' </summary>
    Private Shared Async Function WaitVisibleAnyAsync(page As PwPage, selectors As IEnumerable(Of String), timeoutMs As Integer) As Task
        ' トップレベルとiframe内を含むフレーム検出
        Dim start = Environment.TickCount
        Do
            For Each sel In selectors
                For Each frame In page.Frames.ToList()
                    Try
                        Dim loc = frame.Locator(sel)
                        Dim cnt = Await loc.CountAsync().ConfigureAwait(False)
                        If cnt > 0 AndAlso Await loc.First.IsVisibleAsync().ConfigureAwait(False) Then
                            Return
                        End If
                    Catch
                        ' 次のフレーム/セレクタへ
                    End Try
                Next
            Next

            ' Environment.TickCount is a signed 32-bit count that wraps. Widening it to Long and
            ' adding 2^32 when the difference is negative keeps the elapsed time right across one
            ' wrap. For example, start 2147483000 and now -2147483000 give -4294966000, plus
            ' 4294967296, which is 1296 ms.
            Dim elapsedMs = CLng(Environment.TickCount) - CLng(start)
            If elapsedMs < 0 Then elapsedMs += 4294967296L

            ' The deadline is checked only after a full pass over all selectors and frames, so a
            ' slow pass can run past timeoutMs.
            If elapsedMs >= timeoutMs Then
                Throw New System.Exception("待機対象の要素が表示されませんでした。( " & String.Join(" / ", selectors) & " )")
            End If

            Await page.WaitForTimeoutAsync(150).ConfigureAwait(False)
        Loop
    End Function
    ''' <summary>
    ''' For each candidate, waits up to a fixed 10 s for it to become visible, then selects the
    ''' option by its visible label. If the candidate is not visible or lacks that label, the search
    ''' moves to the next frame or selector. Throws if no candidate succeeds.
    ''' </summary>
    Private Shared Async Function SelectByLabelFirstVisibleAsync(page As PwPage, selectors As IEnumerable(Of String), label As String) As Task
        Dim allFrames = page.Frames.ToList()
        For Each sel In selectors
            For Each frame In allFrames
                Dim loc = frame.Locator(sel)
                Dim cnt = Await loc.CountAsync().ConfigureAwait(False)
                If cnt > 0 Then
                    Dim first = loc.First
                    Try
                        Await first.WaitForAsync(New PwLocatorWaitForOptions() With {.State = PwWaitForSelectorState.Visible, .Timeout = 10000}).ConfigureAwait(False)
                        Await first.SelectOptionAsync(New PwSelectOptionValue() {New PwSelectOptionValue() With {.Label = label}}).ConfigureAwait(False)
                        Return
                    Catch
                        ' 次のフレーム/セレクタへ
                    End Try
                End If
            Next
        Next
        Throw New System.Exception("select要素が見つかりませんでした。")
    End Function

End Class
