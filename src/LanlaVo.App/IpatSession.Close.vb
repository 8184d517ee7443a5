' Closes the session's browser while discarding any error from that close, then clears the headed
' flag; the file also defines the exception thrown when a purchase is judged unconfirmed.
Option Strict Off
Imports Microsoft.Playwright
Imports System.IO.Compression
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports LanlaVo.Core.Purchase

Partial Friend NotInheritable Class IpatSession

    ''' <summary>クライアントを閉じる。</summary>
    Public Async Function CloseAsync() As Task
        Try
            Await CloseBrowserAsync().ConfigureAwait(True)
        Catch
        End Try
        _headed = False
    End Function

End Class

''' <summary>購入が未確定と判定された場合にスローする例外。</summary>
Public Class PurchaseUnconfirmedException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
