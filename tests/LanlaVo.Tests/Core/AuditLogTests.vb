Imports System.Text.Json.Nodes
Imports System.Threading
Imports LanlaVo.Core.Purchase

''' <summary>
''' The tests share one fixed clock, so every record written in a test goes into the single
''' Audit_*.jsonl file that LogFile requires. Dispose deletes that test's own temp folder.
''' </summary>
Public Class AuditLogTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "audit-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _clock As New ManualClock(New Date(2026, 4, 5, 15, 0, 0))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_dir) Then Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Three records; the second points at an evidence file. Returns the evidence path.</summary>
    Private Function WriteThree() As String
        ' Writes three records through one writer. The second record's "screens" array holds
        ' FileJson of a four-byte evidence file, which Verify later re-reads and compares with
        ' what was recorded.
        Dim log As New PurchaseAuditLog(_dir, _clock)
        Assert.True(log.Write("purchase.request", "一件目"))
        ' NewEvidenceBase returns a path without an extension, so ".png" is added here; the
        ' returned path is what the evidence tests overwrite or delete.
        Dim shot = log.NewEvidenceBase("確認画面") & ".png"
        File.WriteAllBytes(shot, {1, 2, 3, 4})
        Assert.True(log.Write("evidence", "二件目", New JsonObject From {{"screens", New JsonArray(log.FileJson(shot))}}))
        Assert.True(log.Write("purchase.result", "三件目"))
        Return shot
    End Function

    Private Function LogFile() As String
        Return Directory.GetFiles(_dir, "Audit_*.jsonl").Single()
    End Function

    ''' <summary>
    ''' Works on whole lines of the one log file. List index 0 is what Verify's messages call 1行目,
    ''' so l(1) is the second record.
    ''' </summary>
    Private Sub EditLines(change As Action(Of List(Of String)))
        Dim lines = File.ReadAllLines(LogFile()).ToList()
        change(lines)
        File.WriteAllLines(LogFile(), lines)
    End Sub

    <Fact>
    Public Sub UntouchedRecordsAndEvidenceVerify()
        WriteThree()
        Dim r = PurchaseAuditLog.Verify(_dir)
        Assert.True(r.Ok, String.Join(" / ", r.Problems))
        Assert.Equal(1, r.Files)
        Assert.Equal(3, r.Records)
        Assert.Equal(1, r.EvidenceFiles)
    End Sub

    <Fact>
    Public Sub ANewWriterContinuesTheChainAndTheNumbering()
        WriteThree()
        ' A fresh writer on the same folder has to carry on the chain and the seq from the
        ' existing file, not start over.
        Dim log As New PurchaseAuditLog(_dir, _clock)
        ' While the file is held elsewhere the record is lost, but the next one still continues.
        Using held As New FileStream(LogFile(), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            ' The file is opened with FileShare.None, so the write fails and returns False. It
            ' uses no number: after three records, the next successful write gets seq 4.
            Assert.False(log.Write("auto.decide", "書けない"))
        End Using
        Assert.True(log.Write("auto.decide", "四件目"))
        Dim r = PurchaseAuditLog.Verify(_dir)
        Assert.True(r.Ok, String.Join(" / ", r.Problems))
        Assert.Equal(4L, JsonNode.Parse(File.ReadAllLines(LogFile()).Last())("seq").GetValue(Of Long)())
    End Sub

    <Fact>
    Public Sub AChangedLineIsReportedAtTheNextLine()
        WriteThree()
        EditLines(Sub(l) l(1) = l(1).Replace("二件目", "書き換え"))
        Dim r = PurchaseAuditLog.Verify(_dir)
        Assert.False(r.Ok)
        Assert.Equal(Path.GetFileName(LogFile()) & " の 3行目: 前の行とのつながりが合いません（前の行が書き換えられたか、消された可能性があります）。",
                     r.Problems.Single())
    End Sub

    <Fact>
    Public Sub ARemovedLineBreaksTheChainAndTheNumbering()
        WriteThree()
        EditLines(Sub(l) l.RemoveAt(1))
        Dim r = PurchaseAuditLog.Verify(_dir)
        Assert.Equal(2, r.Problems.Count)
        Assert.Contains(r.Problems, Function(p) p.Contains("2行目: 前の行とのつながりが合いません"))
        Assert.Contains(r.Problems, Function(p) p.Contains("2行目: 通し番号が飛んでいます（2 のはずが 3。"))
    End Sub

    <Fact>
    Public Sub ARemovedFirstLineOrEarlierFileIsReported()
        WriteThree()
        EditLines(Sub(l) l.RemoveAt(0))
        Assert.Contains("1行目: これより前の記録が見つかりません", PurchaseAuditLog.Verify(_dir).Problems.Single())
    End Sub

    <Fact>
    Public Sub ADamagedLineIsReportedOnceAndTheChainGoesOnAfterIt()
        WriteThree()
        Assert.True(New PurchaseAuditLog(_dir, _clock).Write("auto.decide", "四件目"))
        EditLines(Sub(l) l(1) = l(1).Substring(0, 20))
        Dim r = PurchaseAuditLog.Verify(_dir)
        Assert.Equal(3, r.Records)
        Assert.Equal(Path.GetFileName(LogFile()) & " の 2行目: 読めません（壊れています）。", r.Problems.Single())
    End Sub

    <Fact>
    Public Sub AReplacedEvidenceFileIsReported()
        Dim shot = WriteThree()
        ' Same length as before, one byte different: the check is on content, not size.
        File.WriteAllBytes(shot, {1, 2, 3, 5})
        Dim r = PurchaseAuditLog.Verify(_dir)
        Assert.Contains("2行目: 証拠のファイル", r.Problems.Single())
        Assert.EndsWith("の中身が、記録したときと違います（差し替えられた可能性があります）。", r.Problems.Single())
    End Sub

    <Fact>
    Public Sub ADeletedEvidenceFileIsReported()
        Dim shot = WriteThree()
        File.Delete(shot)
        Assert.EndsWith("がありません。", PurchaseAuditLog.Verify(_dir).Problems.Single())
    End Sub

    ' ---- how the purchase service uses the log ----

    Private NotInheritable Class CountingAssistant
        Implements IBetAssistant
        Public Calls As Integer
        ''' <summary>
        ''' Counts how many times the service gets as far as the assistant, and always reports a
        ''' successful preparation.
        ''' </summary>
        Public Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), ct As CancellationToken) As Task(Of BetPrepareResult) Implements IBetAssistant.PrepareAsync
            Calls += 1
            Return Task.FromResult(New BetPrepareResult With {.Success = True})
        End Function
    End Class

    Private Function Buy(audit As PurchaseAuditLog, assistant As CountingAssistant, ledger As PurchaseLedger,
                         Optional unitYen As Integer = 100) As (Entries As IReadOnlyList(Of LedgerEntry), Service As PurchaseService)
        ' One 単勝 order on horse "1" at venue 6, race 11, on sale with five minutes to the
        ' deadline. The service is returned as well so callers can read LastRefusal.
        Dim key As New RaceKey(_clock.Now, 6, 11)
        Dim race As New RaceInfo With {.Key = key, .Deadline = _clock.Now.AddMinutes(5), .TimeKnown = True, .Status = RaceSaleStatus.OnSale}
        Dim order As New BetOrder With {.Race = key, .BetType = BetType.Win, .UnitYen = unitYen}
        order.Combinations.Add("1")
        Dim service As New PurchaseService(New PurchaseSettings(), ledger, assistant, _clock) With {.Audit = audit}
        Return (service.PrepareBatchAsync({order}, race, CancellationToken.None).GetAwaiter().GetResult(), service)
    End Function

    <Fact>
    Public Sub APurchaseWhoseAuditCannotBeWrittenIsNotMade()
        ' A plain file named "blocked" is passed as the audit folder, so every audit write fails.
        ' The service must then refuse before calling the assistant and write no ledger entry.
        Dim blocked = Path.Combine(_dir, "blocked")
        Directory.CreateDirectory(_dir)
        File.WriteAllText(blocked, "")
        Dim assistant As New CountingAssistant()
        Dim ledger As New PurchaseLedger(Path.Combine(_dir, "ledger"))
        Dim result = Buy(New PurchaseAuditLog(blocked, _clock), assistant, ledger)
        Assert.Empty(result.Entries)
        Assert.Equal(0, assistant.Calls)
        Assert.StartsWith("購入の証跡を書けませんでした", result.Service.LastRefusal)
        Assert.Empty(ledger.Entries(_clock.Now))
    End Sub

    <Fact>
    Public Sub ARefusedPurchaseIsAuditedAndAMadeOneIsAuditedBeforeAndAfterUnderOneId()
        Dim assistant As New CountingAssistant()
        Dim audit As New PurchaseAuditLog(Path.Combine(_dir, "audit"), _clock)
        Dim ledger As New PurchaseLedger(Path.Combine(_dir, "ledger"))

        ' 150 yen breaks the 100-yen-unit rule. The refusal is still audited, as
        ' "purchase.blocked" with no purchaseId.
        Dim refused = Buy(audit, assistant, ledger, unitYen:=150)
        Assert.Empty(refused.Entries)
        Assert.Equal("1点の金額が100円単位ではありません（150円）", refused.Service.LastRefusal)

        Dim made = Buy(audit, assistant, ledger)
        Assert.True(made.Entries.Count = 1, made.Service.LastRefusal)
        Assert.Equal(LedgerStatus.Confirmed, made.Entries(0).Status)
        Assert.Equal(1, assistant.Calls)

        Dim records = File.ReadAllLines(Directory.GetFiles(Path.Combine(_dir, "audit"), "Audit_*.jsonl").Single()).Select(Function(l) JsonNode.Parse(l)).ToList()
        ' The records come in order: the refusal first, then request and result sharing one
        ' non-empty purchaseId. After the purchase, CurrentPurchaseId is back to "".
        Assert.Equal({"purchase.blocked", "purchase.request", "purchase.result"}, records.Select(Function(n) n("kind").GetValue(Of String)()))
        Assert.Null(records(0)("purchaseId"))
        Dim id = records(1)("purchaseId").GetValue(Of String)()
        Assert.NotEmpty(id)
        Assert.Equal(id, records(2)("purchaseId").GetValue(Of String)())
        Assert.Equal("", audit.CurrentPurchaseId)
        Assert.True(PurchaseAuditLog.Verify(Path.Combine(_dir, "audit")).Ok)
    End Sub
End Class
