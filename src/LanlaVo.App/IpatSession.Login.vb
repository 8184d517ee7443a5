' Logs in to the voting site through a Playwright-driven Chromium page without placing any
' purchase, returning True only when both login stages end without the site's restart-from-INET-ID
' error text. A shared _loginBusy flag keeps calls from overlapping. Each call closes any earlier
' browser and then reassigns _playwright, _browser, _context and _page in order. The INET-ID is
' entered first, then the subscriber number, PIN and P-ARS number on the next page.
Imports Microsoft.Playwright
Imports LanlaVo.Core.Voting

Partial Friend NotInheritable Class IpatSession

    ' ===== ログインのみ（購入はしない） =====
    Public Async Function LoginOnlyAsync(
    creds As IpatCredentials,
    Optional headless As Boolean = True,
    Optional keepBusy As Boolean = False
) As Task(Of Boolean)

        ' A second call while one is running gets False at once and leaves the flag and browser
        ' untouched.
        If _loginBusy Then
            Log("ログイン処理が実行中のため、今回のログインを見送りました。")
            Return False
        End If

        _loginBusy = True
        ' This is set only on success. Finally clears _loginBusy unless both this and keepBusy are
        ' True, so with keepBusy the flag stays held after a successful login and must be released
        ' elsewhere.
        Dim keepBusyForCaller As Boolean = False

        Try
            ' A null creds object or null field becomes an empty string. Any field that is empty
            ' after trimming aborts before the browser is touched.
            Dim inetId As String = If(creds?.InetId, "").Trim()
            Dim subscriber As String = If(creds?.SubscriberNo, "").Trim()
            Dim pin As String = If(creds?.Pin, "").Trim()
            Dim parsNo As String = If(creds?.ParsNo, "").Trim()

            If inetId = "" OrElse subscriber = "" OrElse pin = "" OrElse parsNo = "" Then
                Log("ログイン情報が未入力です。")
                Return False
            End If

            ' The earlier session is closed before the shared fields are overwritten by the new
            ' launch.
            Await CloseBrowserAsync().ConfigureAwait(True)

            '1) Playwright起動
            Await PlaywrightBootstrap.EnsureReadyAsync(Sub(m) Log(m)).ConfigureAwait(True)

            _playwright = Await Playwright.CreateAsync().ConfigureAwait(True)
            ' An empty BrowserPath maps to Nothing, so Chromium starts from Playwright's own
            ' default location.
            Dim launchOptions As New BrowserTypeLaunchOptions With {
                .Headless = headless,
                .ExecutablePath = If(String.IsNullOrEmpty(PlaywrightBootstrap.BrowserPath), Nothing, PlaywrightBootstrap.BrowserPath)
            }
            _browser = Await _playwright.Chromium.LaunchAsync(launchOptions).ConfigureAwait(True)
            _headed = Not headless ' headless=false ならログイン画面表示

            ' 2) コンテキスト＆ページ
            _context = Await _browser.NewContextAsync(New BrowserNewContextOptions With {
                .ViewportSize = New ViewportSize With {.Width = 1280, .Height = 900}
            }).ConfigureAwait(True)
            _page = Await _context.NewPageAsync().ConfigureAwait(True)

            AddHandler _page.PageError, Sub(sender, msg) Log("[PageError] " & msg)
            AddHandler _page.Console, Sub(sender, m) Log($"[Console:{m.Type}] {m.Text}")

            ' 3) ログインページ
            Log("ログインページへ移動中...")
            Await _page.GotoAsync(LoginUrl, New PageGotoOptions With {
            .WaitUntil = WaitUntilState.DOMContentLoaded
        }).ConfigureAwait(True)

            ' 4) 入力・ログイン
            Log("INET-ID入力...")
            Await FillFirstVisibleAsync(_page, {"input[name='inetid']"}, inetId).ConfigureAwait(True)

            Log("1段目ログイン押下...")
            Await ClickLoginWithFallbackAsync(_page).ConfigureAwait(True)

            Log("会員番号入力画面待機...")
            ' Any one of the three second-stage inputs appearing counts as reaching that page,
            ' with 15000 as the wait limit.
            Await WaitForAnyVisibleAsync(_page, {"input[name='i']", "input[name='p']", "input[name='r']"}, 15000).ConfigureAwait(True)
            Dim afterClickBody = Await SafeGetBodyTextAsync(_page).ConfigureAwait(True)
            ' The site can still show this error text after a rejected first stage, so a visible
            ' field alone does not prove success.
            If afterClickBody.Contains("初期画面からINET-IDを入力してやり直してください") Then
                Log("1段目ログイン後にエラー画面へ戻りました。")
                Return False
            End If

            Log("加入者番号入力...")
            Await FillFirstVisibleAsync(_page, {"input[name='i']"}, subscriber).ConfigureAwait(True)

            Log("暗証番号入力...")
            Await FillFirstVisibleAsync(_page, {"input[name='p']"}, pin).ConfigureAwait(True)

            Log("P-ARS番号入力...")
            Await FillFirstVisibleAsync(_page, {"input[name='r']"}, parsNo).ConfigureAwait(True)

            Log("ネット投票メニュー押下...")
            Await ClickModernMenuAsync(_page).ConfigureAwait(True)
            Await DismissNoticeIfPresentAsync(_page).ConfigureAwait(True)

            ' Any of these menu markers is accepted, since the landing page wording can vary.
            Await WaitForAnyVisibleAsync(_page, {
            "text=投票メニュー",
            "text=通常投票",
            "text=購入限度額",
            "text=馬券購入",
            "a:has-text('投票')"}, 15000).ConfigureAwait(True)

            ' 5) ログイン判定
            Dim currentBody = Await SafeGetBodyTextAsync(_page).ConfigureAwait(True)
            If currentBody.Contains("初期画面からINET-IDを入力してやり直してください") Then
                Log("2段目ログイン後にエラー画面へ戻りました。")
                Return False
            End If

            Log("ログイン完了：ネット投票メニューへ遷移")
            keepBusyForCaller = True
            Return True

        Catch ex As Exception
            Log("ログイン エラー: " & ex.Message)
            ' Timeouts and navigation failures end up here as False, and Finally still releases
            ' the busy flag.
            Return False
        Finally
            If Not keepBusyForCaller OrElse Not keepBusy Then
                _loginBusy = False
            End If
        End Try
    End Function

End Class
