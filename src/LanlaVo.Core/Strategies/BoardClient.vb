' Builds the JSON body for each board action, posts it to the board endpoint and turns the reply
' into a BoardResult. Each public action method puts its own fields in a JsonObject and hands it
' to BuildRequest. BuildRequest adds the shared identity fields and returns a string, which
' SendAsync posts. SendAsync applies the timeout and maps 404, other non-success codes, timeouts
' and network failures to fixed results; otherwise it passes the body to ParseResponse.
' ParseResponse reads fields through lenient helpers, so missing or mistyped fields become "", 0
' or False instead of throwing.
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports LanlaVo.Core.Licensing

Namespace Strategies

    ''' <summary>
    ''' みんなの買い方ボードの通信と読み取り（送る本体の組み立て・応答の解析）。
    ''' </summary>
    Public Module BoardClient

        ''' <summary>本番の投稿先。</summary>
        Public Const DefaultUrl As String = "https://board-api.example/horse/api/board.php"

        ''' <summary>通信待ちの秒数。</summary>
        Public Const TimeoutSeconds As Integer = 20

        ''' <summary>投稿の題名の文字数の上限。</summary>
        Public Const TitleMax As Integer = 40

        ''' <summary>投稿の説明の文字数の上限。</summary>
        Public Const DescriptionMax As Integer = 1000

        ''' <summary>ニックネームの文字数の下限。</summary>
        Public Const NicknameMin As Integer = 2

        ''' <summary>ニックネームの文字数の上限。</summary>
        Public Const NicknameMax As Integer = 16

        ''' <summary>行った理由の文字数の上限。</summary>
        Public Const ReasonMax As Integer = 500

        ''' <summary>要求JSONを組み立てる。共通項目を差し込んだうえに、extra（Nothing可）を追加する。</summary>
        Public Function BuildRequest(action As String, auth As BoardAuth, Optional extra As JsonObject = Nothing) As String
            ' The four shared fields are always present, and the license key is passed through
            ' LicenseClient.NormalizeKey before it is sent.
            Dim root As New JsonObject From {
                {"action", action},
                {"hardwareId", auth.HardwareId},
                {"licenseKey", LicenseClient.NormalizeKey(auth.LicenseKey)},
                {"clientVersion", auth.ClientVersion}
            }
            ' VB string comparison treats Nothing as "", so an empty or Nothing token leaves the
            ' adminToken field out entirely.
            If auth.AdminToken <> "" Then
                root("adminToken") = auth.AdminToken
            End If
            If extra IsNot Nothing Then
                ' The loop walks a ToList snapshot because it removes entries from extra. A node
                ' can have only one parent, so each value is detached before it is attached to
                ' root. As a result, extra is empty after the call. An extra key equal to a shared
                ' name such as "action" overwrites the shared value.
                For Each kv In extra.ToList()
                    extra.Remove(kv.Key)   ' 別のJSONオブジェクトに移す前に親から外す
                    root(kv.Key) = kv.Value
                Next
            End If
            Return root.ToJsonString()
        End Function

        ''' <summary>並び順のAPI引数名。</summary>
        Public Function SortName(sort As BoardSort) As String
            ' Any value other than Downloads or Recent, including an undefined enum value, is sent
            ' as "new".
            Select Case sort
                Case BoardSort.Downloads
                    Return "downloads"
                Case BoardSort.Recent
                    Return "recent"
                Case Else
                    Return "new"
            End Select
        End Function

        ''' <summary>使えるか聞く（投稿上限・管理者を返す）。</summary>
        Public Function MeAsync(http As HttpClient, auth As BoardAuth, ct As CancellationToken,
                                Optional url As String = DefaultUrl) As Task(Of BoardResult)
            ' The "me" request carries only the shared fields.
            Return SendAsync(http, url, BuildRequest("me", auth, Nothing), ct)
        End Function

        ''' <summary>ニックネームを決める、または変える。</summary>
        Public Function SetNicknameAsync(http As HttpClient, auth As BoardAuth, nickname As String,
                                         ct As CancellationToken,
                                         Optional url As String = DefaultUrl) As Task(Of BoardResult)
            ' A Nothing nickname becomes "" and surrounding whitespace is trimmed before sending.
            Dim extra As New JsonObject From {{"nickname", (If(nickname, "")).Trim()}}
            Return SendAsync(http, url, BuildRequest("nickname", auth, extra), ct)
        End Function

        ''' <summary>一覧を取る。betTypeは馬券の種類（""なら全部）。</summary>
        Public Function ListAsync(http As HttpClient, auth As BoardAuth, sort As BoardSort,
                                  betType As String, mine As Boolean, query As String,
                                  page As Integer, ct As CancellationToken,
                                  Optional url As String = DefaultUrl) As Task(Of BoardResult)
            ' A Nothing betType or query is sent as "", the query is trimmed, and a negative page
            ' is clamped, so page -3 is sent as 0.
            Dim extra As New JsonObject From {
                {"sort", SortName(sort)}, {"betType", If(betType, "")}, {"mine", mine},
                {"q", (If(query, "")).Trim()}, {"page", Math.Max(0, page)}
            }
            Return SendAsync(http, url, BuildRequest("list", auth, extra), ct)
        End Function

        ''' <summary>1件の中身を取る。</summary>
        Public Function GetAsync(http As HttpClient, auth As BoardAuth, id As Integer, ct As CancellationToken,
                                 Optional url As String = DefaultUrl) As Task(Of BoardResult)
            Dim extra As New JsonObject From {{"id", id}}
            Return SendAsync(http, url, BuildRequest("get", auth, extra), ct)
        End Function

        ''' <summary>使われた回数を数えに行き、買い方の中身を受け取る。</summary>
        Public Function DownloadAsync(http As HttpClient, auth As BoardAuth, id As Integer, ct As CancellationToken,
                                      Optional url As String = DefaultUrl) As Task(Of BoardResult)
            Dim extra As New JsonObject From {{"id", id}}
            ' The payload has the same shape as GetAsync; only the action name "download" differs.
            Return SendAsync(http, url, BuildRequest("download", auth, extra), ct)
        End Function

        ''' <summary>新しく投稿する。</summary>
        Public Function PostAsync(http As HttpClient, auth As BoardAuth, title As String, description As String,
                                  isPublic As Boolean, strategy As PurchaseStrategy,
                                  ct As CancellationToken,
                                  Optional url As String = DefaultUrl) As Task(Of BoardResult)
            ' Visibility is sent as the string "public" or "private" rather than a boolean. The
            ' strategy is embedded in the form produced by StrategyJson.ToSchemaJson.
            Dim extra As New JsonObject From {
                {"title", (If(title, "")).Trim()}, {"description", (If(description, "")).Trim()},
                {"visibility", (If(isPublic, "public", "private"))},
                {"strategy", StrategyJson.ToSchemaJson(strategy)}
            }
            Return SendAsync(http, url, BuildRequest("post", auth, extra), ct)
        End Function

        ''' <summary>書いた文と公開の設定を直す（買い方の中身は直さない）。</summary>
        Public Function UpdateAsync(http As HttpClient, auth As BoardAuth, id As Integer, title As String,
                                    description As String, isPublic As Boolean, ct As CancellationToken,
                                    Optional url As String = DefaultUrl) As Task(Of BoardResult)
            ' Unlike PostAsync, no strategy field is included in this request.
            Dim extra As New JsonObject From {
                {"id", id}, {"title", (If(title, "")).Trim()}, {"description", (If(description, "")).Trim()},
                {"visibility", (If(isPublic, "public", "private"))}
            }
            Return SendAsync(http, url, BuildRequest("update", auth, extra), ct)
        End Function

        ''' <summary>自分の投稿を消す。</summary>
        Public Function DeleteAsync(http As HttpClient, auth As BoardAuth, id As Integer, ct As CancellationToken,
                                    Optional url As String = DefaultUrl) As Task(Of BoardResult)
            Dim extra As New JsonObject From {{"id", id}}
            Return SendAsync(http, url, BuildRequest("delete", auth, extra), ct)
        End Function

        ''' <summary>投稿を報告する。</summary>
        Public Function ReportAsync(http As HttpClient, auth As BoardAuth, id As Integer, reason As String,
                                    ct As CancellationToken,
                                    Optional url As String = DefaultUrl) As Task(Of BoardResult)
            ' The id is sent as given; a Nothing reason becomes "" and the reason is trimmed.
            Dim extra As New JsonObject From {{"id", id}, {"reason", (If(reason, "")).Trim()}}
            Return SendAsync(http, url, BuildRequest("report", auth, extra), ct)
        End Function

        ''' <summary>応答JSONを読む。形が壊れていてもステータス"error"に畳んでMessageを入れる。</summary>
        Public Function ParseResponse(json As String) As BoardResult
            Dim r As New BoardResult()
            Try
                ' A leading byte order mark character is stripped so such a body still parses. A
                ' Nothing input becomes "", which fails to parse and ends in the catch below.
                Dim node = JsonNode.Parse((If(json, "")).TrimStart(ChrW(&HFEFF)))
                ' A JSON null parses to Nothing; it and any valid array, string, number or literal
                ' are turned into the same read failure as malformed text.
                If node Is Nothing OrElse node.GetValueKind() <> JsonValueKind.Object Then
                    Throw New JsonException()
                End If
                ' Fields that a given action does not return keep their defaults: "" for text, 0
                ' for numbers, False for flags.
                Dim o = node.AsObject()
                r.Status = ReadString(o, "status")
                r.Message = ReadString(o, "message")
                r.HasMore = ReadBool(o, "hasMore")
                r.Id = ReadInt(o, "id")
                r.CanPost = ReadBool(o, "canPost")
                r.Nickname = ReadString(o, "nickname")
                r.PostsLast24h = ReadInt(o, "postsLast24h")
                r.PostsPerDay = ReadInt(o, "postsPerDay")
                r.Note = ReadString(o, "note")
                r.IsAdmin = ReadBool(o, "admin")
                Dim arr As JsonNode = Nothing
                ' Only a JSON array is read, and non-object items are skipped, so a posts value of
                ' [{...}, null, 5] yields one post.
                If o.TryGetPropertyValue("posts", arr) AndAlso arr IsNot Nothing AndAlso
                   arr.GetValueKind() = JsonValueKind.Array Then
                    For Each item In arr.AsArray()
                        If item IsNot Nothing AndAlso item.GetValueKind() = JsonValueKind.Object Then
                            r.Posts.Add(ReadPost(item.AsObject()))
                        End If
                    Next
                End If
                Dim p As JsonNode = Nothing
                ' The single post is filled only when "post" is an object; otherwise Post keeps
                ' its default.
                If o.TryGetPropertyValue("post", p) AndAlso p IsNot Nothing AndAlso
                   p.GetValueKind() = JsonValueKind.Object Then
                    r.Post = ReadPost(p.AsObject())
                End If
            Catch ex As JsonException
                ' On a parse failure, anything already read is discarded and a fresh error result
                ' with a fixed message is returned.
                Return New BoardResult() With {
                    .Status = "error",
                    .Message = "サーバーの答えを読めませんでした。"
                }
            End Try
            ' A reply without a string status counts as an error, and any non-ok reply without a
            ' message gets its wording from DefaultMessage. For example, {"status":"limit"} ends
            ' with Status "limit" and the limit message. {} ends with Status "error" and the
            ' generic message.
            If r.Status = "" Then r.Status = "error"
            If r.Status <> "ok" AndAlso r.Message = "" Then r.Message = DefaultMessage(r.Status)
            Return r
        End Function

        ''' <summary>
        ''' Visibility is normalized here: any value other than exactly "private", including a
        ''' missing one, becomes "public". The strategy is kept only when the server sends it as a
        ''' JSON string; otherwise it is "".
        ''' </summary>
        Private Function ReadPost(o As JsonObject) As BoardPost
            Return New BoardPost() With {
                .Id = ReadInt(o, "id"),
                .Title = ReadString(o, "title"),
                .Description = ReadString(o, "description"),
                .Nickname = ReadString(o, "nickname"),
                .BetType = ReadString(o, "betType"),
                .Visibility = If(ReadString(o, "visibility") = "private", "private", "public"),
                .Downloads = ReadInt(o, "downloads"),
                .RecentDownloads = ReadInt(o, "recentDownloads"),
                .CreatedAt = ReadString(o, "createdAt"),
                .UpdatedAt = ReadString(o, "updatedAt"),
                .Mine = ReadBool(o, "mine"),
                .Status = ReadString(o, "status"),
                .HiddenReason = ReadString(o, "hiddenReason"),
                .StrategyJson = ReadString(o, "strategy"),
                .StrategySha256 = ReadString(o, "strategySha256")
            }
        End Function

        ''' <summary>
        ''' Statuses not listed, such as "error", fall to the generic retry message.
        ''' </summary>
        Private Function DefaultMessage(status As String) As String
            Select Case status
                Case "license"
                    Return "ライセンスを確認できませんでした。「ライセンス」の画面で確かめてください。"
                Case "forbidden"
                    Return "この操作はできません。"
                Case "not_found"
                    Return "この投稿は見つかりません（削除されたのかもしれません）。"
                Case "nickname"
                    Return "先にニックネームを決めてください。"
                Case "taken"
                    Return "そのニックネームは、ほかの方が使っています。"
                Case "limit"
                    Return "投稿の数の上限です。少し時間をおいてから、もう一度お試しください。"
                Case Else
                    Return "うまくいきませんでした。しばらくしてから、もう一度お試しください。"
            End Select
        End Function

        ''' <summary>
        ''' Returns "" for a missing field, a JSON null or any non-string value. Numbers are not
        ''' converted, so "id": 5 read as a string gives "".
        ''' </summary>
        Private Function ReadString(o As JsonObject, name As String) As String
            Dim n As JsonNode = Nothing
            If o.TryGetPropertyValue(name, n) AndAlso n IsNot Nothing AndAlso
               n.GetValueKind() = JsonValueKind.String Then Return n.GetValue(Of String)()
            Return ""
        End Function

        ''' <summary>
        ''' Parses the number's raw JSON text, so only integral values within Integer range succeed.
        ''' For example, 42 gives 42, while 4.0, 1e2 or 3000000000 give 0. Missing or non-number
        ''' fields also give 0.
        ''' </summary>
        Private Function ReadInt(o As JsonObject, name As String) As Integer
            Dim n As JsonNode = Nothing
            Dim v As Integer
            If o.TryGetPropertyValue(name, n) AndAlso n IsNot Nothing AndAlso
               n.GetValueKind() = JsonValueKind.Number AndAlso
               Integer.TryParse(n.ToJsonString(), v) Then Return v
            Return 0
        End Function

        ''' <summary>
        ''' Only a literal true counts; the string "true" or the number 1 reads as False.
        ''' </summary>
        Private Function ReadBool(o As JsonObject, name As String) As Boolean
            Dim n As JsonNode = Nothing
            Return o.TryGetPropertyValue(name, n) AndAlso n IsNot Nothing AndAlso
                   n.GetValueKind() = JsonValueKind.True
        End Function

        Private Async Function SendAsync(http As HttpClient, url As String, request As String, ct As CancellationToken) As Task(Of BoardResult)
            Try
                ' The linked source lets either the caller's token or the TimeoutSeconds timer
                ' cancel the request.
                Using cts As CancellationTokenSource = CancellationTokenSource.CreateLinkedTokenSource(ct)
                    cts.CancelAfter(TimeSpan.FromSeconds(TimeoutSeconds))
                    Using content As New StringContent(request, Encoding.UTF8, "application/json")
                        ' A blank or whitespace url falls back to DefaultUrl.
                        Using response = Await http.PostAsync(If(String.IsNullOrWhiteSpace(url), DefaultUrl, url),
                                                               content, cts.Token).ConfigureAwait(False)
                            Dim body As String = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                            ' A 404 is checked first and gets its own message instead of the
                            ' generic HTTP error.
                            If response.StatusCode = HttpStatusCode.NotFound Then
                                Return New BoardResult() With {
                                    .Status = "error",
                                    .Message = "「みんなの買い方」は、ただいま準備中です。"
                                }
                            End If
                            ' Any other non-success code returns an error whose message includes
                            ' the numeric code, for example 503, and the body is not parsed.
                            If Not response.IsSuccessStatusCode Then
                                Return New BoardResult() With {
                                    .Status = "error",
                                    .Message = $"サーバーがエラーを返しました（{CInt(response.StatusCode)}）。しばらくしてから、もう一度お試しください。"
                                }
                            End If
                            Return ParseResponse(body)
                        End Using
                    End Using
                End Using
            Catch ex As OperationCanceledException When Not ct.IsCancellationRequested
                Return New BoardResult() With {
                    .Status = "offline",
                    .Message = "サーバーの返事が時間内に届きませんでした。もう一度お試しください。"
                }
            Catch ex As HttpRequestException
                Return New BoardResult() With {
                    .Status = "offline",
                    .Message = "サーバーと通信できませんでした。インターネットにつながっているか確かめてください。"
                }
            End Try
        End Function

    End Module
End Namespace
