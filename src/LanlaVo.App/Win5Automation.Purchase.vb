' Drives the WIN5 screens through the Playwright page in _page. It reads the target races from the
' WIN5 home screen, and it places a purchase by checking the order amounts, resetting the
' single-page app, entering the full selection and confirming it. When something fails, it saves a
' screenshot, the page HTML and a state note to a debug folder, and adds that folder's path to the
' thrown message.
Imports Microsoft.Playwright
Imports LanlaVo.Core.Purchase

Partial Friend NotInheritable Class Win5Automation

    Private Async Function EnsureHorseButtonsAsync(blockSelector As String) As Task
        Dim anyHorseNoButtonCount As Integer = 0
        Try
            ' If counting fails, the error is swallowed and the count stays 0, so the method goes
            ' on to the capture-and-throw path instead of surfacing a Playwright error.
            anyHorseNoButtonCount = Await _page.Locator(blockSelector & " button.btn-win5").CountAsync().ConfigureAwait(True)
        Catch
        End Try
        If anyHorseNoButtonCount > 0 Then Return
        ' CaptureFailureAsync returns "" when the folder cannot be created, and then the message
        ' leaves out the debug-path line.
        Dim debugDataDirectoryPath = Await CaptureFailureAsync("no_horse_buttons").ConfigureAwait(True)
        Throw New Exception("完全セレクトの馬番のボタンが1つも出ていません ( レースの情報が読み込まれていません )。" &
            If(debugDataDirectoryPath = "", "", Environment.NewLine & "調査用データ: " & debugDataDirectoryPath))
    End Function

    Private Async Function IsVisibleAsync(selector As String) As Task(Of Boolean)
        Try
            Dim locator = _page.Locator(selector)
            Dim count = Await locator.CountAsync().ConfigureAwait(True)
            ' Every match is checked, not only the first, so a hidden first element does not mask
            ' a visible later one; any exception yields False.
            For i = 0 To count - 1
                If Await locator.Nth(i).IsVisibleAsync().ConfigureAwait(True) Then Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ' エラー発生時の調査用データ ( スクリーンショット / HTML / 状態メモ ) を _debugDirectory 配下の Win5Debug へ保存する。
    Private Async Function CaptureFailureAsync(tag As String) As Task(Of String)
        Dim dir As String
        Try
            ' The folder name has a one-second time stamp, so two captures with the same tag in
            ' the same second share a folder and overwrite its files.
            dir = IO.Path.Combine(_debugDirectory, "Win5Debug", $"err_{tag}_{Date.Now:yyyyMMdd_HHmmss}")
            IO.Directory.CreateDirectory(dir)
        Catch
            Return ""
        End Try

        Try
            ' Each file is written inside its own Try, so one failed write does not stop the
            ' others; the folder path is returned even if every write fails.
            Await _page.ScreenshotAsync(New PageScreenshotOptions() With {.Path = IO.Path.Combine(dir, "screen.png"), .FullPage = True}).ConfigureAwait(True)
        Catch
        End Try
        Try
            Dim html = Await _page.ContentAsync().ConfigureAwait(True)
            IO.File.WriteAllText(IO.Path.Combine(dir, "page_main.html"), html, System.Text.Encoding.UTF8)
        Catch
        End Try
        Try
            Dim info = $"captured: {Date.Now:yyyy-MM-dd HH:mm:ss}{Environment.NewLine}tag: {tag}{Environment.NewLine}url: {SafeUrl()}{Environment.NewLine}dryRun: {DryRun}{Environment.NewLine}"
            IO.File.WriteAllText(IO.Path.Combine(dir, "_info.txt"), info, System.Text.Encoding.UTF8)
        Catch
        End Try

        Log($"調査用データを保存しました: {dir}")
        Return dir
    End Function

    ''' <summary>
    ''' WIN5 対象レース一覧を読む ( WIN5 ホームに並ぶ各レースの順序 ・ 場名Rナンバー ・ レース名 ・ 出走頭数 を取り出す )。
    ''' </summary>
    Public Async Function ReadWin5RacesAsync() As Task(Of List(Of IpatWin5Race))
        Log("WIN5 のメニューへ移ります…")
        ' #!/win5/home を読み込む。
        Await NavHashAsync("#!/win5/home", SEL_MENU).ConfigureAwait(True)

        ' The script returns one record per menu block, in page order. leg is the 1-based
        ' position, and horse is the body text of the race-info whose heading contains 出走頭数, or ''
        ' when no heading matches.
        Dim json = Await _page.EvaluateAsync(Of String)("() => {
               const menus = document.querySelectorAll('main.ipat-win5-home .menu-content > .menu');
               const out = [];
               menus.forEach((m, i) => {
                 const g = (s) => { const e = m.querySelector(s); return e ? (e.textContent||'').trim() : ''; };
                 let horse='';
                 m.querySelectorAll('.race-info').forEach(ri => {
                   const h = (ri.querySelector('.race-info-heading')||{}).textContent||'';
                   const b = (ri.querySelector('.race-info-body')||{}).textContent||'';
                   if (h.indexOf('出走頭数') >= 0) horse = b.trim();
                 });
                 out.push({leg:i+1, courseR:g('.race .title'), name:g('.race .name'), horse:horse});
               });
               return JSON.stringify(out);
             }").ConfigureAwait(True)

        Dim races As New List(Of IpatWin5Race)
        ' A blank script result gives an empty list instead of a JSON parse error.
        If String.IsNullOrWhiteSpace(json) Then Return races

        Using doc = System.Text.Json.JsonDocument.Parse(json)
            For Each el In doc.RootElement.EnumerateArray()
                races.Add(New IpatWin5Race() With {
                    .Leg = GetInt(el, "leg"),
                    .CourseR = GetStr(el, "courseR"),
                    .Name = GetStr(el, "name"),
                    .HorseCount = ParseLeadingInt(GetStr(el, "horse"))
                })
            Next
        End Using
        Log($"WIN5 の対象レースを {races.Count} 件読みました: {String.Join(" / ", races.Select(Function(r) r.CourseR))}")
        Return races
    End Function

    Public Async Function PurchaseAsync(order As Win5Order) As Task(Of Win5SubmitResult)
        Dim total = order.TotalYen()
        ' These checks run before any page work. The total must be 1 to 1,000,000 yen inclusive,
        ' and the unit must be a positive multiple of 100, so 50 or 150 is rejected and 200
        ' passes.
        If total <= 0L Then Throw New Exception("合計金額が0円です。買い目・金額を確かめてください。")
        If total > 1000000L Then Throw New Exception(String.Format("合計金額 {0:#,0}円 が1回の投票の上限 ( {1:#,0}円 ) を超えています。", total, 1000000L))
        If order.UnitYen < 100 OrElse order.UnitYen Mod 100 <> 0 Then Throw New Exception(String.Format("1点の金額 {0}円 は100円単位ではありません。", order.UnitYen))

        ' Leftover state is cleared before input, and the returned result comes from the
        ' confirmation step, which runs last.
        Await ResetSpaStateAsync().ConfigureAwait(True)
        Await InputFullAsync(order).ConfigureAwait(True)
        Return Await ConfirmPurchaseAsync(order).ConfigureAwait(True)
    End Function

End Class
