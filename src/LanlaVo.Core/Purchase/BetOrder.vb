' Models one bet order and derives its totals and duplicate-detection key from the unit amount and
' the combination list. TotalYenLong is the exact total; TotalYen and Describe show it capped to
' Integer range. Fingerprint ignores combination order, so the same set of combinations gives the
' same key.
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>1つの投票オーダー（レース×方式×金額×組番群）。</summary>
    Public NotInheritable Class BetOrder
        ''' <summary>
        ''' Each new instance gets its own 32-hex-digit id (the "N" format has no hyphens) unless
        ''' the caller sets one.
        ''' </summary>
        Public Property OrderId As String = Guid.NewGuid().ToString("N")
        Public Property Race As RaceKey
        Public Property BetType As BetType
        Public Property Combinations As List(Of String) = New List(Of String)
        ''' <summary>1点の金額。</summary>
        Public Property UnitYen As Integer
        ''' <summary>出所。</summary>
        Public Property Source As String = ""
        Public Property CreatedAt As Date

        ''' <summary>担保額（オーバーフローしない Long）。</summary>
        Public ReadOnly Property TotalYenLong As Long
            Get
                ' Widened before multiplying: 100,000 yen × 30,000 points = 3,000,000,000, which
                ' is above Integer.MaxValue but fits in Long.
                Return CLng(UnitYen) * Combinations.Count
            End Get
        End Property

        ''' <summary>画面表示用（上限にキャップ。0円と誤表示しない）。</summary>
        Public ReadOnly Property TotalYen As Integer
            Get
                ' Capping avoids the OverflowException that CInt raises, so 3,000,000,000 shows as
                ' 2,147,483,647.
                Return CInt(Math.Min(TotalYenLong, Integer.MaxValue))
            End Get
        End Property

        ''' <summary>冪等キー: レース・方式・組番集合・金額 をソート済み集合でフィンガープリント化。</summary>
        Public ReadOnly Property Fingerprint As String
            Get
                ' The ordinal sort makes input order irrelevant: {"3-1","1-2"} and {"1-2","3-1"}
                ' both give "1-2,3-1". Duplicates are kept, so a repeated combination changes the
                ' key.
                Dim sorted = String.Join(",", Combinations.OrderBy(Function(c) c, StringComparer.Ordinal))
                ' OrderId and CreatedAt are left out, but Source is included, so the same bet from
                ' two sources gets two keys.
                Return $"{Race}|{BetType}|{sorted}|{UnitYen}|{Source}"
            End Get
        End Property

        Public Function Describe() As String
            Return $"{Race.DisplayName} {BetTypeInfo.DisplayName(BetType)} {Combinations.Count}点 × {UnitYen:#,0}円 = {TotalYen:#,0}円"
        End Function
    End Class

End Namespace
