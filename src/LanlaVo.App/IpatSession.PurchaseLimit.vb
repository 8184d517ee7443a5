' Finds the purchase limit amount in one Playwright frame by trying three searches in turn: table
' rows whose text contains the label 購入限度額, then the cells just after a label cell in the frame's
' flat cell list, then a regex over the whole body text. The first amount found is returned. An
' exception in one search is logged and the next search still runs, so only when all three fail
' does the caller get Nothing.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

Partial Friend NotInheritable Class IpatSession
    Private Async Function FindPurchaseLimitInFrameAsync(fr As IFrame, frameIndex As Integer) As Task(Of Integer?)
        Try
            Dim trs = fr.Locator("tr")
            Dim tc = Await trs.CountAsync().ConfigureAwait(True)
            Log($"Frame[{frameIndex}] tr件数={tc}")

            For tIdx As Integer = 0 To tc - 1
                Dim trNth = trs.Nth(tIdx)

                Dim txt As String = ""
                Try
                    txt = Await trNth.InnerTextAsync().ConfigureAwait(True)
                Catch
                    ' A row whose text cannot be read is skipped, and the scan moves on to the
                    ' next row.
                    Continue For
                End Try

                If String.IsNullOrWhiteSpace(txt) OrElse Not txt.Contains("購入限度額") Then
                    Continue For
                End If

                Log($"Frame[{frameIndex}] 購入限度額行候補: {txt}")

                Try
                    ' Every cell of a matching row is tried, including the label cell itself, and
                    ' the first one that parses as yen wins. An error here abandons only this row.
                    Dim tds = trNth.Locator("td")
                    Dim tdc = Await tds.CountAsync().ConfigureAwait(True)
                    Log($"Frame[{frameIndex}] td件数={tdc}")

                    For dIdx As Integer = 0 To tdc - 1
                        Dim tdText As String = Await tds.Nth(dIdx).InnerTextAsync().ConfigureAwait(True)
                        Log($"Frame[{frameIndex}] td[{dIdx}]={tdText}")

                        Dim val = TryParseYenFromAnyText(tdText)
                        If val IsNot Nothing Then
                            Return val
                        End If
                    Next
                Catch ex As Exception
                    Log($"Frame[{frameIndex}] 行解析エラー: {ex.Message}")
                End Try
            Next
        Catch ex As Exception
            Log($"Frame[{frameIndex}] tr探索エラー: {ex.Message}")
        End Try

        ' =========================
        ' 1) DOM上でラベルtdを見つけ、その近傍から金額を拾う
        ' =========================
        Try
            Dim tds = fr.Locator("td")
            Dim tdc = Await tds.CountAsync().ConfigureAwait(True)
            Log($"Frame[{frameIndex}] 全td件数={tdc}")

            For i As Integer = 0 To tdc - 1
                ' A read failure on any cell ends this whole pass, and the search falls through to
                ' the body-text regex.
                Dim t As String = Await tds.Nth(i).InnerTextAsync().ConfigureAwait(True)
                If t Is Nothing OrElse Not t.Contains("購入限度額") Then
                    Continue For
                End If

                Log($"Frame[{frameIndex}] 購入限度額td発見 index={i} text={t}")

                Dim jStart As Integer = i + 1
                ' Looks at most four cells after the label, capped at the last cell. With the
                ' label at index 10 and 12 cells, only index 11 is checked. When the label is the
                ' last cell, jStart is past jEnd and the loop does not run.
                Dim jEnd As Integer = Math.Min(i + 4, tdc - 1)

                For j As Integer = jStart To jEnd
                    Dim vt As String = Await tds.Nth(j).InnerTextAsync().ConfigureAwait(True)
                    Log($"Frame[{frameIndex}] 次候補 td[{j}]={vt}")

                    Dim v = TryParseYenFromAnyText(vt)
                    If v IsNot Nothing Then
                        Return v
                    End If
                Next
            Next
        Catch ex As Exception
            Log($"Frame[{frameIndex}] td総当たりエラー: {ex.Message}")
        End Try

        ' =========================
        ' 2) ドキュメント全体テキストからの正規表現抽出（最後の手段）
        ' =========================
        Try
            Dim bodyText As String = Await fr.Locator("body").InnerTextAsync().ConfigureAwait(True)
            If Not String.IsNullOrWhiteSpace(bodyText) AndAlso bodyText.Contains("購入限度額") Then
                Log($"Frame[{frameIndex}] body内に「購入限度額」あり")

                ' 例: 購入限度額 1,000円 
                Dim m = Regex.Match(bodyText, "購入限度額\s*([0-9,]+)\s*円")
                Dim v2 As Integer
                ' Commas are stripped before parsing, so "購入限度額 1,000円" yields 1000. A capture
                ' made only of commas, or one too large for Integer, fails TryParse and is not
                ' returned.
                If m.Success AndAlso Integer.TryParse(m.Groups(1).Value.Replace(",", ""), v2) Then
                    Return v2
                End If
            End If
        Catch ex As Exception
            Log($"Frame[{frameIndex}] body解析エラー: {ex.Message}")
        End Try

        ' Nothing means none of the three searches produced a number.
        Return Nothing
    End Function

End Class
