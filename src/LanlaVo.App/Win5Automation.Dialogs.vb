' Finds and handles the page's error-window dialog through the shared _page.
' ClickDialogButtonAsync presses a footer button chosen by its text, and ReadErrorWindowAsync
' returns the dialog's body text, or an empty string when no dialog is showing.
Option Strict On
Option Explicit On

Imports Microsoft.Playwright

Partial Friend NotInheritable Class Win5Automation

    ' ════════════════════════════════════════════════════════════════════════════
    '  JRA エラー / 確認ダイアログ汎用処理
    ' ════════════════════════════════════════════════════════════════════════════

    Private Async Function ClickDialogButtonAsync(accept As String(), deny As String()) As Task(Of Boolean)
        ' Buttons are scanned in document order, so the first matching visible button is the one
        ' clicked.
        For Each btn In Await _page.QuerySelectorAllAsync("error-window .dialog-footer button").ConfigureAwait(True)
            Dim t As String = ""
            Try
                t = (Await btn.TextContentAsync().ConfigureAwait(True)).Trim()
            Catch
                Continue For
            End Try
            If t = "" Then Continue For
            ' Deny phrases override accept phrases, so a button whose text contains both is
            ' skipped; matching is an ordinal, case-sensitive substring test.
            If deny.Any(Function(d) t.IndexOf(d, StringComparison.Ordinal) >= 0) Then Continue For

            For Each ac In accept
                If t.IndexOf(ac, StringComparison.Ordinal) < 0 Then Continue For
                Try
                    If Await btn.IsVisibleAsync().ConfigureAwait(True) Then
                        Await btn.ClickAsync().ConfigureAwait(True)
                        Log($"ダイアログの「{t}」を押しました。")
                        Return True
                    Else
                        ' A hidden or failing match ends the accept scan for this button only, and
                        ' the outer loop moves on to the next button.
                        Exit For
                    End If
                Catch
                    Exit For
                End Try
            Next
        Next
        Return False
    End Function

    Private Async Function ReadErrorWindowAsync() As Task(Of String)
        Try
            ' The script prefers .dialog-body-contents over .dialog-body and treats an ng-hide
            ' class as no dialog.
            Return Await _page.EvaluateAsync(Of String)(
                "() => {
                   const d = document.querySelector('error-window .dialog');
                   if (!d) return '';
                   if (d.classList.contains('ng-hide')) return '';
                   const b = d.querySelector('.dialog-body-contents') || d.querySelector('.dialog-body');
                   return b ? (b.textContent || '').trim() : '';
                 }").ConfigureAwait(True)
        Catch
            ' A failed script also gives "", so callers cannot tell it apart from no dialog.
            Return ""
        End Try
    End Function

End Class
