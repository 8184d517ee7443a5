Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports LanlaVo.Core.Strategies

Public Class BoardClientTests
    ''' <summary>
    ''' One shared HttpClient is used by every test in the class.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient()
    Private Shared ReadOnly None As CancellationToken = CancellationToken.None
    ''' <summary>
    ''' Two BoardAuth values with different first arguments act as two separate people. This is what
    ''' the ownership checks (Mine, edit, delete, report) rely on.
    ''' </summary>
    Private Shared ReadOnly Poster As New BoardAuth("hw-poster", "", "1.0.0")
    Private Shared ReadOnly Reader As New BoardAuth("hw-reader", "", "1.0.0")

    ''' <summary>
    ''' Builds a strategy with one horse set chosen by popularity rank and a box ticket over that
    ''' set. Names differ by bet type, so two calls with different types give different strategies.
    ''' </summary>
    Private Shared Function Boxed(betType As String, ParamArray ranks As Integer()) As PurchaseStrategy
        Dim s As New PurchaseStrategy With {.Name = betType & "の人気box", .Summary = "人気の馬をboxで"}
        s.HorseSets.Add(New StrategyHorseSet With {.Id = "top", .Selector = "popularity", .Ranks = ranks.ToList()})
        s.Ticket = New StrategyTicket With {.BetType = betType, .Structure = "box", .Columns = New List(Of String) From {"top"}}
        Return s
    End Function

    <Fact>
    Public Async Function BoardJobAgainstTheStandIn() As Task
        ' A fresh temporary folder is handed to the server for its data, so each run starts with
        ' no posts or nicknames. It is deleted at the end.
        Dim dir = Path.Combine(Path.GetTempPath(), "board-test-" & Guid.NewGuid().ToString("N"))
        Dim url = LanlaVo.Stubs.StubServer.Start("board", 0, dir)
        Dim trio = Boxed("3連複", 1, 2, 3)
        ' Precondition: the strategy posted below passes StrategyValidator.
        Assert.Empty(StrategyValidator.Validate(trio))

        ' Header: no nickname yet, so posting asks for one first.
        Dim meRes = Await BoardClient.MeAsync(Http, Poster, None, url)
        ' The steps run in order and share the server's state. Each later check depends on the
        ' posts, nicknames and download counts created before it.
        Assert.True(meRes.Ok AndAlso meRes.CanPost, meRes.Message)
        Assert.Equal("", meRes.Nickname)
        ' Posting and an unacceptable nickname both come back with the status "nickname" until a
        ' valid one is set.
        Assert.Equal("nickname", (Await BoardClient.PostAsync(Http, Poster, "t", "d", True, trio, None, url)).Status)
        Assert.Equal("nickname", (Await BoardClient.SetNicknameAsync(Http, Poster, "x", None, url)).Status)
        ' A nickname with surrounding spaces is accepted and stored trimmed, as the later MeAsync
        ' shows. The same name is then "taken" for the other person.
        Assert.True((Await BoardClient.SetNicknameAsync(Http, Poster, " 投稿する人 ", None, url)).Ok)
        Assert.Equal("taken", (Await BoardClient.SetNicknameAsync(Http, Reader, "投稿する人", None, url)).Status)
        Assert.True((Await BoardClient.SetNicknameAsync(Http, Reader, "見る人", None, url)).Ok)
        meRes = Await BoardClient.MeAsync(Http, Poster, None, url)
        Assert.Equal("投稿する人", meRes.Nickname)

        ' 投稿する: an empty title is refused; the same strategy twice gives the existing id.
        Assert.False((Await BoardClient.PostAsync(Http, Poster, "  ", "説明", True, trio, None, url)).Ok)
        Dim posted = Await BoardClient.PostAsync(Http, Poster, "人気3頭", "上位3頭のbox", True, trio, None, url)
        Assert.True(posted.Ok, posted.Message)
        ' Posting an identical strategy again returns "duplicate" with the id of the existing
        ' post.
        Dim dup = Await BoardClient.PostAsync(Http, Poster, "もう一度", "同じ", True, trio, None, url)
        Assert.Equal("duplicate", dup.Status)
        Assert.Equal(posted.Id, dup.Id)
        Dim hidden = Await BoardClient.PostAsync(Http, Poster, "ひみつ", "説明だけ", False, Boxed("単勝", 1), None, url)
        Assert.True(hidden.Ok, hidden.Message)
        ' Only the two accepted posts count toward PostsLast24h. The refused and duplicate
        ' attempts do not.
        Assert.Equal(2, (Await BoardClient.MeAsync(Http, Poster, None, url)).PostsLast24h)

        ' List as another person: the private post comes without its strategy; filter and search.
        Dim list = Await BoardClient.ListAsync(Http, Reader, BoardSort.Newest, "", False, "", 0, None, url)
        ' Newest sort puts the later private post first.
        Assert.Equal({hidden.Id, posted.Id}, list.Posts.Select(Function(p) p.Id).ToArray())
        Assert.False(list.HasMore)
        Assert.True(list.Posts.All(Function(p) Not p.Mine AndAlso p.Nickname = "投稿する人"))
        ' Another person sees a private post listed but with an empty StrategyJson.
        Assert.Equal("", list.Posts(0).StrategyJson)
        Assert.False(list.Posts(0).IsPublic)
        ' Filtering by bet type and searching text each narrow the list. "上位" matches only the
        ' first post's description.
        Assert.Equal({hidden.Id}, (Await BoardClient.ListAsync(Http, Reader, BoardSort.Newest, "単勝", False, "", 0, None, url)).Posts.Select(Function(p) p.Id).ToArray())
        Assert.Equal({posted.Id}, (Await BoardClient.ListAsync(Http, Reader, BoardSort.Newest, "", False, "上位", 0, None, url)).Posts.Select(Function(p) p.Id).ToArray())
        ' With the fifth argument True the list is limited to the caller's own posts. The reader
        ' has none, while the poster later gets back their own.
        Assert.Empty((Await BoardClient.ListAsync(Http, Reader, BoardSort.Newest, "", True, "", 0, None, url)).Posts)

        ' Detail and 取り込む, as ShowDetail and ImportAsync read them.
        Dim detail = Await BoardClient.GetAsync(Http, Reader, posted.Id, None, url)
        Assert.Equal("3連複", detail.Post.BetType)
        ' The detail JSON must parse into a strategy with no problems. It arrives with Mode Off.
        Dim parsed = StrategyShare.Parse(detail.Post.StrategyJson, Date.Now)
        Assert.True(parsed.Ok, parsed.Message)
        Assert.Empty(parsed.Problems)
        Assert.Equal(StrategyMode.Off, parsed.Strategy.Mode)
        ' Repeated downloads by the same person count once, and the poster's own download adds
        ' nothing. A private post cannot be downloaded by someone else.
        For i = 1 To 2
            Dim dl = Await BoardClient.DownloadAsync(Http, Reader, posted.Id, None, url)
            Assert.Equal(1, dl.Post.Downloads)
            Assert.Equal(1, dl.Post.RecentDownloads)
        Next
        Assert.Equal(1, (Await BoardClient.DownloadAsync(Http, Poster, posted.Id, None, url)).Post.Downloads)
        Assert.False((Await BoardClient.DownloadAsync(Http, Reader, hidden.Id, None, url)).Ok)
        ' With the only download, the public post leads both the Downloads and Recent sorts.
        For Each sort In {BoardSort.Downloads, BoardSort.Recent}
            Assert.Equal(posted.Id, (Await BoardClient.ListAsync(Http, Reader, sort, "", False, "", 0, None, url)).Posts(0).Id)
        Next

        ' 直す, 通報, 削除.
        Assert.False((Await BoardClient.UpdateAsync(Http, Reader, posted.Id, "横取り", "x", True, None, url)).Ok)
        Assert.True((Await BoardClient.UpdateAsync(Http, Poster, hidden.Id, "公開にした", "説明", True, None, url)).Ok)
        Assert.True((Await BoardClient.GetAsync(Http, Reader, hidden.Id, None, url)).Post.IsPublic)
        ' Reporting works only on someone else's post and returns a message. Deleting works only
        ' for the owner, after which GetAsync reports "not_found".
        Dim report = Await BoardClient.ReportAsync(Http, Reader, posted.Id, "説明と中身がちがう", None, url)
        Assert.True(report.Ok AndAlso report.Message <> "", report.Message)
        Assert.False((Await BoardClient.ReportAsync(Http, Poster, posted.Id, "自分", None, url)).Ok)
        Assert.False((Await BoardClient.DeleteAsync(Http, Reader, posted.Id, None, url)).Ok)
        Assert.True((Await BoardClient.DeleteAsync(Http, Poster, posted.Id, None, url)).Ok)
        Assert.Equal("not_found", (Await BoardClient.GetAsync(Http, Reader, posted.Id, None, url)).Status)
        Assert.Equal({hidden.Id}, (Await BoardClient.ListAsync(Http, Poster, BoardSort.Newest, "", True, "", 0, None, url)).Posts.Select(Function(p) p.Id).ToArray())
        ' Removes the data folder handed to the server at the start.
        Directory.Delete(dir, True)
    End Function

    <Theory>
    <InlineData("license", "ライセンス")>
    <InlineData("forbidden", "できません")>
    <InlineData("not_found", "見つかりません")>
    <InlineData("nickname", "ニックネーム")>
    <InlineData("taken", "ほかの方")>
    <InlineData("limit", "上限")>
    Public Sub StatusWordsWithoutMessageGetTheirText(status As String, part As String)
        ' The reply has a status but no message, so the client supplies its own text for that
        ' status.
        Dim r = BoardClient.ParseResponse("{""status"":""" & status & """}")
        Assert.False(r.Ok)
        Assert.Equal(status, r.Status)
        Assert.Contains(part, r.Message)
    End Sub

    <Fact>
    Public Sub DuplicateKeepsItsMessageAndTheExistingId()
        ' For "duplicate" the server's message and id are kept as sent.
        Dim r = BoardClient.ParseResponse("{""status"":""duplicate"",""id"":7,""message"":""もう投稿しています""}")
        Assert.Equal("duplicate", r.Status)
        Assert.Equal(7, r.Id)
        Assert.Equal("もう投稿しています", r.Message)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("not json")>
    <InlineData("[1,2]")>
    <InlineData("{""posts"":[]}")>
    Public Sub ReplyThatIsNotAnObjectWithStatusIsAnError(body As String)
        ' Empty text, non-JSON, a JSON array, and an object without a status all become the
        ' "error" status with some message.
        Dim r = BoardClient.ParseResponse(body)
        Assert.Equal("error", r.Status)
        Assert.NotEqual("", r.Message)
    End Sub

    <Fact>
    Public Sub StrategyIsReadOnlyAsAString()
        ' The array holds three elements: a post whose strategy is a JSON string, a post whose
        ' fields have the wrong JSON types, and a bare number. The number is skipped, so two posts
        ' are read.
        Dim r = BoardClient.ParseResponse(
            "{""status"":""ok"",""posts"":[" &
            "{""id"":1,""strategy"":""{\""ticket\"":{}}"",""visibility"":""private"",""mine"":true,""downloads"":3}," &
            "{""id"":2,""strategy"":{""ticket"":{}},""visibility"":""odd"",""mine"":""true"",""downloads"":""3""}," &
            "5]}")
        Assert.Equal(2, r.Posts.Count)
        Assert.Equal("{""ticket"":{}}", r.Posts(0).StrategyJson)
        ' Only "private" makes a post non-public. The unknown value "odd" reads as public.
        Assert.False(r.Posts(0).IsPublic)
        Assert.True(r.Posts(0).Mine)
        Assert.Equal(3, r.Posts(0).Downloads)
        ' An object where a string belongs, a string for a boolean or a number: all read as empty.
        Assert.Equal("", r.Posts(1).StrategyJson)
        Assert.True(r.Posts(1).IsPublic)
        Assert.False(r.Posts(1).Mine)
        Assert.Equal(0, r.Posts(1).Downloads)
    End Sub

    ''' <summary>Answers every request with one HTTP status and body.</summary>
    Private NotInheritable Class FixedSite
        Implements LanlaVo.Stubs.IStubSite
        ''' <summary>
        ''' The status code and body are set per test through the object initializer.
        ''' </summary>
        Public Code As Integer
        Public Body As String = ""
        Public Sub Handle(ctx As HttpListenerContext) Implements LanlaVo.Stubs.IStubSite.Handle
            ' Reads the request body before sending the fixed response.
            LanlaVo.Stubs.StubServer.ReadBody(ctx)
            LanlaVo.Stubs.StubServer.Send(ctx, Code, "application/json", Text.Encoding.UTF8.GetBytes(Body))
        End Sub
    End Class

    <Theory>
    <InlineData(404, "準備中")>
    <InlineData(500, "（500）")>
    <InlineData(403, "（403）")>
    Public Async Function HttpFailuresAreErrorsWithTheirText(code As Integer, part As String) As Task
        ' The body says "ok", but a non-success HTTP code still makes the result "error". 404 gets
        ' its own wording, while other codes show the number in parentheses.
        Dim url = LanlaVo.Stubs.StubServer.Serve(New FixedSite With {.Code = code, .Body = "{""status"":""ok""}"}, 0)
        Dim r = Await BoardClient.MeAsync(Http, Poster, None, url)
        Assert.Equal("error", r.Status)
        Assert.Contains(part, r.Message)
    End Function

    <Fact>
    Public Async Function NobodyListeningIsOffline() As Task
        ' FreePort gives a port with nothing listening on it, so the request cannot connect and
        ' the result is "offline".
        Dim r = Await BoardClient.MeAsync(Http, Poster, None, $"http://127.0.0.1:{LanlaVo.Stubs.StubServer.FreePort()}/")
        Assert.Equal("offline", r.Status)
    End Function
End Class
