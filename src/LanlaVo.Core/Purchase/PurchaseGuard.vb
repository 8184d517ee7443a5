' Validates bet orders before purchase and returns every violated rule as a message in a
' GuardResult, rather than stopping at the first failure. Check wraps one order in an array and
' delegates to CheckBatch. CheckBatch checks amounts, combination grammar, duplicates, total point
' count, race state, the deadline from the injected clock, the settings caps and an optional
' balance. IsValidCombination is shared and parses one combination string by its bet type's slot
' count, separator, number range and ordering.
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>
    ''' 購入前のガード。買い目の文法・点数・締切・購入可能額
    ''' （設計書 4.6・6.4）。
    ''' </summary>
    Public NotInheritable Class PurchaseGuard

        Private ReadOnly _settings As PurchaseSettings
        Private ReadOnly _clock As Infrastructure.IClock

        ''' <summary>
        ''' Accepts 1 to 99 with no leading zero or sign, so "7" and "18" pass while "07" and "100"
        ''' fail; MaxNumber narrows the range further.
        ''' </summary>
        Private Shared ReadOnly PlainNumber As New Regex("^[1-9][0-9]?$", RegexOptions.Compiled)

        Public Sub New(settings As PurchaseSettings, clock As Infrastructure.IClock)
            _settings = settings
            _clock = clock
        End Sub

        Public ReadOnly Property Settings As PurchaseSettings
            Get
                Return _settings
            End Get
        End Property

        ''' <summary>単一の買い目を検査する。</summary>
        Public Function Check(order As BetOrder, race As RaceInfo,
                              Optional balanceYen As Integer? = Nothing) As GuardResult
            Return CheckBatch({order}, race, balanceYen)
        End Function

        ''' <summary>まとめて検査する。1件でも違反があれば禁止。</summary>
        Public Function CheckBatch(orders As IReadOnlyList(Of BetOrder), race As RaceInfo,
                                   Optional balanceYen As Integer? = Nothing) As GuardResult
            Dim result As New GuardResult()

            ' Returns early with a single reason, so the later checks never run on a null or empty
            ' list.
            If orders Is Nothing OrElse orders.Count = 0 Then
                result.Reasons.Add("買い目がありません")
                Return result
            End If

            ' --- 構造的な整合 ---
            If orders.Select(Function(o) o.Race).Distinct().Count() > 1 Then
                result.Reasons.Add("別のレースの注文が混ざっています")
            End If
            For Each o In orders
                ' 150 fails because 150 Mod 100 = 50, and 0 fails the minimum; AddOnce keeps one
                ' message per distinct amount across orders.
                If o.UnitYen < 100 OrElse o.UnitYen Mod 100 <> 0 Then
                    AddOnce(result, $"1点の金額が100円単位ではありません（{o.UnitYen}円）")
                End If
                If o.Combinations.Count = 0 Then
                    AddOnce(result, "買い目がありません")
                End If
                ' Only the first malformed combination of each order is reported.
                Dim bad = o.Combinations.FirstOrDefault(Function(c) Not IsValidCombination(o.BetType, c))
                If bad IsNot Nothing Then
                    AddOnce(result, $"買い目の形式が正しくありません（{BetTypeInfo.DisplayName(o.BetType)} {bad}）")
                End If
            Next

            ' --- 重複 ---
            Dim combinations = orders.SelectMany(Function(o) o.Combinations.Select(Function(c) $"{BetTypeInfo.DisplayName(o.BetType)} {c}")).ToList()
            ' Keys include the bet type's display name, so the same string under two bet types is
            ' not a duplicate.
            Dim duplicates = combinations.GroupBy(Function(c) c).Where(Function(g) g.Count() > 1).Select(Function(g) g.Key).ToList()
            If duplicates.Count > 0 Then
                result.Reasons.Add($"同じ買い目が重複しています（{String.Join("、", duplicates)}）")
            End If

            ' --- 点数の上限 ---
            If combinations.Count > _settings.MaxPointsPerOrder Then
                ' The count is of all combinations across every order, not per order.
                result.Reasons.Add($"点数が上限を超えています（{combinations.Count}点 > {_settings.MaxPointsPerOrder}点。上限は設定で変えられます）")
            End If

            ' --- レース情報との整合 ---
            If race Is Nothing Then
                result.Reasons.Add("レース情報がありません")
            Else
                If orders.Any(Function(o) o.Race <> race.Key) Then
                    result.Reasons.Add("注文とレース情報が一致しません")
                End If
                If race.Status = RaceSaleStatus.Cancelled Then
                    result.Reasons.Add("レースは中止です")
                End If
                If race.Status = RaceSaleStatus.Closed Then
                    result.Reasons.Add("発売は終了しています")
                End If
                ' For example, with a 60-second margin and the deadline 45 seconds away, 45 < 60
                ' adds a reason; after the deadline, remaining is negative and the message shows
                ' 0.
                Dim remaining = race.Deadline - _clock.Now
                If remaining < TimeSpan.FromSeconds(_settings.DeadlineMarginSeconds) Then
                    result.Reasons.Add($"締切{_settings.DeadlineMarginSeconds}秒前を過ぎています（残り{Math.Max(0, CInt(remaining.TotalSeconds))}秒）")
                End If
            End If

            ' --- 合計金額の上限 ---
            Dim total As Long = orders.Sum(Function(o) o.TotalYenLong)
            ' The sum is a Long, so many large orders cannot overflow an Integer before the
            ' comparison.
            If total > _settings.MaxPerRaceYen Then
                result.Reasons.Add($"1回の購入の上限を超えます（{total:#,0}円 > 上限{_settings.MaxPerRaceYen:#,0}円。上限は設定で変えられます）")
            End If

            ' --- 購入可能額との比較 ---
            If balanceYen.HasValue AndAlso total > balanceYen.Value Then
                ' Skipped entirely when no balance is passed.
                result.Reasons.Add($"購入可能額が足りません（{balanceYen.Value:#,0}円 < {total:#,0}円）")
            End If

            Return result
        End Function

        ''' <summary>
        ''' Avoids repeating the same message when several orders fail the same way.
        ''' </summary>
        Private Shared Sub AddOnce(r As GuardResult, reason As String)
            If Not r.Reasons.Contains(reason) Then r.Reasons.Add(reason)
        End Sub

        ''' <summary>買い目の文法。'-' は順序あり、'=' は順序なし</summary>
        Public Shared Function IsValidCombination(bt As BetType, combination As String) As Boolean
            If String.IsNullOrWhiteSpace(combination) Then Return False
            Dim slots = BetTypeInfo.SlotCount(bt)
            Dim bracket = BetTypeInfo.IsBracket(bt)
            ' Multi-slot types must use exactly their own separator: ordered types use '-' as in
            ' "1-2-3", others use '='.
            If slots > 1 Then
                ' '-' と '=' の混在不可。式別で記号が決まる
                Dim sep = If(BetTypeInfo.IsOrdered(bt), "-"c, "="c)
                Dim wrong = If(BetTypeInfo.IsOrdered(bt), "="c, "-"c)
                If combination.Contains(wrong) OrElse Not combination.Contains(sep) Then Return False
            End If
            ' Splitting on both separators lets the slot count be checked the same way for every
            ' type; "1-2" for a three-slot type fails here.
            Dim parts = combination.Split("-"c, "="c)
            If parts.Length <> slots Then Return False
            Dim max = BetTypeInfo.MaxNumber(bt)
            Dim numbers As New List(Of Integer)
            For Each p In parts
                If Not PlainNumber.IsMatch(p) Then Return False
                ' Parsing cannot fail here, because PlainNumber has already matched one or two
                ' digits.
                Dim n = Integer.Parse(p)
                If n > max Then Return False
                numbers.Add(n)
            Next
            ' 同じ番号は枠番の式別だけで認める
            If Not bracket AndAlso numbers.Distinct().Count() <> slots Then Return False
            ' 順序なしの '=' は昇順で書く
            If slots > 1 AndAlso Not BetTypeInfo.IsOrdered(bt) Then
                ' Unordered combinations must be ascending, so "2=5" passes and "5=2" fails; equal
                ' neighbours such as "3=3" pass only for bracket types.
                For i = 1 To numbers.Count - 1
                    If numbers(i) < numbers(i - 1) OrElse
                       (numbers(i) = numbers(i - 1) AndAlso Not bracket) Then Return False
                Next
            End If
            Return True
        End Function
    End Class
End Namespace
