Imports System.Reflection
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Strategies

''' <summary>
''' The program's windows under Mono and Xvfb, begun behind the licence check the way Program does
''' it (New MainForm, then shown on an STA thread), with no race data: the JRA address is a closed
''' port.
''' </summary>
<Collection(WinForms.Collection)>
Public Class MainWindowTests

    ''' <summary>
    ''' Each test first starts the shared test hosts, so the relay address and the race data exist
    ''' before any window or settings store is touched.
    ''' </summary>
    Public Sub New()
        TestHosts.EnsureStarted()
    End Sub

    <Fact>
    Public Sub MainWindowShowsItsPartsAndClosesWithNoExceptionLogged()
        ' The log length is taken before the window opens, so the checks after RunSta read only
        ' the lines this test's window wrote.
        Dim logFrom = AppLogLength()
        RunSta(Sub()
                   Dim form = ShowMainForm()
                   Try
                       ' Each toolbar button is looked up by its caption, and the caption is
                       ' passed as the assertion message, so a failure names the missing button.
                       For Each caption In {"馬券を買う", "WIN5", "自動購入", "ライブ中継", "ログ", "設定", "ライセンス", "ヘルプ"}
                           Assert.True(ControlWithText(Of ToolButton)(form, caption).Visible, caption)
                       Next
                       ' Single fails on zero or on more than one match, so these lookups also
                       ' check that no panel is missing or duplicated in the layout.
                       Dim races = Controls(Of RaceListView)(form).Single()
                       Dim odds = Controls(Of OddsGrid)(form).Single()
                       Assert.True(races.Visible)
                       Assert.True(Controls(Of HorseTable)(form).Single().Visible)
                       Assert.True(odds.Visible)
                       Dim status = Controls(Of StatusStrip)(form).Single()
                       Assert.True(status.Visible)

                       ' The monitor has read the day from the JRA stand-in (TestHosts) and the list shows it.
                       PumpUntil(Function() races.RaceAt(New Drawing.Point(10, 10)) IsNot Nothing, "a race in the race list")
                       ' The bets panel (its grid, or its empty note when no bet is in the ledger) and the auto panel's grid.
                       Dim grids = Controls(Of DataGridView)(form).ToList()
                       Assert.True(ControlWithText(Of Label)(form, "今日の買い目").Visible)
                       ' Either state of the bets panel passes: a visible grid with a "combos"
                       ' column when the ledger has bets, or the visible empty-note label when it
                       ' has none. The test therefore holds whatever the ledger contains.
                       Assert.True(grids.Any(Function(g) g.Columns.Contains("combos") AndAlso g.Visible) OrElse
                                   Controls(Of Label)(form).Any(Function(l) l.Visible AndAlso l.Text.StartsWith("まだ買い目はありません。")))
                       ' The auto panel's grid is told apart from the bets grid by its "mode"
                       ' column.
                       Assert.Contains(grids, Function(g) g.Columns.Contains("mode") AndAlso g.Visible)
                   Finally
                       ' Closing in Finally means a failed assertion still closes the form before
                       ' RunSta returns.
                       CloseMainForm(form)
                   End Try
               End Sub)

        ' The log is read after RunSta returns, so it also holds the line that closing the form
        ' writes (the odds monitor stopped message).
        Dim lines = AppLogSince(logFrom)
        Assert.Contains(lines, Function(l) l.Contains("を起動しました。"))
        Assert.Contains(lines, Function(l) l.Contains("オッズ監視を停止しました。"))
        ' Without WebView2 (Mono) the live panel's notice is the one warning allowed.
        Assert.DoesNotContain(lines, Function(l) l.Contains("[注意]") AndAlso Not l.Contains("WebView2 ランタイムが見つからない"))
    End Sub

    <Fact>
    Public Sub LogWindowOpensFromTheToolbarAndFromTheStatusBarText()
        RunSta(Sub()
                   Dim form = ShowMainForm()
                   Try
                       ControlWithText(Of ToolButton)(form, "ログ").PerformClick()
                       ' The NotNull check on the next line is what fails if the toolbar click
                       ' opened no log window.
                       Dim log = OpenForm(Of LogWindow)()
                       Assert.NotNull(log)
                       ' The single text box already holds the start-up line when the window
                       ' opens, so the window is filled from the existing log and not only from
                       ' lines written later.
                       Assert.Contains("を起動しました。", Controls(Of TextBox)(log).Single().Text)
                       log.Close()
                       ' Close only begins the close; pumping until IsDisposed lets it finish, so
                       ' the log window found after the second click is not this one.
                       PumpUntil(Function() log.IsDisposed, "the log window to close")

                       ' The clickable status text is the one label with Spring set, the label
                       ' stretched to fill the strip; Single fails if the strip gains a second
                       ' spring label.
                       Dim statusText = Controls(Of StatusStrip)(form).Single().Items.OfType(Of ToolStripStatusLabel)().Single(Function(i) i.Spring)
                       statusText.PerformClick()
                       log = OpenForm(Of LogWindow)()
                       Assert.NotNull(log)
                       ' A line logged while it is open (opening the live window logs one) is added to it.
                       Dim box = Controls(Of TextBox)(log).Single()
                       ' Opening the live window writes a log line while the log window is open;
                       ' waiting for that line in the box proves new lines are appended to a
                       ' window that is already open.
                       ControlWithText(Of ToolButton)(form, "ライブ中継").PerformClick()
                       PumpUntil(Function() box.Text.Contains("を別のウィンドウで開きました。"), "the new line in the open log window")
                   Finally
                       CloseMainForm(form)
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub SettingChangedInTheSettingsWindowIsSavedForTheNextStart()
        ' Picks a value different from the stored one (42, or 43 if 42 is already saved), so the
        ' assertions can only pass if the dialog really wrote it.
        Dim wanted = If(SettingsStore.Load().Monitor.WatchWindowMinutes = 42, 43, 42)
        RunSta(Sub()
                   Dim form = ShowMainForm()
                   Try
                       DriveDialog(Of SettingsForm)(
                           Sub() ControlWithText(Of ToolButton)(form, "設定").PerformClick(),
                           Function(dialog)
                               ' The number box is the control added after its caption.
                               Dim caption = ControlWithText(Of Label)(dialog, "締切の何分前から自動で取得するか")
                               Dim table = caption.Parent
                               ' The number box is found by position, as the child right after the
                               ' caption in the caption's parent, so reordering that layout breaks
                               ' this cast.
                               DirectCast(table.Controls(table.Controls.GetChildIndex(caption) + 1), NumericUpDown).Value = wanted
                               ControlWithText(Of Button)(dialog, "OK").PerformClick()
                               Return True
                           End Function)
                       ' Saved by OK, before the main window closes.
                       Assert.Equal(wanted, SettingsStore.Load().Monitor.WatchWindowMinutes)
                   Finally
                       CloseMainForm(form)
                   End Try
               End Sub)
        ' Checked again after the main window has closed, so closing does not write the older
        ' settings back over the value that OK saved.
        Assert.Equal(wanted, SettingsStore.Load().Monitor.WatchWindowMinutes)
    End Sub

    <Fact>
    Public Sub HelpWindowNamesTheProductAndOffersItsLinks()
        ' The product name comes from MainForm's assembly attribute, so the test follows whatever
        ' name the build sets.
        Dim product = GetType(MainForm).Assembly.GetCustomAttribute(Of AssemblyProductAttribute)().Product
        RunSta(Sub()
                   Dim form = ShowMainForm()
                   Try
                       DriveDialog(Of HelpForm)(
                           Sub() ControlWithText(Of ToolButton)(form, "ヘルプ").PerformClick(),
                           Function(help)
                               Assert.Contains(product, help.Text)
                               Dim texts = Controls(Of Label)(help).Select(Function(l) l.Text).ToList()
                               Assert.StartsWith(product, texts(0))
                               ' Both contact lines must appear in one label: a mail address after
                               ' "メール: " and an https address after "ホームページ: ".
                               Assert.Contains(texts, Function(t) Regex.IsMatch(t, "メール: \S+@\S+") AndAlso Regex.IsMatch(t, "ホームページ: https://\S+"))
                               Assert.True(ControlWithText(Of Button)(help, "ホームページを開く").Visible)
                               Assert.True(ControlWithText(Of Button)(help, "メールで問い合わせる").Visible)
                               Return True
                           End Function)
                   Finally
                       CloseMainForm(form)
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub LicenceWindowFromTheToolbarRefusesAKeyWhileItsServerIsUnreachable()
        RunSta(Sub()
                   Dim form = ShowMainForm()
                   Try
                       ' The callback is written to run more than once, and asked carries state
                       ' between runs. The first run types the key, clicks the check button and
                       ' returns False.
                       Dim asked = False
                       DriveDialog(Of LicenseForm)(
                           Sub() ControlWithText(Of ToolButton)(form, "ライセンス").PerformClick(),
                           Function(dialog)
                               Dim check = ControlWithText(Of Button)(dialog, "確認する")
                               If Not asked Then
                                   Controls(Of TextBox)(dialog).Single().Text = "OEH-TEST-TEST-TEST-TEST"
                                   check.PerformClick()
                                   asked = True
                                   Return False
                               End If
                               Dim texts = Controls(Of Label)(dialog).Select(Function(l) l.Text).ToList()
                               ' Later runs return False until the check button is enabled again
                               ' and the server error text is shown; only then is the refusal text
                               ' asserted.
                               If Not check.Enabled OrElse Not texts.Any(Function(t) t.Contains("ライセンスのサーバーと通信できませんでした")) Then Return False
                               Assert.Contains("このPCでは、まだお使いいただけません", texts)
                               Return True
                           End Function, 60)
                       ' After the refused key, the licence is still not allowed and the main
                       ' window is still open, so a failed check neither unlocks the program nor
                       ' shuts it.
                       Assert.False(LicenseManager.Current.Allowed)
                       Assert.False(form.IsDisposed)
                   Finally
                       CloseMainForm(form)
                   End Try
               End Sub)
    End Sub

    <Fact>
    Public Sub LiveCheckboxShowsTheNoRuntimeGuidanceUnderMono()
        Dim settings = SettingsStore.Load()
        ' AutoLive is saved as off before the window opens, so the live panel starts hidden and
        ' only the checkbox tick below shows it.
        settings.Ui.AutoLive = False
        SettingsStore.Save(settings)
        Dim logFrom = AppLogLength()
        RunSta(Sub()
                   Dim form = ShowMainForm()
                   Try
                       Dim live = Controls(Of LivePanel)(form).Single()
                       Assert.False(live.Visible)
                       ' Setting Checked in code raises the change handler, just as a user's tick
                       ' would.
                       ControlWithText(Of CheckBox)(form, "ライブ映像（グリーンチャンネル）を表示").Checked = True
                       PumpUntil(Function() Controls(Of Label)(live).Any(Function(l) l.Visible AndAlso l.Text.Contains("WebView2 ランタイム（Edge）がないため")),
                                 "the no-runtime guidance in the live panel")
                       Assert.True(live.Visible)
                   Finally
                       CloseMainForm(form)
                   End Try
               End Sub)
        Dim lines = AppLogSince(logFrom)
        ' Without the runtime, a notice is logged instead of the error for a live picture that
        ' could not be shown.
        Assert.Contains(lines, Function(l) l.Contains("[注意] WebView2 ランタイムが見つからない"))
        Assert.DoesNotContain(lines, Function(l) l.Contains("ライブ映像を表示できませんでした"))
        ' Ticking the box also saves AutoLive as on, so the choice carries over to the next start.
        Assert.True(SettingsStore.Load().Ui.AutoLive)
    End Sub

    <Fact>
    Public Sub StrategyScreenWithASavedStrategyClosesWithoutErrorAndOpensAgain()
        RunSta(Sub()
                   Using w As New MainWindow()
                       ' The store is taken from the window's own private field, so the saved
                       ' strategy goes where the strategy screen reads from.
                       Dim store = w.Field(Of StrategyStore)("_strategyStore")
                       Dim s = StrategyJobsTests.QuinellaTop2("閉じる確認の買い方")
                       store.Save(s, Date.Now)
                       Try
                           Dim button = ControlWithText(Of ToolButton)(w.Form, "自動購入")
                           button.PerformClick()
                           Dim first = OpenForm(Of StrategyForm)()
                           Dim grid = w.Field(Of DataGridView)("_grid", first)
                           ' Waiting for one selected row puts the screen in the state the test
                           ' needs: a row is selected when the close disposes the list.
                           PumpUntil(Function() grid.SelectedRows.Count = 1, "the saved strategy selected in the list")
                           ' Closing disposes the list while a row is selected; the detail is not drawn again.
                           first.Close()
                           PumpUntil(Function() first.IsDisposed, "the strategy screen to close")
                           button.PerformClick()
                           Dim second = OpenForm(Of StrategyForm)()
                           Assert.NotNull(second)
                           ' NotSame shows that the second click builds a new screen instead of
                           ' reusing the disposed one.
                           Assert.NotSame(first, second)
                       Finally
                           ' Deleting in Finally removes the test strategy from the window's store
                           ' even when an assertion fails.
                           store.Delete(s)
                       End Try
                   End Using
               End Sub)
    End Sub
End Class
