' Holds the four IPAT login values and validates user input for them. Validate checks the fields
' in a fixed order and returns only the first message it produces. IsComplete only tests that each
' stored value is non-empty.
Option Strict On
Option Explicit On

Namespace Voting
''' <summary>
''' IPAT ログインに必要な 4 つの情報（INET-ID / 加入者番号 / 暗証番号 / P-ARS 番号）。
''' Core の純粋モデル（UI には触れない）。保存は IpatCredentialStore が担う。
''' </summary>
Public NotInheritable Class IpatCredentials
    Public Property InetId As String = ""
    Public Property SubscriberNo As String = ""
    Public Property Pin As String = ""
    Public Property ParsNo As String = ""

    ''' <summary>4 項目がすべて入っているか。</summary>
    Public ReadOnly Property IsComplete As Boolean
        Get
            ' Values are not trimmed here, so a field holding only spaces counts as filled.
            Return InetId.Length > 0 AndAlso
                   SubscriberNo.Length > 0 AndAlso
                   Pin.Length > 0 AndAlso
                   ParsNo.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' 入力検証。問題がなければ Nothing、あれば最初のエラーメッセージを返す。
    ''' </summary>
    Public Shared Function Validate(inetId As String,
                                    subscriberNo As String,
                                    pin As String,
                                    parsNo As String) As String
        ' With an empty INET-ID and a non-numeric PIN, only the INET-ID message is returned.
        Dim err = CheckField("INET-ID", inetId, digitsOnly:=False)
        If err Is Nothing Then err = CheckField("加入者番号", subscriberNo, digitsOnly:=True)
        If err Is Nothing Then err = CheckField("暗証番号", pin, digitsOnly:=True)
        If err Is Nothing Then err = CheckField("P-ARS番号", parsNo, digitsOnly:=True)
        Return err
    End Function

    Private Shared Function CheckField(label As String, value As String, digitsOnly As Boolean) As String
        ' Nothing counts as empty and surrounding whitespace is ignored, so " 1234 " passes as
        ' four digits and the 16-character limit applies after trimming.
        Dim v = (If(value, "").Trim())
        If v.Length = 0 Then Return $"{label}を入れてください。"
        If v.Length > 16 Then Return $"{label}が長すぎます。"
        If digitsOnly Then
            ' Characters are compared directly against 0 to 9, so full-width digits are rejected
            ' even though Char.IsDigit accepts them.
            If Not v.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then
                Return $"{label}は半角数字で入れてください。"
            End If
        Else
            If Not v.All(AddressOf IsAsciiLetterOrDigit) Then
                Return $"{label}は半角英数字で入れてください。"
            End If
        End If
        Return Nothing
    End Function

    Private Shared Function IsAsciiLetterOrDigit(c As Char) As Boolean
        ' ASCII letters and digits only; symbols such as - or _ make the INET-ID invalid.
        Return (c >= "0"c AndAlso c <= "9"c) OrElse
               (c >= "a"c AndAlso c <= "z"c) OrElse
               (c >= "A"c AndAlso c <= "Z"c)
    End Function
End Class
End Namespace
