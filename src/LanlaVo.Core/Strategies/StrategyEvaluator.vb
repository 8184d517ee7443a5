' Applies one purchase strategy to one race and returns the tickets to buy, along with reasons,
' problems and messages for display. Evaluate runs the steps in order: it validates the strategy,
' checks the race filters, resolves each horse set to horse numbers, and builds combinations for
' the ticket structure. For bracket bet types it then turns those into bracket pairs, removes
' duplicates and combinations without odds, and applies the post-filters for odds range, point
' count and budget. Entries in Problems stop evaluation early and leave later result fields unset.
' Messages are informational only. The comparison helpers read values written with full-width
' digits, units, time notation or yes/no words.
Imports System.Text
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase

Namespace Strategies

    ''' <summary>戦略を1レースに当てはめ、買い目を計算する本体です。UIには何も表示しません。</summary>
    Public Module StrategyEvaluator

        ''' <summary>時刻（11:00）をチェックする正規表現。</summary>
        Private ReadOnly TimeRe As New Regex("^(?<h>\d{1,2})[:：](?<m>\d{2})$", RegexOptions.Compiled)
        ''' <summary>数値をチェックする正規表現。</summary>
        Private ReadOnly NumRe As New Regex("^[+\-]?\d+(\.\d+)?", RegexOptions.Compiled)

        ''' <summary>戦略を1レースに当てはめます。</summary>
        Public Function Evaluate(strategy As PurchaseStrategy,
                                 data As StrategyRaceData) As StrategyEvalResult
            ' The amount is copied first so that every early return still carries it.
            Dim result As New StrategyEvalResult With {.AmountYen = strategy.AmountYen}

            ' Validation runs before the race data is touched, so a broken strategy is reported
            ' even when data is Nothing.
            Dim validationProblems = StrategyValidator.Validate(strategy)
            If validationProblems.Count > 0 Then
                result.Problems.AddRange(validationProblems)
                Return result
            End If
            If data Is Nothing Then
                result.Problems.Add("レースの情報がありません。")
                Return result
            End If

            ' BetTypeOf returns a nullable here, and .Value is read directly only after validation
            ' has passed. RequiredBetTypes checks for Nothing instead.
            Dim bt = StrategyCatalog.BetTypeOf(strategy.Ticket.BetType).Value
            result.BetType = bt

            ' Popularity ranks come from win odds, so any strategy that uses them cannot be
            ' evaluated until win odds exist.
            If NeedsWinOdds(strategy) AndAlso Not data.HasWinOdds Then
                result.Problems.Add("単勝のオッズがまだ無いため、人気が分かりません。")
                Return result
            End If

            ' --- レース条件 ---
            Dim raceOk = True
            ' Every condition is checked without stopping at the first failure, so FilterReasons
            ' lists all of them. A missing value (Nothing) always fails and is shown as "no value
            ' yet". An empty value is shown as "none".
            For Each c In strategy.RaceFilters
                Dim [value] = data.RaceValue(c.Field)
                Dim ok = [value] IsNot Nothing AndAlso Compare([value], c.Op, c.Value)
                result.FilterReasons.Add($"{If(ok, "○", "×")} {ConditionText(c)}（実際: {If([value] Is Nothing, "まだ値がありません", If([value] = "", "なし", [value]))}）")
                If Not ok Then raceOk = False
            Next
            result.RaceOk = raceOk
            ' When the race is rejected, only FilterReasons and RaceOk are filled in.
            If Not raceOk Then Return result

            ' --- 馬決め ---
            Dim sets As New Dictionary(Of String, List(Of Integer))
            ' Sets are stored by Id for BuildCombos. If two sets share an Id, the later one
            ' overwrites the earlier in the dictionary, but both still appear in SetSummary.
            For Each hs In strategy.HorseSets
                Dim ums = ResolveHorseSet(hs, data, result.Messages)
                sets(hs.Id) = ums
                result.SetSummary.Add($"「{hs.Id}」" & If(ums.Count = 0, "該当なし", String.Join("・", ums)))
            Next

            ' --- 買い目を組む ---
            Dim combos = BuildCombos(strategy.Ticket, bt, sets, data, result.Messages)
            ' Conversion to bracket pairs happens before normalization, so the odds keys below are
            ' bracket keys, not horse keys.
            If BetTypeInfo.IsBracket(bt) Then
                combos = ToBracketCombos(combos, data, result.Messages)
            End If

            ' Builds a lookup from combination key to popularity rank, used to fill each ticket's
            ' Popularity.
            Dim snap = data.OddsOf(bt)
            Dim hasOdds = data.HasOdds(bt)
            Dim popText As New Dictionary(Of String, Integer)
            If hasOdds Then
                For Each r In snap.Ranked()
                    popText(r.Combination) = r.Popularity
                Next
            End If

            ' オッズが無い組番は買い目に含めません（馬券にならないため）。
            Dim seen As New HashSet(Of String)
            Dim kept As New List(Of StrategyTicketResult)
            Dim missingOdds = 0
            For Each u In combos
                ' Normalize returning Nothing drops the combination. The HashSet keeps only the
                ' first of any combinations that normalize to the same key.
                Dim key = BetSelection.Normalize(bt, u)
                If key Is Nothing OrElse Not seen.Add(key) Then Continue For
                Dim t As New StrategyTicketResult With {.Combination = key}
                If hasOdds Then
                    Dim ov As OddsValue
                    ' With an odds snapshot, a key that is absent or not available is dropped and
                    ' counted. Without one, every combination is kept with no odds.
                    If Not snap.Values.TryGetValue(key, ov) OrElse Not ov.IsAvailable Then
                        missingOdds += 1
                        Continue For
                    End If
                    t.Odds = ov
                    ' Passing the property ByRef writes back TryGetValue's default, so an unranked
                    ' combination gets Popularity 0.
                    popText.TryGetValue(key, t.Popularity)
                End If
                kept.Add(t)
            Next
            If missingOdds > 0 Then
                result.Messages.Add($"オッズの無い組番を{missingOdds}点除きました。")
            End If

            ' --- 買い目の最終絞り込み ---
            Dim pf = strategy.PostFilters
            ' Integer division turns the budget into a point count. For example, 1000 yen at 300
            ' yen per ticket allows 3 points. A MaxTotalYen of 0 means no budget cap.
            Dim budgetCap = If(pf.MaxTotalYen > 0, pf.MaxTotalYen \ result.AmountYen, Integer.MaxValue)
            ' The effective cap is the smaller of MaxPoints and the budget cap. For example,
            ' MaxPoints 5 with a budget cap of 3 gives 3. If both are 0, there is no limit.
            Dim maxPointsEff = Math.Min(If(pf.MaxPoints > 0, pf.MaxPoints, Integer.MaxValue), budgetCap)

            ' Odds-range filtering and trimming to the cheapest tickets both need odds. Without
            ' odds, the unfiltered tickets are returned together with a problem.
            If (pf.MinOdds > 0 OrElse pf.MaxOdds > 0 OrElse kept.Count > maxPointsEff) AndAlso Not hasOdds Then
                result.Problems.Add($"{BetTypeInfo.DisplayName(bt)}のオッズがまだ無いため、絞り込みができません。")
                result.Tickets = kept
                Return result
            End If

            Dim beforeFilter = kept.Count
            ' Both bounds are inclusive and are compared against Odds.Low.
            If pf.MinOdds > 0 Then kept = kept.Where(Function(t) t.Odds.Low >= pf.MinOdds).ToList()
            If pf.MaxOdds > 0 Then kept = kept.Where(Function(t) t.Odds.Low <= pf.MaxOdds).ToList()
            If kept.Count > maxPointsEff Then
                ' Over the cap, the lowest-odds tickets survive, with ties broken by combination
                ' order. For example, a cap of 3 over odds 2.1, 8.0, 3.4 and 5.0 keeps 2.1, 3.4
                ' and 5.0.
                kept = kept.OrderBy(Function(t) t.Odds.Low).ThenBy(Function(t) BetTypeInfo.CombinationOrder(t.Combination)).Take(maxPointsEff).ToList()
            End If
            ' Counts removals by odds range and by the cap, but not combinations dropped earlier
            ' for missing odds.
            result.DroppedByFilter = beforeFilter - kept.Count
            ' Whatever the trimming order, tickets are returned in combination display order.
            result.Tickets = kept.OrderBy(Function(t) BetTypeInfo.CombinationOrder(t.Combination)).ToList()

            If result.Tickets.Count = 0 Then result.Messages.Add("買い目が0点です（当てはまる馬がいないか、絞り込みで全部外れました）。")

            Return result
        End Function

        ''' <summary>人気を使うため、単勝のオッズが必要かどうかを返します。</summary>
        Private Function NeedsWinOdds(s As PurchaseStrategy) As Boolean
            ' Fixed patterns are written as popularity ranks, so they need win odds.
            If s.Ticket.Structure = "fixedPatterns" Then Return True
            If s.RaceFilters.Any(Function(c) c.Field.StartsWith("odds.win.", StringComparison.Ordinal) OrElse
                                         c.Field = "race.headCount") Then Return True
            ' Any set not chosen by horse number, or any set with a per-horse filter, may depend
            ' on popularity.
            If s.HorseSets.Any(Function(h) h.Selector <> "umaban" OrElse h.Filter.Count > 0) Then Return True
            Return False
        End Function

        ''' <summary>買い目を作るのに必要なオッズの券種を返します。</summary>
        Public Function RequiredBetTypes(s As PurchaseStrategy) As IReadOnlyList(Of BetType)
            ' Win is always included first. Place is folded into Win, and duplicates are skipped.
            Dim list As New List(Of BetType) From {BetType.Win}
            Dim add = Sub(bt As BetType)
                          Dim b = If(bt = BetType.Place, BetType.Win, bt)
                          If Not list.Contains(b) Then list.Add(b)
                      End Sub
            Dim tb = StrategyCatalog.BetTypeOf(s.Ticket.BetType)
            If tb IsNot Nothing Then add(tb.Value)
            ' Both filter fields and popularity base fields are scanned for an "odds.<key>."
            ' prefix, which maps to that odds type's bet type.
            Dim fields = s.RaceFilters.Select(Function(c) c.Field).Concat(s.HorseSets.Select(Function(h) h.RankBase))
            For Each f In fields
                For Each kv In StrategyCatalog.OddsTypeNames
                    If f.StartsWith($"odds.{kv.Key}.", StringComparison.Ordinal) Then add(kv.Value)
                Next
            Next
            Return list
        End Function

        ''' <summary>
        ''' List and substring operators quote the value before the operator phrase. Other operators
        ''' show an empty value as "(空)".
        ''' </summary>
        Public Function ConditionText(c As StrategyCondition) As String
            Dim name = StrategyCatalog.LabelOf(c.Field)
            Select Case c.Op
                Case "in", "notin", "contains", "notcontains"
                    Return $"{name} が「{c.Value}」{StrategyCatalog.OpDisplay(c.Op)}"
                Case Else
                    Return $"{name} {StrategyCatalog.OpDisplay(c.Op)} {If(c.Value = "", "（空）", c.Value)}"
            End Select
        End Function

        ''' <summary>文字列を数値として読み取ります（時刻は分に直します）。</summary>
        Private Function TryNum(s As String, ByRef d As Double) As Boolean
            ' Converts the input to half-width characters, tries it as a time, and then tries it
            ' as a plain number once units are removed.
            If s Is Nothing Then Return False
            ' 比べられるよう、全角の英数字記号を半角にそろえます。
            Dim b As New StringBuilder(s.Length)
            For Each ch In s
                ' Full-width ASCII forms U+FF01 to U+FF5E shift down by 0xFEE0 to their ASCII
                ' equivalents, and the ideographic space becomes a normal space. For example,
                ' "１２：３０" becomes "12:30".
                If ch >= "！"c AndAlso ch <= "～"c Then
                    b.Append(ChrW(AscW(ch) - &HFEE0))
                ElseIf ch = "　"c Then
                    b.Append(" "c)
                Else
                    b.Append(ch)
                End If
            Next
            Dim t = b.ToString().Trim()
            Dim m = TimeRe.Match(t)
            If m.Success Then
                ' Times become minutes since midnight. For example, "11:00" becomes 660, so time
                ' values can be compared numerically.
                d = Integer.Parse(m.Groups("h").Value, Globalization.CultureInfo.InvariantCulture) * 60 + Integer.Parse(m.Groups("m").Value, Globalization.CultureInfo.InvariantCulture)
                Return True
            End If
            ' Removes thousands separators and unit suffixes. For example, "1,200m" becomes "1200"
            ' and "2.5倍" becomes "2.5". Every lowercase m is removed, wherever it appears.
            t = t.Replace(",", "").Replace("円", "").Replace("倍", "").Replace("頭", "").Replace("kg", "").Replace("m", "").Trim()
            Dim m2 = NumRe.Match(t)
            If Not m2.Success OrElse m2.Length <> t.Length Then Return False
            Return Double.TryParse(m2.Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d)
        End Function

        ''' <summary>画面の入力チェック用：値が数字として認められるか返します。</summary>
        Public Function IsNumber(s As String) As Boolean
            ' Times such as "11:00" also count as numbers here.
            Dim d As Double
            Return TryNum(s, d)
        End Function

        ''' <summary>「2,3,7」のようなカンマ区切りを分解します。</summary>
        Public Function SplitList(value As String) As List(Of String)
            ' Null becomes an empty list. Japanese and full-width commas and slashes also act as
            ' separators, and blank entries are dropped.
            Return (If(value, "")).Split({","c, "、"c, "，"c, "/"c, "／"c},
                                       StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).
                                       Where(Function(x) x <> "").ToList()
        End Function

        ''' <summary>
        ''' Returns Nothing for anything it does not recognize, so SameValue falls through to a text
        ''' comparison.
        ''' </summary>
        Private Function NormBool(s As String) As String
            Select Case (If(s, "")).Trim().ToLowerInvariant()
                Case "はい", "true", "yes", "あり" : Return "true"
                Case "いいえ", "false", "no", "なし" : Return "false"
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>空白を取り除きます。</summary>
        Private Function NoSpace(s As String) As String
            ' Only half-width spaces, ideographic spaces and tabs are removed.
            Return If(s, "").Replace(" ", "").Replace(ChrW(&H3000), "").Replace(vbTab, "")
        End Function

        ''' <summary>比べる値が等しいかどうか返します。書き方に左右されないようにします。</summary>
        Private Function SameValue(a As String, b As String) As Boolean
            Dim da As Double, db As Double
            ' Values are compared as numbers first. For example, "１２００" and "1,200m" both read as
            ' 1200 and are equal.
            If TryNum(a, da) AndAlso TryNum(b, db) Then Return Math.Abs(da - db) < 0.000001
            Dim ba = NormBool(a), bb = NormBool(b)
            If ba IsNot Nothing AndAlso bb IsNot Nothing Then Return ba = bb
            Dim na = NoSpace(a), nb = NoSpace(b)
            If String.Equals(na, nb, StringComparison.OrdinalIgnoreCase) Then Return True
            ' After the plain case-insensitive check, short forms are expanded: "ダ" matches "ダート",
            ' and "せん" or "セ" matches "セン".
            Dim ca = If(na = "ダ", "ダート", If(na = "せん" OrElse na = "セ", "セン", na))
            Dim cb = If(nb = "ダ", "ダート", If(nb = "せん" OrElse nb = "セ", "セン", nb))
            Return String.Equals(ca, cb, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function Compare(actual As String, op As String, expected As String) As Boolean
            ' Both sides are trimmed, and Nothing is treated as an empty string.
            Dim a = If(actual, "").Trim(), b = If(expected, "").Trim()
            Select Case op
                Case "in" : Return SplitList(b).Any(Function(x) SameValue(a, x))
                Case "notin" : Return Not SplitList(b).Any(Function(x) SameValue(a, x))
                Case "contains", "notcontains"
                    ' An empty expected value never matches, so "contains" is false and
                    ' "notcontains" is true.
                    Dim has = b <> "" AndAlso NoSpace(a).IndexOf(NoSpace(b), StringComparison.OrdinalIgnoreCase) >= 0
                    Return If(op = "contains", has, Not has)
                Case "==" : Return SameValue(a, b)
                Case "!=" : Return Not SameValue(a, b)
            End Select
            Dim da As Double, db As Double
            ' Ordering operators need both sides to be numeric, and an unknown operator returns
            ' false. For example, "11:30" < "12:00" compares 690 with 720 and is true.
            If Not (TryNum(a, da) AndAlso TryNum(b, db)) Then Return False
            Select Case op
                Case "<" : Return da < db
                Case "<=" : Return da <= db
                Case ">" : Return da > db
                Case ">=" : Return da >= db
                Case Else : Return False
            End Select
        End Function

        ''' <summary>
        ''' A horse passes only if every condition holds. A missing field value fails, and an empty
        ''' filter list passes.
        ''' </summary>
        Private Function MatchesAll(r As StrategyRunner, filter As List(Of StrategyCondition)) As Boolean
            For Each c In filter
                Dim v = StrategyRaceData.HorseValue(r, c.Field)
                If v Is Nothing OrElse Not Compare(v, c.Op, c.Value) Then Return False
            Next
            Return True
        End Function

        ''' <summary>馬決めを行います。</summary>
        Private Function ResolveHorseSet(hs As StrategyHorseSet,
                                         data As StrategyRaceData,
                                         messages As List(Of String)) As List(Of Integer)
            Dim list As New List(Of Integer)
            Select Case hs.Selector
                ' RankBase shifts the ranks by a race value. For example, a base value of 3 with
                ' ranks 1 and 2 selects the 4th and 5th favourites. CInt rounds any fractional
                ' base.
                Case "popularity"
                    Dim offset = 0
                    If hs.RankBase <> "" Then
                        Dim bv As Double
                        If Not TryNum(data.RaceValue(hs.RankBase), bv) Then
                            messages.Add($"「{hs.Id}」：基準の {StrategyCatalog.LabelOf(hs.RankBase)} の値がまだ無いため、馬を選べません。")
                            Return list
                        End If
                        offset = CInt(bv)
                    End If
                    Dim missing As New List(Of Integer)
                    For Each rank In hs.Ranks
                        Dim r = data.Runners.FirstOrDefault(Function(x) x.Popularity = rank + offset)
                        ' Ranks with no horse are collected and reported together in one message.
                        If r IsNot Nothing Then list.Add(r.Number) Else missing.Add(rank + offset)
                    Next
                    If missing.Count > 0 Then
                        messages.Add($"「{hs.Id}」：{String.Join("・", missing)}番人気の馬がいません（このレースは{data.Runners.Count}頭）。")
                    End If
                Case "umaban"
                    For Each u In hs.Umabans
                        ' Only numbers of horses that are running are kept, and each number that
                        ' is not running is reported.
                        If data.Runners.Any(Function(x) x.Number = u) Then
                            list.Add(u)
                        Else
                            messages.Add($"「{hs.Id}」：馬番 {u} は出走していません。")
                        End If
                    Next
                ' Any other selector picks runners by the filter, then optionally sorts and takes
                ' them.
                Case Else
                    Dim pick = data.Runners.Where(Function(r) MatchesAll(r, hs.Filter)).ToList()
                    If hs.SortBy <> "" Then
                        Dim en = Function(rr As StrategyRunner) As Double
                                     Dim dd As Double
                                     If TryNum(StrategyRaceData.HorseValue(rr, hs.SortBy), dd) Then Return dd
                                     ' Horses whose sort value is not numeric are placed last in
                                     ' either sort direction.
                                     Return If(hs.SortDesc, Double.MinValue, Double.MaxValue)
                                 End Function
                        pick = If(hs.SortDesc, pick.OrderByDescending(en), pick.OrderBy(en)).ToList()
                    End If
                    If hs.Take > 0 Then pick = pick.Take(hs.Take).ToList()
                    list = pick.Select(Function(x) x.Number).ToList()
            End Select
            ' Popularity and horse-number sets apply the filter afterwards. In that case Take is
            ' applied only when a filter is present.
            If hs.Selector = "popularity" OrElse hs.Selector = "umaban" Then
                If hs.Filter.Count > 0 Then
                    Dim beforeCheck = list.Count
                    list = list.Where(Function(u) data.Runners.Any(Function(r) r.Number = u AndAlso MatchesAll(r, hs.Filter))).ToList()
                    If list.Count < beforeCheck Then
                        messages.Add($"「{hs.Id}」：条件に合わない{beforeCheck - list.Count}頭を除きました。")
                    End If
                    If hs.Take > 0 Then list = list.Take(hs.Take).ToList()
                End If
            End If
            ' Distinct keeps the first occurrence, so the selection order is preserved.
            Return list.Distinct().ToList()
        End Function

        ''' <summary>馬番の組み合わせを作ります。</summary>
        Private Function BuildCombos(t As StrategyTicket,
                                     bt As BetType,
                                     sets As Dictionary(Of String, List(Of Integer)),
                                     data As StrategyRaceData,
                                     messages As List(Of String)) As List(Of Integer())
            Dim slots = BetTypeInfo.SlotCount(bt)
            Dim ordered = BetTypeInfo.IsOrdered(bt)
            Dim combos As New List(Of Integer())

            ' An unknown set Id yields an empty list, which leads to no combinations rather than
            ' an error.
            Dim setsOf = Function(id As String) As List(Of Integer)
                             Dim s As List(Of Integer) = Nothing
                             If Not sets.TryGetValue(id, s) Then Return New List(Of Integer)()
                             Return s
                         End Function

            Select Case t.Structure
                Case "fixedPatterns"
                    For Each p In t.FixedPatterns
                        ' Each pattern's popularity ranks map to horse numbers. The whole pattern
                        ' is dropped if any rank has no horse.
                        Dim ums = StrategyValidator.ParsePattern(p).Select(Function(r) data.Runners.FirstOrDefault(Function(x) x.Popularity = r)).ToList()
                        If Not ums.Any(Function(x) x Is Nothing) Then combos.Add(ums.Select(Function(x) x.Number).ToArray())
                    Next
                    If combos.Count < t.FixedPatterns.Count Then
                        messages.Add($"人気の固定パターンのうち{t.FixedPatterns.Count - combos.Count}つは、その人気の馬がいないため外しました。")
                    End If
                Case "single"
                    ' Only the first column is used. With as many horses as slots, the result is
                    ' one combination in set order. With fewer, Combinations returns nothing.
                    Dim src = setsOf(t.Columns(0))
                    If slots = 1 Then
                        combos.AddRange(src.Select(Function(u) New Integer() {u}))
                    ElseIf src.Count = slots Then
                        combos.Add(src.ToArray())
                    Else
                        If src.Count > slots Then
                            messages.Add($"「通常」ですが馬が{src.Count}頭いるので、ボックスとして組みました。")
                        End If
                        combos = Combinations(src, slots, ordered)
                    End If
                Case "box"
                    ' The box draws on the union of all its columns, with each horse counted once.
                    Dim src = t.Columns.SelectMany(Function(id) setsOf(id)).Distinct().ToList()
                    If slots = 1 Then
                        combos.AddRange(src.Select(Function(u) New Integer() {u}))
                    Else
                        combos = Combinations(src, slots, ordered)
                    End If
                Case "formation", "nagashi"
                    Dim cols = t.Columns.Select(Function(id) setsOf(id)).ToList()
                    ' Missing columns repeat the last one. For example, a two-column nagashi for a
                    ' three-slot bet uses the second column again. Extra columns are ignored.
                    While cols.Count < slots
                        cols.Add(cols(cols.Count - 1))
                    End While
                    combos = Product(cols.Take(slots).ToList())
            End Select
            Return combos
        End Function

        ''' <summary>組み合わせを作ります。</summary>
        Private Function Combinations(src As List(Of Integer), k As Integer, ordered As Boolean) As List(Of Integer())
            Dim result As New List(Of Integer())
            Dim n = src.Count
            If n < k Then Return result
            If ordered Then
                ' For ordered bet types, the product of k copies gives every arrangement with no
                ' repeated horse.
                Return Product(Enumerable.Repeat(src, k).ToList())
            End If
            ' Walks index tuples in lexicographic order. For n=4 and k=2, that is (0,1), (0,2),
            ' (0,3), (1,2), (1,3), (2,3), which is 6 combinations.
            Dim idx = Enumerable.Range(0, k).ToArray()
            Do
                result.Add(idx.Select(Function(pos) src(pos)).ToArray())
                Dim i = k - 1
                ' Finds the rightmost index that can still advance. Position i can reach at most
                ' n-k+i.
                While i >= 0 AndAlso idx(i) = n - k + i : i -= 1 : End While
                If i < 0 Then Exit Do
                idx(i) += 1
                ' The indices after the advanced one restart as consecutive values.
                For j = i + 1 To k - 1 : idx(j) = idx(j - 1) + 1 : Next
            Loop
            Return result
        End Function

        ''' <summary>各列から1頭ずつ、同じ馬を重ねずに選んだ組み合わせをすべて返します。</summary>
        Private Function Product(cols As List(Of List(Of Integer))) As List(Of Integer())
            Dim result As New List(Of Integer())
            Dim current As New List(Of Integer)()
            ' The lambda is declared before it is assigned so that it can call itself.
            Dim walk As Action(Of Integer) = Nothing
            walk = Sub(depth)
                       If depth = cols.Count Then result.Add(current.ToArray()) : Return
                       For Each u In cols(depth)
                           ' The same horse is never used twice. For example, columns [1,2] and
                           ' [2,3] give {1,2}, {1,3} and {2,3}. An empty column yields no
                           ' combinations.
                           If current.Contains(u) Then Continue For
                           current.Add(u)
                           walk(depth + 1)
                           ' The shared current list must be popped after each branch, or later
                           ' branches would inherit earlier choices.
                           current.RemoveAt(current.Count - 1)
                       Next
                   End Sub
            walk(0)
            Return result
        End Function

        ''' <summary>馬番の組み合わせを枠番の組み合わせに変えます。</summary>
        Private Function ToBracketCombos(combos As List(Of Integer()),
                                         data As StrategyRaceData,
                                         messages As List(Of String)) As List(Of Integer())
            ' Runners with bracket 0 or less are left out. Combinations containing them are
            ' dropped.
            Dim bracketByNumber = data.Runners.Where(Function(r) r.Bracket > 0).ToDictionary(Function(r) r.Number, Function(r) r.Bracket)
            If bracketByNumber.Count = 0 Then
                messages.Add("枠番が分からないため、枠連の買い目を作れません。")
                Return New List(Of Integer())()
            End If
            ' Counts how many runners are in each bracket.
            Dim size = bracketByNumber.Values.GroupBy(Function(b) b).ToDictionary(Function(g) g.Key, Function(g) g.Count())
            Dim result As New List(Of Integer())
            For Each u In combos
                Dim b1 As Integer, b2 As Integer
                If u.Length = 2 AndAlso bracketByNumber.TryGetValue(u(0), b1) AndAlso bracketByNumber.TryGetValue(u(1), b2) Then
                    ' A same-bracket pair is kept only if that bracket has at least two runners.
                    ' Any combination that is not a pair is dropped.
                    If b1 <> b2 OrElse size(b1) >= 2 Then
                        result.Add({b1, b2})
                    End If
                End If
            Next
            Return result
        End Function

    End Module

End Namespace
