' Automates the notice and login steps of a Playwright-driven session. DismissNoticeIfPresentAsync
' polls the page until it sees a notice screen, a logged-in menu, or runs out of attempts. It
' clicks an OK control only in the notice case. SafeGetBodyTextAsync feeds that polling with frame
' body text. GetPurchaseLimitYenAsync scans the frames of _page for a limit value, and
' ClickLoginWithFallbackAsync tries the anchor-or-send login before falling back to generic submit
' selectors.
Option Strict On
Option Explicit On

Imports System.Net.Http
Imports Microsoft.Playwright

Partial Friend NotInheritable Class IpatSession

    ''' <summary>「お知らせ」画面を検出したら「OK」で通過する</summary>
    Private Async Function DismissNoticeIfPresentAsync(page As IPage) As Task(Of Boolean)
        Try
            ' まず「お知らせ」画面かどうかをURL→本文の順で判定する（お知らせは「OK」ボタンを持つ）
            Dim isNotice As Boolean = False
            ' Each attempt waits 500 ms at its end, so the loop polls for about
            ' ProgressAutoCloseSeconds × 0.5 seconds unless it exits early.
            For attempt As Integer = 1 To ProgressAutoCloseSeconds
                Try
                    ' A failing Url read is ignored, and the body-text check below still runs.
                    If page.Url.IndexOf("announce", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        isNotice = True
                    End If
                Catch
                End Try

                If Not isNotice Then
                    Dim bodyText As String = Await SafeGetBodyTextAsync(page).ConfigureAwait(False)
                    If bodyText.Contains("重要なお知らせ") Then
                        isNotice = True
                    End If
                End If
                If isNotice Then Exit For

                ' すでにログイン済み画面に遷移している可能性（メニューアイコン検出）
                Dim alreadyIn As Boolean = False
                ' The menu-icon check starts on the fourth attempt, after three 500 ms waits
                ' (about 1.5 s). This gives a notice page time to appear before the flow concludes
                ' that login already succeeded.
                If attempt >= 4 Then
                    For Each fr As IFrame In page.Frames.ToList()
                        Try
                            Dim menuIcons As ILocator = fr.Locator("img[src*='bet-menu-normal']")
                            If Await menuIcons.CountAsync().ConfigureAwait(False) > 0 Then
                                If Await menuIcons.First.IsVisibleAsync().ConfigureAwait(False) Then
                                    alreadyIn = True
                                    Exit For
                                End If
                            End If
                        Catch
                        End Try
                    Next
                End If
                ' Leaving on alreadyIn keeps isNotice False, so the caller gets False, the same as
                ' a timeout.
                If alreadyIn Then Exit For

                Await page.WaitForTimeoutAsync(500).ConfigureAwait(False)
            Next

            If Not isNotice Then Return False

            ' お知らせ検出のクリック処理
            Dim bodyT As String = Await SafeGetBodyTextAsync(page).ConfigureAwait(False)
            If bodyT.Contains("重要なお知らせ") Then
                Dim shortText As String = bodyT
                ' The text is cut to 300 characters and its line breaks are flattened so the log
                ' entry stays on one line.
                If shortText.Length > 300 Then shortText = shortText.Substring(0, 300)
                Log("JRAのお知らせ画面を検出しました: " & shortText.Replace(vbCr, " ").Replace(vbLf, " "))
            End If

            Dim pressed As Boolean = False
            Try
                ' pressed becomes True only when this call returns without throwing. Any exception
                ' from it yields False instead of propagating.
                Await ClickFirstVisibleAsync(page, "input[type='submit'][value='OK']", "button:has-text('OK')", "a:has-text('OK')", "input[type='button'][value='OK']").ConfigureAwait(False)
                pressed = True
            Catch
            End Try
            If pressed Then
                Log("お知らせ画面をOKで通過しました。")
            End If
            Return pressed
        Catch
            ' Any unexpected failure in detection or clicking is reported as "no notice passed"
            ' rather than thrown.
            Return False
        End Try
    End Function

    Private Async Function SafeGetBodyTextAsync(page As IPage) As Task(Of String)
        Try
            ' Frames are tried in page order, and the first non-blank body text wins. If every
            ' frame is blank or throws, the result is an empty string, so callers' Contains checks
            ' simply fail.
            For Each fr As IFrame In page.Frames
                Try
                    Dim t As String = Await fr.Locator("body").InnerTextAsync().ConfigureAwait(True)
                    If Not String.IsNullOrWhiteSpace(t) Then Return t
                Catch
                End Try
            Next
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>購入限度額(円)を各フレームから取得</summary>
    Private Async Function GetPurchaseLimitYenAsync() As Task(Of System.Nullable(Of Integer))
        ' 各フレームを FindPurchaseLimitInFrameAsync で検査する
        If _page Is Nothing Then Return Nothing

        ' Copying the frames to a list fixes the set being scanned and allows indexing for the
        ' log.
        Dim frames = _page.Frames.ToList()
        Log("Frame数: " & frames.Count.ToString())

        For i As Integer = 0 To frames.Count - 1
            Dim fr = frames(i)

            Try
                Dim frameUrl As String = ""
                ' If the URL cannot be read, frameUrl stays empty and only the log line is
                ' affected.
                Try : frameUrl = fr.Url : Catch : End Try
                Log($"Frame[{i}] 検査開始 URL={frameUrl}")

                ' The first frame that yields a value ends the scan. A frame that throws is logged
                ' and the next frame is still tried.
                Dim val = Await FindPurchaseLimitInFrameAsync(fr, i).ConfigureAwait(True)
                If val.HasValue Then
                    Log($"Frame[{i}] で購入限度額を取得: {val.Value:#,0}円")
                    Return val
                Else
                    Log($"Frame[{i}] では見つかりませんでした。")
                End If
            Catch ex As Exception
                Log($"Frame[{i}] 検査エラー: {ex.Message}")
            End Try
        Next

        ' Nothing is returned both when _page is absent and when no frame yields a value.
        Return Nothing
    End Function

    ''' <summary>ログインボタンをクリック（失敗時は別のセレクタで再試行）</summary>
    Private Async Function ClickLoginWithFallbackAsync(page As IPage) As Task
        ' Failures of the primary login click arrive here only as False, never as exceptions.
        Dim clicked As Boolean = Await TryClickLoginAnchorOrSendAsync(page).ConfigureAwait(True)

        ' The fallback has no Try, so its exceptions propagate to the caller.
        If Not clicked Then
            ' フォールバック
            Await ClickFirstVisibleAsync(page, "input[type='submit'][value='ログイン']", "button:has-text('ログイン')", "input[type='submit']", "button[type='submit']").ConfigureAwait(True)
        End If
    End Function

    ''' <summary>
    ''' ClickLoginAnchorOrSendAsync を実行し、成功したかどうかを返す
    ''' </summary>
    Private Async Function TryClickLoginAnchorOrSendAsync(page As IPage) As Task(Of Boolean)
        Try
            Await ClickLoginAnchorOrSendAsync(page).ConfigureAwait(True)
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
