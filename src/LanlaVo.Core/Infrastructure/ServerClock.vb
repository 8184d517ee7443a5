' Estimates server time by comparing each response's Date header with the local time the headers
' arrived. It keeps the last 20 samples and uses the offset of the one with the shortest round
' trip. Observe updates the shared offset under a lock, and Now adds that offset plus the UTC+9
' shift to local UTC time.
Namespace Infrastructure
''' <summary>
''' JRA サーバーの HTTP レスポンスヘッダー Date から推定した現在時刻（JST）。
''' 最小 RTT のサンプルのオフセットを採用する。
''' </summary>
Public NotInheritable Class ServerClock
    Implements IClock

    Private Const MaxSamples As Integer = 20
    Private ReadOnly _lock As New Object()
    Private ReadOnly _samples As New Queue(Of (Rtt As TimeSpan, Offset As TimeSpan))()
    Private _offset As TimeSpan = TimeSpan.Zero
    Private _synced As Boolean
    Private Shared ReadOnly Jst As TimeSpan = TimeSpan.FromHours(9)

    Public ReadOnly Property Offset As TimeSpan
        Get
            SyncLock _lock
                Return _offset
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IsSynced As Boolean
        Get
            SyncLock _lock
                Return _synced
            End SyncLock
        End Get
    End Property

    ''' <summary>サーバー推定の現在時刻（Kind=Unspecified JST）</summary>
    Public ReadOnly Property Now As DateTime Implements IClock.Now
        Get
            Return DateTime.SpecifyKind(DateTime.UtcNow + Offset + Jst, DateTimeKind.Unspecified)
        End Get
    End Property

    ''' <summary>レスポンスヘッダーの Date を観測してオフセットを更新する。</summary>
    Public Sub Observe(serverDate As DateTimeOffset?, sentUtc As DateTime, headersReceivedUtc As DateTime)
        If Not serverDate.HasValue Then Return
        Dim rtt As TimeSpan = headersReceivedUtc - sentUtc
        ' Samples with a negative round trip, or one over 30 seconds, are dropped and leave the
        ' offset unchanged.
        If rtt < TimeSpan.Zero OrElse rtt > TimeSpan.FromSeconds(30) Then Return
        Dim est As DateTime = serverDate.Value.UtcDateTime.AddMilliseconds(500)
        ' Example: a header of 12:00:00 UTC with headers received at 12:00:00.2 gives an estimate
        ' of 12:00:00.5, so the offset is +0.3 s.
        Dim offset As TimeSpan = est - headersReceivedUtc

        SyncLock _lock
            _samples.Enqueue((rtt, offset))
            While _samples.Count > MaxSamples
                _samples.Dequeue()
            End While
            ' OrderBy is stable, so when round trips are equal the oldest kept sample wins.
            _offset = _samples.OrderBy(Function(s) s.Rtt).First().Offset
            _synced = True
        End SyncLock
    End Sub
End Class
End Namespace
