' Drives a betting site through one Playwright page. It checks that the page and its browser are
' still usable, and reports progress through optional callbacks. It also reads receipts: it
' collects four-digit receipt links, opens one by its id and extracts the refund amount in yen.
' Instance state is limited to the page and settings. The last-failure fields are Shared, so every
' instance reads and overwrites the same values. Logging and page reads swallow exceptions and
' fall back to defaults (empty lists, 0, False), so callers get no errors from these helpers.
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

Partial Public NotInheritable Class BetAutomationService

    Private ReadOnly _page As IPage

#Region "public flags"

    Public Property DryRun As Boolean = False

    Public Property LastSummary As PurchaseSummary = Nothing

    Public Property LogSink As Action(Of String)

    Public Property EvidenceSink As Func(Of String, Task)

    Private Const WinPlaceFormationBetTypeSwitchWaitMs As Integer = 600
    Private Const WinPlaceFormationAfterMethodWaitMs As Integer = 500
    Private Const WinPlaceFormationAfterCheckBoxWaitMs As Integer = 120

    Private Const PurchaseStepTimeoutMs As Integer = 10000

    Public Property LastPurchaseWarning As String = ""

    ''' <summary>
    ''' Shared, so this value belongs to the type and is overwritten by whichever instance writes it
    ''' last.
    ''' </summary>
    Public Shared Property LastPurchaseFailure As String = ""

    Public Shared Property LastPurchaseInsufficientFunds As Boolean = False

    Friend Shared MenuGraceMs As Integer = 1200

#End Region

    ''' <summary>
    ''' Each step is checked in order, and any exception thrown by Playwright counts as not ready. A
    ''' closed page or a disconnected browser therefore returns False rather than throwing.
    ''' </summary>
    Public ReadOnly Property IsBrowserReady As Boolean
        Get
            If _page Is Nothing Then Return False
            Try
                If _page.IsClosed Then Return False
            Catch
                Return False
            End Try

            Try
                If _page.Context Is Nothing Then Return False
                If _page.Context.Browser Is Nothing Then Return False
                If Not _page.Context.Browser.IsConnected Then Return False
            Catch
                Return False
            End Try

            Return True
        End Get
    End Property

    Public Sub New(page As IPage)
        _page = page
    End Sub

    Public Shared Property LastSplitNote As String = ""

    ''' <summary>
    ''' A null string is treated as empty. Non-numeric, zero or negative text falls back to 1, so "
    ''' 3 " gives 3 while "0" or "abc" gives 1.
    ''' </summary>
    Private Shared Function ParseUnitsText(s As String) As Integer
        Dim v As Integer
        If Integer.TryParse((If(s, "")).Trim(), v) AndAlso v > 0 Then Return v
        Return 1
    End Function

    ''' <summary>
    ''' With a plan of 4 and 2 done, the message says voting stopped after the 2nd of 4 split votes.
    ''' </summary>
    Private Function SplitSkippedNote(planCount As Integer, doneCount As Integer) As String
        Return $"※ テストモードのため、{planCount}回に分けた投票のうち{doneCount}回目までで停止しました" &
               "（実際の購入では全回を続けて投票します）。"
    End Function

    ''' <summary>購入手順の進み具合を、経過時間つきでログに出す。</summary>
    Private Sub ReportProgress(sw As Stopwatch, [step] As String, unitText As String, count As Integer)
        LogLine($"[{sw.Elapsed.TotalSeconds:0.0}秒] {[step]}（{count}頭・{unitText}）")
    End Sub

    ''' <summary>
    ''' A missing sink drops the message. Exceptions from the sink are swallowed, so a failing
    ''' logger never interrupts a purchase step.
    ''' </summary>
    Private Sub LogLine(msg As String)
        Try
            If LogSink Is Nothing Then Return
            LogSink.Invoke(msg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sorts the caller's list in place, then emits every ascending triple. For {5,1,3,2} this
    ''' gives 1-2-3, 1-2-5, 1-3-5 and 2-3-5. Fewer than three numbers give an empty list.
    ''' </summary>
    Private Shared Function BuildTrioCombos(list As List(Of Integer)) As List(Of Integer())
        Dim combos As New List(Of Integer())

        list.Sort()

        For i As Integer = 0 To list.Count - 3
            For j As Integer = i + 1 To list.Count - 2
                For k As Integer = j + 1 To list.Count - 1
                    combos.Add(New Integer() {list(i), list(j), list(k)})
                Next
            Next
        Next

        Return combos
    End Function

    Private Shared Function ExtractYenAfterLabel(body As String, label As String) As Long
        If String.IsNullOrEmpty(body) OrElse String.IsNullOrEmpty(label) Then
            Return 0
        End If

        ' Allows an optional ASCII or full-width colon, digits with commas, then 円. "合計：1,200円"
        ' yields 1200. Only the first match is used, and a value too large for Long fails TryParse
        ' and returns 0.
        Dim pattern As String = Regex.Escape(label) & "\s*[:：]?\s*([\d,]+)\s*円"
        Dim m As Match = Regex.Match(body, pattern)

        If Not m.Success Then
            Return 0
        End If

        Dim v As Long
        If Long.TryParse(m.Groups(1).Value.Replace(",", ""), v) Then
            Return v
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Keeps links whose trimmed text is exactly four digits, in page order without duplicates. A
    ''' link that fails to read is skipped, and an outer failure returns whatever was gathered.
    ''' </summary>
    Private Async Function CollectReceiptIdsAsync() As Task(Of List(Of String))
        Dim result As New List(Of String)
        Dim seen As New HashSet(Of String)

        Try
            Dim links = _page.Locator("a")
            Dim count = Await links.CountAsync().ConfigureAwait(False)

            For i As Integer = 0 To count - 1
                Try
                    Dim t = Await links.Nth(i).InnerTextAsync().ConfigureAwait(False)
                    If t Is Nothing Then t = ""
                    t = t.Trim()

                    If Regex.IsMatch(t, "^\d{4}$") Then
                        If seen.Add(t) Then result.Add(t)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Return result
    End Function

    Private Async Function ClickReceiptByIdAsync(receiptId As String) As Task(Of Boolean)
        Try
            ' has-text matches any link whose text contains the id, and the first such link in
            ' page order is clicked. False means none was found or the scroll or click threw.
            Dim link = _page.Locator($"a:has-text(""{receiptId}"")").First
            Dim cnt = Await link.CountAsync().ConfigureAwait(False)
            If cnt <= 0 Then Return False

            Await link.ScrollIntoViewIfNeededAsync().ConfigureAwait(False)
            Await link.ClickAsync().ConfigureAwait(False)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Async Function ReadRefundAmountAsync() As Task(Of Long)
        Try
            Dim tds = _page.Locator(":text('払戻金額')")
            Dim c = Await tds.CountAsync().ConfigureAwait(False)

            For i As Integer = 0 To c - 1
                Try
                    ' The label's parent element is searched so that an amount sitting in a
                    ' sibling cell is matched. The first amount that parses wins, then the whole
                    ' body is tried.
                    Dim t = Await tds.Nth(i).Locator("xpath=..").InnerTextAsync().ConfigureAwait(False)
                    Dim m = Regex.Match(t, "払戻金額\s*[:：]?\s*([\d,]+)\s*円")
                    If m.Success Then
                        Dim v As Long
                        If Long.TryParse(m.Groups(1).Value.Replace(",", ""), v) Then
                            Return v
                        End If
                    End If
                Catch
                End Try
            Next

            Dim body = Await _page.InnerTextAsync("body").ConfigureAwait(False)
            Dim bodyMatch = Regex.Match(body, "払戻金額\s*[:：]?\s*([\d,]+)\s*円")
            If bodyMatch.Success Then
                Dim amount As Long
                If Long.TryParse(bodyMatch.Groups(1).Value.Replace(",", ""), amount) Then
                    Return amount
                End If
            End If
        Catch
        End Try

        ' A result of 0 covers no match, a parse failure and any error alike.
        Return 0
    End Function

End Class
