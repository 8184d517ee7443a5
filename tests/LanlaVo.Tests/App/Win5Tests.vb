Imports System.Reflection
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Voting

''' <summary>
''' WIN5 through the main window, begun behind the licence check as Program does it: the toolbar's
''' WIN5 opens the window for the JRA stand-in's five legs, and 即PATで購入する buys on the IPAT
''' stand-in (TestHosts) with headless chromium. Every message box is answered OK / Yes.
''' </summary>
<Collection(WinForms.Collection)>
Public Class Win5Tests

    Public Sub New()
        TestHosts.EnsureStarted()
    End Sub

    Private Shared ReadOnly LimitFile As String = Path.Combine(TestHosts.StubDataDirectory, "ipat-limit.txt")

    <Fact>
    Public Sub Win5IsPickedCheckedBoughtRecordedGuardedTriedAndRefusedOverTheLimit()
        Dim settings = SettingsStore.Load()
        Dim was = (settings.Purchase.DryRun, settings.Ui.AutoOpenVoteSite)
        settings.Purchase.DryRun = False
        ' No login of its own at start-up, which would make the purchase wait its turn.
        settings.Ui.AutoOpenVoteSite = False
        SettingsStore.Save(settings)
        Dim store As New IpatCredentialStore()
        store.Save(New IpatCredentials With {.InetId = "WIN5TEST", .SubscriberNo = "12345678", .Pin = "1234", .ParsNo = "5678"})
        File.WriteAllText(LimitFile, "100000")
        Try
            RunSta(AddressOf FollowTheJob, 400)
        Finally
            File.WriteAllText(LimitFile, "100000")
            store.Delete()
            settings = SettingsStore.Load()
            settings.Purchase.DryRun = was.Item1
            settings.Ui.AutoOpenVoteSite = was.Item2
            SettingsStore.Save(settings)
        End Try
    End Sub

    Private Sub FollowTheJob()
        Dim form = ShowMainForm()
        Using boxes As New MessageBoxAnswers()
            Try
                ' The day's races may still be loading, which WIN5 answers with a message box.
                PumpUntil(Function()
                              If OpenForm(Of Win5Form)() Is Nothing Then ControlWithText(Of ToolButton)(form, "WIN5").PerformClick()
                              Return OpenForm(Of Win5Form)() IsNot Nothing
                          End Function, "the WIN5 window", 60)
                Dim w5 = OpenForm(Of Win5Form)()
                Dim legs = Controls(Of FlowLayoutPanel)(w5).Where(Function(p) p.Controls.OfType(Of Button)().Any(Function(b) b.Text = "全")).ToList()
                Assert.Equal(5, legs.Count)
                Dim numbers = Function(leg As Integer) legs(leg).Controls.OfType(Of CheckBox)().Where(Function(c) c.Enabled).ToList()
                Dim number = Function(leg As Integer, n As Integer) legs(leg).Controls.OfType(Of CheckBox)().Single(Function(c) c.Text = CStr(n))
                Dim problems = Function() String.Join(vbLf, Controls(Of Label)(w5).Where(Function(l) l.Text.StartsWith("・")).Select(Function(l) l.Text))
                Dim ledgerLine = Controls(Of Label)(w5).Single(Function(l) l.Text.StartsWith("今日の WIN5 の購入記録"))
                Dim place = ControlWithText(Of Button)(w5, "即PATで購入する")
                Dim unit = Controls(Of ComboBox)(w5).Single()
                Dim tips = DirectCast(GetType(Win5Form).GetField("_toolTip", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w5), ToolTip)
                ' A leg's horses (names, odds, scratchings) come with its win odds, read while the window
                ' is open and only once the JRA site sells that race; the first leg is on sale.
                Dim info = legs(0).Parent.Controls.OfType(Of Label)().Last()
                PumpUntil(Function() info.Text.StartsWith("単勝の人気"), "the first leg's win odds", 60)
                ' In the other legs a horse that runs, as the race card (the stand-in's day) has it.
                Dim runners = LanlaVo.Stubs.JraSite.Win5Legs(LanlaVo.Stubs.JraSite.JstNow().Date).
                    Select(Function(r) r.Horses.Where(Function(h) Not h.Scratched).Select(Function(h) h.Number).ToList()).ToList()

                ' Picks: 「全」 in leg 1, one horse in legs 2 to 5; the guard names what is missing.
                numbers(0)(0).Checked = True
                Assert.Contains("・2レース目（", problems())
                Assert.Contains("の馬を選んでください", problems())
                Assert.False(place.Enabled)
                Dim all = legs(0).Controls.OfType(Of Button)().Single()
                Assert.Equal("出走する馬すべてを選びます。取消・除外の馬は除きます（もう一度押すと外します）", tips.GetToolTip(all))
                all.PerformClick()
                Assert.All(legs(0).Controls.OfType(Of CheckBox)(), Sub(c) Assert.Equal(c.Enabled, c.Checked))
                Assert.Matches($"^{numbers(0)(0).Text} \S+　単勝 ", tips.GetToolTip(numbers(0)(0)))
                Assert.All(legs(0).Controls.OfType(Of CheckBox)().Where(Function(c) Not c.Enabled), Sub(c) Assert.EndsWith("）", tips.GetToolTip(c)))
                For leg = 1 To 4 : number(leg, runners(leg)(0)).Checked = True : Next
                unit.Text = "150"
                Assert.Contains("・1点の金額が100円単位ではありません（150円）", problems())
                Assert.False(place.Enabled)
                ' Mono raises no TextChanged for the item already selected; the window's own timer
                ' checks the guard again every second.
                unit.Text = "100"
                PumpUntil(Function() problems() = "", "the unit back at 100 yen", 5)
                Assert.True(place.Enabled)

                Dim picks = legs.Select(Function(l) l.Controls.OfType(Of CheckBox)().Where(Function(c) c.Checked).Select(Function(c) CInt(c.Text)).ToList()).ToList()
                Dim points = picks.Aggregate(1L, Function(p, l) p * l.Count)
                Dim bought = IpatRun.StubLines("ipat-purchases.jsonl").Count
                Dim buy = Sub(what As String)
                              Dim answered = boxes.Seen.Count
                              place.PerformClick()
                              ' The confirmation, then the report once the purchase has come back.
                              PumpUntil(Function() boxes.Seen.Count >= answered + 2, what, 150)
                          End Sub

                ' Bought: the stand-in logs the combinations, points and yen; the ledger has them as sent.
                buy("the WIN5 purchase")
                Dim logged = IpatRun.StubLines("ipat-purchases.jsonl").Last()
                Assert.Equal(bought + 1, IpatRun.StubLines("ipat-purchases.jsonl").Count)
                Assert.Equal("WIN5", CStr(logged("betType")))
                Assert.Equal(picks.Select(Function(l) String.Join(",", l)), logged("combinations").AsArray().Select(Function(c) CStr(c)))
                Assert.Equal(points, CLng(logged("points")))
                Assert.Equal(points * 100, CLng(logged("yen")))
                Dim ledgerPath = ledgerLine.Text.Substring(ledgerLine.Text.IndexOf("記録先: ", StringComparison.Ordinal) + 5)
                Dim ledger As New Win5Ledger(Path.GetDirectoryName(ledgerPath))
                Dim day = Date.ParseExact(Path.GetFileNameWithoutExtension(ledgerPath).Substring(5), "yyyyMMdd", Nothing)
                Dim entry = ledger.Entries(day).Last()
                Assert.Equal(LedgerStatus.Unknown, entry.Status)
                Assert.Equal(picks, entry.Horses)
                Assert.Equal(points, entry.Points)
                Assert.Equal(points * 100, entry.TotalYen)
                Assert.Contains($"購入・要確認 1件 計 {points * 100:#,0}円", ledgerLine.Text)
                ' A sent purchase clears the picks.
                Assert.DoesNotContain(legs.SelectMany(Function(l) l.Controls.OfType(Of CheckBox)()), Function(c) c.Checked)

                ' The same selection again is caught by the duplicate guard.
                For leg = 0 To 4
                    For Each c In legs(leg).Controls.OfType(Of CheckBox)()
                        c.Checked = picks(leg).Contains(CInt(c.Text))
                    Next
                Next
                Assert.Contains("・同じ WIN5 の買い目を、今日すでに購入しています", problems())
                Assert.False(place.Enabled)

                ' Over the stand-in's limit: refused with its message, recorded as failed, nothing bought.
                number(1, runners(1)(1)).Checked = True
                File.WriteAllText(LimitFile, "100")
                buy("the refusal over the limit")
                entry = ledger.Entries(day).Last()
                Assert.Equal(LedgerStatus.Failed, entry.Status)
                Assert.Contains("購入限度額を超えているため購入できません。購入可能金額は 100円 です", entry.Message)
                Assert.Contains(boxes.Seen, Function(t) t.Contains("購入可能金額は 100円 です"))
                Assert.Equal(bought + 1, IpatRun.StubLines("ipat-purchases.jsonl").Count)
                File.WriteAllText(LimitFile, "100000")

                ' 動作確認モード (set in the settings window) stops before 購入する and buys nothing.
                DriveDialog(Of SettingsForm)(
                    Sub() ControlWithText(Of ToolButton)(form, "設定").PerformClick(),
                    Function(dialog)
                        Controls(Of CheckBox)(dialog).Single(Function(c) c.Text.StartsWith("動作確認モード")).Checked = True
                        ControlWithText(Of Button)(dialog, "OK").PerformClick()
                        Return True
                    End Function)
                buy("the WIN5 dry run")
                entry = ledger.Entries(day).Last()
                Assert.Equal(LedgerStatus.DryRun, entry.Status)
                Assert.True(entry.IsDryRun)
                Assert.Contains("「購入する」の手前で止めました", entry.Message)
                Assert.Equal(bought + 1, IpatRun.StubLines("ipat-purchases.jsonl").Count)
                Assert.Contains($"購入・要確認 1件 計 {points * 100:#,0}円", ledgerLine.Text)
                ' Neither the refusal nor the dry run counts as bought: the same picks may still be bought.
                Assert.Equal("", problems())
                Assert.True(place.Enabled)
            Finally
                CloseMainForm(form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Answers every message box the program shows with OK or Yes and keeps what each said
    ''' (Mono's message box is a form of its own with real buttons).
    ''' </summary>
    Private NotInheritable Class MessageBoxAnswers
        Implements IDisposable

        Public ReadOnly Seen As New List(Of String)
        Private ReadOnly _answered As New HashSet(Of Form)
        Private ReadOnly _timer As New Windows.Forms.Timer With {.Interval = 100}

        Public Sub New()
            AddHandler _timer.Tick, Sub() Answer()
            _timer.Start()
        End Sub

        Private Sub Answer()
            For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm" AndAlso _answered.Add(f)).ToList()
                Dim text = box.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance).
                    Where(Function(f) f.FieldType Is GetType(String)).Select(Function(f) CStr(f.GetValue(box))).FirstOrDefault(Function(t) Not String.IsNullOrEmpty(t))
                Seen.Add(If(text, box.Text))
                Controls(Of Button)(box).First(Function(b) b.Text = "OK" OrElse b.Text = "Yes").PerformClick()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _timer.Dispose()
        End Sub
    End Class
End Class
