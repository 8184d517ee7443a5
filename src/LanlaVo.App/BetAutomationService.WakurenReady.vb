' Puts the 枠連 form into a usable state by polling every frame of the shared _page.
' WaitWakurenReadyAsync returns once any frame shows a visible checkbox. ClickWakurenRepdigitAsync
' turns on the first visible repdigit button in the first frame that has one, then waits for it to
' take the on-small class. Both fail by throwing.
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    Private Async Function WaitWakurenReadyAsync(timeoutMs As Integer) As Task
        Dim startTick As Integer = Environment.TickCount
        Do
            ' Frames are listed afresh on each pass, so a frame that appears later is checked on
            ' the next pass.
            For Each frame As IFrame In _page.Frames.ToList()
                ' An error from one frame is ignored, and that frame counts as not ready.
                Try
                    Dim checkboxCount As Integer = Await frame.Locator("input[type='checkbox']:visible").CountAsync().ConfigureAwait(False)
                    If checkboxCount > 0 Then
                        Return
                    End If
                Catch ex As Exception
                End Try
            Next

            Dim elapsed As Long = CLng(Environment.TickCount) - CLng(startTick)
            If elapsed < 0L Then
                ' TickCount wraps from Int32.MaxValue to Int32.MinValue. For example, start
                ' 2147483600 and now -2147483646 give -4294967246, and adding 2^32 gives 50 ms.
                elapsed += 4294967296L
            End If
            If elapsed >= timeoutMs Then
                Throw New Exception("枠連: 選択チェックボックスが表示されません ( 式別が切り替わっていない可能性 )")
            End If

            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
        Loop
    End Function

    Private Shared Async Function ClickWakurenRepdigitAsync(page As IPage) As Task
        For Each frame As IFrame In page.Frames.ToList()
            Dim buttons As ILocator = frame.Locator("button[ng-click='vm.selectedRepdigit()']:visible")
            Dim buttonCount As Integer = Await buttons.CountAsync().ConfigureAwait(False)
            If buttonCount = 0 Then
                Continue For
            End If

            Dim button As ILocator = buttons.First
            Dim disabled As Boolean = Await button.IsDisabledAsync().ConfigureAwait(False)
            If disabled Then
                Throw New Exception("枠連: 「ゾロ目」ボタンが押せません ( このレースではゾロ目を買えない可能性があります )")
            End If

            ' The button is clicked only when on-small is absent, so an active button is not
            ' clicked again.
            Dim isOn As Boolean = Await button.EvaluateAsync(Of Boolean)("el => el.classList.contains('on-small')").ConfigureAwait(False)
            If Not isOn Then
                Await button.ClickAsync().ConfigureAwait(False)
            End If

            Dim startTick As Integer = Environment.TickCount
            Do
                Dim switched As Boolean = Await button.EvaluateAsync(Of Boolean)("el => el.classList.contains('on-small')").ConfigureAwait(False)
                If switched Then
                    Return
                End If
                Dim elapsed As Long = CLng(Environment.TickCount) - CLng(startTick)
                If elapsed < 0L Then
                    elapsed += 4294967296L
                End If
                If elapsed > 3000L Then
                    Throw New Exception("枠連: 「ゾロ目」ボタンを押しましたが、ゾロ目の選び方に切り替わりませんでした")
                End If
                Await page.WaitForTimeoutAsync(100).ConfigureAwait(False)
            Loop
        Next

        ' This line is reached only if no frame has a visible button, because a frame with one
        ' always returns or throws.
        Throw New Exception("枠連: 「ゾロ目」ボタンが見つかりません")
    End Function

End Class
