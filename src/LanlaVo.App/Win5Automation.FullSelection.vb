' Sets the five race blocks on the page so that each block's toggled number buttons match the
' order's horses, then reads the page again to check. For each leg it collects the enabled numeric
' buttons and stops if any wanted horse is missing. It then clicks only the buttons whose "on"
' state differs from what the order wants. A final pass counts the "on" buttons in each block and
' compares that count with the order. Legs map to blocks by position.
Imports Microsoft.Playwright
Imports LanlaVo.Core.Purchase

Partial Friend NotInheritable Class Win5Automation

    Private Async Function ApplyAndVerifyFullSelectionAsync(order As Win5Order) As Task
        Dim allBlocks = Await _page.QuerySelectorAllAsync(SEL_ALL_BLOCK).ConfigureAwait(True)
        ' With fewer than five blocks, some leg would have no block to map to. Any blocks past the
        ' fifth are ignored.
        If allBlocks.Count < 5 Then
            Throw New Exception($"完全セレクトのレースの表示が足りません ( {allBlocks.Count}/5 )。中止しました。")
        End If

        For legIndex = 0 To 4
            Dim block = allBlocks(legIndex)
            Dim targetSet = order.Legs(legIndex).Horses

            Dim buttons = Await block.QuerySelectorAllAsync("button.btn-win5").ConfigureAwait(True)
            Dim selectablePluses As New HashSet(Of Integer)
            For Each btn In buttons
                Dim valRaw = (Await btn.TextContentAsync().ConfigureAwait(True)).Trim()
                ' Buttons whose text is not an integer are skipped, so only numbered buttons count
                ' as selectable.
                If Not Integer.TryParse(valRaw, Nothing) Then Continue For
                Dim isDisabled = (Await btn.GetAttributeAsync("disabled").ConfigureAwait(True)) IsNot Nothing
                If Not isDisabled Then selectablePluses.Add(CInt(valRaw))
            Next

            ' Every wanted horse is checked before any click, so this leg is left unchanged when
            ' it throws. Earlier legs may already have been clicked.
            For Each lastHorse In targetSet
                If Not selectablePluses.Contains(lastHorse) Then
                    Throw New Exception($"{legIndex + 1}レース目の馬番 {lastHorse} は選べません ( 取消・表示なし )。中止しました。")
                End If
            Next

            For Each btn In buttons
                Dim valRaw = (Await btn.TextContentAsync().ConfigureAwait(True)).Trim()
                If Not Integer.TryParse(valRaw, Nothing) Then Continue For
                Dim featureClass = Await btn.GetAttributeAsync("class").ConfigureAwait(True)
                Dim isCurrentlySelected As Boolean
                If featureClass IsNot Nothing Then
                    isCurrentlySelected = featureClass.Split(" "c).Contains("on")
                Else
                    isCurrentlySelected = False
                End If
                Dim isTargetHorse = targetSet.Contains(CInt(valRaw))
                ' A click toggles the button, so only mismatches are clicked. For example, if the
                ' order wants {3,7} and 3 and 5 are on, the code clicks 5 off and 7 on and leaves
                ' 3 alone.
                If isCurrentlySelected <> isTargetHorse Then
                    Dim isDisabled = (Await btn.GetAttributeAsync("disabled").ConfigureAwait(True)) IsNot Nothing
                    If isDisabled Then Continue For
                    Await btn.ClickAsync().ConfigureAwait(True)
                    Await _page.WaitForTimeoutAsync(60).ConfigureAwait(True)
                End If
            Next
        Next

        Await _page.WaitForTimeoutAsync(150).ConfigureAwait(True)
        ' The blocks are queried again instead of reusing the old handles, so the check reads the
        ' page after every click.
        Dim finalBlocks = Await _page.QuerySelectorAllAsync(SEL_ALL_BLOCK).ConfigureAwait(True)
        For legIndex = 0 To 4
            Dim verifySet = order.Legs(legIndex).Horses

            Dim buttons = Await finalBlocks(legIndex).QuerySelectorAllAsync("button.btn-win5").ConfigureAwait(True)
            Dim verifiedSelected = 0
            For Each btn In buttons
                Dim featureClass = Await btn.GetAttributeAsync("class").ConfigureAwait(True)
                If featureClass IsNot Nothing AndAlso featureClass.Split(" "c).Contains("on") Then verifiedSelected += 1
            Next
            ' Only the count of "on" buttons is compared, not which numbers they are.
            If verifiedSelected <> verifySet.Count Then
                Throw New Exception($"{legIndex + 1}レース目の選んだ数が一致しません ( 画面 {verifiedSelected} / 指定 {verifySet.Count} )。誤発注を防ぐため中止しました。")
            End If
        Next
    End Function
End Class
