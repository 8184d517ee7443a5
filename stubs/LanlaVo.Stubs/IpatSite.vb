' Stand-in for the IPAT betting site (即PAT), used for running and testing the program. It is not the
' real service: a small site on 127.0.0.1 that answers the pages, selectors and texts the program's
' Playwright code uses (see /work/shared/hosts.md section 2), keeps one account's purchase limit and
' writes every accepted purchase to dataDir/ipat-purchases.jsonl. It sells today's (JST) races of the
' JRA stand-in (JraSite.RacesOf / Win5Legs): a race only while JraSite says it is on sale, WIN5 until
' the first leg's deadline.
'
' Routes
'   GET  /                      login page 1 (INET-ID)
'   POST /login/inetid          login page 2 (加入者番号 i, 暗証番号 p, P-ARS番号 r)
'   POST /login/member          sets the session cookie, then /announce (when a notice is set) or the app
'   GET  /announce              optional notice page (重要なお知らせ, OK)
'   GET  /2017/pw_890_i.cgi     the betting app, one page with hash routes (ipat/app.html + ipat/app.js)
'   GET  /2017/app.js, /2017/img/<name>.svg
'   GET  /stub/ipat/state       account, limit, the day's venues/races/horses and WIN5 legs (JSON)
'   POST /stub/ipat/purchase    a cart or WIN5 list from the page; checked, charged, logged (JSON)
' Files in dataDir
'   ipat-limit.txt              remaining purchase limit in yen (read on every use; LANLAVO_IPAT_LIMIT at
'                               start overwrites it; 100000 when neither exists)
'   ipat-notice.txt             when present (or LANLAVO_IPAT_NOTICE is set), its text is shown as a notice after login
'   ipat-purchases.jsonl        one JSON line per accepted cart row / WIN5 entry
'   ipat-logins.jsonl           one JSON line per login
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Public Class IpatSite
    Implements IStubSite

    Private Const CookieName As String = "ipat_stub_session"
    Private Const DefaultLimitYen As Integer = 100000
    Private Const MaxYenPerPurchase As Long = 1000000

    Private Shared ReadOnly Types As String() = {"単勝", "複勝", "枠連", "馬連", "ワイド", "馬単", "３連複", "３連単"}
    Private Shared ReadOnly JsonOut As New JsonSerializerOptions With {
        .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping, .TypeInfoResolver = New Serialization.Metadata.DefaultJsonTypeInfoResolver()}

    Private ReadOnly _dataDir As String
    Private ReadOnly _assetDir As String
    Private ReadOnly _sessions As New Dictionary(Of String, String)()
    Private _lastReceipt As Integer

    Public Sub New(dataDir As String)
        _dataDir = dataDir
        _assetDir = Path.Combine(Path.GetDirectoryName(GetType(IpatSite).Assembly.Location), "ipat")
        Dim envLimit = Environment.GetEnvironmentVariable("LANLAVO_IPAT_LIMIT")
        If Not String.IsNullOrWhiteSpace(envLimit) Then WriteLimit(Integer.Parse(envLimit.Trim().Replace(",", "")))
        ' Receipt numbers go on from the last one in the log, so a restart does not repeat them.
        _lastReceipt = 0
        If File.Exists(LogPath) Then
            For Each m As Match In Regex.Matches(File.ReadAllText(LogPath), """receiptNo"":""(\d+)""")
                _lastReceipt = Math.Max(_lastReceipt, Integer.Parse(m.Groups(1).Value))
            Next
        End If
    End Sub

    Private ReadOnly Property LogPath As String
        Get
            Return Path.Combine(_dataDir, "ipat-purchases.jsonl")
        End Get
    End Property

    Public Sub Handle(ctx As HttpListenerContext) Implements IStubSite.Handle
        ' "//2017/..." (a base URL given with a trailing slash) is read as "/2017/...".
        Dim p = Regex.Replace(ctx.Request.Url.AbsolutePath, "/{2,}", "/")
        Dim post = ctx.Request.HttpMethod = "POST"
        Dim user = CurrentUser(ctx)
        If p = "/" OrElse p = "/index.html" Then
            SendHtml(ctx, LoginPage1())
        ElseIf p = "/login/inetid" AndAlso post Then
            Dim f = ReadForm(ctx)
            Dim inetId = FormValue(f, "inetid")
            SendHtml(ctx, If(inetId = "", ErrorPage(), LoginPage2(inetId)))
        ElseIf p = "/login/member" AndAlso post Then
            LoginMember(ctx, ReadForm(ctx))
        ElseIf p = "/announce" Then
            SendHtml(ctx, NoticePage())
        ElseIf p = "/2017/pw_890_i.cgi" Then
            If user Is Nothing Then Redirect(ctx, "/") Else SendAsset(ctx, "app.html", "text/html; charset=utf-8")
        ElseIf p = "/2017/app.js" Then
            SendAsset(ctx, "app.js", "application/javascript; charset=utf-8")
        ElseIf p.StartsWith("/2017/img/") AndAlso p.EndsWith(".svg") Then
            Dim name = Path.GetFileNameWithoutExtension(p)
            Dim svg = $"<svg xmlns='http://www.w3.org/2000/svg' width='120' height='60'><rect width='120' height='60' rx='8' fill='#2b6f3e'/><text x='60' y='36' font-size='12' fill='#fff' text-anchor='middle'>{WebUtility.HtmlEncode(name)}</text></svg>"
            Send(ctx, 200, "image/svg+xml", Encoding.UTF8.GetBytes(svg))
        ElseIf p.StartsWith("/stub/ipat/") AndAlso user Is Nothing Then
            SendJson(ctx, 401, New JsonObject From {{"ok", False}, {"message", "ログインしていません。"}})
        ElseIf p = "/stub/ipat/state" Then
            SendJson(ctx, 200, StateJson(user))
        ElseIf p = "/stub/ipat/purchase" AndAlso post Then
            SendJson(ctx, 200, Purchase(user, JsonNode.Parse(ReadBody(ctx))))
        ElseIf p = "/favicon.ico" Then
            Send(ctx, 204, "image/x-icon", New Byte() {})
        Else
            Send(ctx, 404, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes("not found"))
        End If
    End Sub

#Region "login"

    Private Function CurrentUser(ctx As HttpListenerContext) As String
        Dim c = ctx.Request.Cookies(CookieName)
        If c Is Nothing Then Return Nothing
        Dim user As String = Nothing
        Return If(_sessions.TryGetValue(c.Value, user), user, Nothing)
    End Function

    Private Sub LoginMember(ctx As HttpListenerContext, f As Dictionary(Of String, String))
        Dim inetId = FormValue(f, "inetid"), subscriber = FormValue(f, "i")
        If inetId = "" OrElse subscriber = "" OrElse FormValue(f, "p") = "" OrElse FormValue(f, "r") = "" Then
            SendHtml(ctx, ErrorPage())
            Return
        End If
        ' Any non-empty credentials are accepted; only who logged in is kept (never the PIN or P-ARS number).
        Dim token = Guid.NewGuid().ToString("N")
        _sessions(token) = inetId & "/" & subscriber
        AppendLine(Path.Combine(_dataDir, "ipat-logins.jsonl"),
                   New JsonObject From {{"time", DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")}, {"inetId", inetId}, {"subscriber", subscriber}})
        Console.WriteLine($"ipat: login {inetId}/{subscriber}")
        ctx.Response.AppendHeader("Set-Cookie", $"{CookieName}={token}; Path=/; HttpOnly")
        Redirect(ctx, If(NoticeText() <> "", "/announce", "/2017/pw_890_i.cgi#!/"))
    End Sub

    Private Function NoticeText() As String
        Dim env = Environment.GetEnvironmentVariable("LANLAVO_IPAT_NOTICE")
        If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim()
        Dim f = Path.Combine(_dataDir, "ipat-notice.txt")
        Return If(File.Exists(f), File.ReadAllText(f).Trim(), "")
    End Function

    Private Shared Function Page(title As String, body As String) As String
        Return "<!DOCTYPE html><html lang='ja'><head><meta charset='utf-8'><title>" & title & "</title>" &
               "<style>body{font-family:sans-serif;margin:40px}input{margin:4px 0 12px;padding:4px;width:220px}" &
               "a.btn,button{display:inline-block;padding:8px 24px;background:#2b6f3e;color:#fff;text-decoration:none;border:0}</style>" &
               "</head><body><p><small>即PAT スタンドイン（試験用。本物のサービスではありません）</small></p>" & body & "</body></html>"
    End Function

    Private Shared Function LoginPage1() As String
        Return Page("ログイン", "<h1>ログイン</h1>" &
            "<form name='loginForm' method='post' action='/login/inetid'>" &
            "<label>INET-ID<br><input type='text' name='inetid' autocomplete='off'></label></form>" &
            "<a class='btn' href='#' title='ログイン' onclick='send(); return false;'>ログイン</a>" &
            "<script>function send(){ document.forms.loginForm.submit(); }</script>")
    End Function

    Private Shared Function LoginPage2(inetId As String) As String
        Return Page("ログイン", "<h1>ログイン</h1>" &
            "<form name='memberForm' method='post' action='/login/member'>" &
            "<input type='hidden' name='inetid' value='" & WebUtility.HtmlEncode(inetId) & "'>" &
            "<label>加入者番号<br><input type='text' name='i' autocomplete='off'></label><br>" &
            "<label>暗証番号<br><input type='password' name='p'></label><br>" &
            "<label>P-ARS番号<br><input type='password' name='r'></label></form>" &
            "<a class='btn' href='#' title='ネット投票メニューへ' onclick='ToModernMenu(); return false;'>ネット投票メニューへ</a>" &
            "<script>function ToModernMenu(){ document.forms.memberForm.submit(); }</script>")
    End Function

    Private Shared Function ErrorPage() As String
        Return Page("エラー", "<h1>エラー</h1><p>入力内容に誤りがあります。初期画面からINET-IDを入力してやり直してください。</p>" &
                              "<p><a href='/'>初期画面へ</a></p>")
    End Function

    Private Function NoticePage() As String
        Return Page("お知らせ", "<h1>重要なお知らせ</h1><p>" & WebUtility.HtmlEncode(NoticeText()) & "</p>" &
            "<button type='button' onclick=""location.href='/2017/pw_890_i.cgi#!/'"">OK</button>")
    End Function

#End Region

#Region "limit, state"

    Private Function ReadLimit() As Integer
        Dim f = Path.Combine(_dataDir, "ipat-limit.txt")
        Dim v As Integer
        If File.Exists(f) AndAlso Integer.TryParse(File.ReadAllText(f).Trim().Replace(",", ""), v) Then Return v
        WriteLimit(DefaultLimitYen)
        Return DefaultLimitYen
    End Function

    Private Sub WriteLimit(yen As Integer)
        Directory.CreateDirectory(_dataDir)
        File.WriteAllText(Path.Combine(_dataDir, "ipat-limit.txt"), yen.ToString())
    End Sub

    Private Function StateJson(user As String) As JsonObject
        Dim day = SaleDay(), now = JraSite.JstNow()
        Dim venues As New JsonArray()
        For Each v In JraSite.RacesOf(day).GroupBy(Function(r) r.VenueName)
            Dim races As New JsonArray()
            For Each r In v
                Dim horses As New JsonArray()
                For Each h In r.Horses
                    horses.Add(New JsonObject From {{"no", h.Number}, {"waku", h.Bracket}, {"name", h.Name}, {"scratched", h.Scratched}})
                Next
                races.Add(New JsonObject From {{"no", r.RaceNo}, {"time", r.StartTime.ToString("HH:mm")}, {"name", r.Name},
                                               {"sale", SaleWord(r.State(now))}, {"horses", horses}})
            Next
            venues.Add(New JsonObject From {{"name", v.Key}, {"races", races}})
        Next
        ' WIN5 legs are listed only while WIN5 is on sale (until the first leg's deadline).
        Dim legs As New JsonArray()
        If Win5OnSale(day) Then
            For Each r In JraSite.Win5Legs(day)
                legs.Add(New JsonObject From {{"leg", r.Win5Leg}, {"venue", r.VenueName}, {"raceNo", r.RaceNo},
                                              {"time", r.StartTime.ToString("HH:mm")}, {"name", r.Name}})
            Next
        End If
        Return New JsonObject From {
            {"user", user}, {"limit", ReadLimit()}, {"date", day.ToString("yyyy-MM-dd")}, {"venues", venues}, {"win5", legs}}
    End Function

#End Region

#Region "purchase"

    ''' <summary>Checks a posted cart (kind "normal") or WIN5 list (kind "win5"), charges the limit and logs it.</summary>
    Private Function Purchase(user As String, body As JsonNode) As JsonObject
        Dim day = SaleDay()
        Dim rows As New List(Of JsonObject)
        Dim total As Long = 0
        Dim problem As String
        If CStr(body("kind")) = "win5" Then
            problem = CheckWin5(day, body("entries").AsArray(), rows, total)
        Else
            problem = CheckCart(day, body("items").AsArray(), rows, total)
        End If
        If problem = "" AndAlso rows.Count = 0 Then problem = "エラー: 購入予定リストが空です。"
        If problem = "" AndAlso total <> CLng(body("total")) Then problem = $"エラー: 合計金額が一致しません（画面 {CLng(body("total")):#,0}円 / 計算 {total:#,0}円）。"
        If problem = "" AndAlso total > MaxYenPerPurchase Then problem = $"エラー: 1回の投票で購入できる金額（{MaxYenPerPurchase:#,0}円）を超えています。"
        Dim limit = ReadLimit()
        If problem = "" AndAlso total > limit Then
            problem = $"購入限度額を超えているため購入できません。購入可能金額は {limit:#,0}円 です（今回の合計 {total:#,0}円）。"
        End If
        If problem <> "" Then
            Console.WriteLine($"ipat: refused ({user}): {problem}")
            Return New JsonObject From {{"ok", False}, {"message", problem}}
        End If

        Dim receipt = If(_lastReceipt >= 9999, 1, _lastReceipt + 1).ToString("0000")
        Dim now = DateTimeOffset.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
        Dim text As New StringBuilder()
        For i = 0 To rows.Count - 1
            Dim row = rows(i)
            Dim line As New JsonObject From {{"time", now}, {"user", user}, {"raceDate", day.ToString("yyyy-MM-dd")}}
            For Each kv In row.ToList()
                row.Remove(kv.Key)
                line.Add(kv.Key, kv.Value)
            Next
            line.Add("receiptNo", receipt)
            line.Add("row", i + 1)
            line.Add("rows", rows.Count)
            text.Append(line.ToJsonString(JsonOut)).Append(vbLf)
        Next
        ' The log is written before the limit is charged, so nothing is charged without its record.
        File.AppendAllText(LogPath, text.ToString(), New UTF8Encoding(False))
        WriteLimit(CInt(limit - total))
        _lastReceipt = Integer.Parse(receipt)
        Console.WriteLine($"ipat: accepted {receipt} ({user}) {total:#,0}円, limit now {limit - total:#,0}円")
        Return New JsonObject From {{"ok", True}, {"receiptNo", receipt}, {"total", total}, {"limit", limit - total}}
    End Function

    Private Function CheckCart(day As Date, items As JsonArray, rows As List(Of JsonObject), ByRef total As Long) As String
        For Each it In items
            Dim venueName = CStr(it("venue")), raceNo = CInt(it("raceNo"))
            Dim type = CStr(it("type")), method = CStr(it("method"))
            Dim unit = CInt(it("unit"))
            Dim race = JraSite.RacesOf(day).FirstOrDefault(Function(r) r.VenueName = venueName AndAlso r.RaceNo = raceNo)
            If race Is Nothing Then Return $"エラー: {venueName}{raceNo}R は本日ありません。"
            Dim state = race.State(JraSite.JstNow())
            If state <> JraSaleState.OnSale Then
                Return $"エラー: {venueName}{raceNo}R は{SaleWord(state)}です（発売 {race.SaleOpens:HH:mm}～締切 {race.Deadline:HH:mm}）。"
            End If
            If Not Types.Contains(type) Then Return $"エラー: 式別「{type}」はありません。"
            If unit < 1 Then Return "エラー: 金額が正しくありません。"
            Dim seen As New HashSet(Of String)
            Dim combos As New JsonArray()
            For Each c In it("combos").AsArray()
                Dim combo = CStr(c)
                Dim bad = CheckCombo(race, type, combo)
                If bad <> "" Then Return $"エラー: {venueName}{raceNo}R {type} {combo}: {bad}"
                If Not seen.Add(combo) Then Return $"エラー: {type} {combo} が重複しています。"
                combos.Add(combo)
            Next
            Dim yen = CLng(seen.Count) * unit * 100
            total += yen
            rows.Add(New JsonObject From {{"venue", venueName}, {"raceNo", raceNo}, {"betType", type}, {"method", If(method, "通常")},
                                          {"combinations", combos}, {"points", seen.Count}, {"unitYen", unit * 100}, {"yen", yen}})
        Next
        Return ""
    End Function

    ''' <summary>"" when the combination can be bought in this race, else the reason.</summary>
    Private Shared Function CheckCombo(race As JraRace, type As String, combo As String) As String
        Dim need = If(type = "単勝" OrElse type = "複勝", 1, If(type.StartsWith("３"), 3, 2))
        Dim parts = combo.Split("-"c)
        Dim nums As New List(Of Integer)
        For Each s In parts
            Dim n As Integer
            If Not Integer.TryParse(s, n) Then Return "組番が読めません。"
            nums.Add(n)
        Next
        If nums.Count <> need Then Return "組番の数が式別と合いません。"
        For Each n In nums
            If type = "枠連" Then
                Dim runners = race.Horses.Where(Function(h) h.Bracket = n AndAlso Not h.Scratched).Count()
                If runners = 0 Then Return $"枠{n} は選べません。"
                If nums.Where(Function(x) x = n).Count() > 1 AndAlso runners < 2 Then Return $"枠{n} のゾロ目は選べません。"
            Else
                Dim h = race.Horses.FirstOrDefault(Function(x) x.Number = n)
                If h Is Nothing OrElse h.Scratched Then Return $"{n}番は出走しません。"
                If nums.Where(Function(x) x = n).Count() > 1 Then Return "同じ馬番が入っています。"
            End If
        Next
        ' Unordered types are always written smallest first.
        If type <> "馬単" AndAlso type <> "３連単" Then
            For i = 1 To nums.Count - 1
                If nums(i) < nums(i - 1) Then Return "組番は小さい順に並べます。"
            Next
        End If
        Return ""
    End Function

    Private Function CheckWin5(day As Date, entries As JsonArray, rows As List(Of JsonObject), ByRef total As Long) As String
        Dim legs = JraSite.Win5Legs(day)
        If legs.Count <> 5 OrElse Not Win5OnSale(day) Then Return "エラー: WIN5 は発売時間外です。"
        For Each e In entries
            Dim unit = CInt(e("unit"))
            Dim picks = e("legs").AsArray()
            If unit < 1 OrElse picks.Count <> 5 Then Return "エラー: WIN5 の買い目が正しくありません。"
            Dim points As Long = 1
            Dim legJson As New JsonArray(), combos As New JsonArray()
            For i = 0 To 4
                Dim race = legs(i)
                Dim horses = picks(i).AsArray().Select(Function(x) CInt(x)).Distinct().OrderBy(Function(x) x).ToList()
                If horses.Count = 0 Then Return $"エラー: WIN5 {i + 1}レース目の馬が選ばれていません。"
                For Each n In horses
                    Dim h = race.Horses.FirstOrDefault(Function(x) x.Number = n)
                    If h Is Nothing OrElse h.Scratched Then Return $"エラー: WIN5 {i + 1}レース目の {n}番は出走しません。"
                Next
                points *= horses.Count
                Dim hs As New JsonArray()
                horses.ForEach(Sub(n) hs.Add(n))
                legJson.Add(New JsonObject From {{"venue", race.VenueName}, {"raceNo", race.RaceNo}, {"horses", hs}})
                combos.Add(String.Join(",", horses))
            Next
            Dim yen = points * unit * 100
            total += yen
            rows.Add(New JsonObject From {{"venue", ""}, {"raceNo", 0}, {"betType", "WIN5"}, {"method", "完全セレクト"},
                                          {"combinations", combos}, {"legs", legJson}, {"points", points}, {"unitYen", unit * 100}, {"yen", yen}})
        Next
        Return ""
    End Function

#End Region

#Region "the day on sale (from the JRA stand-in)"

    ''' <summary>The day this site sells: today in JST, with the races, horses, times and WIN5 legs of JraSite.</summary>
    Private Shared Function SaleDay() As Date
        Return JraSite.JstNow().Date
    End Function

    Private Shared Function SaleWord(state As JraSaleState) As String
        Select Case state
            Case JraSaleState.OnSale : Return "発売中"
            Case JraSaleState.BeforeSale : Return "発売前"
            Case Else : Return "発売終了"
        End Select
    End Function

    Private Shared Function Win5OnSale(day As Date) As Boolean
        Dim legs = JraSite.Win5Legs(day)
        Return legs.Count = 5 AndAlso JraSite.JstNow() < legs(0).Deadline
    End Function

#End Region

#Region "http helpers"

    Private Shared Function ReadForm(ctx As HttpListenerContext) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each pair In ReadBody(ctx).Split("&"c)
            If pair = "" Then Continue For
            Dim kv = pair.Split({"="c}, 2)
            d(Uri.UnescapeDataString(kv(0).Replace("+", " "))) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+", " ")), "")
        Next
        Return d
    End Function

    Private Shared Function FormValue(f As Dictionary(Of String, String), key As String) As String
        Dim v As String = Nothing
        Return If(f.TryGetValue(key, v), v.Trim(), "")
    End Function

    Private Shared Sub SendHtml(ctx As HttpListenerContext, html As String)
        Send(ctx, 200, "text/html; charset=utf-8", Encoding.UTF8.GetBytes(html))
    End Sub

    Private Shared Sub SendJson(ctx As HttpListenerContext, status As Integer, node As JsonNode)
        ctx.Response.AppendHeader("Cache-Control", "no-store")
        Send(ctx, status, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(node.ToJsonString(JsonOut)))
    End Sub

    Private Sub SendAsset(ctx As HttpListenerContext, name As String, contentType As String)
        ctx.Response.AppendHeader("Cache-Control", "no-store")
        Send(ctx, 200, contentType, File.ReadAllBytes(Path.Combine(_assetDir, name)))
    End Sub

    Private Shared Sub Redirect(ctx As HttpListenerContext, location As String)
        ctx.Response.AppendHeader("Location", location)
        Send(ctx, 303, "text/plain", New Byte() {})
    End Sub

    Private Shared Sub AppendLine(file As String, node As JsonNode)
        IO.File.AppendAllText(file, node.ToJsonString(JsonOut) & vbLf, New UTF8Encoding(False))
    End Sub

#End Region

End Class
