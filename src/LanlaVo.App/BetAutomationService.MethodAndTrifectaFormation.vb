' Drives a Playwright page to set the bet type and method dropdowns, and expands a trifecta
' formation into single fixed trifecta combinations. BuyTrifectaFormationAsync builds ordered
' triples from three column lists and passes them to BuyFixedTrifectaAsync.
' SetBetTypeAndWaitForMethodAsync chooses the type and then waits for the method box.
' SetMethodBoxAsync and TrySetMethodAsync then choose the method: the first lets failures through,
' and the second returns False instead. All of them share the _page field and the same
' two-selector pair for each dropdown.
Option Strict On
Option Explicit On

Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' Waits up to PurchaseStepTimeoutMs for the method box, then selects methodLabel. Nothing is
    ''' caught, so a timeout or a selection error reaches the caller. The fixed 300 ms pause comes
    ''' after the change, before control returns.
    ''' </summary>
    Private Async Function SetMethodBoxAsync(
        methodLabel As String) As Task

        Await WaitVisibleAnyAsync(
            _page,
            {"#bet-basic-method", "select#bet-basic-method"},
            PurchaseStepTimeoutMs).ConfigureAwait(False)

        Await SelectByLabelFirstVisibleAsync(
            _page,
            {"#bet-basic-method", "select#bet-basic-method"},
            methodLabel).ConfigureAwait(False)

        Await _page.WaitForTimeoutAsync(300).ConfigureAwait(False)
    End Function

    ' ------------------------------------------------------------
    ' 3連単フォーメーション
    ' ------------------------------------------------------------

    Public Async Function BuyTrifectaFormationAsync(placeText As String, raceNoText As String, firstCol As IEnumerable(Of Integer), secondCol As IEnumerable(Of Integer), thirdCol As IEnumerable(Of Integer), amountText As String, Optional proceedPurchase As Boolean = False) As Task
        ' A null column becomes empty and duplicate numbers are dropped, so a null or empty column
        ' reaches the exception below.
        Dim firstList As List(Of Integer) = If(firstCol, Enumerable.Empty(Of Integer)()).Distinct.ToList()
        Dim secondList As List(Of Integer) = If(secondCol, Enumerable.Empty(Of Integer)()).Distinct.ToList()
        Dim thirdList As List(Of Integer) = If(thirdCol, Enumerable.Empty(Of Integer)()).Distinct.ToList()

        If firstList.Count = 0 OrElse secondList.Count = 0 OrElse thirdList.Count = 0 Then Throw New Exception("3連単フォーメーションの列データが不足しています。")

        Dim combos As New List(Of String)
        ' Keeps only triples of three different numbers, in column order. Example: first {1},
        ' second {1,2}, third {2,3} yields only 1-2-3, because 1-1-x and 1-2-2 are skipped.
        For Each i As Integer In firstList
            For Each j As Integer In secondList
                If j = i Then Continue For
                For Each k As Integer In thirdList
                    If k = i OrElse k = j Then Continue For
                    combos.Add($"{i}-{j}-{k}")
                Next
            Next
        Next

        combos = combos.Distinct.ToList()
        ' The combo list can be empty even when every column has values, e.g. first {1}, second
        ' {1}.
        If combos.Count = 0 Then Throw New Exception("有効な3連単フォーメーション買い目が作成できませんでした。")

        ' Each "i-j-k" string is split back into a three-integer array, keeping loop order, for
        ' BuyFixedTrifectaAsync.
        Await BuyFixedTrifectaAsync(placeText, raceNoText, combos.Select(Function(x)
                                                                                     Dim parts As String() = x.Split("-"c)
                                                                                     Return New Integer() {Integer.Parse(parts(0)), Integer.Parse(parts(1)), Integer.Parse(parts(2))}
                                                                                 End Function).ToList(), amountText, proceedPurchase).ConfigureAwait(False)
    End Function

    ' ------------------------------------------------------------
    ' 式別セット → 方式待機
    ' ------------------------------------------------------------

    Private Async Function SetBetTypeAndWaitForMethodAsync(betTypeLabel As String) As Task

        Await WaitVisibleAnyAsync(
            _page,
            {"#bet-basic-type", "select#bet-basic-type"},
            PurchaseStepTimeoutMs).ConfigureAwait(False)

        ' Selection is skipped when the type already shows betTypeLabel; both branches then pause
        ' 600 ms.
        If Await IsBetTypeAlreadySelectedAsync(betTypeLabel).ConfigureAwait(False) Then
            Await _page.WaitForTimeoutAsync(600).ConfigureAwait(False)
        Else
            Await SelectByLabelFirstVisibleAsync(
                _page,
                {"#bet-basic-type", "select#bet-basic-type"},
                betTypeLabel).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(600).ConfigureAwait(False)
        End If

        ' The wait for the method box is capped at 3000 ms and a timeout is swallowed, so this
        ' method still completes when no method box appears.
        Try
            Await WaitVisibleAnyAsync(
                _page,
                {"#bet-basic-method", "select#bet-basic-method"},
                3000).ConfigureAwait(False)
        Catch
        End Try
    End Function

    ' ------------------------------------------------------------
    ' 方式セット試行（失敗してもエラーにしない）
    ' ------------------------------------------------------------

    Private Async Function TrySetMethodAsync(methodLabel As String) As Task(Of Boolean)
        Try
            Dim methodReady As Boolean = False
            ' Scans every frame for the method box and stops at the first one that has it. Errors
            ' in a single frame are ignored so that the scan goes on.
            For Each fr As IFrame In _page.Frames.ToList()
                Try
                    If Await fr.Locator("#bet-basic-method").CountAsync().ConfigureAwait(False) > 0 Then
                        methodReady = True
                        Exit For
                    End If
                Catch
                End Try
            Next fr
            ' Returns False without selecting when no frame has the box. Any later selection error
            ' also returns False through the outer Catch.
            If Not methodReady Then Return False

            Await SelectByLabelFirstVisibleAsync(
                _page,
                {"#bet-basic-method", "select#bet-basic-method"},
                methodLabel).ConfigureAwait(False)
            Await _page.WaitForTimeoutAsync(500).ConfigureAwait(False)
            Return True
        Catch
            Return False
        End Try
    End Function


End Class
