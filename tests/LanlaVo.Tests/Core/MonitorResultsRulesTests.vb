Imports System.Collections.Concurrent
Imports System.Threading
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Results
Imports LanlaVo.Stubs

''' <summary>
''' Rules of the odds monitor and the results that need the site's live state: sale status from
''' the race lists, reads on the monitor's schedule, results pending until their payouts are read.
''' The JRA stand-in's own data for the same moment is the expectation.
''' </summary>
Public Class MonitorResultsRulesTests

    Public Sub New()
        TestHosts.EnsureStarted()
    End Sub

    Private Shared Function NewClient() As JraClient
        Return New JraClient(New ServerClock()) With {.MinInterval = TimeSpan.FromMilliseconds(50)}
    End Function

    Private Shared Function KeyOf(r As JraRace) As RaceKey
        Return New RaceKey(r.Day, r.PlaceCode, r.RaceNo)
    End Function

    Private Shared Function StatusOf(st As JraSaleState) As RaceSaleStatus
        Select Case st
            Case JraSaleState.BeforeSale : Return RaceSaleStatus.BeforeSale
            Case JraSaleState.OnSale : Return RaceSaleStatus.OnSale
            Case Else : Return RaceSaleStatus.Closed
        End Select
    End Function

    Private Shared Async Function Until(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 30) As Task
        Dim limit = DateTime.UtcNow.AddSeconds(seconds)
        While Not condition()
            If DateTime.UtcNow > limit Then Throw New TimeoutException($"waited {seconds} s for: {what}")
            Await Task.Delay(100)
        End While
    End Function

    <Fact>
    Public Async Function EachRaceHasTheSaleStatusItsListShowsAndAPastDayIsClosed() As Task
        Using client = NewClient()
            Dim monitor As New OddsMonitor(client, client.Clock, New MonitorSettings())
            Dim t0 = JraSite.JstNow()
            Await monitor.LoadScheduleAsync(t0.Date, CancellationToken.None)
            Dim t1 = JraSite.JstNow()
            Dim site = JraSite.RacesOf(t0.Date)
            Assert.Equal(site.Count, monitor.GetRaces().Count)
            For Each r In monitor.GetRaces()
                Dim s = JraSite.FindRace(r.Key.RaceDate, r.Key.PlaceCode, r.Key.RaceNo)
                Assert.Contains(r.Status, {StatusOf(s.State(t0)), StatusOf(s.State(t1))})
            Next
            ' Each state the day has now is seen (before sale: no odds link; on sale; over).
            For Each st In site.Select(Function(s) StatusOf(s.State(t1))).Distinct()
                Assert.Contains(monitor.GetRaces(), Function(r) r.Status = st)
            Next

            Dim past = t0.Date.AddDays(-9)
            Await monitor.LoadScheduleAsync(past, CancellationToken.None)
            Assert.Equal(12 * JraSite.VenuesOf(past).Count, monitor.GetRaces().Count)
            Assert.All(monitor.GetRaces(), Sub(r) Assert.Equal(RaceSaleStatus.Closed, r.Status))
        End Using
    End Function

    <Fact>
    Public Async Function MonitorReadsOnItsScheduleFinalOddsOnceNothingBeforeSaleAndReloadsOnRequest() As Task
        Dim now = JraSite.JstNow()
        Dim site = JraSite.RacesOf(now.Date)
        Dim live = site.Where(Function(r) r.State(now) = JraSaleState.OnSale AndAlso r.Deadline > now.AddMinutes(2)).OrderBy(Function(r) r.Deadline).FirstOrDefault()
        Dim over = site.FirstOrDefault(Function(r) r.State(now) = JraSaleState.Finished)
        Dim early = site.FirstOrDefault(Function(r) r.State(now.AddMinutes(2)) = JraSaleState.BeforeSale AndAlso r.Deadline < now.AddMinutes(175))
        If live Is Nothing OrElse over Is Nothing Then Return ' the stand-in's day has not both now

        Using client = NewClient()
            ' The focus race every 2 s, the others on the usual intervals, all within three
            ' hours of their deadline (races before sale among them).
            Dim settings As New MonitorSettings With {.FocusIntervalSeconds = 2, .WatchWindowMinutes = 180}
            Dim monitor As New OddsMonitor(client, client.Clock, settings) With {.FocusRace = KeyOf(live)}
            Dim reads As New ConcurrentQueue(Of (Race As RaceKey, Type As BetType, State As OddsPageState, At As DateTime))
            AddHandler monitor.OddsUpdated, Sub(s, e) reads.Enqueue((e.Race, e.Result.BetType, e.Result.State, DateTime.UtcNow))
            Dim scheduleEvents = 0
            AddHandler monitor.ScheduleUpdated, Sub(s, e) Interlocked.Increment(scheduleEvents)
            monitor.Start(now.Date)
            Try
                Dim winReads = Function(k As RaceKey) reads.Where(Function(x) x.Race = k AndAlso x.Type = BetType.Win).ToList()
                Await Until(Function() winReads(KeyOf(live)).Count >= 4, "four reads of the focus race")
                Dim times = winReads(KeyOf(live)).Select(Function(x) x.At).ToList()
                ' Reads start 2 s apart; one may take a moment longer than the next.
                For i = 1 To times.Count - 1
                    Assert.True(times(i) - times(i - 1) >= TimeSpan.FromSeconds(1.5), $"read {i} came {(times(i) - times(i - 1)).TotalSeconds:0.0} s after the one before")
                Next
                Assert.All(winReads(KeyOf(live)), Sub(x) Assert.Equal(OddsPageState.Live, x.State))

                ' A finished race is read once, final, and then left alone.
                monitor.FocusRace = KeyOf(over)
                Await Until(Function() winReads(KeyOf(over)).Count = 1, "the final read")
                Assert.Equal(OddsPageState.Final, winReads(KeyOf(over)).Single().State)
                Await Task.Delay(5000)
                Assert.Single(winReads(KeyOf(over)))
                ' A race not on sale yet has no odds to read, even inside the watch window.
                If early IsNot Nothing Then Assert.Empty(monitor.History.Series(KeyOf(early), BetType.Win))

                ' A requested reload reads the venues again before its time is due.
                Dim venues = monitor.GetVenues()
                Dim before = Volatile.Read(scheduleEvents)
                monitor.RequestScheduleRefresh()
                Await Until(Function() monitor.GetVenues() IsNot venues AndAlso Volatile.Read(scheduleEvents) > before, "the reload", 10)
                Assert.Equal(JraSite.VenuesOf(now.Date), monitor.GetVenues().Select(Function(v) v.PlaceCode))
            Finally
                monitor.StopAsync().GetAwaiter().GetResult()
            End Try
        End Using
    End Function

    <Fact>
    Public Async Function ResultsStayPendingUntilTheirPayoutsAreReadAndTheCollectorFillsAPastDay() As Task
        Dim dir = Path.Combine(Path.GetTempPath(), "lanlavo-results-" & Guid.NewGuid().ToString("N"))
        Dim now = JraSite.JstNow()
        Dim finished = JraSite.RacesOf(now.Date).Where(Function(r) r.State(now) = JraSaleState.Finished).Select(Function(r) KeyOf(r)).ToList()
        Using client = NewClient()
            Dim service As New ResultsService(client, dir)
            If finished.Count > 0 Then
                ' Stopped right after the list: every finished race is there, none decided.
                Dim cts As New CancellationTokenSource()
                Dim onList As EventHandler = Sub(s, e) cts.Cancel()
                AddHandler service.Updated, onList
                Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() service.RefreshAsync(now.Date, cts.Token))
                RemoveHandler service.Updated, onList
                Dim listed = service.GetResults(now.Date)
                Dim later = JraSite.JstNow()
                Assert.All(finished, Sub(k) Assert.Contains(k, listed.Select(Function(r) r.Race)))
                Assert.All(listed, Sub(r) Assert.Equal(JraSaleState.Finished, JraSite.SaleStateOf(r.RaceDate, r.PlaceCode, r.RaceNo, later)))
                Assert.All(listed, Sub(r) Assert.False(r.IsDetailed OrElse r.Payouts.Count > 0))
                Assert.Equal(listed.Count, service.PendingDetails(now.Date))

                ' The next refresh reads every result page: decided, with the site's payouts.
                Await service.RefreshAsync(now.Date, CancellationToken.None)
                Assert.Equal(0, service.PendingDetails(now.Date))
                For Each r In service.GetResults(now.Date)
                    Dim s = JraSite.FindRace(r.RaceDate, r.PlaceCode, r.RaceNo)
                    Dim winner = s.FinishOrder()(0)
                    Assert.Equal(winner, r.Winner.Number)
                    Assert.Equal(CInt(Math.Round(JraSite.WinOdds(s, s.Deadline)(winner) * 10)) * 10, r.PayoutOf(BetType.Win).PayoutYen)
                    Assert.NotNull(r.PayoutOf(BetType.Trifecta))
                Next
                ' Decided results are kept: a new service over the same folder has them.
                Assert.Equal(service.GetResults(now.Date).Count, New ResultsService(client, dir).GetResults(now.Date).Where(Function(r) r.IsDetailed).Count())
            End If

            ' The collector fills a past day on its own and then goes quiet.
            Dim past = now.Date.AddDays(-5)
            Dim collector As New ResultsCollector(service, client.Clock) With {.DetailPacing = TimeSpan.Zero}
            collector.Start(past)
            Try
                Await Until(Function() service.GetResults(past).Where(Function(r) r.IsDetailed).Count() = 12 * JraSite.VenuesOf(past).Count, "the past day's results", 90)
                Assert.False(collector.IsDue(client.Clock.Now.AddMinutes(5)))
            Finally
                collector.StopAsync().GetAwaiter().GetResult()
            End Try
        End Using
        Directory.Delete(dir, True)
    End Function
End Class
