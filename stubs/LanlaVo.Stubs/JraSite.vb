' Stand-in for the JRA website (www.jra.go.jp), used for running and testing the program.
' It is NOT the real site and holds no real data: every venue, race, horse, odds figure and
' result is made up from a seed per date. It serves the pages the program reads
' (/work/shared/hosts.md section 1): POST /JRADB/accessD|accessS|accessO.html, cname=<key>,
' Shift-JIS HTML. Keys are invented here and decoded without state (CC checks the rest):
'   pw01dli00/F3 (accessD)  venue list, card side: today and tomorrow
'   pw01sli00/AF (accessS)  venue list, results side: today and the 730 days before
'   pw01drl10PPYYYYKKNNyyyyMMdd/CC (accessD), pw01srl… (accessS)  races of venue PP that day
'   pw15Tou10PPYYYYKKNNRRyyyyMMdd/CC (accessO)  odds of race RR, T = 1 単勝複勝, 3 枠連, 4 馬連,
'                                                5 ワイド, 6 馬単, 7 3連複, 8 3連単
'   pw01sde10PPYYYYKKNNRRyyyyMMdd/CC (accessS)  result of race RR
' Day layout (JST): on the day the process started, race R of the v-th venue starts at
' (start time floored to 10 min, kept within 03:10-21:00) - 3 h + (R-1)*30 min + v*10 min;
' on other days at 10:00 + the same offsets. Sale opens 2 h before the start, closes 1 min
' before it, and the result is out 6 min after it.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Serves made-up JRA pages from seeded data: Handle takes the cname key from a POST body or a
''' CNAME query string, and Render rebuilds the expected key with its two-character check and the
''' expected access page before building a venue list, race list, odds page or result page as
''' Shift-JIS HTML, else a 404. A day's races come from RacesOf, which builds 12 per venue through
''' MakeRace with Prng seeds of date, venue and race number, caches them under a lock and clears the
''' cache once it holds more than 60 days. Race list, odds and result pages read the clock once and
''' ask JraRace.State what may be shown. Odds come from a new JraBook for that moment, capped at the
''' deadline. FinishOrder draws the finishing order once from the deadline odds and keeps it on the
''' race object.
''' </summary>
Public Enum JraSaleState
    NoRace = 0
    BeforeSale = 1
    OnSale = 2
    Closed = 3
    Finished = 4
End Enum

Public NotInheritable Class JraHorse
    Public Number As Integer
    Public Bracket As Integer
    Public Name As String
    Public SexAge As String
    Public Jockey As String
    Public Trainer As String
    Public Burden As Double
    Public BodyWeight As Integer
    Public WeightDiff As Integer
    Public Scratched As Boolean
    Public ScratchNote As String = ""   ' 取消 or 除外
    Friend Strength As Double
    Friend Phase As Double
End Class

Public NotInheritable Class JraRace
    Public Day As Date
    Public PlaceCode As Integer
    Public VenueName As String
    Public Kai As Integer
    Public Nichi As Integer
    Public RaceNo As Integer
    Public StartTime As DateTime
    Public Name As String
    Public ClassName As String
    Public Grade As String = ""
    Public Surface As String
    Public Distance As Integer
    Public Win5Leg As Integer
    Public Horses As New List(Of JraHorse)
    Private _order As List(Of Integer)

    Public ReadOnly Property SaleOpens As DateTime
        Get
            Return StartTime.AddMinutes(-120)
        End Get
    End Property
    Public ReadOnly Property Deadline As DateTime
        Get
            Return StartTime.AddMinutes(-1)
        End Get
    End Property
    Public ReadOnly Property ResultAt As DateTime
        Get
            Return StartTime.AddMinutes(6)
        End Get
    End Property

    Public Function State(now As DateTime) As JraSaleState
        If now < SaleOpens Then Return JraSaleState.BeforeSale
        If now < Deadline Then Return JraSaleState.OnSale
        If now < ResultAt Then Return JraSaleState.Closed
        Return JraSaleState.Finished
    End Function

    ''' <summary>Starters in finishing order, drawn (seeded) from the final win probabilities.
    ''' Fixed in advance; only shown once State is Finished.</summary>
    Public Function FinishOrder() As IReadOnlyList(Of Integer)
        If _order Is Nothing Then
            Dim b As New JraBook(Me, Deadline)
            Dim g As New Prng("finish", Day.ToString("yyyyMMdd", CultureInfo.InvariantCulture), PlaceCode, RaceNo)
            Dim left = Horses.Where(Function(h) Not h.Scratched).Select(Function(h) h.Number).ToList()
            Dim order As New List(Of Integer)
            While left.Count > 0
                Dim u = g.NextDouble() * left.Sum(Function(x) b.Prob(x))
                Dim pick = left(left.Count - 1)
                For Each x In left
                    u -= b.Prob(x)
                    If u < 0 Then pick = x : Exit For
                Next
                order.Add(pick)
                left.Remove(pick)
            End While
            _order = order
        End If
        Return _order
    End Function
End Class

''' <summary>Small deterministic generator (Park-Miller), seeded from a hash of its parts.</summary>
Friend NotInheritable Class Prng
    Private _s As Long

    Public Sub New(ParamArray parts As Object())
        Dim h As Long = 19
        For Each p In parts
            For Each ch In Convert.ToString(p, CultureInfo.InvariantCulture) & "|"
                h = (h * 131 + AscW(ch)) Mod 2147483647
            Next
        Next
        _s = If(h = 0, 1, h)
        For i = 1 To 4 : NextDouble() : Next
    End Sub

    Public Function NextDouble() As Double
        _s = (_s * 48271) Mod 2147483647
        Return (_s - 1) / 2147483646.0
    End Function

    Public Function Int(count As Integer) As Integer
        Return Math.Min(count - 1, CInt(Math.Floor(NextDouble() * count)))
    End Function

    Public Function Gauss() As Double
        Return Math.Sqrt(-2 * Math.Log(1 - NextDouble())) * Math.Cos(2 * Math.PI * NextDouble())
    End Function
End Class

''' <summary>All odds of one race at one moment. Win probabilities drift with the clock; the
''' other types follow from them (Harville) with JRA-like takeouts. 0 = not available.</summary>
Friend NotInheritable Class JraBook
    ' Index: 1 win, 2 place, 3 枠連, 4 馬連, 5 ワイド, 6 馬単, 7 3連複, 8 3連単.
    Public Shared ReadOnly Takeout As Double() = {0, 0.2, 0.2, 0.225, 0.225, 0.225, 0.25, 0.25, 0.275}
    Public Count As Integer
    Public Places As Integer
    Public Prob(18) As Double
    Public Win(18), PlaceLo(18), PlaceHi(18) As Double
    Public Qn(18, 18), Ex(18, 18), WideLo(18, 18), WideHi(18, 18), Brk(8, 8) As Double
    Public Trio(18, 18, 18), Tri(18, 18, 18) As Double
    Private ReadOnly _pq(18) As Double, _wq(18, 18) As Double
    Private ReadOnly _starters As List(Of Integer)

    Public Sub New(r As JraRace, at As DateTime)
        Count = r.Horses.Count
        Dim tau = Math.Floor(at.TimeOfDay.TotalSeconds / 10) / 6   ' minutes, in 10-second steps
        Dim sum = 0.0
        For Each h In r.Horses
            If h.Scratched Then Continue For
            ' Each horse's weight is its seeded strength plus a fixed sine drift over the time of
            ' day, and no bets are counted, so a given race and moment always gives the same odds.
            ' On the real site, odds come from the money in each pari-mutuel pool.
            Prob(h.Number) = Math.Exp(h.Strength + 0.15 * Math.Sin(2 * Math.PI * tau / (9 + 1.7 * h.Number) + h.Phase))
            sum += Prob(h.Number)
        Next
        _starters = r.Horses.Where(Function(h) Not h.Scratched).Select(Function(h) h.Number).ToList()
        For Each i In _starters : Prob(i) /= sum : Next
        Places = If(_starters.Count >= 8, 3, 2)

        Dim top(18) As Double, exP(18, 18) As Double, triP(18, 18, 18) As Double
        For Each i In _starters
            top(i) += Prob(i)
            Win(i) = Odds(1, Prob(i))
            For Each j In _starters
                If j = i Then Continue For
                Dim p2 = Prob(i) * Prob(j) / (1 - Prob(i))
                exP(i, j) = p2
                top(j) += p2
                Ex(i, j) = Odds(6, p2)
                For Each k In _starters
                    If k = i OrElse k = j Then Continue For
                    Dim p3 = p2 * Prob(k) / (1 - Prob(i) - Prob(j))
                    triP(i, j, k) = p3
                    If Places = 3 Then top(k) += p3
                    Tri(i, j, k) = Odds(8, p3)
                Next
            Next
        Next
        Dim bp(8, 8) As Double
        For Each i In _starters
            _pq(i) = top(i) / Places
            For Each j In _starters
                If j <= i Then Continue For
                Dim q = exP(i, j) + exP(j, i)
                Qn(i, j) = Odds(4, q)
                Dim a = Math.Min(r.Horses(i - 1).Bracket, r.Horses(j - 1).Bracket)
                Dim c = Math.Max(r.Horses(i - 1).Bracket, r.Horses(j - 1).Bracket)
                bp(a, c) += q
                Dim w = 0.0
                For Each k In _starters
                    If k = i OrElse k = j Then Continue For
                    Dim t = triP(i, j, k) + triP(i, k, j) + triP(j, i, k) + triP(j, k, i) + triP(k, i, j) + triP(k, j, i)
                    w += t
                    If k > j Then Trio(i, j, k) = Odds(7, t)
                Next
                _wq(i, j) = w / 3
            Next
        Next
        For a = 1 To 8
            For c = a To 8
                Brk(a, c) = Odds(3, bp(a, c))
            Next
        Next
        For Each i In _starters
            Dim others = _starters.Where(Function(x) x <> i).OrderByDescending(Function(x) _pq(x)).ToList()
            PlaceLo(i) = PlacePay(i, others.Take(Places - 1))
            PlaceHi(i) = PlacePay(i, others.Skip(others.Count - (Places - 1)))
            For Each j In _starters
                If j <= i Then Continue For
                Dim pays = _starters.Where(Function(k) k <> i AndAlso k <> j).Select(Function(k) WidePay(i, j, k)).ToList()
                WideLo(i, j) = pays.Min()
                WideHi(i, j) = pays.Max()
            Next
        Next
    End Sub

    Private Shared Function Clamp(x As Double) As Double
        Return Math.Min(99999.9, Math.Max(1.0, Math.Floor(x * 10) / 10))
    End Function

    Private Shared Function Odds(kind As Integer, p As Double) As Double
        Return If(p <= 0, 0, Clamp((1 - Takeout(kind)) / p))
    End Function

    ''' <summary>Place odds of i when the other placed horses are the given ones (pari-mutuel
    ''' split of the net pool in equal parts among the placed horses).</summary>
    Public Function PlacePay(i As Integer, others As IEnumerable(Of Integer)) As Double
        Dim rest = (1 - Takeout(2)) - _pq(i) - others.Sum(Function(x) _pq(x))
        Return Clamp(1 + rest / (Places * _pq(i)))
    End Function

    ''' <summary>Wide odds of the pair i-j when k is the other horse in the first three.</summary>
    Public Function WidePay(i As Integer, j As Integer, k As Integer) As Double
        Dim q = Function(a As Integer, b As Integer) _wq(Math.Min(a, b), Math.Max(a, b))
        Return Clamp(1 + ((1 - Takeout(5)) - q(i, j) - q(i, k) - q(j, k)) / (3 * q(i, j)))
    End Function

    ''' <summary>Every available odds value of one type (low end for ranges), for popularity.</summary>
    Public Function AllOdds(kind As Integer) As List(Of Double)
        Dim v As New List(Of Double)
        For i = 1 To 18
            v.Add(If(kind = 1, Win(i), If(kind = 2, PlaceLo(i), 0)))
            For j = 1 To 18
                Select Case kind
                    Case 3 : If i <= 8 AndAlso j <= 8 Then v.Add(Brk(i, j))
                    Case 4 : v.Add(Qn(i, j))
                    Case 5 : v.Add(WideLo(i, j))
                    Case 6 : v.Add(Ex(i, j))
                    Case 7, 8
                        For k = 1 To 18
                            v.Add(If(kind = 7, Trio(i, j, k), Tri(i, j, k)))
                        Next
                End Select
            Next
        Next
        Return v.Where(Function(x) x > 0).ToList()
    End Function

    Public Function Popularity(kind As Integer, odds As Double) As Integer
        Return 1 + AllOdds(kind).Where(Function(x) x < odds - 0.00001).Count()
    End Function
End Class

Public NotInheritable Class JraSite
    Implements IStubSite

    Public Shared ReadOnly VenueNames As String() = {"", "札幌", "函館", "福島", "新潟", "東京", "中山", "中京", "京都", "阪神", "小倉"}
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly Sjis As Encoding = MakeShiftJis()
    Private Shared ReadOnly Anchor As DateTime = MakeAnchor()
    Private Shared ReadOnly Days As New Dictionary(Of Date, List(Of JraRace))
    Private Shared ReadOnly KindNames As String() = {"", "単勝・複勝", "", "枠連", "馬連", "ワイド", "馬単", "3連複", "3連単"}
    Private Shared ReadOnly WakuColors As String() = {"", "白", "黒", "赤", "青", "黄", "緑", "橙", "桃"}
    Private Shared ReadOnly Turf As Integer() = {1200, 1400, 1600, 1800, 2000, 2200, 2400, 2500}
    Private Shared ReadOnly Dirt As Integer() = {1000, 1150, 1200, 1400, 1600, 1700, 1800, 1900, 2100}
    ' Race classes by race number: label, condition, youngest age, oldest age.
    Private Shared ReadOnly Classes As String() = {
        "3歳未勝利|馬齢|3|3", "3歳未勝利|馬齢|3|3", "3歳未勝利|馬齢|3|3", "3歳1勝クラス|馬齢|3|3",
        "3歳以上1勝クラス|定量|3|6", "3歳以上1勝クラス|定量|3|6", "3歳以上1勝クラス|定量|3|6",
        "3歳以上2勝クラス|定量|3|6", "3歳以上2勝クラス|ハンデ|3|6", "3歳以上3勝クラス|ハンデ|3|6",
        "3歳以上オープン|別定|3|7", "4歳以上2勝クラス|定量|4|7"}
    Private Shared ReadOnly SpecialNames As String() = {"朝霧", "夕凪", "白樺", "青葉", "紅葉", "若鮎", "星空", "春風", "潮騒", "雪月", "山吹", "浜風"}
    Private Shared ReadOnly MainNames As String() = {"オリオン", "ペガサス", "アルタイル", "スピカ", "ベガ", "カノープス", "リゲル", "ポラリス", "デネブ", "ミラク"}
    Private Shared ReadOnly MainSuffixes As String() = {"ステークス", "カップ", "記念", "賞"}
    Private Shared ReadOnly Prefixes As String() = {
        "アオイ", "アカツキ", "アサヒ", "イブキ", "ウミカゼ", "カガヤキ", "キタノ", "ギンガ", "クレナイ", "コハク",
        "サクラ", "シラユキ", "スズカゼ", "ソラノ", "タイヨウ", "チヨノ", "ツキノ", "トキノ", "ナギサ", "ハヤテ",
        "ヒカリ", "フブキ", "ホシノ", "マツカゼ", "ミナモ", "ムサシ", "ヤマト", "ユウヒ", "ヨアケ", "ワカバ"}
    Private Shared ReadOnly Suffixes As String() = {
        "アロー", "ウイング", "エース", "オーラ", "カイザー", "キング", "クイーン", "グローリー", "ジェット", "シャイン",
        "スター", "ストーム", "セイル", "ダンサー", "ティアラ", "ドリーム", "ナイト", "ノヴァ", "バロン", "ビート",
        "フェザー", "ブレイブ", "プリンス", "ホープ", "ボルト", "ミラクル", "メロディ", "ライト", "リバティ", "ロマン"}
    Private Shared ReadOnly Jockeys As String() = {
        "青木翔", "石川蓮", "上田大", "大野拓", "岡本陸", "小川颯", "加藤悠", "木村湊", "工藤新", "小林陽", "斉藤樹",
        "坂本優", "清水蒼", "杉山匠", "高田隼", "田村律", "中島航", "西村奏", "野口輝", "原田誠", "平野颯", "松本隼"}
    Private Shared ReadOnly Trainers As String() = {
        "（美浦）浅野", "（美浦）井上", "（美浦）大橋", "（美浦）川村", "（美浦）菊地", "（美浦）佐々木", "（美浦）関口",
        "（栗東）谷口", "（栗東）寺田", "（栗東）中村", "（栗東）藤井", "（栗東）松田", "（栗東）宮本", "（栗東）吉田"}

    Public Sub New(dataDir As String)
        ' Nothing is stored: every page comes from the date seed and the clock.
    End Sub

    Private Shared Function MakeShiftJis() As Encoding
        ' .NET Framework and Mono have code page 932 built in. The CodePages provider is only a
        ' fallback: under Mono, once registered, it breaks HttpListener (it asks Win32 for the
        ' ANSI code page).
        Try
            Return Encoding.GetEncoding(932)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Return Encoding.GetEncoding(932)
        End Try
    End Function

    Private Shared Function MakeAnchor() As DateTime
        Dim t = JstNow()
        Try
            Dim started = DateTime.SpecifyKind(Process.GetCurrentProcess().StartTime.ToUniversalTime().AddHours(9), DateTimeKind.Unspecified)
            If started <= t AndAlso t - started < TimeSpan.FromHours(12) Then t = started
        Catch ex As Exception
        End Try
        Dim m = Math.Min(Math.Max(Math.Floor(t.TimeOfDay.TotalMinutes / 10) * 10, 190), 1260)
        Return t.Date.AddMinutes(m)
    End Function

    ' ---- Data other stand-ins can share (all times JST, Kind Unspecified) ----

    Public Shared Function JstNow() As DateTime
        Return DateTime.SpecifyKind(DateTime.UtcNow.AddHours(9), DateTimeKind.Unspecified)
    End Function

    ''' <summary>Place codes racing that day (2 or 3, ascending).</summary>
    Public Shared Function VenuesOf(day As Date) As IReadOnlyList(Of Integer)
        Dim g As New Prng("venues", day.ToString("yyyyMMdd", Inv))
        Dim codes = Enumerable.Range(1, 10).OrderBy(Function(x) g.NextDouble()).ToList()
        Return codes.Take(If(g.NextDouble() < 0.6, 3, 2)).OrderBy(Function(x) x).ToList()
    End Function

    ''' <summary>Every race of the day (12 per venue), generated once and cached.</summary>
    Public Shared Function RacesOf(day As Date) As IReadOnlyList(Of JraRace)
        day = day.Date
        SyncLock Days
            Dim list As List(Of JraRace) = Nothing
            If Days.TryGetValue(day, list) Then Return list
            If Days.Count > 60 Then Days.Clear()
            list = New List(Of JraRace)
            Dim codes = VenuesOf(day)
            For v = 0 To codes.Count - 1
                For no = 1 To 12
                    list.Add(MakeRace(day, codes(v), v, no))
                Next
            Next
            ' WIN5: the five latest 9R-11R races of the day, legs in start order.
            Dim legs = list.Where(Function(r) r.RaceNo >= 9 AndAlso r.RaceNo <= 11).OrderBy(Function(r) r.StartTime).ToList()
            legs = legs.Skip(legs.Count - 5).ToList()
            For i = 0 To legs.Count - 1
                legs(i).Win5Leg = i + 1
            Next
            Days(day) = list
            Return list
        End SyncLock
    End Function

    Public Shared Function FindRace(day As Date, placeCode As Integer, raceNo As Integer) As JraRace
        Return RacesOf(day).FirstOrDefault(Function(r) r.PlaceCode = placeCode AndAlso r.RaceNo = raceNo)
    End Function

    ''' <summary>The day's five WIN5 legs, leg 1 first (each race carries VenueName, RaceNo,
    ''' StartTime, Deadline and Horses with Number, Name, Scratched).</summary>
    Public Shared Function Win5Legs(day As Date) As IReadOnlyList(Of JraRace)
        Return RacesOf(day).Where(Function(r) r.Win5Leg > 0).OrderBy(Function(r) r.Win5Leg).ToList()
    End Function

    Public Shared Function RaceHorses(day As Date, placeCode As Integer, raceNo As Integer) As IReadOnlyList(Of JraHorse)
        Dim r = FindRace(day, placeCode, raceNo)
        Return If(r Is Nothing, Nothing, r.Horses)
    End Function

    Public Shared Function SaleStateOf(day As Date, placeCode As Integer, raceNo As Integer, Optional now As DateTime? = Nothing) As JraSaleState
        Dim r = FindRace(day, placeCode, raceNo)
        Return If(r Is Nothing, JraSaleState.NoRace, r.State(If(now, JstNow())))
    End Function

    Public Shared Function IsOnSale(day As Date, placeCode As Integer, raceNo As Integer, Optional now As DateTime? = Nothing) As Boolean
        Return SaleStateOf(day, placeCode, raceNo, now) = JraSaleState.OnSale
    End Function

    ''' <summary>Win odds by horse number (0 = scratched) as the site shows them at that moment
    ''' (frozen at the deadline).</summary>
    Public Shared Function WinOdds(r As JraRace, Optional now As DateTime? = Nothing) As Double()
        Dim t = If(now, JstNow())
        Return New JraBook(r, If(t < r.Deadline, t, r.Deadline)).Win.ToArray()
    End Function

    Private Shared Function FirstPost(day As Date) As DateTime
        Return If(day = Anchor.Date, Anchor.AddHours(-3), day.AddHours(10))
    End Function

    Private Shared Function KaiOf(day As Date, code As Integer) As Integer
        Return ((day.DayOfYear - 1) \ 56 + code) Mod 5 + 1
    End Function

    Private Shared Function NichiOf(day As Date) As Integer
        Return (day.DayOfYear - 1) Mod 8 + 1
    End Function

    Private Shared Function MakeRace(day As Date, code As Integer, v As Integer, no As Integer) As JraRace
        Dim g As New Prng("race", day.ToString("yyyyMMdd", Inv), code, no)
        Dim r As New JraRace With {
            .Day = day, .PlaceCode = code, .VenueName = VenueNames(code), .RaceNo = no,
            .Kai = KaiOf(day, code), .Nichi = NichiOf(day),
            .StartTime = FirstPost(day).AddMinutes((no - 1) * 30 + v * 10)}
        r.Surface = If(g.NextDouble() < If(no = 11, 0.75, 0.5), "芝", "ダート")
        Dim dists = If(r.Surface = "芝", Turf, Dirt)
        r.Distance = dists(g.Int(dists.Length))
        Dim cls = Classes(no - 1).Split("|"c)
        Select Case no
            Case 9, 10, 12
                r.Name = SpecialNames(g.Int(SpecialNames.Length)) & "特別"
                r.ClassName = cls(0)
            Case 11
                r.Name = MainNames(g.Int(MainNames.Length)) & MainSuffixes(g.Int(MainSuffixes.Length))
                Dim u = g.NextDouble()
                r.Grade = If(u < 0.05, "G1", If(u < 0.2, "G2", If(u < 0.5, "G3", If(u < 0.7, "L", ""))))
                r.ClassName = cls(0)
            Case Else
                r.Name = cls(0)
                r.ClassName = cls(1)
        End Select
        Dim count = 8 + g.Int(11)
        If count < 14 AndAlso g.NextDouble() < 0.5 Then count = 14 + g.Int(5)
        Dim minAge = CInt(cls(2)), maxAge = CInt(cls(3))
        Dim names As New HashSet(Of String), riders As New HashSet(Of String)
        Dim scratched = 0
        For n = 1 To count
            Dim h As New JraHorse With {.Number = n, .Bracket = BracketOf(n, count)}
            Do
                h.Name = Prefixes(g.Int(Prefixes.Length)) & Suffixes(g.Int(Suffixes.Length))
            Loop Until names.Add(h.Name)
            Do
                h.Jockey = Jockeys(g.Int(Jockeys.Length))
            Loop Until riders.Add(h.Jockey)
            h.Trainer = Trainers(g.Int(Trainers.Length))
            Dim female = g.NextDouble() < 0.35
            Dim age = minAge + g.Int(maxAge - minAge + 1)
            h.SexAge = If(female, "牝", If(age >= 4 AndAlso g.NextDouble() < 0.15, "セ", "牡")) & age.ToString(Inv)
            h.Burden = If(female, 55, 57) + If(age > 3, 1, 0) - If(g.NextDouble() < 0.15, 1 + g.Int(3), 0)
            h.BodyWeight = If(female, 430, 460) + g.Int(70)
            h.WeightDiff = 2 * g.Int(9) - 8
            h.Strength = g.Gauss() * 0.8
            h.Phase = g.NextDouble() * 2 * Math.PI
            If g.NextDouble() < 0.01 AndAlso scratched < 2 Then
                scratched += 1
                h.Scratched = True
                h.ScratchNote = If(g.NextDouble() < 0.75, "取消", "除外")
            End If
            r.Horses.Add(h)
        Next
        Return r
    End Function

    ''' <summary>JRA bracket rule: up to 8 horses one per bracket, else the last brackets take one more.</summary>
    Private Shared Function BracketOf(n As Integer, count As Integer) As Integer
        If count <= 8 Then Return n
        Dim small = count \ 8, firstBig = 8 - count Mod 8
        If n <= firstBig * small Then Return (n - 1) \ small + 1
        Return firstBig + (n - firstBig * small - 1) \ (small + 1) + 1
    End Function

    Private Shared Function SoldKinds(r As JraRace) As Integer()
        Return If(r.Horses.Count >= 9, {1, 3, 4, 5, 6, 7, 8}, {1, 4, 5, 6, 7, 8})
    End Function

    ' ---- Keys ----

    Private Shared Function Body(day As Date, code As Integer, no As Integer) As String
        Return "10" & code.ToString("00", Inv) & day.ToString("yyyy", Inv) & KaiOf(day, code).ToString("00", Inv) &
               NichiOf(day).ToString("00", Inv) & If(no > 0, no.ToString("00", Inv), "") & day.ToString("yyyyMMdd", Inv)
    End Function

    Private Shared Function Signed(s As String) As String
        Const Digits = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim sum = 0
        For i = 0 To s.Length - 1
            sum = (sum + AscW(s(i)) * (i + 7)) Mod 1296
        Next
        Return s & "/" & Digits(sum \ 36) & Digits(sum Mod 36)
    End Function

    Private Shared Function ListKey(day As Date, code As Integer, results As Boolean) As String
        Return Signed(If(results, "pw01srl", "pw01drl") & Body(day, code, 0))
    End Function

    Private Shared Function OddsKey(r As JraRace, kind As Integer) As String
        Return Signed("pw15" & kind.ToString(Inv) & "ou" & Body(r.Day, r.PlaceCode, r.RaceNo))
    End Function

    Private Shared Function ResultKey(r As JraRace) As String
        Return Signed("pw01sde" & Body(r.Day, r.PlaceCode, r.RaceNo))
    End Function

    ' ---- HTTP ----

    Public Sub Handle(ctx As HttpListenerContext) Implements IStubSite.Handle
        Dim path = ctx.Request.Url.AbsolutePath
        Dim key As String = Nothing
        If ctx.Request.HttpMethod = "POST" Then
            For Each pair In ReadBody(ctx).Split("&"c)
                Dim kv = pair.Split({"="c}, 2)
                If kv.Length = 2 AndAlso kv(0).Equals("cname", StringComparison.OrdinalIgnoreCase) Then
                    key = Uri.UnescapeDataString(kv(1).Replace("+", " "))
                End If
            Next
        Else
            key = ctx.Request.QueryString("CNAME")
        End If
        Dim html As String = Nothing
        Dim slash = path.LastIndexOf("/JRADB/", StringComparison.OrdinalIgnoreCase)
        If slash >= 0 AndAlso key IsNot Nothing Then
            html = Render(path.Substring(slash + 7).ToLowerInvariant(), key, JstNow())
        End If
        ctx.Response.Headers("Cache-Control") = "no-cache"
        If html Is Nothing Then
            Send(ctx, 404, "text/html; charset=Shift_JIS", Sjis.GetBytes("<html><body>JRA stand-in: no such page</body></html>"))
        Else
            Send(ctx, 200, "text/html; charset=Shift_JIS", Sjis.GetBytes(html))
        End If
    End Sub

    Private Shared ReadOnly KeyRe As New Regex("^(pw01[ds]rl|pw15[1345678]ou|pw01sde)10(\d{2})\d{8}(\d{2})?(\d{8})/[0-9A-Z]{2}$")

    ''' <summary>The page for a key, or Nothing (404) when the key names nothing that exists now.</summary>
    Private Shared Function Render(access As String, key As String, now As DateTime) As String
        If key = "pw01dli00/F3" Then Return If(access = "accessd.html", VenueList(False, now), Nothing)
        If key = "pw01sli00/AF" Then Return If(access = "accesss.html", VenueList(True, now), Nothing)
        Dim m = KeyRe.Match(key)
        Dim day As Date
        If Not m.Success OrElse Not Date.TryParseExact(m.Groups(4).Value, "yyyyMMdd", Inv, DateTimeStyles.None, day) Then Return Nothing
        Dim code = CInt(m.Groups(2).Value)
        Dim prefix = m.Groups(1).Value
        Dim r = FindRace(day, code, If(m.Groups(3).Success, CInt(m.Groups(3).Value), 1))
        If r Is Nothing Then Return Nothing
        Select Case prefix
            Case "pw01drl", "pw01srl"
                Dim results = prefix = "pw01srl"
                If key <> ListKey(day, code, results) OrElse access <> If(results, "accesss.html", "accessd.html") Then Return Nothing
                Return RaceList(day, code, now)
            Case "pw01sde"
                If key <> ResultKey(r) OrElse access <> "accesss.html" Then Return Nothing
                Return ResultPage(r, now)
            Case Else
                Dim kind = CInt(prefix.Substring(4, 1))
                If key <> OddsKey(r, kind) OrElse access <> "accesso.html" Then Return Nothing
                Return OddsPage(r, kind, now)
        End Select
    End Function

    ' ---- Pages ----

    Private Shared Function Hm(t As DateTime) As String
        Return t.Hour.ToString(Inv) & "時" & t.Minute.ToString("00", Inv) & "分"
    End Function

    Private Shared Function DayText(d As Date) As String
        Return $"{d.Year}年{d.Month}月{d.Day}日（{"日月火水木金土"(d.DayOfWeek)}曜）"
    End Function

    Private Shared Function F1(x As Double) As String
        Return x.ToString("0.0", Inv)
    End Function

    Private Shared Function OddsText(x As Double) As String
        Return If(x > 0, F1(x), "取消")
    End Function

    Private Shared Function Act(page As String, key As String) As String
        Return "<a href=""#"" onclick=""return doAction('/JRADB/" & page & "','" & key & "');"">"
    End Function

    Private Shared Function Page(title As String) As StringBuilder
        Dim sb As New StringBuilder(16384)
        sb.Append("<!DOCTYPE html>" & vbLf & "<html lang=""ja""><head><meta charset=""Shift_JIS""><title>").Append(title).
           Append("｜JRA</title></head>" & vbLf & "<body><div id=""contents"">" & vbLf)
        Return sb
    End Function

    Private Shared Function Finish(sb As StringBuilder) As String
        Return sb.Append(vbLf & "</div></body></html>" & vbLf).ToString()
    End Function

    Private Shared Function VenueList(results As Boolean, now As DateTime) As String
        Dim today = now.Date
        Dim days = If(results, Enumerable.Range(0, 731).Select(Function(i) today.AddDays(-i)).ToArray(), {today, today.AddDays(1)})
        Dim access = If(results, "accessS.html", "accessD.html")
        Dim sb = Page(If(results, "レース結果 開催選択", "出馬表 開催選択"))
        sb.Append("<h2>").Append(If(results, "レース結果", "出馬表")).Append("</h2>" & vbLf & "<div class=""kaisai_select"">" & vbLf)
        For Each d In days
            sb.Append("<div class=""kaisai_day""><h3>").Append(DayText(d)).Append("</h3><ul>")
            For Each code In VenuesOf(d)
                sb.Append("<li>").Append(Act(access, ListKey(d, code, results))).
                   Append($"{KaiOf(d, code)}回{VenueNames(code)}{NichiOf(d)}日</a></li>")
            Next
            sb.Append("</ul></div>" & vbLf)
        Next
        Return Finish(sb.Append("</div>"))
    End Function

    Private Shared Function RaceList(day As Date, code As Integer, now As DateTime) As String
        Dim races = RacesOf(day).Where(Function(r) r.PlaceCode = code).ToList()
        Dim sb = Page("レース一覧")
        sb.Append($"<div class=""race_header""><div class=""cell date"">{DayText(day)} {races(0).Kai}回{races(0).VenueName}{races(0).Nichi}日</div></div>" & vbLf)
        sb.Append("<table class=""basic narrow-xy race_list""><thead><tr><th scope=""col"">レース</th><th scope=""col"">発走時刻</th>" &
                  "<th scope=""col"">レース名</th><th scope=""col"">WIN5</th><th scope=""col"">距離・頭数</th><th scope=""col"">変更</th>" &
                  "<th scope=""col"">オッズ</th><th scope=""col"">結果</th></tr></thead><tbody>" & vbLf)
        For Each r In races
            Dim st = r.State(now)
            Dim grade = If(r.Grade.Length > 0, $"<img src=""/JRADB/img/grade_{r.Grade}.png"" alt=""{r.Grade}"">", "")
            sb.Append($"<tr><th class=""race_num""><img src=""/JRADB/img/race_num_{r.RaceNo}.png"" alt=""{r.RaceNo}レース""></th>")
            sb.Append($"<td class=""time"">{Hm(r.StartTime)}</td>")
            sb.Append($"<td class=""race_name""><div class=""race_name_in""><div class=""stakes"">{grade}{r.Name}</div><div class=""race_class"">{r.ClassName}</div></div></td>")
            sb.Append("<td class=""win5"">")
            If r.Win5Leg > 0 Then sb.Append($"<img src=""/JRADB/img/win5_{r.Win5Leg}.png"" alt=""ウインファイヴ {r.Win5Leg} レース目"">")
            sb.Append($"</td><td class=""dist""><span class=""course"">{r.Surface}</span><span class=""dist"">{r.Distance.ToString("#,0", Inv)}</span>m ")
            sb.Append($"<span class=""num"">{r.Horses.Count}</span>頭</td>")
            sb.Append("<td class=""change"">").Append(If(r.Horses.Any(Function(h) h.Scratched), "有", "")).Append("</td>")
            sb.Append("<td class=""odds"">")
            If st <> JraSaleState.BeforeSale Then sb.Append(Act("accessO.html", OddsKey(r, 1))).Append("オッズ</a>")
            sb.Append("</td><td class=""result"">")
            If st = JraSaleState.Finished Then sb.Append(Act("accessS.html", ResultKey(r))).Append("結果</a>")
            sb.Append("</td></tr>" & vbLf)
        Next
        sb.Append("</tbody></table>" & vbLf & "<div class=""change_area"">")
        For Each r In races.Where(Function(x) x.Horses.Any(Function(h) h.Scratched))
            sb.Append($"<h4>{r.RaceNo}レース</h4><ul id=""change_{day.ToString("yyyyMMdd", Inv)}_{r.RaceNo}R"">")
            For Each h In r.Horses.Where(Function(x) x.Scratched)
                sb.Append("<li><div class=""cap"">").Append(If(h.ScratchNote = "除外", "競走除外", "出走取消")).
                   Append($"</div><div class=""txt"">{h.Number}番 {h.Name}</div></li>")
            Next
            sb.Append("</ul>" & vbLf)
        Next
        Return Finish(sb.Append("</div>"))
    End Function

    ''' <summary>Common head of odds and result pages: date, meeting, race number, start, course.</summary>
    Private Shared Function RaceHeader(r As JraRace, title As String) As StringBuilder
        Dim sb = Page(title)
        Dim dir = If(r.PlaceCode = 4 OrElse r.PlaceCode = 5 OrElse r.PlaceCode = 7, "左", "右")
        sb.Append($"<div class=""race_header""><div class=""date_line""><div class=""cell date"">{DayText(r.Day)} {r.Kai}回{r.VenueName}{r.Nichi}日</div>")
        sb.Append($"<div class=""cell start"">発走時刻：<strong>{Hm(r.StartTime)}</strong></div></div>" & vbLf)
        sb.Append($"<h2><span class=""race_title""><span class=""race_number""><img src=""/JRADB/img/race_num_{r.RaceNo}.png"" alt=""{r.RaceNo}レース""></span>")
        sb.Append($"<span class=""race_name"">{r.Name}</span></span></h2>" & vbLf)
        sb.Append($"<div class=""cell course""><span class=""label"">コース：</span>{r.Distance.ToString("#,0", Inv)}<span class=""unit"">メートル</span>")
        sb.Append($"<span class=""detail"">（{r.Surface}・{dir}）</span></div></div>" & vbLf)
        Return sb
    End Function

    Private Shared Function WakuImg(b As Integer) As String
        Return $"<img src=""/JRADB/img/waku/{b}.png"" alt=""枠{b}{WakuColors(b)}"">"
    End Function

    Private Shared Function OddsPage(r As JraRace, kind As Integer, now As DateTime) As String
        Dim st = r.State(now)
        If st = JraSaleState.BeforeSale OrElse Not SoldKinds(r).Contains(kind) Then Return Nothing
        Dim b As New JraBook(r, If(now < r.Deadline, now, r.Deadline))
        Dim sb = RaceHeader(r, KindNames(kind) & "オッズ")
        sb.Append("<ul class=""odds_nav"">")
        For Each k In SoldKinds(r)
            sb.Append("<li>").Append(Act("accessO.html", OddsKey(r, k))).Append(KindNames(k)).Append("</a></li>")
        Next
        sb.Append("</ul>" & vbLf)
        If st = JraSaleState.Finished Then
            sb.Append($"<div class=""result_link""><a href=""/JRADB/accessS.html?CNAME={ResultKey(r)}"">レース結果</a></div>" & vbLf)
        End If
        sb.Append("<div class=""refresh_line""><div class=""upd"">").
           Append(If(st = JraSaleState.OnSale, "オッズ <strong>" & Hm(now) & "現在</strong>", "<strong>最終オッズ</strong>")).
           Append("</div></div>" & vbLf)
        Dim n = r.Horses.Count
        Select Case kind
            Case 1
                sb.Append("<table class=""basic narrow-xy tanpuku""><thead><tr><th scope=""col"">枠</th><th scope=""col"">馬番</th>" &
                          "<th scope=""col"">馬名</th><th scope=""col"">単勝</th><th scope=""col"">複勝</th><th scope=""col"">性齢</th>" &
                          "<th scope=""col"">負担重量</th><th scope=""col"">騎手</th><th scope=""col"">調教師</th><th scope=""col"">馬体重</th></tr></thead><tbody>" & vbLf)
                For Each h In r.Horses
                    sb.Append("<tr>")
                    If h.Number = 1 OrElse r.Horses(h.Number - 2).Bracket <> h.Bracket Then
                        Dim span = r.Horses.Where(Function(x) x.Bracket = h.Bracket).Count()
                        sb.Append("<td class=""waku""").Append(If(span > 1, " rowspan=""" & span & """", "")).Append(">").Append(WakuImg(h.Bracket)).Append("</td>")
                    End If
                    sb.Append($"<td class=""num"">{h.Number}</td><td class=""horse""><a href=""#"">{h.Name}</a></td>")
                    If h.Scratched Then
                        sb.Append($"<td class=""odds_tan"">{h.ScratchNote}</td><td class=""odds_fuku"">{h.ScratchNote}</td>")
                    Else
                        sb.Append($"<td class=""odds_tan"">{F1(b.Win(h.Number))}</td><td class=""odds_fuku""><span class=""min"">{F1(b.PlaceLo(h.Number))}</span>-<span class=""max"">{F1(b.PlaceHi(h.Number))}</span></td>")
                    End If
                    sb.Append($"<td class=""age"">{h.SexAge}</td><td class=""weight"">{F1(h.Burden)}</td><td class=""jockey"">{h.Jockey}</td>")
                    sb.Append($"<td class=""trainer"">{h.Trainer}</td><td class=""h_weight"">{h.BodyWeight}<span>({h.WeightDiff.ToString("+0;-0;0", Inv)})</span></td></tr>" & vbLf)
                Next
                sb.Append("</tbody></table>")
            Case 3
                Dim maxB = r.Horses.Max(Function(h) h.Bracket)
                For a = 1 To maxB
                    Dim bracket = a
                    Dim size = r.Horses.Where(Function(h) h.Bracket = bracket).Count()
                    sb.Append($"<table class=""basic narrow-xy waku""><caption>{WakuImg(a)}</caption><tbody>")
                    For c = a To maxB
                        If c = a AndAlso size < 2 Then Continue For
                        sb.Append($"<tr><th>{c}</th><td>{OddsText(b.Brk(a, c))}</td></tr>")
                    Next
                    sb.Append("</tbody></table>" & vbLf)
                Next
            Case 4, 5, 6
                Dim cls = {"umaren", "wide", "umatan"}(kind - 4)
                For i = 1 To n
                    If kind <> 6 AndAlso i = n Then Exit For
                    sb.Append($"<table class=""basic narrow-xy {cls}""><caption>{i}</caption><tbody>")
                    For j = If(kind = 6, 1, i + 1) To n
                        If j = i Then Continue For
                        Dim cell As String
                        If kind = 4 Then
                            cell = OddsText(b.Qn(i, j))
                        ElseIf kind = 6 Then
                            cell = OddsText(b.Ex(i, j))
                        Else
                            cell = If(b.WideLo(i, j) > 0, $"<span class=""min"">{F1(b.WideLo(i, j))}</span>-<span class=""max"">{F1(b.WideHi(i, j))}</span>", "取消")
                        End If
                        sb.Append($"<tr><th>{j}</th><td>{cell}</td></tr>")
                    Next
                    sb.Append("</tbody></table>" & vbLf)
                Next
            Case 7
                For i = 1 To n - 2
                    For j = i + 1 To n - 1
                        sb.Append($"<table class=""basic narrow-xy fuku3""><caption>{i}-{j}</caption><tbody>")
                        For k = j + 1 To n
                            sb.Append($"<tr><th>{k}</th><td>{OddsText(b.Trio(i, j, k))}</td></tr>")
                        Next
                        sb.Append("</tbody></table>" & vbLf)
                    Next
                Next
            Case 8
                For i = 1 To n
                    For j = 1 To n
                        If j = i Then Continue For
                        sb.Append($"<div class=""tan3_head""><div class=""label""><span>1着</span></div><div class=""num"">{i}</div>")
                        sb.Append($"<div class=""label""><span>2着</span></div><div class=""num"">{j}</div></div><table class=""basic narrow-xy tan3""><tbody>")
                        For k = 1 To n
                            If k = i OrElse k = j Then Continue For
                            sb.Append($"<tr><th>{k}</th><td>{OddsText(b.Tri(i, j, k))}</td></tr>")
                        Next
                        sb.Append("</tbody></table>" & vbLf)
                    Next
                Next
        End Select
        Return Finish(sb)
    End Function

    Private Shared Function ResultPage(r As JraRace, now As DateTime) As String
        If r.State(now) <> JraSaleState.Finished Then Return Nothing
        Dim b As New JraBook(r, r.Deadline)
        Dim order = r.FinishOrder()
        Dim g As New Prng("time", r.Day.ToString("yyyyMMdd", Inv), r.PlaceCode, r.RaceNo)
        Dim sb = RaceHeader(r, "レース結果")
        sb.Append("<table class=""basic narrow-xy striped""><thead><tr><th scope=""col"">着順</th><th scope=""col"">枠</th><th scope=""col"">馬番</th>" &
                  "<th scope=""col"">馬名</th><th scope=""col"">性齢</th><th scope=""col"">負担重量</th><th scope=""col"">騎手</th><th scope=""col"">タイム</th>" &
                  "<th scope=""col"">着差</th><th scope=""col"">人気</th><th scope=""col"">馬体重</th><th scope=""col"">調教師</th></tr></thead><tbody>" & vbLf)
        Dim tenths = CInt(r.Distance * If(r.Surface = "芝", 0.585, 0.625)) + g.Int(15)
        Dim margins = {"ハナ", "クビ", "1/2", "3/4", "1", "1 1/4", "1 1/2", "2", "2", "2 1/2", "3", "3", "3 1/2", "4", "4"}
        Dim rows = order.Select(Function(x) r.Horses(x - 1)).Concat(r.Horses.Where(Function(h) h.Scratched)).ToList()
        For pos = 0 To rows.Count - 1
            Dim h = rows(pos)
            Dim place = "", time = "", margin = "", pop = ""
            If h.Scratched Then
                place = h.ScratchNote
            Else
                Dim gap = If(pos = 0, 0, If(g.NextDouble() < 0.9, g.Int(5), 5 + g.Int(12)))
                tenths += gap
                place = (pos + 1).ToString(Inv)
                time = $"{tenths \ 600}:{(tenths Mod 600) \ 10:00}.{tenths Mod 10}"
                margin = If(pos = 0, "", If(gap < margins.Length, margins(gap), "大"))
                pop = b.Popularity(1, b.Win(h.Number)).ToString(Inv)
            End If
            sb.Append($"<tr><td class=""place"">{place}</td><td class=""waku"">{WakuImg(h.Bracket)}</td><td class=""num"">{h.Number}</td>")
            sb.Append($"<td class=""horse""><a href=""#"">{h.Name}</a></td><td class=""age"">{h.SexAge}</td><td class=""weight"">{F1(h.Burden)}</td>")
            sb.Append($"<td class=""jockey"">{h.Jockey}</td><td class=""time"">{time}</td><td class=""margin"">{margin}</td><td class=""pop"">{pop}</td>")
            sb.Append($"<td class=""h_weight"">{h.BodyWeight}<span>({h.WeightDiff.ToString("+0;-0;0", Inv)})</span></td><td class=""trainer"">{h.Trainer}</td></tr>" & vbLf)
        Next
        sb.Append("</tbody></table>" & vbLf & "<div class=""refund_area""><ul>" & vbLf)
        Dim w1 = order(0), w2 = order(1), w3 = order(2)
        Dim placed = order.Take(b.Places).ToList()
        Refund(sb, b, "win", "単勝", 1, {(w1.ToString(Inv), b.Win(w1))})
        Refund(sb, b, "place", "複勝", 2, placed.Select(Function(x) (x.ToString(Inv), b.PlacePay(x, placed.Where(Function(y) y <> x)), b.PlaceLo(x))))
        If SoldKinds(r).Contains(3) Then
            Dim ba = Math.Min(r.Horses(w1 - 1).Bracket, r.Horses(w2 - 1).Bracket), bc = Math.Max(r.Horses(w1 - 1).Bracket, r.Horses(w2 - 1).Bracket)
            Refund(sb, b, "wakuren", "枠連", 3, {($"{ba}-{bc}", b.Brk(ba, bc))})
        End If
        Dim t3 = {w1, w2, w3}.OrderBy(Function(x) x).ToArray()
        Refund(sb, b, "wide", "ワイド", 5, {
            ($"{t3(0)}-{t3(1)}", b.WidePay(t3(0), t3(1), t3(2)), b.WideLo(t3(0), t3(1))),
            ($"{t3(0)}-{t3(2)}", b.WidePay(t3(0), t3(2), t3(1)), b.WideLo(t3(0), t3(2))),
            ($"{t3(1)}-{t3(2)}", b.WidePay(t3(1), t3(2), t3(0)), b.WideLo(t3(1), t3(2)))})
        Refund(sb, b, "umaren", "馬連", 4, {($"{Math.Min(w1, w2)}-{Math.Max(w1, w2)}", b.Qn(Math.Min(w1, w2), Math.Max(w1, w2)))})
        Refund(sb, b, "umatan", "馬単", 6, {($"{w1}-{w2}", b.Ex(w1, w2))})
        Refund(sb, b, "trio", "3連複", 7, {($"{t3(0)}-{t3(1)}-{t3(2)}", b.Trio(t3(0), t3(1), t3(2)))})
        Refund(sb, b, "tierce", "3連単", 8, {($"{w1}-{w2}-{w3}", b.Tri(w1, w2, w3))})
        Return Finish(sb.Append("</ul></div>"))
    End Function

    ''' <summary>One payout item; the payout per 100 yen is the final odds (floored to 10 yen).
    ''' Popularity ranks the combination's final odds (the low end for place and wide).</summary>
    Private Shared Sub Refund(sb As StringBuilder, b As JraBook, cls As String, label As String, kind As Integer,
                              lines As IEnumerable(Of (Combo As String, Odds As Double)))
        Refund(sb, b, cls, label, kind, lines.Select(Function(l) (l.Combo, l.Odds, l.Odds)))
    End Sub

    Private Shared Sub Refund(sb As StringBuilder, b As JraBook, cls As String, label As String, kind As Integer,
                              lines As IEnumerable(Of (Combo As String, Odds As Double, Shown As Double)))
        sb.Append($"<li class=""{cls}""><dl><dt>{label}</dt><dd>")
        For Each l In lines
            Dim yen = CLng(Math.Round(l.Odds * 10)) * 10
            sb.Append($"<div class=""line""><div class=""num"">{l.Combo}</div><div class=""yen"">{yen.ToString("#,0", Inv)}<span class=""unit"">円</span></div>")
            sb.Append($"<div class=""pop"">{b.Popularity(kind, l.Shown)}番人気</div></div>")
        Next
        sb.Append("</dd></dl></li>" & vbLf)
    End Sub
End Class
