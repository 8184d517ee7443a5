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

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "lanlavo-autobuy-ipat-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        TestHosts.EnsureStarted()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    Private Function RunRound(dryRun As Boolean, name As String) As (Record As AutoBuyRecord, Ledger As LedgerEntry)
        Dim s As New PurchaseStrategy With {.Name = name, .AmountYen = 100, .Mode = StrategyMode.Buy}
        s.HorseSets.Add(New StrategyHorseSet With {.Id = "A", .Selector = "popularity", .Ranks = New List(Of Integer) From {1}})
        s.Ticket = New StrategyTicket With {.BetType = "単勝", .Structure = "single", .Columns = New List(Of String) From {"A"}}
        Dim store As New StrategyStore(Path.Combine(_dir, "Strategies"))
        store.Save(s, Date.Now)
        Dim credentials As New IpatCredentialStore(Path.Combine(_dir, "ipat.cred"))
        credentials.Save(New IpatCredentials With {.InetId = "TEST0001", .SubscriberNo = "12345678", .Pin = "1234", .ParsNo = "5678"})

        Dim client As New JraClient(New ServerClock)
        Dim today = client.Clock.Now.Date
        ' Today's first race on sale with five minutes left (the race list marks only races before sale).
        Dim race = client.GetVenuesAsync(today, CancellationToken.None).GetAwaiter().GetResult().
            SelectMany(Function(v) client.GetVenueRacesAsync(today, v.PlaceCode, CancellationToken.None).GetAwaiter().GetResult()).
            Where(Function(r) r.Status <> RaceSaleStatus.BeforeSale AndAlso r.Status <> RaceSaleStatus.Cancelled AndAlso r.TimeKnown AndAlso
                              (r.Deadline - client.Clock.Now).TotalSeconds >= 300).
            OrderBy(Function(r) r.Deadline).First()
        Dim result As (AutoBuyRecord, LedgerEntry) = Nothing
        WinForms.RunSta(
            Sub()
                ' The assistant runs the purchase on the window's thread, as with the main window.
                Using ui As New Form()
                    Dim handle = ui.Handle
                    Dim clock As New ManualClock(race.Deadline.AddSeconds(-120))
                    Dim purchaseSettings As New PurchaseSettings With {.DryRun = dryRun}
                    Dim ledger As New PurchaseLedger(Path.Combine(_dir, "Purchase"))
                    Dim purchase As New PurchaseService(purchaseSettings, ledger,
                        New IpatAssistant(ui, New IpatSession(), credentials, purchaseSettings, Function(k, bt, c) Nothing), clock)
                    Dim engine As New AutoBuyEngine(client, purchase, New AutoBuyLog(Path.Combine(_dir, "Purchase")), clock,
                                                    New StrategySettings(), purchaseSettings)
                    Dim tick = engine.TickAsync({race}, store.LoadAll(), Nothing, CancellationToken.None)
                    WinForms.PumpUntil(Function() tick.IsCompleted, "the auto-buy round through the IPAT stand-in", 150)
                    Dim rec = tick.Result.Single()
                    result = (rec, ledger.Entries(race.Key.RaceDate).Last())
                End Using
            End Sub, 180)
        client.Dispose()
        Return result
    End Function

    ''' <summary>Lines in the IPAT stand-in's record of what it sold.</summary>
    Private Shared Function Sold() As String()
        Dim file = Path.Combine(TestHosts.StubDataDirectory, "ipat-purchases.jsonl")
        Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), Array.Empty(Of String)())
    End Function

    <Fact>
    Public Sub AnOnStrategyBuysThroughTheIpatStandIn()
        Dim before = Sold().Length
        Dim round = RunRound(False, "1番人気の単勝（ON）")
        Assert.True(round.Record.Outcome = AutoBuyOutcome.Bought, $"{round.Record.Outcome}: {round.Record.Message} {round.Ledger.Message}")
        Assert.Equal(100, round.Record.TotalYen)
        Assert.Equal(LedgerStatus.Confirmed, round.Ledger.Status)
        Assert.StartsWith(AutoBuyPlanner.SourcePrefix, round.Ledger.Source)
        ' The stand-in sold it: one 単勝 line of 100 yen for that race.
        Dim line = Sold().Skip(before).Single()
        Assert.Contains("""betType"":""単勝""", line)
        Assert.Contains("""yen"":100", line)
    End Sub

    <Fact>
    Public Sub WithTheDryRunSettingItStopsAtTheConfirmation()
        Dim before = Sold().Length
        Dim round = RunRound(True, "1番人気の単勝（動作確認）")
        Assert.True(round.Record.Outcome = AutoBuyOutcome.DryRun, $"{round.Record.Outcome}: {round.Record.Message} {round.Ledger.Message}")
        Assert.Equal(LedgerStatus.DryRun, round.Ledger.Status)
        Assert.Equal(before, Sold().Length)
    End Sub
End Class
