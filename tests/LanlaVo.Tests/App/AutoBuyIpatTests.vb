Imports System.Threading
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Voting

''' <summary>
''' Auto-buy with an ON strategy, wired as MainForm wires it (IpatAssistant on the UI thread over an
''' IpatSession and the saved login), against the JRA and IPAT stand-ins.
''' </summary>
<Collection(WinForms.Collection)>
Public Class AutoBuyIpatTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder, named with a fresh GUID, so the strategies,
    ''' credentials and ledger written by one round cannot be seen by another; Dispose removes it.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "lanlavo-autobuy-ipat-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' xUnit builds a new instance for every test, so this runs before each test and before
        ' RunRound's clients make any request.
        TestHosts.EnsureStarted()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything RunRound stored under the folder; the existence
        ' check skips a test that never created it.
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Saves one strategy (rank-1 popularity, 単勝, 100 yen, Buy mode) and a test login, then runs
    ''' one engine tick for one race on an STA thread. It returns the single record and the newest
    ''' ledger entry for that race date. dryRun reaches the service, the assistant and the engine
    ''' through the one PurchaseSettings instance.
    ''' </summary>
    Private Function RunRound(dryRun As Boolean, name As String) As (Record As AutoBuyRecord, Ledger As LedgerEntry)
        Dim s As New PurchaseStrategy With {.Name = name, .AmountYen = 100, .Mode = StrategyMode.Buy}
        s.HorseSets.Add(New StrategyHorseSet With {.Id = "A", .Selector = "popularity", .Ranks = New List(Of Integer) From {1}})
        s.Ticket = New StrategyTicket With {.BetType = "単勝", .Structure = "single", .Columns = New List(Of String) From {"A"}}
        Dim store As New StrategyStore(Path.Combine(_dir, "Strategies"))
        store.Save(s, Date.Now)
        Dim credentials As New IpatCredentialStore(Path.Combine(_dir, "ipat.cred"))
        credentials.Save(New IpatCredentials With {.InetId = "TEST0001", .SubscriberNo = "12345678", .Pin = "1234", .ParsNo = "5678"})

        Dim client As New JraClient(New ServerClock)
        ' Today's first race on sale with five minutes left.
        Dim race = StrategyJobsTests.RaceOnSale(client, 300)
        ' The lambda runs on RunSta's thread, so the result is handed back through this captured
        ' local.
        Dim result As (AutoBuyRecord, LedgerEntry) = Nothing
        WinForms.RunSta(
            Sub()
                ' The assistant runs the purchase on the window's thread, as with the main window.
                Using ui As New Form()
                    ' Reading Handle forces the form's window handle to be created, so work can be
                    ' sent to this thread before the form is ever shown.
                    Dim handle = ui.Handle
                    ' The engine's time is pinned 120 seconds before the race's deadline rather
                    ' than taken from the wall clock.
                    Dim clock As New ManualClock(race.Deadline.AddSeconds(-120))
                    Dim purchaseSettings As New PurchaseSettings With {.DryRun = dryRun}
                    Dim ledger As New PurchaseLedger(Path.Combine(_dir, "Purchase"))
                    Dim purchase As New PurchaseService(purchaseSettings, ledger,
                        New IpatAssistant(ui, New IpatSession(), credentials, purchaseSettings, Function(k, bt, c) Nothing), clock)
                    Dim engine As New AutoBuyEngine(client, purchase, New AutoBuyLog(Path.Combine(_dir, "Purchase")), clock,
                                                    New StrategySettings(), purchaseSettings)
                    ' The tick can need this thread's message loop. Blocking on tick.Result would
                    ' leave that work unprocessed, so PumpUntil keeps pumping until the task
                    ' completes, within a limit of 150 inside RunSta's 180.
                    Dim tick = engine.TickAsync({race}, store.LoadAll(), Nothing, CancellationToken.None)
                    WinForms.PumpUntil(Function() tick.IsCompleted, "the auto-buy round through the IPAT stand-in", 150)
                    ' Single() also asserts that one strategy and one race gave exactly one
                    ' record.
                    Dim rec = tick.Result.Single()
                    result = (rec, ledger.Entries(race.Key.RaceDate).Last())
                End Using
            End Sub, 180)
        client.Dispose()
        Return result
    End Function

    <Fact>
    Public Sub AnOnStrategyBuysThroughTheIpatStandIn()
        Dim before = IpatRun.StubLines("ipat-purchases.jsonl").Count
        Dim round = RunRound(False, "1番人気の単勝（ON）")
        Assert.True(round.Record.Outcome = AutoBuyOutcome.Bought, $"{round.Record.Outcome}: {round.Record.Message} {round.Ledger.Message}")
        Assert.Equal(100, round.Record.TotalYen)
        Assert.Equal(LedgerStatus.Confirmed, round.Ledger.Status)
        ' The Source prefix marks the ledger entry as written by the auto-buy planner.
        Assert.StartsWith(AutoBuyPlanner.SourcePrefix, round.Ledger.Source)
        ' The stand-in sold it: one 単勝 line of 100 yen for that race.
        Dim line = IpatRun.StubLines("ipat-purchases.jsonl").Skip(before).Single()
        Assert.Equal("単勝", line("betType").GetValue(Of String)())
        Assert.Equal(100, line("yen").GetValue(Of Integer)())
    End Sub

    <Fact>
    Public Sub WithTheDryRunSettingItStopsAtTheConfirmation()
        Dim before = IpatRun.StubLines("ipat-purchases.jsonl").Count
        Dim round = RunRound(True, "1番人気の単勝（動作確認）")
        Assert.True(round.Record.Outcome = AutoBuyOutcome.DryRun, $"{round.Record.Outcome}: {round.Record.Message} {round.Ledger.Message}")
        Assert.Equal(LedgerStatus.DryRun, round.Ledger.Status)
        Assert.Equal(before, IpatRun.StubLines("ipat-purchases.jsonl").Count)
    End Sub
End Class
