' Presses the login link and the "to net voting menu" link on a Playwright page whose content may
' be spread across frames. Both helpers try three routes in turn: a link found by its title, then
' a link whose onclick mentions the script function, then a direct call to that global JavaScript
' function. The first route that works ends the call, and if none works an exception is thrown.
Imports Microsoft.Playwright
Imports System.Text.Json
Imports LanlaVo.Core
Imports ScottPlot
Imports ScottPlot.WinForms

Partial Friend NotInheritable Class IpatSession

    Private Async Function ClickLoginAnchorOrSendAsync(page As IPage) As Task
        ' The frame list is read once, so frames attached after this point are not searched.
        Dim frames = page.Frames.ToList()
        For Each f In frames
            Dim aLogin = f.Locator("a[title='ログイン']")
            If Await aLogin.CountAsync() > 0 Then
                ' This waits up to 10 seconds for the link to become visible. If it stays hidden,
                ' a timeout is thrown instead of trying the next frame.
                Await aLogin.First.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
                Await aLogin.First.ClickAsync()
                Return
            End If
            ' href だと実体は javascript:send() のことが多い
            Dim anySend = f.Locator("a[onclick*='send']")
            If Await anySend.CountAsync() > 0 Then
                Await anySend.First.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
                Await anySend.First.ClickAsync()
                Return
            End If
        Next
        For Each f In frames
            Try
                ' The typeof test returns false rather than a ReferenceError when send is
                ' undefined. The Catch skips frames that fail to evaluate.
                Dim hasSend As Boolean = Await f.EvaluateAsync(Of Boolean)("(() => (typeof send === 'function'))()")
                If hasSend Then
                    Await f.EvaluateAsync("send();")
                    Return
                End If
            Catch
            End Try
        Next
        Throw New Exception("ログインが押せませんでした。")
    End Function
    Private Async Function ClickModernMenuAsync(page As IPage) As Task
        Dim frames = page.Frames.ToList()
        ' Unlike the login helper, every frame is checked for the title link before any frame is
        ' checked for an onclick link.
        For Each f In frames
            Dim link = f.Locator("a[title='ネット投票メニューへ']")
            If Await link.CountAsync() > 0 Then
                Await link.First.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
                Await link.First.ClickAsync()
                Exit Function
            End If
        Next
        For Each f In frames
            Dim anySend = f.Locator("a[onclick*='ToModernMenu']")
            If Await anySend.CountAsync() > 0 Then
                Await anySend.First.WaitForAsync(New LocatorWaitForOptions With {.State = WaitForSelectorState.Visible, .Timeout = 10000})
                Await anySend.First.ClickAsync()
                Exit Function
            End If
        Next
        For Each f In frames
            Try
                ' Frames without ToModernMenu, or frames that throw during evaluation, are passed
                ' over.
                Dim hasSend As Boolean = Await f.EvaluateAsync(Of Boolean)("(() => (typeof ToModernMenu === 'function'))()")
                If hasSend Then
                    Await f.EvaluateAsync("ToModernMenu();")
                    Exit Function
                End If
            Catch
            End Try
        Next
        Throw New Exception("『ネット投票メニューへ』が押せませんでした。")
    End Function
End Class
