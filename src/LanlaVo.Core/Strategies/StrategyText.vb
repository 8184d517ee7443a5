' Turns a purchase strategy into display text. Describe builds the lines of each section: races,
' horse sets, how to buy, amount and narrowing. OneLine gives a single summary line instead. Both
' call TicketText for the buying part, Describe calls HorseSetText for each horse set, and the
' wording of each condition comes from StrategyEvaluator.ConditionText. Nothing here checks the
' strategy, so a strategy that fails validation still gets text, falling back to a plain join
' where its shape does not fit.
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase

Namespace Strategies

''' <summary>
''' 買い方を、見慣れた競馬の言い回しに直す（画面に出す説明の文）。
''' <para>
''' ここは<b>読むための整形</b>だけを持つ。
''' 買い目の作成は <c>BetBuilder</c> が、整合の検査は <see cref="StrategyValidator"/> が持つ。
''' どちらも UI には触れない（表示だけがアプリの持ち物）。
''' </para>
''' </summary>
Public Module StrategyText
    ''' <summary>買い方のことばを、見たままの行の集まりにして返す（レース／馬／買い方／金額／絞り込み）。</summary>
    Public Function Describe(s As PurchaseStrategy) As List(Of String)
        Dim lines As New List(Of String)

        lines.Add("■ どのレースで買うか")
        If s.RaceFilters.Count = 0 Then
            lines.Add("　すべてのレース（条件なし）")
        Else
            For Each c In s.RaceFilters
                lines.Add("　・" & StrategyEvaluator.ConditionText(c))
            Next
        End If

        ' The horse-set section is left out when there are no sets; unlike the race section, it
        ' gets no placeholder line.
        If s.HorseSets.Count > 0 Then
            lines.Add("■ どの馬を使うか")
            For Each h In s.HorseSets
                lines.Add($"　「{h.Id}」 {HorseSetText(h)}")
            Next
        End If

        lines.Add("■ どう買うか")
        lines.Add("　" & TicketText(s))
        lines.Add("■ 金額")
        lines.Add($"　1点 {s.AmountYen:#,0}円")

        Dim f = s.PostFilters
        ' A narrowing value of zero means no limit, so the narrowing heading appears only when at
        ' least one limit is positive.
        If f.MinOdds > 0 OrElse f.MaxOdds > 0 OrElse f.MaxPoints > 0 OrElse f.MaxTotalYen > 0 Then
            lines.Add("■ 絞り込み")
            If f.MinOdds > 0 Then lines.Add($"　・オッズが {f.MinOdds:0.#}倍以上の買い目だけ")
            If f.MaxOdds > 0 Then lines.Add($"　・オッズが {f.MaxOdds:0.#}倍以下の買い目だけ")
            If f.MaxPoints > 0 Then lines.Add($"　・最大 {f.MaxPoints}点（超えたら、オッズの低い順に残す）")
            If f.MaxTotalYen > 0 Then lines.Add($"　・合計 {f.MaxTotalYen:#,0}円まで（超えたら、オッズの低い順に残す）")
        End If

        Return lines
    End Function

    ''' <summary>馬の集まり1組を見たままの文に（選び方→人気／馬番→条件→並べ替え）。</summary>
    Public Function HorseSetText(h As StrategyHorseSet) As String
        ' Conditions are joined once and reused by every selector branch; an empty filter gives an
        ' empty string, which the branches test before appending condition text.
        Dim condText = String.Join("、", h.Filter.Select(Function(c) StrategyEvaluator.ConditionText(c)))
        Dim body As String
        Select Case h.Selector
            Case "popularity"
                ' Ranks are sorted and duplicates removed before formatting, so {3, 1, 3} is
                ' passed on as {1, 3}.
                Dim ranks = PopularityFormation.RanksText(
                    h.Ranks.OrderBy(Function(r) r).Distinct().ToList())
                If h.RankBase = "" Then
                    body = $"単勝 {ranks}"
                Else
                    ' With a rank base the count starts after that race field, so the popularity
                    ' wording is rewritten to count positions after the base.
                    body = $"「{StrategyCatalog.LabelOf(h.RankBase)}」の次から数えて {ranks.Replace("番人気", "番目の人気")}"
                End If
                If condText <> "" Then body &= $" のうち、{condText} の馬"
            Case "umaban"
                body = "馬番 " & String.Join("・", h.Umabans)
                If condText <> "" Then body &= $" のうち、{condText} の馬"
            Case "filter"
                body = $"条件に合う馬（{condText}）"
            ' Any other selector describes every runner when there are no conditions.
            Case Else
                body = If(condText = "", "出走する全部の馬", $"条件に合う馬（{condText}）")
        End Select

        ' Sort order and a head limit are only described for the filter and all selectors: with
        ' Take 3 and no SortBy the text reads popularity order, up to 3 horses. Other selectors
        ' only note that the first Take horses are kept.
        If h.Selector = "filter" OrElse h.Selector = "all" Then
            Dim sortKey = If(h.SortBy = "", "人気の順", $"{StrategyCatalog.LabelOf(h.SortBy)}の{If(h.SortDesc, "大きい", "小さい")}順")
            If h.Take > 0 Then
                body &= $" を{sortKey}に{h.Take}頭まで"
            ElseIf h.SortBy <> "" Then
                body &= $"（{sortKey}）"
            End If
        ElseIf h.Take > 0 Then
            body &= $"（先頭から{h.Take}頭まで）"
        End If
        Return body
    End Function

    ''' <summary>券種・組み方・並びを、見たままの文に（例：3連単 フォーメーション：1列目「本命候補」→2列目…／3連単 ながし：軸 …から、相手 …へ）。</summary>
    Public Function TicketText(s As PurchaseStrategy) As String
        Dim t = s.Ticket
        Dim bet = StrategyCatalog.BetTypeOf(t.BetType)
        Dim label = $"{t.BetType} {StrategyCatalog.StructureDisplay(t.Structure)}"
        Dim cols = t.Columns.Select(Function(c) $"「{c}」").ToList()

        Select Case t.Structure
            Case "fixedPatterns"
                Return $"{label}：人気の順位で {String.Join("、", t.FixedPatterns)}"
            Case "formation"
                ' The joined-column layout needs a known bet type and exactly one column per slot;
                ' otherwise the Select falls through to the generic join at the end.
                If bet.HasValue AndAlso cols.Count = BetTypeInfo.SlotCount(bet.Value) Then
                    '順序のある券種は「→」、ない券種は「－」でつなぎ、列の役割を見出しで添える。
                    Dim ranks = BetSelection.FormationLabels(bet.Value)
                    Dim conn = If(BetTypeInfo.IsOrdered(bet.Value), " → ", " － ")
                    Return $"{label}：" & String.Join(conn, cols.Select(Function(n, i) $"{ranks(i)}{n}"))
                End If
            Case "nagashi"
                If cols.Count >= 2 Then
                    ' Every column but the last is an axis and the last is the partner set, so
                    ' columns A, B, C read as axes A and B, partner C.
                    Return $"{label}：軸 {String.Join("・", cols.Take(cols.Count - 1))} から、相手 {cols.Last()} へ"
                End If
        End Select
        Return $"{label}：{String.Join("・", cols)}"
    End Function

    ''' <summary>買い方の一行の説明（一覧の見出し・バッジの下）。</summary>
    Public Function OneLine(s As PurchaseStrategy) As String
        ' A non-blank summary wins and is returned trimmed; otherwise the line is built from the
        ' race conditions, TicketText and the amount per point.
        If Not String.IsNullOrWhiteSpace(s.Summary) Then Return s.Summary.Trim()
        Dim scope = If(s.RaceFilters.Count > 0, String.Join("、", s.RaceFilters.Select(Function(c) StrategyEvaluator.ConditionText(c))), "すべてのレース")
        Return $"{scope} のとき、{TicketText(s)}（1点 {s.AmountYen:#,0}円）"
    End Function

End Module
End Namespace
