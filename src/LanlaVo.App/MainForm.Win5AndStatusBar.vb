' Connects the main form to the 即PAT browser automation and builds the status bar. BuyWin5Async
' loads credentials, copies the dry-run setting into _ipat, and audits the request before anything
' is bought. It then calls BuyWin5CoreAsync, which runs the purchase, appends ledger rows and log
' lines, and returns the rows so the caller can audit the result. _audit.CurrentPurchaseId holds
' one purchase ID for that whole span and is cleared afterwards. AutoCheckIpatBalance reads the
' purchase limit at most once per form, and only after the monitor's initial load has finished.
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Voting

Partial Friend NotInheritable Class MainForm
    Inherits Form

#Disable Warning CA1416 ' Windows 専用

    Private Async Sub AutoCheckIpatBalance()
        ' Until the initial load completes, the method returns without setting the flag, so a
        ' later call can still run the check.
        If _ipatAutoChecked OrElse Not _monitor.IsInitialLoadComplete Then
            Return
        End If
        ' The flag is set before the remaining checks, so a skip for settings, a busy browser, a
        ' non-today date or no races also counts as the single attempt.
        _ipatAutoChecked = True
        ' 自動でログインを伴う購入限度額の読み取り（即PAT ブラウザ自動操作）を行う
        ' のは「勝馬投票サイトを自動で開く」スイッチに従う。読み取りは裏で行う。
        If Not _settings.Ui.AutoOpenVoteSite OrElse _ipat.IsBusy Then
            Return
        End If
        ' きょうのレースが集まっていない（休日など）なら読む意味がない。
        If _datePicker.Value.Date <> _clock.Now.Date OrElse _monitor.GetVenues().Count = 0 OrElse NextRaceOf(_clock.Now) Is Nothing Then
            Return
        End If
        Dim creds = LoadIpatCredentials(False)
        If creds Is Nothing Then
            Return
        End If
        AppendLog(_clock.Now, "[即PAT] ログインして、購入限度額を読みます（裏でログインし、読んだらブラウザを閉じます。設定で止められます）。")
        SetBalanceText("確認中…", Theme.DimColor)
        ' Only failure changes the balance text here. The IsDisposed check avoids touching a form
        ' that closed during the await.
        Dim limit = Await _ipat.LoginAndReadLimitAsync(creds)
        If Not limit.HasValue AndAlso Not IsDisposed Then
            SetBalanceText("取得失敗", Theme.RedColor)
            AppendLog(_clock.Now, "[注意] [即PAT] 購入限度額を読めませんでした（自動ではやり直しません。「購入可能額」をクリックすると読み直します）。")
        End If
    End Sub

#Enable Warning CA1416

#Disable Warning CA1416 ' Windows 専用

    Private Async Function BuyWin5Async(order As Win5Order) As Task(Of IReadOnlyList(Of Win5LedgerEntry))
        ' 口座情報は購入のつど読む。ここでは即PAT に渡すための「読む」であって、平文の
        ' 暗証番号を持ち続けることにはならない。
        Dim creds = LoadIpatCredentials(True)
        If creds Is Nothing Then
            Return Array.Empty(Of Win5LedgerEntry)()
        End If

        ' The dry-run value is read once and used for the browser, the log, the audit and the
        ' ledger, so all four agree for this purchase.
        Dim dryRun = _settings.Purchase.DryRun
        _ipat.DryRun = dryRun
        AppendLog(_clock.Now, $"[WIN5] {If(dryRun, "動作確認モードで、即PAT の「購入する」の手前まで進めます", "即PAT で購入します")}: {order.Describe()}（{order.Points():#,0}点 × {order.UnitYen:#,0}円 = {order.TotalYen():#,0}円）")

        ' 購入依頼を、買う前に証跡へ残す。追記できなければ買わない。
        _audit.CurrentPurchaseId = Guid.NewGuid().ToString("N")
        Try
            If Not _audit.Write("win5.request", $"WIN5 の購入の依頼: {order.Describe()}（{order.Points():#,0}点 × {order.UnitYen:#,0}円 = {order.TotalYen():#,0}円）",
                New JsonObject From {
                    {"dryRun", dryRun},
                    {"order", Win5OrderJson(order)},
                    {"settings", SettingsAuditJson()}
                }) Then
                ' If the request cannot be audited, a Failed row with no fingerprint is still put
                ' in the ledger and returned, so the caller always gets at least one row.
                Dim refused = Win5LedgerEntry.FromOrder(order, dryRun, LedgerStatus.Failed, _clock.Now, Nothing)
                refused.Message = $"購入の証跡（{_audit.Directory}）を書けなかったので、購入しませんでした。保存先のフォルダーに書き込めるか確かめてください。"
                _win5Ledger.Append(refused)
                AppendLog(_clock.Now, "[注意] [WIN5] " & refused.Message)
                Return New Win5LedgerEntry() {refused}
            End If

            Dim entries = Await BuyWin5CoreAsync(order, creds, dryRun)

            ' 結果を証跡に残す。
            Dim result = New JsonArray()
            For Each entry In entries
                result.Add(New JsonObject From {
                    {"orderId", entry.OrderId},
                    {"races", PurchaseAuditLog.Strings(entry.Races)},
                    {"points", entry.Points},
                    {"unitYen", entry.UnitYen},
                    {"totalYen", entry.TotalYen},
                    {"status", entry.Status.ToString()},
                    {"isDryRun", entry.IsDryRun},
                    {"message", entry.Message}
                })
            Next
            ' The return value of the result write is ignored, because the purchase has already
            ' happened by this point.
            _audit.Write("win5.result", $"WIN5 の購入の結果: {String.Join(" / ", entries.Select(Function(e) $"{e.Status} {e.TotalYen:#,0}円 {e.Message}"))}",
                New JsonObject From {{"entries", result}})
            Return entries
        Finally
            ' Clearing the ID in Finally keeps later audit writes from being tagged with this
            ' purchase, even when an exception is thrown.
            _audit.CurrentPurchaseId = ""
        End Try
    End Function

    Private Async Function BuyWin5CoreAsync(order As Win5Order, creds As IpatCredentials, dryRun As Boolean) As Task(Of List(Of Win5LedgerEntry))
        Dim purchase = Await _ipat.RunWin5PurchaseAsync(order, creds, Me)
        Dim executedAt = _clock.Now

        ' 台帳に残す（失敗も証跡）。
        ' 購入できなかった（即PAT が開けなかったなど）ときも「失敗」行を残す。
        Dim entries As New List(Of Win5LedgerEntry)
        ' An aborted run, or one with no parts, becomes a single Failed row for the whole order.
        ' If no error text is given, it uses a default message.
        If purchase.Aborted OrElse purchase.Parts.Count = 0 Then
            Dim refused = Win5LedgerEntry.FromOrder(order, dryRun, LedgerStatus.Failed, executedAt, Nothing)
            refused.Message = If(purchase.FirstError = "", "購入しませんでした。", purchase.FirstError)
            _win5Ledger.Append(refused)
            entries.Add(refused)
        Else
            For Each part In purchase.Parts
                ' Each part gets its own row with the parent order's fingerprint, so split parts
                ' can be traced back to one order. Dry-run is inferred from the part's status.
                Dim partEntry = Win5LedgerEntry.FromOrder(part.Order, part.Status = LedgerStatus.DryRun, part.Status, executedAt,
                    order.Fingerprint)
                partEntry.Message = part.Detail
                _win5Ledger.Append(partEntry)
                entries.Add(partEntry)
            Next
        End If

        ' 現場（開いたブラウザ）で見ている人もいるので、ログにも残す。
        For Each entry In entries
            ' Any status other than DryRun or Failed is logged as sent but needing confirmation.
            Dim statusText = If(entry.Status = LedgerStatus.DryRun, "動作確認",
                If(entry.Status = LedgerStatus.Failed, "[注意] 失敗", "送信済み（要確認）"))
            AppendLog(executedAt, $"[WIN5] {statusText}: {entry.Points:#,0}点 {entry.TotalYen:#,0}円 {entry.Message}")
        Next
        Return entries
    End Function

#Enable Warning CA1416

#Disable Warning CA1416 ' Windows 専用

    Private Async Sub OpenIpatVisible()
        Dim creds = LoadIpatCredentials(True)
        If creds Is Nothing Then
            Return
        End If

        AppendLog(_clock.Now, "[即PAT] ログインして、ブラウザで開きます…")
        Dim opened = Await _ipat.OpenVisibleAsync(creds)
        If Not opened AndAlso Not IsDisposed Then
            AppendLog(_clock.Now, "[注意] [即PAT] 即PAT を開けませんでした（ログイン情報・即PAT の受付時間を確かめてください）。")
        End If
    End Sub

#Enable Warning CA1416

    Private Function BuildStatusBar() As Control
        Dim strip As New StatusStrip() With {
            .BackColor = Theme.PanelColor,
            .ForeColor = Theme.DimColor,
            .SizingGrip = False
        }
        ' The three labels share colour and margins. The version label gets mirrored margins
        ' below.
        For Each item In {_statusRequests, _statusClock, _statusLog}
            item.ForeColor = Theme.DimColor
            item.Margin = New Padding(8, 3, 16, 2)
        Next
        ' With Spring set, the log label takes the leftover width, which pushes the version label
        ' to the right end.
        _statusLog.Spring = True
        _statusLog.TextAlign = ContentAlignment.MiddleLeft
        _statusLog.ToolTipText = $"クリックでログを開きます（保存先: {_settings.LogDirectory}）"
        AddHandler _statusLog.Click, Sub(s, e) ShowLogWindow()

        ' 現在のバージョン表示。クリックで新しいバージョンの確認を始める。
        _statusVersion.ForeColor = Theme.DimColor
        _statusVersion.Margin = New Padding(16, 3, 8, 2)
        _statusVersion.ToolTipText = "クリックで新しいバージョンを確認・更新"
        ' The handler is an Async Sub, so exceptions from the version check are not returned to
        ' the caller.
        AddHandler _statusVersion.Click, Async Sub(s, e) Await OnVersionClickedAsync()

        strip.ShowItemToolTips = True
        strip.Items.AddRange(New ToolStripItem() {_statusRequests, _statusClock, _statusLog, _statusVersion})
        Return strip
    End Function

End Class
