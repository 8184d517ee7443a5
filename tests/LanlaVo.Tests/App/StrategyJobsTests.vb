Imports System.Threading
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Strategies

''' <summary>
''' The strategy screen's and the auto-buy panel's jobs through the classes they call, against the
''' JRA stand-in: the list and trial evaluation, save / edit / delete, the OFF / テスト / ON switch,
''' sharing, and an auto-buy round with a テスト strategy.
''' </summary>
Public Class StrategyJobsTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "lanlavo-strategy-jobs-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        TestHosts.EnsureStarted()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>「1番人気と2番人気の馬連」: the draft the relay makes of that sentence, as the screen saves it.</summary>
    Friend Shared Function QuinellaTop2(name As String) As PurchaseStrategy
        Dim s As New PurchaseStrategy With {.Name = name, .AmountYen = 100, .Summary = "1番人気と2番人気の馬連"}
        s.HorseSets.Add(New StrategyHorseSet With {.Id = "A", .Selector = "popularity", .Ranks = New List(Of Integer) From {1, 2}})
        s.Ticket = New StrategyTicket With {.BetType = "馬連", .Structure = "box", .Columns = New List(Of String) From {"A"}}
        Return s
    End Function

    ''' <summary>Today's first race on sale whose deadline is at least <paramref name="minSeconds"/> away, as the monitor lists it.</summary>
    Friend Shared Function RaceOnSale(client As JraClient, minSeconds As Integer) As RaceInfo
        Dim today = client.Clock.Now.Date
        Dim races As New List(Of RaceInfo)
        For Each v In client.GetVenuesAsync(today, CancellationToken.None).GetAwaiter().GetResult()
            races.AddRange(client.GetVenueRacesAsync(today, v.PlaceCode, CancellationToken.None).GetAwaiter().GetResult())
        Next
        ' The race list marks only races before sale; a race with odds keys and time left is on sale.
        Return races.Where(Function(r) r.Status <> RaceSaleStatus.BeforeSale AndAlso r.Status <> RaceSaleStatus.Cancelled AndAlso r.TimeKnown AndAlso
                                       (r.Deadline - client.Clock.Now).TotalSeconds >= minSeconds).
                     OrderBy(Function(r) r.Deadline).First()
    End Function

    ''' <summary>The selected race's data as MainForm.StrategyDataFor gives it: the race with its card and the latest odds.</summary>
    Private Shared Function RaceData(client As JraClient, race As RaceInfo) As StrategyRaceData
        Dim odds As New Dictionary(Of BetType, OddsSnapshot)
        For Each bt In {BetType.Win, BetType.Quinella}
            Dim fetched = client.GetOddsAsync(race.Key, bt, CancellationToken.None).GetAwaiter().GetResult()
            For Each snap In fetched.Snapshots
                odds(snap.BetType) = snap
            Next
            If fetched.Horses IsNot Nothing AndAlso fetched.Horses.Count > 0 Then race.Horses = fetched.Horses.ToList()
        Next
        Return StrategyRaceData.Create(race, Function(bt) If(odds.ContainsKey(bt), odds(bt), Nothing))
    End Function

    <Fact>
    Public Sub ListAndDetailJudgeTheSelectedRaceAndJudgeAgainOnAnother()
        Dim store As New StrategyStore(_dir)
        Dim t0 As New Date(2026, 4, 6, 9, 0, 0)
        store.Save(QuinellaTop2("馬連 1-2"), t0)
        ' A venue the stand-in does not race today (its venues change with the date).
        Dim racing = LanlaVo.Stubs.JraSite.VenuesOf(LanlaVo.Stubs.JraSite.JstNow().Date)
        Dim elsewhere = LanlaVo.Stubs.JraSite.VenueNames(Enumerable.Range(1, 10).First(Function(c) Not racing.Contains(c)))
        Dim place As PurchaseStrategy = QuinellaTop2("開催のない場だけ")
        place.RaceFilters.Add(New StrategyCondition With {.Field = "race.place", .Op = "==", .Value = elsewhere})
        store.Save(place, t0.AddMinutes(1))

        Dim listed = store.LoadAll()
        Assert.Equal({"馬連 1-2", "開催のない場だけ"}, listed.Select(Function(s) s.Name).ToArray())
        Assert.Empty(store.LoadErrors)

        Using client As New JraClient(New ServerClock)
            Dim race = RaceOnSale(client, 0)
            Dim data = RaceData(client, race)
            Dim first = StrategyEvaluator.Evaluate(listed(0), data)
            Assert.True(first.CanBuy, first.ShortText())
            Dim fav = data.Runners.Where(Function(r) r.Popularity = 1 OrElse r.Popularity = 2).Select(Function(r) r.Number).OrderBy(Function(n) n).ToList()
            Assert.Equal($"{fav(0)}={fav(1)}", first.Tickets.Single().Combination)
            Assert.True(first.Tickets.Single().Odds.IsAvailable)
            ' The second strategy names a venue not racing today, so it does not match.
            Assert.False(StrategyEvaluator.Evaluate(listed(1), data).RaceOk)

            ' 判定し直す: the same strategy against another race uses that race's odds.
            Dim other = RaceOnSale(client, CInt((race.Deadline - client.Clock.Now).TotalSeconds) + 1)
            Dim again = StrategyEvaluator.Evaluate(listed(0), RaceData(client, other))
            Assert.True(again.CanBuy, again.ShortText())
            Assert.NotEqual(race.Key, other.Key)
        End Using
    End Sub

    <Fact>
    Public Sub SaveEditDeleteFollowTheFilesAndTellTheMainWindow()
        Dim store As New StrategyStore(_dir)
        Dim changes = 0
        AddHandler store.Changed, Sub(s, e) changes += 1
        Dim now As New Date(2026, 4, 6, 9, 30, 0)

        ' An invalid draft is refused with its problems (the screen saves only when there are none).
        Dim bad = QuinellaTop2("天気")
        bad.RaceFilters.Add(New StrategyCondition With {.Field = "race.weather", .Op = "==", .Value = "晴"})
        Assert.Contains(StrategyValidator.Validate(bad), Function(p) p.Contains("race.weather"))

        Dim draft = QuinellaTop2("馬連 1-2")
        Assert.Empty(StrategyValidator.Validate(draft))
        store.Save(draft, now)
        Dim file = draft.FilePath
        Assert.StartsWith(Path.Combine(_dir, "20260406_093000_"), file)
        Assert.Equal(1, changes)

        ' この買い方を直す: a clone is edited and saved back over the same file.
        Dim edit = store.LoadAll().Single().Clone()
        edit.AmountYen = 300
        store.Save(edit, now.AddMinutes(5))
        Assert.Equal(file, edit.FilePath)
        Dim reread = store.LoadAll().Single()
        Assert.Equal(300, reread.AmountYen)
        Assert.Equal(now, reread.CreatedAt)
        Assert.Equal(2, changes)

        store.Delete(reread)
        Assert.False(IO.File.Exists(file))
        Assert.Empty(store.LoadAll())
        Assert.Equal(3, changes)
    End Sub

    <Fact>
    Public Sub TheSwitchIsKeptInTheFileAndRefusedForAStrategyWithProblems()
        Dim store As New StrategyStore(_dir)
        Dim s = QuinellaTop2("馬連 1-2")
        store.Save(s, Date.Now)
        For Each mode In {StrategyMode.Test, StrategyMode.Buy, StrategyMode.Off}
            s.Mode = mode
            store.Save(s, Date.Now)
            Assert.Equal(mode, store.LoadAll().Single().Mode)
        Next
        ' A hand-edited file with both flags set reads as ON.
        IO.File.WriteAllText(s.FilePath, IO.File.ReadAllText(s.FilePath).Replace("""enabled"": false", """enabled"": true").Replace("""test"": false", """test"": true"))
        Assert.Equal(StrategyMode.Buy, store.LoadAll().Single().Mode)

        ' テスト and ON need a strategy without problems; OFF is always allowed.
        Dim broken = store.LoadAll().Single()
        broken.AmountYen = 150
        Assert.NotEmpty(StrategyValidator.Validate(broken))
    End Sub

    <Fact>
    Public Sub ShareToAFileAndAsTextThenImportFromTheFileTheCodeAndPlainJson()
        Dim s = QuinellaTop2("馬連 1-2")
        s.Mode = StrategyMode.Buy
        s.SourceText = "1番人気と2番人気の馬連"
        Dim now As New Date(2026, 4, 6, 10, 0, 0)
        Directory.CreateDirectory(_dir)

        Dim file = Path.Combine(_dir, StrategyShare.SuggestFileName(s))
        IO.File.WriteAllText(file, StrategyShare.ToShareJson(s, "1.0.0", now), New Text.UTF8Encoding(False))
        Dim fromFile = StrategyShare.ParseFile(file, now)
        Assert.True(fromFile.Ok, fromFile.Message)
        Assert.Equal("馬連 1-2", fromFile.Strategy.Name)
        Assert.Equal(StrategyMode.Off, fromFile.Strategy.Mode)
        Assert.Equal("", fromFile.Strategy.SourceText)

        ' 文字でコピーする: the whole copied message, as pasted into a chat and copied back.
        Dim text = StrategyShare.ToShareText(s, "1.0.0", now)
        Assert.Contains("OEH1:", text)
        Dim fromCode = StrategyShare.Parse("転送します" & vbLf & text & vbLf & "よろしく", now)
        Assert.True(fromCode.Ok, fromCode.Message)
        Assert.Equal(StrategyJson.ToSchemaJson(fromFile.Strategy), StrategyJson.ToSchemaJson(fromCode.Strategy))

        Dim plain = StrategyShare.Parse(StrategyJson.ToSchemaJson(s), now)
        Assert.True(plain.Ok, plain.Message)
        Assert.Equal(StrategyMode.Off, plain.Strategy.Mode)
        Assert.Empty(plain.Problems)
    End Sub

    <Fact>
    Public Sub AutoBuyJudgesATestStrategyBeforeTheDeadlineAndWritesTheTestLedgerTheLogAndTheAudit()
        Dim store As New StrategyStore(Path.Combine(_dir, "Strategies"))
        Dim test = QuinellaTop2("馬連 1-2")
        test.Mode = StrategyMode.Test
        store.Save(test, Date.Now)
        Dim off = QuinellaTop2("使わない")
        store.Save(off, Date.Now)

        Using client As New JraClient(New ServerClock)
            Dim race = RaceOnSale(client, 200)
            ' The UI timer's tick two minutes before the deadline, inside the decide window.
            Dim clock As New ManualClock(race.Deadline.AddSeconds(-120))
            Dim settings As New StrategySettings With {.MaxAutoYenPerDay = 10000}
            Dim purchaseSettings As New PurchaseSettings()
            Dim purchaseDir = Path.Combine(_dir, "Purchase")
            Dim ledger As New PurchaseLedger(purchaseDir)
            Dim purchase As New PurchaseService(purchaseSettings, ledger, New RecordOnlyAssistant(), clock)
            Dim log As New AutoBuyLog(purchaseDir)
            Dim engine As New AutoBuyEngine(client, purchase, log, clock, settings, purchaseSettings) With {
                .Audit = New PurchaseAuditLog(Path.Combine(purchaseDir, "Audit"), clock)}

            Dim records = engine.TickAsync({race}, store.LoadAll(), Nothing, CancellationToken.None).GetAwaiter().GetResult()
            Dim rec = records.Single()
            Assert.Equal(AutoBuyOutcome.Test, rec.Outcome)
            Assert.Equal("馬連 1-2", rec.StrategyName)
            Assert.True(rec.IsTest)
            Assert.Equal(100, rec.TotalYen)
            Assert.Equal(0, log.SpentYen(race.Key.RaceDate))
            Assert.Equal(100, log.TestYen(race.Key.RaceDate))
            Assert.True(IO.File.Exists(Path.Combine(purchaseDir, $"AutoBuy_{race.Key.RaceDate:yyyyMMdd}.jsonl")))
            Dim entry = ledger.Entries(race.Key.RaceDate).Single()
            Assert.Equal(LedgerStatus.Test, entry.Status)
            Assert.StartsWith(AutoBuyPlanner.TestSourcePrefix, entry.Source)
            Dim audit = String.Join(vbLf, Directory.GetFiles(Path.Combine(purchaseDir, "Audit")).Select(Function(f) IO.File.ReadAllText(f)))
            Assert.Contains("auto.decide", audit)

            ' Judged once: the next tick leaves the race alone.
            clock.Advance(TimeSpan.FromSeconds(AutoBuyEngine.RetrySeconds + 1))
            Assert.Empty(engine.TickAsync({race}, store.LoadAll(), Nothing, CancellationToken.None).GetAwaiter().GetResult())
        End Using
    End Sub
End Class
