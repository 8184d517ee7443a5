' Drives a Playwright browser session to log in to the IPAT site and read the purchase limit.
' EnsureLoggedInAsync reuses the current page when it is still logged in, and otherwise closes the
' browser and logs in again. LoginAndReadLimitAsync and OpenVisibleAsync refuse to start while
' IsBusy is set. Both log in through LoginOnlyAsync or reuse a healthy headed page, then call
' CheckPurchaseLimitAsync, which raises PurchaseLimitRead. They share the _page, _headed and
' _loginBusy state and close with EndLoginSession.
Imports Microsoft.Playwright
Partial Friend NotInheritable Class IpatSession

    ' ============================================================
    '  EnsureLoggedInAsync
    ' ============================================================
    Private Async Function EnsureLoggedInAsync(creds As Core.Voting.IpatCredentials) As Task(Of Boolean)
        Try
            If _page IsNot Nothing Then
                Dim alreadyLoggedIn As Boolean = IsPageHealthy()
                If alreadyLoggedIn Then
                    Try
                        ' The session counts as logged in only if the page is healthy and its URL
                        ' contains pw_890_i.cgi, compared case-insensitively. If reading Url
                        ' throws, the session is treated as not logged in.
                        alreadyLoggedIn = _page.Url.IndexOf("pw_890_i.cgi", StringComparison.OrdinalIgnoreCase) >= 0
                    Catch
                        alreadyLoggedIn = False
                    End Try
                End If
                If alreadyLoggedIn Then Return True
                Log("既存セッションが無効化されていたため、再ログインします。")

                Try
                    ' Close errors are swallowed so that a broken old browser cannot block the
                    ' fresh login below.
                    Await CloseBrowserAsync().ConfigureAwait(True)
                Catch
                End Try
            End If

            Log("これからログインします。")
            Return Await LoginOnlyAsync(creds, True, False).ConfigureAwait(True)

        Catch ex As Exception
            ' Any exception from the check or the login is reported as False instead of being
            ' propagated.
            Log("自動ログイン エラー: " & ex.Message)
            Return False
        End Try
    End Function

    ' ============================================================
    '  LoginAndReadLimitAsync
    ' ============================================================
    ''' <summary>
    ''' ログインして購入限度額を読み取る。
    ''' </summary>
    Public Async Function LoginAndReadLimitAsync(creds As Core.Voting.IpatCredentials) As Task(Of Integer?)
        If IsBusy Then
            Log("ログイン・購入の処理中のため、購入限度額の確認を見送りました。")
            Return Nothing
        End If

        ' In headed mode with a healthy page, the existing login is reused and no new login
        ' happens. The busy flag is set directly here instead.
        Dim keepOpen As Boolean = _headed AndAlso IsPageHealthy()
        Dim loginOk As Boolean
        If keepOpen Then
            _loginBusy = True
            loginOk = True
        Else
            loginOk = Await LoginOnlyAsync(creds, True, True).ConfigureAwait(True)
        End If
        If Not loginOk Then
            ' A failed fresh login may still have opened a browser; release it before returning.
            Try
                Await CleanupLoginSessionAsync("限度額確認").ConfigureAwait(True)
            Catch
            End Try
            Return Nothing
        End If

        ' The result stays Nothing when the limit cannot be read or an exception occurs, so
        ' callers see Nothing on every failure.
        Dim result As Integer? = Nothing
        Try
            If keepOpen Then
                ' ログイン状態は維持したまま、ホームへ戻しておく。
                Await GoBetHomeAsync().ConfigureAwait(True)
                Await DismissDiscardCartModalIfAnyAsync().ConfigureAwait(True)
            End If
            result = Await CheckPurchaseLimitAsync().ConfigureAwait(True)

        Catch ex As Exception
            Log("購入限度額の確認エラー: " & ex.Message)
        End Try

        ' Only a browser opened for this call is cleaned up; a reused headed page stays open.
        If Not keepOpen Then
            Try
                Await CleanupLoginSessionAsync("限度額確認").ConfigureAwait(True)
            Catch
            End Try
        End If

        ' Reached after both a successful read and a failed read, but not after the early returns
        ' above.
        EndLoginSession()
        Return result
    End Function

    Public Async Function OpenVisibleAsync(creds As Core.Voting.IpatCredentials) As Task(Of Boolean)
        If IsBusy Then
            Log("ログイン・購入の処理中のため、即PAT を開くのを見送りました。")
            Return False
        End If

        ' Returns True whenever login succeeds, even if the limit read fails. No cleanup call is
        ' made, so the session is left open.
        Dim loginOk = Await LoginOnlyAsync(creds, False, True).ConfigureAwait(True)
        If Not loginOk Then Return False
        Try
            Await CheckPurchaseLimitAsync().ConfigureAwait(True)
        Catch ex As Exception
            Log("購入限度額の確認エラー: " & ex.Message)
        Finally
            EndLoginSession()
        End Try
        Return True
    End Function

    Private Async Function CheckPurchaseLimitAsync() As Task(Of Integer?)
        Try
            If _page Is Nothing Then
                Log("購入限度額チェック: _page が Nothing")
                Return Nothing
            End If

            Log("購入限度額チェック開始")
            Await _page.WaitForLoadStateAsync(LoadState.DOMContentLoaded, Nothing).ConfigureAwait(True)

            Dim limit As Integer? = Await GetPurchaseLimitYenAsync().ConfigureAwait(True)
            If Not limit.HasValue Then
                Log("購入限度額: 取得できませんでした。")
                Return Nothing
            End If

            ' A zero limit is still returned and raised, so 0 stays distinct from Nothing, which
            ' means the limit could not be read.
            If limit.Value = 0 Then
                Log("購入限度額が0円です。")
            End If

            RaiseEvent PurchaseLimitRead(Me, limit.Value)
            Return limit

        Catch ex As Exception
            Log("購入限度額チェック エラー: " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class
