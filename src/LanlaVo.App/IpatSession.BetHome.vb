' Drives the shared Playwright page for the betting session. One routine opens the betting home
' and blocks until its menu shell is visible. Another saves a full-page screenshot and the page
' HTML for inspecting cart problems. Both do nothing when _page is Nothing.
Option Strict On
Option Explicit On
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.IO.Compression
Imports Microsoft.Playwright
Imports System.Text.Json

Partial Friend NotInheritable Class IpatSession

    Private Async Function CaptureCartDebugAsync(tag As String) As Task(Of String)
        If _page Is Nothing Then Return ""
        Try
            Dim dir = IO.Path.Combine(DebugDirectory, "CartDebug")
            IO.Directory.CreateDirectory(dir)
            ' Drops characters that are invalid in file names; a Nothing tag becomes empty.
            Dim safeTag = New String((If(tag, "")).Where(Function(c) Not IO.Path.GetInvalidFileNameChars().Contains(c)).ToArray())
            Dim path = IO.Path.Combine(dir, $"cart_{Date.Now:yyyyMMdd_HHmmss}_{safeTag}.png")
            Await _page.ScreenshotAsync(New PageScreenshotOptions With {.Path = path, .FullPage = True}).ConfigureAwait(True)
            ' A failed HTML capture is ignored, so the screenshot path is still returned.
            Try
                Dim html = Await _page.ContentAsync().ConfigureAwait(True)
                IO.File.WriteAllText(IO.Path.ChangeExtension(path, ".html"), html, System.Text.Encoding.UTF8)
            Catch
            End Try
            Return path & " ( URL=" & _page.Url & " )"
        Catch
            Return ""
        End Try
    End Function


    Private Async Function GoBetHomeAsync() As Task
        If _page Is Nothing Then Exit Function
        ' Waits only for DOMContentLoaded, so the selector wait below is what confirms the menu
        ' has rendered.
        Await _page.GotoAsync(BetHomeUrl, New PageGotoOptions With {.WaitUntil = WaitUntilState.DOMContentLoaded}).ConfigureAwait(True)
        ' Ensure the main betting UI shell is present.
        Await WaitForAnyVisibleAsync(_page,
                                     {"text=投票メニュー", "text=通常投票", "text=購入限度額",
                                      "text=馬券購入",
                                      "a:has-text('投票')"}, 10000).ConfigureAwait(True)

    End Function

    Private Async Function WaitForAnyVisibleAsync(page As IPage, selectors As IEnumerable(Of String), timeoutMs As Integer) As Task
        Dim sw = Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < timeoutMs
            ' Frames are re-read on each pass because frames can attach after navigation.
            Dim frames = page.Frames.ToList()
            For Each s In selectors

                For Each fr In frames
                    Try
                        Dim loc = fr.Locator(s)
                        Dim count = Await loc.CountAsync().ConfigureAwait(True)
                        ' Only the first match per frame is checked for visibility.
                        If count <= 0 Then Continue For
                        If Await loc.First.IsVisibleAsync().ConfigureAwait(True) Then Return
                    Catch
                    End Try
                Next
            Next

            ' With the 10000 ms timeout this allows at most about 50 passes, and fewer when the
            ' checks themselves are slow.
            Await page.WaitForTimeoutAsync(200).ConfigureAwait(True)
        Loop
        Throw New Exception("指定要素の表示待ちでタイムアウトしました。")
    End Function


End Class
