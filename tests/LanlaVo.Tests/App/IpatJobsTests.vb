Imports System.Reflection
Imports System.Text.Json.Nodes
Imports System.Threading
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Results
Imports LanlaVo.Core.Voting

''' <summary>
''' What MainForm holds while it buys on 即PAT, wired as MainForm wires it: one IpatSession (its
''' browser is Debian's chromium through LANLAVO_BROWSER), the IpatAssistant over it, the
''' PurchaseService over that, with a ledger and an audit log in a folder of this run. The session
''' and its browser are shared by the tests, as the program shares them between purchases.
''' </summary>
Public NotInheritable Class IpatRun
    Implements IDisposable

    ''' <summary>
    ''' Each run gets its own folder under the stub data directory, named from the first 8 hex
    ''' digits of a new GUID. Its ledger, audit log, credentials and debug files cannot mix with
    ''' another run's.
    ''' </summary>
    Friend ReadOnly Folder As String = Path.Combine(TestHosts.StubDataDirectory, "run-" & Guid.NewGuid().ToString("N").Substring(0, 8))
    ''' <summary>
    ''' Settings is the one object the service reads. The dry-run test sets DryRun on it and
    ''' restores it in a Finally, so later tests buy for real.
    ''' </summary>
    Friend ReadOnly Settings As New PurchaseSettings With {.MaxPerRaceYen = 100000}
    ''' <summary>
    ''' This single clock drives the JRA client, the audit log, the purchase service and the race
    ''' search. Deadlines and audit times therefore agree.
    ''' </summary>
    Friend ReadOnly Clock As New ServerClock()
    Friend ReadOnly Client As JraClient
    Friend ReadOnly Store As IpatCredentialStore
    Friend ReadOnly Ledger As PurchaseLedger
    Friend ReadOnly Audit As PurchaseAuditLog
    ''' <summary>
    ''' Session, Host and Purchase are assigned inside RunSta, so they are created on that thread.
    ''' Every later use also goes through RunSta.
    ''' </summary>
    Friend Session As IpatSession
    Friend Host As Form
    Friend Purchase As PurchaseService
    ''' <summary>
    ''' Bought only ever turns True. The audit test reads it to decide whether it must make a
    ''' purchase of its own first.
    ''' </summary>
    Friend Bought As Boolean
    Private _race As RaceInfo

    Public Sub New()
        ' The stub hosts must be running before the client is built, because the constructor goes
        ' on to read nothing but stub pages through it.
        TestHosts.EnsureStarted()
        Client = New JraClient(Clock) With {.MinInterval = TimeSpan.Zero}
        Store = New IpatCredentialStore(Path.Combine(Folder, "ipat.cred"))
        ' These credentials are what EnsureOpen loads through Store.TryLoad when it opens the
        ' browser.
        Store.Save(New IpatCredentials With {.InetId = "RUN01", .SubscriberNo = "12345678", .Pin = "1234", .ParsNo = "5678"})
        Ledger = New PurchaseLedger(Path.Combine(Folder, "Purchase"))
        Audit = New PurchaseAuditLog(Path.Combine(Folder, "Purchase", "Audit"), Clock)
        ' The host form is shown before the session is made. It is the window handed to
        ' IpatAssistant.
        RunSta(Sub()
                   Host = New Form With {.Text = "host", .ShowInTaskbar = False}
                   Host.Show()
                   Session = New IpatSession() With {.DebugDirectory = Folder, .Audit = Audit,
                                                     .LogSink = Sub(m) File.AppendAllText(Path.Combine(Folder, "ipat.log"), m & vbLf)}
                   ' The last argument to IpatAssistant is a function that returns Nothing for
                   ' every race, bet type and third value it is given.
                   Purchase = New PurchaseService(Settings, Ledger, New IpatAssistant(Host, Session, Store, Settings, Function(r, bt, c) Nothing), Clock) With {.Audit = Audit}
               End Sub)
    End Sub

    ''' <summary>A race on sale for 20 minutes yet with at least 12 runners, read from the JRA stand-in as the monitor reads it (race list, then its win odds page).</summary>
    Friend Function Race() As RaceInfo
        ' The search runs on the first call only. Every later test reuses the same race, and so
        ' the same runners.
        If _race Is Nothing Then
            ' Task.Run moves the async search to the thread pool. Blocking on Result then does not
            ' wait on a synchronization context of the calling thread.
            _race = Task.Run(Async Function()
                                 Dim day = Clock.Now.Date
                                 For Each v In Await Client.GetVenuesAsync(day, CancellationToken.None)
                                     For Each r In Await Client.GetVenueRacesAsync(day, v.PlaceCode, CancellationToken.None)
                                         ' A race is skipped if it is not yet on sale, or if its
                                         ' deadline falls within 20 minutes of now. For example,
                                         ' with the clock at 10:00 a deadline of 10:15 is before
                                         ' 10:20, so that race is passed over.
                                         If r.Status = RaceSaleStatus.BeforeSale OrElse r.Deadline < Clock.Now.AddMinutes(20) Then Continue For
                                         Dim odds = Await Client.GetOddsAsync(r.Key, BetType.Win, CancellationToken.None)
                                         ' The win-odds page must be live and show at least 12
                                         ' runners who are not scratched. The tests index runners
                                         ' up to n(7) and box all of them in the ticket window.
                                         If odds.State <> OddsPageState.Live OrElse odds.Horses.Where(Function(h) Not h.Scratched).Count() < 12 Then Continue For
                                         ' The race list carries no horses, so the runners come
                                         ' from the odds page. Status is set to OnSale because the
                                         ' race passed the sale filter above.
                                         r.Horses = odds.Horses
                                         r.Status = RaceSaleStatus.OnSale
                                         Return r
                                     Next
                                 Next
                                 Return Nothing
                             End Function).Result
        End If
        ' No race met the conditions, so the test fails here rather than with a null reference
        ' later.
        Assert.NotNull(_race)
        Return _race
    End Function

    ''' <summary>Numbers of runners that run, lowest first.</summary>
    Friend Function Runners() As List(Of Integer)
        ' Sorted so that n(0) is always the lowest runner number. The tests pick horses by these
        ' positions.
        Return Race().Horses.Where(Function(h) Not h.Scratched).Select(Function(h) h.Number).OrderBy(Function(n) n).ToList()
    End Function

    ''' <summary>The stand-in's accepted purchases and logins, and its limit.</summary>
    Friend Shared Function StubLines(name As String) As List(Of JsonNode)
        Dim f = Path.Combine(TestHosts.StubDataDirectory, name)
        ' A missing file gives an empty list, so a count taken before the first purchase is 0.
        ' Blank lines are skipped before each line is parsed as JSON.
        Return If(File.Exists(f), File.ReadAllLines(f).Where(Function(l) l.Trim() <> "").Select(Function(l) JsonNode.Parse(l)).ToList(), New List(Of JsonNode))
    End Function

    ''' <summary>
    ''' The purchase limit lives in a file shared with the IPAT stub. The setter writes it, and the
    ''' getter reads back whatever the stub has left after deducting purchases.
    ''' </summary>
    Friend Shared Property Limit As Integer
        Get
            Return CInt(File.ReadAllText(Path.Combine(TestHosts.StubDataDirectory, "ipat-limit.txt")).Trim())
        End Get
        Set(value As Integer)
            ' The directory is created first, so the limit can be set before the stub has written
            ' anything there.
            Directory.CreateDirectory(TestHosts.StubDataDirectory)
            File.WriteAllText(Path.Combine(TestHosts.StubDataDirectory, "ipat-limit.txt"), value.ToString())
        End Set
    End Property

    ''' <summary>Every audit record of the run, in order.</summary>
    Friend Function AuditRecords() As List(Of JsonNode)
        ' Files are read in file-name order, each file's lines in turn, so records keep their
        ' written order within and across files.
        Return Directory.GetFiles(Audit.Directory, "Audit_*.jsonl").OrderBy(Function(f) f).SelectMany(Function(f) File.ReadAllLines(f)).Select(Function(l) JsonNode.Parse(l)).ToList()
    End Function

    ''' <summary>Opens 即PAT in a browser that stays open, as 即PAT ▾ → 即PAT を開く does (once per run).</summary>
    Friend Sub EnsureOpen()
        RunSta(Sub()
                   ' Once the browser is open this returns at once. The tests that count logins
                   ' rely on only the first call opening it.
                   If Session.IsBrowserOpen Then Return
                   Assert.True(Pumped(Session.OpenVisibleAsync(Store.TryLoad()), "即PAT を開く", 60))
               End Sub)
    End Sub

    ''' <summary>Runs PurchaseService.PrepareBatchAsync on the UI thread, as the ticket window does, and waits for its entries.</summary>
    Friend Function Buy(orders As IReadOnlyList(Of BetOrder), Optional race As RaceInfo = Nothing) As IReadOnlyList(Of LedgerEntry)
        Dim entries As IReadOnlyList(Of LedgerEntry) = Nothing
        ' The outer 300 seconds is longer than Pumped's 240, so a slow purchase fails with
        ' Pumped's message first.
        RunSta(Sub() entries = Pumped(Purchase.PrepareBatchAsync(orders, If(race, Me.Race()), CancellationToken.None), "the purchase", 240), 300)
        ' OrElse keeps an earlier confirmed purchase counted even when this batch confirms
        ' nothing.
        Bought = Bought OrElse entries.Any(Function(e) e.Status = LedgerStatus.Confirmed)
        Return entries
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RunSta(Sub()
                   ' ContinueWith turns the close into a Task(Of Boolean) for Pumped. It completes
                   ' even if CloseAsync faults, so disposal goes on to close the forms.
                   Pumped(Session.CloseAsync().ContinueWith(Function(t) True), "the browser to close", 30)
                   ' The progress windows are copied to a list first, because closing a form
                   ' changes Application.OpenForms while it is being walked.
                   For Each f In Application.OpenForms.OfType(Of FormPurchaseProgress)().ToList()
                       f.Close()
                   Next
                   Host.Close()
               End Sub)
    End Sub
End Class

''' <summary>
''' The ticket purchase jobs behind the licence dialog, against the JRA and IPAT stand-ins: login
''' details, the purchase limit, 即PAT を開く, the ticket window, buying, 動作確認モード, 購入記録 and
''' 証跡を確かめる, each through the program's own classes.
''' </summary>
<Collection(WinForms.Collection)>
Public Class IpatJobsTests
    Implements IClassFixture(Of IpatRun)

    ''' <summary>
    ''' xUnit builds one IpatRun for the whole class. Every test shares its session, ledger, audit
    ''' log and cached race.
    ''' </summary>
    Private ReadOnly _run As IpatRun

    Public Sub New(run As IpatRun)
        _run = run
    End Sub

    ' ────────── helpers ──────────

    Private Shared Function Sel(bt As BetType, method As BetMethod) As BetSelection
        Return New BetSelection With {.BetType = bt, .Method = method}
    End Function

    Private Function Orders(ParamArray selections As BetSelection()) As List(Of BetOrder)
        ' Each selection is expanded into its orders for the shared race at 100 yen a point,
        ' tagged 手動.
        Return selections.SelectMany(Function(s) s.ToOrders(_run.Race().Key, 100, "手動")).ToList()
    End Function

    ''' <summary>Sets the text box that follows a label in a dialog's table (the login details form).</summary>
    Private Shared Sub Field(dialog As Form, caption As String, value As String)
        ' The label is found by its caption. Its text box is in the next column of the same table
        ' row.
        Dim label = ControlWithText(Of Label)(dialog, caption)
        Dim table = DirectCast(label.Parent, TableLayoutPanel)
        Dim pos = table.GetPositionFromControl(label)
        table.GetControlFromPosition(pos.Column + 1, pos.Row).Text = value
    End Sub

    ''' <summary>
    ''' Runs work while a timer answers each message box the program shows with the first button of
    ''' the given texts; returns the boxes' texts in order.
    ''' </summary>
    Private Shared Function Answering(answers As String(), work As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using timer As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' The message box is found by its form type name among the visible open forms.
                    ' Each tick answers at most one box.
                    Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm")
                    If box Is Nothing Then Return
                    Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
                    ' The text and buttons are private fields of the message box form, read by
                    ' reflection.
                    texts.Add(CStr(box.GetType().GetField("msgbox_text", flags).GetValue(box)))
                    Dim buttons = DirectCast(box.GetType().GetField("buttons", flags).GetValue(box), Button())
                    ' This clicks the first button whose text is in answers. First throws if none
                    ' matches, and the tick fails.
                    buttons.First(Function(b) b IsNot Nothing AndAlso answers.Contains(b.Text)).PerformClick()
                End Sub
            ' A Windows Forms timer ticks through the message loop. Boxes are answered only while
            ' work pumps messages, as a modal dialog or PumpUntil does.
            timer.Start()
            work()
        End Using
        Return texts
    End Function

    ' ────────── 1. ログイン情報 ──────────

    <Fact>
    Public Sub LoginDetailsAreSavedReplacedAndDeletedAndABadFieldIsRefused()
        ' A separate credential file, so the fixture's saved login details stay as they were.
        Dim store As New IpatCredentialStore(Path.Combine(_run.Folder, "dialog.cred"))
        RunSta(Sub()
                   DriveDialog(Of IpatCredentialForm)(
                       Sub() Call New IpatCredentialForm(store).ShowDialog(),
                       Function(d)
                           ' "12a4" is not all digits, so the first save must be refused.
                           Field(d, "INET-ID", "ABC12") : Field(d, "加入者番号", "12a4") : Field(d, "暗証番号", "1234") : Field(d, "P-ARS番号", "5678")
                           ControlWithText(Of Button)(d, "保存").PerformClick()
                           ' The refusal shows an error label and writes no file.
                           Assert.Contains(Controls(Of Label)(d), Function(l) l.Text = "加入者番号は半角数字で入れてください。")
                           Assert.False(store.Exists())
                           Field(d, "加入者番号", "1234")
                           ControlWithText(Of Button)(d, "保存").PerformClick()
                           Return d.DialogResult = DialogResult.OK
                       End Function)
                   ' Mono's ProtectedData reads back what it wrote.
                   Dim saved = store.Load()
                   Assert.Equal({"ABC12", "1234", "1234", "5678"}, {saved.InetId, saved.SubscriberNo, saved.Pin, saved.ParsNo})

                   ' Opened again: the numbers are shown, the secrets are not; left empty they are kept.
                   DriveDialog(Of IpatCredentialForm)(
                       Sub() Call New IpatCredentialForm(store).ShowDialog(),
                       Function(d)
                           Dim boxes = Controls(Of TextBox)(d).ToList()
                           ' On reopening, INET-ID and subscriber number are filled in, but the
                           ' PIN and P-ARS boxes are empty.
                           Assert.Equal({"ABC12", "1234", "", ""}, boxes.Select(Function(b) b.Text))
                           Field(d, "INET-ID", "XYZ98")
                           ControlWithText(Of Button)(d, "保存").PerformClick()
                           Return d.DialogResult = DialogResult.OK
                       End Function)
                   saved = store.Load()
                   ' Only INET-ID changed. The PIN and P-ARS number left empty keep their saved
                   ' values, 1234 and 5678.
                   Assert.Equal({"XYZ98", "1234", "1234", "5678"}, {saved.InetId, saved.SubscriberNo, saved.Pin, saved.ParsNo})

                   Dim pressed = False
                   Dim asked = Answering({"Yes"},
                       Sub() DriveDialog(Of IpatCredentialForm)(
                           Sub() Call New IpatCredentialForm(store).ShowDialog(),
                           Function(d)
                               ' The click is posted with BeginInvoke, so its confirmation box
                               ' opens from the dialog's own message loop, where Answering's timer
                               ' can answer Yes. The pressed flag posts it once even if this
                               ' callback runs again.
                               If Not pressed Then d.BeginInvoke(New Action(AddressOf ControlWithText(Of Button)(d, "保存した情報を消す").PerformClick))
                               pressed = True
                               Return d.DialogResult = DialogResult.OK
                           End Function))
                   ' Exactly one message box appeared: the delete confirmation.
                   Assert.Contains("ログイン情報を消しますか", Assert.Single(asked))
               End Sub)
        ' Answering Yes removed the credential file.
        Assert.False(store.Exists())
    End Sub

    ' ────────── 2. 購入限度額（起動時・メニュー）と今日の買い目 ──────────

    <Fact>
    Public Sub MainWindowReadsTheLimitAtStartAndAgainFromTheMenu()
        ' This store has no path argument, unlike the others. It is deleted in the Finally below.
        Dim store As New IpatCredentialStore()
        store.Save(New IpatCredentials With {.InetId = "MAIN01", .SubscriberNo = "1111", .Pin = "2222", .ParsNo = "3333"})
        Dim settings = SettingsStore.Load()
        ' The vote site is set to open at start, which this test expects to trigger the first
        ' limit read.
        settings.Ui.AutoOpenVoteSite = True
        SettingsStore.Save(settings)
        ' The stub reports 23400, which the status pill must show as "23,400円".
        IpatRun.Limit = 23400
        ' The shown limit is read from the StatusPill's private _balance field by reflection.
        Dim balance = Function(f As MainForm) CStr(GetType(StatusPill).GetField("_balance", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Controls(Of StatusPill)(f).Single()))
        Try
            RunSta(Sub()
                       Dim form = ShowMainForm()
                       Try
                           PumpUntil(Function() balance(form) = "23,400円", "the limit read at start", 90)
                           ' The limit is changed before the menu read, so "12,300円" can only come
                           ' from the second read.
                           IpatRun.Limit = 12300
                           ' The menu offers the read again once the first login has ended.
                           Dim menu = DirectCast(GetType(MainForm).GetField("_ipatMenu", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form), ContextMenuStrip)
                           Dim item As ToolStripMenuItem = Nothing
                           ' The menu is reopened each round until the reread item is enabled. The
                           ' item stays disabled until the first login ends.
                           PumpUntil(Function()
                                         ControlWithText(Of ToolButton)(form, "即PAT ▾").PerformClick()
                                         item = menu.Items.OfType(Of ToolStripMenuItem)().Single(Function(i) i.Text = "購入限度額を読み直す")
                                         Return item.Enabled
                                     End Function, "the menu item", 30)
                           item.PerformClick()
                           PumpUntil(Function() balance(form) = "12,300円", "the limit read again", 60)
                       Finally
                           CloseMainForm(form)
                       End Try
                   End Sub, 200)
        Finally
            store.Delete()
        End Try
        ' The stub must have logged a login with the INET-ID saved here.
        Assert.Contains(IpatRun.StubLines("ipat-logins.jsonl"), Function(l) CStr(l("inetId")) = "MAIN01")
    End Sub

    <Fact>
    Public Sub TodaysBetsPanelListsBoughtBetsButNotDryRunsOrFailures()
        ' This ledger is in the data directory the main window uses, not in the run folder.
        Dim ledger As New PurchaseLedger(Path.Combine(SettingsStore.Load().EffectiveDataDirectory, "Purchase"))
        Dim key = _run.Race().Key
        Dim make = Function(status As LedgerStatus, combo As String)
                       Dim o As New BetOrder With {.Race = key, .BetType = BetType.Win, .UnitYen = 100, .Source = "手動"}
                       o.Combinations.Add(combo)
                       ' The dry-run flag is set only for DryRun status. Confirmed and Failed
                       ' entries are real attempts.
                       Return PurchaseLedger.FromOrder(o, status = LedgerStatus.DryRun, status, Date.Now)
                   End Function
        ledger.Append(make(LedgerStatus.Confirmed, "1"))
        ledger.Append(make(LedgerStatus.DryRun, "2"))
        ledger.Append(make(LedgerStatus.Failed, "3"))
        Try
            RunSta(Sub()
                       Dim form = ShowMainForm()
                       Try
                           Dim grid = Controls(Of DataGridView)(form).Single(Function(g) g.Columns.Contains("combos"))
                           PumpUntil(Function() grid.Visible AndAlso grid.Rows.Count > 0, "today's bets")
                           ' Of combinations 1, 2 and 3, only the confirmed "1" may be listed.
                           Assert.Equal({"1"}, grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("combos").Value)))
                       Finally
                           CloseMainForm(form)
                       End Try
                   End Sub)
        Finally
            ' The day's ledger file is removed so other runs of the main window start empty.
            File.Delete(ledger.FilePath(key.RaceDate))
        End Try
    End Sub

    ' ────────── 3 & 5. 即PAT を開く, then 即PATで購入する on that browser ──────────

    <Fact>
    Public Sub OpenedBrowserStaysAndABatchOfEveryShapeIsBoughtOnIt()
        ' 50,000 yen is enough for the whole batch below.
        IpatRun.Limit = 50000
        _run.EnsureOpen()
        ' Logins and purchases are counted first. The checks afterwards compare only what this
        ' test adds.
        Dim logins = IpatRun.StubLines("ipat-logins.jsonl").Count
        Dim before = IpatRun.StubLines("ipat-purchases.jsonl").Count
        Dim n = _run.Runners()
        ' The first bracket with at least two running horses makes bracket=bracket a valid 枠連
        ' combination.
        Dim bracket = _run.Race().Horses.Where(Function(h) Not h.Scratched).GroupBy(Function(h) h.Bracket).First(Function(g) g.Count() >= 2).Key
        Dim win = Sel(BetType.Win, BetMethod.Box) : win.BoxNumbers.AddRange({n(0), n(1)})
        Dim zoro = Sel(BetType.BracketQuinella, BetMethod.Text) : zoro.Combinations.Add($"{bracket}={bracket}")
        ' One axis horse with three opponents makes 3 quinella points.
        Dim wheel = Sel(BetType.Quinella, BetMethod.Wheel) : wheel.AxisNumbers.Add(n(2)) : wheel.Opponents.AddRange({n(0), n(1), n(3)})
        Dim trifecta = Sel(BetType.Trifecta, BetMethod.Formation)
        ' Repeats are dropped, so the first horse n(0) gives n(0)-n(1)-n(2), n(0)-n(1)-n(3) and
        ' n(0)-n(2)-n(3). n(1) gives three more, for 6 points.
        trifecta.First.AddRange({n(0), n(1)}) : trifecta.Second.AddRange({n(0), n(1), n(2)}) : trifecta.Third.AddRange({n(2), n(3)})
        Dim trio = Sel(BetType.Trio, BetMethod.Text) : trio.Combinations.AddRange({$"{n(0)}={n(4)}={n(5)}", $"{n(1)}={n(6)}={n(7)}"})
        ' At 100 yen a point the batch is 2 + 1 + 3 + 6 + 2 = 14 points, 1,400 yen.
        Dim batch = Orders(win, zoro, wheel, trifecta, trio)

        Dim entries = _run.Buy(batch)

        Assert.All(entries, Sub(e) Assert.Equal(LedgerStatus.Confirmed, e.Status))
        Dim total = batch.Sum(Function(o) o.TotalYen)
        Assert.Equal(total, entries.Sum(Function(e) e.TotalYen))
        ' The stub deducts what it sold from its limit file. 50,000 less 1,400 leaves 48,600.
        Assert.Equal(50000 - total, IpatRun.Limit)
        ' The stand-in's log holds exactly the ledger's combinations, in its notation.
        Dim bought = IpatRun.StubLines("ipat-purchases.jsonl").Skip(before).ToList()
        Assert.Equal(total, bought.Sum(Function(l) CInt(l("yen"))))
        ' The stub's bet-type names have their full-width ３ turned into 3 so they match
        ' DisplayName. The ledger's = separators become - to match the stub's notation.
        Dim stub = bought.SelectMany(Function(l) l("combinations").AsArray().Select(Function(c) CStr(l("betType")).Replace("３", "3") & " " & CStr(c))).OrderBy(Function(s) s)
        Dim ours = entries.SelectMany(Function(e) e.Combinations.Select(Function(c) BetTypeInfo.DisplayName(e.BetType) & " " & c.Replace("="c, "-"c))).OrderBy(Function(s) s)
        Assert.Equal(ours, stub)
        ' The ledger file says so, and no new login was made: the open browser was used.
        Dim written = New PurchaseLedger(Path.Combine(_run.Folder, "Purchase")).Entries(_run.Race().Key.RaceDate)
        Assert.All(entries, Sub(e) Assert.Contains(written, Function(w) w.OrderId = e.OrderId AndAlso w.Status = LedgerStatus.Confirmed))
        ' The login count is unchanged, so the purchase went through the browser EnsureOpen had
        ' already opened.
        Assert.Equal(logins, IpatRun.StubLines("ipat-logins.jsonl").Count)
        Assert.True(_run.Session.IsBrowserOpen)
        ' Each item left its confirm and result screens with the receipt number.
        Dim records = _run.AuditRecords()
        Dim receipts = bought.Select(Function(l) CStr(l("receiptNo"))).Distinct().ToList()
        ' Receipt numbers come from the audit's result-screen records. Each must be one of the
        ' receipts the stub issued.
        Dim screens = records.Where(Function(r) CStr(r("kind")) = "ipat.screen" AndAlso CStr(r("data")("stage")) = "result").Select(Function(r) CStr(r("data")("receiptNo"))).ToList()
        Assert.Subset(screens.ToHashSet(), receipts.ToHashSet())
        ' The batch's summary record must carry the same yen total as the stub.
        Assert.Contains(records, Function(r) CStr(r("kind")) = "purchase.result" AndAlso CInt(r("data")("boughtYen")) = total)
    End Sub

    ' ────────── 4. 馬券を買う: building and checking bets ──────────

    <Fact>
    Public Sub TicketWindowBuildsEveryTypeAndMethodWithOddsPayoutsAndTheGuardsReasons()
        Dim race = _run.Race()
        ' Every bet type's odds snapshots are loaded, so each preview line can show odds and a
        ' payout.
        Dim history As New OddsHistoryStore()
        For Each bt In BetTypeInfo.AllBetTypes
            For Each s In Task.Run(Function() _run.Client.GetOddsAsync(race.Key, bt, CancellationToken.None)).Result.Snapshots
                history.Add(s)
            Next
        Next
        ' A manual clock starts at the run's time. Only it is later moved near the deadline, and
        ' the shared clock stays put.
        Dim clock As New ManualClock(_run.Clock.Now)
        RunSta(Sub()
                   ' A second PurchaseService over the shared session, built with the manual clock
                   ' the form uses.
                   Dim purchase As New PurchaseService(_run.Settings, _run.Ledger, New IpatAssistant(_run.Host, _run.Session, _run.Store, _run.Settings, Function(r, bt, c) Nothing), clock)
                   Dim form As New BuyTicketForm(purchase, _run.Ledger, history, clock, race.Key, Function() race, BetType.Win)
                   form.Show()
                   Try
                       Dim choose = Sub(caption As String) Controls(Of RadioButton)(form).Single(Function(b) b.Text = caption).Checked = True
                       ' The number-button rows are the panels holding a "1" toggle that is not a
                       ' plain Button, meaning a check box or a radio button.
                       Dim rows = Function() Controls(Of FlowLayoutPanel)(form).Where(Function(p) p.Controls.OfType(Of ButtonBase)().Any(Function(b) b.Text = "1" AndAlso TypeOf b IsNot Button)).ToList()
                       Dim pick = Sub(row As Integer, numbers As Integer())
                                      ' Each toggle's Tag holds its number. An untagged toggle
                                      ' reads as 0, which matches nothing.
                                      For Each b In rows()(row).Controls.OfType(Of ButtonBase)().Where(Function(x) numbers.Contains(CInt(If(x.Tag, 0))))
                                          ' Check boxes allow several picks. Radio buttons belong
                                          ' to columns that take one.
                                          If TypeOf b Is CheckBox Then DirectCast(b, CheckBox).Checked = True Else DirectCast(b, RadioButton).Checked = True
                                      Next
                                  End Sub
                       Dim preview = Controls(Of DataGridView)(form).Single(Function(g) g.Columns.Contains("combo"))
                       Dim combos = Function() preview.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("combo").Value)).ToList()
                       Dim texts = Function() Controls(Of Label)(form).Select(Function(l) l.Text).ToList()
                       Dim n = _run.Runners()
                       Dim add = ControlWithText(Of Button)(form, "この買い目をリストに追加")
                       Dim pending = Controls(Of ListBox)(form).Single()

                       ' One-horse types choose horses; each is one ticket with its odds and payout.
                       pick(0, {n(0), n(1)})
                       Assert.Equal({CStr(n(0)), CStr(n(1))}, combos())
                       Assert.All(preview.Rows.Cast(Of DataGridViewRow)(), Sub(r) Assert.EndsWith("円", CStr(r.Cells("payout").Value)))
                       add.PerformClick()
                       choose("複勝") : pick(0, {n(2)}) : add.PerformClick()
                       ' Formation, wheel and box of the pair and triple types.
                       choose("枠連") : choose("フォーメーション") : pick(0, {1, 2}) : pick(1, {3, 4})
                       Assert.Equal({"1=3", "1=4", "2=3", "2=4"}, combos())
                       add.PerformClick()
                       choose("馬連") : choose("ながし") : pick(0, {n(0)}) : pick(1, {n(1), n(2), n(3)})
                       Assert.Equal(3, combos().Count) : add.PerformClick()
                       ' A wide box of 4 horses is C(4,2) = 6 pairs.
                       choose("ワイド") : choose("ボックス") : pick(0, {n(0), n(1), n(2), n(3)})
                       Assert.Equal(6, combos().Count) : add.PerformClick()
                       ' Exacta is ordered, so its pairs use - and keep first-column order.
                       choose("馬単") : choose("フォーメーション") : pick(0, {n(0)}) : pick(1, {n(1), n(2)})
                       Assert.Equal({$"{n(0)}-{n(1)}", $"{n(0)}-{n(2)}"}, combos()) : add.PerformClick()
                       ' With one axis horse, a trio wheel over three opponents is C(3,2) = 3
                       ' triples.
                       choose("3連複") : choose("ながし") : pick(0, {n(0)}) : pick(1, {n(1), n(2), n(3)})
                       Assert.Equal(3, combos().Count) : add.PerformClick()
                       ' A popularity preset fills the 3連単 formation from the win odds.
                       Controls(Of Button)(form).First(Function(b) b.Text = "無難").PerformClick()   ' the 3連単 one comes first
                       Assert.Contains(texts(), Function(t) t.StartsWith("3連単 無難："))
                       Assert.NotEmpty(combos()) : add.PerformClick()
                       ' 組番を入力: a line's amount is its own; the total counts it.
                       choose("3連複") : choose("組番を入力")
                       ' The second line's "@300" gives it its own 300 yen. The first stays at
                       ' 100, so the total is 400 yen for 2 points.
                       Controls(Of TextBox)(form).Single(Function(t) t.Multiline).Text = $"{n(4)}={n(5)}={n(6)}" & vbLf & $"{n(4)}-{n(5)}-{n(7)} @300"
                       Assert.Equal(2, combos().Count)
                       Assert.Contains(texts(), Function(t) t.StartsWith("3連複  2点  合計 400円"))
                       add.PerformClick()
                       ' Nine adds give ten items. The typed lines carry two amounts, and ToOrders
                       ' makes one order per amount, as the last test shows.
                       Assert.Equal(10, pending.Items.Count)
                       Assert.True(ControlWithText(Of Button)(form, "即PATで購入する").Enabled)

                       ' 単勝 on every runner: most lines pay less than the whole stake (トリガミ).
                       choose("単勝") : choose("馬を選ぶ")
                       ControlWithText(Of Button)(form, "全").PerformClick()
                       ' Backing every runner at once means most winners pay back less than the
                       ' total stake.
                       Assert.Contains(texts(), Function(t) t.Contains("的中時の払戻") AndAlso t.Contains("（トリガミ）"))
                       ' The guard's reasons: an amount not in 100s, more than 500 points, the deadline near.
                       choose("組番を入力")
                       ' 150 is not a multiple of 100, so the amount guard gives its reason.
                       Controls(Of TextBox)(form).Single(Function(t) t.Multiline).Text = $"{n(0)} @150"
                       Assert.Contains(texts(), Function(t) t.Contains("は100円単位で書いてください"))
                       ' Boxing all runners in 3連単: with at least 12 runners that is 12 x 11 x 10
                       ' = 1,320 points, over 500.
                       choose("3連単") : choose("ボックス")
                       ControlWithText(Of Button)(form, "全").PerformClick()
                       Assert.Contains(texts(), Function(t) t.Contains("点数が上限を超えています"))
                       ControlWithText(Of Button)(form, "全").PerformClick()
                       ' Moving the clock to 60 seconds before the deadline puts it inside the
                       ' 90-second cutoff. The buy button must then be disabled.
                       clock.Now = race.Deadline.AddSeconds(-60)
                       PumpUntil(Function() texts().Any(Function(t) t.Contains("締切90秒前を過ぎています")), "the deadline reason", 5)
                       Assert.False(ControlWithText(Of Button)(form, "即PATで購入する").Enabled)
                   Finally
                       ControlWithText(Of Button)(form, "リストを空にする").PerformClick()
                       form.Close()
                   End Try
               End Sub)
    End Sub

    ' ────────── 5. a purchase the site refuses ──────────

    <Fact>
    Public Sub PurchaseOverTheLimitFailsWithTheSitesMessageAndStaysInTheList()
        _run.EnsureOpen()
        ' A 100-yen limit is under the 300 yen of the box below, so the site refuses it.
        IpatRun.Limit = 100
        Dim before = IpatRun.StubLines("ipat-purchases.jsonl").Count
        Dim race = _run.Race()
        Dim n = _run.Runners()
        Dim reports As List(Of String) = Nothing
        RunSta(Sub()
                   Dim form As New BuyTicketForm(_run.Purchase, _run.Ledger, New OddsHistoryStore(), _run.Clock, race.Key, Function() race, BetType.Wide)
                   form.Show()
                   Try
                       Controls(Of RadioButton)(form).Single(Function(b) b.Text = "ボックス").Checked = True
                       Dim row = Controls(Of FlowLayoutPanel)(form).First(Function(p) p.Controls.OfType(Of CheckBox)().Any(Function(b) b.Text = "1"))
                       ' Three horses in a wide box are 3 points, 300 yen.
                       For Each b In row.Controls.OfType(Of CheckBox)().Where(Function(x) {n(0), n(1), n(2)}.Contains(CInt(x.Tag)))
                           b.Checked = True
                       Next
                       ControlWithText(Of Button)(form, "この買い目をリストに追加").PerformClick()
                       Dim pending = Controls(Of ListBox)(form).Single()
                       ' Two message boxes appear, and OK answers both. The second holds the
                       ' report of what failed and why.
                       reports = Answering({"OK"},
                           Sub()
                               ControlWithText(Of Button)(form, "即PATで購入する").PerformClick()
                               ' The buy button is enabled again only when the purchase has ended.
                               PumpUntil(Function() ControlWithText(Of Button)(form, "即PATで購入する").Enabled, "the purchase to end", 120)
                           End Sub)
                       ' The refused bet stays in the pending list.
                       Assert.Equal(1, pending.Items.Count)
                       Assert.StartsWith($"{race.Key.DisplayName} ワイド 3点", CStr(pending.Items(0)))
                   Finally
                       ControlWithText(Of Button)(form, "リストを空にする").PerformClick()
                       form.Close()
                   End Try
               End Sub, 180)
        Assert.Equal(2, reports.Count)
        Assert.Contains("購入できなかった買い目: 3点  300円", reports(1))
        Assert.Contains("購入限度額を超えているため購入できません。購入可能金額は 100円 です", reports(1))
        ' The ledger's last entry for the day is the refused bet, marked Failed with the site's
        ' message.
        Dim failed = _run.Ledger.Entries(race.Key.RaceDate).Last()
        Assert.Equal(LedgerStatus.Failed, failed.Status)
        Assert.Contains("購入限度額を超えている", failed.Message)
        ' The stub recorded no purchase and kept its limit of 100.
        Assert.Equal(before, IpatRun.StubLines("ipat-purchases.jsonl").Count)
        Assert.Equal(100, IpatRun.Limit)
    End Sub

    <Fact>
    Public Sub TicketWindowBuyingOnlyItsInputStaysOpenWhileTheVoteRunsThenCloses()
        _run.EnsureOpen()
        IpatRun.Limit = 50000
        Dim before = IpatRun.StubLines("ipat-purchases.jsonl").Count
        Dim race = _run.Race()
        Dim n = _run.Runners()
        RunSta(Sub()
                   Dim form As New BuyTicketForm(_run.Purchase, _run.Ledger, New OddsHistoryStore(), _run.Clock, race.Key, Function() race, BetType.Wide)
                   form.Show()
                   Try
                       Controls(Of RadioButton)(form).Single(Function(b) b.Text = "ボックス").Checked = True
                       Dim row = Controls(Of FlowLayoutPanel)(form).First(Function(p) p.Controls.OfType(Of CheckBox)().Any(Function(b) b.Text = "1"))
                       ' A two-horse wide box is one point, so the stub should gain exactly one
                       ' purchase line.
                       For Each b In row.Controls.OfType(Of CheckBox)().Where(Function(x) {n(5), n(6)}.Contains(CInt(x.Tag)))
                           b.Checked = True
                       Next
                       ' Nothing was added to the list, so the purchase takes the bet from the
                       ' window's input as it stands.
                       Answering({"OK"}, Sub() ControlWithText(Of Button)(form, "即PATで購入する").PerformClick())
                       ' The vote now runs with an empty list; closing is refused until it ends.
                       form.Close()
                       Assert.False(form.IsDisposed)
                       PumpUntil(Function() form.IsDisposed, "the window to close once its vote is bought", 120)
                   Finally
                       ' If the window never closed, it is disposed here so it does not outlive
                       ' the test.
                       If Not form.IsDisposed Then form.Dispose()
                   End Try
               End Sub, 180)
        Assert.Equal(before + 1, IpatRun.StubLines("ipat-purchases.jsonl").Count)
    End Sub

    <Fact>
    Public Sub ARefusalForAClosedRaceFailsRatherThanMaybeBought()
        _run.EnsureOpen()
        IpatRun.Limit = 50000
        ' A race the stand-in closed, handed over as if it were still on sale.
        Dim day = _run.Clock.Now.Date
        ' The stub's race must be off sale and already started, judged by the stub's own JST time.
        Dim closed = LanlaVo.Stubs.JraSite.RacesOf(day).First(Function(r) r.State(LanlaVo.Stubs.JraSite.JstNow()) <> LanlaVo.Stubs.JraSaleState.OnSale AndAlso r.StartTime < LanlaVo.Stubs.JraSite.JstNow())
        ' The program is told the race is on sale with an hour to go. Its own checks pass, and
        ' only the site refuses.
        Dim race As New RaceInfo With {.Key = New RaceKey(day, closed.PlaceCode, closed.RaceNo), .Status = RaceSaleStatus.OnSale, .Deadline = _run.Clock.Now.AddHours(1)}
        Dim order As New BetOrder With {.Race = race.Key, .BetType = BetType.Win, .UnitYen = 100, .Source = "手動"}
        order.Combinations.Add(CStr(closed.Horses.First(Function(h) Not h.Scratched).Number))
        ' The race passed here is used in place of the fixture's cached race.
        Dim entry = Assert.Single(_run.Buy({order}, race))
        Assert.Equal(LedgerStatus.Failed, entry.Status)
        Assert.Contains("は発売終了です", entry.Message)
    End Sub

    ' ────────── 6. 動作確認モード ──────────

    <Fact>
    Public Sub DryRunStopsAtTheConfirmDialogAndBuysNothing()
        _run.EnsureOpen()
        IpatRun.Limit = 50000
        Dim before = IpatRun.StubLines("ipat-purchases.jsonl").Count
        Dim n = _run.Runners()
        ' An exacta box of 3 horses is 3 x 2 = 6 ordered pairs.
        Dim s = Sel(BetType.Exacta, BetMethod.Box) : s.BoxNumbers.AddRange({n(0), n(1), n(2)})
        ' DryRun is set on the shared settings the service reads, and cleared in the Finally even
        ' if Buy throws.
        _run.Settings.DryRun = True
        Dim entries As IReadOnlyList(Of LedgerEntry)
        Try
            entries = _run.Buy(Orders(s))
        Finally
            _run.Settings.DryRun = False
        End Try
        Dim entry = Assert.Single(entries)
        Assert.Equal(LedgerStatus.DryRun, entry.Status)
        Assert.True(entry.IsDryRun)
        Assert.Equal(6, entry.Combinations.Count)
        Assert.Equal(before, IpatRun.StubLines("ipat-purchases.jsonl").Count)
        Assert.Equal(50000, IpatRun.Limit)
        Dim records = _run.AuditRecords()
        ' The search starts from the last purchase request, so earlier purchases' screens are
        ' ignored.
        Dim last = records.FindLastIndex(Function(r) CStr(r("kind")) = "purchase.request")
        Assert.StartsWith("動作確認モードで", CStr(records(last)("text")))
        Dim stages = records.Skip(last).Where(Function(r) CStr(r("kind")) = "ipat.screen").Select(Function(r) CStr(r("data")("stage")))
        ' After that request the only screen recorded is the confirm screen, with no result stage.
        Assert.Equal({"confirm"}, stages)
    End Sub

    ' ────────── 7. 購入記録 ──────────

    <Fact>
    Public Sub PurchaseHistoryShowsTheDaysHitsPayoutsAndTotalsWithTestRowsApart()
        ' Yesterday is used so that results, with win payouts, can be loaded.
        Dim day = _run.Clock.Now.Date.AddDays(-1)
        Dim results As New ResultsService(_run.Client, Path.Combine(_run.Folder, "Results"))
        Task.Run(Function() results.RefreshAsync(day, CancellationToken.None)).Wait()
        Dim result = results.GetResults(day).First(Function(r) r.PayoutOf(BetType.Win) IsNot Nothing)
        Dim winner = result.PayoutOf(BetType.Win)
        ' The loser is a finisher who did not come first and has a number above 0.
        Dim loser = result.Finishers.First(Function(f) f.Position <> "1" AndAlso f.Number > 0).Number
        Dim ledger As New PurchaseLedger(Path.Combine(_run.Folder, "History"))
        Dim add = Sub(status As LedgerStatus, unit As Integer, combo As String, source As String)
                      Dim o As New BetOrder With {.Race = result.Race, .BetType = BetType.Win, .UnitYen = unit, .Source = source}
                      o.Combinations.Add(combo)
                      ledger.Append(PurchaseLedger.FromOrder(o, status = LedgerStatus.DryRun, status, day.AddHours(12)))
                  End Sub
        ' Five entries: a winning and a losing purchase, a test entry, a dry run and a failure,
        ' with different amounts so each row can be told apart.
        add(LedgerStatus.Confirmed, 200, winner.Combination, "手動")
        add(LedgerStatus.Confirmed, 300, CStr(loser), "手動")
        add(LedgerStatus.Test, 100, winner.Combination, "テスト:試し")
        add(LedgerStatus.DryRun, 100, winner.Combination, "手動")
        add(LedgerStatus.Failed, 500, winner.Combination, "手動")
        Dim selected As RaceKey? = Nothing
        RunSta(Sub()
                   Dim form As New PurchaseHistoryForm(ledger, results, _run.Clock, day, Sub(k) selected = k)
                   form.Show()
                   Try
                       Dim grid = Controls(Of DataGridView)(form).Single()
                       PumpUntil(Function() grid.Rows.Count = 5, "the ledger rows")
                       Dim rows = grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells(6).Value}|{r.Cells(7).Value}|{r.Cells(8).Value}").ToList()
                       ' The win payout is counted per 100 yen. The 200-yen bet pays it twice.
                       Dim paid = winner.PayoutYen * 2
                       Assert.Contains($"200|購入済み|的中 {winner.Combination} {paid:#,0}円", rows)
                       Assert.Contains(rows, Function(r) r.StartsWith("300|購入済み|はずれ（"))
                       Assert.Contains($"100|テスト|［テスト:試し］買っていたら 的中 {winner.Combination} {winner.PayoutYen:#,0}円", rows)
                       Assert.Contains("100|動作確認|購入していません（動作確認モード）", rows)
                       Assert.Contains("500|失敗|", rows)
                       Dim summary = Controls(Of Label)(form).Single(Function(l) l.Text.StartsWith("購入 "))
                       ' Only the two confirmed rows count as purchases: 200 + 300 = 500 yen. The
                       ' balance is the payout less 500, shown with + for a gain.
                       Assert.StartsWith($"購入 2件 計 500円　　結果が出たぶん: 購入 500円　払戻 {paid:#,0}円　収支 {paid - 500:+#,0;-#,0;0}円", summary.Text)
                       ' The test row is totalled apart, with what it would have paid at 100 yen.
                       Assert.Contains($"テスト（購入なし） 1件 100円ぶん（結果が出たぶん: 買っていたら 払戻 {winner.PayoutYen:#,0}円", summary.Text)
                       ' A double-click on a row goes to its race.
                       GetType(DataGridView).GetMethod("OnCellDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(grid, {New DataGridViewCellEventArgs(0, 0)})
                   Finally
                       form.Close()
                   End Try
               End Sub)
        Assert.Equal(result.Race, selected)
    End Sub

    ' ────────── 8. 証跡を確かめる ──────────

    <Fact>
    Public Sub AuditOfThePurchasesVerifiesAndReportsAChangedLineOrEvidenceFile()
        ' If no earlier test confirmed a purchase, one place bet is made, so the log holds records
        ' and evidence files.
        If Not _run.Bought Then
            _run.EnsureOpen()
            IpatRun.Limit = 50000
            Dim s = Sel(BetType.Place, BetMethod.Box) : s.BoxNumbers.Add(_run.Runners()(0))
            _run.Buy(Orders(s))
        End If
        Dim dir = _run.Audit.Directory
        Dim ok = PurchaseAuditLog.Verify(dir)
        Assert.True(ok.Ok, String.Join(" / ", ok.Problems))
        Assert.True(ok.Records > 0 AndAlso ok.EvidenceFiles > 0)

        Dim copy = Path.Combine(_run.Folder, "AuditCopy")
        ' The audit folder is copied so that only the copy is changed. The original must still
        ' verify.
        For Each f In Directory.GetFiles(dir, "*", SearchOption.AllDirectories)
            Dim target = Path.Combine(copy, f.Substring(dir.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Dim shot = Directory.GetFiles(copy, "*.png", SearchOption.AllDirectories).First()
        ' One appended byte changes the screenshot. Verify must name that file among its problems.
        File.AppendAllText(shot, "x")
        Assert.Contains(PurchaseAuditLog.Verify(copy).Problems, Function(p) p.Contains(Path.GetFileName(shot)))
        ' The screenshot is restored from the original, so the next check finds only the changed
        ' log line.
        File.Copy(Directory.GetFiles(dir, "*.png", SearchOption.AllDirectories).First(Function(f) Path.GetFileName(f) = Path.GetFileName(shot)), shot, True)
        Dim log = Directory.GetFiles(copy, "Audit_*.jsonl").Single()
        Dim lines = File.ReadAllLines(log)
        ' The second record's kind gets an x added, changing the line but keeping it valid JSON.
        lines(1) = lines(1).Replace("""kind"":""", """kind"":""x")
        File.WriteAllLines(log, lines)
        Dim changed = PurchaseAuditLog.Verify(copy)
        Assert.False(changed.Ok)
        Assert.NotEmpty(changed.Problems)
    End Sub

    ' ────────── rules not covered elsewhere ──────────

    <Fact>
    Public Sub TypedCombinationsAreBetsWithTheirLinesAmounts()
        ' "4-5-6" is normalized to 4=5=6 for a trio. Its line's @300 is kept as that combination's
        ' amount.
        Dim parsed = BetSelection.ParseText(BetType.Trio, "1=2=3" & vbLf & "4-5-6 @300")
        Dim s = Sel(BetType.Trio, BetMethod.Text)
        s.Combinations.AddRange(parsed.Combinations)
        For Each a In parsed.Amounts
            s.Amounts(a.Key) = a.Value
        Next
        Assert.Empty(s.Validate())
        Assert.Equal({"1=2=3", "4=5=6"}, s.Expand())
        Dim orders = s.ToOrders(New RaceKey(New Date(2026, 4, 5), 6, 11), 100, "手動")
        ' One order per amount: the default 100 yen for 1=2=3 and 300 yen for 4=5=6.
        Assert.Equal({100, 300}, orders.Select(Function(o) o.UnitYen))
    End Sub
End Class

''' <summary>Waits on the UI thread, pumping its messages, for a task the program started there.</summary>
Friend Module Pumping
    Friend Function Pumped(Of T)(task As Task(Of T), what As String, Optional seconds As Integer = 180) As T
        PumpUntil(Function() task.IsCompleted, what, seconds)
        ' GetResult rethrows the task's own exception, not an AggregateException, so a test
        ' failure shows the program's error.
        Return task.GetAwaiter().GetResult()
    End Function
End Module
