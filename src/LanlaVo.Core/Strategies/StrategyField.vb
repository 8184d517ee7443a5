Namespace Strategies

    ' =====================================================================
    ' StrategyField — 件 3 のカタログの1行（項目ひとつ）。
    '   Category: カテゴリ（古さ／店のようす／近い・遠い／前走／過去数年／騎手・厩舎／血統）
    '   Key: 項目の名前（例: 今日は()になっていない / rank1 / favN）
    '   Label: わかりやすい日本語
    '   DataType: 種類（文字／()に入る言葉の一覧／数）
    '   Description: 説明
    '   → Key が "rankN" または "favN" で終わる項目のひとまとめ（1着・2着の数を変える）を算出プロパティで判定
    ' =====================================================================
    Public NotInheritable Class StrategyField
        Public Sub New(category As String, key As String, label As String, dataType As String, description As String)
            Me.Category = category
            Me.Key = key
            Me.Label = label
            Me.DataType = dataType
            Me.Description = description
        End Sub

        Public ReadOnly Property Category As String
        Public ReadOnly Property Key As String
        Public ReadOnly Property Label As String
        Public ReadOnly Property DataType As String
        Public ReadOnly Property Description As String

        ''' <summary>"rankN" または "favN" で終わる項目の一括指定を選べる少しいい人向け項目か（件 9）。</summary>
        Public ReadOnly Property IsPattern As Boolean
            Get
                ' This is an ordinal, case-sensitive suffix test: "rankN" and "favN" match, while
                ' "rank1" and "favn" do not. Key must not be Nothing, since the constructor stores
                ' it without any check.
                Return Key.EndsWith("rankN", StringComparison.Ordinal) OrElse Key.EndsWith("favN", StringComparison.Ordinal)
            End Get
        End Property
    End Class

End Namespace
