' Loads and refreshes the day's venue and race schedule. A full refresh reads the venue list and
' each venue's races. A progress read corrects start times, closures and cancellations for a
' venue. RefreshScheduleAsync decides per venue which reads to run, runs each kind in parallel
' across venues, and merges results into the shared state under _lock, raising ScheduleUpdated as
' it goes. The constants here set the post-deadline pacing and the per-tick limit used by PlanWork
' and FetchAsync.
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models

Namespace Monitoring

Partial Public NotInheritable Class OddsMonitor

    ''' <summary>発売終了後にこの時間までは確定オッズの取得を続ける。</summary>
    Private Const FinalWaitMinutes As Integer = 30
    ''' <summary>
    ''' For the focus race, PlanWork uses the larger of this and FocusIntervalSeconds while waiting
    ''' for final odds.
    ''' </summary>
    Private Const FinalWaitIntervalSeconds As Integer = 30

    ''' <summary>
    ''' 発売終了時刻のあとにオッズが得られなかった取得が、これだけ続いたら確定扱いにする。
    ''' ここまで回数があれば一時の不調で取りこぼしたものではないと判断する。
    ''' </summary>
    Private Const MaxNoDataAfterClose As Integer = 3

    ''' <summary>1回の更新で取得する作業数の上限。</summary>
    Private Const MaxFetchesPerTick As Integer = 4

    ''' <summary>次のレースの締切がこの時間内にある開催だけ、進み具合を読み直す。</summary>
    Private Shared ReadOnly ProgressLookAhead As TimeSpan = TimeSpan.FromMinutes(45)
    ''' <summary>監視時間帯の外で、選んだ単勝（複勝を含む）を取得する間隔。</summary>
    Private Shared ReadOnly ExtraWinInterval As TimeSpan = TimeSpan.FromMinutes(2)

    ''' <summary>監視を始めずに、指定日のレース一覧を読み込む。</summary>
    Public Async Function LoadScheduleAsync(raceDate As Date, ct As CancellationToken) As Task
        ' Reset would clear state that a running loop is reading and writing.
        If IsRunning Then Throw New InvalidOperationException("監視中は使えません。")
        ' After Reset, _initialLoadComplete is False, so the refresh below is always a first, full
        ' read.
        Reset(raceDate)
        Await RefreshScheduleAsync(True, ct).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' レース一覧を読み込む。開催ごとの一覧と進み具合から発走時刻を最新化する。
    ''' full が True のとき（初回も含む）は開催とレース一覧を読み直す。
    ''' </summary>
    Public Async Function RefreshScheduleAsync(full As Boolean, ct As CancellationToken) As Task

        Dim isFirstRead As Boolean
        Dim venues As IReadOnlyList(Of VenueDay)
        SyncLock _lock
            ' Until one refresh has finished, every refresh is forced to be full.
            isFirstRead = Not _initialLoadComplete
            venues = _venues
        End SyncLock
        full = full OrElse isFirstRead

        ' まず開催を知る。
        If full Then
            Try
                ' The venue list is read outside the lock. On a progress-only refresh the earlier
                ' snapshot of _venues is used instead.
                venues = Await _source.GetVenuesAsync(RaceDate, ct).ConfigureAwait(False)
            Catch ex As Exception When IsFetchError(ex)
                Log(MonitorLogLevel.Warning, $"開催情報の取得に失敗: {ex.Message}")
                ' 開催一覧を読めないうちに後の読み込みで完了扱いにしないよう、直ちに再試行する。
                SyncLock _lock
                    ' This sets the progress stamp 30 seconds after the point at which a progress
                    ' read would be due. For example, with ProgressRefreshSeconds at 60 it becomes
                    ' now minus 30 seconds. Returning here leaves _initialLoadComplete False, and
                    ' the request flag makes the next free tick start a full refresh.
                    _progressLoadedAt = _clock.Now - TimeSpan.FromSeconds(Math.Max(20, Settings.ProgressRefreshSeconds)) +
                                        TimeSpan.FromSeconds(30)
                    _scheduleRequested = True
                End SyncLock
                Return
            End Try
            SyncLock _lock
                ' 打ち切りの検出用に、前回はあった中止状態を引き継ぐ。
                For Each v In venues
                    ' Venues are matched by PlaceCode. A venue seen for the first time keeps
                    ' whatever the source returned.
                    Dim cur = _venues.FirstOrDefault(Function(x) x.PlaceCode = v.PlaceCode)
                    If cur IsNot Nothing Then
                        ' Once a venue has been seen cancelled, it stays cancelled even if the new
                        ' list no longer says so.
                        v.Cancelled = v.Cancelled OrElse cur.Cancelled
                        If v.StatusText.Length = 0 Then v.StatusText = cur.StatusText
                    End If
                Next
                ' The list is replaced, not edited, so a list handed out earlier by GetVenues
                ' keeps its members.
                _venues = venues
            End SyncLock
            RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
        End If

        ' 開催ごとに、レース一覧と進み具合のどちらを読むかを決める。
        Dim fullVenues As New List(Of VenueDay)()
        Dim progressVenues As New List(Of VenueDay)()
        Dim now = _clock.Now
        SyncLock _lock
            ' Stamped before the reads start, so the next progress interval is measured from now.
            _progressLoadedAt = now
            For Each v In venues
                Dim savedRaces = _races.Values.Where(Function(r) r.Key.PlaceCode = v.PlaceCode).ToList()
                ' すべてのレースが発売を終え、中止か終了済みの開催は、
                ' レース一覧と進み具合のどちらも読まない。
                Dim obsolete As Boolean = savedRaces.Count > 0 AndAlso
                                          savedRaces.All(Function(r) Not IsOpen(r.Status)) AndAlso
                                          savedRaces.All(Function(r) r.Status = RaceSaleStatus.Cancelled OrElse IsEnded(r.Key))
                ' A venue with no saved races gets both reads. A full refresh re-reads races only
                ' for venues that are not obsolete. An obsolete venue gets neither read.
                If savedRaces.Count = 0 OrElse (full AndAlso Not obsolete) Then fullVenues.Add(v)
                If Not obsolete Then
                    If full OrElse savedRaces.Count = 0 Then
                        progressVenues.Add(v)
                    Else
                        ' 残っているレースの締切が 45 分以内に迫っている開催だけ、進み具合を読む。
                        Dim upcoming = savedRaces.Where(Function(r) r.Status <> RaceSaleStatus.Cancelled AndAlso Not IsEnded(r.Key)).ToList()
                        If upcoming.Count > 0 Then
                            ' For example, at 14:00 with the earliest remaining deadline at 14:40,
                            ' 40 minutes is within 45, so progress is read. A deadline already
                            ' passed gives a negative gap and also qualifies.
                            If upcoming.Min(Function(r) r.Deadline) - now <= ProgressLookAhead Then progressVenues.Add(v)
                        End If
                    End If
                End If
            Next
        End SyncLock
        If fullVenues.Count > 0 Then
            ' Race lists are merged before progress is read, so progress corrections apply to
            ' newly added races. isFirstRead stops MergeRace from logging start-time changes
            ' during the first load.
            Await Task.WhenAll(fullVenues.Select(Function(v) LoadVenueRacesAsync(v, isFirstRead, ct))).ConfigureAwait(False)
        End If
        If progressVenues.Count > 0 Then
            Await Task.WhenAll(progressVenues.Select(Function(v) LoadVenueProgressAsync(v, ct))).ConfigureAwait(False)
        End If
        SyncLock _lock
            ' _fullLoadedAt moves only after a full refresh, and only once the reads have
            ' finished.
            If full Then _fullLoadedAt = _clock.Now
            ' Set even when some venue reads failed, because those failures are logged and
            ' swallowed below.
            _initialLoadComplete = True
        End SyncLock
        If isFirstRead Then
            Log(MonitorLogLevel.Info,
                If(venues.Count = 0, $"{RaceDate:M/d} の開催はありません。",
                   $"開催 {venues.Count} 場のレース一覧を読み込みました。"))
        End If
        RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
    End Function

    Private Async Function LoadVenueRacesAsync(v As VenueDay, isFirst As Boolean, ct As CancellationToken) As Task
        Try
            Dim races = Await _source.GetVenueRacesAsync(RaceDate, v.PlaceCode, ct).ConfigureAwait(False)
            For Each r In races
                ' MergeRace takes _lock itself, one race at a time.
                MergeRace(r, isFirst)
            Next
            If races.Count > 0 Then RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
        Catch ex As Exception When IsFetchError(ex)
            ' On failure the venue's existing races are left as they were.
            Log(MonitorLogLevel.Warning, $"{v.Name}のレース一覧の取得に失敗: {ex.Message}")
        End Try
    End Function

    ''' <summary>1つの開催の進み具合を読み、発走時刻を補正する。</summary>
    Private Async Function LoadVenueProgressAsync(v As VenueDay, ct As CancellationToken) As Task
        Try
            Dim p = Await _source.GetVenueProgressAsync(RaceDate, v.PlaceCode, ct).ConfigureAwait(False)
            Dim changed As Boolean
            SyncLock _lock
                ' Applied under the lock because ApplyProgress changes shared races, venues and
                ' _ended.
                changed = ApplyProgress(v, p)
            End SyncLock
            If changed Then RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
        Catch ex As Exception When IsFetchError(ex)
            Log(MonitorLogLevel.Warning, $"{v.Name}の進み具合の取得に失敗: {ex.Message}")
        End Try
    End Function

End Class

End Namespace
