' Buys a 3連複 box bet by driving the betting page through a fixed sequence of steps: normal-bet
' entry, place, race, bet type, box method, horse checks, amount, then the bet list and purchase.
' Each step depends on the page state left by the step before it, and progress is reported after
' each one. When the bet has too many combinations for the stake, the same horse list is sent to
' the formation purchase instead. The wait helper polls every frame until the box input appears or
' the time runs out.
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core
Imports System.Windows.Forms

Partial Public NotInheritable Class BetAutomationService

    ' =========================
    ' 通常投票：3連複 ボックス
    ' =========================
    Public Async Function BuyTrioBoxAsync(placeText As String,
                                          raceNoText As String,
                                          umabans As IEnumerable(Of Integer),
                                          unitText As String,
                                          Optional proceedPurchase As Boolean = False) As Task

        ' Duplicates are dropped and the numbers sorted, so {5,3,5,1} becomes {1,3,5}, and the
        ' three-horse minimum counts distinct horses only.
        Dim ubs = umabans.Distinct().OrderBy(Function(x) x).ToList()
        If ubs.Count < 3 Then Throw New Exception("3連複ボックスは3頭以上必要です。")

        ' ★点数が金額ごとの上限を超える場合はフォーメーションで購入
        If IpatBetLimits.CountPoints(False, ubs, ubs, ubs) > IpatBetLimits.MaxPointsFor(ParseUnitsText(unitText)) Then
            ' The deduplicated list fills all three formation positions, and the early Return
            ' skips every box step below.
            Await BuyTrioFormationNativeAsync(placeText, raceNoText, ubs, ubs, ubs, unitText, proceedPurchase).ConfigureAwait(False)
            Return
        End If

        Dim sw = Stopwatch.StartNew()
        ' The closure captures the stopwatch, so each report carries the time elapsed since the
        ' purchase began.
        Dim prog As Action(Of String) = Sub([step]) ReportProgress(sw, [step], unitText, ubs.Count)

        Await EnsureNormalBetAsync().ConfigureAwait(False)
        prog.Invoke("通常投票入場")
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        prog.Invoke("場選択")
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        prog.Invoke("レース選択")
        Await SetBetTypeAsync("３連複").ConfigureAwait(False)
        prog.Invoke("式別")
        Await SetMethodBoxAsync("ボックス").ConfigureAwait(False)
        prog.Invoke("方式BOX")
        ' Clearing and clicking horses wait until the box input exists.
        Await WaitTrioBoxReadyAsync(_page, PurchaseStepTimeoutMs).ConfigureAwait(False)

        Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
        prog.Invoke("選択クリア")

        For Each u In ubs
            Await ClickTrioBoxHorseByIdAsync(_page, u).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(100).ConfigureAwait(False)
        Next
        prog.Invoke("馬番チェック")

        Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
        prog.Invoke("金額+セット")

        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
        prog.Invoke("カート〜購入")
    End Function

    Private Shared Async Function WaitTrioBoxReadyAsync(page As IPage, timeoutMs As Integer) As Task
        Dim startTick = Environment.TickCount
        Do
            ' Exceptions from a single frame are swallowed, so polling moves on to the next frame.
            For Each f In page.Frames.ToList()
                Try
                    Dim n = Await f.Locator("input#no1").CountAsync().ConfigureAwait(False)
                    If n > 0 Then Exit Function
                Catch
                End Try
            Next

            Dim elapsedMs As Long = CLng(Environment.TickCount) - CLng(startTick)
            ' TickCount wraps past Int32.MaxValue. Starting at 2147483600 and reading -2147483596
            ' gives -4294967196, and adding 2^32 yields the true 100 ms.
            If elapsedMs < 0 Then elapsedMs += 4294967296L
            ' Every frame is checked once before the timeout is tested, even when the timeout is
            ' 0.
            If elapsedMs >= timeoutMs Then
                Throw New Exception("3連複BOX: input#no1 が出ません（式別/方式がボックスになっていない or HTML変更）")
            End If
            Await page.WaitForTimeoutAsync(100).ConfigureAwait(False)
        Loop
    End Function

End Class
