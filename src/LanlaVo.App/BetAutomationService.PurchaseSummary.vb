' Reads four purchase and refund totals from the Playwright page's body text, takes full-page
' debug screenshots, and defines the cart item model whose mode decides its display text. Both
' page helpers use the shared _page and swallow failures: the summary returns zero for any total
' not read, and the screenshot reports its error through the log callback.
Imports Microsoft.Playwright
Imports LanlaVo.Core


Partial Public NotInheritable Class BetAutomationService


    ''' <summary>ページ本文から累計・1日分の購入金額と払戻金額を読み取る</summary>
    Public Async Function ReadPurchaseSummaryAsync() As Task(Of PurchaseSummary)
        ' As a structure, s starts with every field at zero, so any total not reached before an
        ' exception is returned as 0.
        Dim s As PurchaseSummary
        Try
            Dim txt As String = ""
            Try
                ' A failed read leaves txt empty, so the four extractions still run, against an
                ' empty string.
                txt = Await _page.InnerTextAsync("body").ConfigureAwait(False)
            Catch
                txt = ""
            End Try
            s.CumulativePurchase = ExtractYenAfterLabel(txt, "累計購入金額")
            s.CumulativeRefund = ExtractYenAfterLabel(txt, "累計払戻金額")
            s.DailyPurchase = ExtractYenAfterLabel(txt, "1日分購入金額")
            s.DailyRefund = ExtractYenAfterLabel(txt, "1日分払戻金額")
        Catch
        End Try
        Return s
    End Function

    Public Structure PurchaseSummary
        Public CumulativePurchase As Long
        Public CumulativeRefund As Long
        Public DailyPurchase As Long
        Public DailyRefund As Long
    End Structure

    ''' <summary>
    ''' ページ全体のスクリーンショットを保存する（デバッグ用）
    ''' </summary>
    Private Async Function DumpDebugScreenshotAsync(ByVal outputDir As String, ByVal fileName As String, ByVal log As Action(Of String)) As Task
        Try
            ' The file name is joined onto outputDir; a failure here or in the screenshot is
            ' logged, not thrown.
            Dim path = System.IO.Path.Combine(outputDir, fileName)
            Await _page.ScreenshotAsync(New PageScreenshotOptions() With {
                .Path = path,
                .FullPage = True
            }).ConfigureAwait(False)
            log("  [DEBUG] " & fileName & " 保存")
        Catch ex As Exception
            log("  [DEBUG] " & fileName & " 保存失敗: " & ex.Message)
        End Try
    End Function

End Class

Public Class PurchaseCartItem
    Public Property BetType As String = ""
    Public Property Combo As String = ""
    Public Property AmountYen As Integer = 100
    Public Property RaceLabel As String = ""
    Public Property PlaceText As String = ""
    Public Property RaceNoText As String = ""
    Public Property Method As String = ""
    Public Property Columns As List(Of List(Of Integer)) = Nothing
    Public Property ExpandedTickets As List(Of PurchaseTicketOdds) = Nothing
    Public Property FixedTickets As List(Of String) = Nothing
    Public ReadOnly Property IsMethodBet As Boolean
        Get
            ' Any non-empty method other than 通常 and 個別 counts only when at least one column
            ' exists, so this never overlaps IsTicketList.
            Return Method <> "" AndAlso Method <> "通常" AndAlso Method <> "個別" AndAlso Columns IsNot Nothing AndAlso Columns.Count > 0
        End Get
    End Property
    Public ReadOnly Property IsTicketList As Boolean
        Get
            Return Method = "個別" AndAlso FixedTickets IsNot Nothing AndAlso FixedTickets.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Example: BetType A, Method 個別 with three FixedTickets and AmountYen 100 gives "A 個別 3点
    ''' 100円"; 個別 with no tickets falls through to the plain form.
    ''' </summary>
    Public Overrides Function ToString() As String
        If IsMethodBet Then
            Return $"{BetType} {Method} {Combo} {AmountYen}円"
        ElseIf IsTicketList Then
            Return $"{BetType} {Method} {FixedTickets.Count}点 {AmountYen}円"
        Else
            Return $"{BetType} {Combo} {AmountYen}円"
        End If
    End Function
End Class

Public Class PurchaseTicketOdds
    Public Property Combo As String = ""
    Public Property Odds As String = ""
End Class
