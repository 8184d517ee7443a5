' Checks whether a purchase strategy can be saved and returns messages for the editor, where an
' empty list means it passes. Validate walks the amount, race conditions, horse sets, ticket and
' narrowing values in that order. It hands each condition to CheckCondition along with the field
' definition looked up in StrategyCatalog. The horse set ids it gathers on the way are later used
' to check that ticket columns name existing sets and that no set goes unused. ParsePattern is
' also public and reads fixed popularity patterns such as 4-5-1.
Imports LanlaVo.Core.Models

Namespace Strategies

''' <summary>
''' 「保存できる買い方」かの整合の検査を持つ。見るのは、レース条件の項目と値・比べ方、
''' 馬の集まりの選び方と指定、券種と組み方、絞り込みの値。
''' <para>
''' ここは<b>正すため</b>の検査だけを持つ。文の整形は <see cref="StrategyText"/>、
''' 買い目の作成は <c>BetBuilder</c> が持つ。画面のことばには触れず、
''' 相手は <c>PurchaseStrategy</c> の形と値（項目の定義は <see cref="StrategyCatalog"/>）。
''' </para>
''' </summary>
Public Module StrategyValidator
    ''' <summary>
    ''' 買い方が<b>保存できるか</b>を検査し、見つかった問題を文の集まりで返す（空なら問題なし）。
    ''' 返すものはエディタの帯にそのまま出る。
    ''' </summary>
    Public Function Validate(s As PurchaseStrategy) As List(Of String)
        ' Errors build up instead of stopping at the first, so every problem can be shown at once;
        ' only a missing strategy or an unknown bet type returns early.
        Dim errors As New List(Of String)
        If s Is Nothing Then
            errors.Add("買い方がありません。")
            Return errors
        End If

        ' The amount must be a multiple of 100 from 100 to 400000: 0 and 150 fail this test, while
        ' 400100 passes it but fails the next one.
        If s.AmountYen < 100 OrElse s.AmountYen Mod 100 <> 0 Then
            errors.Add($"1点の金額は100円単位です（今は {s.AmountYen}円）。")
        End If
        If s.AmountYen > 400000 Then
            errors.Add($"1点の金額が大きすぎます（{s.AmountYen:#,0}円）。")
        End If

        For Each c In s.RaceFilters
            Dim fd = StrategyCatalog.FindRaceField(c.Field)
            If fd Is Nothing Then
                errors.Add($"レースの条件「{c.Field}」は、このアプリでは使えません。")
                ' An unknown field has no type to check against, so its operator and value are not
                ' checked.
                Continue For
            End If
            CheckCondition(c, fd, "レースの条件", errors)
        Next

        '馬の集まりの名を集め、買い方の列が指す先を確かめるのに使う。
        Dim validSets As New List(Of String)
        For Each h In s.HorseSets
            Dim who = $"馬の集まり「{h.Id}」"
            If h.Id = "" Then errors.Add("名前の無い馬の集まりがあります。")
            If validSets.Contains(h.Id) Then
                errors.Add($"{who}が2つあります。")
            End If
            ' Ids are added even when empty or repeated, so a second set with the same id is
            ' reported as a duplicate but still counts as a valid column target.
            validSets.Add(h.Id)
            ' Selector-specific and field checks run only for a known selector; an unknown
            ' selector gets one message and nothing else about that set is checked.
            If Not StrategyCatalog.Selectors.Contains(h.Selector) Then
                errors.Add($"{who}の選び方「{h.Selector}」が正しくありません。")
            Else
                Select Case h.Selector
                    Case "popularity"
                        If h.Ranks.Count = 0 Then errors.Add($"{who}に、人気の指定がありません。")
                        If h.Ranks.Any(Function(r) r < 1 OrElse r > 18) _
                        Then errors.Add($"{who}の人気は 1〜18 で指定します。")
                    Case "umaban"
                        If h.Umabans.Count = 0 Then errors.Add($"{who}に、馬番の指定がありません。")
                        If h.Umabans.Any(Function(u) u < 1 OrElse u > 18) _
                        Then errors.Add($"{who}の馬番は 1〜18 で指定します。")
                    Case "filter"
                        If h.Filter.Count = 0 Then errors.Add($"{who}に、馬の条件がありません。")
                End Select
                ' A rank base must be a numeric race field and is only allowed with the popularity
                ' selector; both messages can appear for the same set.
                If h.RankBase <> "" Then
                    Dim base = StrategyCatalog.FindRaceField(h.RankBase)
                    If base Is Nothing OrElse base.DataType <> "数値" _
                    Then errors.Add($"{who}の人気の基準「{h.RankBase}」は使えません（数値の項目だけ）。")
                    If h.Selector <> "popularity" Then errors.Add($"{who}：人気の基準は、人気で選ぶときだけ使えます。")
                End If
                If h.SortBy <> "" AndAlso StrategyCatalog.FindHorseField(h.SortBy) Is Nothing _
                Then errors.Add($"{who}の並べ替え「{h.SortBy}」は使えません。")
                If h.Take < 0 Then errors.Add($"{who}の頭数（take）が負です。")
                ' Unknown horse fields are reported and skipped, and the rest are checked with the
                ' set's name as the start of each message.
                For Each c In h.Filter
                    Dim fd = StrategyCatalog.FindHorseField(c.Field)
                    If fd Is Nothing Then errors.Add($"{who}の条件「{c.Field}」は、このアプリでは使えません。")
                    Dim owner = who & "の条件"
                    If fd IsNot Nothing Then CheckCondition(c, fd, owner, errors)
                Next
            End If
        Next

        Dim t = s.Ticket
        Dim bt = StrategyCatalog.BetTypeOf(t.BetType)
        If Not bt.HasValue Then
            errors.Add($"券種「{t.BetType}」が正しくありません。")
            ' Without a known bet type the slot count is unknown, so the column, structure and
            ' narrowing checks are all skipped.
            Return errors
        End If
        Dim slots = BetTypeInfo.SlotCount(bt.Value)

        '買い方の列が、ある馬の集まりを指しているか
        For Each col In t.Columns
            If Not validSets.Contains(col) _
            Then errors.Add($"買い方が、無い馬の集まり「{col}」を使っています。")
        Next
        Select Case t.Structure
            Case "single", "box"
                If t.Columns.Count = 0 Then errors.Add("買う馬が決まっていません（馬の集まりが空です）。")
                If t.Structure = "single" AndAlso t.Columns.Count > 1 _
                Then errors.Add("「通常」は、馬の集まりを1つだけ使います。")
            Case "formation"
                ' A single-slot bet type has no formation; otherwise one column per slot is
                ' required, e.g. three columns for a three-slot bet.
                If slots = 1 Then
                    errors.Add($"{t.BetType}にフォーメーションはありません。")
                ElseIf t.Columns.Count <> slots Then
                    errors.Add($"{t.BetType}のフォーメーションは、馬の集まりを{slots}つ並べます（今は{t.Columns.Count}つ）。")
                End If
            Case "nagashi"
                If slots = 1 Then
                    errors.Add($"{t.BetType}にながしはありません。")
                ElseIf t.Columns.Count < 2 OrElse t.Columns.Count > slots Then
                    errors.Add($"{t.BetType}のながしは、軸と相手の馬の集まりを2〜{slots}つ並べます（今は{t.Columns.Count}つ）。")
                End If
            Case "fixedPatterns"
                If t.FixedPatterns.Count = 0 Then errors.Add("人気の固定パターンが空です。")
                For Each pat In t.FixedPatterns
                    Dim ranks = ParsePattern(pat)
                    ' Each pattern must parse to exactly one distinct rank per slot: for a
                    ' three-slot bet 4-5-1 passes, while 4-4-1 and 4-5 fail.
                    If ranks Is Nothing OrElse ranks.Count <> slots OrElse ranks.Distinct().Count() <> slots _
                    Then errors.Add($"人気の固定パターン「{pat}」が{t.BetType}に合いません（人気を{slots}つ、「-」でつなぎます）。")
                Next
            Case Else
                errors.Add($"組み方「{t.Structure}」が正しくありません。")
        End Select
        ' Fixed patterns choose horses by rank alone, so sets are not required there; for every
        ' other structure each defined set must appear among the columns.
        If t.Structure <> "fixedPatterns" Then
            Dim unused = validSets.Where(Function(i) Not t.Columns.Contains(i)).ToList()
            If unused.Count > 0 Then errors.Add($"買い方に使っていない馬の集まりがあります（{String.Join("・", unused)}）。")
        End If

        Dim f = s.PostFilters
        ' Zero means no limit, so only negative values are rejected, and the range checks below
        ' skip zero values.
        If f.MinOdds < 0 OrElse f.MaxOdds < 0 OrElse f.MaxPoints < 0 OrElse f.MaxTotalYen < 0 _
        Then errors.Add("絞り込みの値が負です。")
        If f.MinOdds > 0 AndAlso f.MaxOdds > 0 AndAlso f.MinOdds > f.MaxOdds _
        Then errors.Add("絞り込みのオッズの下限が、上限より大きくなっています。")
        ' Skipped when the amount is below 100, since that amount has already been reported.
        If f.MaxTotalYen > 0 AndAlso s.AmountYen >= 100 AndAlso f.MaxTotalYen < s.AmountYen _
        Then errors.Add("合計の上限が、1点の金額より小さくなっています。")
        ' Distinct merges repeated messages, such as a missing set used in two columns or several
        ' sets with no name.
        Return errors.Distinct().ToList()
    End Function

    ''' <summary>人気固定の文字列（例「4-5-1」）を順位の並びにする。読めない・範囲外・空なら Nothing。</summary>
    Public Function ParsePattern(pattern As String) As List(Of Integer)
        Dim ranks As New List(Of Integer)
        ' Dash, >, arrow and = all separate ranks, and empty pieces are dropped, so 4--5 reads as
        ' 4, 5; a Nothing pattern is read as empty.
        For Each tok In If(pattern, "").Split(New Char() {"-"c, ">"c, "→"c, "="c}, StringSplitOptions.RemoveEmptyEntries)
            Dim n As Integer
            ' NumberStyles.None rejects signs and decimal points, and any rank outside 1 to 18
            ' makes the whole pattern unreadable.
            If Not Integer.TryParse(tok.Trim(), Globalization.NumberStyles.None,
                                    Globalization.CultureInfo.InvariantCulture, n) OrElse n < 1 OrElse n > 18 Then Return Nothing
            ranks.Add(n)
        Next
        ' A pattern with no numbers, such as separators alone, also returns Nothing.
        Return If(ranks.Count = 0, Nothing, ranks)
    End Function

    ''' <summary>1つの条件の比べ方・値を、項目の型に照らして検査する。owner は帯に出す文の頭。</summary>
    Private Sub CheckCondition(c As StrategyCondition, f As StrategyField, owner As String,
                        errors As List(Of String))
        Dim label = StrategyCatalog.LabelOf(c.Field)
        ' With an unknown operator the value cannot be judged, so the check stops after one
        ' message.
        If Not StrategyCatalog.Ops.Contains(c.Op) Then
            errors.Add($"{owner}「{label}」の演算子「{c.Op}」が正しくありません。")
            Return
        End If
        Dim numOp = {"<", "<=", ">", ">="}.Contains(c.Op)
        Dim strOp = {"contains", "notcontains"}.Contains(c.Op)
        ' An empty value passes only on a text field with an operator other than the size and
        ' contains comparisons; e.g. == with an empty value on a text field passes, while
        ' contains, or any operator on a numeric field, fails.
        If c.Value = "" AndAlso (numOp OrElse strOp OrElse f.DataType <> "文字列") Then
            errors.Add($"{owner}「{label}」の値が空です。")
            Return
        End If
        Select Case f.DataType
            Case "数値"
                If strOp Then
                    errors.Add($"{owner}「{label}」は数値なので、「含む」「含まない」は使えません。")
                ElseIf c.Op = "in" OrElse c.Op = "notin" Then
                    ' For in and notin the value is a list, so each item split by
                    ' StrategyEvaluator.SplitList must be numeric.
                    If StrategyEvaluator.SplitList(c.Value).Any(Function(v) Not StrategyEvaluator.IsNumber(v)) _
                    Then errors.Add($"{owner}「{label}」の値「{c.Value}」に、数値でないものがあります。")
                ElseIf Not StrategyEvaluator.IsNumber(c.Value) Then
                    errors.Add($"{owner}「{label}」の値「{c.Value}」が数値ではありません。")
                End If
            Case "真偽"
                If c.Op <> "==" AndAlso c.Op <> "!=" Then
                    errors.Add($"{owner}「{label}」は「はい」「いいえ」なので、＝ か ≠ だけ使えます。")
                ElseIf c.Value <> "はい" AndAlso c.Value <> "いいえ" Then
                    errors.Add($"{owner}「{label}」の値は「はい」か「いいえ」です（今は「{c.Value}」）。")
                End If
            Case Else
                ' Text fields and any other field type accept size comparisons only when the value
                ' itself is numeric.
                If numOp AndAlso Not StrategyEvaluator.IsNumber(c.Value) _
                Then errors.Add($"{owner}「{label}」は文字なので、大小の比較はできません。")
        End Select
    End Sub

End Module
End Namespace
