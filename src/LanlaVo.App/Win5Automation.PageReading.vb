' Reads the state of the Win5 bet cart page through the shared _page. It checks an input field's
' value after a short pause, moves focus with Tab, reads the footer total, tells whether the
' over-limit error is visible, and lists the visible dialog buttons. Every reader except the total
' reader catches exceptions and returns a neutral result (False, or an empty or partial list)
' instead of throwing.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Playwright
Imports LanlaVo.Core

Partial Friend NotInheritable Class Win5Automation

    ''' <summary>
    ''' 少し待ってから、入力欄の値が期待値と一致するかを確認する。
    ''' </summary>
    Private Async Function FieldHasValueAsync(one As ILocator, expected As String) As Task(Of Boolean)
        Try
            ' The 120 ms pause gives the page time to apply the typed value before it is read.
            ' Both sides are trimmed and then compared ordinally, so " 100" matches "100".
            Await _page.WaitForTimeoutAsync(120).ConfigureAwait(True)
            Dim v As String = Await one.InputValueAsync().ConfigureAwait(True)
            If v Is Nothing Then v = ""
            Return String.Equals(v.Trim(), expected.Trim(), StringComparison.Ordinal)
        Catch
            ' Any failure, such as a detached element or a timeout, counts as a mismatch.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tab キーで次の入力欄(cell)へフォーカスを移す。
    ''' </summary>
    Private Async Function PressTabAsync() As Task
        Try
            Await _page.Keyboard.PressAsync("Tab").ConfigureAwait(True)
            ' The 150 ms wait lets focus settle on the next cell. Key errors are ignored, so the
            ' caller continues either way.
            Await _page.WaitForTimeoutAsync(150).ConfigureAwait(True)
        Catch
        End Try
    End Function

    ''' <summary>フッダーの「合計金額◯◯円」を読む。</summary>
    Private Async Function ReadDisplayedTotalYenAsync() As Task(Of Long?)
        ' Scans the cart for the innermost elements whose text has 合計金額 but not 入力. It strips
        ' commas and whitespace, then captures the digits before 円. The script returns a number
        ' only when exactly one distinct value is found: "合計金額: 1,200円" gives "1200", and two
        ' different totals give ''.
        Dim js As String = "() => {
               const cart = document.querySelector('win5-bet-list-cart');
               if (!cart) return '';
               const hit = (t) => t.indexOf('合計金額') >= 0 && t.indexOf('入力') < 0;
               const found = new Set();
               for (const el of cart.querySelectorAll('*')) {
                 const raw = el.textContent || '';
                 if (!hit(raw)) continue;
                 let inner = false;
                 for (const c of el.querySelectorAll('*')) {
                   if (hit(c.textContent || '')) { inner = true; break; }
                 }
                 if (inner) continue;
                 const m = raw.replace(/[,\s ]/g, '').match(/合計金額[：:]?(\d+)円/);
                 if (m) found.add(m[1]);
               }
               return found.size === 1 ? Array.from(found)[0] : '';
             }"
        Dim s As String = Await _page.EvaluateAsync(Of String)(js).ConfigureAwait(True)
        Dim n As Long
        ' An empty or non-numeric string fails TryParse and yields Nothing. There is no Try here,
        ' so script errors reach the caller.
        If Long.TryParse(s, n) Then Return n
        Return Nothing
    End Function

    ''' <summary>
    ''' The error counts as shown when the element exists and lacks ng-hide. A missing element or a
    ''' script failure gives False.
    ''' </summary>
    Private Async Function IsOverLimitShownAsync() As Task(Of Boolean)
        Dim js As String =
            "() => { const e = document.querySelector('win5-bet-list-cart .list-error-100');" &
            " if (!e) return false; return !e.classList.contains('ng-hide'); }"
        Try
            Return Await _page.EvaluateAsync(Of Boolean)(js).ConfigureAwait(True)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>エラーダイアログに表示されているボタンをラベル列で返す。</summary>
    Private Async Function ReadDialogButtonsAsync() As Task(Of List(Of String))
        Dim result As New List(Of String)
        Dim json As String = ""
        Try
            ' Only buttons with a non-null offsetParent, meaning rendered ones, are collected. A
            ' hidden or absent dialog gives "[]".
            json = Await _page.EvaluateAsync(Of String)("() => {
                   const d = document.querySelector('error-window .dialog');
                   if (!d || d.classList.contains('ng-hide')) return '[]';
                   const out = [];
                   d.querySelectorAll('.dialog-footer button').forEach(b => {
                     if (b.offsetParent === null) return;
                     out.push((b.textContent || '').trim());
                   });
                   return JSON.stringify(out);
                 }").ConfigureAwait(True)
            If Not String.IsNullOrWhiteSpace(json) Then
                Using doc As JsonDocument = JsonDocument.Parse(json)
                    For Each el In doc.RootElement.EnumerateArray()
                        Dim t As String = el.GetString()
                        ' Blank labels are skipped. If parsing fails partway, the labels already
                        ' added are still returned.
                        If Not String.IsNullOrWhiteSpace(t) Then result.Add(t.Trim())
                    Next
                End Using
            End If
        Catch
        End Try
        Return result
    End Function

End Class
