Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports LanlaVo.Core.Jra

''' <summary>The site's pages, cut down to the parts the parsers read.</summary>
Public Class JraParsersTests
    ''' <summary>
    ''' R11 matches the race number in RacePage's header. FetchedAt is expected to be copied onto
    ''' each odds snapshot.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2024, 4, 6)
    Private Shared ReadOnly R11 As New RaceKey(Day, 6, 11)
    Private Shared ReadOnly FetchedAt As New Date(2024, 4, 6, 14, 5, 30)

    ''' <summary>
    ''' DisableFormatting serializes without added indentation or line breaks, so the parsers see
    ''' the markup exactly as written.
    ''' </summary>
    Private Shared Function Html(x As XElement) As String
        Return x.ToString(SaveOptions.DisableFormatting)
    End Function

    ''' <summary>Header shared by odds and result pages (3回中山4日 11R), then the body.</summary>
    Private Shared Function RacePage(refresh As String, body As String) As String
        ' Header parts the parsers read: the date and meeting title, the race number from an image
        ' alt, the race name, start time, course, and the refresh line. The refresh line carries
        ' the refresh text passed in, which sets the odds page state.
        Dim head = <div>
                       <div class="cell date">2024年4月6日（土曜） 3回中山4日</div>
                       <div class="race_number"><img src="n.png" alt="11レース"/></div>
                       <h2><span class="txt"><span class="race_name">アーリントンカップ</span></span></h2>
                       <div class="cell time">発走時刻：<strong>15時40分</strong></div>
                       <div class="cell course"><span class="cap">コース：</span>1,600<span class="unit">メートル</span><span class="detail">（芝・右 外）</span></div>
                       <div class="refresh_line">オッズ <strong><%= refresh %></strong></div>
                   </div>
        ' The header comes before the body, so every odds and result page shares the same race
        ' identity.
        Return "<html><body>" & Html(head) & body & "</body></html>"
    End Function

    ''' <summary>
    ''' Flattens a snapshot into "key:value" pairs in the order Values enumerates them, so the
    ''' expected strings also check ordering.
    ''' </summary>
    Private Shared Function Odds(snap As OddsSnapshot) As String
        Return String.Join(" ", snap.Values.Select(Function(kv) $"{kv.Key}:{kv.Value}"))
    End Function

    <Fact>
    Public Sub VenueListKeepsTheDaysKnownVenuesFirstKeyEachInPlaceOrder()
        Dim page = <html><body><h1>JRA 開催選択</h1>
                       <a onclick="doAction('/JRADB/accessS.html','pw01srl10092024020420240406/1B')">阪神</a>
                       <a onclick="doAction('/JRADB/accessD.html','pw01drl10062024030420240406/F3')">中山</a>
                       <a onclick="doAction('/JRADB/accessS.html','pw01srl10062024030420240406/2C')">中山</a>
                       <a onclick="doAction('/JRADB/accessD.html','pw01drl10032024010220240407/A0')">福島</a>
                       <a onclick="doAction('/JRADB/accessD.html','pw01drl10112024010220240406/A1')">?</a>
                   </body></html>
        ' Five links give two entries. The repeated venue name collapses into one entry, and the
        ' other links are not kept.
        Dim list = JraParsers.ParseVenues(Html(page), Day)

        Assert.Equal({6, 9}, list.Select(Function(e) e.Venue.PlaceCode))
        Dim nakayama = list(0)
        ' The key from the first of the two links with the same venue name is kept, and that entry
        ' is not marked FromResults.
        Assert.Equal("pw01drl10062024030420240406/F3", nakayama.Key)
        Assert.False(nakayama.FromResults)
        ' The title is the full meeting title even though the link text is only the venue name.
        Assert.Equal("3回中山4日", nakayama.Venue.Title)
        Assert.Equal(Day, nakayama.Venue.RaceDate)
        Assert.True(list(1).FromResults)
    End Sub

    ''' <summary>
    ''' Row 1 uses the span course layout and has a result link. Row 2 has a dash time and separate
    ''' course cells. Row 11 has a struck-out time, a grade image, a WIN5 leg, a change flag and an
    ''' odds link. Row 12 has a long grade alt and 中止. The last row has no race number. Race 11's
    ''' change notes sit in a separate div.
    ''' </summary>
    Private Shared Function SchedulePage() As String
        Dim page = <html><body>
                       <h2>2024年4月6日（土曜） 3回中山4日</h2>
                       <table class="basic">
                           <tr><th scope="col" class="race_num">レース</th><th scope="col" class="race_name">レース名</th></tr>
                           <tr><th class="race_num"><img src="1.png" alt="1レース"/></th>
                               <td class="time">10時05分</td>
                               <td class="race_name">3歳未勝利</td>
                               <td class="dist"><span class="course">ダート</span><span class="dist">1,200</span>m<span class="num">16</span>頭</td>
                               <td class="result"><a onclick="doAction('/JRADB/accessS.html','pw01sde1006202403042024040601/8E')">結果</a></td></tr>
                           <tr><th class="race_num"><img src="2.png" alt="2レース"/></th>
                               <td class="time">-</td>
                               <td class="race_name">3歳未勝利</td>
                               <td class="course">芝</td><td class="dist">2,000</td><td class="num">14</td></tr>
                           <tr><th class="race_num"><img src="11.png" alt="11レース"/></th>
                               <td class="time"><del>15時35分</del> 15時40分</td>
                               <td class="race_name"><div class="race_name"><div class="main">アーリントンカップ<img src="g.png" alt="ＧⅡ"/></div><div class="race_classification">3歳オープン</div></div></td>
                               <td class="win5"><img src="w5.png" alt="ウインファイヴ 3 レース目"/></td>
                               <td class="dist"><span class="course">芝</span><span class="dist">1,600</span>m<span class="num">16</span>頭</td>
                               <td class="change">有</td>
                               <td class="odds"><a onclick="doAction('/JRADB/accessO.html','pw151ou1006202403041120240406Z/9D')">オッズ</a></td></tr>
                           <tr><th class="race_num"><img src="12.png" alt="12レース"/></th>
                               <td class="time">16時10分</td>
                               <td class="race_name"><div><div>春雷ステークス<img src="l.png" alt="リステッド競走"/></div><div>オープン</div></div></td>
                               <td class="result">中止</td></tr>
                           <tr><td class="race_name">合計</td></tr>
                       </table>
                       <div id="change_20240406_11R"><ul>
                           <li><div class="cap">騎手変更</div>5番</li>
                           <li><div class="cap">出走取消</div>8番</li>
                           <li><div class="cap">騎手変更</div>9番</li>
                       </ul></div>
                   </body></html>
        Return Html(page)
    End Function

    <Fact>
    Public Sub RaceListReadsEachRowAndItsSaleState()
        ' Place code 6 and the day must match the page's header, otherwise ParseVenueSchedule
        ' throws.
        Dim s = JraParsers.ParseVenueSchedule(SchedulePage(), Day, 6)
        ' The totals row has no race number image, so it is not a race. That leaves four.
        Assert.Equal({1, 2, 11, 12}, s.Races.Select(Function(r) r.Key.RaceNo))
        Assert.Equal(4, s.Progress.RaceCount)
        Dim r1 = s.Races(0), r2 = s.Races(1), r11 = s.Races(2), r12 = s.Races(3)

        ' Time: the last time in the cell is the start; sale closes one minute before.
        Assert.Equal(Day.AddHours(15).AddMinutes(40), r11.StartTime)
        Assert.Equal(Day.AddHours(15).AddMinutes(39), r11.Deadline)
        Assert.True(r11.TimeKnown)
        Assert.Equal(Day.AddHours(10).AddMinutes(5), s.Progress.StartTimes(1))
        ' No readable time: a placeholder start that is its own deadline and is not reported.
        Assert.False(r2.TimeKnown)
        Assert.Equal(r2.StartTime, r2.Deadline)
        Assert.False(s.Progress.StartTimes.ContainsKey(2))

        ' Name, class, grade (full-width roman numeral folded; an alt over six characters is no grade),
        ' WIN5 leg, change note.
        Assert.Equal("アーリントンカップ", r11.RaceName)
        Assert.Equal("3歳オープン", r11.ClassName)
        ' The full-width "ＧⅡ" becomes "G2". Race 12's alt has seven characters, more than six, so
        ' its Grade is empty.
        Assert.Equal("G2", r11.Grade)
        Assert.Equal("3歳未勝利", r1.RaceName)
        Assert.Equal("春雷ステークス", r12.RaceName)
        Assert.Equal("", r12.Grade)
        ' The WIN5 leg comes from the number in the image alt. Races without that cell get 0.
        Assert.Equal(3, r11.Win5Leg)
        Assert.Equal(0, r1.Win5Leg)
        ' Notes are joined with "・" in first-seen order. The second "騎手変更" is not repeated.
        Assert.Equal("騎手変更・出走取消", r11.ChangeNote)

        ' Course: span layout and the older separate-cell layout.
        Assert.Equal("芝1600m", r11.Course)
        Assert.Equal(16, r11.HorseCount)
        Assert.Equal("芝2000m", r2.Course)
        Assert.Equal(14, r2.HorseCount)

        ' Sale state: odds key = on sale, result key = ended, neither = before sale, 中止 = cancelled.
        Assert.Equal("pw151ou1006202403041120240406Z/9D", s.OddsKeys(11))
        Assert.NotEqual(RaceSaleStatus.BeforeSale, r11.Status)
        Assert.Equal("pw01sde1006202403042024040601/8E", s.ResultKeys(1))
        Assert.Equal({1}, s.Progress.EndedRaces)
        Assert.NotEqual(RaceSaleStatus.BeforeSale, r1.Status)
        Assert.Equal(RaceSaleStatus.BeforeSale, r2.Status)
        Assert.Equal(RaceSaleStatus.Cancelled, r12.Status)
        Assert.Equal({12}, s.Progress.CancelledRaces)
        Assert.False(s.Progress.Cancelled)
    End Sub

    <Fact>
    Public Sub PagesOfAnotherDayVenueOrRaceAreRefused()
        ' A page without any venue link throws. So do a schedule checked against another venue or
        ' day, and race pages whose header names another race or venue.
        Assert.Throws(Of JraParseException)(Function() JraParsers.ParseVenues("<html>開催選択</html>", Day))
        Assert.Throws(Of JraParseException)(Function() JraParsers.ParseVenueSchedule(SchedulePage(), Day, 9))
        Assert.Throws(Of JraParseException)(Function() JraParsers.ParseVenueSchedule(SchedulePage(), Day.AddDays(1), 6))
        Dim page = RacePage("14時05分現在", WinPlaceBody())
        Assert.Throws(Of JraParseException)(Function() JraParsers.ParseWinPlace(page, New RaceKey(Day, 6, 10), FetchedAt))
        Assert.Throws(Of JraParseException)(Function() JraParsers.ParseRaceResult(page, New RaceKey(Day, 9, 11)))
    End Sub

    ''' <summary>
    ''' The 3連複 link appears twice with different keys, and only the first is expected to be kept.
    ''' The result link is given as an href. The bracket cell spans two rows, and horse 3 is
    ''' scratched.
    ''' </summary>
    Private Shared Function WinPlaceBody(Optional blankOdds As Boolean = False) As String
        Dim body = <div>
                       <a onclick="doAction('/JRADB/accessO.html','pw157ou1006202403041120240406Z/A1')">3連複</a>
                       <a onclick="doAction('/JRADB/accessO.html','pw154ou1006202403041120240406Z/B2')">馬連</a>
                       <a onclick="doAction('/JRADB/accessO.html','pw157ou1006202403041120240406Z/C3')">3連複</a>
                       <a href="/JRADB/accessS.html?CNAME=pw01sde1006202403041120240406/C7">結果</a>
                       <table class="basic narrow-xy tanpuku">
                           <tr><th scope="col" class="waku">枠</th><th scope="col" class="num">馬番</th></tr>
                           <tr><td class="waku" rowspan="2"><img src="w.png" alt="枠1"/></td><td class="num">1</td>
                               <td class="odds_tan">3.5</td>
                               <td class="odds_fuku"><span class="min">1.2</span>-<span class="max">1.5</span></td>
                               <td class="horse">アルファ</td><td class="age">牡3</td><td class="weight">57.0</td>
                               <td class="jockey">騎手A</td><td class="trainer">調教師A</td><td class="h_weight">480<span>(+4)</span></td></tr>
                           <tr><td class="num">2</td><td class="odds_tan">12.0</td>
                               <td class="odds_fuku"><span class="min">3.0</span>-<span class="max">4.5</span></td>
                               <td class="horse">ブラボー</td><td class="weight">55</td><td class="h_weight">452<span>(-2)</span></td></tr>
                           <tr><td class="waku"><img src="w.png" alt="枠2"/></td><td class="num">3</td>
                               <td class="odds_tan">取消</td><td class="horse">チャーリー</td></tr>
                       </table>
                   </div>
        ' Before sale the horses are listed but every odds cell shows a dash.
        If blankOdds Then Return Regex.Replace(Html(body), "(class=""odds_(tan|fuku)"">).*?</td>", "$1-</td>")
        Return Html(body)
    End Function

    <Fact>
    Public Sub WinPlacePageReadsHorsesOddsAndLinks()
        Dim res = JraParsers.ParseWinPlace(RacePage("14時05分現在", WinPlaceBody()), R11, FetchedAt)

        Assert.Equal(Day.AddHours(15).AddMinutes(40), res.StartTime.Value)
        Assert.Equal("アーリントンカップ", res.RaceName)
        Assert.Equal("芝1600m", res.Course)
        ' Only Quinella and Trio have links, each keyed by its first key.
        Assert.Equal("pw157ou1006202403041120240406Z/A1", res.TypeKeys(BetType.Trio))
        Assert.Equal(New BetType() {BetType.Quinella, BetType.Trio}, res.TypeKeys.Keys.OrderBy(Function(b) b).ToArray())
        Assert.Equal("pw01sde1006202403041120240406/C7", res.ResultKey)

        Assert.Equal({1, 2, 3}, res.Horses.Select(Function(h) h.Number))
        Dim h1 = res.Horses(0), h2 = res.Horses(1), h3 = res.Horses(2)
        ' The bracket cell spans two rows, so horse 2 takes bracket 1.
        Assert.Equal({1, 1, 2}, res.Horses.Select(Function(h) h.Bracket))
        Assert.Equal("アルファ", h1.Name)
        Assert.Equal("騎手A", h1.Jockey)
        ' Horse 2's row lacks the age, jockey and trainer cells, yet its weight and body-weight
        ' change are still read. This shows cells are found by class, not by position.
        Assert.Equal(57.0, h1.Burden)
        Assert.Equal(480, h1.BodyWeight)
        Assert.Equal("+4", h1.BodyWeightDiff)
        Assert.Equal("-2", h2.BodyWeightDiff)
        Assert.True(h3.Scratched)
        Assert.Equal("取消", h3.Note)
        Assert.False(h1.Scratched)

        Dim win = res.Snapshots.Single(Function(x) x.BetType = BetType.Win)
        Dim place = res.Snapshots.Single(Function(x) x.BetType = BetType.Place)
        ' Scratched horse 3 still appears in both snapshots with "-". Place odds keep the
        ' "min-max" range as text.
        Assert.Equal("1:3.5 2:12.0 3:-", Odds(win))
        Assert.Equal("1:1.2-1.5 2:3.0-4.5 3:-", Odds(place))
        Assert.Equal(FetchedAt, win.FetchedAt)
    End Sub

    <Theory>
    <InlineData("14時05分現在", OddsPageState.Live, "14:05:00")>
    <InlineData("現在発売中", OddsPageState.Live, Nothing)>
    <InlineData("最終オッズ（15時40分）", OddsPageState.Final, Nothing)>
    <InlineData("", OddsPageState.Live, Nothing)>
    Public Sub RefreshLineGivesPageStateAndSiteTime(refresh As String, state As OddsPageState, siteTime As String)
        ' "HH時MM分現在" gives Live with that site time. "現在発売中" and an empty line give Live with no
        ' time. "最終オッズ" gives Final, and the time in its parentheses is not taken as the site
        ' time.
        Dim res = JraParsers.ParseWinPlace(RacePage(refresh, WinPlaceBody()), R11, FetchedAt)
        Assert.Equal(state, res.State)
        Assert.Equal(2, res.Snapshots.Count)
        ' CType(Nothing, TimeSpan?) keeps the If result nullable. Without it Nothing would become
        ' TimeSpan.Zero and never equal a missing site time.
        Dim expected = If(siteTime Is Nothing, CType(Nothing, TimeSpan?), TimeSpan.Parse(siteTime))
        For Each snap In res.Snapshots
            Assert.Equal(state, snap.State)
            Assert.Equal(expected, snap.SiteUpdatedAt)
        Next
    End Sub

    <Fact>
    Public Sub WinPlacePageWithoutOddsIsNoData()
        ' When every odds cell is "-" the page is NoData with no snapshots, but all three horses
        ' are still read.
        Dim blank = JraParsers.ParseWinPlace(RacePage("14時05分現在", WinPlaceBody(blankOdds:=True)), R11, FetchedAt)
        Assert.Equal(OddsPageState.NoData, blank.State)
        Assert.Empty(blank.Snapshots)
        Assert.Equal(3, blank.Horses.Count)

        ' A page without the horse table at all.
        Dim empty = JraParsers.ParseWinPlace(RacePage("14時05分現在", "<p>準備中</p>"), R11, FetchedAt)
        Assert.Equal(OddsPageState.NoData, empty.State)
        Assert.Empty(empty.Snapshots)
    End Sub

    ''' <summary>
    ''' The caption gives one number, from an image alt, a span or plain text. Each row header gives
    ''' the other number and the cell gives the odds. Unordered types are sorted (5 and 3 become
    ''' "3=5"), while the exacta keeps caption-first order ("5-3").
    ''' </summary>
    <Theory>
    <InlineData(BetType.BracketQuinella, "<img alt='枠3'/>", 3, "12.5", "3=3:12.5")>
    <InlineData(BetType.BracketQuinella, "<span class='waku5'>5</span>", 8, "40.1", "5=8:40.1")>
    <InlineData(BetType.Quinella, "5", 3, "8.1", "3=5:8.1")>
    <InlineData(BetType.Wide, "1", 2, "<span class='min'>1.5</span>-<span class='max'>2.0</span>", "1=2:1.5-2.0")>
    <InlineData(BetType.Exacta, "5", 3, "30.2", "5-3:30.2")>
    Public Sub PairPagesGiveOneKeyPerCell(bt As BetType, caption As String, other As Integer, cell As String, expected As String)
        ' Indexes the class list by CInt(bt) - 2, which relies on the four pair types holding
        ' consecutive values starting at 2 in this order.
        Dim cls = {"waku", "umaren", "wide", "umatan"}(CInt(bt) - 2)
        Dim table = $"<table class='basic {cls}'><caption>{caption}</caption><tr><th>{other}</th><td>{cell}</td></tr></table>"
        ' Single quotes in the built markup are swapped for double quotes before parsing.
        Dim res = JraParsers.ParseOdds(RacePage("14時05分現在", table.Replace("'", """")), R11, bt, FetchedAt)
        Assert.Equal(OddsPageState.Live, res.State)
        Dim snap = Assert.Single(res.Snapshots)
        Assert.Equal(bt, snap.BetType)
        Assert.Equal(expected, Odds(snap))
    End Sub

    <Fact>
    Public Sub PairCellsThatAreBlankSameOrOutOfRangeAreSkipped()
        ' Caption 1 gives "1=2" at 5.6. The blank cell is skipped, "取消" is kept as "-", and 1 with
        ' itself and 19 are skipped. The second table's caption is not a number, so nothing is
        ' read from it.
        Dim tables = "<table class='umaren'><caption>1</caption>" &
                     "<tr><th>2</th><td>5.6</td></tr><tr><th>3</th><td> </td></tr><tr><th>4</th><td>取消</td></tr>" &
                     "<tr><th>1</th><td>2.0</td></tr><tr><th>19</th><td>3.0</td></tr></table>" &
                     "<table class='umaren'><caption>軸</caption><tr><th>2</th><td>7.7</td></tr></table>"
        Dim res = JraParsers.ParseOdds(RacePage("14時05分現在", tables.Replace("'", """")), R11, BetType.Quinella, FetchedAt)
        Assert.Equal("1=2:5.6 1=4:-", Odds(res.Snapshots.Single()))
    End Sub

    <Fact>
    Public Sub TrioPageSortsEachTriple()
        ' Caption "5-9" with 2 gives "2=5=9", and the row for 5 repeats a number and is skipped.
        ' The full-width dash in "1－2" is read like "-". Output is ordered by number, so "1=2=3"
        ' comes first although its table is second.
        Dim tables = "<table class='basic fuku3'><caption>5-9</caption><tr><th>2</th><td>45.1</td></tr><tr><th>5</th><td>9.9</td></tr></table>" &
                     "<table class='basic fuku3'><caption>1－2</caption><tr><th>3</th><td>12.3</td></tr></table>"
        Dim res = JraParsers.ParseOdds(RacePage("14時05分現在", tables.Replace("'", """")), R11, BetType.Trio, FetchedAt)
        Assert.Equal("1=2=3:12.3 2=5=9:45.1", Odds(res.Snapshots.Single()))
    End Sub

    <Fact>
    Public Sub TrifectaPageKeepsFinishingOrder()
        ' Each block holds the 1st and 2nd horse numbers and a table whose rows give the 3rd horse
        ' and the odds.
        Dim block = Function(a As Integer, b As Integer, rows As String) _
            $"<div class='b'><div><span>1着</span></div><div class='num'>{a}</div><div><span>2着</span></div>" &
            $"<div class='num'>{b}</div><table class='basic tan3'>{rows}</table></div>"
        ' 3-1-2 is kept. 3-1-3 repeats horse 3, and the second block has 4 for both 1st and 2nd,
        ' so both yield nothing.
        Dim body = block(3, 1, "<tr><th>2</th><td>101.5</td></tr><tr><th>3</th><td>9.9</td></tr>") &
                   block(4, 4, "<tr><th>2</th><td>50.0</td></tr>")
        Dim res = JraParsers.ParseOdds(RacePage("14時05分現在", body.Replace("'", """")), R11, BetType.Trifecta, FetchedAt)
        Assert.Equal("3-1-2:101.5", Odds(res.Snapshots.Single()))
    End Sub

    Private Shared Function ResultBody(withPayouts As Boolean) As String
        ' The finish table has a non-breaking-space margin for the winner and a scratched horse
        ' whose place cell reads "取消".
        Dim finishers = <table class="basic narrow-xy striped">
                            <tr><th scope="col" class="place">着順</th><th scope="col" class="num">馬番</th></tr>
                            <tr><td class="place">1</td><td class="waku"><img alt="枠6"/></td><td class="num">12</td><td class="horse">アルファ</td>
                                <td class="jockey">騎手A</td><td class="time">1:33.5</td><td class="margin">&#160;</td><td class="pop">2</td></tr>
                            <tr><td class="place">2</td><td class="waku"><img alt="枠2"/></td><td class="num">3</td><td class="horse">ブラボー</td>
                                <td class="jockey">騎手B</td><td class="time">1:33.6</td><td class="margin">1/2</td><td class="pop">1</td></tr>
                            <tr><td class="place">取消</td><td class="waku"><img alt="枠3"/></td><td class="num">5</td><td class="horse">チャーリー</td></tr>
                        </table>
        ' Covers win and place, with two entries in one item, a wide line holding one number, a
        ' trio line without popularity, and a trifecta line.
        Dim payouts = <ul class="refund">
                          <li class="win"><div class="num">12</div><div class="yen">450<span class="unit">円</span></div><div class="pop">2番人気</div></li>
                          <li class="place"><div class="num">12</div><div class="yen">150<span>円</span></div><div class="pop">2番人気</div>
                              <div class="num">3</div><div class="yen">110<span>円</span></div><div class="pop">1番人気</div></li>
                          <li class="wide"><div class="num">3</div><div class="yen">300<span>円</span></div></li>
                          <li class="trio"><div class="num">12-3-7</div><div class="yen">1,230<span>円</span></div></li>
                          <li class="tierce"><div class="num">12-3-7</div><div class="yen">5,670<span>円</span></div><div class="pop">10番人気</div></li>
                      </ul>
        ' Leaving out the payout list gives the case where ParseRaceResult returns Nothing.
        Return Html(finishers) & If(withPayouts, Html(payouts), "")
    End Function

    <Fact>
    Public Sub ResultPageReadsFinishersReturnedHorsesAndPayouts()
        Dim res = JraParsers.ParseRaceResult(RacePage("確定", ResultBody(True)), R11)
        Assert.True(res.IsDetailed)
        Assert.Equal({"1:12", "2:3", "取消:5"}, res.Finishers.Select(Function(f) $"{f.Position}:{f.Number}"))
        Dim first = res.Finishers(0)
        Assert.Equal(6, first.Bracket)
        Assert.Equal("アルファ", first.Name)
        Assert.Equal("騎手A", first.Jockey)
        Assert.Equal("1:33.5", first.Time)
        ' A margin that is only a non-breaking space reads as empty.
        Assert.Equal("", first.Margin)
        Assert.Equal(2, first.Popularity)
        ' The horse with "取消" in the place column is listed in ReturnedNumbers.
        Assert.Equal({5}, res.ReturnedNumbers)

        ' Unordered kinds are sorted, ordered kinds are kept, a line of the wrong size is dropped.
        Assert.Equal({"Win 12 450 2", "Place 12 150 2", "Place 3 110 1", "Trio 3=7=12 1230 0", "Trifecta 12-3-7 5670 10"},
                     res.Payouts.Select(Function(p) $"{p.BetType} {p.Combination} {p.PayoutYen} {p.Popularity}"))
    End Sub

    <Fact>
    Public Sub ResultPageWithoutPayoutsIsPending()
        ' With finishers but no payout list, the result is Nothing rather than a partial result.
        Assert.Null(JraParsers.ParseRaceResult(RacePage("確定", ResultBody(False)), R11))
    End Sub
End Class
