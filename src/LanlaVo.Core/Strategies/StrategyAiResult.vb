' Carries the outcome of an AI strategy generation: a status and message, the generated
' PurchaseStrategy with its raw JSON, optional monthly usage counts and any reported problems. Ok
' combines the status with the presence of a strategy, and UsageText formats the counts only when
' both are present.
Namespace Strategies

    ''' <summary>
    ''' 買い方の案のAI生成の結果。Ok（statusがokかつStrategy確定済み）なら画面に受け渡せます。
    ''' Usedは今月の使用本数（サーバーが添えたときのみ）。
    ''' </summary>
    Public NotInheritable Class StrategyAiResult
        ''' <summary>"ok"、または失敗理由。</summary>
        Public Property Status As String = ""

        ''' <summary>利用者向けの一言。</summary>
        Public Property Message As String = ""

        ''' <summary>生成された買い方の案。</summary>
        Public Property Strategy As PurchaseStrategy

        ''' <summary>取り込んだ生データのJSON文字列。</summary>
        Public Property RawJson As String = ""

        ''' <summary>今月の使用本数（サーバーが添えたときのみ）。</summary>
        Public Property Used As Integer?

        ''' <summary>本数の枠（サーバーが添えたときのみ）。</summary>
        Public Property Limit As Integer?

        ''' <summary>使われず無視された項目などの報告（あれば）。</summary>
        Public Property Problems As New List(Of String)

        ''' <summary>画面に受け渡せるか。</summary>
        Public ReadOnly Property Ok As Boolean
            Get
                ' An "ok" status without a Strategy still counts as not usable.
                Return Status = "ok" AndAlso Strategy IsNot Nothing
            End Get
        End Property

        ''' <summary>使用数の表示用テキスト（返らなかったときは空）。</summary>
        Public Function UsageText() As String
            ' If either count is missing, the result is "" so nothing is shown.
            If Used Is Nothing OrElse Limit Is Nothing Then Return ""
            ' The remaining count is clamped at zero. For example, Limit 10 with Used 4 shows 6 of
            ' 10, while Used 12 shows 0 rather than -2.
            Return $"今月の残り {Math.Max(0, CInt(Limit) - CInt(Used))}回 / {CInt(Limit)}回"
        End Function

    End Class
End Namespace
