' Stand-in for the strategy board server, used for running and testing the program; not the real service.
' One URL, POST application/json; the actions and replies follow /work/shared/hosts.md section 3.
' It is not a licence server: the licence key is read past and never checked.
' Everything is kept in board.json in the data folder, so posts survive a restart.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization

Public NotInheritable Class BoardSite
    Implements IStubSite

    Public Const PostsPerDay As Integer = 5
    Public Const PageSize As Integer = 20
    Public Const RecentDays As Integer = 30
    ''' <summary>Distinct reporters after which a post is hidden from everyone but its poster.</summary>
    Public Const ReportsToHide As Integer = 3

    Public NotInheritable Class Download
        Public Property HardwareId As String = ""
        Public Property At As DateTimeOffset
    End Class

    Public NotInheritable Class Report
        Public Property HardwareId As String = ""
        Public Property Reason As String = ""
        Public Property At As DateTimeOffset
    End Class

    Public NotInheritable Class StoredPost
        Public Property Id As Integer
        Public Property HardwareId As String = ""
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property BetType As String = ""
        Public Property Visibility As String = "public"
        Public Property CreatedAt As DateTimeOffset
        Public Property UpdatedAt As DateTimeOffset
        Public Property Hidden As Boolean
        Public Property HiddenReason As String = ""
        ''' <summary>Deleted posts stay in the file so they still count against the daily limit.</summary>
        Public Property Deleted As Boolean
        Public Property Strategy As String = ""
        Public Property StrategySha256 As String = ""
        Public Property Downloads As New List(Of Download)
        Public Property Reports As New List(Of Report)
    End Class

    Public NotInheritable Class BoardData
        Public Property NextId As Integer = 1
        ''' <summary>hardwareId → nickname.</summary>
        Public Property Nicknames As New Dictionary(Of String, String)
        Public Property Posts As New List(Of StoredPost)
    End Class

    Private Shared ReadOnly FileOptions As New JsonSerializerOptions With {
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase, .WriteIndented = True,
        .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    Private Shared ReadOnly Compact As New JsonSerializerOptions With {.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping}

    Private ReadOnly _file As String
    Private ReadOnly _data As BoardData

    Public Sub New(dataDir As String)
        _file = Path.Combine(dataDir, "board.json")
        _data = If(File.Exists(_file), JsonSerializer.Deserialize(Of BoardData)(File.ReadAllText(_file), FileOptions), Nothing)
        If _data Is Nothing Then _data = New BoardData()
    End Sub

    Public Sub Handle(ctx As HttpListenerContext) Implements IStubSite.Handle
        If ctx.Request.HttpMethod <> "POST" Then
            StubServer.Send(ctx, 405, "text/plain", Encoding.UTF8.GetBytes("POST only"))
            Return
        End If
        Dim req = StubServer.ReadJsonObject(ctx)
        If req Is Nothing Then
            StubServer.Send(ctx, 400, "text/plain", Encoding.UTF8.GetBytes("JSON object expected"))
            Return
        End If
        Dim reply = Answer(req, DateTimeOffset.Now)
        StubServer.Send(ctx, 200, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(reply.ToJsonString(Compact)))
    End Sub

    ''' <summary>Answers one request object. Writes the data file when something changed.</summary>
    Public Function Answer(req As JsonObject, now As DateTimeOffset) As JsonObject
        Dim who = Str(req, "hardwareId").Trim()
        If who = "" Then Return Refuse("forbidden", "この PC を見分けられません（hardwareId がありません）。")
        Dim action = Str(req, "action")
        Select Case action
            Case "me" : Return AboutMe(who, now)
            Case "nickname" : Return SetNickname(who, Str(req, "nickname").Trim())
            Case "list" : Return List(who, req, now)
            Case "get", "download"
                Dim p = Find(Int(req, "id"), who)
                If p Is Nothing Then Return Refuse("not_found", "")
                If action = "get" Then Return Ok().Add2("post", PostJson(p, who, now, True))
                Return DownloadPost(p, who, now)
            Case "post" : Return AddPost(who, req, now)
            Case "update", "delete", "report"
                Dim p = Find(Int(req, "id"), who)
                If p Is Nothing Then Return Refuse("not_found", "")
                If action = "report" Then Return ReportPost(p, who, Str(req, "reason").Trim(), now)
                If p.HardwareId <> who Then Return Refuse("forbidden", "自分の投稿だけを直したり削除したりできます。")
                If action = "delete" Then
                    p.Deleted = True
                    Save()
                    Return Ok()
                End If
                Dim problem = CheckText(Str(req, "title").Trim(), Str(req, "description").Trim(), Str(req, "visibility"))
                If problem <> "" Then Return Refuse("forbidden", problem)
                p.Title = Str(req, "title").Trim()
                p.Description = Str(req, "description").Trim()
                p.Visibility = Str(req, "visibility")
                p.UpdatedAt = now
                Save()
                Return Ok()
            Case Else
                Return Refuse("error", $"知らない操作です（{action}）。")
        End Select
    End Function

    Private Function AboutMe(who As String, now As DateTimeOffset) As JsonObject
        Return Ok().Add2("canPost", True).Add2("nickname", NicknameOf(who)).
            Add2("postsLast24h", PostsLast24h(who, now)).Add2("postsPerDay", PostsPerDay).
            Add2("note", "").Add2("admin", False)
    End Function

    Private Function SetNickname(who As String, name As String) As JsonObject
        If name.Length < 2 OrElse name.Length > 16 Then
            Return Refuse("nickname", "ニックネームは2〜16文字です。")
        End If
        If _data.Nicknames.Any(Function(kv) kv.Key <> who AndAlso String.Equals(kv.Value, name, StringComparison.OrdinalIgnoreCase)) Then
            Return Refuse("taken", "")
        End If
        _data.Nicknames(who) = name
        Save()
        Return Ok().Add2("nickname", name)
    End Function

    Private Function List(who As String, req As JsonObject, now As DateTimeOffset) As JsonObject
        Dim betType = Str(req, "betType")
        Dim q = Str(req, "q").Trim()
        Dim mine = req.ContainsKey("mine") AndAlso req("mine") IsNot Nothing AndAlso req("mine").GetValueKind() = JsonValueKind.True
        Dim page = Math.Max(0, Int(req, "page"))
        Dim found = _data.Posts.Where(Function(p) Not p.Deleted AndAlso (Not p.Hidden OrElse p.HardwareId = who)).
            Where(Function(p) Not mine OrElse p.HardwareId = who).
            Where(Function(p) betType = "" OrElse p.BetType = betType).
            Where(Function(p) q = "" OrElse {p.Title, p.Description, NicknameOf(p.HardwareId)}.
                Any(Function(t) t.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0))
        Dim newest As Func(Of StoredPost, Integer) = Function(p) p.Id
        Dim ordered As IEnumerable(Of StoredPost)
        Select Case Str(req, "sort")
            Case "downloads" : ordered = found.OrderByDescending(Function(p) p.Downloads.Count).ThenByDescending(newest)
            Case "recent" : ordered = found.OrderByDescending(Function(p) RecentCount(p, now)).ThenByDescending(newest)
            Case Else : ordered = found.OrderByDescending(newest)
        End Select
        Dim all = ordered.ToList()
        Dim posts As New JsonArray()
        For Each p In all.Skip(page * PageSize).Take(PageSize)
            posts.Add(PostJson(p, who, now, False))
        Next
        Return Ok().Add2("posts", posts).Add2("hasMore", all.Count > (page + 1) * PageSize)
    End Function

    Private Function DownloadPost(p As StoredPost, who As String, now As DateTimeOffset) As JsonObject
        If p.HardwareId <> who AndAlso p.Visibility <> "public" Then
            Return Refuse("forbidden", "非公開の買い方は取り込めません（説明だけを見られます）。")
        End If
        ' Counted once per person, and never for the poster.
        If p.HardwareId <> who AndAlso Not p.Downloads.Any(Function(d) d.HardwareId = who) Then
            p.Downloads.Add(New Download With {.HardwareId = who, .At = now})
            Save()
        End If
        Return Ok().Add2("post", PostJson(p, who, now, True))
    End Function

    Private Function AddPost(who As String, req As JsonObject, now As DateTimeOffset) As JsonObject
        If NicknameOf(who) = "" Then Return Refuse("nickname", "")
        Dim title = Str(req, "title").Trim()
        Dim description = Str(req, "description").Trim()
        Dim visibility = Str(req, "visibility")
        Dim problem = CheckText(title, description, visibility)
        If problem <> "" Then Return Refuse("forbidden", problem)
        ' The strategy comes as a JSON string; its ticket names the bet type.
        Dim strategy As JsonObject
        Try
            strategy = TryCast(JsonNode.Parse(Str(req, "strategy")), JsonObject)
        Catch ex As JsonException
            strategy = Nothing
        End Try
        Dim ticket = If(strategy Is Nothing, Nothing, TryCast(Key(strategy, "ticket"), JsonObject))
        Dim betType = If(ticket Is Nothing, "", Str(ticket, "betType"))
        If betType = "" Then Return Refuse("forbidden", "買い方の中身を読めません（馬券の種類がありません）。")
        ' Stored compact, so the same strategy sent with other spacing is still the same.
        Dim text = strategy.ToJsonString(Compact)
        Dim sha = HashOf(text)
        Dim same = _data.Posts.FirstOrDefault(Function(p) Not p.Deleted AndAlso p.HardwareId = who AndAlso p.StrategySha256 = sha)
        If same IsNot Nothing Then
            Return Refuse("duplicate", $"この買い方は、もう投稿しています（「{same.Title}」）。").Add2("id", same.Id)
        End If
        If PostsLast24h(who, now) >= PostsPerDay Then Return Refuse("limit", "")
        Dim post As New StoredPost With {
            .Id = _data.NextId, .HardwareId = who, .Title = title, .Description = description, .BetType = betType,
            .Visibility = visibility, .CreatedAt = now, .UpdatedAt = now, .Strategy = text, .StrategySha256 = sha}
        _data.NextId += 1
        _data.Posts.Add(post)
        Save()
        Return Ok().Add2("id", post.Id)
    End Function

    Private Function ReportPost(p As StoredPost, who As String, reason As String, now As DateTimeOffset) As JsonObject
        If p.HardwareId = who Then Return Refuse("forbidden", "自分の投稿は通報できません。")
        If reason = "" OrElse reason.Length > 500 Then Return Refuse("forbidden", "理由を500文字までで書いてください。")
        If p.Reports.Any(Function(r) r.HardwareId = who) Then
            Return Ok().Add2("message", "この投稿の通報は、もう受け付けています。")
        End If
        p.Reports.Add(New Report With {.HardwareId = who, .Reason = reason, .At = now})
        If p.Reports.Count >= ReportsToHide AndAlso Not p.Hidden Then
            p.Hidden = True
            p.HiddenReason = "通報が重なったため、運営が確かめるあいだ隠しています。"
        End If
        Save()
        Return Ok().Add2("message", "通報を受け付けました。運営が確かめます。")
    End Function

    ''' <summary>"" when the texts may be posted, otherwise why not.</summary>
    Private Shared Function CheckText(title As String, description As String, visibility As String) As String
        If title = "" Then Return "名前を入れてください。"
        If title.Length > 40 Then Return "名前は40文字までです。"
        If description = "" Then Return "説明を入れてください。"
        If description.Length > 1000 Then Return "説明は1000文字までです。"
        If visibility <> "public" AndAlso visibility <> "private" Then Return "公開か非公開かを選んでください。"
        Return ""
    End Function

    ''' <summary>The post as the client sees it. Others' private posts never carry their strategy.</summary>
    Private Function PostJson(p As StoredPost, who As String, now As DateTimeOffset, withStrategy As Boolean) As JsonObject
        Dim mine = p.HardwareId = who
        Dim show = withStrategy AndAlso (mine OrElse p.Visibility = "public")
        Return New JsonObject From {
            {"id", p.Id}, {"title", p.Title}, {"description", p.Description}, {"nickname", NicknameOf(p.HardwareId)},
            {"betType", p.BetType}, {"visibility", p.Visibility}, {"downloads", p.Downloads.Count},
            {"recentDownloads", RecentCount(p, now)}, {"createdAt", Stamp(p.CreatedAt)}, {"updatedAt", Stamp(p.UpdatedAt)},
            {"mine", mine}, {"status", If(p.Hidden, "hidden", "")}, {"hiddenReason", If(mine, p.HiddenReason, "")},
            {"strategy", If(show, p.Strategy, "")}, {"strategySha256", If(show, p.StrategySha256, "")}}
    End Function

    Private Function Find(id As Integer, who As String) As StoredPost
        Return _data.Posts.FirstOrDefault(Function(p) p.Id = id AndAlso Not p.Deleted AndAlso (Not p.Hidden OrElse p.HardwareId = who))
    End Function

    Private Function NicknameOf(who As String) As String
        Dim name As String = Nothing
        Return If(_data.Nicknames.TryGetValue(who, name), name, "")
    End Function

    Private Function PostsLast24h(who As String, now As DateTimeOffset) As Integer
        Return _data.Posts.Where(Function(p) p.HardwareId = who AndAlso p.CreatedAt > now.AddHours(-24)).Count()
    End Function

    Private Shared Function RecentCount(p As StoredPost, now As DateTimeOffset) As Integer
        Return p.Downloads.Where(Function(d) d.At > now.AddDays(-RecentDays)).Count()
    End Function

    Private Sub Save()
        Dim temp = _file & ".tmp"
        File.WriteAllText(temp, JsonSerializer.Serialize(_data, FileOptions), New UTF8Encoding(False))
        If File.Exists(_file) Then File.Delete(_file)
        File.Move(temp, _file)
    End Sub

    Private Shared Function Ok() As JsonObject
        Return New JsonObject From {{"status", "ok"}}
    End Function

    Private Shared Function Refuse(status As String, message As String) As JsonObject
        Dim o As New JsonObject From {{"status", status}}
        If message <> "" Then o("message") = message
        Return o
    End Function

    Private Shared Function Stamp(t As DateTimeOffset) As String
        Return t.ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function HashOf(text As String) As String
        Using h = SHA256.Create()
            Return String.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>A property looked up without regard to case.</summary>
    Private Shared Function Key(o As JsonObject, name As String) As JsonNode
        Return o.FirstOrDefault(Function(kv) String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase)).Value
    End Function

    Private Shared Function Str(o As JsonObject, name As String) As String
        Dim n = Key(o, name)
        Return If(n IsNot Nothing AndAlso n.GetValueKind() = JsonValueKind.String, n.GetValue(Of String)(), "")
    End Function

    Private Shared Function Int(o As JsonObject, name As String) As Integer
        Dim n = Key(o, name)
        Dim v As Integer
        Return If(n IsNot Nothing AndAlso n.GetValueKind() = JsonValueKind.Number AndAlso Integer.TryParse(n.ToJsonString(), v), v, 0)
    End Function
End Class

Friend Module JsonObjectExtensions
    ''' <summary>Adds a property and returns the object, so replies read as one expression.</summary>
    <Runtime.CompilerServices.Extension>
    Friend Function Add2(o As JsonObject, name As String, value As JsonNode) As JsonObject
        o(name) = value
        Return o
    End Function
End Module
