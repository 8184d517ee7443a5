' Runs the monitoring loop. About once a second, each tick starts a background schedule refresh
' when one is due or requested, and closes races whose estimated deadline has passed. It then
' fetches a few due odds pages in parallel. Planned work comes from PlanWork and is filtered
' against freshly read sold bet types. Each fetch records its attempt time, failures and final
' state in the shared per-race, per-bet-type state under _lock, then adds new snapshots to History
' and raises ScheduleUpdated and OddsUpdated. Only cancellation ends the loop; any other exception
' from a tick is logged and the loop continues.
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models

Namespace Monitoring

Partial Public NotInheritable Class OddsMonitor

    ''' <summary>
    ''' 1つの監視ループを回す。情報を読み込んでから取得可能なものから取得し、
    ''' 発売終了を監視し、進み具合を反映し続ける。
    ''' </summary>
    Private Async Function RunAsync(ct As CancellationToken) As Task
        Log(MonitorLogLevel.Info, $"{RaceDate:yyyy/MM/dd} のオッズ監視を開始しました。")

        ' 1秒ごとに起こし、取得すべきものがあれば取得する。
        Using timer = New PeriodicTimer(TimeSpan.FromSeconds(1))
            ' The tick runs before the first wait, so the first fetch cycle starts right after
            ' Start instead of one second later.
            Do
                Try
                    Await TickAsync(ct).ConfigureAwait(False)
                Catch ex As OperationCanceledException When ct.IsCancellationRequested
                    ' 停止依頼による正常終了
                    Exit Do
                Catch ex As Exception
                    ' The loop does not exit here, so one failing cycle is logged and the next
                    ' tick tries again.
                    Log(MonitorLogLevel.Error, $"監視中にエラー: {ex.Message}")
                End Try
                Try
                    ' WaitForNextTickAsync returns False only once the timer is disposed.
                    ' Cancellation arrives as an OperationCanceledException, caught below. If a
                    ' tick takes longer than a second, the missed ticks collapse into one.
                    If Not Await timer.WaitForNextTickAsync(ct).ConfigureAwait(False) Then Exit Do
                Catch ex As OperationCanceledException
                    ' 停止依頼による正常終了
                    Exit Do
                End Try
            Loop
        End Using

        Log(MonitorLogLevel.Info, "オッズ監視を停止しました。")
    End Function

    ''' <summary>1サイクル：レース一覧の更新 → 作業の実行。例外は呼び出し元へ伝える。</summary>
    Private Async Function TickAsync(ct As CancellationToken) As Task
        ' A single clock read per tick keeps the due checks consistent with each other.
        Dim now = _clock.Now

        ' レース一覧の更新が必要なら、時間のかかる読み込みをバックグラウンドで行う。
        ' 作業（オッズの取得）は止めない。
        SyncLock _lock
            ' At start _fullLoadedAt is DateTime.MinValue, so the first tick is always due. A
            ' ScheduleRefreshMinutes of 0 is treated as 1 minute.
            Dim fullDue = _scheduleRequested OrElse
                          now - _fullLoadedAt >= TimeSpan.FromMinutes(Math.Max(1, Settings.ScheduleRefreshMinutes))
            ' The progress interval has a floor of 20 seconds; for example, a setting of 5 still
            ' waits 20.
            Dim progressDue = now - _progressLoadedAt >= TimeSpan.FromSeconds(Math.Max(20, Settings.ProgressRefreshSeconds))
            If fullDue OrElse progressDue Then
                ' Only one refresh runs at a time. While one is running, _scheduleRequested is
                ' left set, so the request is taken up by a later tick.
                If _scheduleTask.IsCompleted Then
                    _scheduleRequested = False
                    ' The refresh task is not awaited here, so odds fetching continues while the
                    ' schedule loads. StopAsync awaits it.
                    _scheduleTask = RefreshScheduleAsync(fullDue, ct)
                End If
            End If
        End SyncLock

        ' 推定発売終了時刻を過ぎたレースは、先に閉じる。
        If CloseByClock(now) Then
            ' Raised only when at least one race actually changed status.
            RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)
        End If

        Await FetchDueAsync(ct).ConfigureAwait(False)

    End Function

    ''' <summary>いま取りにいくものを選んで実行し、実行した作業数を返す。</summary>
    Public Async Function FetchDueAsync(ct As CancellationToken) As Task(Of Integer)
        ' 計画した作業のうち先頭の数件を、発売券種で絞ってから並行して取得する。
        Dim work = PlanWork(_clock.Now).Take(MaxFetchesPerTick).ToList()
        ' With nothing due, no sold-type requests are made.
        If work.Count = 0 Then Return 0

        ' Take runs before this filter. A tick can therefore run fewer than MaxFetchesPerTick
        ' fetches, and dropped items are not replaced until the next tick.
        work = Await FilterBySoldAsync(work, ct).ConfigureAwait(False)
        If work.Count = 0 Then Return 0

        ' FetchAsync catches its own fetch errors, so one failed page does not fault WhenAll.
        ' Other exceptions reach TickAsync.
        Await Task.WhenAll(work.Select(Function(w) FetchAsync(w.Race, w.BetType, ct))).ConfigureAwait(False)
        Return work.Count
    End Function

    ''' <summary>
    ''' 計画した作業から、発売していない券種を外す。
    ''' 発売券種は毎回取り直す（後から発売される券種もある）。券種を1つも得られなかったレースと、
    ''' まだ発売していない券種は、今回は見送る。
    ''' </summary>
    Private Async Function FilterBySoldAsync(work As List(Of FetchWork), ct As CancellationToken) As Task(Of List(Of FetchWork))
        Dim pending As List(Of RaceKey)
        SyncLock _lock
            ' Each race is asked for its sold types only once per call, however many bet types are
            ' planned for it.
            pending = work.Select(Function(w) w.Race).Distinct().ToList()
        End SyncLock
        If pending.Count = 0 Then Return work

        Dim unsold As New HashSet(Of RaceKey)()
        ' Races are queried concurrently. The shared unsold set and _sold are touched only inside
        ' _lock.
        Await Task.WhenAll(pending.Select(
            Async Function(race As RaceKey) As Task
                Try
                    Dim bts = Await _source.GetSoldBetTypesAsync(race, ct).ConfigureAwait(False)
                    SyncLock _lock
                        If bts.Count > 0 Then
                            ' The cached list is replaced on every call, so a bet type that goes
                            ' on sale later passes the filter on a later tick.
                            _sold(race) = bts
                        Else
                            unsold.Add(race)
                        End If
                    End SyncLock
                Catch ex As Exception When IsFetchError(ex)
                    ' On failure neither _sold nor unsold changes. The race is then filtered by
                    ' its previously cached list, or passes unfiltered if none was ever cached.
                    Log(MonitorLogLevel.Warning, $"{race.DisplayName} 発売している券種: {ex.Message}")
                End Try
            End Function)).ConfigureAwait(False)

        Dim result As New List(Of FetchWork)()
        SyncLock _lock
            Dim now = _clock.Now
            For Each w In work
                Dim sold As IReadOnlyList(Of BetType) = Nothing
                ' For example, with a cached sold list of Win and Quinella, Trifecta work is held
                ' back while Win work goes ahead.
                Dim notSold = _sold.TryGetValue(w.Race, sold) AndAlso Not sold.Contains(w.BetType)
                If unsold.Contains(w.Race) OrElse notSold Then
                    ' Creating the state and stamping LastAttempt makes PlanWork treat the pair as
                    ' just tried. It then waits a full interval instead of being re-planned on the
                    ' next tick.
                    Dim st = GetState(w.Race, w.BetType)
                    If st Is Nothing Then
                        st = New FetchState()
                        _fetchState((w.Race, w.BetType)) = st
                    End If
                    st.LastAttempt = now
                    ' A type not sold yet, like an empty sold list, only delays the work: the sold
                    ' list is asked again on a later tick, so a type added later is fetched then.
                Else
                    result.Add(w)
                End If
            Next
        End SyncLock
        Return result
    End Function

    ''' <summary>1つの券種のオッズを取り、記録し、発走時刻を補正する。</summary>
    Private Async Function FetchAsync(race As RaceKey, bt As BetType, ct As CancellationToken) As Task
        Dim st As FetchState
        SyncLock _lock
            ' The attempt is stamped before the request. This keeps the next tick from planning
            ' the same page again while this one is still in flight.
            st = GetState(race, bt)
            If st Is Nothing Then
                st = New FetchState()
                _fetchState((race, bt)) = st
            End If
            st.LastAttempt = _clock.Now
        End SyncLock

        Dim res As OddsFetchResult
        Try
            res = Await _source.GetOddsAsync(race, bt, ct).ConfigureAwait(False)
        Catch ex As Exception When IsFetchError(ex)
            ' 1回の失敗でその会場の監視全体を止めないために捕捉する（失敗回数は状態に計上し、
            ' 次の更新をあとへ延ばす）。
            SyncLock _lock
                ' Failures feeds WithBackoff, which delays the next try to at least 15 seconds per
                ' failure, up to 120 seconds.
                st.Failures += 1
            End SyncLock
            Log(MonitorLogLevel.Warning, $"{race.DisplayName} {BetTypeInfo.DisplayName(bt)}オッズ: {ex.Message}")
            ' No event is raised for a failed fetch.
            Return
        End Try

        Dim changed As Boolean, infoChanged As Boolean
        SyncLock _lock
            ' レース情報（発走時刻・馬数・出馬表）を一覧へ反映する。
            infoChanged = ApplyCard(race, res)
            ' Any successful page, whatever its state, clears the failure count and so ends
            ' backoff.
            st.Failures = 0
            If res.State = OddsPageState.Final Then
                ' FinalFetched stops all planning for this pair. GotFinal also stops MergeRace and
                ' ApplyProgress from reopening the race.
                st.FinalFetched = True
                st.GotFinal = True
            ElseIf res.State = OddsPageState.NoData Then
                Dim target As RaceInfo = Nothing
                ' NoData before the deadline leaves the counter unchanged. After the deadline,
                ' three NoData pages in a row mark the pair done without setting GotFinal.
                If _races.TryGetValue(race, target) AndAlso target.Deadline <= _clock.Now Then
                    st.NoDataAfterClose += 1
                    If st.NoDataAfterClose >= MaxNoDataAfterClose Then st.FinalFetched = True
                End If
            Else
                ' A page with data breaks the run, so only NoData pages in a row count.
                st.NoDataAfterClose = 0
            End If
            changed = ApplyOddsState(race, res)
        End SyncLock
        ' Events are raised after the lock is released.
        If changed OrElse infoChanged Then RaiseEvent ScheduleUpdated(Me, EventArgs.Empty)

        Dim snapshotsAdded As New List(Of BetType)()
        For Each s In res.Snapshots
            ' Only snapshots that History.Add accepts are reported as changed.
            If Not History.Add(s) Then Continue For
            snapshotsAdded.Add(s.BetType)
        Next

        ' Raised for every successful fetch, even when ChangedBetTypes is empty.
        RaiseEvent OddsUpdated(Me, New OddsUpdatedEventArgs With {
            .Race = race, .Result = res, .ChangedBetTypes = snapshotsAdded
        })
    End Function

End Class

End Namespace
