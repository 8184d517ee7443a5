' Sends requests to a relay server and turns its replies into a StrategyAiResult, and can also
' build a strategy from a reply pasted by the user without any network use. GenerateAsync checks
' the text, builds a "generate" request with BuildRequest, posts it through PostAsync, reads the
' reply with ParseResponse, and then passes the returned JSON through Finish and
' StrategyValidator. FromPastedText takes the same Finish and validation path on text cut from the
' paste. Network, timeout and JSON-reading failures handled here come back as a Status and a
' Message rather than as exceptions, and every strategy produced has its mode set to Off.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports LanlaVo.Core.Licensing

Namespace Strategies

    ' =====================================================================
    ' StrategyAiClient — 件 4: 作る(筋)の中継通信係。
    '
    ' 「AI で作る」ボタンは、ここから中継のサーバー(strategy.php)に相談する。
    ' 0.1 はサーバーを建てていないので、対応するサーバーが無い間は「ただいま
    ' 準備中です」と知らせ、買い方は変えない（止まらない）。指示文を
    ' コピーして自分の AI に貼る方法(件 1・件 2・件 paste)は、これまで通り
    ' そのまま使える。
    '
    ' この係が持つのは「通信」と「返事の読み取り」だけ。返事の中から買い方を
    ' 取り出し、見る・入れ替える・直す(件 5〜)や、保存(件 6)には触れない。
    ' 作った結果は常に「モード: 無効」(件 4 の約束)で返し、採用している体系は
    ' 変えない（止まらない約束）。
    '
    ' ここで送る system・schema は StrategyPrompt / StrategyCatalog が作った文面
    ' （そのまま）。
    ' =====================================================================
    Public Module StrategyAiClient

        ''' <summary>中継の場所（いまは未稼働。建つと、返事が {status:"ok"} に変わる）。</summary>
        Public Const DefaultUrl As String = "https://relay.example/horse/api/strategy.php"

        ''' <summary>買い方の文章の長さの上限（サーバー側と同じ。超えていたら送らない）。</summary>
        Public Const MaxTextLength As Integer = 2000

        ''' <summary>通信の待ち時間の上限（秒）。超えたら「つながりませんでした」。</summary>
        Public Const TimeoutSeconds As Integer = 90


        ' ===== 要求を作る =====

        ''' <summary>
        ''' 中継に送る要求(JSON)を作る。generate のときは調整済みの指示文
        ''' （system）と型（schema）と頼む文（message）も積む。それ以外は土台だけ。
        ''' </summary>
        Public Function BuildRequest(action As String, hardwareId As String,
                                     licenseKey As String, clientVersion As String,
                                     Optional userMessage As String = Nothing,
                                     Optional adminToken As String = "") As String
            ' The key goes through LicenseClient.NormalizeKey before sending, so the request never
            ' carries the key exactly as typed.
            Dim o As New JsonObject From {
                {"action", action},
                {"hardwareId", hardwareId},
                {"licenseKey", LicenseClient.NormalizeKey(licenseKey)},
                {"clientVersion", clientVersion}
            }
            ' 件 10: 自分のもの(ベータ中)は ADMIN_TOKEN で無制限に使う。無いときは積まない。
            If Not String.IsNullOrEmpty(adminToken) Then
                ' The field is added only when a token is given, so an empty token leaves no
                ' "adminToken" key in the request.
                o("adminToken") = adminToken
            End If

            ' Only "generate" carries the prompt, schema and message; other actions such as
            ' "usage" send just the base fields.
            If action = "generate" Then
                ' 件 3: 指示文（system）
                o("promptVersion") = "horse-2"
                ' The schema text is parsed into a node, so it is embedded as a nested JSON object
                ' rather than as a quoted string.
                o("system") = StrategyPrompt.BuildSystemPrompt()
                ' 件 6: 型（形の縛り）を積む。件 7 の演算子・比べ方までの型を返させる。
                o("schema") = JsonNode.Parse(StrategyCatalog.JsonSchema())
                o("message") = userMessage
            End If
            Return o.ToJsonString()
        End Function


        ' ===== 件 paste: 貼り付けた返事から作る =====

        ''' <summary>
        ''' 方法B（件 paste）: 使う人が AI の返事を貼り付けた文から、買い方を作る。
        ''' 通信は一度もしない。貼り付け文から { … } を拾い、件 2 の入口で読んで、
        ''' 件 1 で型検査（エラー一覧）に通す。作った結果はモード無効（止まらない
        ''' 約束）で返す。採用している体系は変えない。
        ''' </summary>
        Public Function FromPastedText(pasted As String, text As String,
                                       current As PurchaseStrategy, now As DateTime) As StrategyAiResult
            Dim result As New StrategyAiResult()
            Dim s As String = If(pasted, "")
            Dim i = s.IndexOf("{"c)
            Dim j = s.LastIndexOf("}"c)
            ' Example: "ok {x} end" gives i=3 and j=5, and Substring(3, 3) yields "{x}". A paste
            ' such as "}{" gives j<=i and is rejected here.
            If i < 0 OrElse j <= i Then
                result.Status = "error"
                result.Message = "貼り付けた文章に、買い方（{ から } まで）が見つかりません。AI の返事をそのままコピーしてください。"
                Return result
            End If
            ' Everything from the first "{" to the last "}" is taken, so any prose the AI writes
            ' around the JSON is dropped.
            result.RawJson = s.Substring(i, j - i + 1)

            Try
                ' Only JsonException is caught. On success Status is "ok" even if Validate reports
                ' problems; the caller has to check Problems.
                result.Strategy = Finish(StrategyJson.Parse(result.RawJson), (If(text, "")).Trim(), current, now)
                result.Problems = StrategyValidator.Validate(result.Strategy)
                result.Status = "ok"
            Catch ex As JsonException
                result.Status = "error"
                result.Message = "貼り付けた返事を読めませんでした（形が合いません）。AI の返事をそのままコピーしてください。"
            End Try
            Return result
        End Function

        ''' <summary>作る人の文（system・user）は中継から返らないので、ここで土台に積む。</summary>
        Private Function Finish(s As PurchaseStrategy, body As String,
                                current As PurchaseStrategy, now As DateTime) As PurchaseStrategy
            ' Forcing the mode Off means a new or revised strategy never becomes active just by
            ' being created.
            s.Mode = StrategyMode.Off
            ' A revision keeps the original creation time; only a brand-new strategy takes now.
            s.CreatedAt = If(current Is Nothing, now, current.CreatedAt)
            ' A revision appends the new text, e.g. "A" then "B" gives "A", a line feed, then
            ' "（直し）B". An empty or Nothing SourceText just takes the new text; an empty new text adds nothing.
            s.SourceText = If(current Is Nothing OrElse current.SourceText = "", body, If(body = "", current.SourceText, current.SourceText & vbLf & "（直し）" & body))
            ' A revision carries over the current file path, so the result stays tied to the same
            ' file.
            If current IsNot Nothing Then s.FilePath = current.FilePath
            Return s
        End Function


        ' ===== 件 10: 使っている回数を見る =====

        ''' <summary>件 10: この月に「AI で作る」を使った回数を聞く（買い方を作らせない）。</summary>
        Public Function GetUsageAsync(http As HttpClient,
                                      hardwareId As String, licenseKey As String,
                                      clientVersion As String, ct As CancellationToken,
                                      Optional url As String = DefaultUrl,
                                      Optional adminToken As String = "") As Task(Of StrategyAiResult)
            Return PostAsync(http, url, BuildRequest("usage", hardwareId, licenseKey, clientVersion, Nothing, adminToken), ct)
        End Function


        ' ===== 返事を読む =====

        ''' <summary>中継の返事（{status, message, strategy?, used?, limit?}）を読む。</summary>
        Public Function ParseResponse(json As String) As StrategyAiResult
            Dim result As New StrategyAiResult()
            Dim root As JsonNode
            Try
                ' A leading byte-order mark is stripped before parsing, and a Nothing reply is
                ' read as "", which fails parsing and is reported as unreadable.
                root = JsonNode.Parse((If(json, "")).TrimStart(ChrW(&HFEFF)))
                ' A JSON null, array or bare value is thrown as JsonException so it gets the same
                ' "cannot read" result as broken JSON.
                If root Is Nothing OrElse root.GetValueKind() <> JsonValueKind.Object Then Throw New JsonException()
                Dim o = root.AsObject()
                result.Status = ReadString(o, "status")
                result.Message = ReadString(o, "message")
                result.Used = ReadInt(o, "used")
                result.Limit = ReadInt(o, "limit")
                Dim st As JsonNode = Nothing
                ' A present but null "strategy" is ignored. A string value is used as the JSON
                ' text itself, and an object is re-serialized.
                If o.TryGetPropertyValue("strategy", st) AndAlso st IsNot Nothing Then
                    ' strategy は文字列またはオブジェクト。文字列ならそのまま JSON として扱う
                    result.RawJson = If(st.GetValueKind() = JsonValueKind.String, st.GetValue(Of String)(), st.ToJsonString())
                End If
            Catch ex As JsonException
                result.Status = "error"
                result.Message = "中継のサーバーの答えを読めませんでした。"
                Return result
            End Try

            ' A missing or non-string status becomes "error", so only an explicit "ok" counts as
            ' success.
            If result.Status = "" Then result.Status = "error"
            ' status="ok" なのに手順（strategy）も回数（used）も無いときは怪しい
            If result.Status = "ok" AndAlso result.RawJson = "" AndAlso Not result.Used.HasValue Then
                result.Status = "error"
            End If
            ' A server message always wins, and a built-in text fills in only when it is missing.
            ' For example, {"status":"limit"} gets the monthly-limit text.
            If result.Status <> "ok" AndAlso result.Message = "" Then
                result.Message = DefaultMessage(result.Status)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Maps a status word to a user-facing text. Any unknown status, including "error", falls
        ''' to the generic retry message.
        ''' </summary>
        Private Function DefaultMessage(status As String) As String
            Select Case status
                Case "limit" : Return "今月の「AI で作る」の回数を使い切りました。来月になると、また使えます。「回数を使わない方法」（指示文をコピーして、お使いの AI に貼り付ける）は、回数に関係なく使えます。"
                Case "license" : Return "ライセンスを確認できませんでした。「ライセンス」の画面で確かめてください。"
                Case "too_long" : Return $"文章が長すぎます。{MaxTextLength}文字までにしてください。"
                Case "busy" : Return "ただいま混み合っています。しばらくしてから、もう一度お試しください。"
                Case "refused" : Return "AI が買い方を作れませんでした。文章を変えて、もう一度お試しください。"
                Case Else : Return "AI で作れませんでした。しばらくしてから、もう一度お試しください。"
            End Select
        End Function

        ''' <summary>
        ''' A missing, null or non-string value yields "". For example, "status": 1 reads as "" and
        ''' later becomes "error".
        ''' </summary>
        Private Function ReadString(o As JsonObject, name As String) As String
            Dim n As JsonNode = Nothing
            If o.TryGetPropertyValue(name, n) AndAlso n IsNot Nothing AndAlso
               n.GetValueKind() = JsonValueKind.String Then Return n.GetValue(Of String)()
            Return ""
        End Function

        Private Function ReadInt(o As JsonObject, name As String) As Integer?
            Dim n As JsonNode = Nothing
            Dim v As Integer
            ' The raw number text must parse as an Integer, so 3 is read but 3.0 or a value above
            ' Integer.MaxValue gives Nothing.
            If o.TryGetPropertyValue(name, n) AndAlso n IsNot Nothing AndAlso
               n.GetValueKind() = JsonValueKind.Number AndAlso
               Integer.TryParse(n.ToJsonString(), v) Then Return v
            Return Nothing
        End Function


        ' ===== 通信 =====

        ''' <summary>
        ''' 作る(generate)を中継に頼み、返事を読んで、出てきた買い方が正しいか
        ''' （件 1 の点検）までする。通信・読み取り・AI の返事の読み取り・型検査の
        ''' どこでつまずきが
        ''' 起きても、土台は変えず案内(Message)だけ返す（止まらない約束）。Status が
        ''' "ok" のときだけ、Strategy に作った買い方（モードは無効）が入る。
        ''' </summary>
        Public Async Function GenerateAsync(http As HttpClient,
                                            hardwareId As String, licenseKey As String,
                                            clientVersion As String, text As String,
                                            current As PurchaseStrategy, now As DateTime,
                                            ct As CancellationToken,
                                            Optional url As String = DefaultUrl,
                                            Optional adminToken As String = "") As Task(Of StrategyAiResult)
            ' Checks run on the trimmed text, so surrounding spaces do not count toward
            ' MaxTextLength, and the trimmed text is also what Finish stores.
            Dim s As String = If(text, "").Trim()
            If s = "" Then Return New StrategyAiResult() With {.Status = "error", .Message = "買い方の文章を入れてください。"}
            ' Text over the limit is refused before any request is sent. For example, 2001
            ' characters gives "too_long" with the count in the message.
            If s.Length > MaxTextLength Then Return New StrategyAiResult() With {.Status = "too_long", .Message = $"文章が長すぎます（{s.Length}文字）。{MaxTextLength}文字までにしてください。"}

            Dim request = BuildRequest("generate", hardwareId, licenseKey, clientVersion,
                                       StrategyPrompt.BuildUserMessage(s, current), adminToken)
            Dim result As StrategyAiResult = Await PostAsync(http, url, request, ct).ConfigureAwait(False)
            ' A failed or usage-only reply is returned unchanged, without building a strategy.
            If result.Status <> "ok" Then Return result

            ' 作れた体系を件 1 の点検にかける。読めない・開けないときも土台は変えず案内だけ返す。
            Try
                ' Only JsonException is turned into an error here; problems found by the validator
                ' still leave Status as "ok".
                result.Strategy = Finish(StrategyJson.Parse(result.RawJson), s, current, now)
                result.Problems = StrategyValidator.Validate(result.Strategy)
            Catch ex As JsonException
                result.Status = "error"
                result.Message = "AI の返事を読めませんでした。もう一度お試しください。"
            End Try
            Return result
        End Function

        ''' <summary>中継サーバーに1通送り返事を読む。どこでつまずいても案内を返す。</summary>
        Private Async Function PostAsync(http As HttpClient, url As String,
                                         request As String, ct As CancellationToken) As Task(Of StrategyAiResult)
            Try
                ' The linked source ends on either the caller's token or the timeout below, and
                ' the catch filter tells the two apart.
                Using cts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ct)
                    cts.CancelAfter(TimeSpan.FromSeconds(TimeoutSeconds))
                    Using content = New StringContent(request, Encoding.UTF8, "application/json"),
                          resp = Await http.PostAsync(If(String.IsNullOrWhiteSpace(url), DefaultUrl, url), content, cts.Token).ConfigureAwait(False)
                        Dim body = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                        ' The body is read before any status check. A 404 is checked first and
                        ' reported as "not ready yet", ahead of the general non-success case.
                        If resp.StatusCode = HttpStatusCode.NotFound Then
                            Return New StrategyAiResult() With {.Status = "error", .Message = "「AI で作る」は、ただいま準備中です。「回数を使わない方法」（指示文をコピーして、お使いの AI に貼り付ける）は、いまも使えます。"}
                        End If
                        If Not resp.IsSuccessStatusCode Then
                            Return New StrategyAiResult() With {.Status = "error", .Message = $"中継のサーバーがエラーを返しました（{CInt(resp.StatusCode)}）。しばらくしてから、もう一度お試しください。"}
                        End If
                        Return ParseResponse(body)
                    End Using
                End Using
            Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
                Return New StrategyAiResult() With {.Status = "offline", .Message = "AI の返事が時間内に届きませんでした。もう一度お試しください。"}
            Catch ex As HttpRequestException
                Return New StrategyAiResult() With {.Status = "offline", .Message = "中継のサーバーと通信できませんでした。インターネットにつながっているか確かめてください。"}
            End Try
        End Function

    End Module

End Namespace
