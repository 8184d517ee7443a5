' Shuts down the Playwright browser session and clears pending purchase state on the page.
' CloseBrowserAsync releases the page, context, browser and Playwright host.
' DismissDiscardCartModalIfAnyAsync looks for a confirmation dialog about discarding the purchase
' list, clicks its OK button, then waits for the bet menu. CleanupLoginSessionAsync wraps the
' close with log messages.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core.Models

Partial Friend NotInheritable Class IpatSession

    ''' <summary>
    ''' Detaches every session field into locals and clears the fields before awaiting anything, so
    ''' code running during or after the close sees no open session. Then closes the page, context
    ''' and browser and disposes Playwright in that order.
    ''' </summary>
    Private Async Function CloseBrowserAsync() As Task
        Dim page = _page
        Dim context = _context
        Dim browser = _browser
        Dim playwright = _playwright

        _page = Nothing
        _context = Nothing
        _browser = Nothing
        _playwright = Nothing
        _headed = False

        ' Each release step swallows its own exception so that one failed close does not skip the
        ' remaining steps.
        If page IsNot Nothing Then
            Try
                Await page.CloseAsync().ConfigureAwait(True)
            Catch
            End Try
        End If

        If context IsNot Nothing Then
            Try
                Await context.CloseAsync().ConfigureAwait(True)
            Catch
            End Try
        End If

        If browser IsNot Nothing Then
            Try
                Await browser.CloseAsync().ConfigureAwait(True)
            Catch
            End Try
        End If

        If playwright IsNot Nothing Then
            Try
                playwright.Dispose()
            Catch
            End Try
        End If
    End Function

    ''' <summary>
    ''' Retries every 200 ms across all frames for about 2.5 seconds. It stops at the first frame
    ''' whose script reports a click, and does nothing when no page is open.
    ''' </summary>
    Private Async Function DismissDiscardCartModalIfAnyAsync() As Task
        If _page Is Nothing Then Return
        Try
            Dim modalHandled As Boolean = False
            Dim startTick As Integer = Environment.TickCount
            Do
                ' Iterates over a ToList snapshot so that frames added or removed while scripts
                ' run do not disturb the loop.
                For Each f In _page.Frames.ToList()
                    Try
                        ' Finds a visible button or link whose trimmed text is exactly OK. It
                        ' checks the text of its nearest dialog ancestor, or an ancestor up to six
                        ' levels up, for either phrase.
                        modalHandled = Await f.EvaluateAsync(Of Boolean)("() => {
                               const phrases = ['購入予定リストの内容をすべて破棄', '破棄して投票メニュー'];
                               const btns = Array.from(document.querySelectorAll('button, a'));
                               for (const b of btns) {
                                 if (((b.textContent || '').trim()) !== 'OK') continue;
                                 if (!b.offsetParent) continue;   // 非表示は対象外
                                 // ボタン自身のモーダル境界を探す ( 近い祖先のみ )
                                 let box = b.closest('.modal-dialog, .modal, [role=""dialog""], [role=""alertdialog""], .ui-dialog');
                                 if (!box) {
                                   // クラス不明時のフォールバック: 6 階層まで遡る
                                   box = b.parentElement;
                                   for (let i = 0; box && i < 6; i++) {
                                     const t = box.textContent || '';
                                     if (phrases.some(p => t.includes(p))) break;
                                     box = box.parentElement;
                                   }
                                 }
                                 if (!box) continue;
                                 const txt = box.textContent || '';
                                 if (phrases.some(p => txt.includes(p))) { b.click(); return true; }
                               }
                               return false;
                             }").ConfigureAwait(True)
                    Catch
                        modalHandled = False
                    End Try
                    If modalHandled Then Exit For
                Next
                If modalHandled Then Exit Do
                ' TickCount wraps from Int32.MaxValue to negative. For example, a start of
                ' 2147483000 and a current value of -2147483000 give -4294966000, which becomes
                ' 1296 ms after adding 2^32.
                Dim elapsed As Long = CLng(Environment.TickCount) - startTick
                If elapsed < 0 Then elapsed += 4294967296L
                If elapsed >= 2500 Then Exit Do
                Await _page.WaitForTimeoutAsync(200).ConfigureAwait(True)
            Loop
            If modalHandled Then
                Try
                    ' Waits up to 8000 ms for the bet menu image after a successful click. A
                    ' timeout is ignored.
                    Await WaitForAnyVisibleAsync(_page, {"img[src*='bet-menu-normal']"}, 8000).ConfigureAwait(True)
                Catch
                End Try
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Closes the browser without any post-purchase steps. The close error message is logged only
    ''' when it is not empty, and the end of the session is always logged.
    ''' </summary>
    Private Async Function CleanupLoginSessionAsync(sessionName As String) As Task
        Dim closeError As String = ""
        Log(sessionName & ": 購入後の後処理を省略してブラウザを閉じます。")
        Try
            Await CloseBrowserAsync().ConfigureAwait(True)
        Catch ex As Exception
            closeError = ex.Message
        End Try
        If closeError <> "" Then
            Log(sessionName & ": ブラウザ終了エラー - " & closeError)
        End If
        Log(sessionName & ": セッション終了")
    End Function

End Class
