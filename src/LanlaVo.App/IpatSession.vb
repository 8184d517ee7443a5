' Holds one Playwright browser page for the JRA internet voting site and gives the purchase flow
' its shared helpers. Status messages and screen evidence go to an optional on-screen sink and an
' optional audit log. CreateBetSvc hands the current _page, DryRun, Log and CaptureEvidenceAsync
' to a BetAutomationService, so that service's messages and its named stages (such as "confirm"
' and "win5_sent") come back here to be recorded. Two flags, _loginBusy and _purchasing, are
' combined into IsBusy. Pure checks turn page text into a receipt number, a yen amount, or a
' refusal when WIN5 races do not match, before anything is bought.
Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase

''' <summary>
''' 即PAT（JRA のインターネット投票）のセッション。
''' Playwright で開いたブラウザを保持し、ログインと投票計画カートの購入を扱う。
''' </summary>
Partial Friend NotInheritable Class IpatSession

    Public Sub New()
        ' The default is the application's base directory, and callers may set another one after
        ' construction.
        DebugDirectory = System.AppContext.BaseDirectory
    End Sub

    ' LANLAVO_IPAT_BASE replaces https://www.ipat.jra.go.jp when set (another server for running and testing).
    Private Shared ReadOnly IpatBase As String = Core.Jra.JraUrls.BaseFrom(Environment.GetEnvironmentVariable("LANLAVO_IPAT_BASE"), "https://www.ipat.jra.go.jp")
    ''' <summary>
    ''' The login page is the resolved base plus a trailing slash, so the environment override
    ''' applies here too.
    ''' </summary>
    Private Shared ReadOnly LoginUrl As String = IpatBase & "/"
    Private Shared ReadOnly BetHomeUrl As String = IpatBase & "/2017/pw_890_i.cgi#!/"
    Private Const ProgressAutoCloseSeconds As Integer = 10

    Private _playwright As IPlaywright
    Private _browser As IBrowser
    Private _context As IBrowserContext
    ''' <summary>
    ''' Page health, the bet service and evidence capture all read this one page.
    ''' </summary>
    Private _page As IPage
    Private _headed As Boolean

    ''' <summary>ログイン処理中の再突入防止フラグ。</summary>
    Private _loginBusy As Boolean = False

    ''' <summary>購入進行中の再突入防止フラグ。IsBusy で外から観測される。</summary>
    Private _purchasing As Boolean = False

    Public Property LogSink As Action(Of String)
    Public Property DryRun As Boolean

    Public Property DebugDirectory As String

    ''' <summary>操作の記録先。Nothing なら書かない。</summary>
    Public Property Audit As PurchaseAuditLog

    Public Event PurchaseLimitRead As EventHandler(Of Integer)

    ''' <summary>アプリの状況を画面へ流し、Audit へも書き足す。</summary>
    Private Sub Log(msg As String)
        ' A failing UI callback is ignored, so the audit write below still happens for every
        ' message.
        Try
            LogSink?.Invoke(msg)
        Catch
        End Try
        Audit?.Write("ipat.log", msg, Nothing)
    End Sub

    ''' <summary>操作記録へ書く（保存先がなければ何もしない）。</summary>
    Private Sub AuditWrite(kind As String, text As String, Optional data As JsonObject = Nothing)
        Audit?.Write(kind, text, data)
    End Sub

    ''' <summary>画面を残す場面の名前を、記録用の説明に直す。</summary>
    Private Shared Function EvidenceLabel(stage As String) As String
        Select Case stage
            Case "confirm"
                Return "確定の OK を押す直前の確認の画面"
            Case "result"
                Return "投票結果の画面"
            Case "noresult"
                Return "確定の OK のあと、投票結果が出なかったときの画面"
            Case "win5_cart"
                Return "WIN5 の購入予定リスト（「購入する」の直前）"
            Case "win5_confirm"
                Return "WIN5 の確認のダイアログ（承諾を押す直前）"
            Case "win5_sent"
                Return "WIN5 の「購入する」を送ったあとの画面"
            Case "win5_error"
                Return "WIN5 を購入できなかったときの画面"
            Case Else
                Return stage
        End Select
    End Function

    Public ReadOnly Property IsBusy As Boolean
        Get
            ' The session counts as busy while either a login or a purchase is marked as running.
            Return _loginBusy OrElse _purchasing
        End Get
    End Property

    Public ReadOnly Property IsBrowserOpen As Boolean
        Get
            ' Openness is judged from the page alone, not from whether _browser or _context exist.
            Return IsPageHealthy()
        End Get
    End Property

    ''' <summary>
    ''' 投票後の画面の文から受付番号（「受付番号: 1234567」）を拾う。
    ''' 監査・履歴に残す。無ければ空。
    ''' </summary>
    Friend Shared Function FindReceiptNo(text As String) As String
        ' 「受付番号」の直後の数字（半角・全角）だけを拾う
        '（メニューの番号・会員番号などと混同しない）
        Dim m = Regex.Match(If(text, ""), "受付番号[\s:：]*([0-9０-９]{1,8})")
        ' Full-width digits are returned as they appear, so "受付番号：１２３" gives "１２３". A null text or
        ' no match gives "".
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Function IsPageHealthy() As Boolean
        Try
            ' Reading Url on a page whose browser has gone away can throw, and the catch turns
            ' that into False.
            Return _page IsNot Nothing AndAlso Not _page.IsClosed AndAlso _page.Url IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    Private Function CreateBetSvc() As BetAutomationService
        ' The service is bound to whatever page exists now, so a page opened later needs a new
        ' service. Sharing Log and CaptureEvidenceAsync sends the service's output to the same
        ' audit log.
        Return New BetAutomationService(_page) With {
            .DryRun = DryRun,
            .LogSink = AddressOf Log,
            .EvidenceSink = AddressOf CaptureEvidenceAsync
        }
    End Function

    Public Sub EndLoginSession()
        ' Only the login flag is cleared, and a purchase in progress still keeps IsBusy true.
        _loginBusy = False
    End Sub

    ''' <summary>
    ''' カートの一塊を組み合わせの一覧に展開する。
    ''' 失敗したら元の組み合わせ1つとして扱う。
    ''' </summary>
    Private Shared Function SafeExpand(item As PurchaseCartItem) As List(Of String)
        Try
            Return BetCart.ExpandCartItemCombos(item).ToList()
        Catch
            ' On failure the item is treated as its single Combo, and a null item yields a list
            ' holding one empty string.
            Return New List(Of String) From {If(item?.Combo, "")}
        End Try
    End Function

    ''' <summary>塊の見出し（券種と方式）。例: "ワイド フォーメーション"</summary>
    Private Shared Function ItemTitle(item As PurchaseCartItem) As String
        If item Is Nothing Then Return ""
        ' The method is appended only for method bets or ticket lists. BetType "ワイド" with Method
        ' "フォーメーション" gives "ワイド フォーメーション", and otherwise only the bet type is shown.
        Return item.BetType & If(item.IsMethodBet OrElse item.IsTicketList, " " & item.Method, "")
    End Function

    ''' <summary>塊に入る組み合わせの一覧（長い場合は先頭だけ＋総数）。</summary>
    Private Shared Function ItemTicketsPreview(item As PurchaseCartItem) As String
        Try
            Dim combos = BetCart.ExpandCartItemCombos(item)
            Dim preview = String.Join(" ", combos.Take(12))
            ' With 30 combos the preview shows the first 12 and then "… ( 全30点 )".
            If combos.Count > 12 Then preview &= $" … ( 全{combos.Count}点 )"
            Return preview
        Catch
            Return If(item?.Combo, "")
        End Try
    End Function

    ''' <summary>
    ''' 文から円の金額を取り出す。「○円」の数字を優先し、無ければ最初の数字を返す。
    ''' 読めなければ空（不明）を返す。
    ''' </summary>
    Private Function TryParseYenFromAnyText(text As String) As Integer?
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Dim s = text.Trim()
        ' A number followed by 円 wins first, so "限度額 10,000円 残り 3" gives 10000, not 3.
        Dim mYen = Regex.Match(s, "([0-9]{1,3}(?:,[0-9]{3})*|[0-9]+)\s*円")
        Dim n As Integer
        If mYen.Success AndAlso Integer.TryParse(mYen.Groups(1).Value.Replace(",", ""), n) Then Return n
        ' Without 円, the first number in the text is used, so "残り 12,345" gives 12345. A value too
        ' large for Integer fails TryParse and falls through to the next attempt or to Nothing.
        Dim m = Regex.Match(s, "([0-9]{1,3}(?:,[0-9]{3})+|[0-9]+)")
        If m.Success AndAlso Integer.TryParse(m.Groups(1).Value.Replace(",", ""), n) Then Return n
        Return Nothing
    End Function

    ''' <summary>
    ''' 即PAT の WIN5 対象5レースとアプリの注文の各レースを順に突き合わせる
    ''' （誤ったレースへの投票を防ぐため）。対象を5つ読めないとき、または1レースでも
    ''' ズレていれば買わない。問題なければ空、ズレていれば画面に出す理由を返す。
    ''' 純粋関数（テスト可能）。
    ''' </summary>
    Friend Shared Function CheckWin5Targets(order As Win5Order,
                                            ipatRaces As IReadOnlyList(Of Win5Automation.IpatWin5Race)) As String
        ' A null list or any count other than exactly five refuses the purchase and reports how
        ' many races were read.
        If ipatRaces Is Nothing OrElse ipatRaces.Count <> 5 Then Return $"即PAT の WIN5 の対象レースを読めませんでした ( {If(ipatRaces Is Nothing, 0, ipatRaces.Count)}/5 。発売時間外の可能性があります )。購入していません。"

        ' Races are compared by position, so order.Legs must hold at least five legs in the same
        ' order as the site lists them.
        For i = 0 To 4
            Dim expected = order.Legs(i).Race
            Dim got = ipatRaces(i)
            ' Both the venue name and the race number must match, and only the first mismatching
            ' leg is reported.
            If got.Venue <> expected.VenueName OrElse got.RaceNo <> expected.RaceNo Then
                Return $"{i + 1}レース目が違います ( アプリ: {expected.VenueName}{expected.RaceNo}R / 即PAT: {got.CourseR} )。別のレースを買わないよう、購入していません。"
            End If
        Next
        ' An empty string means all five legs matched.
        Return ""
    End Function

    ''' <summary>WIN5 の購入結果。画面へ反映する材料。</summary>
    Friend NotInheritable Class Win5PurchaseResult
        Public Property Aborted As Boolean
        Public Property FirstError As String = ""
        Public Property WasDryRun As Boolean
        ''' <summary>
        ''' Each entry pairs one WIN5 order with its ledger status and a detail message.
        ''' </summary>
        Public Property Parts As New List(Of (Order As Win5Order, Status As LedgerStatus, Detail As String))
    End Class

    ''' <summary>カート購入の結果。受付済みのもの・残ったもの・未確定のものをまとめる。</summary>
    Friend Class ManualCartPurchaseResult
        Public Property Succeeded As New List(Of PurchaseCartItem)
        Public Property Remaining As New Dictionary(Of PurchaseCartItem, List(Of PurchaseCartItem))
        Public Property Unconfirmed As New List(Of PurchaseCartItem)
        Public Property Errors As New Dictionary(Of PurchaseCartItem, String)
        Public Property OkCount As Integer
        Public Property NgCount As Integer
        Public Property FirstError As String = ""
        Public Property WasDryRun As Boolean
        Public Property Aborted As Boolean
        Public Property LimitYen As Integer?
    End Class

    ''' <summary>
    ''' 即PAT の画面の現在の状態を PNG と文（ダイアログの文・画面全体の文）でローカルに保存し、
    ''' 操作記録に書く。保存の一部に失敗しても止めず、失敗の理由を記録に添える。
    ''' </summary>
    Private Async Function CaptureEvidenceAsync(stage As String) As Task
        ' Audit and _page are copied to locals so that reassigning them during the awaits below
        ' does not mix two captures.
        Dim auditLog = Audit : Dim page = _page
        If auditLog Is Nothing OrElse page Is Nothing Then Return
        Dim label As String = EvidenceLabel(stage)
        Dim files As New JsonArray()
        Dim urlBefore As String = ""
        Dim snapDialog As String = ""
        Dim snapWhole As String = ""
        Dim snapError As String = ""
        Try
            urlBefore = page.Url
            ' For confirmation and error stages, the code waits up to 1.5 seconds for a dialog to
            ' become visible. A timeout is ignored and the capture goes ahead.
            If stage = "confirm" OrElse stage = "noresult" OrElse
               stage = "win5_confirm" OrElse stage = "win5_error" Then
                ' 確定などの場面では、ダイアログが出るのを少し待ってから残す
                Try
                    Await page.WaitForSelectorAsync(".modal-dialog, [role='dialog'], .error-window", New PageWaitForSelectorOptions() With {.Timeout = 1500, .State = WaitForSelectorState.Visible}).ConfigureAwait(True)
                Catch
                End Try
            End If
            ' The screenshot and the text file share one base name from the audit log, so they can
            ' be paired.
            Dim baseName As String = auditLog.NewEvidenceBase(stage)
            Dim pngName As String = baseName & ".png"
            ' Only the visible viewport is captured, not the full scrolled page.
            Await page.ScreenshotAsync(New PageScreenshotOptions() With {.Path = pngName, .FullPage = False}).ConfigureAwait(True)
            files.Add(auditLog.FileJson(pngName))
            ' Only dialogs that are displayed or fixed-position are read, and their non-empty
            ' texts are joined with " / ".
            snapDialog = If(Await page.EvaluateAsync(Of String)(
                "() => Array.from(document.querySelectorAll('.modal-dialog, [role=""dialog""], .error-window'))" &
                ".filter(e => e.offsetParent !== null || getComputedStyle(e).position === 'fixed')" &
                ".map(e => (e.innerText || '').trim()).filter(t => t).join(' / ')").ConfigureAwait(True), "")
            snapWhole = If(Await page.EvaluateAsync(Of String)("() => document.body ? document.body.innerText : ''").ConfigureAwait(True), "")
            Dim infoName As String = baseName & ".txt"
            Dim info As String =
                $"場面: {label}{Environment.NewLine}PC の時刻: {DateTimeOffset.Now:yyyy-MM-dd HH:mm:ss.fff zzz}{Environment.NewLine}URL: {urlBefore}{Environment.NewLine}" &
                $"{Environment.NewLine}【ダイアログの文】{Environment.NewLine}{snapDialog}{Environment.NewLine}" &
                $"{Environment.NewLine}【画面全体の文】{Environment.NewLine}{snapWhole}{Environment.NewLine}"
            ' The text file is written as UTF-8 with a byte-order mark.
            File.WriteAllText(infoName, info, New UTF8Encoding(True))
            files.Add(auditLog.FileJson(infoName))
        Catch ex As Exception
            ' Any failure skips the remaining steps. Files already added stay listed, and the
            ' record below is still written with the error message.
            snapError = ex.Message
        End Try
        ' 受付番号はダイアログの文から拾い、無ければ結果の画面では画面全体の文からも拾う
        Dim snapReceipt As String = FindReceiptNo(snapDialog)
        If snapReceipt = "" Then
            ' The whole-page text is searched only on the result and WIN5-sent screens, when the
            ' dialog text held no receipt number.
            If stage = "result" OrElse stage = "win5_sent" Then snapReceipt = FindReceiptNo(snapWhole)
        End If
        ' The dialog text is cut to 4000 characters in the JSON data, while the full text stays in
        ' the .txt file.
        auditLog.Write("ipat.screen",
                  $"即PAT の画面を残しました（{label}）" &
                  If(snapReceipt <> "", $"。受付番号 {snapReceipt}", "") &
                  If(snapError <> "", $"。一部を残せませんでした: {snapError}", ""),
                  New JsonObject From {
                      {"stage", stage}, {"label", label}, {"url", urlBefore},
                      {"receiptNo", snapReceipt},
                      {"dialogText", PurchaseAuditLog.Trunc(snapDialog, 4000)},
                      {"files", files},
                      {"problem", snapError}})
    End Function
End Class
