' Enters trio (3連複) formation bets for several horse-number patterns on the page and splits them
' into purchases no larger than the ticket limit for the given unit. Setup selects normal betting,
' place, race, bet type and the formation method. Each trio combination is then entered by
' clearing the selection, clicking three horses in ascending order and applying the unit. A full
' batch is purchased only when another combination is waiting, and the formation screen is then
' set up again. In dry-run or no-purchase mode it stops after the first batch and records how many
' batches would have been needed.
Imports System.Text.Json
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' 3連複 複数 馬番パターンを 3連複フォーメーションで選択し、
    ''' 1 回の購入に収まる点数 (MaxTickets) ごとに OpenBetListAndPurchase を呼ぶ。
    '''
    ''' 流れ:
    '''   1. Setup (普通・場・レース・3連複・フォーメーション)
    '''   2. パターンから作った 3連複の組み合わせを順に選択し、ユニット・拡張設定を行う
    '''   3. MaxTickets 点に達したら購入し、次の組み合わせの選択へ戻る
    ''' </summary>
    Public Async Function BuyTrioMultiplePatternsAsync(placeText As String, raceNoText As String,
                                          patterns As IEnumerable(Of Integer()), unitText As String,
                                          Optional proceedPurchase As Boolean = False) As Task

        ' ── 1) パターンを正規化 (重複馬番は除去) ──
        Dim normalized = patterns.Select(Function(a) a.Distinct().ToArray()).ToList()
        ' Only an empty pattern list throws. Patterns that all have fewer than three horses pass
        ' this check but add nothing, so no purchase happens. Duplicate patterns are not merged
        ' and are processed again.
        If normalized.Count = 0 Then Throw New Exception("3連複パターンがありません。")

        ' ── 2) Setup (普通 / 場 / レース / 3連複 / フォーメーション) ──
        Await EnsureNormalBetAsync().ConfigureAwait(False)
        Await SelectPlaceAsync(placeText).ConfigureAwait(False)
        Await SelectRaceAsync(raceNoText).ConfigureAwait(False)
        Await SetBetTypeAndWaitForMethodAsync("３連複").ConfigureAwait(False)
        ' 方式ドロップダウンを 3連複フォーメーション に切り替える。
        If Not Await TrySetMethodAsync("フォーメーション").ConfigureAwait(False) Then
            Throw New Exception("3連複フォーメーション: 方式ドロップダウンが見つかりません。")
        End If
        Await WaitTrifectaFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)

        ' ── 3) MaxTickets 点まで追加し、それを超える前に購入してから次を追加する ──
        Dim maxTickets = IpatBetLimits.MaxTicketsFor(ParseUnitsText(unitText))
        ' This counter and the flag below are shared by both loops. The flag lets the inner Exit
        ' For also end the outer loop at the check at the top.
        Dim purchaseAddCount = 0          ' 現在の購入分に追加済みの点数
        Dim splitCount = 0                ' 分割購入した回数
        Dim splitSkippedDueToLimit = False ' 以降の追加を打ち切ったか
        For Each combo In normalized
            If splitSkippedDueToLimit Then Exit For
            ' 3 頭未満のパターンはスキップ。
            If combo.Length < 3 Then Continue For
            Dim trioList = BuildTrioCombos(combo.ToList())
            For Each tc In trioList
                ' The check runs before each add, so a purchase fires only when one more
                ' combination is pending. For example, with maxTickets 10 and 25 combinations,
                ' purchases happen before the 11th and 21st adds, and the last 5 are bought after
                ' the loops.
                If purchaseAddCount >= maxTickets Then
                    Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
                    splitCount += 1
                    purchaseAddCount = 0
                    ' DryRun または購入しない場合は、ここで追加を打ち切る。
                    If DryRun OrElse Not proceedPurchase Then
                        ' Stopping happens at the first split, so splitCount is always 1 here and
                        ' the total is the number of batches all trio combinations would need.
                        Dim totalTrio = normalized.Where(Function(c) c.Length >= 3).Sum(Function(c) BuildTrioCombos(c.ToList()).Count())
                        ' Rounds the division up: (25 + 10 - 1) \ 10 = 3 batches.
                        Dim totalBatches = (totalTrio + maxTickets - 1) \ maxTickets
                        LastSplitNote = SplitSkippedNote(totalBatches, splitCount)
                        splitSkippedDueToLimit = True
                        Exit For
                    End If
                    ' 次の追加に備えて 3連複フォーメーションへ戻す。
                    Await PrepareNextSubmissionAsync().ConfigureAwait(False)
                    ' The purchase leaves the bet-type screen, so this repeats the bet-type and
                    ' method steps of the setup before the next click.
                    Await SetBetTypeAndWaitForMethodAsync("３連複").ConfigureAwait(False)
                    If Not Await TrySetMethodAsync("フォーメーション").ConfigureAwait(False) Then
                        Throw New Exception("3連複フォーメーション: 方式ドロップダウンが見つかりません。")
                    End If
                    Await WaitTrifectaFormationReadyAsync(PurchaseStepTimeoutMs).ConfigureAwait(False)
                End If
                ' ── 選択追加 ──
                Dim sorted = New Integer() {tc(0), tc(1), tc(2)}
                ' Sorting ascending puts the lowest horse number in column 1, the middle one in
                ' column 2 and the highest in column 3.
                Array.Sort(sorted)

                ' 既存選択をクリアしてから 3 頭を順に選択する (各選択後に待機を挟む)。
                Await ClearSelectionIfPossibleAsync().ConfigureAwait(False)
                Await ClickTrifectaByUmabanScopedAsync(_page, sorted(0), 1).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
                Await ClickTrifectaByUmabanScopedAsync(_page, sorted(1), 2).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(120).ConfigureAwait(False)
                Await ClickTrifectaByUmabanScopedAsync(_page, sorted(2), 3).ConfigureAwait(False)
                Await _page.WaitForTimeoutAsync(180).ConfigureAwait(False)
                ' ユニット設定と拡張設定。
                Await SetUnitAndClickExpandSetAsync(unitText).ConfigureAwait(False)

                purchaseAddCount += 1
            Next
        Next

        ' 残りの追加分を購入
        If Not splitSkippedDueToLimit AndAlso purchaseAddCount > 0 Then
            Await OpenBetListAndPurchaseAsync(proceedPurchase).ConfigureAwait(False)
        End If
    End Function

End Class
