' Holds the monitor's shared state and the rules that decide what to fetch next. Venues, races,
' per-race per-bet-type fetch state, sold-type lists and ended-race sets live in collections
' guarded by _lock. Getters hand out clones or the current list. Start resets state and launches
' the loop. PlanWork reads the fetch state and chooses focus work first, then background work
' ordered by time to deadline. ApplyCard, ApplyOddsState, ApplyProgress and MergeRace fold fetched
' data back into race times and sale statuses, which the events then report.
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models

Namespace Monitoring

''' <summary>
''' オッズ監視を統括する中枢。
''' 開催ごとの進み具合（第n競争チェック）で発走時刻を補正し、
''' JRA への都合を崩さない間隔でオッズを取得する。
''' </summary>
Public NotInheritable Class OddsMonitor
    Implements IDisposable

    Private ReadOnly _source As IHorseSource
    ''' <summary>
    ''' Every current-time read in the monitor goes through _clock, including the deadline
    ''' comparisons.
    ''' </summary>
    Private ReadOnly _clock As IClock

    ''' <summary>取得時の設定（時間帯ごとの取得間隔）。</summary>
    Public Property Settings As MonitorSettings

    ''' <summary>
    ''' Guards the collections, schedule stamps and flags below. Log is called inside it by
    ''' ApplyProgress and MergeRace, so LogMessage handlers can run while it is held.
    ''' </summary>
    Private ReadOnly _lock As New Object

    ''' <summary>
    ''' Always assigned a new list and never edited in place. The VenueDay objects inside it are
    ''' still updated by ApplyProgress.
    ''' </summary>
    Private _venues As IReadOnlyList(Of VenueDay) = Array.Empty(Of VenueDay)()
    ''' <summary>
    ''' RaceInfo values here are changed in place by the Apply and Merge methods. Callers outside
    ''' the class only receive clones.
    ''' </summary>
    Private ReadOnly _races As New Dictionary(Of RaceKey, RaceInfo)
    ''' <summary>
    ''' Keyed by race and fetch bet type, where Place is folded into Win. A missing entry means the
    ''' pair has never been attempted.
    ''' </summary>
    Private ReadOnly _fetchState As New Dictionary(Of (RaceKey, BetType), FetchState)
    ''' <summary>レースごとの「発売している券種」キャッシュ。取得は1つのレースにつき1度だけ行う。</summary>
    Private ReadOnly _sold As New Dictionary(Of RaceKey, IReadOnlyList(Of BetType))
    ''' <summary>
    ''' Maps PlaceCode to the race numbers reported ended by the latest progress read for that
    ''' venue. Each read replaces the venue's set.
    ''' </summary>
    Private ReadOnly _ended As New Dictionary(Of Integer, HashSet(Of Integer))

    ''' <summary>いま画面で見ているレースと券種（最優先で取得する）。</summary>
    Private _focus As RaceKey?
    ''' <summary>
    ''' Defaults to Win, so a focus race with no chosen type gets its win and place page first.
    ''' </summary>
    Private _focusBetType As BetType = BetType.Win
    ''' <summary>画面で複数選んでいる単勝（複勝を含む）の追加対象。</summary>
    Private _extraWinRaces As New HashSet(Of RaceKey)

    ''' <summary>
    ''' MinValue makes both elapsed checks in TickAsync due on the first tick.
    ''' </summary>
    Private _progressLoadedAt As DateTime = DateTime.MinValue
    Private _fullLoadedAt As DateTime = DateTime.MinValue

    Private _scheduleRequested As Boolean
    ''' <summary>
    ''' Starts completed so the first TickAsync can launch a refresh.
    ''' </summary>
    Private _scheduleTask As Task = Task.CompletedTask

    Private _cts As CancellationTokenSource
    Private _loop As Task

    Private _initialLoadComplete As Boolean

    Public Event ScheduleUpdated As EventHandler
    Public Event OddsUpdated As EventHandler(Of OddsUpdatedEventArgs)
    Public Event LogMessage As EventHandler(Of MonitorLogEventArgs)

    Public ReadOnly Property History As New OddsHistoryStore()

    ''' <summary>監視が想定している開催日。</summary>
    Public ReadOnly Property RaceDate As DateTime

    Public ReadOnly Property IsRunning As Boolean
        Get
            ' True from Start until the loop task finishes. After StopAsync, _loop is Nothing, so
            ' this is False again.
            Return _loop IsNot Nothing AndAlso Not _loop.IsCompleted
        End Get
    End Property

    ''' <summary>初回のスケジュール読み込みが完了しているか（UI の有効化判定用）。</summary>
    Public ReadOnly Property IsInitialLoadComplete As Boolean
        Get
            SyncLock _lock
                Return _initialLoadComplete
            End SyncLock
        End Get
    End Property

    ''' <summary>優先表示にしているレース（最優先で取得する）。</summary>
    Public Property FocusRace As RaceKey?
        Get
            SyncLock _lock
                Return _focus
            End SyncLock
        End Get
        Set(value As RaceKey?)
            SyncLock _lock
                _focus = value
            End SyncLock
        End Set
    End Property

    ''' <summary>優先表示にしている券種。単勝に同梱される複勝も優先して取得する。</summary>
    Public Property FocusBetType As BetType
        Get
            SyncLock _lock
                Return _focusBetType
            End SyncLock
        End Get
        Set(value As BetType)
            SyncLock _lock
                _focusBetType = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' 画面で複数選んでいる単勝の追加対象。
    ''' 監視時間帯の外でも <see cref="ExtraWinInterval"/> の間隔で取得する。
    ''' </summary>
    Public Sub SetExtraWinRaces(keys As IEnumerable(Of RaceKey))
        SyncLock _lock
            ' A Nothing argument clears the set. The sequence is copied into a new set, so later
            ' changes by the caller have no effect.
            _extraWinRaces = New HashSet(Of RaceKey)(If(keys, Enumerable.Empty(Of RaceKey)()))
        End SyncLock
    End Sub

    ''' <summary>取得対象の開催一覧（データ駆動）。</summary>
    Public Function GetVenues() As IReadOnlyList(Of VenueDay)
        SyncLock _lock
            ' Returns the current list itself rather than a copy.
            Return _venues
        End SyncLock
    End Function

    ''' <summary>取得済みのレース一覧（発走時刻の早い順）。</summary>
    Public Function GetRaces() As IReadOnlyList(Of RaceInfo)
        SyncLock _lock
            ' Ordered by deadline and then by place code. Each entry is a clone, so changes made
            ' by callers do not reach the stored races.
            Return _races.Values.OrderBy(Function(r) r.Deadline).ThenBy(Function(r) r.Key.PlaceCode).
                Select(Function(r) CloneRace(r)).ToList()
        End SyncLock
    End Function

    ''' <summary>レース情報を1つ返す（無ければ Nothing）。</summary>
    Public Function GetRace(key As RaceKey) As RaceInfo
        SyncLock _lock
            Dim r As RaceInfo = Nothing
            If _races.TryGetValue(key, r) Then Return CloneRace(r)
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' レースで発売している券種。メニューを読んでいないレースでは Nothing を返す
    '''（投票できない券種を除く判定はこれが得られてから行う）。
    ''' </summary>
    Public Function GetSoldBetTypes(race As RaceKey) As IReadOnlyList(Of BetType)
        SyncLock _lock
            Dim bts As IReadOnlyList(Of BetType) = Nothing
            ' Stays Nothing until a sold-type read for the race returns at least one type.
            _sold.TryGetValue(race, bts)
            Return bts
        End SyncLock
    End Function

    Private Shared Function CloneRace(r As RaceInfo) As RaceInfo
        ' Copies each field into a new RaceInfo. Horses refers to the same list as the stored
        ' race.
        Return New RaceInfo With {
            .Key = r.Key, .Deadline = r.Deadline, .StartTime = r.StartTime, .TimeKnown = r.TimeKnown,
            .Status = r.Status, .StatusText = r.StatusText, .RaceName = r.RaceName, .ClassName = r.ClassName,
            .Grade = r.Grade, .ChangeNote = r.ChangeNote, .Course = r.Course, .HorseCount = r.HorseCount,
            .Horses = r.Horses, .Win5Leg = r.Win5Leg
        }
    End Function

    Public Sub New(source As IHorseSource, clock As IClock, settings As MonitorSettings)
        _source = source
        _clock = clock
        Me.Settings = settings
    End Sub

    ''' <summary>
    ''' 指定日の監視を始める。
    ''' </summary>
    Public Sub Start(raceDate As Date)
        If IsRunning Then Throw New InvalidOperationException("監視はすでに動いています。")

        ' Reset runs before the token is created, and the loop runs on the thread pool with that
        ' token.
        Reset(raceDate)
        _cts = New CancellationTokenSource()
        Dim ct = _cts.Token
        _loop = Task.Run(Function() RunAsync(ct))
    End Sub

    ''' <summary>監視を止め、ループと読み込みの終了を待つ。</summary>
    Public Async Function StopAsync() As Task
        ' Does nothing if the monitor was never started or has already been stopped.
        If _cts Is Nothing Then Return
        _cts.Cancel()
        Try
            If _loop IsNot Nothing Then Await _loop.ConfigureAwait(False)
        Catch ex As OperationCanceledException
            ' 停止依頼による正常終了
        End Try
        Try
            ' A refresh started by the loop may outlive it, so it is awaited too before the token
            ' source is disposed.
            Await _scheduleTask.ConfigureAwait(False)
        Catch ex As OperationCanceledException
            ' 停止依頼による正常終了
        End Try
        _cts.Dispose()
        _cts = Nothing
        _loop = Nothing
    End Function

    Private Sub Reset(raceDate As Date)
        ' RaceDate is set outside the lock, before the shared collections are cleared.
        _RaceDate = raceDate.Date
        SyncLock _lock
            _venues = Array.Empty(Of VenueDay)()
            _races.Clear()
            _fetchState.Clear()
            _sold.Clear()
            _ended.Clear()
            _progressLoadedAt = DateTime.MinValue
            _fullLoadedAt = DateTime.MinValue
            _initialLoadComplete = False
        End SyncLock
        ' History is cleared outside _lock.
        History.Clear()
    End Sub

    ''' <summary>レース一覧の再読み込みを要求する。</summary>
    Public Sub RequestScheduleRefresh()
        SyncLock _lock
            _scheduleRequested = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' 推定発売終了時刻を過ぎているレースを閉じる。
    ''' 時刻変更の可能性があるレースも通常どおり閉じ、次回の全件読み込みで反映する
    '''（取消の誤検知のため、発走時刻は勝手に動かさない）。
    ''' </summary>
    Public Function CloseByClock(now As DateTime) As Boolean
        Dim changed As Boolean = False
        SyncLock _lock
            ' BeforeSale and Unknown races count as open too. For example, a race with a 15:24
            ' deadline closes at 15:24 exactly, because the check uses less than or equal.
            For Each r In _races.Values
                If IsOpen(r.Status) AndAlso r.Deadline <= now Then
                    r.Status = RaceSaleStatus.Closed
                    r.StatusText = "発売終了"
                    changed = True
                End If
            Next
        End SyncLock
        Return changed
    End Function

    ''' <summary>発売中・発売前のレースかどうか。</summary>
    Private Shared Function IsOpen(status As RaceSaleStatus) As Boolean
        Return status = RaceSaleStatus.OnSale OrElse
               status = RaceSaleStatus.BeforeSale OrElse
               status = RaceSaleStatus.Unknown
    End Function

    ''' <summary>
    ''' 発売中または終了直後のレースから、いま取りに行くべき作業を選ぶ。
    ''' 優先表示中のレースは指定間隔内で最優先にし、それ以外は時間帯別の間隔で取得する。
    ''' </summary>
    Public Function PlanWork(now As DateTime) As IReadOnlyList(Of FetchWork)
        Dim list As New List(Of FetchWork)()
        ' Settings is read once into s, so the whole plan uses a single MonitorSettings object.
        Dim s = Settings ' 途中で設定を丸ごと入れ替えられても一貫した設定で計画する
        SyncLock _lock
            Dim focusRace As RaceInfo = Nothing
            Dim window = TimeSpan.FromMinutes(s.WatchWindowMinutes)
            ' If the focus race is missing or cancelled, focusRace stays Nothing, no focus work is
            ' planned, and no race is skipped in the background pass.
            If _focus.HasValue AndAlso _races.TryGetValue(_focus.Value, focusRace) AndAlso
               focusRace.Status <> RaceSaleStatus.Cancelled Then
                Dim left = focusRace.Deadline - now
                ' A Place focus is fetched as Win, because FetchTypeOf folds Place into Win.
                Dim primaryType = FetchTypeOf(_focusBetType)
                ' Every type the focus race still wants is considered. The primary type is put
                ' first so it leads the work list.
                For Each bt In WantedTypes(focusRace.Key, True).OrderBy(Function(b) If(b = primaryType, 0, 1))
                    Dim st = GetState(focusRace.Key, bt)
                    ' A never-tried pair is planned at any time, even outside the watch window or
                    ' after the deadline.
                    If st Is Nothing Then
                        ' まだ取っていない券種は即時取得する。
                        list.Add(New FetchWork() With {.Race = focusRace.Key, .BetType = bt, .IsFocus = True})
                        Continue For
                    End If
                    If st.FinalFetched Then Continue For
                    Dim interval As TimeSpan
                    If left > TimeSpan.Zero Then
                        interval = s.IntervalFor(left)
                        ' For example, if IntervalFor gives 60 seconds and FocusIntervalSeconds is
                        ' 10, the primary type inside the window is fetched every 10 seconds while
                        ' the other types stay at 60.
                        If bt = primaryType AndAlso left <= window Then
                            Dim focusInterval = TimeSpan.FromSeconds(s.FocusIntervalSeconds)
                            If focusInterval < interval Then interval = focusInterval
                        End If
                    ElseIf IsFinalWait(focusRace, now, s) Then
                        ' 発売終了後の確定待ちは、30秒以上の間隔で確定オッズを取りにいく。
                        interval = TimeSpan.FromSeconds(Math.Max(FinalWaitIntervalSeconds, s.FocusIntervalSeconds))
                    Else
                        ' Before FinalFetchDelaySeconds has passed after the deadline, or after
                        ' the final-wait window has ended, the focus race plans nothing.
                        Continue For
                    End If
                    ' Backoff can only lengthen the interval, never shorten it.
                    If now - st.LastAttempt >= WithBackoff(interval, st) Then
                        list.Add(New FetchWork() With {.Race = focusRace.Key, .BetType = bt, .IsFocus = True})
                    End If
                Next
            End If

            ' バックグラウンドは「残り時間のより短い順」に回す。
            Dim background As New List(Of (Work As FetchWork, Left As TimeSpan))
            For Each r In _races.Values
                ' The focus race is left out here so it is never planned twice.
                If focusRace IsNot Nothing AndAlso r.Key = focusRace.Key Then Continue For
                ' The venue filter applies only to background work. A focus race at a disabled
                ' venue is still fetched.
                If Not s.IsVenueEnabled(r.Key.PlaceCode) Then Continue For
                If r.Status = RaceSaleStatus.Cancelled Then Continue For
                Dim left = r.Deadline - now

                ' Beyond the watch window, only the extra win races are fetched, on the fixed
                ' two-minute interval plus any backoff.
                If left > window Then
                    ' 監視時間帯の外でも、選んだ単勝（複勝を含む）は追加の間隔で更新する。
                    If _extraWinRaces.Contains(r.Key) Then
                        Dim stWin = GetState(r.Key, BetType.Win)
                        If stWin Is Nothing OrElse now - stWin.LastAttempt >= WithBackoff(ExtraWinInterval, stWin) Then
                            background.Add((New FetchWork() With {.Race = r.Key, .BetType = BetType.Win}, left))
                        End If
                    End If
                    Continue For
                End If

                If left > TimeSpan.Zero Then
                    ' Background work is limited to Settings.BackgroundBetTypes, further narrowed
                    ' by the cached sold list when there is one.
                    For Each bt In WantedTypes(r.Key, False)
                        Dim st = GetState(r.Key, bt)
                        If st IsNot Nothing AndAlso st.FinalFetched Then Continue For
                        ' A never-tried pair has no state, so it is due at once.
                        If st Is Nothing OrElse now - st.LastAttempt >= WithBackoff(s.IntervalFor(left), st) Then
                            background.Add((New FetchWork() With {.Race = r.Key, .BetType = bt}, left))
                        End If
                    Next
                ElseIf IsFinalWait(r, now, s) Then
                    ' 発売終了直後は確定オッズを30秒間隔で追う。
                    ' 取得状態は券種ごとなので、すでに確定した券種は再取得されない。
                    For Each kv In _fetchState.Where(Function(x) x.Key.Item1 = r.Key AndAlso Not x.Value.FinalFetched).ToList()
                        ' Only pairs that already have fetch state are chased after the deadline.
                        ' A type never tried before the deadline is not started here.
                        If now - kv.Value.LastAttempt >= WithBackoff(TimeSpan.FromSeconds(30), kv.Value) Then
                            background.Add((New FetchWork() With {.Race = r.Key, .BetType = kv.Key.Item2}, left))
                        End If
                    Next
                End If
            Next
            ' Races with time left come first, soonest deadline first, followed by races past
            ' their deadline. For example, 3, 10 and −2 minutes sort as 3, 10, −2. Ties are
            ' ordered by BetType. Focus work always stays ahead of all of these.
            list.AddRange(background.OrderBy(Function(b) If(b.Left < TimeSpan.Zero, TimeSpan.MaxValue, b.Left)) _
                .ThenBy(Function(b) b.Work.BetType).Select(Function(b) b.Work))
        End SyncLock
        Return list
    End Function

    Private Shared Function IsFinalWait(r As RaceInfo, now As DateTime, s As MonitorSettings) As Boolean
        ' For example, with FinalFetchDelaySeconds of 60 and a 15:24 deadline, the wait runs from
        ' 15:25:00 to 15:54:00 inclusive.
        Return now >= r.Deadline.AddSeconds(s.FinalFetchDelaySeconds) AndAlso
               now <= r.Deadline.AddMinutes(FinalWaitMinutes)
    End Function

    ''' <summary>
    ''' レースで取るべき券種。これまでに発売を確認した券種のみに限り、
    ''' 優先表示中は全券種を取る（発売を確定して初めて消す）。
    ''' </summary>
    Private Function WantedTypes(race As RaceKey, isFocus As Boolean) As IEnumerable(Of BetType)
        Dim bts As IEnumerable(Of BetType) =
            If(isFocus, BetTypeInfo.AllBetTypes, BetTypeInfo.AllBetTypes.Where(Function(b) Settings.BackgroundBetTypes.Contains(b)))
        Dim sold As IReadOnlyList(Of BetType) = Nothing
        ' With no cached sold list the types are not narrowed, so a race whose menu was never read
        ' gets every candidate type.
        If _sold.TryGetValue(race, sold) Then
            bts = bts.Where(Function(b) sold.Contains(b))
        End If
        ' Folding Place into Win and removing duplicates turns Win plus Place into a single Win
        ' fetch.
        Return bts.Select(Function(b) FetchTypeOf(b)).Distinct().ToList()
    End Function

    ''' <summary>
    ''' 取得の単位。複勝のオッズは単勝のページを取ると同梱で来るため、取得は単勝にまとめる。
    ''' WIN5・三連複などは単独で取る。
    ''' </summary>
    Public Shared Function FetchTypeOf(bt As BetType) As BetType
        Return If(bt = BetType.Place, BetType.Win, bt)
    End Function

    Private Function GetState(race As RaceKey, bt As BetType) As FetchState
        Dim st As FetchState = Nothing
        _fetchState.TryGetValue((race, bt), st)
        Return st
    End Function

    Private Shared Function WithBackoff(interval As TimeSpan, st As FetchState) As TimeSpan
        ' For example, 3 failures give 45 seconds, so a 30-second interval becomes 45 while a
        ' 60-second one stays 60. From 8 failures on, the backoff is capped at 120 seconds.
        If st.Failures = 0 Then Return interval
        Dim backoff = TimeSpan.FromSeconds(Math.Min(120, 15 * st.Failures))
        Return If(backoff > interval, backoff, interval)
    End Function

    ''' <summary>
    ''' 取得結果をレースに反映する。馬数・出馬表を取り込み、
    ''' 発走時刻が未確定なら取得結果の時刻を採用する。
    ''' 発走時刻を変更したら True。
    ''' </summary>
    Private Function ApplyCard(race As RaceKey, res As OddsFetchResult) As Boolean
        Dim r As RaceInfo = Nothing
        ' Results for a race not in the schedule are ignored.
        If Not _races.TryGetValue(race, r) Then Return False

        Dim timeChanged As Boolean = False
        If res.Horses IsNot Nothing AndAlso res.Horses.Count > 0 Then
            r.Horses = res.Horses.ToList()
            ' HorseCount only grows, up to the highest horse number on the card.
            Dim maxNo = res.Horses.Max(Function(h) h.Number)
            If maxNo > r.HorseCount Then r.HorseCount = maxNo
        End If
        ' A start time from the odds page is used only while the schedule has none. Once known, it
        ' can only be changed by MergeRace or ApplyProgress.
        If Not r.TimeKnown AndAlso res.StartTime.HasValue Then
            r.StartTime = res.StartTime.Value
            ' The deadline is always set one minute before the start time.
            r.Deadline = r.StartTime.AddMinutes(-1)
            r.TimeKnown = True
            timeChanged = True
        End If
        ' コース・レース名が空のときは取得結果で補う。
        If r.Course.Length = 0 AndAlso res.Course.Length > 0 Then r.Course = res.Course
        If r.RaceName.Length = 0 AndAlso res.RaceName.Length > 0 Then r.RaceName = res.RaceName
        ' Only a start-time change counts. Horse, course and name updates return False.
        Return timeChanged
    End Function

    ''' <summary>
    ''' 取得したページの状態をレースへ反映する。
    ''' 確定ページなら発売終了に、締切前の発売前レースで発売中のページを得たら発売中にする。
    ''' </summary>
    Private Function ApplyOddsState(race As RaceKey, res As OddsFetchResult) As Boolean
        Dim r As RaceInfo = Nothing
        ' Cancelled races are never changed by page state.
        If Not _races.TryGetValue(race, r) OrElse r.Status = RaceSaleStatus.Cancelled Then Return False
        If res.State = OddsPageState.Final AndAlso r.Status <> RaceSaleStatus.Closed Then
            r.Status = RaceSaleStatus.Closed
            r.StatusText = "発売終了"
            Return True
        End If
        ' Only BeforeSale is promoted to OnSale, and only before the deadline. Unknown stays
        ' Unknown.
        If res.State = OddsPageState.Live AndAlso r.Status = RaceSaleStatus.BeforeSale AndAlso
           r.Deadline > _clock.Now Then
            r.Status = RaceSaleStatus.OnSale
            r.StatusText = "発売中"
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' 運用上あり得る取得失敗か。
    ''' 通信障害、サイト構成の変化による解析失敗、時間切れが該当する
    '''（それ以外の例外は呼び出し元へ伝える）。
    ''' </summary>
    Private Shared Function IsFetchError(ex As Exception) As Boolean
        ' Any other exception, including OperationCanceledException, is passed on to the caller.
        Return TypeOf ex Is System.Net.Http.HttpRequestException OrElse
               TypeOf ex Is JraParseException OrElse
               TypeOf ex Is TimeoutException
    End Function

    Private Function IsEnded(race As RaceKey) As Boolean
        Dim ended As HashSet(Of Integer) = Nothing
        Return _ended.TryGetValue(race.PlaceCode, ended) AndAlso ended.Contains(race.RaceNo)
    End Function

    ''' <summary>
    ''' 1つの開催の進み具合を反映する。
    ''' 開催やレースの中止、発売終了、発走時刻の変更をレースへ反映する。
    ''' </summary>
    Private Function ApplyProgress(v As VenueDay, p As VenueProgress) As Boolean
        Dim now = _clock.Now
        Dim changed As Boolean = False
        ' The ended set is replaced before the race loop, so IsEnded and StatusByClock see this
        ' read's data.
        _ended(v.PlaceCode) = New HashSet(Of Integer)(p.EndedRaces)
        ' The venue is marked only once, so the warning is logged once per venue.
        If p.Cancelled AndAlso Not v.Cancelled Then
            v.Cancelled = True
            v.StatusText = "中止"
            changed = True
            Log(MonitorLogLevel.Warning, $"{v.Name}は中止（打ち切り）です。")
        End If
        For Each r In _races.Values.Where(Function(x) x.Key.PlaceCode = v.PlaceCode)
            If r.Status = RaceSaleStatus.Cancelled Then Continue For
            Dim t As DateTime
            ' When the venue is cancelled, its races are cancelled unless they are ended. A race
            ' that is already closed with a past deadline is also kept as it is. For example, one
            ' closed by the clock at 14:59 is not cancelled.
            Dim ended = p.EndedRaces.Contains(r.Key.RaceNo)
            If p.CancelledRaces.Contains(r.Key.RaceNo) OrElse
               (p.Cancelled AndAlso Not ended AndAlso (IsOpen(r.Status) OrElse r.Deadline > now)) Then
                r.Status = RaceSaleStatus.Cancelled
                r.StatusText = "中止"
                changed = True
                Log(MonitorLogLevel.Warning, $"{r.Key.DisplayName} は中止です。")
            ElseIf ended Then
                ' An ended race that is already Closed is left alone, so no change is reported.
                If IsOpen(r.Status) Then
                    r.Status = RaceSaleStatus.Closed
                    r.StatusText = "発売終了"
                    changed = True
                End If
            ElseIf p.StartTimes.TryGetValue(r.Key.RaceNo, t) AndAlso r.StartTime <> t Then
                ' Shifts of more than three hours are ignored. A move from 15:00 to 15:10 is
                ' applied.
                If (t - r.StartTime).Duration() <= TimeSpan.FromHours(3) Then
                    ' A start time that was previously unknown is filled in without logging.
                    If r.TimeKnown Then
                        Log(MonitorLogLevel.Info, $"発走時刻の変更: {r.Key.DisplayName} {r.StartTime:HH:mm} → {t:HH:mm}")
                    End If
                    r.StartTime = t
                    r.Deadline = t.AddMinutes(-1)
                    r.TimeKnown = True
                    changed = True
                    Dim changedRace = r.Key
                    ' A race that was closed only by the clock reopens when its new deadline is
                    ' ahead. For example, a start moved from 15:00 to 15:20 at 15:05 reopens it.
                    ' This does not happen if any of its bet types already returned a final page.
                    If r.Status = RaceSaleStatus.Closed AndAlso r.Deadline > now AndAlso
                       Not _fetchState.Any(Function(x) x.Key.Item1 = changedRace AndAlso x.Value.GotFinal) Then
                        r.Status = RaceSaleStatus.OnSale
                        r.StatusText = "発売中"
                    End If
                End If
            End If
        Next
        Return changed
    End Function

    ''' <summary>取得したレース情報を一覧へ統合する。</summary>
    Private Sub MergeRace(r As RaceInfo, isFirst As Boolean)
        Dim now = _clock.Now
        ' Takes _lock itself because LoadVenueRacesAsync calls it without holding the lock.
        SyncLock _lock
            Dim v = _venues.FirstOrDefault(Function(x) x.PlaceCode = r.Key.PlaceCode)
            Dim venueCancelled = v IsNot Nothing AndAlso v.Cancelled

            Dim cur As RaceInfo = Nothing
            If _races.TryGetValue(r.Key, cur) Then
                ' Stored times are overwritten only when the new data has a known time, so an
                ' unknown time never erases a known one.
                If r.TimeKnown Then
                    If cur.TimeKnown AndAlso cur.StartTime <> r.StartTime AndAlso Not isFirst Then
                        Log(MonitorLogLevel.Info, $"発走時刻の変更: {r.Key.DisplayName} {cur.StartTime:HH:mm} → {r.StartTime:HH:mm}")
                    End If
                    cur.Deadline = r.Deadline
                    cur.StartTime = r.StartTime
                    cur.TimeKnown = True
                End If
                ' These four fields are copied as received, even when empty.
                cur.RaceName = r.RaceName
                cur.ClassName = r.ClassName
                cur.Grade = r.Grade
                cur.ChangeNote = r.ChangeNote
                If r.Win5Leg > 0 Then cur.Win5Leg = r.Win5Leg
                If r.Course.Length > 0 Then cur.Course = r.Course
                If r.HorseCount > 0 Then cur.HorseCount = r.HorseCount

                Dim raceFinal = _fetchState.Any(Function(x) x.Key.Item1 = r.Key AndAlso x.Value.GotFinal)
                ' A cancellation in the race list always wins. Otherwise the status is recomputed
                ' from the clock unless the race is cancelled or has final odds.
                If r.Status = RaceSaleStatus.Cancelled Then
                    cur.Status = RaceSaleStatus.Cancelled
                    cur.StatusText = "中止"
                ElseIf cur.Status <> RaceSaleStatus.Cancelled AndAlso Not raceFinal Then
                    cur.Status = StatusByClock(r, now)
                    cur.StatusText = StatusName(cur.Status)
                End If
            Else
                ' For a new race, a cancelled venue cancels it only if the race is not ended and
                ' its deadline is still ahead.
                r.Status = If(r.Status = RaceSaleStatus.Cancelled OrElse
                             (venueCancelled AndAlso Not IsEnded(r.Key) AndAlso r.Deadline > now),
                              RaceSaleStatus.Cancelled, StatusByClock(r, now))
                r.StatusText = StatusName(r.Status)
                ' The object from the source is stored directly and becomes the shared instance.
                _races(r.Key) = r
            End If
        End SyncLock
    End Sub

    Private Function StatusByClock(r As RaceInfo, now As DateTime) As RaceSaleStatus
        ' Past the deadline, or listed as ended by progress, the race is Closed.
        If r.Deadline <= now OrElse IsEnded(r.Key) Then Return RaceSaleStatus.Closed
        ' Before the deadline, BeforeSale is kept and every other status, including Unknown and
        ' Closed, becomes OnSale.
        Return If(r.Status = RaceSaleStatus.BeforeSale, RaceSaleStatus.BeforeSale, RaceSaleStatus.OnSale)
    End Function

    Private Shared Function StatusName(status As RaceSaleStatus) As String
        Select Case status
            Case RaceSaleStatus.OnSale : Return "発売中"
            Case RaceSaleStatus.Closed : Return "発売終了"
            Case RaceSaleStatus.Cancelled : Return "中止"
            Case RaceSaleStatus.BeforeSale : Return "発売前"
            ' Unknown and any other status show as an empty string.
            Case Else : Return ""
        End Select
    End Function

    Private Sub Log(level As MonitorLogLevel, message As String)
        ' Raised synchronously on the calling thread, which may be holding _lock.
        RaiseEvent LogMessage(Me, New MonitorLogEventArgs With {.Time = _clock.Now, .Level = level, .Message = message})
    End Sub

    ''' <summary>監視ループに停止を伝える。</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only signals cancellation. It neither waits for the loop nor disposes the token source;
        ' StopAsync does both.
        _cts?.Cancel()
    End Sub

    ''' <summary>
    ''' One instance per race and fetch type, created on first planning or attempt and removed only
    ''' by Reset.
    ''' </summary>
    Private NotInheritable Class FetchState
        ''' <summary>
        ''' MinValue makes any interval check pass before the first attempt.
        ''' </summary>
        Public LastAttempt As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Set by a final page or by three NoData pages after the deadline. Once set, PlanWork
        ''' skips the pair.
        ''' </summary>
        Public FinalFetched As Boolean
        ''' <summary>確定値（正式な成績）を得たか。発売終了後に無効なオッズを読んでしまったときは False。</summary>
        Public GotFinal As Boolean
        ''' <summary>
        ''' Counts consecutive failed fetches; a successful page resets it to zero.
        ''' </summary>
        Public Failures As Integer
        ''' <summary>
        ''' Counts consecutive NoData pages after the deadline; any page with data resets it to
        ''' zero.
        ''' </summary>
        Public NoDataAfterClose As Integer
    End Class

End Class

End Namespace
