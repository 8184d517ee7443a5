' Runs a background polling loop for one race date, waking each second and asking IsDue whether a
' pass is worth doing, then handing the fetch to ResultsService.RefreshAsync. Start,
' RequestRefresh and the loop share _lastRun and _requested under _lock. The first check after
' Start or a manual request runs a pass at once; otherwise passes are spaced by Interval.
' StopAsync cancels and awaits the loop, then clears it so Start can take another date.
Imports LanlaVo.Core.Infrastructure

Namespace Results

    ''' <summary>
    ''' 起動中だけ動く結果収集ループ。1 秒ごとの気配だけ持ち、あとは
    ''' <see cref="IsDue"/> が「今 1 回走らせる価値があるか」を決める:
    ''' 2 分ごとに監視し、過去日で未取得が無くなったら静止。
    ''' 実際の取得は <see cref="ResultsService.RefreshAsync"/>。
    ''' </summary>
    Public NotInheritable Class ResultsCollector
        Implements IDisposable

        Private ReadOnly _service As ResultsService
        Private ReadOnly _clock As IClock
        Private ReadOnly _lock As New Object()
        Private _cts As System.Threading.CancellationTokenSource
        Private _loop As System.Threading.Tasks.Task
        ''' <summary>
        ''' MinValue means no pass has run yet for this date, which IsDue treats as due at once.
        ''' </summary>
        Private _lastRun As Date = Date.MinValue
        Private _requested As Boolean

        Public Sub New(service As ResultsService, clock As IClock)
            _service = service
            _clock = clock
        End Sub

        ''' <summary>監視間隔。既定 2 分。</summary>
        Public Property Interval As TimeSpan = TimeSpan.FromMinutes(2)
        ''' <summary>1 レース詳細を取りに行く間隔（相手先との礼儀）。既定 1 秒。</summary>
        Public Property DetailPacing As TimeSpan = TimeSpan.FromSeconds(1)
        ''' <summary>今見ている開催日。</summary>
        Public ReadOnly Property RaceDate As Date

        Public ReadOnly Property IsRunning As Boolean
            Get
                ' A loop that ended through cancellation counts as not running, so Start is
                ' allowed again.
                Return _loop IsNot Nothing AndAlso Not _loop.IsCompleted
            End Get
        End Property

        ''' <summary>選択した日で結果の取得を始める。</summary>
        Public Sub Start(day As Date)
            If IsRunning Then Throw New InvalidOperationException("結果の取得はすでに動いています。")
            ' The time part is dropped so the comparisons with now.Date in IsDue are whole-day
            ' comparisons.
            _RaceDate = day.Date
            SyncLock _lock
                _lastRun = Date.MinValue
                _requested = False
            End SyncLock
            _cts = New System.Threading.CancellationTokenSource()
            Dim ct = _cts.Token
            _loop = System.Threading.Tasks.Task.Run(Function() RunAsync(ct))
        End Sub

        ''' <summary>次の 1 秒の気配で走らせる（クリックした 1 レースや再更新ボタン用）。</summary>
        Public Sub RequestRefresh()
            SyncLock _lock : _requested = True : End SyncLock
        End Sub

        ''' <summary>今 1 回動く価値があるか。</summary>
        Public Function IsDue(now As Date) As Boolean
            SyncLock _lock
                If RaceDate > now.Date Then Return False  ' 未来: 開催前は手を出さない（手動クリックも対象外）
                If _requested Then Return True
                If _lastRun = Date.MinValue Then Return True  ' 初回
                ' ここからは同じ日の周期。Interval 未満なら待つ。
                If now - _lastRun < Interval Then Return False
                ' 過去日の安定状態: 未取得が無ければ静止（残っていれば継続）
                If RaceDate < now.Date AndAlso _service.PendingDetails(RaceDate) = 0 Then Return False
                Return True
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only signals cancellation; waiting for the loop to end is left to StopAsync.
            _cts?.Cancel()
        End Sub

        Public Async Function StopAsync() As Task
            If _cts Is Nothing Then Return
            _cts.Cancel()
            If _loop IsNot Nothing Then
                Try
                    Await _loop.ConfigureAwait(False)
                Catch ex As OperationCanceledException
                End Try
            End If
            ' Cleared only after the loop has finished, so a later Start builds fresh state.
            _cts.Dispose()
            _cts = Nothing
            _loop = Nothing
        End Function

        Private Async Function RunAsync(ct As System.Threading.CancellationToken) As Task
            ' The first check comes before any wait, so a fresh Start runs a pass right away.
            Using timer As New System.Threading.PeriodicTimer(TimeSpan.FromSeconds(1))
                Do
                    Dim now = _clock.Now
                    If IsDue(now) Then
                        SyncLock _lock
                            ' Clearing the flag and stamping the time before the fetch keeps a
                            ' RequestRefresh made during a long fetch for the next tick, and
                            ' measures Interval from the start of a pass.
                            _requested = False
                            _lastRun = now
                        End SyncLock
                        Try
                            Await _service.RefreshAsync(RaceDate, ct, DetailPacing).ConfigureAwait(False)
                        Catch ex As OperationCanceledException When ct.IsCancellationRequested
                            Exit Do
                        Catch
                            ' 1 回の失敗でポーリングは止めない
                        End Try
                    End If
                    Try
                        ' WaitForNextTickAsync returns False once the timer is disposed and throws
                        ' when ct is cancelled; either ends the loop.
                        If Not Await timer.WaitForNextTickAsync(ct).ConfigureAwait(False) Then Exit Do
                    Catch ex As OperationCanceledException
                        Exit Do
                    End Try
                Loop
            End Using
        End Function

    End Class

End Namespace
