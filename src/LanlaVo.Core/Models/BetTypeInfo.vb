' Gives each bet type its display name, slot count, number range and separator, and builds every
' possible combination string in a fixed order. Ordered types join numbers with "-", the others
' with "=", and ParseCombination splits on either. AllCombinations builds each list once per bet
' type and horse count, keeps it in a dictionary guarded by a lock, and returns the same read-only
' list afterwards. CombinationOrder turns a combination string into an integer sort key.
Option Strict On

Imports System.Collections.Generic

Namespace Models
    ''' <summary>馬券の種類ごとの呼び名、組み合わせの並び、組番の生成規則を集める。</summary>
    Public Module BetTypeInfo

        ''' <summary>出馬表として受け付ける最大頭数。</summary>
        Public Const MaxHorses As Integer = 18

        ''' <summary>枠連の枠番の上限。</summary>
        Public Const MaxBrackets As Integer = 8

        ''' <summary>
        ''' All eight types, in display order.
        ''' </summary>
        Public ReadOnly AllBetTypes As IReadOnlyList(Of BetType) =
            {BetType.Win, BetType.Place, BetType.BracketQuinella,
             BetType.Quinella, BetType.Wide, BetType.Exacta,
             BetType.Trio, BetType.Trifecta}

        ''' <summary>出馬表から組み立てる馬券。枠連は組番をオッズの応答から読むため含めない。</summary>
        Public ReadOnly HorseBetTypes As IReadOnlyList(Of BetType) =
            {BetType.Win, BetType.Place, BetType.Quinella, BetType.Wide,
             BetType.Exacta, BetType.Trio, BetType.Trifecta}

        Public Function DisplayName(bt As BetType) As String
            Select Case bt
                Case BetType.Win : Return "単勝"
                Case BetType.Place : Return "複勝"
                Case BetType.BracketQuinella : Return "枠連"
                Case BetType.Quinella : Return "馬連"
                Case BetType.Wide : Return "ワイド"
                Case BetType.Exacta : Return "馬単"
                Case BetType.Trio : Return "3連複"
                Case BetType.Trifecta : Return "3連単"
                ' Any value outside these eight throws.
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(bt))
            End Select
        End Function

        ''' <summary>組番で馬番の並びが意味を持つ（馬単、3連単は着順）か。</summary>
        Public Function IsOrdered(bt As BetType) As Boolean
            Return bt = BetType.Trifecta OrElse bt = BetType.Exacta
        End Function

        ''' <summary>組番の数値が枠番か（枠連）。馬番ではない。</summary>
        Public Function IsBracket(bt As BetType) As Boolean
            Return bt = BetType.BracketQuinella
        End Function

        ''' <summary>オッズに幅があるか（複勝、ワイドは下限と上限をもつ）。</summary>
        Public Function HasOddsRange(bt As BetType) As Boolean
            Return bt = BetType.Place OrElse bt = BetType.Wide
        End Function

        ''' <summary>何頭選んで組み合わせを作るか。</summary>
        Public Function SlotCount(bt As BetType) As Integer
            ' Case Else covers bracket quinella, quinella, wide and exacta, all pairs.
            Select Case bt
                Case BetType.Win, BetType.Place : Return 1
                Case BetType.Trio, BetType.Trifecta : Return 3
                Case Else : Return 2
            End Select
        End Function

        ''' <summary>組番の数値の上限（馬連系は馬番、枠連は枠番）。</summary>
        Public Function MaxNumber(bt As BetType) As Integer
            Return If(IsBracket(bt), MaxBrackets, MaxHorses)
        End Function

        ''' <summary>選んだ数値の並びを組番の文字列にする（単に並べる。馬たちの順を変えない）。</summary>
        Public Function FormatCombination(bt As BetType, numbers As IEnumerable(Of Integer)) As String
            ' Numbers keep the caller's order: exacta {3, 12} gives "3-12", quinella {3, 12} gives
            ' "3=12".
            Return String.Join(If(IsOrdered(bt), "-", "="), numbers)
        End Function


        ''' <summary>組番の文字列を数値の並びに戻す。</summary>
        Public Function ParseCombination(combination As String) As Integer()
            ' "3=12" gives {3, 12}; an empty part such as in "3--12", or a non-digit, makes
            ' Integer.Parse throw.
            Return combination.Split("-"c, "="c).Select(Function(s) Integer.Parse(s)).ToArray()
        End Function


        ''' <summary>
        ''' Keyed by bet type and horse count; the cached read-only lists are handed to every
        ''' caller.
        ''' </summary>
        Private ReadOnly _combinations As New Dictionary(Of (BetType, Integer), IReadOnlyList(Of String))

        ''' <summary>起こりうる全ての組番（枠連を除く、オッズを得る順に並ぶ）。</summary>
        Public Function AllCombinations(bt As BetType, Optional horses As Integer = MaxHorses) _
            As IReadOnlyList(Of String)

            If IsBracket(bt) Then
                Throw New ArgumentException("枠連の組番は、オッズの応答から読みます。", NameOf(bt))
            End If
            ' Accepts 1 through MaxHorses.
            If horses < 1 OrElse horses > MaxHorses Then
                Throw New ArgumentOutOfRangeException(NameOf(horses))
            End If

            ' Building inside the lock means each key is built once, and concurrent callers wait
            ' for it.
            SyncLock _combinations
                Dim all As IReadOnlyList(Of String) = Nothing
                If Not _combinations.TryGetValue((bt, horses), all) Then
                    all = BuildAll(bt, horses)
                    _combinations((bt, horses)) = all
                End If
                Return all
            End SyncLock
        End Function

        Private Function BuildAll(bt As BetType, horses As Integer) As IReadOnlyList(Of String)
            Dim list As New List(Of String)

            ' For 18 horses: win and place give 18, trifecta 18×17×16 = 4896, trio 816, exacta
            ' 306, quinella and wide 153.
            Select Case bt
                Case BetType.Win, BetType.Place
                    For i = 1 To horses
                        list.Add(i.ToString())
                    Next

                Case BetType.Trifecta
                    ' 1→2→3 の順に、3着までの組み合わせを作る
                    For i As Integer = 1 To horses
                        For j As Integer = 1 To horses
                            If j = i Then Continue For
                            For k As Integer = 1 To horses
                                If k = i OrElse k = j Then Continue For
                                list.Add(FormatCombination(bt, {i, j, k}))
                            Next
                        Next
                    Next

                Case BetType.Trio
                    ' 昇順の組だけを作り、重複を省く
                    For i As Integer = 1 To horses - 2
                        For j As Integer = i + 1 To horses - 1
                            For k As Integer = j + 1 To horses
                                list.Add(FormatCombination(bt, {i, j, k}))
                            Next
                        Next
                    Next

                Case BetType.Exacta
                    For i As Integer = 1 To horses
                        For j As Integer = 1 To horses
                            If j = i Then Continue For
                            list.Add(FormatCombination(bt, {i, j}))
                        Next
                    Next

                Case BetType.Quinella, BetType.Wide
                    ' 昇順の組だけを作り、重複を省く
                    For i As Integer = 1 To horses - 1
                        For j As Integer = i + 1 To horses
                            list.Add(FormatCombination(bt, {i, j}))
                        Next
                    Next

            End Select

            ' Wrapped read-only so the shared cached list cannot be changed by callers.
            Return list.AsReadOnly()
        End Function

        ''' <summary>組番を表す数から、アプリでのオッズの並び順を作る（3-12の順で、312の順が得られる）。</summary>
        Public Function CombinationOrder(combination As String) As Integer
            ' Each run of digits is capped at 99 and packed in base 100: "3-12" gives 3, then
            ' 3×100 + 12 = 312, and "1=2=3" gives 10203.
            Dim key As Integer = 0
            Dim n As Integer = 0
            Dim hasNumber As Boolean = False
            For Each ch In combination
                If ch >= "0"c AndAlso ch <= "9"c Then
                    n = n * 10 + (AscW(ch) - AscW("0"c))
                    hasNumber = True
                ElseIf hasNumber Then
                    key = key * 100 + Math.Min(n, 99)
                    n = 0
                    hasNumber = False
                End If
            Next
            ' Flushes the last number, which has no separator after it.
            If hasNumber Then key = key * 100 + Math.Min(n, 99)
            Return key
        End Function

    End Module
End Namespace
