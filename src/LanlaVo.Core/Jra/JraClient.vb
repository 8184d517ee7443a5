' Fetches meeting lists, per-venue race schedules, odds pages and race results from the racing
' site by POSTing opaque form keys, and serves them to both the monitoring and results sides. Each
' lookup climbs a chain: the meeting list yields a key per venue, the venue schedule yields
' win-odds and result keys per race, and the win/place page yields keys for the other bet types.
' Every key found is cached, so later calls skip the climb. All HTTP goes through SendAsync, which
' caps concurrency, spaces request starts and retries transient failures. When a keyed fetch fails
' to parse or gets a 4xx, the cached meeting list for that day and the keys and pages for that
' venue are dropped, so the next call rebuilds the chain.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Results

Namespace Jra
''' <summary>JRA 公式サイトの HTTP クライアント（監視・結果の双方が使う）。
''' 開催一覧・レース一覧・オッズ・結果を取得し、場ごとのフォーム鍵をキャッシュする。
''' 同時リクエスト数を SemaphoreSlim（既定 2）で制限し、送信開始の間隔を MinInterval 以上に保つ。</summary>
Public NotInheritable Class JraClient
    Implements IDisposable, IHorseSource, IResultsSource

    ''' <summary>
    ''' Resolved once per process, so the provider registration below runs at most once.
    ''' </summary>
    Private Shared ReadOnly ShiftJis As System.Text.Encoding = CreateShiftJis()

    Private Shared Function CreateShiftJis() As System.Text.Encoding
        ' Code page 932 (Shift-JIS) is built into .NET Framework and Mono, but not into .NET Core,
        ' where GetEncoding(932) throws until the code-pages provider is registered. The provider
        ' is registered only then: under Mono it breaks HttpListener in the same process.
        Try
            Return System.Text.Encoding.GetEncoding(932)
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is NotSupportedException
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
            Return System.Text.Encoding.GetEncoding(932)
        End Try
    End Function

    ''' <summary>開催一覧キャッシュの寿命。</summary>
    Private Shared ReadOnly VenuesCacheTime As TimeSpan = TimeSpan.FromSeconds(30)

    ''' <summary>場ごとのレース一覧（フォーム鍵）キャッシュの寿命。</summary>
    Private Shared ReadOnly ScheduleCacheTime As TimeSpan = TimeSpan.FromSeconds(20)

    ''' <summary>単勝・複勝ページのキャッシュの寿命。</summary>
    Private Shared ReadOnly WinPageCacheTime As TimeSpan = TimeSpan.FromSeconds(8)

    ''' <summary>
    ''' Guards every cache dictionary below except _dumpCounts. It is held only for quick reads and
    ''' writes, never across an await.
    ''' </summary>
    Private ReadOnly _cacheLock As New Object
    ''' <summary>
    ''' Serialises all meeting-list fetches, whatever the day. Callers that wait behind a fetch then
    ''' find its result in _venues instead of posting again.
    ''' </summary>
    Private ReadOnly _venueGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Meeting list per day, stamped with UtcNow so it can be checked against VenuesCacheTime.
    ''' </summary>
    Private ReadOnly _venues As New Dictionary(Of Date, (At As DateTime, List As IReadOnlyList(Of VenueListEntry)))
	''' <summary>
	''' Parsed schedule per day and venue, stamped for ScheduleCacheTime.
	''' </summary>
	Private ReadOnly _schedules As New Dictionary(Of (Day As Date, Venue As Integer), (At As DateTime, List As VenueSchedule))
	''' <summary>
	''' One single-entry gate per day and venue, created on first use and kept for the life of the
	''' client. Two venues can load their schedules in parallel, but one venue never loads twice at
	''' once.
	''' </summary>
	Private ReadOnly _scheduleGates As New Dictionary(Of (Day As Date, Venue As Integer), SemaphoreSlim)
	''' <summary>
	''' Odds-page keys. Win entries are seeded from schedules, and the other bet types from the
	''' win/place page.
	''' </summary>
	Private ReadOnly _oddsKeys As New Dictionary(Of (Race As RaceKey, BetType As BetType), String)
	''' <summary>
	''' Result-page keys per race, filled from schedules and from the win/place page.
	''' </summary>
	Private ReadOnly _resultKeys As New Dictionary(Of RaceKey, String)
	''' <summary>
	''' Bet types on sale per race. Only GetWinPageAsync writes it, and ForgetKeys leaves it in
	''' place.
	''' </summary>
	Private ReadOnly _sold As New Dictionary(Of RaceKey, IReadOnlyList(Of BetType))
	''' <summary>
	''' Parsed win/place pages, stamped for WinPageCacheTime. Win and Place share this one page.
	''' </summary>
	Private ReadOnly _winPages As New Dictionary(Of RaceKey, (At As DateTime, Page As OddsFetchResult))

	''' <param name="clock">サーバー時刻</param>
	''' <param name="maxConcurrency">同時 HTTP リクエスト数（既定 2）</param>
	Public Sub New(clock As ServerClock, Optional maxConcurrency As Integer = 2, Optional handler As HttpMessageHandler = Nothing)
		_Clock = clock
		' Values below 1 are raised to 1. For example, 0 or -3 gives a semaphore with a single
		' slot, so requests still flow one at a time.
		_inflight = New SemaphoreSlim(Math.Max(1, maxConcurrency), Math.Max(1, maxConcurrency))

		'ハンドラーが渡されない時は既定のハンドラーを作る
		If handler Is Nothing Then
			' A caller-supplied handler is used as is, without these decompression and cookie
			' settings.
			handler = New HttpClientHandler With {
				.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
				.UseCookies = True, ' Cookie はこのインスタンスだけの Cookie ジャー内に保つ
				.CookieContainer = New CookieContainer()
			}
		End If

		' When this 25-second timeout expires, the send ends with TaskCanceledException. SendAsync
		' turns that into a retryable TimeoutException.
		_http = New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(25)}
		_http.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (Windows NT 10.0; Win64; x64) LanlaVo/0.1")
		_http.DefaultRequestHeaders.AcceptLanguage.ParseAdd("ja")
	End Sub

	Private ReadOnly _http As HttpClient
	''' <summary>
	''' Limits how many requests are in flight. The spacing waits in SendAsync happen while a slot
	''' is held, but the backoff between attempts does not.
	''' </summary>
	Private ReadOnly _inflight As SemaphoreSlim
	Private ReadOnly _spacingLock As New Object
	''' <summary>
	''' Earliest UTC time the next request may start. It is only read and written under
	''' _spacingLock.
	''' </summary>
	Private _nextStartUtc As DateTime = DateTime.MinValue

    Public ReadOnly Property Clock As ServerClock

    ''' <summary>送信開始の間隔下限。既定 500ms。</summary>
    Public Property MinInterval As TimeSpan = TimeSpan.FromMilliseconds(500)

    ''' <summary>送信したリクエスト数。</summary>
    Public ReadOnly Property RequestCount As Integer
        Get
            ' Pairs with the Interlocked increments in SendAsync, so readers on other threads see
            ' the current count.
            Return Volatile.Read(_requestCount)
        End Get
    End Property
    Private _requestCount As Integer

    ''' <summary>失敗した送信の回数。</summary>
    Public ReadOnly Property ErrorCount As Integer
        Get
            Return Volatile.Read(_errorCount)
        End Get
    End Property
    Private _errorCount As Integer

    ''' <summary>指定開催日・場の鍵とキャッシュを捨てる。</summary>
    Private Sub ForgetKeys(day As Date, placeCode As Integer)
        ' The whole day's meeting list is removed, not just this venue's entry, because a venue's
        ' schedule key comes from that list.
        SyncLock _cacheLock
            _venues.Remove(day)
            _schedules.Remove((day, placeCode))
            ' The matching keys are copied with ToList first, because removing from a Dictionary
            ' while enumerating its Keys throws.
            For Each key In _oddsKeys.Keys.Where(Function(r) r.Race.RaceDate = day AndAlso r.Race.PlaceCode = placeCode).ToList()
                _oddsKeys.Remove(key)
            Next
            For Each key In _resultKeys.Keys.Where(Function(r) r.RaceDate = day AndAlso r.PlaceCode = placeCode).ToList()
                _resultKeys.Remove(key)
            Next
            For Each key In _winPages.Keys.Where(Function(r) r.RaceDate = day AndAlso r.PlaceCode = placeCode).ToList()
                _winPages.Remove(key)
            Next
        End SyncLock
    End Sub

    ''' <summary>保存名ごとの見本 html の最大保存件数。</summary>
	Private Const MaxSampleDumps As Integer = 2

    ''' <summary>保存名ごとの解析失敗 html の最大保存件数。</summary>
	Private Const MaxErrorDumps As Integer = 10

    ''' <summary>
    ''' Files saved so far per name: kind, plus "_error" for failures. It is locked on itself
    ''' because dumps can happen from several requests at once.
    ''' </summary>
    Private ReadOnly _dumpCounts As New Dictionary(Of String, Integer)

	Public Property DumpDirectory As String
	Public Property DumpSamples As Boolean

    ''' <summary>解析を実行し、失敗した時は生 html を保存して例外を投げ直す。
    ''' DumpSamples が True なら成功時も保存する。</summary>
    Private Function Parsed(Of T)(kind As String, race As RaceKey?, html As String, parse As Func(Of T)) As T
		Dim result As T
		Try
			' Only JraParseException triggers an error dump. HTTP errors and other exceptions pass
			' through unsaved.
			result = parse()
		Catch ex As JraParseException
			Dump(kind, race, html, True)
			Throw
		End Try
		' Successful parses are saved only when DumpSamples is set, and at most MaxSampleDumps
		' times per kind.
		If DumpSamples Then Dump(kind, race, html, False)
		Return result
	End Function

    ''' <summary>生 html を UTF-8 で DumpDirectory に保存する。保存名ごとに件数の上限がある。</summary>
    Private Sub Dump(kind As String, race As RaceKey?, html As String, isError As Boolean)
        Dim dir = DumpDirectory
        ' A null or empty DumpDirectory turns dumping off entirely.
        If String.IsNullOrEmpty(dir) OrElse html Is Nothing Then Return

        SyncLock _dumpCounts
            Dim countKey = kind & If(isError, "_error", "")
            Dim count = 0
            _dumpCounts.TryGetValue(countKey, count)
            Dim max = If(isError, MaxErrorDumps, MaxSampleDumps)
            ' The slot is claimed before writing, so a write that then fails still uses up one of
            ' the quota.
            If count >= max Then Return
            _dumpCounts(countKey) = count + 1
        End SyncLock

        Try
            Directory.CreateDirectory(dir)
            ' For example, a failed "result" parse for a race gives
            ' "<timestamp>_result_error_<race>.html". Without a race, the suffix is left out.
            Dim name = $"{Date.Now:yyyyMMdd_HHmmss_fff}_{kind}{If(isError, "_error", "")}{If(race.HasValue, $"_{race.Value}", "")}.html"
            File.WriteAllText(Path.Combine(dir, name), html, New System.Text.UTF8Encoding(False))
		Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
			'保存の失敗は無視する
        End Try
    End Sub

    ''' <summary>指定ページへ cname を POST し、Shift-JIS の応答を文字列で返す。</summary>
    ''' <param name="access">対象ページ名．"accessD.html" 等</param>
    ''' <param name="cname">フォーム鍵．</param>
    Public Function PostAsync(access As String, cname As String, ct As CancellationToken) As Task(Of String)
        ' The request is built by a factory so SendAsync can make a fresh HttpRequestMessage for
        ' each attempt; HttpClient refuses to send the same message twice.
        Return SendAsync(Of String)(Function()
                             Dim req As New HttpRequestMessage(HttpMethod.Post, JraUrls.AccessUrl(access))
                             req.Content = New FormUrlEncodedContent(New KeyValuePair(Of String, String)() {
                        New KeyValuePair(Of String, String)("cname", cname)})
                             req.Headers.Accept.ParseAdd("text/html,application/xhtml+xml,*/*;q=0.8")
                             req.Headers.Referrer = New Uri(JraUrls.AccessUrl(access))
                             Return req
                         End Function,
                     Async Function(content As HttpContent, token As CancellationToken)
                         ' The body is read as raw bytes and decoded as Shift-JIS, whatever
                         ' charset the response declares.
                         Dim bytes = Await content.ReadAsByteArrayAsync().ConfigureAwait(False)
                         Return ShiftJis.GetString(bytes)
                     End Function,
                     ct, cname)
    End Function

    Private Shared Function ShortKey(cname As String) As String
        ' Keys up to 7 characters are returned whole, and null becomes an empty string. For
        ' example, "abcdefghij" becomes "abcdefg…".
        If cname Is Nothing OrElse cname.Length <= 7 Then Return If(cname, "")
        Return cname.Substring(0, 7) & "…"
    End Function

    ''' <summary>次の送信開始可能時刻を予約し、到達までの待機を返す。</summary>
    Private Function ReserveStart() As TimeSpan
        ' For example, with MinInterval at 500 ms and _nextStartUtc 300 ms ahead, this returns 300
        ' ms and moves the mark to 800 ms ahead. If the mark is already past, it returns zero and
        ' the mark becomes now plus 500 ms.
        SyncLock _spacingLock
            Dim now = DateTime.UtcNow
            Dim start = If(_nextStartUtc > now, _nextStartUtc, now)
            _nextStartUtc = start + MinInterval

            Return start - now
        End SyncLock
    End Function

    ''' <summary>次の送信開始を少なくとも backoff だけ後ろへずらす。</summary>
    Private Sub PushBackStarts(backoff As TimeSpan)
        SyncLock _spacingLock
            Dim floor = DateTime.UtcNow + backoff
            ' The mark only ever moves later, so a short backoff cannot cancel a longer one
            ' already set.
            If floor > _nextStartUtc Then _nextStartUtc = floor
        End SyncLock
    End Sub

    ''' <summary>
    ''' A handler passed to the constructor is disposed along with _http, since HttpClient owns the
    ''' handler it was built with.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _http.Dispose()
        _inflight.Dispose()
        _venueGate.Dispose()
    End Sub

    ''' <summary>再試行しても結果の変わらない HTTP エラー（4xx）。</summary>
    Private NotInheritable Class PermanentHttpException
        Inherits HttpRequestException

        ''' <summary>
        ''' The status is accepted but not stored. The type alone marks the failure as one that must
        ''' not be retried.
        ''' </summary>
        Public Sub New(message As String, status As HttpStatusCode)
            MyBase.New(message)
        End Sub
    End Class

    Public Async Function GetVenuesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of VenueDay)) Implements IHorseSource.GetVenuesAsync
        Dim entries = Await GetVenueEntriesAsync(raceDate, ct).ConfigureAwait(False)
        ' Drops each entry's form key and result-page flag and keeps only the venue itself.
        Return entries.Select(Function(e) e.Venue).ToList()
    End Function

    Private Async Function GetVenueEntriesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of VenueListEntry))
        Dim day = raceDate.Date
        Await _venueGate.WaitAsync(ct).ConfigureAwait(False)
        Try
            SyncLock _cacheLock
                Dim cached As (At As DateTime, List As IReadOnlyList(Of VenueListEntry)) = Nothing
                ' The cache is checked after taking the gate, so callers that queued behind a
                ' fetch reuse its result.
                If _venues.TryGetValue(day, cached) AndAlso DateTime.UtcNow - cached.At < VenuesCacheTime Then
                    Return cached.List
                End If
            End SyncLock

            Dim html = Await PostAsync("accessD.html", "pw01dli00/F3", ct).ConfigureAwait(False)
            Dim list As IReadOnlyList(Of VenueListEntry) = Parsed(Of IReadOnlyList(Of VenueListEntry))("venues", Nothing, html, Function() JraParsers.ParseVenues(html, day))
            '過去日で開催一覧にない時は結果側の一覧から探す
            If list.Count = 0 AndAlso day < Clock.Now.Date Then
                html = Await PostAsync("accessS.html", "pw01sli00/AF", ct).ConfigureAwait(False)
                list = Parsed(Of IReadOnlyList(Of VenueListEntry))("venues_result", Nothing, html, Function() JraParsers.ParseVenues(html, day))
            End If

            SyncLock _cacheLock
                ' An empty list is cached too, so a day with no meetings is not posted again for
                ' 30 seconds.
                _venues(day) = (DateTime.UtcNow, list)
            End SyncLock
            Return list
        Finally
            _venueGate.Release()
        End Try
    End Function

    Private Async Function GetScheduleAsync(day As Date, placeCode As Integer, ct As CancellationToken) As Task(Of VenueSchedule)
        Dim gate As SemaphoreSlim = Nothing
        SyncLock _cacheLock
            ' The gate is created under _cacheLock, so two first callers for the same venue cannot
            ' each make their own.
            If Not _scheduleGates.TryGetValue((day, placeCode), gate) Then
                gate = New SemaphoreSlim(1, 1)
                _scheduleGates((day, placeCode)) = gate
            End If
        End SyncLock

        Await gate.WaitAsync(ct).ConfigureAwait(False)
        Try
            SyncLock _cacheLock
                Dim cached As (At As DateTime, List As VenueSchedule) = Nothing
                If _schedules.TryGetValue((day, placeCode), cached) AndAlso DateTime.UtcNow - cached.At < ScheduleCacheTime Then
                    Return cached.List
                End If
            End SyncLock

            ' The venue's form key comes from the meeting list, which may hit its own cache or
            ' trigger a fetch under _venueGate.
            Dim entries = Await GetVenueEntriesAsync(day, ct).ConfigureAwait(False)
            Dim entry = entries.FirstOrDefault(Function(e) e.Venue.PlaceCode = placeCode)
            If entry Is Nothing Then
                ' This is thrown outside KeyedAsync, so no keys are dropped. GetFinishedRacesAsync
                ' catches it and moves on to the next venue.
                Throw New JraParseException(String.Format("{0:M/d} の{1}は、開催選択のページにありません。", day, VenueCatalog.VenueName(placeCode)))
            End If

            Dim schedule = Await KeyedAsync(Of VenueSchedule)(day, placeCode,
                Async Function()
                    ' Entries found on the results-side list must be posted to the results page.
                    Dim html = Await PostAsync(If(entry.FromResults, "accessS.html", "accessD.html"), entry.Key, ct).ConfigureAwait(False)
                    Return Parsed(Of VenueSchedule)("races", New RaceKey(day, placeCode, 0), html, Function() JraParsers.ParseVenueSchedule(html, day, placeCode))
                End Function).ConfigureAwait(False)

            SyncLock _cacheLock
                _schedules((day, placeCode)) = (DateTime.UtcNow, schedule)
                ' Seeds the win-odds and result keys for every race at once, so per-race calls can
                ' skip the schedule while these entries last.
                For Each kv In schedule.OddsKeys
                    _oddsKeys((New RaceKey(day, placeCode, kv.Key), BetType.Win)) = kv.Value
                Next
                For Each kv In schedule.ResultKeys
                    _resultKeys(New RaceKey(day, placeCode, kv.Key)) = kv.Value
                Next
            End SyncLock
            Return schedule
        Finally
            gate.Release()
        End Try
    End Function

    Public Async Function GetVenueRacesAsync(raceDate As Date, placeCode As Integer, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo)) Implements IHorseSource.GetVenueRacesAsync
        Dim schedule = Await GetScheduleAsync(raceDate.Date, placeCode, ct).ConfigureAwait(False)
        ' Copies each schedule race into a new RaceInfo, so callers do not hold the schedule's own
        ' objects.
        Return schedule.Races.Select(Function(r) New RaceInfo With {
            .Key = r.Key,
            .Deadline = r.Deadline,
            .StartTime = r.StartTime,
            .TimeKnown = r.TimeKnown,
            .Status = r.Status,
            .RaceName = r.RaceName,
            .ClassName = r.ClassName,
            .Grade = r.Grade,
            .ChangeNote = r.ChangeNote,
            .Course = r.Course,
            .HorseCount = r.HorseCount,
            .Win5Leg = r.Win5Leg
        }).ToList()
    End Function

    Public Async Function GetVenueProgressAsync(raceDate As Date, placeCode As Integer, ct As CancellationToken) As Task(Of VenueProgress) Implements IHorseSource.GetVenueProgressAsync
        Dim schedule = Await GetScheduleAsync(raceDate.Date, placeCode, ct).ConfigureAwait(False)
        ' Shares the schedule cache with GetVenueRacesAsync, so asking for both within 20 seconds
        ' costs one request.
        Return schedule.Progress
    End Function

    Public Async Function GetSoldBetTypesAsync(race As RaceKey, ct As CancellationToken) As Task(Of IReadOnlyList(Of BetType)) Implements IHorseSource.GetSoldBetTypesAsync
        SyncLock _cacheLock
            Dim cachedSold As IReadOnlyList(Of BetType) = Nothing
            If _sold.TryGetValue(race, cachedSold) Then Return cachedSold
        End SyncLock

        ' With required set to False, a race with no odds key yet gives an empty list instead of
        ' an exception.
        Dim key = Await WinKeyAsync(race, ct, False).ConfigureAwait(False)
        If key Is Nothing Then Return Array.Empty(Of BetType)()

        ' The page is fetched only for its side effect: filling _sold.
        Await GetWinPageAsync(race, ct).ConfigureAwait(False)
        SyncLock _cacheLock
            Dim sold As IReadOnlyList(Of BetType) = Nothing
            If _sold.TryGetValue(race, sold) Then Return sold
        End SyncLock
        ' Reached when the page listed no horses, so nothing was recorded as on sale.
        Return Array.Empty(Of BetType)()
    End Function

    Public Async Function GetOddsAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task(Of OddsFetchResult) Implements IHorseSource.GetOddsAsync
        ' Win and Place come from the same cached page, so asking for both within 8 seconds costs
        ' one request.
        If bt = BetType.Win OrElse bt = BetType.Place Then
            Return Await GetWinPageAsync(race, ct).ConfigureAwait(False)
        End If

        ' This may itself load the win/place page, which is where the other bet types' keys come
        ' from.
        Dim key = Await TypeKeyAsync(race, bt, ct).ConfigureAwait(False)
        ' A missing key is reported as NoData instead of an error.
        If key Is Nothing Then
            Return New OddsFetchResult With {
                .Race = race,
                .BetType = bt,
                .State = OddsPageState.NoData,
                .Message = String.Format("このレースでは{0}を発売していません。", BetTypeInfo.DisplayName(bt))
            }
        End If

        Return Await KeyedAsync(Of OddsFetchResult)(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim html = Await PostAsync("accessO.html", key, ct).ConfigureAwait(False)
                Return Parsed(Of OddsFetchResult)("odds_" & bt.ToString(), race, html, Function() JraParsers.ParseOdds(html, race, bt, Clock.Now))
            End Function).ConfigureAwait(False)
    End Function

    Private Async Function GetWinPageAsync(race As RaceKey, ct As CancellationToken) As Task(Of OddsFetchResult)
        SyncLock _cacheLock
            Dim cached As (At As DateTime, Page As OddsFetchResult) = Nothing
            ' A cached page is reused for up to 8 seconds. After that the page is fetched again,
            ' but the keys already in _oddsKeys are kept.
            If _winPages.TryGetValue(race, cached) AndAlso DateTime.UtcNow - cached.At < WinPageCacheTime Then
                Return cached.Page
            End If
        End SyncLock

        ' With required set to True, a missing key throws JraParseException. That happens outside
        ' KeyedAsync, so no keys are dropped.
        Dim key = Await WinKeyAsync(race, ct, True).ConfigureAwait(False)
        Dim page = Await KeyedAsync(Of OddsFetchResult)(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim html = Await PostAsync("accessO.html", key, ct).ConfigureAwait(False)
                Return Parsed(Of OddsFetchResult)("odds_Win", race, html, Function() JraParsers.ParseWinPlace(html, race, Clock.Now))
            End Function).ConfigureAwait(False)

        SyncLock _cacheLock
            _winPages(race) = (DateTime.UtcNow, page)
            For Each kv In page.TypeKeys
                _oddsKeys((race, kv.Key)) = kv.Value
            Next
            ' Records the result key when the page carries one, so GetRaceResultAsync can skip the
            ' schedule.
            If page.ResultKey.Length > 0 Then
                _resultKeys(race) = page.ResultKey
            End If
            If page.Horses IsNot Nothing AndAlso page.Horses.Count > 0 Then
                '単勝・複勝と、鍵のある券種を発売中とする
                Dim sold As New List(Of BetType) From {BetType.Win, BetType.Place}
                sold.AddRange(BetTypeInfo.AllBetTypes.Where(Function(b) page.TypeKeys.ContainsKey(b)))
                ' The list is rebuilt in AllBetTypes order. For example, if a later bet type
                ' gained its key first, it still appears after Win and Place and in its catalogue
                ' position.
                _sold(race) = BetTypeInfo.AllBetTypes.Where(Function(b) sold.Contains(b)).ToList()
            End If
        End SyncLock
        Return page
    End Function

    Public Async Function GetFinishedRacesAsync(raceDate As Date, ct As CancellationToken) As Task(Of IReadOnlyList(Of RaceResult)) Implements IResultsSource.GetFinishedRacesAsync
        Dim day = raceDate.Date
        Dim results As New List(Of RaceResult)
        Dim entries = Await GetVenueEntriesAsync(day, ct).ConfigureAwait(False)
        Dim lastError As Exception = Nothing

        ' Each venue is tried on its own. A venue that fails to load records its error and is
        ' skipped, without stopping the others.
        For Each entry In entries
            Dim schedule As VenueSchedule
            Try
                schedule = Await GetScheduleAsync(day, entry.Venue.PlaceCode, ct).ConfigureAwait(False)
            Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is JraParseException OrElse TypeOf ex Is TimeoutException
                lastError = ex
                Continue For
            End Try

            ' A race counts as finished only once its schedule shows a result key. Races are
            ' listed in number order, with only the date, venue and race number set.
            For Each raceNo In schedule.ResultKeys.Keys.OrderBy(Function(x) x)
                results.Add(New RaceResult With {.RaceDate = day, .PlaceCode = entry.Venue.PlaceCode, .RaceNo = raceNo})
            Next
        Next

        ' The last error is raised only if no venue produced a single race. Partial success
        ' returns what was found.
        If results.Count = 0 AndAlso lastError IsNot Nothing Then Throw lastError
        Return results
    End Function

    Public Async Function GetRaceResultAsync(race As RaceKey, ct As CancellationToken) As Task(Of RaceResult) Implements IResultsSource.GetRaceResultAsync
        Dim key As String = Nothing
        SyncLock _cacheLock
            _resultKeys.TryGetValue(race, key)
        End SyncLock

        If key Is Nothing Then
            Dim schedule = Await GetScheduleAsync(race.RaceDate, race.PlaceCode, ct).ConfigureAwait(False)
            ' A race with no result key yet gives Nothing, not an error.
            If Not schedule.ResultKeys.TryGetValue(race.RaceNo, key) Then Return Nothing
        End If

        Return Await KeyedAsync(Of RaceResult)(race.RaceDate, race.PlaceCode,
            Async Function()
                Dim html = Await PostAsync("accessS.html", key, ct).ConfigureAwait(False)
                Return Parsed(Of RaceResult)("result", race, html, Function() JraParsers.ParseRaceResult(html, race))
            End Function).ConfigureAwait(False)
    End Function

    ''' <summary>単勝ページの鍵を返す。required が False の時、鍵がなければ Nothing を返す。</summary>
    Private Async Function WinKeyAsync(race As RaceKey, ct As CancellationToken, required As Boolean) As Task(Of String)
        SyncLock _cacheLock
            Dim cached As String = Nothing
            ' A cached key is returned without checking whether the schedule still lists it. Stale
            ' keys are cleared only through ForgetKeys.
            If _oddsKeys.TryGetValue((race, BetType.Win), cached) Then Return cached
        End SyncLock

        Dim schedule = Await GetScheduleAsync(race.RaceDate, race.PlaceCode, ct).ConfigureAwait(False)
        Dim key As String = Nothing
        If schedule.OddsKeys.TryGetValue(race.RaceNo, key) Then Return key
        If Not required Then Return Nothing

        ' Tells a race number the schedule does not know apart from a known race whose odds are
        ' not out yet.
        If Not schedule.Races.Any(Function(r) r.Key.RaceNo = race.RaceNo) Then
            Throw New JraParseException(String.Format("{0} は、公式サイトのレース一覧にありません。", race.DisplayName))
        End If
        Throw New JraParseException(String.Format("{0} のオッズは、まだ公式サイトに出ていません。", race.DisplayName))
    End Function

    ''' <summary>券種ごとのオッズページの鍵を返す。発売がなければ Nothing。</summary>
    Private Async Function TypeKeyAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task(Of String)
        SyncLock _cacheLock
            Dim cached As String = Nothing
            ' A cached key lets non-win bet types skip the win/place page entirely.
            If _oddsKeys.TryGetValue((race, bt), cached) Then Return cached
        End SyncLock

        Dim page = Await GetWinPageAsync(race, ct).ConfigureAwait(False)
        Dim key As String = Nothing
        ' Nothing here means the win/place page lists no key for that bet type, which GetOddsAsync
        ' reports as not on sale.
        Return If(page.TypeKeys.TryGetValue(bt, key), key, Nothing)
    End Function

    ''' <summary>鍵を使う取得を実行し、解析失敗や 4xx の時はその場の鍵を捨てる。</summary>
    Private Async Function KeyedAsync(Of T)(day As Date, placeCode As Integer, fetch As Func(Of Task(Of T))) As Task(Of T)
        Try
            Return Await fetch().ConfigureAwait(False)
        Catch ex As Exception When TypeOf ex Is JraParseException OrElse TypeOf ex Is PermanentHttpException
            ForgetKeys(day, placeCode)
            Throw
        End Try
    End Function

    ''' <summary>同時数・間隔の制限を守って送信し、一時的な失敗は最大 3 回まで試す。</summary>
    Private Async Function SendAsync(Of T)(makeRequest As Func(Of HttpRequestMessage), read As Func(Of HttpContent, CancellationToken, Task(Of T)), ct As CancellationToken, what As String) As Task(Of T)
        Dim lastError As Exception = Nothing
        ' The label is computed once and used in every message thrown below.
        Dim label = ShortKey(what)

        For attempt = 1 To 3
            ' The default wait before retrying is 1 s after the first attempt and 2 s after the
            ' second. Rate-limit and server errors lengthen it below.
            Dim backoff = TimeSpan.FromSeconds(attempt)
            Await _inflight.WaitAsync(ct).ConfigureAwait(False)
            Try
                ' The start slot is reserved while holding an in-flight slot, so spacing applies
                ' among requests that are about to send.
                Dim delay = ReserveStart()
                If delay > TimeSpan.Zero Then
                    Await Task.Delay(delay, ct).ConfigureAwait(False)
                End If

                ' Every attempt is counted, retries included.
                Interlocked.Increment(_requestCount)
                Dim sentAt = DateTime.UtcNow
                Using req = makeRequest()
                    Using res = Await _http.SendAsync(req, HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                        ' A response with an Age header came from a cache, so its Date would not
                        ' reflect the server's current time. Only fresh responses are passed to
                        ' Clock.
                        If Not res.Headers.Age.HasValue Then
                            Clock.Observe(res.Headers.Date, sentAt, DateTime.UtcNow)
                        End If

                        ' Any 4xx other than 429 is thrown as permanent. The Catch below excludes
                        ' that type, so it escapes with no retry, and the error count goes up only
                        ' here.
                        If CInt(res.StatusCode) >= 400 AndAlso CInt(res.StatusCode) < 500 AndAlso res.StatusCode <> CType(429, HttpStatusCode) Then
                            Interlocked.Increment(_errorCount)
                            Throw New PermanentHttpException(String.Format("取得に失敗しました: {0}（HTTP {1}）", label, CInt(res.StatusCode)), res.StatusCode)
                        End If

                        If res.StatusCode = CType(429, HttpStatusCode) OrElse CInt(res.StatusCode) >= 500 Then
                            ' For example, a 503 on attempt 2 waits 10 s. PushBackStarts also
                            ' delays every other request's next start by the same 10 s.
                            backoff = TimeSpan.FromSeconds(5 * attempt)
                            PushBackStarts(backoff)
                            Throw New HttpRequestException(String.Format("HTTP {0}", CInt(res.StatusCode)))
                        End If

                        ' Statuses not handled above, such as 1xx or 3xx, throw
                        ' HttpRequestException here and are retried.
                        res.EnsureSuccessStatusCode()
                        ' The body is read inside the Using blocks, because the response was taken
                        ' with ResponseHeadersRead and its content stream closes with the
                        ' response.
                        Return Await read(res.Content, ct).ConfigureAwait(False)
                    End Using
                End Using
            Catch ex As HttpRequestException When TypeOf ex IsNot PermanentHttpException
                ' The error is kept for the final message and the loop retries.
                lastError = ex
            Catch ex As TaskCanceledException When Not ct.IsCancellationRequested
                ' TaskCanceledException without the caller's token set means the HttpClient
                ' timeout fired. Caller cancellation is not caught, so it propagates at once.
                lastError = New TimeoutException(String.Format("タイムアウト: {0}", label), ex)
            Finally
                ' The slot is released before the backoff delay, so waiting to retry does not
                ' block other requests.
                _inflight.Release()
            End Try

            Interlocked.Increment(_errorCount)
            If attempt < 3 Then
                ' No delay follows the third attempt; the loop falls through to the final throw.
                Await Task.Delay(backoff, ct).ConfigureAwait(False)
            End If
        Next

        ' The last transient error is wrapped, so callers see a single HttpRequestException with
        ' the label and that error's message.
        Throw New HttpRequestException(String.Format("取得に失敗しました: {0}（{1}）", label, lastError?.Message), lastError)
    End Function
End Class
End Namespace
