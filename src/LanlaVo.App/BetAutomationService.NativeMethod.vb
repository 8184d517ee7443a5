' Buys a bet by driving a Playwright page through fixed steps: pick the venue and race, set the
' bet type and method, wait for the selection inputs, click each number column by column, enter
' the unit, then open the bet list. Before it touches the page, it validates the number columns
' and, for ながし methods, removes axis overlaps. The helper polls every frame until a visible
' checkbox or radio appears.
Imports System.Net.Http
Imports System.Text.Json
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    Public Async Function BuyNativeAsync(placeText As String, raceNoText As String, betTypeLabel As String, methodLabel As String, columns As List(Of List(Of Integer)), unitText As String, Optional proceedPurchase As Boolean = False) As Task

        ' Null columns, zero columns or any empty column all throw before the page is touched.
        If columns Is Nothing OrElse columns.Count = 0 OrElse columns.Any(Function(c) c Is Nothing OrElse c.Count = 0) Then
            Throw New Exception($"{betTypeLabel}/{methodLabel}: 列データが不足しています。")
        End If

        ' The last column is edited in place, so the caller's list changes too. For example,
        ' columns [[3],[3,5]] leave the last column as [5].
        If If(methodLabel, "").Contains("ながし") AndAlso columns.Count >= 2 Then
            Dim axis As List(Of Integer) = columns(columns.Count - 1)
            For ci As Integer = 0 To columns.Count - 2
                For Each n In columns(ci).ToList()
                    axis.Remove(n)
                Next
            Next

            If axis.Count = 0 Then
                Throw New Exception($"{betTypeLabel} {methodLabel}: 相手が軸と同じ番号のみのため購入できません。")
            End If
        End If

        ' Digits become full-width, presumably to match the page's own labels.
        betTypeLabel = betTypeLabel.Replace("3連単", "３連単").Replace("3連複", "３連複")

        Dim methodLabelZen As String = methodLabel.Replace("1"c, "１"c).Replace("2"c, "２"c).Replace("3"c, "３"c)

        Dim isUmaren As Boolean = (betTypeLabel = "枠連")

        Await EnsureNormalBetAsync().ConfigureAwait(False)

        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAndWaitForMethodAsync(betTypeLabel).ConfigureAwait(False)

        If methodLabel <> "通常" Then
            Dim okSet As Boolean = Await TrySetMethodAsync(methodLabelZen).ConfigureAwait(False)
            ' If setting the method fails, only 単勝 and 複勝 go on with the default method.
            If Not okSet AndAlso betTypeLabel <> "単勝" AndAlso betTypeLabel <> "複勝" Then
                Throw New Exception($"方式「{methodLabel}」を設定できませんでした ( 式別={betTypeLabel} )")
            End If
        End If

        Await WaitSelectionInputsReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)
        Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)

        ' Column indexes passed to the click helper start at 1.
        For colIdx As Integer = 1 To columns.Count
            For Each num In columns(colIdx - 1)
                Await ClickBetInputForColumnAsync(_page, colIdx, num, isUmaren).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
            Next
        Next

        If methodLabel = "通常" Then
            Await SetUnitAndClickSetAsync(unitText).ConfigureAwait(False)
        Else
            Await SetUnitAndClickExpandSetAsync(unitText).ConfigureAwait(False)
        End If

        Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' Any exception from a frame's count is swallowed, and that frame is tried again on the next
    ''' pass.
    ''' </summary>
    Private Async Function WaitSelectionInputsReadyAsync(timeoutMs As Integer) As Task
        Dim sw As Integer = Environment.TickCount
        Do
            For Each fr In _page.Frames.ToList()
                Try
                    Dim cnt As Integer = Await fr.Locator("input[type='checkbox']:visible, input[type='radio']:visible").CountAsync().ConfigureAwait(False)
                    If cnt > 0 Then Return
                Catch
                End Try
            Next
            Dim elapsed As Long = CLng(Environment.TickCount) - CLng(sw)
            ' This corrects TickCount wrapping past Int32. For example, start 2147483000 and now
            ' -2147483000 give -4294966000, plus 4294967296 = 1296 ms.
            If elapsed < 0 Then elapsed += 4294967296L
            If elapsed >= timeoutMs Then Throw New Exception("選択入力 ( チェックボックス/ラジオ ) が表示されません ( 式別/方式が切り替わっていない可能性 )")
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
        Loop
    End Function

End Class
