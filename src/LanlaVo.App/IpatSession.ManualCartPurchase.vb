' Runs a reserved cart as a manual purchase on the IPAT session and reports per-item results in a
' ManualCartPurchaseResult. It refuses to start while another purchase or login is busy. It logs
' in, then walks the cart item by item, splitting each item into chunks and sending them through
' ExecuteCartItemAsync while a progress form and the audit log record every step. When at least
' one item succeeded or is unconfirmed, it re-reads the purchase limit. It ends the login session
' unless a healthy headed page should be kept, and _purchasing guards the whole run and is cleared
' in Finally.
Option Strict On
Option Explicit On

Imports System.Text.Json.Nodes
Imports System.Windows.Forms
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Voting

Partial Friend NotInheritable Class IpatSession

    ''' <summary>予約カートの内容を手動で購入します。</summary>
    Public Async Function RunManualCartPurchaseAsync(cart As List(Of PurchaseCartItem), creds As IpatCredentials, owner As IWin32Window, title As String) As Task(Of ManualCartPurchaseResult)
        ' The dry-run flag is captured once, and later checks read result.WasDryRun, so the whole
        ' run behaves consistently even if DryRun changes during the awaits.
        Dim result As New ManualCartPurchaseResult With {.WasDryRun = DryRun}
        ' The guards return an aborted result with a message before any state is touched, so
        ' _purchasing is not set and the Finally block is not entered.
        If _purchasing Then
            result.Aborted = True
            result.FirstError = "購入の実行中です。 しばらく待ってから実行してください。"
            Return result
        End If
        If _loginBusy Then
            result.Aborted = True
            result.FirstError = "ログイン処理 ( 限度額の確認など ) の実行中です。 しばらく待ってから実行してください。"
            Return result
        End If
        If cart Is Nothing OrElse cart.Count = 0 Then
            result.Aborted = True
            result.FirstError = "予約が空です。"
            Return result
        End If

        ' The flag is set only after every guard has passed, and the outer Finally always clears
        ' it, including on unexpected errors.
        _purchasing = True
        Dim progress As FormPurchaseProgress = Nothing
        ' This is decided before login, so a session that was healthy and headed at the start is
        ' left open whatever happens later.
        Dim keepSession As Boolean = _headed AndAlso IsPageHealthy()
        Try
            Try
                progress = New FormPurchaseProgress()
                ' A failure to show the form modelessly is ignored, and the same instance is still
                ' used for the progress calls below.
                Try
                    progress.Show(owner)
                Catch
                End Try
                progress.ShowPreparing($"{title} ( 予約 {cart.Count} 件 )" & If(DryRun, " ※動作確認モード", ""))
                progress.BeginPurchase(cart.Count)
                Log($"手動購入 開始: 予約 {cart.Count} 件")
                progress.AppendLog("JRAへログイン開始...", False)

                ' When login fails, the run ends without touching any item, and OkCount and
                ' NgCount both stay zero.
                If Not Await EnsureLoggedInAsync(creds).ConfigureAwait(True) Then
                    result.Aborted = True
                    result.FirstError = "JRAログインに失敗しました。即PATのログイン情報 ( INET-ID・加入者番号・暗証番号・P-ARS番号 ) を確認してください。"
                    progress.ShowError(result.FirstError)
                    AuditWrite("ipat.login", "即PAT にログインできませんでした。購入していません。", Nothing)
                    If Not keepSession Then
                        Try
                            Await CleanupLoginSessionAsync("手動購入").ConfigureAwait(True)
                        Catch
                        End Try
                    End If
                    Return result
                End If
                progress.AppendLog("ログイン成功", False)
                AuditWrite("ipat.login", "即PAT にログインしました。", New JsonObject() From {
                    {"dryRun", DryRun},
                    {"items", cart.Count}
                })

                ' This is passed to ExecuteCartItemAsync to tell it whether the page can be
                ' assumed to already be at the betting home, and it starts as True right after
                ' login.
                Dim alreadyHome As Boolean = True

                ' The loop runs over a copy, so changes to the caller's list during the awaits
                ' cannot break the enumeration.
                For Each item In cart.ToList()
                    Dim points = BetCart.CartItemPoints(item)
                    progress.UpdateCurrentItem(ItemTitle(item), ItemTicketsPreview(item), $"{BetCart.CartItemSubtotal(item):N0}円 ( {points}点 )")
                    AuditWrite("ipat.item", $"予約の投票を始めます: {ItemTitle(item)} {item.Combo} {item.AmountYen:N0}円 × {points}点", New JsonObject() From {
                        {"place", item.PlaceText},
                        {"raceNo", item.RaceNoText},
                        {"betType", item.BetType},
                        {"method", item.Method},
                        {"combo", item.Combo},
                        {"points", points},
                        {"unitYen", item.AmountYen},
                        {"subtotalYen", BetCart.CartItemSubtotal(item)},
                        {"tickets", PurchaseAuditLog.Strings(SafeExpand(item))}
                    })
                    progress.AppendLog($"{ItemTitle(item)} {item.Combo} {item.AmountYen:N0}円×{points}点 実行中...", False)

                    Dim chunks As List(Of PurchaseCartItem) = Nothing
                    Dim err As Exception = Nothing
                    ' A split failure is captured in err, so the item goes through the same
                    ' failure path below and is counted as failed.
                    Try
                        chunks = BetCart.SplitCartItemForIpatLimits(item)
                    Catch ex As Exception
                        err = ex
                    End Try

                    If err Is Nothing Then
                        If chunks.Count > 1 Then
                            ' When the split produced several chunks, the message states 255
                            ' points and 1,000,000 yen as the per-send ceiling.
                            progress.AppendLog($"  1回の上限({255}点 / " & $"{1000000L:N0}円)を超えるため {chunks.Count}回に分けて投票します", False)
                        End If

                        ' This counts only chunks whose send returned normally, and it feeds the
                        ' submitted count when a later chunk fails.
                        Dim sent As Integer = 0
                        For idx = 0 To chunks.Count - 1
                            Dim chunk = chunks(idx)
                            If chunks.Count > 1 Then
                                progress.AppendLog($"  [{idx + 1}/{chunks.Count}] {BetCart.CartItemPoints(chunk)}点 × {chunk.AmountYen:N0}円 …", False)
                            End If
                            Try
                                Await ExecuteCartItemAsync(chunk, alreadyHome, True).ConfigureAwait(True)
                                sent += 1
                            Catch ex As Exception
                                err = ex
                            End Try
                            If err IsNot Nothing Then
                                Dim unconfirmed As Boolean = TypeOf err Is PurchaseUnconfirmedException
                                If unconfirmed Then
                                    result.Unconfirmed.Add(item)
                                End If
                                ' An unconfirmed chunk may have gone through, so it is counted as
                                ' sent. For example, with 3 chunks and a failure on the second, an
                                ' ordinary error gives submitted 1 and Remaining holds chunks 2
                                ' and 3, while PurchaseUnconfirmedException gives submitted 2 and
                                ' Remaining holds only chunk 3.
                                Dim submitted As Integer = If(unconfirmed, idx + 1, sent)
                                If chunks.Count > 1 AndAlso submitted > 0 AndAlso submitted < chunks.Count Then
                                    progress.AppendLog($"  ※ {chunks.Count}回中 {submitted}回は送信済み ( または不明 ) です。残り{chunks.Count - submitted}回は投票していません。", True)
                                    If Not result.WasDryRun Then
                                        ' The unsent tail is kept only for real purchases and only
                                        ' when some but not all chunks went out. A failure on the
                                        ' first chunk records nothing here.
                                        result.Remaining(item) = chunks.Skip(submitted).ToList()
                                    End If
                                End If
                                Exit For
                            End If
                            ' This only affects the next chunk of the same item, because the
                            ' assignment after the chunk loop overrides it.
                            alreadyHome = chunks.Count > 1
                        Next

                        If err Is Nothing Then
                            progress.AppendLog($"{ItemTitle(item)} {item.Combo} → 完了", False)
                            result.OkCount += 1
                            result.Succeeded.Add(item)
                            AuditWrite("ipat.item.done", $"予約の投票が終わりました ( {If(result.WasDryRun, "動作確認。購入していません", "投票結果の画面を確認")} ): {ItemTitle(item)} {item.Combo}", Nothing)
                        End If
                    End If

                    ' The next item starts at the betting home only after a dry run or a failure,
                    ' and after a successful real purchase it does not.
                    alreadyHome = result.WasDryRun OrElse err IsNot Nothing
                    If err IsNot Nothing Then
                        result.NgCount += 1
                        result.Errors(item) = err.Message
                        ' Only the first failure message is kept here, while every failure is
                        ' still stored in Errors by item.
                        If result.FirstError = "" Then
                            result.FirstError = err.Message
                        End If
                        progress.AppendLog($"{ItemTitle(item)} {item.Combo} → " & If(TypeOf err Is PurchaseUnconfirmedException, "要確認: ", "失敗: ") & err.Message, True)
                        Log($"手動購入 失敗: {ItemTitle(item)} {item.Combo} / {err.Message}")
                        AuditWrite(If(TypeOf err Is PurchaseUnconfirmedException, "ipat.item.unknown", "ipat.item.failed"),
                                   If(TypeOf err Is PurchaseUnconfirmedException, "予約の投票の結果が分かりません ( 要確認 ): ", "予約の投票ができませんでした: ") & $"{ItemTitle(item)} {item.Combo} / {err.Message}",
                                   Nothing)
                        ' The debug capture is tagged with bet type and combination, and its path
                        ' is logged only when one was returned.
                        Dim shot As String = Await CaptureCartDebugAsync($"{item.BetType}{item.Combo}").ConfigureAwait(True)
                        If shot <> "" Then
                            progress.AppendLog("  デバッグ画像: " & shot, False)
                        End If
                    End If
                    progress.AdvanceProgress()
                Next

                Dim what As String = If(result.WasDryRun, "確認画面までの動作確認", "購入")
                ' Each item adds exactly one to OkCount or NgCount, so these three branches cover
                ' every finished run, and only a fully successful run closes the form
                ' automatically.
                If result.NgCount = 0 Then
                    progress.ShowSuccess($"全 {result.OkCount} 件の{what}が完了しました")
                    progress.AutoCloseAfter(ProgressAutoCloseSeconds)
                ElseIf result.OkCount = 0 Then
                    progress.ShowError($"{what}に失敗しました" & Environment.NewLine & result.FirstError)
                Else
                    progress.ShowPartial($"成功 {result.OkCount} 件 / 失敗・要確認 {result.NgCount} 件")
                End If

                ' The limit is refreshed when money may have moved, which includes unconfirmed
                ' items. A failure here is only logged and does not change the result.
                If result.OkCount > 0 OrElse result.Unconfirmed.Count > 0 Then
                    Try
                        progress.AppendLog("購入限度額を更新しています…", False)
                        Await GoBetHomeAsync().ConfigureAwait(True)
                        Await DismissDiscardCartModalIfAnyAsync().ConfigureAwait(True)
                        result.LimitYen = Await CheckPurchaseLimitAsync().ConfigureAwait(True)
                        AuditWrite("ipat.limit", $"購入のあとの購入限度額: {If(result.LimitYen.HasValue, $"{result.LimitYen.Value:N0}円", "読めませんでした")}", New JsonObject() From {
                            {"limitYen", If(result.LimitYen.HasValue, CType(result.LimitYen.Value, JsonNode), Nothing)}
                        })
                    Catch ex As Exception
                        Log("購入後の限度額更新エラー: " & ex.Message)
                    End Try
                End If

                ' Cleanup errors are swallowed so that they cannot turn a finished purchase into
                ' an unexpected-error result.
                If Not keepSession Then
                    Try
                        Await CleanupLoginSessionAsync("手動購入").ConfigureAwait(True)
                    Catch
                    End Try
                End If
            Catch ex As Exception
                ' An unexpected error overwrites FirstError but leaves Aborted and the counts as
                ' they were, so items already processed remain reported.
                result.FirstError = "予期しないエラー: " & ex.Message
                Try
                    If progress IsNot Nothing Then
                        progress.ShowError(result.FirstError)
                    End If
                Catch
                End Try
            End Try
        Finally
            ' This runs on every path after the guards, so a later call is never blocked by a
            ' stale flag.
            _purchasing = False
            Log($"手動購入 終了: 成功 {result.OkCount} 件 / 失敗・要確認 {result.NgCount} 件")
        End Try
        Return result
    End Function

End Class
