' Finds which receipts on the current page are winners, and gathers the ticket display buttons on
' hit rows of a detail dialog. The receipt scan reads every link on _page and keeps those whose
' trimmed text is four digits. For each, it tests the link's surrounding elements for a win mark,
' from the nearest outward. The button scan reads table rows, keeps those that mention a hit, and
' returns a locator for one button per row without clicking it. Both report through the log
' callback and swallow failures per item so one bad element does not end the scan.
Option Strict On
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>
    ''' 受付完了一覧テーブルから ★（的中）マーク付き受付番号を収集する。
    ''' </summary>
    Private Async Function CollectWinningReceiptIdsAsync(log As Action(Of String)) As Task(Of List(Of String))
        ' results keeps winners in page order. idHashSet makes sure each receipt number is judged
        ' once.
        Dim results As New List(Of String)
        Dim idHashSet As New HashSet(Of String)

        Try
            Dim anchors = _page.Locator("a")
            ' The count covers every anchor on the page, not table rows, so non-receipt links are
            ' read too and then filtered out.
            Dim trCount As Integer = Await anchors.CountAsync().ConfigureAwait(False)
            log("  受付候補anchor全数: " & trCount)

            For i As Integer = 0 To trCount - 1
                Try
                    Dim anchor = anchors.Nth(i)
                    Dim txt = (Await anchor.InnerTextAsync().ConfigureAwait(False)).Trim()
                    ' 受付番号は4桁の数字形式（例: "0038"）
                    If Not Regex.IsMatch(txt, "^\d{4}$") Then Continue For

                    Dim id = txt
                    ' HashSet.Add returns False for a repeat, so only the first link with a given
                    ' number is judged.
                    If Not idHashSet.Add(id) Then Continue For

                    ' 見つかった受付番号のリンクが存在する親要素を順番に遡って類推
                    Dim isWin As Boolean = False
                    ' rowText is used only for the log line of a non-winning receipt.
                    Dim rowText As String = ""

                    Try
                        ' The nearest ancestors are checked first, and the loop stops at the first
                        ' level showing a mark, so changing this order changes which element
                        ' decides a win.
                        ' A level counts only while it holds no other receipt number than this one.
                        ' XPath takes no predicate after an abbreviated "..", so parent::* stands for it.
                        Dim ownRowOnly As String = "[count(.//a[string-length(normalize-space(.))=4 and translate(normalize-space(.),'0123456789','')=''])<=1]"
                        Dim ancestorLevels() As String = {"xpath=parent::*" & ownRowOnly, "xpath=../parent::*" & ownRowOnly, "xpath=../../parent::*" & ownRowOnly, "xpath=ancestor::tr[1]" & ownRowOnly, "xpath=ancestor::li[1]" & ownRowOnly, "xpath=ancestor::div[contains(@class,'row')][1]" & ownRowOnly}

                        For Each level In ancestorLevels
                            Try
                                ' Count is zero when no such ancestor exists or the predicate
                                ' rejects it, and that level is then skipped.
                                Dim parentLoc = anchor.Locator(level).First
                                If (Await parentLoc.CountAsync().ConfigureAwait(False)) > 0 Then
                                    Dim elementClass As String = ""
                                    Dim elementHtml As String = ""
                                    Try
                                        ' Despite its name, elementClass receives the element's
                                        ' visible text, not its class attribute.
                                        elementClass = Await parentLoc.InnerTextAsync().ConfigureAwait(False)
                                    Catch
                                    End Try
                                    Try
                                        elementHtml = Await parentLoc.InnerHTMLAsync().ConfigureAwait(False)
                                    Catch
                                    End Try

                                    ' rowText is taken from the first level that exists, flattened
                                    ' to one line.
                                    If rowText = "" Then rowText = If(elementClass, "").Replace(vbCrLf, " ").Replace(vbLf, " ").Trim()
                                    ' Texts over 120 characters are cut to 120 plus "..." for the
                                    ' log.
                                    If rowText.Length > 120 Then rowText = rowText.Substring(0, 120) & "..."

                                    ' Lowercasing lets markup such as class="Star" match the
                                    ' lowercase keywords below.
                                    Dim allEl As String = ((If(elementClass, "") & " " & If(elementHtml, ""))).ToLowerInvariant()

                                    ' Visible text wins on a star symbol or either Japanese hit
                                    ' word.
                                    If elementClass IsNot Nothing AndAlso (elementClass.Contains("★") OrElse elementClass.Contains("☆") OrElse elementClass.Contains("的中") OrElse elementClass.Contains("当選")) Then
                                        isWin = True : Exit For
                                    ElseIf allEl.Contains("star") OrElse allEl.Contains("win-mark") OrElse allEl.Contains("tekichu") OrElse allEl.Contains("hit-mark") OrElse allEl.Contains("当選") OrElse allEl.Contains("的中") Then
                                        ' Exit For leaves only the ancestor loop; the receipt is
                                        ' then recorded.
                                        isWin = True : Exit For
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                    Catch
                    End Try

                    If isWin Then
                        results.Add(id)
                        log("  [★] 受付 " & id)
                    Else
                        log("  [  ] 受付 " & id & " ( 内容: " & rowText & " )")
                    End If
                Catch
                End Try
            Next
        Catch ex As Exception
            ' If counting the anchors fails, the winners found so far are returned, which is an
            ' empty list when nothing was collected.
            log("  受付収集で例外: " & ex.Message)
        End Try

        Return results
    End Function

    ''' <summary>
    ''' 的中明細モーダル (dialog) 内の各行末尾にある「馬券表示」ボタン (アイコンのみ)
    ''' の Locator リストを収集する。クリックは呼び出し側が行う。
    ''' </summary>
    Private Async Function CollectHitBetShowButtonsAsync(Optional log As Action(Of String) = Nothing) As Task(Of List(Of ILocator))
        Dim results As New List(Of ILocator)
        ' A do-nothing lambda stands in for a missing log so later calls need no null check.
        Dim logAction As Action(Of String) = If(log, Sub(s As String)
                                                     End Sub)

        Try
            ' bet-refer テーブル内の行を探す
            Dim dialogRows = _page.Locator("bet-refer table tbody tr")
            Dim trCount As Integer = Await dialogRows.CountAsync().ConfigureAwait(False)
            If trCount = 0 Then
                ' フォールバック: 指定セレクタで見つからない場合、ページ全体の tbody tr を試す
                dialogRows = _page.Locator("tbody tr:has(button:has(img))")
                trCount = Await dialogRows.CountAsync().ConfigureAwait(False)
                logAction("  bet-refer 配下に bet 行なし、フォールバック tbody tr = " & trCount & " 件")
            Else
                logAction("  bet-refer tbody tr = " & trCount & " 件")
            End If

            For i As Integer = 0 To trCount - 1
                Try
                    Dim row = dialogRows.Nth(i)

                    Dim rowText As String = ""
                    Try
                        rowText = Await row.InnerTextAsync().ConfigureAwait(False)
                    Catch
                    End Try
                    Dim rowHtml As String = ""
                    Try
                        rowHtml = Await row.InnerHTMLAsync().ConfigureAwait(False)
                    Catch
                    End Try

                    ' 行のテキストまたはHTMLに的中を示す文言があるかチェックする
                    Dim upperRowText As String = If(rowText, "")
                    Dim upperRowHtml As String = If(rowHtml, "")

                    ' Markup is checked as well, so a keyword present only in an attribute still
                    ' marks the row.
                    Dim hasHitIndicator As Boolean = upperRowText.Contains("的中") OrElse upperRowText.Contains("当選") OrElse upperRowHtml.Contains("的中") OrElse upperRowHtml.Contains("当選")

                    If Not hasHitIndicator Then
                        ' テキストないしHTMLに的中を示す情報がないため、的中行ではないと判断
                        Dim prevText As String = upperRowText.Replace(vbCrLf, " ").Replace(vbLf, " ").Trim()
                        ' The preview of a skipped row is cut to 80 characters plus "...".
                        If prevText.Length > 80 Then prevText = prevText.Substring(0, 80) & "..."
                        logAction("    [  ] 行" & (i + 1).ToString() & ": " & prevText)
                        Continue For
                    End If

                    ' 的中行の場合、末尾のtdやbuttonを探す
                    Dim buttonLoc As ILocator = row.Locator("td:last-child button:has(img)").First
                    If (Await buttonLoc.CountAsync().ConfigureAwait(False)) <= 0 Then
                        buttonLoc = row.Locator("button:has(img)").Last
                    End If

                    If (Await buttonLoc.CountAsync().ConfigureAwait(False)) <= 0 Then
                        Dim anyButtons = row.Locator("button")
                        Dim bcount = Await anyButtons.CountAsync().ConfigureAwait(False)
                        If bcount > 0 Then
                            buttonLoc = anyButtons.Nth(bcount - 1)
                        Else
                            ' A hit row with no button at all is skipped without a log line.
                            Continue For
                        End If
                    End If

                    logAction("    [★] 行" & (i + 1).ToString() & " → 馬券表示ボタンを検出")
                    ' Playwright locators resolve when used, so this one points to row i of the
                    ' row query at click time.
                    results.Add(buttonLoc)
                Catch ex As Exception
                    logAction("    [ERR] 行" & (i + 1).ToString() & " 検査で例外: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            logAction("  hit 行収集で例外: " & ex.Message)
        End Try

        ' Buttons come back in row order; an empty list means no hit rows or a failure before the
        ' loop.
        Return results
    End Function

End Class
