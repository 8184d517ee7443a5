' Selects one horse in one finishing-position column of a trifecta form by searching every frame
' of a Playwright page for the race-card row whose number cell matches the horse number. In that
' row it clicks the label for the target checkbox, or clicks the input itself when there is no
' label. Success counts only once the page reports that checkbox as checked within 3 seconds. Any
' frame that fails records a reason and the search moves on, and if no frame succeeds an exception
' carries the last reason.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService

    ' ---------------------------------------------------------------
    ' 三連単: Scoped 版 (馬番 → 頭/2着/3着(number 式) チェック)
    ' ---------------------------------------------------------------
    ' 引数 umaban: 馬番 (1..18)
    ' 引数 rank  : 1=1着列(horse1_no) , 2=2着列(horse2_no) , 3=3着列(horse3_no)
    Private Shared Async Function ClickTrifectaByUmabanScopedAsync(page As IPage, umaban As Integer, rank As Integer) As Task
        If umaban < 1 OrElse umaban > 18 Then Throw New ArgumentOutOfRangeException(NameOf(umaban))
        If rank < 1 OrElse rank > 3 Then Throw New ArgumentOutOfRangeException(NameOf(rank))

        ' The rank picks the column id prefix, so umaban 7 with rank 2 gives the target id
        ' "horse2_no7".
        Dim finalCode As String = If(rank = 1, "horse1_no", If(rank = 2, "horse2_no", "horse3_no"))
        Dim targetId As String = finalCode & umaban.ToString()
        ' The pattern allows surrounding whitespace and leading zeros, so umaban 7 matches "7" and
        ' " 07 " but not "17".
        Dim uninRx As New Regex("^\s*0*" & umaban.ToString() & "\s*$")
        Dim lastReason As String = ""

        For Each frame In page.Frames.ToList()
            Dim rows = frame.Locator("tr[ng-repeat*='vm.oaRacecard']").Filter(New LocatorFilterOptions With {
        .Has = frame.Locator("td.racer-no span").Filter(New LocatorFilterOptions With {.HasTextRegex = uninRx})
    })
            Dim tr = rows.First
            ' If this frame has no matching row, the reason is kept and the next frame is tried.
            If Await tr.CountAsync().ConfigureAwait(False) <= 0 Then
                lastReason = $"対象行なし ( td.racer-no span が '{umaban.ToString()}' に一致せず )"
                Continue For
            End If

            Try
                Await tr.WaitForAsync(New LocatorWaitForOptions With {
        .State = WaitForSelectorState.Visible,
        .Timeout = 10000
    }).ConfigureAwait(False)
                Await tr.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)

                ' The label is tried first, and the input is clicked directly only when the row
                ' has no such label.
                Dim labelLoc = tr.Locator($"label[for='{targetId}']").First
                If Await labelLoc.CountAsync().ConfigureAwait(False) > 0 Then
                    Await labelLoc.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                    Await labelLoc.ClickAsync().ConfigureAwait(False)
                Else
                    Dim inputLoc = tr.Locator($"input#{targetId}").First
                    If Await inputLoc.CountAsync().ConfigureAwait(False) <= 0 Then
                        lastReason = $"行は見つかったが label[for='{targetId}'] / input#{targetId} が無い ( 出走取消の可能性 )"
                        Continue For
                    End If
                    Await inputLoc.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
                    Await inputLoc.ClickAsync().ConfigureAwait(False)
                End If

                Try
                    ' The check looks up #targetId across the whole frame document, not only
                    ' inside the row.
                    Await frame.WaitForFunctionAsync($"() => {{ const x=document.querySelector('#{targetId}'); return x && x.checked; }}",
                                                     Nothing, New FrameWaitForFunctionOptions With {.Timeout = 3000}).ConfigureAwait(False)
                Catch ex As Exception
                    lastReason = $"クリック後 #{targetId} がチェックされない ( 3秒タイムアウト )"
                    Continue For
                End Try

                Return
            Catch ex As Exception
                lastReason = $"クリック処理で例外: {ex.Message}"
            End Try
        Next

        ' This line runs only when no frame succeeded, and lastReason stays empty if the page had
        ' no frames.
        Throw New Exception($"ClickTrifectaByUmabanScopedAsync 失敗: umaban={umaban}, rank={rank} / {lastReason}")
    End Function

End Class
