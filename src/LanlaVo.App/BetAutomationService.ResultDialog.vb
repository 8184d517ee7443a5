' Closes the post-vote result dialog by waiting for a "continue voting" button, clicking it, then
' letting the page settle, and reports success as a Boolean instead of throwing.
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core.Models

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' 結果ダイアログを閉じる
    ''' </summary>
    Public Async Function DismissResultDialogAsync(Optional timeoutMs As Integer = 5000) As Task(Of Boolean)
        ' With no page open there is nothing to close, so return False.
        If _page Is Nothing Then Return False

        Try
            ' 「続けて投票する」ボタン（Playwright のテキストセレクター）
            Dim continueSelectors() As String = {
                "button:has-text('続けて投票する')",
                "a:has-text('続けて投票する')",
                "button.btn-success:has-text('続けて投票する')"
            }

            ' 短い待機
            Try
                ' Any exception from this wait is treated as no dialog being shown.
                Await WaitVisibleAnyAsync(_page, continueSelectors, timeoutMs).ConfigureAwait(False)
            Catch
                Return False
            End Try

            ' クリック
            Dim clicked = Await TryClickFirstVisibleAsync(_page, continueSelectors, 2000).ConfigureAwait(False)

            If clicked Then
                ' ダイアログが閉じてトップページに戻るのを待つ
                Try
                    ' A failed network-idle wait is ignored, so a successful click still returns
                    ' True.
                    Await _page.WaitForLoadStateAsync(LoadState.NetworkIdle).ConfigureAwait(False)
                Catch
                End Try

                ' Fixed 300 ms pause after loading.
                Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False)
            End If

            Return clicked
        Catch
            ' Any other exception, including one from the click, yields False.
            Return False
        End Try
    End Function

End Class
