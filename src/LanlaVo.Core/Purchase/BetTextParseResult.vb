Namespace Purchase

    ''' <summary>
    ''' ベット文字列の解釈結果。
    '''   ・馬番号の組み合わせ
    '''   ・その購入額（既定値は呼び側が持つ）
    '''   ・読み取れなかった行
    ''' を持つ。
    ''' </summary>
    Public NotInheritable Class BetTextParseResult
        ''' <summary>
        ''' Combination keys as read from the bet text, which are presumably the same keys used in
        ''' Amounts.
        ''' </summary>
        Public ReadOnly Property Combinations As New List(Of String)
        ''' <summary>馬番号の組み合わせ キー → 購入額（円）。</summary>
        Public ReadOnly Property Amounts As New Dictionary(Of String, Integer)
        ''' <summary>読み取れずに捨てた行（画面に出せるよう残す）。</summary>
        Public ReadOnly Property Errors As New List(Of String)
    End Class

End Namespace
