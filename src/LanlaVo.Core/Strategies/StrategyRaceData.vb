' Builds a read-only view of one race for betting-strategy logic and turns setting keys into
' display strings. Create, reached through the private constructor, keeps each bet type's
' non-empty odds, joins the horse card with horse numbers from the win odds, drops scratched
' runners, and ranks the remaining runners by win odds. RaceValue and HorseValue then resolve a
' key to invariant-culture text. Both return Nothing when a key is unknown or its data is missing,
' and Num handles the numeric formatting.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models

Namespace Strategies
    ''' <summary>
    ''' 買い目提案・分析ロジックが参照する、特定レースの取得済みデータ一式。
    ''' <see cref="RaceInfo"/> と賭式ごとのオッズから導出する。
    ''' </summary>
    Public NotInheritable Class StrategyRaceData
        ''' <summary>符号付き整数のデルタのみ受理する。</summary>
        Private Shared ReadOnly DeltaRe As New Regex("^[+\-−＋]?\s*\d+$", RegexOptions.Compiled)

        ''' <summary>取得できた賭式ごとのオッズ（値のあるものだけを <see cref="Create"/> で保持する）。</summary>
        Private ReadOnly _odds As New Dictionary(Of BetType, OddsSnapshot)

        ''' <summary>
        ''' The constructor is private, so Create is the only way to build an instance, and it fills
        ''' the odds, runners and flags before returning.
        ''' </summary>
        Private Sub New(race As RaceInfo)
            _Race = race
        End Sub

        Public ReadOnly Property Race As RaceInfo

        ''' <summary>出走馬（単勝オッズがあれば人気順）。</summary>
        Public ReadOnly Property Runners As New List(Of StrategyRunner)

        ''' <summary>
        ''' Counts horse numbers that Create skipped, either because the card marks them scratched
        ''' or because the race has win odds but that number has none available.
        ''' </summary>
        Public Property ScratchCount As Integer

        ''' <summary>単勝オッズがある（取得していない、または出ていない → false）。</summary>
        Public Property HasWinOdds As Boolean

        ''' <summary>出馬表（馬の名前や属性）がある。</summary>
        Public Property HasCard As Boolean

        ''' <summary>賭式のオッズスナップショットを返す（無ければ Nothing）。</summary>
        Public Function OddsOf(bt As BetType) As OddsSnapshot
            Dim s As OddsSnapshot = Nothing
            _odds.TryGetValue(bt, s)
            Return s
        End Function

        ''' <summary>指定賭式に、1つでも有効なオッズがあるか。</summary>
        Public Function HasOdds(bt As BetType) As Boolean
            Dim s = OddsOf(bt)
            ' A snapshot whose entries are all unavailable counts as having no odds, and
            ' HasWinOdds is derived from this check.
            Return s IsNot Nothing AndAlso s.Values.Any(Function(kv) kv.Value.IsAvailable)
        End Function

        ''' <summary>指定レースに対応する一式を作る。</summary>
        ''' <param name="race">対象のレース（馬一覧を含む）。</param>
        ''' <param name="getOdds">賭式 → その賭式の取得済みオッズ（無ければ Nothing）の解決方法。</param>
        Public Shared Function Create(race As RaceInfo, getOdds As Func(Of BetType, OddsSnapshot)) As StrategyRaceData
            If race Is Nothing Then Throw New ArgumentNullException(NameOf(race))
            Dim d = New StrategyRaceData(race)
            ' 賭式ごとのオッズ（値のあるものだけ保持）
            For Each bt In BetTypeInfo.AllBetTypes
                ' getOdds is called once per bet type, and empty snapshots are not stored, so
                ' OddsOf returns Nothing for them just as for missing ones.
                Dim o = getOdds(bt)
                If o IsNot Nothing AndAlso o.Values.Count > 0 Then d._odds(bt) = o
            Next
            Dim win = d.OddsOf(BetType.Win)
            Dim place = d.OddsOf(BetType.Place)
            d.HasWinOdds = d.HasOdds(BetType.Win)
            ' HasCard depends only on the card having entries, including scratched ones.
            d.HasCard = race.Horses.Count > 0

            Dim byNumber As New Dictionary(Of Integer, HorseEntry)
            ' If the card repeats a horse number, the last entry wins.
            For Each e In race.Horses : byNumber(e.Number) = e : Next
            ' 出馬表の馬番に、単勝オッズのある馬番を加える。
            ' 取消の馬（または単勝オッズが出ていない馬）は候補にせず、取消数に数える。
            Dim numbers As New SortedSet(Of Integer)(byNumber.Keys)
            If win IsNot Nothing Then
                For Each k In win.Values.Keys
                    Dim n As Integer
                    ' NumberStyles.None rejects signs and spaces, so only plain-digit keys become
                    ' horse numbers. Numbers that appear only in the win odds are added, and the
                    ' SortedSet removes duplicates and keeps them in ascending order.
                    If Integer.TryParse(k, NumberStyles.None, CultureInfo.InvariantCulture, n) Then numbers.Add(n)
                Next
            End If
            For Each n In numbers
                ' e stays Nothing for a number that comes only from the win odds, so those runners
                ' get no name, jockey or sex/age.
                Dim e As HorseEntry = Nothing : byNumber.TryGetValue(n, e)
                Dim w As OddsValue = OddsValue.Unavailable
                If win IsNot Nothing Then win.Values.TryGetValue(n.ToString(CultureInfo.InvariantCulture), w)
                ' For example, if the race has win odds and horse 5 is on the card with no
                ' available win price, horse 5 is counted as a scratch. If the race has no win
                ' odds at all, only the Scratched flag excludes a horse.
                If (e IsNot Nothing AndAlso e.Scratched) OrElse (d.HasWinOdds AndAlso Not w.IsAvailable) Then
                    d.ScratchCount += 1
                    Continue For
                End If
                Dim r = New StrategyRunner With {
                    .Number = n, .Bracket = race.BracketOf(n)
                }
                ' The Low end of the win value is used as the single win price.
                If w.IsAvailable Then r.WinOdds = w.Low
                Dim pl As OddsValue = OddsValue.Unavailable
                ' The place range maps Low to PlaceMin and High to PlaceMax, and is set only when
                ' this number's place value is available.
                If place IsNot Nothing AndAlso place.Values.TryGetValue(n.ToString(CultureInfo.InvariantCulture), pl) AndAlso pl.IsAvailable Then
                    r.PlaceMin = pl.Low
                    r.PlaceMax = pl.High
                End If
                If e IsNot Nothing Then
                    r.Name = e.Name
                    r.Jockey = e.Jockey
                    r.Trainer = e.Trainer
                    r.Burden = e.Burden
                    r.BodyWeight = e.BodyWeight
                    r.BodyWeightDelta = ParseDelta(e.BodyWeightDiff)
                    SplitSexAge(e.SexAge, r)
                End If
                d.Runners.Add(r)
            Next
            ' When the race has win odds, every kept runner passed the availability check, so each
            ' one has a win price to sort on. Otherwise Runners stay in horse-number order with no
            ' popularity.
            If d.HasWinOdds Then
                ' Runners are sorted by win odds, with ties broken by number, and popularity is
                ' 1-based. For example, #4 at 3.2, #1 at 3.2 and #7 at 5.0 give #1 popularity 1,
                ' #4 popularity 2 and #7 popularity 3.
                Dim sorted = d.Runners.OrderBy(Function(x) x.WinOdds).ThenBy(Function(x) x.Number).ToList()
                For i = 0 To sorted.Count - 1
                    sorted(i).Popularity = i + 1
                Next
                ' Runners is a read-only property, so the sorted order replaces the list contents
                ' in place.
                d.Runners.Clear()
                d.Runners.AddRange(sorted)
            End If
            Return d
        End Function

        ''' <summary>人気順に並べた、オッズのある馬（内部用）。</summary>
        Private Function WinSorted() As List(Of StrategyRunner)
            ' Keeps only runners with a win price, ordered by the popularity that Create assigned.
            Return Runners.
                Where(Function(r) Not Double.IsNaN(r.WinOdds)).
                OrderBy(Function(r) r.Popularity).ToList()
        End Function

        ' ===== 設定項目キー（レース行） =====
        ' 馬の行のキーは <see cref="HorseValue"/> で解決する（1頭ごと）。
        ''' <summary>レースの設定項目キーに対応する値を文字列にする。無ければ Nothing。</summary>
        Public Function RaceValue(key As String) As String
            Dim ci = CultureInfo.InvariantCulture
            ' Keys not matched here fall through to the win-odds prefix, rank and count handling
            ' below.
            Select Case key
                Case "race.place" : Return Race.Key.VenueName
                Case "race.raceNo" : Return Race.Key.RaceNo.ToString(ci)
                ' DayOfWeek counts from Sunday as 0, so the index picks the character for Sunday
                ' first.
                Case "race.weekday" : Return "日月火水木金土".Substring(CInt(Race.Key.RaceDate.DayOfWeek), 1)
                Case "race.startTime" : Return If(Race.TimeKnown, Race.StartTime.ToString("HH:mm", ci), Nothing)
                Case "race.name" : Return If(Race.RaceName, "")
                ' When ClassName is blank, the class falls back to the race name, or to an empty
                ' string.
                Case "race.class" : Return If(String.IsNullOrWhiteSpace(Race.ClassName), If(Race.RaceName, ""), Race.ClassName)
                Case "race.grade" : Return If(Race.Grade, "")
                Case "race.surface" : Return SurfaceOf(Race.Course)
                Case "race.distance"
                    ' Takes the first run of 3 to 5 digits in the course text, so "芝1600" gives
                    ' "1600".
                    Dim km = Regex.Match(If(Race.Course, ""), "\d{3,5}")
                    Return If(km.Success, km.Value, Nothing)
                Case "race.headCount"
                    ' The runner count after scratches is preferred, and the race's stated count
                    ' is used only when no runners were built.
                    If Runners.Count > 0 Then Return Runners.Count.ToString(ci)
                    Return If(Race.HorseCount > 0, Race.HorseCount.ToString(ci), Nothing)
                Case "race.scratchCount"
                    ' Returns Nothing instead of "0" when neither the card nor win odds were
                    ' obtained, because a zero would then mean nothing.
                    Return If(HasCard OrElse HasWinOdds, ScratchCount.ToString(ci), Nothing)
                Case "race.win5Leg" : Return Race.Win5Leg.ToString(ci)
                Case "race.jockeys"
                    ' 出走馬の騎手の一覧（「、」区切り）
                    If Not HasCard Then Return Nothing
                    Return String.Join("、", Runners.Select(Function(r) r.Jockey).Where(Function(j) j <> ""))
            End Select
            If key IsNot Nothing AndAlso key.StartsWith("odds.win.", StringComparison.Ordinal) Then
                ' 単勝の指標: 人気順のオッズ配列から作る
                If Not HasWinOdds Then Return Nothing
                Dim win = WinSorted()
                ' odf returns NaN past the end of the list, so a metric that needs a missing rank
                ' turns into NaN and Num returns Nothing. For example, gap12 with a single priced
                ' horse gives Nothing.
                Dim odf = Function(i As Integer) If(i < win.Count, win(i).WinOdds, Double.NaN)
                Dim idx As Integer
                ' The parsed index is shifted down by one, so 1 reads the top favourite.
                If StrategyCatalog.TryParseFavKey(key, idx) Then Return Num(odf(idx - 1), "0.0##")
                Select Case key
                    Case "odds.win.gap12" : Return Num(odf(1) - odf(0), "0.0##")
                    ' For example, a favourite at 2.0 and a second choice at 4.0 give 0.5,
                    ' formatted as "0.5".
                    Case "odds.win.ratio12" : Return Num(odf(0) / odf(1), "0.0###")
                    Case "odds.win.ratio13" : Return Num(odf(0) / odf(2), "0.0###")
                    Case "odds.win.hasOnePointX" : Return If(win.Any(Function(r) r.WinOdds >= 1 AndAlso r.WinOdds < 2), "はい", "いいえ")
                    Case "odds.win.count1to9_9"
                        Return win.AsEnumerable().Count(Function(r) r.WinOdds >= 1 AndAlso r.WinOdds < 10).ToString(ci)
                    Case "odds.win.countUnder10" : Return win.AsEnumerable().Count(Function(r) r.WinOdds < 10).ToString(ci)
                    Case "odds.win.countUnder20" : Return win.AsEnumerable().Count(Function(r) r.WinOdds < 20).ToString(ci)
                    ' Unlike the other count thresholds, this one includes 30 itself.
                    Case "odds.win.countUnder30" : Return win.AsEnumerable().Count(Function(r) r.WinOdds <= 30).ToString(ci)
                    Case "odds.win.count20s" : Return win.AsEnumerable().Count(Function(r) r.WinOdds >= 20 AndAlso r.WinOdds < 30).ToString(ci)
                    ' Guarded because Max throws on an empty sequence.
                    Case "odds.win.max" : Return If(win.Count = 0, Nothing, Num(win.Max(Function(r) r.WinOdds), "0.0##"))
                    Case Else : Return Nothing
                End Select
            End If
            Dim bt As BetType, rank As Integer
            ' Rank keys read that bet type's own popularity ranking, not the runners' win-based
            ' popularity.
            If StrategyCatalog.TryParseRankKey(key, bt, rank) Then
                ' 人気順位別のオッズ（例: 単勝の3番人気）
                If Not HasOdds(bt) Then Return Nothing
                ' A rank that the snapshot does not contain yields Nothing.
                Dim row = OddsOf(bt).Ranked().FirstOrDefault(Function(x) x.Popularity = rank)
                Return If(row Is Nothing, Nothing, Num(row.Odds.Low, "0.0##"))
            End If
            For Each kv In StrategyCatalog.OddsTypeNames
                ' 賭式ごとの、有効なオッズの件数
                If key = $"odds.{kv.Key}.count" Then
                    If Not HasOdds(kv.Value) Then Return Nothing
                    Return OddsOf(kv.Value).Values.AsEnumerable().Count(Function(v) v.Value.IsAvailable).ToString(ci)
                End If
            Next
            ' Unknown keys, including a Nothing key, end up here.
            Return Nothing
        End Function

        Private Shared Function SurfaceOf(course As String) As String
            Dim s = (If(course, "")).Trim()
            ' The surface is decided by the first character after trimming, and any other prefix
            ' yields Nothing.
            If s.StartsWith("芝", StringComparison.Ordinal) Then Return "芝"
            If s.StartsWith("ダ", StringComparison.Ordinal) Then Return "ダート"
            If s.StartsWith("障", StringComparison.Ordinal) Then Return "障害"
            Return Nothing
        End Function

        ' ===== 馬の設定項目列 =====
        ''' <summary>その馬の、キー <paramref name="key"/> の値を文字列にする。無ければ Nothing。</summary>
        Public Shared Function HorseValue(r As StrategyRunner, key As String) As String
            Dim ci = CultureInfo.InvariantCulture
            Select Case key
                Case "horse.umaban" : Return r.Number.ToString(ci)
                ' Zero bracket or popularity, and empty strings in the lines below, are treated as
                ' missing and return Nothing.
                Case "horse.waku" : Return If(r.Bracket > 0, r.Bracket.ToString(ci), Nothing)
                Case "horse.popularity" : Return If(r.Popularity > 0, r.Popularity.ToString(ci), Nothing)
                ' Win, place and burden values go through Num, so NaN gives Nothing.
                Case "horse.winOdds" : Return Num(r.WinOdds, "0.0##")
                Case "horse.placeMin" : Return Num(r.PlaceMin, "0.0##")
                Case "horse.placeMax" : Return Num(r.PlaceMax, "0.0##")
                Case "horse.name" : Return If(r.Name = "", Nothing, r.Name)
                Case "horse.sex" : Return If(r.Sex = "", Nothing, r.Sex)
                Case "horse.age" : Return If(r.Age > 0, r.Age.ToString(ci), Nothing)
                ' Unknown sex gives Nothing, not "いいえ".
                Case "horse.isGelding" : Return If(r.Sex = "", Nothing, If(r.Sex = "セン", "はい", "いいえ"))
                Case "horse.weightAbs" : Return If(r.BodyWeight > 0, r.BodyWeight.ToString(ci), Nothing)
                Case "horse.weightDelta" : Return If(r.BodyWeightDelta.HasValue, r.BodyWeightDelta.Value.ToString(ci), Nothing)
                Case "horse.jockey" : Return If(r.Jockey = "", Nothing, r.Jockey)
                Case "horse.trainer" : Return If(r.Trainer = "", Nothing, r.Trainer)
                Case "horse.futan" : Return Num(r.Burden, "0.0##")
                Case Else : Return Nothing
            End Select
        End Function

        Private Shared Function ParseDelta(text As String) As Integer?
            ' Full-width plus and the U+2212 minus are mapped to ASCII, and ASCII spaces are
            ' removed. For example, "＋ 4" becomes "+4", which parses to 4.
            Dim t = (If(text, "")).Trim().Replace("＋", "+").Replace("−", "-").Replace(" ", "")
            If t = "" OrElse Not DeltaRe.IsMatch(t) Then Return Nothing
            Dim v As Integer
            ' TryParse also covers digit strings too large for Integer, which return Nothing.
            If Integer.TryParse(t, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, v) Then Return v
            Return Nothing
        End Function

        ''' <summary>
        ''' 馬の性齢（牡3→牡、牝4→牝、せん・セ・騸→セン）を分解し、r に入れる。
        ''' </summary>
        Private Shared Sub SplitSexAge(text As String, r As StrategyRunner)
            Dim t = (If(text, "")).Trim()
            If t = "" Then Return
            ' Sex is set by prefix only, and an unrecognised prefix leaves Sex unset while the age
            ' is still read. For example, "牝4" gives Sex 牝 and Age 4.
            If t.StartsWith("牡", StringComparison.Ordinal) Then
                r.Sex = "牡"
            ElseIf t.StartsWith("牝", StringComparison.Ordinal) Then
                r.Sex = "牝"
            ElseIf t.StartsWith("せん", StringComparison.Ordinal) OrElse t.StartsWith("セ", StringComparison.Ordinal) OrElse t.StartsWith("騸", StringComparison.Ordinal) Then
                r.Sex = "セン"
            End If
            ' The first digit run is taken as the age, wherever it sits in the text.
            Dim m = Regex.Match(t, "\d+")
            If m.Success Then r.Age = Integer.Parse(m.Value, CultureInfo.InvariantCulture)
        End Sub

        Private Shared Function Num(v As Double, Optional format As String = "0.0##") As String
            ' Infinity is also rejected here, for example a ratio whose divisor is zero.
            If Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Return Nothing
            Return v.ToString(format, CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
