' Turns already-decoded HTML from the JRA website into model objects: the venue list for a day, a
' venue's race schedule, odds pages for each bet type, and race result pages. The schedule, odds
' and result parsers first check that the page heading names the expected date, venue and, for
' race pages, race number, and they throw JraParseException when the heading is missing or
' differs. The odds parsers share one path. StartResult reads the header, the bet-type link keys
' and the refresh line into an OddsFetchResult and a site update time. A loop specific to the bet
' type then fills a dictionary keyed by combination, and Finish turns the non-empty dictionaries
' into snapshots and settles the page state, with ParseOdds choosing the loop from the bet type.
' All matching goes through the module-level regular expressions and the helpers StripTags, Cell
' and ToInt; the module's fields are all ReadOnly regex instances.
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models

Namespace Jra

    ''' <summary>
    ''' JRA 公式サイト（www.jra.go.jp）の HTML を解析する。
    ''' サイトの文言・構造に依存するためすべて正規表現で書く。サイトが改修されて
    ''' 想定外の HTML が返ってきた場合は推測値を返さず <see cref="JraParseException"/>
    ''' を投げる。発売中だが未掲載の券種（ページがない）は想定内なので例外ではなく
    ''' NoData 状態の空結果を返す。
    ''' </summary>
    ''' <remarks>
    ''' サイトは Shift_JIS だがフェッチャー側で既に文字列化されている前提で処理する。
    ''' </remarks>
    Public Module JraParsers

        ''' <summary>
        ''' Singleline lets .*? run across line breaks, because rows and cells in the site's markup
        ''' span several lines. IgnoreCase accepts tag names in either case, and Compiled suits
        ''' patterns that are reused on every page.
        ''' </summary>
        Private Const Opt As RegexOptions =
            RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.Singleline

        ''' <summary>
        ''' Used only by StripTags; the character class stops at the first &gt;, so each tag is
        ''' removed in one piece.
        ''' </summary>
        Private ReadOnly TagRe As New Regex("<[^>]+>", Opt)
        ''' <summary>
        ''' Collapses any run of whitespace, line breaks included, into one space inside StripTags.
        ''' </summary>
        Private ReadOnly SpaceRe As New Regex("\s+", Opt)
        ''' <summary>
        ''' The lazy .*? ends each match at the nearest &lt;/tr&gt;, so every row is captured
        ''' separately; the row group holds only the inner HTML.
        ''' </summary>
        Private ReadOnly RowRe As New Regex("<tr[^>]*>(?<row>.*?)</tr>", Opt)
        ''' <summary>
        ''' Applied to the time cell of the race list, where the last match in the cell is used,
        ''' e.g. hour 15 and minute 40 give 15:40.
        ''' </summary>
        Private ReadOnly TimeRe As New Regex("(?<h>\d{1,2})\s*時\s*(?<m>\d{1,2})\s*分", Opt)

        ''' 開催選択セレクトの中身から、対象日の場だけを抜き出す
        ''' （セレクトには別日の開催も混ざる。過去の日付も残っている）。
        Private ReadOnly VenueKeyRe As New Regex(
            "'(?<key>pw01(?<kind>d|s)rl\d{2}(?<place>\d{2})(?<year>\d{4})(?<kai>\d{2})(?<nichi>\d{2})(?<date>\d{8})/[0-9A-Za-z]{2})'", Opt)
        ''' レース一覧／移動バーの「1R」などは alt="1レース"。数字+レースの形なら
        ''' 馬番（「全馬連勝票数：12345票」など）と確実に区別できる。
        Private ReadOnly RaceNoAltRe As New Regex("alt=""(?<n>\d{1,2})\s*レース", Opt)
        ''' 単複オッズのリンクキー。
        Private ReadOnly OddsKeyRe As New Regex("'(?<key>pw151ou[0-9A-Za-z]+/[0-9A-Za-z]{2})'", Opt)
        ''' 結果ページへのリンクキー。
        Private ReadOnly ResultKeyRe As New Regex("(?<key>pw01sde[0-9A-Za-z]+/[0-9A-Za-z]{2})", Opt)
        ''' 一覧の「レース」列は div を二つ重ねる（<div class="race_name"><div width="N">
        ''' <img alt="アーリントンカップ"/></div><div class="race_classification">G2</div></div>）。
        Private ReadOnly RaceNameDivRe As New Regex(
            "<div[^>]*>\s*<div(?<attr>[^>]*)>(?<a>.*?)</div>\s*<div[^>]*>(?<b>.*?)</div>", Opt)
        ''' <summary>
        ''' Inside the change block that ChangeCaption cuts out, each div whose class attribute is
        ''' exactly cap yields one change label.
        ''' </summary>
        Private ReadOnly ChangeCapRe As New Regex(
            "<div[^>]*class=""cap""[^>]*>(?<v>.*?)</div>", Opt)
        ''' <summary>
        ''' Only leg digits 1 to 5 match, so ParseWin5Leg can parse the digit without a range check.
        ''' </summary>
        Private ReadOnly Win5LegRe As New Regex(
            "alt=""ウインファイヴ\s*(?<n>[1-5])\s*レース目""", Opt)
        ''' <summary>
        ''' Captures the first strong element after the refresh_line marker; StartResult reads the
        ''' odds state and the update clock from its text.
        ''' </summary>
        Private ReadOnly RefreshRe As New Regex(
            "class=""refresh_line"">.*?<strong>(?<v>.*?)</strong>", Opt)
        ''' <summary>
        ''' Race-page header: the year, month and day groups rebuild the page date, and place takes
        ''' the two or three non-digit characters between 回 and 日, which are compared with
        ''' RaceKey.VenueName.
        ''' </summary>
        Private ReadOnly HeaderDateRe As New Regex(
            "class=""cell date"">\s*(?<y>\d{4})年(?<mo>\d{1,2})月(?<d>\d{1,2})日[^<]*?\d+回(?<place>[^\d<]{2,3})\d+日", Opt)
        ''' <summary>
        ''' Takes the race number from the image alt in the race_number header, e.g. alt="11レース"
        ''' gives 11.
        ''' </summary>
        Private ReadOnly HeaderRaceNoRe As New Regex(
            "class=""race_number"">\s*<img[^>]*alt=""(?<n>\d{1,2})\s*レース", Opt)
        ''' <summary>
        ''' Accepts both the full-width and the ASCII colon after 発走時刻.
        ''' </summary>
        Private ReadOnly HeaderTimeRe As New Regex(
            "発走時刻[：:]\s*<strong>\s*(?<h>\d{1,2})時(?<m>\d{1,2})分", Opt)
        ''' <summary>
        ''' The closing span and h2 must follow directly, so only the heading's race name is taken.
        ''' </summary>
        Private ReadOnly HeaderNameRe As New Regex(
            "<span class=""race_name"">(?<v>.*?)</span>\s*</span>\s*</h2>", Opt)
        ''' <summary>
        ''' dist allows thousands commas, which are removed later; the detail span is optional, so a
        ''' header without it still matches with an empty detail group.
        ''' </summary>
        Private ReadOnly HeaderCourseRe As New Regex(
            "class=""cell course"">.*?</span>\s*(?<dist>[\d,]+)\s*<span class=""unit"">.*?</span>\s*(<span class=""detail"">(?<detail>.*?)</span>)?", Opt)
        ''' <summary>
        ''' kind is the single digit after pw15, which KindToBetType maps to a bet type; win/place
        ''' keys use the pw151ou prefix and are not matched here.
        ''' </summary>
        Private ReadOnly TypeKeyRe As New Regex(
            "'(?<key>pw15(?<kind>[3-8])ou[0-9A-Za-z]+/[0-9A-Za-z]{2})'", Opt)
        ''' <summary>
        ''' Matches the result key only inside an accessS.html link on odds pages, whereas
        ''' ResultKeyRe matches the bare key anywhere in a schedule row.
        ''' </summary>
        Private ReadOnly ResultLinkRe As New Regex(
            "accessS\.html\?CNAME=(?<key>pw01sde[0-9A-Za-z]+/[0-9A-Za-z]{2})", Opt)
        ''' <summary>
        ''' Same shape as TimeRe; StartResult applies it to the refresh message to read the site's
        ''' update clock.
        ''' </summary>
        Private ReadOnly ClockRe As New Regex("(?<h>\d{1,2})\s*時\s*(?<m>\d{1,2})\s*分", Opt)
        ''' <summary>
        ''' The \b anchors accept tanpuku among other classes in the attribute; the lazy body stops
        ''' at the first &lt;/table&gt;.
        ''' </summary>
        Private ReadOnly WinTableRe As New Regex(
            "<table[^>]*class=""[^""]*\btanpuku\b[^""]*""[^>]*>(?<t>.*?)</table>", Opt)
        ''' 枠番のセル（改行や alt の位置に依らず拾う）。
        Private ReadOnly WakuRe As New Regex("class=""waku""(?<attr>[^>]*)>.*?alt=""枠(?<w>\d)", Opt)
        Private ReadOnly RowspanRe As New Regex("rowspan=""(?<n>\d+)""", Opt)
        ''' 複勝の範囲は min と max の区画から取る。
        Private ReadOnly MinMaxRe As New Regex(
            "class=""min"">(?<lo>[^<]*)</span>.*?class=""max"">(?<hi>[^<]*)</span>", Opt)
        ''' 体重は前走比を「<span>( 0)</span>」のように後ろに続けて書く。
        Private ReadOnly WeightRe As New Regex(
            "^\s*(?<w>\d{3})\s*(<span>\s*\((?<d>[^)]*)\)\s*</span>)?", Opt)
        ''' 表の見出し（軸の番号）。
        Private ReadOnly CaptionRe As New Regex("<caption(?<attr>[^>]*)>(?<v>.*?)</caption>", Opt)
        ''' 組み合わせ表の 1 行。先頭の th の番号と相手ごとのオッズだけを抜く。
        Private ReadOnly PairRowRe As New Regex(
            "<th[^>]*>\s*(?<b>\d{1,2})\s*</th>\s*<td[^>]*>(?<v>.*?)</td>", Opt)
        ''' 3 連複の表。
        Private ReadOnly TrioTableRe As New Regex(
            "<table[^>]*class=""[^""]*\bfuku3\b[^""]*""[^>]*>(?<t>.*?)</table>", Opt)
        ''' 3 連単は 1 着・2 着の番号の後に表が続く。
        Private ReadOnly TrifectaBlockRe As New Regex(
            "<span>\s*1着\s*</span>\s*</div>\s*<div class=""num"">\s*(?<a>\d{1,2})\s*</div>.*?" &
            "<span>\s*2着\s*</span>\s*</div>\s*<div class=""num"">\s*(?<b>\d{1,2})\s*</div>.*?" &
            "<table[^>]*class=""[^""]*\btan3\b[^""]*""[^>]*>(?<t>.*?)</table>", Opt)
        ''' 結果ページの着順表。
        Private ReadOnly ResultTableRe As New Regex(
            "<table[^>]*class=""[^""]*\bstriped\b[^""]*""[^>]*>(?<t>.*?)</table>", Opt)
        ''' <summary>
        ''' The kind list is closed, so RefundKind only ever receives one of these eight words.
        ''' </summary>
        Private ReadOnly RefundItemRe As New Regex(
            "<li class=""(?<kind>win|place|wakuren|wide|umaren|umatan|trio|tierce)"">(?<v>.*?)</li>", Opt)
        ''' <summary>
        ''' One payout line: the numbers, the yen amount (an optional span may sit inside the yen
        ''' div) and an optional popularity div. An item can hold several lines, e.g. one for each
        ''' placed horse.
        ''' </summary>
        Private ReadOnly RefundLineRe As New Regex(
            "<div class=""num"">(?<num>[^<]*)</div>\s*<div class=""yen"">(?<yen>[^<]*)(<span[^>]*>[^<]*</span>)?\s*</div>\s*(<div class=""pop"">(?<pop>[^<]*)<)?", Opt)

        ''' <summary>HTML タグを除き空白を整える。</summary>
        Public Function StripTags(html As String) As String
            If String.IsNullOrEmpty(html) Then Return ""
            ' Tags are replaced with a space, not removed, so text from neighbouring cells does
            ' not run together. Decoding after tag removal keeps an encoded &lt; from being read
            ' as a tag.
            Dim s = WebUtility.HtmlDecode(TagRe.Replace(html, " "))
            ' After decoding, &nbsp; becomes U+00A0. It and the ideographic space are turned into
            ' ASCII spaces before spaces are collapsed.
            s = s.Replace(ChrW(&HA0), " "c).Replace(ChrW(&H3000), " "c)
            Return SpaceRe.Replace(s, " ").Trim()
        End Function

        ''' <summary>
        ''' Returns the inner HTML of the first td or th whose class list holds cssClass as a whole
        ''' word, or Nothing when there is none. For example, class="num odd" is found for num, but
        ''' class="odds_tan" is not found for odds. The pattern is built on each call, and callers
        ''' that only need text turn Nothing into "".
        ''' </summary>
        Private Function Cell(row As String, cssClass As String) As String
            Dim m = Regex.Match(row,
                $"<t[dh][^>]*class=""(?:[^""]*\s)?{cssClass}(?:\s[^""]*)?""[^>]*>(?<v>.*?)</t[dh]>",
                RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Return If(m.Success, m.Groups("v").Value, Nothing)
        End Function

        ''' <summary>
        ''' Keeps only ASCII digits and parses them, so separators, units and signs are dropped:
        ''' "1,234円" gives 1234 and "(+4)" gives 4. No digits, or more than nine of them, gives 0,
        ''' which the callers' range checks then reject.
        ''' </summary>
        Private Function ToInt(text As String) As Integer
            Dim d = New String(If(text, "").Where(Function(ch) ch >= "0"c AndAlso ch <= "9"c).ToArray())
            Dim n As Integer
            If d.Length <= 0 OrElse d.Length > 9 OrElse Not Integer.TryParse(d, n) Then Return 0
            Return n
        End Function

        ''' <summary>開催選択セレクトから、対象日に開催されている場の一覧を抜き出す。</summary>
        Public Function ParseVenues(html As String, raceDate As Date) As IReadOnlyList(Of VenueListEntry)
            ' Rejects an empty page, or one without the JRA text, before any keys are read.
            If String.IsNullOrEmpty(html) OrElse html.IndexOf("JRA", StringComparison.Ordinal) < 0 Then
                Throw New JraParseException("開催選択のページを読み取れませんでした。")
            End If
            ' Matches are filtered by the eight-digit date inside each key, because the select
            ' also lists other days.
            Dim target = raceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
            Dim result As New List(Of VenueListEntry)
            Dim seen As New HashSet(Of Integer)
            For Each m As Match In VenueKeyRe.Matches(html)
                If m.Groups("date").Value <> target Then Continue For
                Dim code = Integer.Parse(m.Groups("place").Value, CultureInfo.InvariantCulture)
                ' Codes that VenueCatalog.IsKnown rejects are dropped, and seen keeps only the
                ' first key for each venue, so a venue listed under both the d and s forms yields
                ' one entry.
                If Not VenueCatalog.IsKnown(code) OrElse Not seen.Add(code) Then Continue For
                Dim kai = Integer.Parse(m.Groups("kai").Value, CultureInfo.InvariantCulture)
                Dim nichi = Integer.Parse(m.Groups("nichi").Value, CultureInfo.InvariantCulture)
                ' Title joins kai, the venue name and nichi, e.g. kai 2 and nichi 5 give
                ' 2回<venue>5日.
                Dim venue As New VenueDay With {
                    .PlaceCode = code, .RaceDate = raceDate.Date, .Kai = kai, .Nichi = nichi,
                    .Title = $"{kai}回{VenueCatalog.VenueName(code)}{nichi}日"}
                ' FromResults is True when the key's kind letter is s rather than d.
                result.Add(New VenueListEntry With {
                    .Venue = venue, .Key = m.Groups("key").Value,
                    .FromResults = m.Groups("kind").Value.ToLowerInvariant() = "s"})
            Next
            ' Sorting by place code makes the order independent of the order in the select.
            Return result.OrderBy(Function(e) e.Venue.PlaceCode).ToList()
        End Function

        ''' <summary>
        ''' 変更内容の見出し（class="cap" の div）を拾い、「騎手変更・出走取消」のように連結する。
        ''' </summary>
        Private Function ChangeCaption(html As String, raceDate As Date, raceNo As Integer) As String
            ' The anchor id joins the yyyyMMdd date and the unpadded race number, e.g. race 9
            ' looks for id="change_<date>_9R".
            Dim id = "id=""change_" & raceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "_" &
                     raceNo.ToString(CultureInfo.InvariantCulture) & "R"""
            Dim start = html.IndexOf(id, StringComparison.Ordinal)
            ' A missing anchor gives the generic 変更あり label instead of failing.
            If start < 0 Then Return "変更あり"
            ' The block runs from the anchor to the next </ul>, or to the end of the page when
            ' there is none, so caps belonging to later races are not collected.
            Dim end_ = html.IndexOf("</ul>", start, StringComparison.OrdinalIgnoreCase)
            Dim block = If(end_ < 0, html.Substring(start), html.Substring(start, end_ - start))
            ' Blank captions are dropped and repeats collapse, so two jockey changes and one
            ' scratching give 騎手変更・出走取消.
            Dim kinds = ChangeCapRe.Matches(block).Cast(Of Match)().Select(
                            Function(m) StripTags(m.Groups("v").Value)).
                        Where(Function(c) c <> "").Distinct().ToList()
            Return If(kinds.Count = 0, "変更あり", String.Join("・", kinds))
        End Function

        ''' <summary>
        ''' その場のレース一覧を解析し、全レースの状態とオッズ・結果ページのキーを返す。
        ''' 発走時刻が取れないレースは締切を発走時刻と同じにする。
        ''' </summary>
        Public Function ParseVenueSchedule(html As String, raceDate As Date, placeCode As Integer) As VenueSchedule
            ' Throws unless the heading shows this date and venue, so keys are never read from
            ' another meeting's list.
            CheckVenuePage(html, raceDate, placeCode, "レース一覧")
            Dim result As New VenueSchedule With {
                .Progress = New VenueProgress With {.PlaceCode = placeCode}}
            For Each m As Match In RowRe.Matches(html)
                Dim row = m.Groups("row").Value
                ' Only rows with a race_name cell are races; rows containing scope="col" are
                ' header rows and are skipped.
                If row.IndexOf("race_name", StringComparison.Ordinal) < 0 OrElse
                   row.IndexOf("scope=""col""", StringComparison.Ordinal) >= 0 Then Continue For
                Dim rm = RaceNoAltRe.Match(row)
                If Not rm.Success Then Continue For
                Dim no = Integer.Parse(rm.Groups("n").Value, CultureInfo.InvariantCulture)
                ' Race numbers outside 1–12 are ignored.
                If no < 1 OrElse no > 12 Then Continue For
                Dim info As New RaceInfo With {.Key = New RaceKey(raceDate, placeCode, no)}

                Dim ts = TimeRe.Matches(If(Cell(row, "time"), ""))
                If ts.Count > 0 Then
                    ' When the cell holds more than one time, the last one is used.
                    Dim t = ts.Item(ts.Count - 1)
                    info.StartTime = raceDate.Date.AddHours(
                        Integer.Parse(t.Groups("h").Value, CultureInfo.InvariantCulture)).AddMinutes(
                        Integer.Parse(t.Groups("m").Value, CultureInfo.InvariantCulture))
                    info.TimeKnown = True
                Else
                    ' Without a time, StartTime becomes midnight plus the race number in minutes
                    ' (race 7 gives 00:07), which keeps the races in number order while TimeKnown
                    ' stays False.
                    info.StartTime = raceDate.Date.AddMinutes(no)
                End If
                ' A known time closes one minute before the start, e.g. 15:40 gives a 15:39
                ' deadline; otherwise the deadline equals StartTime.
                info.Deadline = If(info.TimeKnown, info.StartTime.AddMinutes(-1), info.StartTime)
                ReadRaceName(Cell(row, "race_name"), info)
                info.Win5Leg = ParseWin5Leg(Cell(row, "win5"))
                Dim cc = Cell(row, "dist")
                ' The dist cell has two layouts. In one, the course, dist and num spans sit inside
                ' it; in the other, course and head count are in separate cells.
                If cc IsNot Nothing Then
                    Dim crs = Regex.Match(cc, "class=""course""[^>]*>(?<v>.*?)</span>",
                                          RegexOptions.Singleline)
                    Dim dst = Regex.Match(cc, "class=""dist""[^>]*>(?<v>[\d,]+)", RegexOptions.Singleline)
                    Dim num = Regex.Match(cc, "class=""num""[^>]*>(?<v>\d+)", RegexOptions.Singleline)
                    If crs.Success OrElse dst.Success Then
                        ' e.g. course text 芝 and dist 1,600 give 芝1600m; a missing course span
                        ' leaves only the distance.
                        info.Course = StripTags(crs.Groups("v").Value) &
                                      If(dst.Success, dst.Groups("v").Value.Replace(",", "") & "m", "")
                        If num.Success Then info.HorseCount = Integer.Parse(num.Groups("v").Value, CultureInfo.InvariantCulture)
                    Else
                        ' In the second layout, the first digit run in the dist cell is the
                        ' distance, and the course and num cells supply the surface and the head
                        ' count.
                        Dim meterOnly = Regex.Match(cc, "[\d,]+")
                        info.Course = StripTags(If(Cell(row, "course"), "")) & If(meterOnly.Success, meterOnly.Value.Replace(",", "") & "m", "")
                        info.HorseCount = ToInt(StripTags(If(Cell(row, "num"), "")))
                    End If
                End If

                Dim ch = StripTags(If(Cell(row, "change"), ""))
                Dim rs = StripTags(If(Cell(row, "result"), ""))
                ' A change mark of 有 is replaced by the labels read from the page's change block;
                ' any other text is kept as it is.
                info.ChangeNote = If(ch = "有", ChangeCaption(html, raceDate, no), ch)
                ' 中止 in either the change cell or the result cell makes the race Cancelled and
                ' lists it in CancelledRaces; the later status check keeps that value.
                If ch.Contains("中止") OrElse rs.Contains("中止") Then
                    info.Status = RaceSaleStatus.Cancelled
                    result.Progress.CancelledRaces.Add(no)
                End If

                Dim ok = OddsKeyRe.Match(row)
                ' An odds link is stored by race number for later odds fetches; a result link is
                ' stored likewise and marks the race as ended.
                If ok.Success Then result.OddsKeys(no) = ok.Groups("key").Value
                Dim rk = ResultKeyRe.Match(row)
                If rk.Success Then
                    result.ResultKeys(no) = rk.Groups("key").Value
                    result.Progress.EndedRaces.Add(no)
                End If
                ' A race with neither link that is not cancelled becomes BeforeSale; otherwise the
                ' status keeps its initial value or Cancelled.
                If Not ok.Success AndAlso Not rk.Success AndAlso info.Status <> RaceSaleStatus.Cancelled Then
                    info.Status = RaceSaleStatus.BeforeSale
                End If

                ' Only times read from the page go into StartTimes, so the midnight-based times
                ' never reach the progress.
                If info.TimeKnown Then result.Progress.StartTimes(no) = info.StartTime
                result.Races.Add(info)
            Next
            ' A validated page with no race rows means the table layout was not recognised, so it
            ' throws instead of returning an empty schedule.
            If result.Races.Count = 0 Then
                Throw New JraParseException(VenueCatalog.VenueName(placeCode) & "のレース一覧を読み取れませんでした（レースの行がありません）。")
            End If
            result.Progress.RaceCount = result.Races.Count
            Return result
        End Function

        ''' <summary>Win5 レースの第何レースかを返す。該当しない行は 0 を返す。</summary>
        Public Function ParseWin5Leg(cellHtml As String) As Integer
            If String.IsNullOrEmpty(cellHtml) Then Return 0
            ' Null, empty, or any cell without the leg alt gives 0; otherwise the value is always
            ' 1 to 5.
            Dim m = Win5LegRe.Match(cellHtml)
            Return If(m.Success, Integer.Parse(m.Groups("n").Value, CultureInfo.InvariantCulture), 0)
        End Function

        ''' <summary>
        ''' A missing cell leaves the name, class and grade untouched.
        ''' </summary>
        Private Sub ReadRaceName(cellHtml As String, info As RaceInfo)
            If cellHtml Is Nothing Then Return
            ' div 二重構造でない場合はセル全体をレース名とする。
            Dim two = RaceNameDivRe.Match(cellHtml)
            If Not two.Success Then
                info.RaceName = StripTags(cellHtml)
                Return
            End If
            ' The first alt in the name part goes through GradeName. An alt that is still longer
            ' than six characters after normalising, such as a full race name, gives an empty
            ' Grade, and without any alt Grade is not set.
            Dim gn = Regex.Match(two.Groups("a").Value, "alt=""(?<g>[^""]+)""", RegexOptions.IgnoreCase)
            info.RaceName = StripTags(two.Groups("a").Value)
            info.ClassName = StripTags(two.Groups("b").Value)
            If gn.Success Then
                Dim gLabel = GradeName(WebUtility.HtmlDecode(gn.Groups("g").Value))
                info.Grade = gLabel
            End If
        End Sub

        ''' <summary>
        ''' 重賞の alt 表記（G3、GII など）を、全角半角や空白に依らない短い表記
        ''' （G3、G2、G1 など）にする。長すぎる場合は空を返す。
        ''' </summary>
        Private Function GradeName(alt As String) As String
            ' FormKC maps full-width letters and digits, and Roman numeral characters, to ASCII
            ' before upper-casing and space removal, e.g. Ｇ３ becomes G3 and Ⅱ becomes II.
            Dim s = alt.Normalize(NormalizationForm.FormKC).ToUpperInvariant().Replace(" ", "")
            ' III is replaced before II and I, so GIII becomes G3 rather than G111.
            s = s.Replace("III", "3").Replace("II", "2").Replace("I", "1")
            ' Text longer than six characters is not treated as a grade label.
            If s.Length > 6 Then Return ""
            Return s
        End Function

        ''' <summary>ページの見出しの開催日と場が、対象の日付と場に一致するかを検証する。</summary>
        Private Sub CheckVenuePage(html As String, raceDate As Date, placeCode As Integer, what As String)
            ' Each of the three failures throws, and the message names the page kind passed in
            ' what.
            If String.IsNullOrEmpty(html) Then
                Throw New JraParseException(what & "のページが空でした。")
            End If
            ' The expected text uses the unpadded month and day, as the heading does, so the
            ' comparison is an exact string match.
            Dim expDate = $"{raceDate.Year}年{raceDate.Month}月{raceDate.Day}日"
            Dim expPlace = VenueCatalog.VenueName(placeCode)
            ' 見出しに出てくる「YYYY年M月D日 N回<場名>N日」の形から取る。
            Dim m = Regex.Match(html, "(?<date>\d{4}年\d{1,2}月\d{1,2}日)[^<]{0,12}?\d+回(?<place>[^\d<]{2,3})\d+日")
            If Not m.Success Then
                Throw New JraParseException(what & "のページを読み取れませんでした（開催日と開催名の見出しがありません）。")
            End If
            If m.Groups("date").Value <> expDate OrElse m.Groups("place").Value <> expPlace Then
                Throw New JraParseException($"別の開催のページが返りました（{m.Value}）。")
            End If
        End Sub

        ''' <summary>
        ''' Checks the odds page header against race, then fills the fields that all bet types
        ''' share. siteUpdated is always reset, and it is set only when the refresh line carries a
        ''' clock.
        ''' </summary>
        Private Function StartResult(html As String, race As RaceKey, bt As BetType,
                                     ByRef siteUpdated As TimeSpan?) As OddsFetchResult
            If String.IsNullOrEmpty(html) Then
                Throw New JraParseException(race.DisplayName & " " & BetTypeInfo.DisplayName(bt) & "オッズのページが空でした。")
            End If
            Dim dm = HeaderDateRe.Match(html)
            Dim nm = HeaderRaceNoRe.Match(html)
            If Not dm.Success OrElse Not nm.Success Then
                Throw New JraParseException(race.DisplayName & " " & BetTypeInfo.DisplayName(bt) & "オッズのページを読み取れませんでした（レースの見出しがありません）。")
            End If
            ' The date is rebuilt from the heading's numbers so that it compares with RaceDate as
            ' a value rather than as text.
            Dim pageDate = New Date(Integer.Parse(dm.Groups("y").Value, CultureInfo.InvariantCulture),
                                    Integer.Parse(dm.Groups("mo").Value, CultureInfo.InvariantCulture),
                                    Integer.Parse(dm.Groups("d").Value, CultureInfo.InvariantCulture))
            Dim pageNo = Integer.Parse(nm.Groups("n").Value, CultureInfo.InvariantCulture)
            ' Date, venue name and race number must all match; otherwise another race's odds would
            ' be stored under this key.
            If pageDate <> race.RaceDate OrElse dm.Groups("place").Value <> race.VenueName OrElse
               pageNo <> race.RaceNo Then
                Throw New JraParseException($"別のレースのページが返りました（{pageDate:M/d} {dm.Groups("place").Value} {pageNo}R）。")
            End If

            ' The state starts as Unknown and only the refresh line below changes it.
            Dim res As New OddsFetchResult With {.Race = race, .BetType = bt, .State = OddsPageState.Unknown}
            Dim tm = HeaderTimeRe.Match(html)
            ' The start time is placed on the race's date; a header without a time leaves
            ' StartTime unset.
            If tm.Success Then res.StartTime = race.RaceDate.AddHours(
                Integer.Parse(tm.Groups("h").Value, CultureInfo.InvariantCulture)).AddMinutes(
                Integer.Parse(tm.Groups("m").Value, CultureInfo.InvariantCulture))
            Dim nmm = HeaderNameRe.Match(html)
            If nmm.Success Then res.RaceName = StripTags(nmm.Groups("v").Value)
            Dim cm = HeaderCourseRe.Match(html)
            If cm.Success Then
                ' The detail text loses its brackets and is split on ・ and space, and the first
                ' token is the surface. For example, （芝・右） with distance 2,000 gives the course
                ' 芝2000m.
                Dim surface = StripTags(cm.Groups("detail").Value).Trim("（"c, "）"c, "("c, ")"c).Split(
                    {"・"c, " "c}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
                res.Course = surface & cm.Groups("dist").Value.Replace(",", "") & "m"
            End If
            Dim keys As New Dictionary(Of BetType, String)
            ' The first key for each bet type wins, so repeated navigation links do not overwrite
            ' it.
            For Each m As Match In TypeKeyRe.Matches(html)
                Dim t = KindToBetType(m.Groups("kind").Value)
                If t.HasValue AndAlso Not keys.ContainsKey(t.Value) Then
                    keys(t.Value) = m.Groups("key").Value
                End If
            Next
            res.TypeKeys = keys
            Dim rkm = ResultLinkRe.Match(html)
            If rkm.Success Then res.ResultKey = rkm.Groups("key").Value

            siteUpdated = Nothing
            Dim rf = RefreshRe.Match(html)
            If rf.Success Then
                Dim msg = StripTags(rf.Groups("v").Value)
                res.Message = msg
                ' 最終 or 確定 in the message marks the odds as final. Otherwise, a clock such as
                ' 14時05分 makes the state Live with a 14:05 update time, and 現在 without a clock
                ' makes it Live with no time. Any other message leaves the state Unknown.
                If msg.Contains("最終") OrElse msg.Contains("確定") Then
                    res.State = OddsPageState.Final
                Else
                    Dim c = ClockRe.Match(msg)
                    If c.Success Then
                        res.State = OddsPageState.Live
                        siteUpdated = New TimeSpan(
                            Integer.Parse(c.Groups("h").Value, CultureInfo.InvariantCulture),
                            Integer.Parse(c.Groups("m").Value, CultureInfo.InvariantCulture), 0)
                    ElseIf msg.Contains("現在") Then
                        res.State = OddsPageState.Live
                    End If
                End If
            End If
            Return res
        End Function

        ''' 券種リンクキーの種別の数字から券種を返す。
        Private Function KindToBetType(kind As String) As BetType?
            ' Digits 3 to 8 map to the six bet types that take several numbers; any other value
            ' gives Nothing, and the caller skips that key.
            Select Case kind
                Case "3" : Return BetType.BracketQuinella
                Case "4" : Return BetType.Quinella
                Case "5" : Return BetType.Wide
                Case "6" : Return BetType.Exacta
                Case "7" : Return BetType.Trio
                Case "8" : Return BetType.Trifecta
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>オッズのセルから値を読む。売らない組み合わせは空欄のため読まない。</summary>
        Private Function ReadOdds(cellHtml As String) As OddsValue?
            ' Spaces are removed after tag stripping, so digits split by spaces still parse.
            Dim text = StripTags(cellHtml).Replace(" ", "")
            ' An empty cell means the combination is not sold and gives Nothing; callers skip such
            ' cells.
            If text.Length = 0 Then Return Nothing
            Dim v = OddsValue.Parse(text)
            ' Values that OddsValue reports as unavailable also give Nothing; callers then store
            ' Unavailable for cells that had text.
            Return If(v.IsAvailable, CType(v, OddsValue?), Nothing)
        End Function

        ''' <summary>解析結果を完成させ、取れている券種のスナップショットに仕上げる。</summary>
        Private Sub Finish(res As OddsFetchResult, now As Date, siteUpdated As TimeSpan?,
                           ParamArray sets() As (BetType As BetType, Values As Dictionary(Of String, OddsValue)))
            ' A set becomes one snapshot only if it holds at least one available value, and its
            ' keys are reordered by BetTypeInfo.CombinationOrder. The update time is attached only
            ' when the page is Live.
            Dim snaps As New List(Of OddsSnapshot)
            For Each entry In sets
                If entry.Values.Count = 0 OrElse Not entry.Values.Values.Any(Function(v) v.IsAvailable) Then
                    Continue For
                End If
                snaps.Add(New OddsSnapshot(res.Race, entry.BetType, now, res.State,
                    If(res.State = OddsPageState.Live, siteUpdated, CType(Nothing, TimeSpan?)),
                    entry.Values.OrderBy(Function(kv) BetTypeInfo.CombinationOrder(kv.Key)).
                        ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value)))
            Next
            ' With no usable set, the page becomes NoData unless it was Final, which is kept. If
            ' snapshots exist but the refresh line gave no state, the page is taken as Live, and
            ' the snapshots are rebuilt with that state.
            If snaps.Count = 0 Then
                If res.State <> OddsPageState.Final Then res.State = OddsPageState.NoData
            ElseIf res.State = OddsPageState.Unknown Then
                res.State = OddsPageState.Live
                snaps = snaps.Select(Function(x) New OddsSnapshot(x.Race, x.BetType, x.FetchedAt,
                    OddsPageState.Live, siteUpdated, x.Values)).ToList()
            End If
            res.Snapshots = snaps
        End Sub

        ''' <summary>単勝・複勝を解析する（同じページに両方ある）。売っていない券種は空欄。</summary>
        Public Function ParseWinPlace(html As String, race As RaceKey, now As Date) As OddsFetchResult
            ' StartResult is checked against the Win type, although the page also carries Place.
            Dim siteUpdated As TimeSpan? = Nothing
            Dim res = StartResult(html, race, BetType.Win, siteUpdated)
            Dim m = WinTableRe.Match(html)

            Dim win As New Dictionary(Of String, OddsValue)
            Dim place As New Dictionary(Of String, OddsValue)
            Dim horses As New List(Of HorseEntry)
            ' bracket lives outside the loop because the bracket cell appears only on the first
            ' row of each bracket, so the following rows keep the last number read.
            Dim bracket = 0
            ' A validated page without the tanpuku table returns at once with state NoData,
            ' whereas a table with no horse rows throws below.
            If Not m.Success Then
                res.State = OddsPageState.NoData
                Return res
            End If
            For Each row As Match In RowRe.Matches(m.Groups("t").Value)
                Dim rowHtml = row.Groups("row").Value
                Dim numCell = Cell(rowHtml, "num")
                ' 馬番の列がない行と見出し行は飛ばす。
                If numCell Is Nothing OrElse rowHtml.IndexOf("scope=""col""", StringComparison.Ordinal) >= 0 Then
                    Continue For
                End If
                Dim number = ToInt(StripTags(numCell))
                ' Numbers outside 1–18 skip the row, including the 0 that ToInt gives for an
                ' unreadable cell.
                If number < 1 OrElse number > 18 Then Continue For
                Dim wm = WakuRe.Match(rowHtml)
                If wm.Success Then bracket = Integer.Parse(wm.Groups("w").Value, CultureInfo.InvariantCulture)
                Dim horse As New HorseEntry With {
                    .Number = number, .Bracket = bracket, .Name = StripTags(If(Cell(rowHtml, "horse"), ""))}
                horse.SexAge = StripTags(If(Cell(rowHtml, "age"), ""))
                horse.Jockey = StripTags(If(Cell(rowHtml, "jockey"), ""))
                horse.Trainer = StripTags(If(Cell(rowHtml, "trainer"), ""))
                Dim weight As Double
                ' Burden is set only when the text parses as a number above 30, so marks or empty
                ' cells leave it unset.
                If Double.TryParse(StripTags(If(Cell(rowHtml, "weight"), "")),
                    NumberStyles.Float, CultureInfo.InvariantCulture, weight) AndAlso weight > 30 Then
                    horse.Burden = weight
                End If
                ' e.g. 486<span>(+4)</span> gives BodyWeight 486 and BodyWeightDiff +4; a cell
                ' without a three-digit weight leaves both unset.
                Dim hwm = WeightRe.Match(If(Cell(rowHtml, "h_weight"), ""))
                If hwm.Success Then
                    horse.BodyWeight = Integer.Parse(hwm.Groups("w").Value, CultureInfo.InvariantCulture)
                    horse.BodyWeightDiff = hwm.Groups("d").Value.Trim()
                End If

                Dim key = number.ToString(CultureInfo.InvariantCulture)
                Dim tan = StripTags(If(Cell(rowHtml, "odds_tan"), ""))
                ' A win cell showing 取消, 除外 or 中止 scratches the horse. Note prefers 除外, then 中止,
                ' then 取消, and both pools get Unavailable.
                If tan.Contains("取消") OrElse tan.Contains("除外") OrElse tan.Contains("中止") Then
                    horse.Scratched = True
                    horse.Note = If(tan.Contains("除外"), "除外", If(tan.Contains("中止"), "中止", "取消"))
                    win(key) = OddsValue.Unavailable
                    place(key) = OddsValue.Unavailable
                Else
                    ' Unreadable win text becomes Unavailable, so each listed horse that is not
                    ' scratched still has a win key.
                    win(key) = If(ReadOdds(tan), OddsValue.Unavailable)
                    Dim fuku = Cell(rowHtml, "odds_fuku")
                    ' Place odds come as min and max spans joined into a range, e.g. 1.2 and 1.5
                    ' become "1.2-1.5" for OddsValue.Parse. A cell without them is read as a
                    ' single value, and a missing cell adds no place key.
                    Dim fm = If(fuku Is Nothing, Match.Empty, MinMaxRe.Match(fuku))
                    If fm.Success Then
                        place(key) = OddsValue.Parse(
                            $"{fm.Groups("lo").Value.Trim()}-{fm.Groups("hi").Value.Trim()}")
                    ElseIf fuku IsNot Nothing Then
                        place(key) = If(ReadOdds(fuku), OddsValue.Unavailable)
                    End If
                End If
                horses.Add(horse)
            Next
            ' At least one horse is required; a table without a readable horse row is a parse
            ' failure.
            If horses.Count = 0 Then
                Throw New JraParseException(race.DisplayName & " 単勝・複勝オッズの表を読み取れませんでした（馬の行がありません）。")
            End If
            res.Horses = horses.OrderBy(Function(x) x.Number).ToList()
            ' Win and Place are finished together, so one pool can yield a snapshot while the
            ' other does not.
            Finish(res, now, siteUpdated, (BetType.Win, win), (BetType.Place, place))
            Return res
        End Function

        ''' <summary>2 つの番号の組み合わせ（枠連・馬連・ワイド・馬単）を解析する。</summary>
        Public Function ParsePairs(html As String, race As RaceKey, bt As BetType, now As Date) As OddsFetchResult
            ' cls is the table class for the bet type; other bet types are rejected before the
            ' page is read.
            Dim cls As String
            Select Case bt
                Case BetType.BracketQuinella : cls = "waku"
                Case BetType.Quinella : cls = "umaren"
                Case BetType.Wide : cls = "wide"
                Case BetType.Exacta : cls = "umatan"
                Case Else
                    Throw New ArgumentException("2つの番号の券種ではありません。", NameOf(bt))
            End Select
            Dim siteUpdated As TimeSpan? = Nothing
            Dim res = StartResult(html, race, bt, siteUpdated)
            Dim odds As New Dictionary(Of String, OddsValue)
            ' max, from BetTypeInfo.MaxNumber, bounds both numbers of each pair.
            Dim max = BetTypeInfo.MaxNumber(bt)
            Dim tables = Regex.Matches(html, $"<table[^>]*class=""[^""]*\b{cls}\b[^""]*""[^>]*>(?<t>.*?)</table>",
                                       RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            For Each tm As Match In tables
                Dim tHtml = tm.Groups("t").Value
                ' The caption holds the first number; tables without a caption are skipped.
                Dim cap = CaptionRe.Match(tHtml)
                If Not cap.Success Then Continue For
                Dim first As Integer
                If bt = BetType.BracketQuinella Then
                    ' For brackets, the first number comes from the caption's alt 枠N or a wakuN
                    ' class, e.g. class="waku3" gives 3.
                    Dim w = Regex.Match(cap.Value, "alt=""枠(?<w>\d)|class=""waku(?<w2>\d)""", RegexOptions.IgnoreCase)
                    If Not w.Success Then Continue For
                    first = Integer.Parse(If(w.Groups("w").Success, w.Groups("w").Value, w.Groups("w2").Value), CultureInfo.InvariantCulture)
                Else
                    first = ToInt(StripTags(cap.Groups("v").Value))
                End If
                If first < 1 OrElse first > max Then Continue For
                For Each pm As Match In PairRowRe.Matches(tHtml)
                    Dim second = Integer.Parse(pm.Groups("b").Value, CultureInfo.InvariantCulture)
                    ' A horse cannot pair with itself, but a bracket can, e.g. bracket 3 with
                    ' bracket 3.
                    If second < 1 OrElse second > max OrElse (first = second AndAlso bt <> BetType.BracketQuinella) Then Continue For
                    Dim v = ReadOdds(pm.Groups("v").Value)
                    Dim txt = StripTags(pm.Groups("v").Value)
                    ' Empty cells are unsold and skipped; cells whose text is not a value are
                    ' stored as Unavailable.
                    If v Is Nothing AndAlso txt.Length = 0 Then Continue For
                    ' Exacta keeps the order as read. The other types sort the pair, so caption 5
                    ' with row 2 gives the same key as caption 2 with row 5, and the later write
                    ' wins.
                    Dim key = If(BetTypeInfo.IsOrdered(bt),
                        BetTypeInfo.FormatCombination(bt, {first, second}),
                        BetTypeInfo.FormatCombination(bt, {Math.Min(first, second), Math.Max(first, second)}))
                    odds(key) = If(v, OddsValue.Unavailable)
                Next
            Next
            ' Missing tables fail only when the refresh line set a state; while the state is
            ' Unknown, the empty dictionary leads Finish to report NoData.
            If tables.Count = 0 AndAlso res.State <> OddsPageState.Unknown Then
                Throw New JraParseException($"{race.DisplayName} {BetTypeInfo.DisplayName(bt)}オッズの表を読み取れませんでした。")
            End If
            Finish(res, now, siteUpdated, (bt, odds))
            Return res
        End Function

        ''' <summary>3 連複を解析する（3 つの組み合わせ）。</summary>
        Public Function ParseTrio(html As String, race As RaceKey, now As Date) As OddsFetchResult
            Dim siteUpdated As TimeSpan? = Nothing
            Dim res = StartResult(html, race, BetType.Trio, siteUpdated)
            Dim odds As New Dictionary(Of String, OddsValue)

            Dim matches = TrioTableRe.Matches(html)
            For Each tm As Match In matches
                Dim tHtml = tm.Groups("t").Value
                Dim cap = CaptionRe.Match(tHtml)
                If Not cap.Success Then Continue For
                ' The caption must name two axis numbers joined by -, a full-width － or =, e.g.
                ' 2-5; any other caption skips the table.
                Dim head = Regex.Match(StripTags(cap.Groups("v").Value),
                                       "^(?<a>\d{1,2})\s*[-－=]\s*(?<b>\d{1,2})$")
                If Not head.Success Then Continue For
                Dim f = Integer.Parse(head.Groups("a").Value, CultureInfo.InvariantCulture)
                Dim s = Integer.Parse(head.Groups("b").Value, CultureInfo.InvariantCulture)
                For Each pm As Match In PairRowRe.Matches(tHtml)
                    Dim t = Integer.Parse(pm.Groups("b").Value, CultureInfo.InvariantCulture)
                    ' 番号が範囲外か重複する組み合わせは飛ばす。
                    If {f, s, t}.Any(Function(x) x < 1 OrElse x > 18) OrElse {f, s, t}.Distinct().Count() <> 3 Then Continue For
                    Dim v = ReadOdds(pm.Groups("v").Value)
                    If v Is Nothing AndAlso StripTags(pm.Groups("v").Value).Length = 0 Then Continue For
                    ' The numbers are sorted before formatting, so axis 5-2 with row 9 and axis
                    ' 2-9 with row 5 both write the key for 2, 5, 9.
                    odds(BetTypeInfo.FormatCombination(BetType.Trio, {f, s, t}.OrderBy(Function(x) x))) =
                        If(v, OddsValue.Unavailable)
                Next
            Next
            ' Same rule as in ParsePairs: with no table, only a recognised refresh state makes
            ' this a failure.
            If matches.Count = 0 AndAlso res.State <> OddsPageState.Unknown Then
                Throw New JraParseException($"{race.DisplayName} 3連複オッズの表を読み取れませんでした。")
            End If
            Finish(res, now, siteUpdated, (BetType.Trio, odds))
            Return res
        End Function

        ''' <summary>3 連単を解析する（3 つの順序込み組み合わせ）。</summary>
        Public Function ParseTrifecta(html As String, race As RaceKey, now As Date) As OddsFetchResult
            Dim siteUpdated As TimeSpan? = Nothing
            Dim res = StartResult(html, race, BetType.Trifecta, siteUpdated)
            Dim odds As New Dictionary(Of String, OddsValue)

            ' Each block pairs the 1着 and 2着 numbers with the table that follows it, whose rows
            ' give the third place.
            Dim matches = TrifectaBlockRe.Matches(html)
            For Each bm As Match In matches
                Dim f = Integer.Parse(bm.Groups("a").Value, CultureInfo.InvariantCulture)
                Dim s = Integer.Parse(bm.Groups("b").Value, CultureInfo.InvariantCulture)
                ' A block whose first and second numbers are equal is skipped.
                If f = s Then Continue For
                For Each pm As Match In PairRowRe.Matches(bm.Groups("t").Value)
                    Dim t = Integer.Parse(pm.Groups("b").Value, CultureInfo.InvariantCulture)
                    ' The third number must differ from both others, and all three must be at most
                    ' 18. The order is kept in the key, so 1-2-3 and 2-1-3 are separate entries.
                    If t = f OrElse t = s OrElse t < 1 OrElse t > 18 OrElse f > 18 OrElse s > 18 Then Continue For
                    Dim v = ReadOdds(pm.Groups("v").Value)
                    If v Is Nothing AndAlso StripTags(pm.Groups("v").Value).Length = 0 Then Continue For
                    odds(BetTypeInfo.FormatCombination(BetType.Trifecta, {f, s, t})) =
                        If(v, OddsValue.Unavailable)
                Next
            Next
            ' With no block found, only a recognised refresh state turns this into a failure;
            ' otherwise Finish reports NoData.
            If matches.Count = 0 AndAlso res.State <> OddsPageState.Unknown Then
                Throw New JraParseException($"{race.DisplayName} 3連単オッズの表を読み取れませんでした。")
            End If
            Finish(res, now, siteUpdated, (BetType.Trifecta, odds))
            Return res
        End Function

        ''' <summary>券種に応じた解析に振り分ける。</summary>
        Public Function ParseOdds(html As String, race As RaceKey, bt As BetType, now As Date) As OddsFetchResult
            ' Win and Place share one parser that returns both pools. Every other type goes to
            ' ParsePairs, which throws ArgumentException for types it does not take.
            Select Case bt
                Case BetType.Win, BetType.Place : Return ParseWinPlace(html, race, now)
                Case BetType.Trio : Return ParseTrio(html, race, now)
                Case BetType.Trifecta : Return ParseTrifecta(html, race, now)
                Case Else : Return ParsePairs(html, race, bt, now)
            End Select
        End Function

        ''' <summary>結果（払い戻し）ページを解析する。</summary>
        Public Function ParseRaceResult(html As String, race As RaceKey) As RaceResult
            If String.IsNullOrEmpty(html) Then
                Throw New JraParseException(race.DisplayName & " の結果のページが空でした。")
            End If
            ' The header check follows StartResult's, with messages for the result page.
            Dim dm = HeaderDateRe.Match(html)
            Dim nm = HeaderRaceNoRe.Match(html)
            If Not dm.Success OrElse Not nm.Success Then
                Throw New JraParseException(race.DisplayName & " の結果のページを読み取れませんでした（レースの見出しがありません）。")
            End If
            Dim pageDate = New Date(Integer.Parse(dm.Groups("y").Value, CultureInfo.InvariantCulture),
                                    Integer.Parse(dm.Groups("mo").Value, CultureInfo.InvariantCulture),
                                    Integer.Parse(dm.Groups("d").Value, CultureInfo.InvariantCulture))
            Dim pageNo = Integer.Parse(nm.Groups("n").Value, CultureInfo.InvariantCulture)
            If pageDate <> race.RaceDate OrElse dm.Groups("place").Value <> race.VenueName OrElse
               pageNo <> race.RaceNo Then
                Throw New JraParseException($"別のレースの結果が返りました（{pageDate:M/d} {dm.Groups("place").Value} {pageNo}R）。")
            End If

            Dim res As New RaceResult With {.RaceDate = race.RaceDate, .PlaceCode = race.PlaceCode, .RaceNo = race.RaceNo}
            ' Without the striped table, the finisher list stays empty but payouts are still read.
            Dim tm = ResultTableRe.Match(html)
            If tm.Success Then
                For Each row As Match In RowRe.Matches(tm.Groups("t").Value)
                    Dim rowHtml = row.Groups("row").Value
                    Dim place = Cell(rowHtml, "place")
                    Dim numCell = Cell(rowHtml, "num")
                    ' Rows need both a place cell and a num cell; header rows lack them.
                    If place Is Nothing OrElse numCell Is Nothing Then Continue For
                    Dim number = ToInt(StripTags(numCell))
                    If number < 1 OrElse number > 18 Then Continue For
                    ' Each result row is read on its own, so a row without the bracket image gets
                    ' bracket 0 instead of inheriting one.
                    Dim wm = WakuRe.Match(rowHtml)
                    Dim entry As New FinisherEntry With {
                        .Position = StripTags(place),
                        .Number = number,
                        .Bracket = If(wm.Success, Integer.Parse(wm.Groups("w").Value, CultureInfo.InvariantCulture), 0),
                        .Name = StripTags(If(Cell(rowHtml, "horse"), "")),
                        .Jockey = StripTags(If(Cell(rowHtml, "jockey"), "")),
                        .Time = StripTags(If(Cell(rowHtml, "time"), "")),
                        .Margin = StripTags(If(Cell(rowHtml, "margin"), "")),
                        .Popularity = ToInt(StripTags(If(Cell(rowHtml, "pop"), "")))}
                    res.Finishers.Add(entry)
                    ' Horses whose position text contains 取消 or 除外 are added to ReturnedNumbers.
                    If entry.Position.Contains("取消") OrElse entry.Position.Contains("除外") Then
                        res.ReturnedNumbers.Add(number)
                    End If
                Next
            End If

            For Each item As Match In RefundItemRe.Matches(html)
                Dim kind = RefundKind(item.Groups("kind").Value)
                ' Every run of one or two digits in the num text is a number, e.g. "3-12" gives 3
                ' and 12.
                For Each line As Match In RefundLineRe.Matches(item.Groups("v").Value)
                    Dim nums = Regex.Matches(line.Groups("num").Value, "\d{1,2}").Cast(Of Match)().
                               Select(Function(x) Integer.Parse(x.Value, CultureInfo.InvariantCulture)).ToArray()
                    Dim yen = ToInt(line.Groups("yen").Value)
                    ' A line is kept only if its count of numbers equals the bet type's slot count
                    ' and its amount is positive; a trio line, for example, needs three numbers.
                    If nums.Length = BetTypeInfo.SlotCount(kind) AndAlso yen > 0 Then
                        ' Unordered types are sorted, in the same way the odds parsers sort their
                        ' keys.
                        If Not BetTypeInfo.IsOrdered(kind) Then nums = nums.OrderBy(Function(x) x).ToArray()
                        res.Payouts.Add(New PayoutEntry With {
                            .BetType = kind,
                            .Combination = BetTypeInfo.FormatCombination(kind, nums),
                            .PayoutYen = yen,
                            .Popularity = ToInt(line.Groups("pop").Value)})
                    End If
                Next
            Next
            ' A page without any payout returns Nothing, even when finishers were read.
            If res.Payouts.Count = 0 Then Return Nothing
            res.IsDetailed = True
            Return res
        End Function

        Private Function RefundKind(kind As String) As BetType
            ' Only tierce reaches the Else branch, since RefundItemRe allows just eight kinds.
            Select Case kind.ToLowerInvariant()
                Case "win" : Return BetType.Win
                Case "place" : Return BetType.Place
                Case "wakuren" : Return BetType.BracketQuinella
                Case "wide" : Return BetType.Wide
                Case "umaren" : Return BetType.Quinella
                Case "umatan" : Return BetType.Exacta
                Case "trio" : Return BetType.Trio
                Case Else : Return BetType.Trifecta
            End Select
        End Function
    End Module

End Namespace
