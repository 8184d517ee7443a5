' Buys a WIN5 order through 即PAT. The order is split into parts, the user logs in, the WIN5 menu
' is checked against the order, and then the parts are bought one by one until one fails. Each
' part's outcome goes into the returned result, a progress window and the audit log. The shared
' _purchasing flag blocks overlapping runs and is always cleared at the end. The login session is
' cleaned up afterwards only if the browser was not already in a reusable state.
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Voting

Partial Friend NotInheritable Class IpatSession

    ''' <summary>WIN5 を上限ごとに分割して即PATで購入する ( ログイン → 即PATホーム →
    ''' WIN5 のメニュー確認 → 分割分を順に購入 → 購入限度額更新 → 必要ならログインの後始末 )。</summary>
    Public Async Function RunWin5PurchaseAsync(order As Win5Order,
                                               creds As IpatCredentials,
                                               owner As IWin32Window) As Task(Of Win5PurchaseResult)
        Dim r As New Win5PurchaseResult
        r.WasDryRun = DryRun
        ' A login or purchase already in progress aborts the request before any state changes, so
        ' _purchasing is left untouched.
        If _purchasing OrElse _loginBusy Then
            r.Aborted = True
            r.FirstError = "即PAT のログイン・購入の処理中です。終わってから、もう一度押してください。"
            Return r
        End If
        Dim targets As List(Of Win5Order)
        Try
            ' Any exception from splitting becomes an aborted result carrying the exception
            ' message, and nothing is bought.
            targets = order.SplitForLimits()
        Catch ex As Exception
            r.Aborted = True
            r.FirstError = ex.Message
            Return r
        End Try
        ' The flag is set only after validation, and the outer Finally clears it on every exit
        ' path that follows.
        _purchasing = True
        Dim doProgress As FormPurchaseProgress = Nothing
        ' This is captured before login, so a page that was healthy beforehand is kept open rather
        ' than cleaned up on either exit path.
        Dim browserReusable = _headed AndAlso IsPageHealthy()

        Try
            doProgress = New FormPurchaseProgress()
            Try
                ' A failure to show the window owned by the given form is ignored, and the
                ' purchase still runs with the window unshown.
                doProgress.Show(owner)
            Catch
            End Try
            doProgress.ShowPreparing($"WIN5 {order.Points():#,0}点 {order.TotalYen():#,0}円" &
                                     If(DryRun, " ※動作確認モード", ""))
            doProgress.BeginPurchase(targets.Count)
            Log($"WIN5 開始: {order.Describe()} / {order.Points():#,0}点 × {order.UnitYen:#,0}円")

            doProgress.AppendLog("JRA へログイン開始...")
            If Not Await EnsureLoggedInAsync(creds).ConfigureAwait(True) Then
                r.Aborted = True
                r.FirstError = "JRA へのログインに失敗しました。即PAT のログイン情報 ( INET-ID・加入者番号・暗証番号・P-ARS番号 ) を確かめてください。"
                doProgress.ShowError(r.FirstError)
                AuditWrite("ipat.login", "即PAT にログインできませんでした ( WIN5 )。購入していません。", Nothing)
                ' A failed login still tears down the session unless the browser was reusable.
                ' Cleanup errors are swallowed so the abort result is always returned.
                If Not browserReusable Then
                    Try
                        Await CleanupLoginSessionAsync("WIN5").ConfigureAwait(True)
                    Catch
                    End Try
                End If
                Return r
            End If
            doProgress.AppendLog("ログイン成功")
            AuditWrite("ipat.login", "即PAT にログインしました ( WIN5 )。", New JsonObject From {{"dryRun", DryRun}, {"parts", targets.Count}})

            Await GoBetHomeAsync().ConfigureAwait(True)
            ' Races are read only from the bet home page, with any leftover cart-discard prompt
            ' dismissed first.
            Await DismissDiscardCartModalIfAnyAsync().ConfigureAwait(True)

            Dim w As New Win5Automation(_page, AddressOf Log, DebugDirectory) With {
                .DryRun = DryRun,
                .EvidenceSink = AddressOf CaptureEvidenceAsync
            }
            Dim guard As String
            Try
                ' A non-empty guard message means the menu does not match the order. A menu that
                ' cannot be read is turned into a guard message, so both cases abort without
                ' buying.
                guard = CheckWin5Targets(order, Await w.ReadWin5RacesAsync().ConfigureAwait(True))
            Catch ex As Exception
                guard = $"即PAT の WIN5 のメニューを読めませんでした ( 発売時間外の可能性があります )。{Environment.NewLine}{ex.Message}"
            End Try
            If guard <> "" Then
                r.Aborted = True
                r.FirstError = guard
                doProgress.ShowError(guard)
            Else
                For i = 0 To targets.Count - 1
                    Dim p = targets(i)
                    doProgress.UpdateCurrentItem($"WIN5{If(targets.Count > 1, $" ( {i + 1}/{targets.Count} )", "")}",
                                                 p.Describe(), $"{p.TotalYen():N0}円 ( {p.Points():N0}点 )")
                    doProgress.AppendLog($"WIN5 {p.CountsText()} = {p.Points():N0}点 × {p.UnitYen:N0}円 実行中...")
                    Dim status As LedgerStatus
                    Dim msg As String
                    Try
                        ' A result that is neither dry-run nor failed is recorded as Unknown,
                        ' meaning it was sent but not confirmed.
                        Dim res = Await w.PurchaseAsync(p).ConfigureAwait(True)
                        ' DryRun is tested first, so a dry-run result is never recorded as Failed
                        ' or Unknown.
                        status = If(res.DryRun, LedgerStatus.DryRun, If(res.Failed, LedgerStatus.Failed, LedgerStatus.Unknown))
                        msg = res.Message
                    Catch ex As Exception
                        status = LedgerStatus.Failed
                        msg = ex.Message
                    End Try
                    r.Parts.Add((p, status, msg))
                    doProgress.AppendLog($"WIN5 → {If(status = LedgerStatus.Failed, "失敗: ", "")}{msg}", status = LedgerStatus.Failed)
                    AuditWrite("ipat.win5.part", $"WIN5 {p.Describe()}: {status} {msg}", New JsonObject From {{"status", status.ToString()}, {"message", msg}, {"points", p.Points()}, {"totalYen", p.TotalYen()}})
                    doProgress.AdvanceProgress()

                    If status = LedgerStatus.Failed Then
                        ' Only the first failure's message is kept as FirstError.
                        If r.FirstError = "" Then r.FirstError = msg
                        ' 残りの分は投票していないものとして記録する
                        For j = i + 1 To targets.Count - 1
                            ' Remaining parts are recorded as Failed, so Parts always has one
                            ' entry per target.
                            r.Parts.Add((targets(j), LedgerStatus.Failed, "前の回で止まったため、投票していません。"))
                        Next
                        Exit For
                    End If
                Next

                ' The count includes parts that were never sent. For 3 parts where the second
                ' fails, Parts is Unknown, Failed, Failed, so failCount is 2 and the partial
                ' message reports 1 sent and 2 failed or unsent.
                Dim failCount = r.Parts.AsEnumerable().Count(Function(p) p.Item2 = LedgerStatus.Failed)
                If failCount = 0 Then
                    doProgress.ShowSuccess(If(DryRun, "WIN5 の動作確認が終わりました ( 購入していません )", "WIN5 の「購入する」を送りました。即PAT の投票履歴で確かめてください"))
                    doProgress.AutoCloseAfter(ProgressAutoCloseSeconds)
                ElseIf failCount = r.Parts.Count Then
                    doProgress.ShowError($"WIN5 を購入できませんでした{Environment.NewLine}{r.FirstError}")
                Else
                    doProgress.ShowPartial($"WIN5: 送信 {r.Parts.Count - failCount} 回 / 失敗・未投票 {failCount} 回")
                End If
                ' 送信できた分があれば購入限度額を読み直す
                If r.Parts.Any(Function(p) p.Item2 = LedgerStatus.Unknown) Then
                    Try
                        doProgress.AppendLog("購入限度額を更新しています…")
                        Await GoBetHomeAsync().ConfigureAwait(True)
                        Await DismissDiscardCartModalIfAnyAsync().ConfigureAwait(True)
                        Await CheckPurchaseLimitAsync().ConfigureAwait(True)
                    Catch ex As Exception
                        Log("購入後の限度額更新エラー: " & ex.Message)
                    End Try
                End If
            End If
            If Not browserReusable Then
                Try
                    Await CleanupLoginSessionAsync("WIN5").ConfigureAwait(True)
                Catch
                End Try
            End If
        Catch ex As Exception
            ' This catch covers unexpected errors. The result is marked Aborted only if no part
            ' was recorded, because earlier parts may already have been submitted.
            r.FirstError = "予期しないエラー: " & ex.Message
            If r.Parts.Count = 0 Then r.Aborted = True
            Try
                If doProgress IsNot Nothing Then doProgress.ShowError(r.FirstError)
            Catch
            End Try
        Finally
            _purchasing = False
            ' The log shows either the abort or each part's status in order.
            Log($"WIN5 終了: {If(r.Aborted, "中止 ( 購入していません )", String.Join(" / ", r.Parts.Select(Function(p) p.Item2.ToString())))}")
        End Try
        Return r
    End Function

End Class
