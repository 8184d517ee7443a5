' Drives the shared _page through Playwright to press buttons and type into input fields, stopping
' with a labelled error instead of carrying on in an unknown state. ClickButtonAsync waits for the
' first match to be visible, polls until it is enabled, then clicks it. FillFieldAsync uses the
' first visible match, checks the result with FieldHasValueAsync, retries by typing keys, and
' calls CaptureFailureAsync before throwing.
Option Strict On
Option Explicit On

Imports Microsoft.Playwright

Partial Friend NotInheritable Class Win5Automation

    Private Async Function ClickButtonAsync(selector As String, label As String, Optional timeoutMs As Integer = 12000) As Task
        Dim button = _page.Locator(selector).First
        Try
            Await button.WaitForAsync(New LocatorWaitForOptions() With {
                .State = WaitForSelectorState.Visible,
                .Timeout = CSng(timeoutMs)
            }).ConfigureAwait(True)
        Catch
            ' Any wait failure, including the timeout, becomes a message naming the label.
            Throw New Exception($"「{label}」のボタンが出ませんでした。中止しました。")
        End Try

        Dim enabled As Boolean = False
        ' Up to 41 checks with 150 ms pauses, roughly 6 seconds; an exception from IsEnabledAsync
        ' counts as not enabled for that round.
        For i = 0 To 40
            Try
                If Await button.IsEnabledAsync().ConfigureAwait(True) Then
                    enabled = True
                    Exit For
                End If
            Catch
            End Try
            Await _page.WaitForTimeoutAsync(150).ConfigureAwait(True)
        Next
        If Not enabled Then
            Throw New Exception($"「{label}」のボタンが押せる状態になりませんでした ( 入力を確かめてください )。中止しました。")
        End If

        Await button.ClickAsync(New LocatorClickOptions() With {.Timeout = CSng(timeoutMs)}).ConfigureAwait(True)
    End Function

    Private Async Function FillFieldAsync(selector As String, value As String, label As String) As Task
        Dim locator = _page.Locator(selector)
        ' The count is taken once, so fields that appear later are not seen; zero matches lead
        ' straight to the throw at the end.
        Dim itemCount As Integer = Await locator.CountAsync().ConfigureAwait(True)
        Dim itemLast As Integer = itemCount - 1

        For itemIndex = 0 To itemLast

            Dim item As ILocator = locator.Nth(itemIndex)
            Dim appeared As Boolean = False
            Try
                appeared = Await item.IsVisibleAsync().ConfigureAwait(True)
            Catch
            End Try

            ' Only the first visible match is used: every path below either exits or throws, so
            ' later matches are never tried.
            If appeared Then
                ' 1つの入力欄に入れていく
                Try
                    ' 全選択して空にしてから入れる ( 既に値が残っていても正しい値になるようにする )
                    Await item.ClickAsync(New LocatorClickOptions() With {.ClickCount = 3, .Timeout = 8000}).ConfigureAwait(True)
                    ' Errors are ignored here because the value check below decides success.
                    Await item.FillAsync(value).ConfigureAwait(True)
                Catch
                End Try

                If Await FieldHasValueAsync(item, value).ConfigureAwait(True) Then Exit Function

                ' The second attempt clears with Control+a and Delete, then types one key every 60
                ' ms.
                Try
                    Await item.ClickAsync(New LocatorClickOptions() With {.ClickCount = 3, .Timeout = 8000}).ConfigureAwait(True)
                    Await _page.Keyboard.PressAsync("Control+a").ConfigureAwait(True)
                    Await _page.Keyboard.PressAsync("Delete").ConfigureAwait(True)
                    Await item.PressSequentiallyAsync(value, New LocatorPressSequentiallyOptions() With {.Delay = 60}).ConfigureAwait(True)
                Catch
                End Try

                If Await FieldHasValueAsync(item, value).ConfigureAwait(True) Then Exit Function

                Dim current As String = ""
                Try
                    current = Await item.InputValueAsync().ConfigureAwait(True)
                Catch
                End Try

                Await CaptureFailureAsync("fill_failed").ConfigureAwait(True)
                Throw New Exception(
                   $"「{label}」に値を入れられませんでした ( 指定 {value} / 画面 {If(current = "", "空", current)} )。" & Environment.NewLine &
                         "このまま進むと0円で発注されるおそれがあるため中止しました。")
            End If

        Next

        ' Reached only when no match was visible.
        Throw New Exception($"「{label}」の入力欄が見つかりませんでした。中止しました。")
    End Function

End Class
