' Ticks the bet input for a given column and number on a Playwright page, records evidence without
' letting capture failures interrupt the purchase, and readies the page for the next part of a
' split submission. Selection builds an ordered list of candidate element ids, then tries every
' candidate in each frame in turn. An in-page script clicks the input and, if the click does not
' stick, sets checked and fires a change event. A disabled input aborts at once. Other failures
' are reported together with the ids rendered on the page.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text.Json
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Public NotInheritable Class BetAutomationService

    ''' <summary>指定列・番号の入力チェックを入れる（frameNo方式とhorse方式の両対応）。</summary>
    Private Shared Async Function ClickBetInputForColumnAsync(
        page As IPage, colNo As Integer, number As Integer, isWakuren As Boolean) As Task
        ' 枠連 ( isWakuren=True ) では frameNo 系の id を優先する。
        Dim candidates As New List(Of String)()
        ' The order of candidates is the order of attempts, so with isWakuren the frame-number ids
        ' are tried before the horse ids; for example, colNo=2, number=5 tries frameNo2_5,
        ' frame2No5, horse2_frameNo5, then horse2_no5.
        If isWakuren Then
            If colNo = 1 Then candidates.Add($"input#frameNo{number}")
            candidates.Add($"input#frameNo{colNo}_{number}")
            candidates.Add($"input#frame{colNo}No{number}")
            ' Angular ng-attr-id="horse{columnNo}_frameNo{horseNo}"
            candidates.Add($"input#horse{colNo}_frameNo{number}")
        End If
        ' Angular ng-attr-id="horse{columnNo}_no{horseNo}" ( Angular 版の主要セレクタ )
        candidates.Add($"input#horse{colNo}_no{number}")
        ' id が静的に設定される版 ( first-no{N} 等 ) の fallback
        Dim cols As String() = {"first", "second", "third"}
        ' Only columns 1 to 3 have a word name; colNo=2, number=7 adds input#second-no7, and later
        ' columns get no static-id fallback.
        If colNo <= cols.Length Then candidates.Add($"input#{cols(colNo - 1)}-no{number}")
        ' 1 列目のみの版の fallback
        If colNo = 1 Then
            candidates.Add($"input#no{number}")
            ' With isWakuren this id is already first in the list, so it is added here only for
            ' the other case.
            If Not isWakuren Then candidates.Add($"input#frameNo{number}")
        End If

        ' Keeps only the most recent failure message, which is what the final exception reports.
        Dim lastError As String = ""

        ' まず top frame を優先、なければ child frames を試行。
        ' クリックだけでは Angular の ng-change が発火しない場合があるため、
        ' (1) disabled 確認 -> (2) click -> (3) 未チェックなら JS set と change event dispatch。
        For Each f As IFrame In page.Frames.ToList()
            For Each frameNoId As String In candidates
                Try
                    Dim loc As ILocator = f.Locator(frameNoId)
                    ' Missing or hidden candidates are skipped without touching lastError.
                    If Await loc.CountAsync().ConfigureAwait(False) <= 0 Then Continue For

                    Dim input As ILocator = loc.First
                    If Not Await input.IsVisibleAsync().ConfigureAwait(False) Then Continue For

                    ' The checked property is set through its descriptor setter, and a bubbling
                    ' change event is dispatched so that Angular notices the change; the script
                    ' returns 'disabled', 'checked' or 'unchecked'.
                    Dim clickResult As String = Await input.EvaluateAsync(Of String)("el => {
                           if (el.disabled) return 'disabled';
                           if (!el.checked) { el.click(); }
                           if (!el.checked) {
                             const proto = (el.type === 'radio') ? window.HTMLInputElement.prototype : window.HTMLInputElement.prototype;
                             const desc = Object.getOwnPropertyDescriptor(proto, 'checked');
                             if (desc && desc.set) { desc.set.call(el, true); } else { el.checked = true; }
                             el.dispatchEvent(new Event('change', { bubbles: true }));
                           }
                           return el.checked ? 'checked' : 'unchecked';
                         }").ConfigureAwait(False)
                    If clickResult = "disabled" Then
                        ' This message text is matched by the catch below, which rethrows it so
                        ' that a disabled input ends the search instead of trying the other ids.
                        Throw New Exception($"選択入力 {frameNoId} は disabled です ( 欠場、または軸・他列と同じ番号のため選択不可 )")
                    ElseIf clickResult = "checked" Then
                        ' Angular 変更検知後に実際反映されているか確認
                        Await page.WaitForTimeoutAsync(120).ConfigureAwait(False)
                        ' The 120 ms wait lets Angular react; if it clears the tick, the search
                        ' continues with the next candidate.
                        If Await input.IsCheckedAsync().ConfigureAwait(False) Then
                            Return
                        Else
                            lastError = $"{frameNoId}: クリック後に Angular がチェックを取り消しました"
                        End If
                    Else
                        lastError = $"{frameNoId}: JSクリックでもチェックされません"
                    End If
                Catch ex As Exception
                    If ex.Message.Contains("disabled です") Then Throw
                    lastError = ex.Message
                End Try
            Next
        Next

        ' 失敗時に実際の id 一覧を取得する ( 実装上の id と候補 id を突き合わせ調査用 )
        Dim dom As String = ""
        ' Used for diagnostics only: this takes the first frame that returns a non-empty list of
        ' rendered checkbox or radio ids (or names), at most 80, and ignores frames that throw.
        For Each f As IFrame In page.Frames.ToList()
            Try
                dom = Await f.EvaluateAsync(Of String)(
                    "() => Array.from(document.querySelectorAll(""input[type='checkbox'],input[type='radio']""))
                             .filter(e => e.offsetParent)
                             .map(e => e.id || e.name || '(no-id)')
                             .slice(0, 80)
                             .join(',')").ConfigureAwait(False)
                If Not String.IsNullOrEmpty(dom) Then Exit For
            Catch
            End Try
        Next
        Throw New Exception($"列{colNo} 番号{number} の選択に失敗しました ( {lastError} ) " & $"[試行id: {String.Join("/", candidates)}] [画面上の入力id: {dom}]")
    End Function


    ''' <summary>投票の証拠の画面を残しておく ( 購入日時・何を買ったか が分かるよう )。
    '''               主処理の成否に影響させず、失敗しても例外を外に出さない。</summary>
    Private Async Function RaiseEvidenceAsync(stage As String) As Task
        ' Reads EvidenceSink once into a local, so the call uses a single delegate; with no sink,
        ' nothing is captured.
        Dim sink As Func(Of String, Task) = EvidenceSink
        If sink Is Nothing Then Return
        Dim capErr As String = Nothing
        Try
            Await sink(stage).ConfigureAwait(False)
        Catch ex As Exception
            capErr = ex.Message
        End Try
        If capErr IsNot Nothing Then
            ' The warning is guarded as well, so neither the capture nor the log can throw out of
            ' this method.
            Try
                If LogSink IsNot Nothing Then LogSink.Invoke("[注意] 購入の証拠の画面を残せませんでした: " & capErr)
            Catch
            End Try
        End If
    End Function

    ''' <summary>分割投票の 2 つ目以降の投票画面を準備する。
    '''           1 つ目の投票確定後、投票結果画面 ( 続けて投票する ) を閉じ、
    '''           画面の切り替わりを少し待つ。</summary>
    Private Async Function PrepareNextSubmissionAsync() As Task
        Dim dismissed As Boolean = Await DismissResultDialogAsync(12000).ConfigureAwait(False)
        ' If the result dialog was not dismissed, the method stops rather than start another
        ' submission while the previous one is unconfirmed.
        If Not dismissed Then
            Throw New Exception("分割投票: 投票結果画面 ( 続けて投票する ) が確認できませんでした。前の回の購入が確定していない可能性があるため中止しました。投票履歴をご確認ください。")
        End If
        ' A short pause of 500 ms lets the screen switch before the next submission is entered.
        Await _page.WaitForTimeoutAsync(500).ConfigureAwait(False)
    End Function

End Class
