' Helpers that find, across every frame of a Playwright page, the first element matching any of
' several candidate selectors, and then fill or click it. The outer loop runs over selectors and
' the inner loop over frames, so an earlier selector in any frame wins over a later one in the
' main frame. In each helper, a failing candidate is swallowed and the search moves on to the next
' one. The fill and click helpers throw when nothing works, while the "if exists" variant returns
' False.
Option Strict On
Option Explicit On

Imports Microsoft.Playwright

Partial Friend NotInheritable Class IpatSession

    Private Async Function FillFirstVisibleAsync(page As IPage, selectors As IEnumerable(Of String), value As String) As Task
        ' The frame list is taken once, so frames attached during the search are not visited.
        Dim frames = page.Frames.ToList()

        For Each selector As String In selectors
            For Each frame As IFrame In frames
                Dim loc = frame.Locator(selector)
                Dim count As Integer = Await loc.CountAsync().ConfigureAwait(True)
                ' A frame with no match is skipped without waiting.
                If count <= 0 Then Continue For

                Dim el = loc.First
                Try
                    Await el.WaitForAsync(New LocatorWaitForOptions() With {
                        .State = WaitForSelectorState.Visible,
                        .Timeout = 5000
                    }).ConfigureAwait(True)

                    ' Inside the Try, Continue For skips a read-only match and moves on to the
                    ' next frame.
                    If Not Await el.IsEditableAsync().ConfigureAwait(True) Then
                        Continue For
                    End If
                    Await el.ClickAsync().ConfigureAwait(True)
                    Await el.FillAsync("").ConfigureAwait(True)
                    Await el.FillAsync(value).ConfigureAwait(True)

                    ' Only an exact readback counts as success; any other value falls through and
                    ' the next candidate is tried.
                    If Await el.InputValueAsync().ConfigureAwait(True) = value Then
                        Exit Function
                    End If
                Catch
                End Try
            Next
        Next
        ' This is reached only when no selector and frame pair accepted the value.
        Throw New Exception("入力欄が見つかりませんでした。")
    End Function

    ''' <summary>
    ''' 指定したさまざまなセレクタ（ボタンやリンクなど）のうち、最初に表示されているチェックを済ませ、クリック（する）する
    ''' </summary>
    ''' <param name="selectors">ラベルテキストのバリエーション（クリックするボタンやリンクなどの。IEnumerable(Of String)型）</param>
    Private Async Function ClickFirstVisibleAsync(page As IPage, ParamArray selectors As String()) As Task
        Dim frames = page.Frames.ToList()

        For Each selector As String In selectors
            For Each frame As IFrame In frames
                Dim loc = frame.Locator(selector)
                Dim count As Integer = Await loc.CountAsync().ConfigureAwait(True)
                If count <= 0 Then Continue For

                Dim el = loc.First
                Try
                    ' The 10-second wait applies to each matching candidate, so several hidden
                    ' matches add up.
                    Await el.WaitForAsync(New LocatorWaitForOptions() With {
                        .State = WaitForSelectorState.Visible,
                        .Timeout = 10000
                    }).ConfigureAwait(True)
                    Await el.ClickAsync().ConfigureAwait(True)
                    Return
                Catch
                End Try
            Next
        Next
        Throw New Exception("ボタンが見つかりませんでした。")
    End Function

    ''' <summary>
    ''' IsVisibleAsync does not wait, so an element that is still appearing counts as absent and the
    ''' result is False.
    ''' </summary>
    Private Async Function ClickFirstVisibleIfExistsAsync(page As IPage, selectors As IEnumerable(Of String)) As Task(Of Boolean)
        Dim frames = page.Frames.ToList()

        For Each selector As String In selectors
            For Each frame As IFrame In frames
                ' Counting sits inside the Try, so a selector that fails in one frame is skipped.
                Try
                    Dim loc = frame.Locator(selector)
                    Dim count As Integer = Await loc.CountAsync().ConfigureAwait(True)
                    If count <= 0 Then Continue For

                    Dim el = loc.First
                    If Await el.IsVisibleAsync().ConfigureAwait(True) Then
                        Await el.ClickAsync().ConfigureAwait(True)
                        Return True
                    End If
                Catch
                End Try
            Next
        Next
        Return False
    End Function

End Class
