' Handles the main form's shutdown, update checks, license rechecks, the periodic auto-buy run and
' the IPAT balance refresh. Closing is refused while a purchase or auto-buy run is busy. Otherwise
' the first close is cancelled so the monitor, results collector and IPAT session can stop
' asynchronously, and _shutdownDone then lets the final Close through. CheckForUpdateAsync stores
' its result in _updateResult, which OnVersionClickedAsync reuses to offer an update without
' checking again.
Imports System.Threading
Imports LanlaVo.Core.Licensing
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Updates
Imports LanlaVo.Core.Voting

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>フォーム終了時。監視・結果収集を止めてから閉じる。購入中は閉じない。</summary>
    Protected Overrides Async Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        If _shutdownDone Then Return
        If _purchase.IsBusy OrElse _autoEngine.IsRunning Then
            e.Cancel = True
            MessageBox.Show(Me, "馬券の購入の処理中です。終わってから閉じてください。", "ZalriVan Horse",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' This close is cancelled because the awaited stops below outlive the event. The Close()
        ' at the end raises the event again with _shutdownDone set, so the guard above returns
        ' early.
        e.Cancel = True

        _uiTimer.Stop()
        SaveWindowSettings()
        ' A failure in any stop is swallowed so the window still closes, though a failure in an
        ' earlier stop skips the later ones.
        Try
            Await _monitor.StopAsync()
            Await _resultsCollector.StopAsync()
            Await _ipat.CloseAsync()
        Catch
            ' 終了処理中の失敗は閉じるのを妨げない
        End Try
        _client.Dispose()
        _audit.Write("app.exit", "アプリを終了しました。", Nothing)
        _shutdownDone = True
        Close()
    End Sub

    ''' <summary>更新を探す。手動確認のときは結果を必ず知らせる。</summary>
    Private Async Function CheckForUpdateAsync(userInitiated As Boolean) As Task
        ' This is a reentrancy guard. A check requested while another is running returns at once,
        ' with no log or message.
        If _updateChecking Then Return
        _updateChecking = True
        Dim failure As String = Nothing
        Try
            _updateResult = Await AppUpdate.CheckAsync(CancellationToken.None)
        Catch ex As Exception When AppUpdate.IsCheckFailure(ex)
            failure = ex.Message
        Finally
            _updateChecking = False
        End Try

        ' The form may have closed during the await, so the UI is not touched after disposal.
        If IsDisposed Then Return
        If failure IsNot Nothing Then
            ' 確認に失敗したときはログに残し、手動確認のときは伝える
            AppendLog(_clock.Now, $"新しいバージョンを確認できませんでした（{failure}）。")
            If userInitiated Then
                MessageBox.Show(Me, $"新しいバージョンを確認できませんでした。{Environment.NewLine}{failure}",
                                "ZalriVan Horse", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return
        End If

        If Not _updateResult.IsNewer Then
            ' ログ（画面下の状態表示）には毎回残し、手動確認のときはさらに伝える
            AppendLog(_clock.Now, $"お使いのバージョン（{AppVersion.ToDisplay(AppUpdate.CurrentVersion)}）が最新です。")
            If userInitiated Then
                MessageBox.Show(Me, $"お使いのバージョン（{AppVersion.ToDisplay(AppUpdate.CurrentVersion)}）が最新です。",
                                "ZalriVan Horse", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return
        End If

        AppendLog(_clock.Now, $"新しいバージョン {AppVersion.ToDisplay(_updateResult.LatestVersion)} が公開されています" &
                              $"（今のバージョン: {AppVersion.ToDisplay(_updateResult.CurrentVersion)}）。")

        ' 新しいバージョンが見つかったら更新を勧める
        OfferUpdate()
    End Function

    ''' <summary>
    ''' 「最新版があるか調べる」が押されたとき。
    ''' 新しいバージョンが分かっていればすぐ勧め、そうでなければ確かめる。
    ''' </summary>
    Private Async Function OnVersionClickedAsync() As Task
        ' A newer version already known is offered directly. A missing or not-newer result
        ' triggers a fresh user-initiated check.
        If _updateResult IsNot Nothing AndAlso _updateResult.IsNewer Then
            OfferUpdate()
            Return
        End If

        Await CheckForUpdateAsync(userInitiated:=True)
    End Function

    ''' <summary>ライセンスを確かめ直す。</summary>
    Private Async Function RecheckLicenseAsync() As Task
        _licenseRechecking = True
        Try
            Dim decision = Await LicenseManager.CheckAsync(_settings, CancellationToken.None)
            ' Settings are saved before the disposed check, so whatever CheckAsync changed in
            ' _settings is persisted even if the form closed meanwhile.
            SettingsStore.Save(_settings, Nothing)
            If IsDisposed Then Return
            If decision.Allowed Then
                AppendLog(_clock.Now, $"ライセンスを確かめました（{LicenseManager.StatusText(_clock.Now)}）。")
            Else
                ' 使えないときはライセンス画面を出し、認められなければ閉じる
                AppendLog(_clock.Now, $"[注意] ライセンスの期限が過ぎました: {decision.Message}")
                Using license As New LicenseForm(_settings, True)
                    ' Any dialog result other than OK closes the main form, which then goes
                    ' through OnFormClosing.
                    If license.ShowDialog(Me) <> DialogResult.OK Then Close()
                End Using
            End If
        Finally
            _licenseRechecking = False
        End Try
    End Function

    ''' <summary>自動購入のルールを5秒ごとに判定する。当日の初回読み込みが済み、</summary>
    ''' <summary>ほかの処理が動いていないときだけ動く。</summary>
    Private Async Sub RunAutoBuy(now As Date)
        ' With _autoTickAt at 10:00:00, a call at 10:00:03 returns, while one at 10:00:05 runs and
        ' moves _autoTickAt to 10:00:05. The timestamp is updated before the later guards, so a
        ' tick skipped by them still waits another 5 seconds.
        If Not _autoOn OrElse now - _autoTickAt < TimeSpan.FromSeconds(5) Then Return
        _autoTickAt = now

        If _datePicker.Value.Date <> now.Date OrElse Not _monitor.IsInitialLoadComplete Then Return
        If _autoEngine.IsRunning OrElse _purchase.IsBusy OrElse _ipat.IsBusy Then Return

        Dim races = _monitor.GetRaces().Where(AddressOf MatchesFilter).ToList()
        Dim strategies = _strategies.ToList()
        Dim failure As String = Nothing
        Try
            ' Errors are kept as text rather than rethrown because this is an Async Sub, whose
            ' exceptions no caller can observe.
            Await _autoEngine.TickAsync(races, strategies, Nothing, CancellationToken.None)
        Catch ex As Exception
            failure = ex.Message
        End Try

        If IsDisposed Then Return
        If failure IsNot Nothing Then AppendLog(_clock.Now, $"[注意] [自動購入] 判定の途中でエラーになりました: {failure}")
        _autoCheckedAt = Date.MinValue
    End Sub

    ''' <summary>即PAT にログインして購入限度額を読む。</summary>
    Private Async Sub RefreshBalance()
        If _ipat.IsBusy Then
            AppendLog(_clock.Now, "[即PAT] ログイン・購入の処理中です。終わってから押してください。")
            Return
        End If

        ' A null result means no credentials are available, so the balance shows not logged in and
        ' no login is attempted.
        Dim credentials = LoadIpatCredentials(True)
        If credentials Is Nothing Then
            SetBalanceText("未ログイン", Theme.DimColor)
            Return
        End If

        AppendLog(_clock.Now, "[即PAT] ログインして、購入限度額を読みます…")
        SetBalanceText("確認中…", Theme.DimColor)
        Dim limit = Await _ipat.LoginAndReadLimitAsync(credentials)
        ' A missing limit marks the balance as failed, but only while the form still exists.
        If Not limit.HasValue AndAlso Not IsDisposed Then
            SetBalanceText("取得失敗", Theme.RedColor)
            AppendLog(_clock.Now, "[注意] [即PAT] 購入限度額を読めませんでした（ログイン情報・即PAT の受付時間を確かめてください）。")
        End If
    End Sub

End Class
