' Holds the monitor's tunable values: the venue filter, bet types polled in the background,
' polling intervals, request pacing and raw-sample saving. It maps time left before a race's
' deadline to a polling interval.
Imports LanlaVo.Core.Models

Namespace Monitoring

''' <summary>
''' 競馬モニターの設定。対象会場・券種、ポーリング間隔、同時リクエスト、レート制限など。
''' </summary>
Public NotInheritable Class MonitorSettings
    Public Property EnabledVenues As New HashSet(Of Integer)
    ''' <summary>常時ポーリングの券種。既定は単勝+複勝。</summary>
    Public Property BackgroundBetTypes As New List(Of BetType) From {BetType.Win, BetType.Place}
    Public Property WatchWindowMinutes As Integer = 30
    Public Property IntervalFarSeconds As Integer = 120
    Public Property IntervalMidSeconds As Integer = 60
    Public Property IntervalNearSeconds As Integer = 30
    Public Property IntervalLastSeconds As Integer = 15
    Public Property FocusIntervalSeconds As Integer = 15
    Public Property FinalFetchDelaySeconds As Integer = 60
    Public Property ProgressRefreshSeconds As Integer = 60
    Public Property ScheduleRefreshMinutes As Integer = 15
    Public Property MinRequestIntervalMs As Integer = 500
    Public Property MaxConcurrentRequests As Integer = 2
    Public Property SaveRawSamples As Boolean = True

    ''' <summary>その会場が監視対象か。<see cref="EnabledVenues"/> が空なら全会場が対象。</summary>
    Public Function IsVenueEnabled(placeCode As Integer) As Boolean
        ' An empty set acts as "all venues", so adding one code narrows monitoring to that venue
        ' only.
        Return EnabledVenues.Count = 0 OrElse EnabledVenues.Contains(placeCode)
    End Function

    ''' <summary>次のオッズ取得までの間隔。締切まで残り時間に応じて4段階。</summary>
    Public Function IntervalFor(timeToDeadline As TimeSpan) As TimeSpan
        ' The bounds are strict: exactly 15 minutes left gives the mid interval (60 s), 10 minutes
        ' also gives 60 s, and exactly 2 minutes or less, including a passed deadline, gives the
        ' last interval.
        Dim m = timeToDeadline.TotalMinutes
        If m > 15 Then Return TimeSpan.FromSeconds(IntervalFarSeconds)
        If m > 5 Then Return TimeSpan.FromSeconds(IntervalMidSeconds)
        If m > 2 Then Return TimeSpan.FromSeconds(IntervalNearSeconds)
        Return TimeSpan.FromSeconds(IntervalLastSeconds)
    End Function
End Class

End Namespace
