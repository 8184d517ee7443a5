' Drives the WIN5 betting views of a single-page app inside an already open Playwright page,
' moving between views by rewriting the URL hash and waiting for an element from the selector
' constants to become visible. Before any move it checks that the page URL still contains the SPA
' marker, and both a failed move and a failed evidence capture report through the shared log
' callback. Values read from JSON go through tolerant helpers that turn absent or mistyped fields
' into an empty string or zero. The race class derives venue and race number from its course text,
' and a separate class carries a submission's flags, message and shown total.
Option Strict On

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright

''' <summary>
''' WIN5 の IPAT 自動投票。
''' WIN5 専用 SPA を pw_890_i.cgi のセッション上でハッシュルートにより開き、
''' 買い目を入力してベットリストに入れ、購入までを行う。
''' </summary>
Partial Friend NotInheritable Class Win5Automation

    ' ===== WIN5 SPA の DOM セレクタ =====
    '   - すべて・各レースのブロック : main.ipat-win5-all .win5-race-list > .race
    '   - 金額入力                   : #win5-all-amount
    '   - ベットリストに入れる       : button[ng-click='vm.setBetList()']
    '   - ベットリスト表示           : main.ipat-win5-all button[ng-click='vm.onShowBetList()']
    '   - 合計金額入力               : input[ng-model='vm.cAmountTotal']
    '   - 購入する                   : button[ng-click='vm.clickPurchase()']
    '   - ホームのメニュー           : main.ipat-win5-home .menu-content > .menu
    Private Const SEL_ALL_BLOCK As String = "main.ipat-win5-all .win5-race-list > .race"
    Private Const SEL_ALL_AMOUNT As String = "#win5-all-amount"
    Private Const SEL_ALL_SET As String = "button[ng-click='vm.setBetList()']"
    ''' <summary>
    ''' Scoped to the all-races view, so a bet-list button elsewhere in the app does not match.
    ''' </summary>
    Private Const SEL_ALL_DONE As String = "main.ipat-win5-all button[ng-click='vm.onShowBetList()']"
    Private Const SEL_TOTAL_INPUT As String = "input[ng-model='vm.cAmountTotal']"
    Private Const SEL_BUY As String = "button[ng-click='vm.clickPurchase()']"
    Private Const SEL_MENU As String = "main.ipat-win5-home .menu-content > .menu"

    ' WIN5 投票の SPA は pw_890_i.cgi のページ上で開かれる。
    ' URL にこの文字列がなければ投票画面から外れている。
    Private Const IPAT_SPA_MARKER As String = "pw_890_i.cgi"


    ' ===== client state =====
    Private ReadOnly _page As IPage
    Private ReadOnly _log As Action(Of String)
    Private ReadOnly _debugDirectory As String

    ''' <summary>ドライラン。</summary>
    Public Property DryRun As Boolean

    ''' <summary>
    ''' 購入の証拠となる画面を残すための呼び出し口。引数は段階を示す文字列。
    ''' Nothing なら何もしない。
    ''' </summary>
    Public Property EvidenceSink As Func(Of String, Task)

    Public Sub New(page As IPage, log As Action(Of String), debugDirectory As String)
        _page = page
        _log = log
        ' Only Nothing falls back to the application directory; an empty string is kept as given.
        _debugDirectory = If(debugDirectory, AppContext.BaseDirectory)
    End Sub

    Private Sub Log(msg As String)
        Try
            ' Exceptions from the callback are swallowed so a broken UI log can never abort an
            ' automation step.
            _log?.Invoke(msg)
        Catch
            ' ignore UI logging issues
        End Try
    End Sub

    Private Function SafeUrl() As String
        Try
            ' Reading the URL can throw once the page is closed; callers then get an empty string,
            ' which fails the SPA-marker check in NavHashAsync.
            Return If(_page.Url, "")
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function GetStr(el As JsonElement, name As String) As String
        Dim p As JsonElement
        ' A missing property or a non-string value, such as a number or null, yields an empty
        ' string rather than an exception.
        If el.TryGetProperty(name, p) AndAlso p.ValueKind = JsonValueKind.String Then Return p.GetString()
        Return ""
    End Function

    Private Shared Function GetInt(el As JsonElement, name As String) As Integer
        Dim p As JsonElement
        If el.TryGetProperty(name, p) Then
            If p.ValueKind = JsonValueKind.Number Then Return p.GetInt32()
            ' Text values are accepted too: "18頭" gives 18, while a boolean or object gives 0.
            If p.ValueKind = JsonValueKind.String Then Return ParseLeadingInt(p.GetString())
        End If
        Return 0
    End Function

    Private Shared Function ParseLeadingInt(s As String) As Integer
        If String.IsNullOrEmpty(s) Then Return 0
        ' Takes the first run of digits anywhere in the text, so "R3-45" gives 3, not 345.
        Dim m = Regex.Match(s, "\d+")
        Return If(m.Success, Integer.Parse(m.Value), 0)
    End Function

    ''' <summary>
    ''' WIN5 の対象レース 1 つ分の情報。
    ''' </summary>
    Friend NotInheritable Class IpatWin5Race
        Public Property Leg As Integer
        Public Property CourseR As String = ""
        Public Property Name As String = ""
        ''' <summary>出走頭数。</summary>
        Public Property HorseCount As Integer

        ''' <summary>JRA 場所名。CourseR 中の「札幌」〜「小倉」の文字列 (なければ空)。</summary>
        Public ReadOnly Property Venue As String
            Get
                ' Returns the first venue name found in CourseR; NamePattern is inserted into the
                ' regex as written.
                Dim m = Regex.Match(If(CourseR, ""), "(" & Core.Models.VenueCatalog.NamePattern & ")")
                Return If(m.Success, m.Value, "")
            End Get
        End Property

        ''' <summary>レース番号。CourseR 中の「n R」の n (なければ 0)。</summary>
        Public ReadOnly Property RaceNo As Integer
            Get
                ' Digits must be directly followed by R, with optional spaces: "東京11R" and "中山 3
                ' R" give 11 and 3.
                Dim m = Regex.Match(If(CourseR, ""), "(\d{1,2})\s*R")
                Return If(m.Success, Integer.Parse(m.Groups(1).Value), 0)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' WIN5 の投票の結果。
    ''' </summary>
    Friend NotInheritable Class Win5SubmitResult
        ''' <summary>ドライランだった。</summary>
        Public Property DryRun As Boolean
        ''' <summary>送信した。</summary>
        Public Property Sent As Boolean
        ''' <summary>送信できなかった。</summary>
        Public Property Failed As Boolean
        ''' <summary>結果のメッセージ。</summary>
        Public Property Message As String = ""
        ''' <summary>画面に表示された合計金額 (円)。</summary>
        Public Property ShownTotalYen As Long
    End Class

    ''' <summary>
    ''' EvidenceSink を呼び出して証拠となる画面を残させる。
    ''' 残せなかったときも処理は止めず、注意をログに出す。
    ''' </summary>
    ''' <param name="stage">段階を示す文字列。</param>
    Private Async Function RaiseEvidenceAsync(stage As String) As Task
        ' Copies the property to a local so the null check and the call see the same delegate.
        Dim shot = EvidenceSink
        If shot Is Nothing Then Return

        ' Visual Basic forbids Await inside Catch, so the message is kept and logged after the Try
        ' block; a failed capture never stops the purchase.
        Dim captureError As String = Nothing
        Try
            Await shot(stage).ConfigureAwait(True)
        Catch ex As Exception
            captureError = ex.Message
        End Try

        If captureError IsNot Nothing Then
            Log("[注意] 購入の証拠の画面を残せませんでした: " & captureError)
        End If
    End Function

    ''' <summary>
    ''' WIN5 SPA のハッシュルート ("#!/win5/home" など) へ移り、待つ要素が
    ''' 表示されるのを待つ。
    ''' いまのハッシュが移る先と同じなのに要素が出ていないときは、いったん "#!/" へ移してから
    ''' 移り直す (同じハッシュでは再描画されないため)。
    ''' </summary>
    Private Async Function NavHashAsync(hash As String, waitSelector As String) As Task
        ' いまの URL が投票の SPA (pw_890_i.cgi) から外れていれば (ログインが切れたなど)
        ' すぐに失敗させる。
        Dim here = SafeUrl()
        ' Case-insensitive substring test; an unreadable URL is empty and so also fails here,
        ' shown as the "cannot get" placeholder.
        If here.IndexOf(IPAT_SPA_MARKER, StringComparison.OrdinalIgnoreCase) < 0 Then
            Await CaptureFailureAsync("nav_not_on_spa").ConfigureAwait(True)
            Throw New Exception(
            "即PAT の投票の画面から外れています ( ログインが切れた可能性があります )。" & Environment.NewLine &
            "いまの URL: " & If(here = "", "(取得できません)", here)
        )
        End If

        ' If the target element is already visible, the hash is left untouched and only a brief
        ' settle wait follows.
        If Await IsVisibleAsync(waitSelector).ConfigureAwait(True) Then
            Await _page.WaitForTimeoutAsync(150).ConfigureAwait(True)
            Return
        End If

        ' ハッシュ部分が今と一致しているのに必要な要素が出ていない場合、"#!/" へ移してから移り直す。
        Dim curHash As String = ""
        Dim hi = here.IndexOf("#"c)
        ' For a URL ending in "pw_890_i.cgi#!/win5/home" this gives "#!/win5/home"; a URL without
        ' "#" leaves it empty, so no bounce happens.
        If hi >= 0 Then curHash = here.Substring(hi)
        If String.Equals(curHash, hash, StringComparison.Ordinal) Then
            ' Setting the same hash fires no change, so the page is first sent to the root route
            ' and given 300 ms before the real route is set.
            Await _page.EvaluateAsync("() => { window.location.hash = '#!/'; }").ConfigureAwait(True)
            Await _page.WaitForTimeoutAsync(300).ConfigureAwait(True)
        End If

        ' The hash is passed as an argument instead of being spliced into the script, so quotes in
        ' it cannot break the JavaScript.
        Await _page.EvaluateAsync("h => { window.location.hash = h; }", hash).ConfigureAwait(True)

        ' Held rather than handled in the Catch because the diagnostics below need Await.
        Dim navErr As Exception = Nothing
        Try
            ' Angular のコンポーネントが描画されて表示されるまで待つ。
            Await _page.WaitForSelectorAsync(
                waitSelector, New PageWaitForSelectorOptions With {
                    .Timeout = 15000,
                    .State = WaitForSelectorState.Visible
                }
            ).ConfigureAwait(True)
        Catch ex As Exception
            navErr = ex
        End Try

        If navErr IsNot Nothing Then
            Dim dump = Await CaptureFailureAsync("nav_timeout").ConfigureAwait(True)
            ' Read after the failure capture, so the captured state comes before any further page
            ' calls.
            Dim jraError = Await ReadErrorWindowAsync().ConfigureAwait(True)
            Dim msg =
                "移る先: " & hash & Environment.NewLine &
                "待っていた要素: " & waitSelector & Environment.NewLine &
                "いまの URL: " & SafeUrl()
            ' The JRA error text and the dump reference are added only when non-empty, and the
            ' original timeout is kept as the inner exception.
            If jraError <> "" Then msg = msg & Environment.NewLine & "JRA のエラー表示: " & jraError
            If dump <> "" Then msg = msg & Environment.NewLine & "調査用データ: " & dump
            Throw New Exception(msg, navErr)
        End If

        ' 表示直後のアニメーションなどが落ち着くまで少し待つ。
        Await _page.WaitForTimeoutAsync(400).ConfigureAwait(True)
    End Function
End Class
