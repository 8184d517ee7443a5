' Turns popularity-range presets into trifecta or trio formation selections. Complete lays saved
' presets over the six defaults, and Validate uses ParseRanks to check each column's range text.
' PopularityOrder ranks horse numbers that are not scratched by win-odds popularity, and Build
' maps each column's ranks through that order into a BetSelection. Build expects PopularityOrder's
' list as its second argument, because rank r is read at index r - 1. Build reports failures as
' text in PresetSelection.Problem instead of throwing.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 3連単・3連複の「人気ベースの3列定型」フレームワーク（推奨機能2）。
    ''' 着順表現（1着/2着/3着 または 1頭目/2頭目/3頭目）ごとに人気レンジを指定し、
    ''' 単勝オッズの人気に変換してフォーメーションを組む。
    ''' </summary>
    Public Module PopularityFormation

        ' 人気レンジの1要素: "1-3" / "4"（区切りは ","/"、"/空白/"・"）。
        Private ReadOnly RangeRe As New Regex(
            "^(?<a>\d{1,2})(\s*[-〜~]\s*(?<b>\d{1,2}))?$",
            RegexOptions.Compiled)

        ''' <summary>既定プレセット（3連単・3連複の無難／中荒れ／大荒れ）。</summary>
        Public Function DefaultPresets() As List(Of FormationPreset)
            ' There are six defaults, three per bet type. Complete walks this list in order, so
            ' its result always has these six slots in this order.
            Return New List(Of FormationPreset) From {
                New FormationPreset With {.BetType = BetType.Trifecta, .Name = "無難", .First = "1-2", .Second = "1-3", .Third = "1-5"},
                New FormationPreset With {.BetType = BetType.Trifecta, .Name = "中荒れ", .First = "3-5", .Second = "1-5", .Third = "1-7"},
                New FormationPreset With {.BetType = BetType.Trifecta, .Name = "大荒れ", .First = "6-10", .Second = "1-5", .Third = "1-5"},
                New FormationPreset With {.BetType = BetType.Trio, .Name = "無難", .First = "1-2", .Second = "1-5", .Third = "1-5"},
                New FormationPreset With {.BetType = BetType.Trio, .Name = "中荒れ", .First = "1-3", .Second = "1-5", .Third = "6-10"},
                New FormationPreset With {.BetType = BetType.Trio, .Name = "大荒れ", .First = "1-3", .Second = "6-10", .Third = "6-12"}
            }
        End Function

        ''' <summary>既定プレセットの各枠を保存済みで置き換える（保存済みを優先、無ければ既定）。Nothing の要素は無視する。</summary>
        Public Function [Complete](presets As IEnumerable(Of FormationPreset)) As List(Of FormationPreset)
            ' A null argument counts as no saved presets, and null entries are dropped so the
            ' match below never touches Nothing.
            Dim saved = If(presets, Enumerable.Empty(Of FormationPreset)()).Where(Function(p) p IsNot Nothing).ToList()
            Dim result As New List(Of FormationPreset)
            For Each d In DefaultPresets()
                ' 保存済みの最初の一致を採用（重複があれば先頭優先）。
                Dim hit = saved.FirstOrDefault(Function(p) p.BetType = d.BetType AndAlso p.Name = d.Name)
                ' Only the BetType and Name pair is matched. A saved preset whose name matches no
                ' default is never returned, and a hit replaces the whole default, ranges
                ' included.
                result.Add(If(hit, d))
            Next
            Return result
        End Function

        ''' <summary>券種ごとの列の表示名（3連単＝着順表現／3連複＝頭目表現）。</summary>
        Public Function ColumnLabels(bt As BetType) As String()
            Return If(BetTypeInfo.IsOrdered(bt), {"1着", "2着", "3着"}, {"1頭目", "2頭目", "3頭目"})
        End Function

        ''' <summary>人気レンジの文字列を人気順位の集合に解釈する。読めなければ Nothing。</summary>
        Public Function ParseRanks(text As String) As IReadOnlyList(Of Integer)
            If String.IsNullOrWhiteSpace(text) Then Return Nothing
            Dim norm As String
            Try
                ' FormKC folds full-width digits and commas to ASCII, so '１-３' still matches the
                ' regex. The wave dash is left as is, which is why the regex accepts it. An
                ' ArgumentException from invalid Unicode counts as unreadable.
                norm = text.Normalize(NormalizationForm.FormKC)
            Catch ex As ArgumentException
                Return Nothing
            End Try

            ' SortedSet removes overlaps and keeps ascending order, which RanksText needs to group
            ' runs; for example, '5-7,1,6' gives 1,5,6,7.
            Dim found As New SortedSet(Of Integer)
            ' A hyphen is not a separator, so '1-3,6-7' splits into '1-3' and '6-7'. Doubled
            ' separators leave empty pieces, which are skipped.
            For Each part In norm.Split(New Char() {","c, "、"c, " "c, "・"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim m = RangeRe.Match(part.Trim())
                ' One unreadable piece rejects the whole text instead of being skipped.
                If Not m.Success Then Return Nothing
                Dim a = Integer.Parse(m.Groups("a").Value, CultureInfo.InvariantCulture)
                Dim b = If(m.Groups("b").Success, Integer.Parse(m.Groups("b").Value, CultureInfo.InvariantCulture), a)
                ' A bare number a becomes the range a..a. Ranks must lie within 1..18 and a range
                ' must not run backwards, so '0', '3-1' and '5-19' all give Nothing.
                If a < 1 OrElse b < a OrElse b > 18 Then Return Nothing
                For r = a To b : found.Add(r) : Next
            Next
            ' This is reached when the text holds only separators, such as ','.
            If found.Count = 0 Then Return Nothing
            Return found.ToList()
        End Function

        ''' <summary>プレセットが有効なら Nothing、無効ならその理由（名前・列名・値を具体的に）。</summary>
        Public Function Validate(p As FormationPreset) As String
            If p.BetType <> BetType.Trifecta AndAlso p.BetType <> BetType.Trio Then
                Return $"{p.Name}：券種は3連単か3連複です"
            End If
            Dim labels = ColumnLabels(p.BetType)
            Dim vals = New String() {p.First, p.Second, p.Third}
            For i = 0 To 2
                ' Only the first unreadable column is reported.
                If ParseRanks(vals(i)) Is Nothing Then
                    Return $"{BetTypeInfo.DisplayName(p.BetType)} {p.Name}の{labels(i)}「{vals(i)}」を読めません（「1-3」「1,3,5-7」のように、1〜18の人気で書きます）"
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>表示用のレンジ文字列（人気順位の集合 → "1〜3・5・7〜9番人気" 形式）。</summary>
        Public Function RanksText(ranks As IReadOnlyList(Of Integer)) As String
            Dim parts As New List(Of String)
            Dim i As Integer = 0
            Do While i < ranks.Count
                Dim j = i
                ' This extends j over consecutive ranks starting at i. It relies on ascending,
                ' duplicate-free input, as ParseRanks produces.
                Do While j + 1 < ranks.Count AndAlso ranks(j + 1) = ranks(j) + 1
                    j += 1
                Loop
                ' For example, 1,2,3,5,7,8 forms runs 1-3, 5 and 7-8, giving '1〜3・5・7・8番人気'. A
                ' two-rank run is joined with a dot, not a tilde. An empty list yields only the
                ' suffix.
                Select Case j - i
                    Case 0 : parts.Add(ranks(i).ToString(CultureInfo.InvariantCulture))
                    Case 1 : parts.Add($"{ranks(i)}・{ranks(j)}")
                    Case Else : parts.Add($"{ranks(i)}〜{ranks(j)}")
                End Select
                i = j + 1
            Loop
            Return String.Join("・", parts) & "番人気"
        End Function

        ''' <summary>単勝オッズの人気順に馬番号を返す（除外馬は除く）。</summary>
        Public Function PopularityOrder(win As OddsSnapshot, horses As IEnumerable(Of HorseEntry)) As IReadOnlyList(Of Integer)
            If win Is Nothing Then Return Array.Empty(Of Integer)()
            ' Scratched numbers are gathered so the loop can skip them. A null horse list means no
            ' horse is scratched.
            Dim scratched = (If(horses, Enumerable.Empty(Of HorseEntry)())).Where(Function(h) h.Scratched) _
                .Select(Function(h) h.Number).ToHashSet()
            Dim order As New List(Of Integer)

            ' Entries with popularity 0 or less are left out. The rest are sorted by popularity,
            ' and only those whose Combination parses as a single integer are kept. Index 0 of the
            ' result is the favourite.
            For Each r In win.Ranked().Where(Function(x) x.Popularity > 0).OrderBy(Function(x) x.Popularity)
                Dim num As Integer
                If Integer.TryParse(r.Combination, num) AndAlso Not scratched.Contains(num) Then order.Add(num)
            Next
            Return order
        End Function

        ''' <summary>人気レンジを人気順の馬番号から解決して買い目を組む（推奨機能2の本体。純粋関数）。</summary>
        ''' <remarks>どの組み合わせも同じ馬が重なって点数が0になる場合は Problem を返す。</remarks>
        Public Function Build(p As FormationPreset, popularityOrder As IReadOnlyList(Of Integer)) As PresetSelection
            Dim r As New PresetSelection
            ' Because Validate runs first, the ParseRanks calls below never return Nothing.
            Dim problem = Validate(p)
            If problem IsNot Nothing Then
                r.Problem = problem
                Return r
            End If

            If popularityOrder Is Nothing OrElse popularityOrder.Count = 0 Then
                r.Problem = "単勝のオッズがまだ無いため、人気が分かりません（発売が始まってから押してください）。"
                Return r
            End If
            ' The field size here is the number of ranked horses that are not scratched, not the
            ' number of entries.
            Dim horseCount = popularityOrder.Count

            Dim labels = ColumnLabels(p.BetType)
            Dim vals = New String() {p.First, p.Second, p.Third}
            Dim cols As New List(Of (Label As String, Ranks As IReadOnlyList(Of Integer), Horses As List(Of Integer)))
            For i = 0 To 2
                Dim colRanks = ParseRanks(vals(i))
                ' Ranks beyond the field are dropped without a message, and only a column left
                ' empty fails. For example, '6-10' in an 8-horse race keeps 6,7,8.
                Dim onCard = colRanks.Where(Function(x) x <= horseCount).ToList()
                If onCard.Count = 0 Then
                    ' The text is parsed again so the message shows the full requested range, not
                    ' the trimmed one.
                    r.Problem = $"{BetTypeInfo.DisplayName(p.BetType)} {p.Name}：{labels(i)}の{RanksText(ParseRanks(vals(i)))}にあたる馬がいません（このレースは{horseCount}頭）。"
                    Return r
                End If
                ' The onCard filter keeps r - 1 within the list, so the third favourite is read at
                ' index 2.
                cols.Add((labels(i), onCard, onCard.Select(Function(x) popularityOrder(x - 1)).ToList()))
            Next

            Dim sel As New BetSelection With {
                .BetType = p.BetType, .Method = BetMethod.Formation,
                .First = cols(0).Horses, .Second = cols(1).Horses, .Third = cols(2).Horses}
            Dim points = sel.Expand().Count
            If points = 0 Then
                r.Problem = $"{BetTypeInfo.DisplayName(p.BetType)} {p.Name}：組み合わせができません（どの組み合わせも同じ馬が重なります）。"
                Return r
            End If

            r.Selection = sel
            r.Description = $"{BetTypeInfo.DisplayName(p.BetType)} {p.Name}：" &
                String.Join("／", cols.Select(Function(c) $"{c.Label} {RanksText(c.Ranks)}（{String.Join("・", c.Horses)}）")) &
                $"  {points}点"
            Return r
        End Function

    End Module

    ''' <summary>人気レンジの解決結果。Problem が入っていれば解決できていない（画面に出す）。</summary>
    Public NotInheritable Class PresetSelection
        ''' <summary>解決済みの買い目。</summary>
        Public Property Selection As BetSelection
        ''' <summary>読めない・解決できない理由（成功時は Nothing）。</summary>
        Public Property Problem As String
        ''' <summary>
        ''' Every failure path leaves Description empty; only a successful Build fills it.
        ''' </summary>
        Public Property Description As String = ""
    End Class

End Namespace
