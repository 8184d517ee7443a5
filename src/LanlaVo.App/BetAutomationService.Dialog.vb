' Searches each frame of a page, frame by frame and then selector by selector, and returns the
' first visible OK-style button, or Nothing when none is found.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService
    Private Async Function FindOkButtonAsync(page As IPage) As Task(Of ILocator)
        Dim selectors As String() = {
            "button[ng-click='vm.dismiss()']",
            "button.btn-ok",
            "button:has-text('OK')"
        }
        For Each frame In page.Frames
            For Each sel In selectors
                Try
                    Dim loc = frame.Locator(sel)
                    Dim count = Await loc.CountAsync().ConfigureAwait(True)
                    If count > 0 Then
                        ' Only the first match is checked, so a hidden first match skips this
                        ' selector even if later matches are visible.
                        If Await loc.First.IsVisibleAsync().ConfigureAwait(True) Then
                            Return loc.First
                        End If
                    End If
                Catch
                End Try
            Next
        Next
        Return Nothing
    End Function

End Class
