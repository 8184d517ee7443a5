' Turns a bet selection into normalized combination strings and purchase orders, and also parses
' typed text into combinations and amounts. Expand chooses the expander from Method: it reads the
' typed combinations directly, or it uses the box, formation or wheel expander. Expand then
' normalizes each number array, filters it through PurchaseGuard, removes duplicates and sorts the
' results. ToOrders groups that output by the amount for each combination. Validate and Notes read
' the same properties to report problems or surprises, and Validate runs Expand itself for
' formations. ParseText is shared and uses no instance state; its combinations and amounts have
' the same shape as Combinations and Amounts.
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 「何を、どの買い方で、どんな組番にして買うのか」を表す入力データ。
    ''' UIは、この選択を画面で作り、<see cref="ToOrders"/> で発注リクエストに変える。
    ''' 選択から組番への展開・正規化はここだけが行い、UI側は持たない。
    ''' </summary>
    Public NotInheritable Class BetSelection

        Public Property BetType As BetType

        ''' <summary>
        ''' Normal is the default, so a new selection uses the typed Combinations and the
        ''' per-combination Amounts unless Method is changed.
        ''' </summary>
        Public Property Method As BetMethod = BetMethod.Normal

        ''' <summary>通常指定で選んだ買い目（組番の文字列。UI入力・復元用）。</summary>
        Public Property Combinations As New List(Of String)

        ''' <summary>通常指定で組番ごとに変えた金額（円）。無い組番は <c>unitYen</c>。</summary>
        Public Property Amounts As New Dictionary(Of String, Integer)

        ''' <summary>ボックス=買う馬。枠連・枠単なら枠番号。</summary>
        Public Property BoxNumbers As New List(Of Integer)

        ''' <summary>フォーメーションの組ごとの候補。1組目／2組目／3組目（着順ありの券種は1着／2着／3着）。</summary>
        Public Property First As New List(Of Integer)
        ''' <summary>
        ''' Second and Third are used only as far as the slot count of BetType reaches; a two-slot
        ''' type ignores Third.
        ''' </summary>
        Public Property Second As New List(Of Integer)
        Public Property Third As New List(Of Integer)

        ''' <summary>ながし=軸。枠連・枠単なら軸の枠。</summary>
        Public Property AxisNumbers As New List(Of Integer)

        ''' <summary>着順ありのながしで軸が入る着順（1-3）。空なら軸の並び順に1着、2着…。</summary>
        Public Property AxisPositions As New List(Of Integer)

        ''' <summary>ながし=相手（馬連・ワイド・馬単）。枠連・枠単なら相手の枠。</summary>
        Public Property Opponents As New List(Of Integer)

        ''' <summary>着順ありのながしで、軸と相手を着順を問わずに並べる（マルチ）。</summary>
        Public Property Multi As Boolean

        ''' <summary>1つの買い目に使える金額の上限（円）。</summary>
        Public Const MaxUnitYen As Integer = 400000

        ''' <summary>金額の千の位以上に付いたコンマ（@1,400 や 1,400円）を探す。</summary>
        Private Shared ReadOnly ThousandsInYen As New Regex(
            "(?<![0-9,])(?:(?<=@)[0-9]{1,3}(?:,[0-9]{3})+|[0-9]{1,3}(?:,[0-9]{3})+(?=円))",
            RegexOptions.Compiled)

        ''' <summary>「011」のような数字だけの組番かどうかを見る。</summary>
        Private Shared ReadOnly DigitsOnly As New Regex("^[0-9]+$", RegexOptions.Compiled)

        '==== 展開（パース済み・正規化済みの買い目を返す） ====

        ''' <summary>
        ''' 選んだ方法から買い目の組番を作り、正規化し、重複を消して返す。
        ''' 買えない組み合わせ（同じ馬が重なる等）は落とす。
        ''' </summary>
        Public Function Expand() As IReadOnlyList(Of String)

            ' Each candidate is a raw number array in slot order. Normalization and filtering
            ' happen once, after the Select, for every method.
            Dim candidates As IEnumerable(Of Integer())

            Select Case Me.Method

                Case BetMethod.Normal
                    ' Typed strings are split back into numbers so they pass through the same
                    ' Normalize path as the generated ones. Strings that do not parse are dropped
                    ' silently here; Validate is what reports them.
                    candidates = _Combinations.Select(Function(c) TryNumbers(c)).Where(Function(b) b IsNot Nothing)

                Case BetMethod.Box
                    candidates = ExpandBox()

                Case BetMethod.Formation
                    candidates = ExpandFormation()

                Case BetMethod.Wheel
                    candidates = ExpandWheel()

                Case Else
                    candidates = Enumerable.Empty(Of Integer())()

            End Select

            ' For unordered types, typed "2-1" and "1-2" normalize to the same string. seen.Add
            ' keeps only the first, so the result has no duplicates.
            Dim seen As New HashSet(Of String)
            Dim results As New List(Of String)

            For Each numbers In candidates
                Dim combo = Normalize(_BetType, numbers)
                ' A candidate is kept only if three things hold: Normalize accepts its length,
                ' PurchaseGuard accepts the normalized string, and the string has not been seen
                ' before. Because of the AndAlso chain, seen records only combinations that passed
                ' both earlier checks.
                If combo IsNot Nothing AndAlso PurchaseGuard.IsValidCombination(_BetType, combo) AndAlso seen.Add(combo) Then
                    results.Add(combo)
                End If
            Next

            Return results.OrderBy(Function(c) BetTypeInfo.CombinationOrder(c)).ToList()

        End Function

        ''' <summary>
        ''' 発注リクエストを作る。買い目を金額ごとにまとめ、金額ひとつにつき1つの発注リクエストにする。
        ''' <paramref name="unitYen"/> は1つの買い目に初期で入れる金額。通常指定で個別に変えた金額は <see cref="Amounts"/> にある。
        ''' </summary>
        Public Function ToOrders(race As RaceKey, unitYen As Integer, source As String) As IReadOnlyList(Of BetOrder)

            Dim orders As New List(Of BetOrder)

            ' Every combination gets the amount from AmountOf. For example, if A and C have no
            ' entry and B is 500 in Amounts, a unitYen of 100 gives two orders: 100 yen for A and
            ' C, then 500 yen for B. Ascending keys fix that order.
            Dim grouped = Expand().
                GroupBy(Function(c) AmountOf(c, unitYen)).
                OrderBy(Function(g) g.Key)
            For Each group In grouped

                ' One BetOrder is created per distinct amount, and all of them share the race, the
                ' bet type and the source.
                Dim order As New BetOrder With {.Race = race, .BetType = Me.BetType, .UnitYen = group.Key, .Source = source}
                order.Combinations.AddRange(group)
                orders.Add(order)

            Next

            Return orders

        End Function

        ''' <summary>この買い目に使う金額（円）。<see cref="Amounts"/> に無ければ <paramref name="unitYen"/>。</summary>
        Public Function AmountOf(combination As String, unitYen As Integer) As Integer

            Dim amount As Integer
            ' Amounts is consulted only for the Normal method. Box, formation and wheel selections
            ' always use unitYen, even if Amounts still holds entries.
            If Me.Method = BetMethod.Normal AndAlso
               Amounts.TryGetValue(combination, amount) Then Return amount

            Return unitYen

        End Function

        '==== ボックス ====

        Private Function ExpandBox() As IEnumerable(Of Integer())

            ' For an unordered two-slot type, box numbers {1,2,3} give 1-2, 1-3 and 2-3. For an
            ' ordered one they give all six arrangements: 1-2, 1-3, 2-1, 2-3, 3-1 and 3-2.
            Dim slotCount = BetTypeInfo.SlotCount(_BetType)

            Dim numbers = Valid(BoxNumbers)
            ' If fewer valid distinct numbers are chosen than there are slots, no combination
            ' exists, so the result is empty rather than an error.
            If numbers.Length < slotCount Then Return Enumerable.Empty(Of Integer())()

            Return If(BetTypeInfo.IsOrdered(_BetType), Permutations(numbers, slotCount), Choose(numbers, slotCount))

        End Function

        '==== フォーメーション ====

        Private Function ExpandFormation() As IEnumerable(Of Integer())

            Dim groups = FormationGroups()

            ' The result is empty if the slot count is not 2 or 3 (groups is Nothing), or if any
            ' group has no valid number.
            If groups Is Nothing OrElse groups.Any(Function(g) g.Length = 0) Then Return Enumerable.Empty(Of Integer())()

            '各組から1つずつ選ぶ。枠でなければ同じ馬を重ねない。
            Dim results As New List(Of Integer())
            ' Bracket types pass allowSame as True, so the same bracket may fill more than one
            ' slot. Horse types skip repeated horses.
            Product(groups, 0, New List(Of Integer), results, BetTypeInfo.IsBracket(_BetType))
            Return results

        End Function

        Private Function FormationGroups() As Integer()()

            ' Only two-slot and three-slot types get groups. A one-slot type returns Nothing, and
            ' ExpandFormation treats that as empty.
            Select Case BetTypeInfo.SlotCount(_BetType)

                Case 2

                    '2頭である
                    Return {Valid(_First), Valid(_Second)}
                Case 3

                    '3頭である
                    Return {Valid(_First), Valid(_Second), Valid(_Third)}
                Case Else
                    Return Nothing
            End Select

        End Function

        ''' <summary>
        ''' Product is a depth-first cartesian product with backtracking. chosen is shared across
        ''' the recursion and restored after each branch. For example, First {1,2} and Second {2,3}
        ''' without allowSame give 1-2, 1-3, 2-2 skipped, 2-3.
        ''' </summary>
        Private Shared Sub Product(groups As Integer()(),
                                   depth As Integer,
                                   chosen As List(Of Integer),
                                   result As List(Of Integer()),
                                   allowSame As Boolean)

            If depth = groups.Length Then

                ' ToArray copies the current path, so later changes to chosen do not alter results
                ' that have already been stored.
                result.Add(chosen.ToArray())
                Return

            End If

            For Each number In groups(depth)

                If allowSame OrElse Not chosen.Contains(number) Then

                    chosen.Add(number)
                    Product(groups, depth + 1, chosen, result, allowSame)
                    ' Removing the last number undoes the Add above, which lets the next candidate
                    ' at this depth start from the same prefix.
                    chosen.RemoveAt(chosen.Count - 1)

                End If

            Next

        End Sub

        '==== ながし ====

        Private Function ExpandWheel() As IEnumerable(Of Integer())

            Dim slotCount = BetTypeInfo.SlotCount(_BetType)

            Dim axis = Valid(_AxisNumbers)
            ' For horse types, an opponent that is also an axis is removed here. This is the
            ' behavior that Notes describes. Brackets are kept because the same bracket may appear
            ' twice.
            Dim others = If(BetTypeInfo.IsBracket(_BetType),
                Valid(_Opponents),
                Valid(_Opponents).Where(Function(b) Not axis.Contains(b)).ToArray())

            ' The count is compared with the raw _AxisNumbers, so a duplicate or out-of-range axis
            ' entry gives no combinations at all instead of a silently shortened axis. The axis
            ' must also leave at least one slot for opponents.
            If slotCount < 2 OrElse axis.Length < 1 OrElse axis.Length >= slotCount OrElse axis.Length <> _AxisNumbers.Count Then Return Enumerable.Empty(Of Integer())()

            Dim othersNeeded = slotCount - axis.Length

            '相手足りないなら，
            If others.Length < othersNeeded Then Return Enumerable.Empty(Of Integer())()

            Dim results As New List(Of Integer())

            '着順が関係ない
            If Not BetTypeInfo.IsOrdered(_BetType) Then

                ' For unordered types, the axes are fixed and every set of opponents of the needed
                ' size is appended. For example, axis {5} with opponents {1,2,3} in a three-slot
                ' type gives 5-1-2, 5-1-3 and 5-2-3 before normalization.
                For Each remainder In Choose(others, othersNeeded)

                    results.Add(axis.Concat(remainder).ToArray())

                Next

                Return results

            End If

            'マルチ
            If Me.Multi Then

                For Each remainder In Choose(others, othersNeeded)

                    ' With Multi, every opponent set is joined with the axes and then arranged in
                    ' every order. For example, axis {5} with opponents {1,2} for a two-slot
                    ' ordered type gives 5-1, 1-5, 5-2 and 2-5.
                    results.AddRange(Permutations(axis.Concat(remainder).ToArray(), slotCount))

                Next

                Return results

            End If

            ' Without Multi, each axis is pinned to its finishing position. Nothing from
            ' EffectiveAxisPositions means an invalid position list, and that yields no
            ' combinations.
            Dim axisIndex = EffectiveAxisPositions()
            If axisIndex Is Nothing Then Return Enumerable.Empty(Of Integer())()

            '軸が着番通りに入った馬単，三連単
            Dim partnerPositions = Enumerable.Range(1, slotCount).
                Where(Function(p) Not axisIndex.Contains(p)).
                ToArray()

            ' Opponents fill the remaining positions in ascending position order, in every
            ' arrangement. For example, axis 5 at position 2 of 3 gives partner positions {1,3},
            ' so opponents {1,3} produce 1-5-3 and 3-5-1.
            For Each remainder In Permutations(others, othersNeeded)

                Dim combination(slotCount - 1) As Integer

                For i = 0 To axisIndex.Length - 1

                    combination(axisIndex(i) - 1) = axis(i)

                Next

                For i = 0 To othersNeeded - 1

                    combination(partnerPositions(i) - 1) = remainder(i)

                Next

                results.Add(combination)

            Next

            Return results

        End Function

        ''' <summary>軸の着順。指定が正しくなければ<c>Nothing</c>を返す．</summary>
        Private Function EffectiveAxisPositions() As Integer()

            Dim slotCount = BetTypeInfo.SlotCount(_BetType)
            Dim count = _AxisNumbers.Count

            ' With no explicit positions, the axes take the first positions in their listed order.
            ' Two axes for a three-slot type become 1st and 2nd. The count comes from the raw
            ' _AxisNumbers, which ExpandWheel has already required to match the valid axes.
            Dim positions As Integer() = If(_AxisPositions.Count = 0, Enumerable.Range(1, count).ToArray(), _AxisPositions.ToArray())

            If positions.Length <> count Then Return Nothing
            If positions.Any(Function(p) p < 1 OrElse p > slotCount) Then Return Nothing
            ' Two axes cannot share one finishing position, so repeated positions make the whole
            ' specification invalid.
            If positions.Distinct().Count() <> positions.Length Then Return Nothing

            Return positions

        End Function

        '==== 検証 ====

        ''' <summary>この選択が買い目として成り立つか。問題があれば、人が読める理由の一覧を返す（無ければ空）。</summary>
        Public Function Validate() As IReadOnlyList(Of String)

            Dim problems As New List(Of String)

            Dim slotCount = BetTypeInfo.SlotCount(_BetType)
            Dim typeName = BetTypeInfo.DisplayName(_BetType)
            Dim placeWord = If(BetTypeInfo.IsBracket(_BetType), "枠", "頭")
            Dim horseWord = If(BetTypeInfo.IsBracket(_BetType), "枠", "馬")

            Select Case Me.Method

                Case BetMethod.Normal

                    If Combinations.Count = 0 Then problems.Add("買い目を入力してください")

                    ' Typed strings are checked exactly as entered, before any normalization, so
                    ' the error message quotes them as the user wrote them.
                    Dim malformed = Combinations.Where(Function(c) Not PurchaseGuard.IsValidCombination(Me.BetType, c)).ToList()
                    If malformed.Count > 0 Then problems.Add($"{typeName}の組番として正しくありません: {String.Join(" ", malformed)}")

                    '個別に変えた金額の間違い
                    For Each combo In Amounts

                        ' Every amount override is checked, including overrides for combinations
                        ' that are no longer in Combinations.
                        If Not IsValidUnit(combo.Value) Then problems.Add($"{combo.Key} の金額が100円単位ではありません（{combo.Value}円）")

                    Next

                Case BetMethod.Box

                    CheckNumbers(_BoxNumbers, $"選んだ{horseWord}", problems)

                    ' This shares the same threshold as ExpandBox, so a box that passes this check
                    ' can produce at least one combination.
                    If Valid(_BoxNumbers).Length < slotCount Then problems.Add(If(slotCount = 1, "買う馬を選んでください", $"ボックスは{slotCount}{placeWord}以上選んでください"))

                Case BetMethod.Formation

                    If slotCount < 2 Then problems.Add($"{typeName}にフォーメーションはありません") : Exit Select

                    Dim labels = BetSelection.FormationLabels(_BetType)

                    ' Only as many groups as the type has slots are checked, and they are labeled
                    ' with FormationLabels in the same order.
                    Dim groups = {_First, _Second, _Third}.Take(slotCount).ToArray()

                    For i = 0 To slotCount - 1

                        CheckNumbers(groups(i), labels(i), problems)

                        If Valid(groups(i)).Length = 0 Then problems.Add($"{labels(i)}の{horseWord}を選んでください")

                    Next

                    ' The expansion is attempted only when each group is individually valid. Then
                    ' an empty result can only mean that every pick repeats a horse or that
                    ' PurchaseGuard rejected all combinations.
                    If problems.Count = 0 AndAlso Me.Expand().Count = 0 Then problems.Add("組み合わせができません（どの組み合わせも同じ馬が重なります）")

                Case BetMethod.Wheel

                    If slotCount < 2 Then problems.Add($"{typeName}にながしはありません") : Exit Select

                    CheckNumbers(_AxisNumbers, $"軸", problems)
                    CheckNumbers(_Opponents, "相手", problems)

                    Dim axis = Valid(_AxisNumbers)

                    ' Only a repeated number is reported here. Out-of-range numbers are reported
                    ' by CheckNumbers above.
                    If _AxisNumbers.Distinct().Count() <> _AxisNumbers.Count Then problems.Add($"軸に同じ{horseWord}が2回あります")

                    If axis.Length = 0 Then

                        problems.Add($"軸の{horseWord}を選んでください")

                    ElseIf axis.Length >= slotCount Then

                        problems.Add($"軸は{slotCount - 1}{placeWord}までです")

                    Else

                        ' Position rules matter only for ordered types without Multi, because that
                        ' is the only path in ExpandWheel that calls EffectiveAxisPositions.
                        If BetTypeInfo.IsOrdered(_BetType) AndAlso Not _Multi AndAlso EffectiveAxisPositions() Is Nothing Then problems.Add("軸の着の指定が正しくありません")

                        ' The count of usable opponents matches ExpandWheel. For horses, opponents
                        ' equal to an axis are excluded; for brackets, every valid opponent
                        ' counts.
                        Dim availableOpponents = If(BetTypeInfo.IsBracket(_BetType),
                            Valid(_Opponents).Length,
                            Valid(_Opponents).Count(Function(h) Not axis.Contains(h)))
                        Dim opponentsNeeded = slotCount - axis.Length

                        If availableOpponents < opponentsNeeded Then problems.Add(If(BetTypeInfo.IsBracket(_BetType), "相手の枠を選んでください", $"相手を軸以外から{opponentsNeeded}頭以上選んでください"))

                    End If

            End Select

            Return problems

        End Function

        ''' <summary>組み合わせられることに変わりはないが，意図と違っているかもしれない場面を人が読める形で返す．</summary>
        Public Function Notes() As IReadOnlyList(Of String)

            Dim messages As New List(Of String)

            If Me.Method = BetMethod.Wheel Then
                Dim axis = Valid(_AxisNumbers)
                ' This is a note, not a problem, because ExpandWheel still produces combinations
                ' when an axis is also listed as an opponent.
                If axis.Length > 0 AndAlso Valid(_Opponents).Any(Function(b) axis.Contains(b)) Then

                    messages.Add(If(BetTypeInfo.IsBracket(_BetType),
                                 "軸と同じ枠が相手にも選ばれています（同じ枠どうしの組番になります。その枠に2頭以上いるレースでだけ買えます）",
                                 "軸と同じ馬が相手にも選ばれています（その馬は自動で相手から外して買い目を決めます）"))

                End If
            End If

            Return messages

        End Function

        ''' <summary>フォーメーションの入力欄の見出し。着順ありの券種は着順、他は組区分け（1組目、2組目、3組目）。</summary>
        Public Shared Function FormationLabels(bt As BetType) As String()
            If Not BetTypeInfo.IsOrdered(bt) Then Return {"1組目", "2組目", "3組目"}

            Return {"1着", "2着", "3着"}
        End Function

        Private Sub CheckNumbers(numbers As IEnumerable(Of Integer), label As String, problems As List(Of String))

            ' Only the range is checked here. Duplicates are reported separately where they
            ' matter, for example for the axis.
            Dim maxNumber = BetTypeInfo.MaxNumber(_BetType)
            Dim outOfRange = numbers.Where(Function(v) v < 1 OrElse v > maxNumber).ToList()
            If outOfRange.Count > 0 Then problems.Add($"{label}に1〜{maxNumber}以外の番号があります: {String.Join(",", outOfRange)}")

        End Sub

        '==== 金額 ====

        Public Shared Function IsValidUnit(yen As Integer) As Boolean

            'JRAでは100円単位で買える。0も上限超も、どちらも買えない。
            Return yen >= 100 AndAlso yen <= MaxUnitYen AndAlso yen Mod 100 = 0

        End Function

        '==== 文字列 → 選択 ====

        ''' <summary>
        ''' 買い目の1行を解釈する。
        ''' 　・全角を半角にして読む
        ''' 　・長音記号やダッシュ類はハイフンとして読む
        ''' 　・1頭賭けのときは数字だけの組番も読んでよい（他は「1-2-3」のように区切る。1桁の馬番だけなら「123」も読む）
        ''' 　・金額に付けたいコンマは入れてよい
        ''' </summary>
        Public Shared Function ParseText(bt As BetType, text As String) As BetTextParseResult

            Dim result As New BetTextParseResult

            If String.IsNullOrWhiteSpace(text) Then Return result

            ' Every newline style is accepted, so pasted text from any source splits into lines.
            ' Empty lines produce no tokens and add nothing.
            Dim lines = NormalizeInput(text).Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            Dim lineCount = lines.Length

            For i = 1 To lineCount

                ' Commas inside amounts are removed before the split, because comma is also a
                ' separator. Without this step, "@1,400" would become "@1" and "400" instead of
                ' "@1400".
                Dim tokens = ThousandsInYen.Replace(lines(i - 1), Function(m) m.Value.Replace(",", "")) _
                    .Split({" ", vbTab, ",", "、", "/"}, StringSplitOptions.RemoveEmptyEntries)


                Dim unit As Integer? = Nothing
                Dim combos As New List(Of String)
                Dim foundBadCombo = False
                ' Error messages carry a line number only when the input has more than one line.
                Dim linePrefix As String = If(lines.Length > 1, $"{i}行目: ", "")

                For Each token In tokens

                    If token.EndsWith("円") OrElse token.StartsWith("@") Then

                        Dim yen As Integer
                        ' A token of plain digits that still fails Integer.TryParse has overflowed
                        ' Integer, so the error reports it as too large rather than unreadable.
                        If Not Integer.TryParse(token.Replace("円", "").Replace("@", ""), yen) Then

                            result.Errors.Add(If(BetSelection.DigitsOnly.IsMatch(token.Replace("円", "").Replace("@", "")),
                                $"{linePrefix}金額「{token}」が大きすぎます（上限 {MaxUnitYen:#,0}円）",
                                $"{linePrefix}金額「{token}」が読めません"))

                        ElseIf Not BetSelection.IsValidUnit(yen) Then

                            result.Errors.Add(If(yen > MaxUnitYen,
                                $"{linePrefix}金額「{token}」が大きすぎます（上限 {MaxUnitYen:#,0}円）",
                                $"{linePrefix}金額「{token}」は100円単位で書いてください"))

                        ElseIf unit.HasValue Then

                            ' The first valid amount on a line is kept, and any later amount on
                            ' the same line is reported as an error.
                            result.Errors.Add($"{linePrefix}金額が2つあります（{unit.Value}円と{yen}円）")

                        Else

                            unit = yen

                        End If

                    Else

                        Dim combo As String = Nothing

                        Dim reason = ParseCombinationToken(bt, token, combo)

                        If reason IsNot Nothing Then

                            ' If a token that fails as a combination would be a valid amount, the
                            ' error suggests adding 円. For example, "500" for a two-slot type
                            ' fails the length check and gets the hint.
                            If BetSelection.DigitsOnly.IsMatch(token) AndAlso
                                Integer.TryParse(token, Nothing) AndAlso
                                BetSelection.IsValidUnit(Integer.Parse(token)) Then reason &= $"（金額なら「{token}円」と書きます）"

                            result.Errors.Add($"{linePrefix}「{token}」{reason}")
                            foundBadCombo = True

                        Else

                            combos.Add(combo)

                        End If

                    End If

                Next

                '金額のみの場合に金額が無駄になる，を警告
                If unit.HasValue AndAlso combos.Count = 0 AndAlso Not foundBadCombo Then result.Errors.Add($"{linePrefix}金額だけで買い目がありません")

                For Each combo In combos

                    ' Duplicates are checked across all lines. The first occurrence wins,
                    ' including its amount.
                    If result.Combinations.Contains(combo) Then

                        result.Errors.Add($"{linePrefix}{combo} が重複しています")

                        Continue For

                    End If

                    result.Combinations.Add(combo)

                    ' Combinations from a line without an amount get no entry here, so AmountOf
                    ' later gives them unitYen.
                    If unit.HasValue Then result.Amounts(combo) = unit.Value

                Next

            Next

            Return result

        End Function

        ''' <summary>
        ''' 組番として1つの字句を解釈する。読めれば<c>Nothing</c>，読めないなら理由を返す．
        ''' </summary>
        Private Shared Function ParseCombinationToken(bt As BetType, token As String, ByRef combo As String) As String

            Dim slotCount = BetTypeInfo.SlotCount(bt)
            Dim placeWord = If(BetTypeInfo.IsBracket(bt), "枠", "頭")

            Dim numbers As List(Of Integer)

            ' Undelimited digits are accepted only when they cannot be ambiguous. A one-slot type
            ' takes up to two digits as one number. Otherwise each digit is one number, so "123"
            ' for three slots reads as 1, 2 and 3.
            If DigitsOnly.IsMatch(token) Then

                If slotCount = 1 Then

                    If token.Length > 2 Then Return $"は馬番を1つずつ、空白で区切って書いてください（例：1 3 12）"
                    numbers = New List(Of Integer) From {Integer.Parse(token)}

                ElseIf token.Length = slotCount Then

                    numbers = token.Select(Function(ch) AscW(ch) - AscW("0"c)).ToList()

                Else

                    Return $"は{slotCount}{placeWord}の組番として読めません（馬番が2桁になるので「1-12-3」のように区切って書いてください）"

                End If

            ElseIf Regex.IsMatch(token, "^[0-9]+([-=][0-9]+)+$") Then

                ' "=" is the unordered separator, so ordered types must use "-".
                If token.Contains("="c) AndAlso BetTypeInfo.IsOrdered(bt) Then Return $"：{BetTypeInfo.DisplayName(bt)}は着順どおりなので「-」で区切ります（「=」は着順なしの書き方）"

                Dim parts = token.Split("-"c, "="c)

                ' A part longer than two digits cannot be a valid number, for example "1-123".
                If parts.Any(Function(s) s.Length > 2) Then Return $"は組番として読めません"

                If parts.Length <> slotCount Then Return $"は{slotCount}{placeWord}の組番ではありません"
                numbers = parts.Select(Function(s) Integer.Parse(s)).ToList()

            Else

                Return $"は組番として読めません"

            End If

            If BetTypeInfo.IsBracket(bt) Then

                ' Repeats are not checked for brackets, because one bracket may appear twice in a
                ' combination.
                If numbers.Any(Function(b) b < 1 OrElse b > 8) Then Return $"：枠番は1〜{8}です"

            Else

                If numbers.Any(Function(b) b < 1 OrElse b > 18) Then Return $"：馬番は1〜{18}です"
                If numbers.Distinct().Count() <> numbers.Count Then Return "：同じ馬が2回入っています"

            End If

            ' Parsed text goes through the same Normalize as Expand, so "3-1" for an unordered
            ' type is stored in the same form Expand would produce.
            combo = Normalize(bt, numbers.ToArray())
            Return Nothing

        End Function

        ''' <summary>貼り付けた文字を、打ち込んだのと同じ文字にそろえる。</summary>
        Private Shared Function NormalizeInput(text As String) As String

            Dim normalized As String

            Try
                ' FormKC folds full-width digits and symbols into ASCII. String.Normalize throws
                ' ArgumentException for invalid Unicode, such as an unpaired surrogate.
                normalized = text.Normalize(System.Text.NormalizationForm.FormKC)
            Catch ex As ArgumentException
                '変換できない文字を含む場合（表示に使えない字など） は変換せずそのまま使う
                normalized = text
            End Try

            ' Long-vowel marks and various dash characters are all mapped to "-". These are
            ' characters a user might type or paste in place of a hyphen.
            For Each ch In {"ー"c, "‐"c, "‑"c, "‒"c, "–"c, "—"c, "―"c, "−"c, "ｰ"c}
                normalized = normalized.Replace(ch, "-"c)
            Next
            Return normalized

        End Function

        '==== 組番の正規化 ====

        ''' <summary>組番の正規化。着順なし（ボックス・ながし・枠連）は小さい順に直してから区切る。</summary>
        Public Shared Function Normalize(bt As BetType, numbers As Integer()) As String

            ' A wrong number count gives Nothing, and Expand then drops the combination. Ordered
            ' types keep the given order; unordered ones are sorted, so {5,2} formats as 2 then 5.
            If numbers Is Nothing OrElse numbers.Length <> BetTypeInfo.SlotCount(bt) Then Return Nothing

            Dim ordered = If(BetTypeInfo.IsOrdered(bt), numbers.AsEnumerable(), numbers.OrderBy(Function(n) n))

            Return BetTypeInfo.FormatCombination(bt, ordered)

        End Function

        Private Shared Function TryNumbers(combination As String) As Integer()

            If String.IsNullOrWhiteSpace(combination) Then Return Nothing

            ' Both separators are accepted, so formatted strings of either style parse back into
            ' numbers. Any non-integer part makes the whole string unusable.
            Dim parts = combination.Split("-"c, "="c)
            Dim result(parts.Length - 1) As Integer

            For i = 0 To parts.Length - 1

                If Not Integer.TryParse(parts(i), result(i)) Then Return Nothing

            Next

            Return result

        End Function

        '==== 共通 ====

        Private Function Valid(numbers As IEnumerable(Of Integer)) As Integer()

            Dim maxNumber = BetTypeInfo.MaxNumber(_BetType)
            ' Distinct keeps first-appearance order. That order matters because the wheel pairs
            ' axis(i) with position i, and Choose keeps the input order.
            Return numbers.Where(Function(n) n >= 1 AndAlso n <= maxNumber).Distinct().ToArray()

        End Function

        ''' <summary>
        ''' Permutations yields every ordered selection of k items by position, n!/(n-k)! arrays in
        ''' all. For example, 3 items with k=2 gives 6 arrays. If k is larger than the item count,
        ''' it yields nothing.
        ''' </summary>
        Private Shared Iterator Function Permutations(items As Integer(), k As Integer) As IEnumerable(Of Integer())

            If k = 0 Then

                Yield Array.Empty(Of Integer)()
                Return

            End If

            For i = 0 To items.Length - 1

                Dim first = items(i)
                ' Items are excluded by index, not by value, so equal values would still be
                ' treated as separate items.
                Dim rest = items.Where(Function(x, idx) idx <> i).ToArray()

                For Each tail In Permutations(rest, k - 1)

                    Yield {first}.Concat(tail).ToArray()

                Next

            Next

        End Function

        ''' <summary>
        ''' Choose yields k-item subsets in input order. {1,2,3} with k=2 gives {1,2}, {1,3} and
        ''' {2,3}.
        ''' </summary>
        Private Shared Iterator Function Choose(items As Integer(), k As Integer) As IEnumerable(Of Integer())

            If k = 0 Then

                Yield Array.Empty(Of Integer)()
                Return

            End If

            ' The upper bound leaves at least k-1 items after position i. If k is larger than the
            ' item count, the loop never runs and nothing is yielded.
            For i = 0 To items.Length - k

                Dim first = items(i)

                For Each tail In Choose(items.Skip(i + 1).ToArray(), k - 1)

                    Yield {first}.Concat(tail).ToArray()

                Next

            Next

        End Function

    End Class

End Namespace
