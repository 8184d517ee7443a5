' Splits three-column bets into plans that each fit one submission. MaxPointsFor turns a per-point
' stake, in units of 100 yen, into the number of points one submission may carry, capped by both
' the point limit and the yen limit. BuildFormationPlans and BuildBoxPlans normalize the columns
' and count distinct combinations through EnumerateCombos. They then either return one plan or
' halve the largest column again and again through SplitRecursive. After a split, VerifyPlans
' re-enumerates every plan and throws unless the plans together cover exactly the original
' combinations, once each and within the cap.
Option Strict On
Option Explicit On

''' <summary>
''' IPAT に1回の送信で通せる最大点数(255)と、それを超える
''' フォーメーション／ボックス馬券を 255点以下へ自動分割する。
''' </summary>
Public Module IpatBetLimits

    ''' <summary>
    ''' Point cap per submission; the yen cap below can lower it further in MaxPointsFor.
    ''' </summary>
    Public Const MaxPointsPerSubmission As Integer = 255
    Public Const MaxYenPerSubmission As Long = 1000000

    ''' <summary>
    ''' One submission: three columns plus the combination count MakePlan computed for them;
    ''' VerifyPlans recounts from the columns instead of reading Points.
    ''' </summary>
    Public Class BetPlan
        Public Property Col1 As New List(Of Integer)
        Public Property Col2 As New List(Of Integer)
        Public Property Col3 As New List(Of Integer)
        Public Property Points As Integer
    End Class

    ''' <summary>
    ''' Stake per point is units × 100 yen, and the cap is the smaller of 255 and the whole points
    ''' that fit under the yen limit. Example: units 50 gives 5,000 yen, 1,000,000 \ 5,000 = 200, so
    ''' 200; units 3 gives 3,333, clipped to 255. Zero or negative units count as 1.
    ''' </summary>
    Public Function MaxPointsFor(units As Integer) As Integer
        If units <= 0 Then units = 1
        Dim ptYen As Long = CLng(units) * 100L
        Dim limit As Long = MaxYenPerSubmission \ ptYen
        ' Reaches zero once one point costs more than the yen cap, e.g. units 20,000 gives
        ' 2,000,000 yen and an integer quotient of 0.
        If limit <= 0 Then
            Throw New Exception(
                $"1点あたり {ptYen:N0}円 は1回の投票の上限({MaxYenPerSubmission:N0}円)を超えています。金額を下げてください。")
        End If
        Return CInt(Math.Min(CLng(MaxPointsPerSubmission), limit))
    End Function

    ''' <summary>
    ''' Returns the MaxPointsFor value unchanged, exception included.
    ''' </summary>
    Public Function MaxTicketsFor(units As Integer) As Integer
        Return MaxPointsFor(units)
    End Function

    ''' <summary>
    ''' 3列（適用列）から有効な買い目を列挙する。
    ''' ordered=True は順序あり、False は順序なしとして扱う。
    ''' 重複馬を除き、同一組み合わせの重複も除く。
    ''' </summary>
    Public Function EnumerateCombos(ordered As Boolean,
                                    c1 As IEnumerable(Of Integer),
                                    c2 As IEnumerable(Of Integer),
                                    c3 As IEnumerable(Of Integer)) As List(Of String)
        Dim result As New List(Of String)
        Dim dup As New HashSet(Of String)

        If c1 Is Nothing OrElse c2 Is Nothing OrElse c3 Is Nothing Then
            Return result
        End If

        ' Example, unordered, columns {1,2}, {2,3}, {3}: only 1-2-3 survives, because every other
        ' pick repeats a horse.
        For Each a In c1
            For Each b In c2
                For Each c In c3
                    ' A pick that repeats a horse across positions is not a bet and is dropped.
                    If a = b OrElse b = c OrElse a = c Then Continue For
                    Dim key As String
                    If ordered Then
                        key = $"{a}-{b}-{c}"
                    Else
                        ' Sorting gives one key per set of horses, so 2-1-3 and 1-2-3 both become
                        ' "1-2-3" when order doesn't matter.
                        Dim s As Integer() = {a, b, c}
                        Array.Sort(s)
                        key = $"{s(0)}-{s(1)}-{s(2)}"
                    End If
                    ' The result keeps first-seen order; the set only filters repeats.
                    If dup.Add(key) Then result.Add(key)
                Next
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' 3列全体を、各回最大 MaxPointsFor(units) 点まで自動分割する。
    ''' </summary>
    Public Function BuildFormationPlans(ordered As Boolean,
                                        c1 As IEnumerable(Of Integer),
                                        c2 As IEnumerable(Of Integer),
                                        c3 As IEnumerable(Of Integer),
                                        units As Integer) As List(Of BetPlan)
        Dim l1 As List(Of Integer) = NormalizeColumn(c1)
        Dim l2 As List(Of Integer) = NormalizeColumn(c2)
        Dim l3 As List(Of Integer) = NormalizeColumn(c3)
        ' The normalized, sorted lists are used both for counting and for the later halving, so
        ' the counts match the split.
        Dim allCombos As List(Of String) = EnumerateCombos(ordered, l1, l2, l3)
        Dim plans As New List(Of BetPlan)
        Dim capacity As Integer = MaxPointsFor(units)
        ' A total that fits, including zero from an empty column, returns one plan without passing
        ' through VerifyPlans.
        If allCombos.Count <= capacity Then
            plans.Add(MakePlan(ordered, l1, l2, l3))
            Return plans
        End If

        ' Plans are appended depth-first, with the first half of each split before the second.
        SplitRecursive(ordered, l1, l2, l3, capacity, plans, 0)
        ' Verification rejects the whole split rather than return plans that miss, repeat or add
        ' combinations.
        VerifyPlans(ordered, allCombos, plans, capacity)
        Return plans
    End Function

    ''' <summary>ボックス指定：3列に同じ馬群を入れてフォーメーション分割する。</summary>
    Public Function BuildBoxPlans(ordered As Boolean,
                                  horses As IEnumerable(Of Integer),
                                  units As Integer) As List(Of BetPlan)
        ' The same normalized list fills all three columns, so each combination draws three
        ' different horses from the group.
        Dim list As List(Of Integer) = NormalizeColumn(horses)
        If EnumerateCombos(ordered, list, list, list).Count <= MaxPointsFor(units) Then
            ' When the box fits in one submission, this returns a list holding a single plan.
            Return New List(Of BetPlan) From {MakePlan(ordered, list, list, list)}
        End If
        Return BuildFormationPlans(ordered, list, list, list, units)
    End Function

    ''' <summary>与えられた3列の点数を数える。</summary>
    Public Function CountPoints(ordered As Boolean,
                                c1 As IEnumerable(Of Integer),
                                c2 As IEnumerable(Of Integer),
                                c3 As IEnumerable(Of Integer)) As Integer
        Return EnumerateCombos(ordered,
                               NormalizeColumn(c1),
                               NormalizeColumn(c2),
                               NormalizeColumn(c3)).Count
    End Function

    ''' <summary>
    ''' Null becomes an empty column, which makes any enumeration using it return nothing.
    ''' </summary>
    Private Function NormalizeColumn(src As IEnumerable(Of Integer)) As List(Of Integer)
        If src Is Nothing Then Return New List(Of Integer)()
        Return src.Distinct().OrderBy(Function(x) x).ToList()
    End Function

    Private Function MakePlan(ordered As Boolean,
                              l1 As List(Of Integer),
                              l2 As List(Of Integer),
                              l3 As List(Of Integer)) As BetPlan
        ' The columns are copied, so later changes to the caller's or the recursion's lists don't
        ' reach the plan.
        Return New BetPlan With {
            .Col1 = l1.ToList(),
            .Col2 = l2.ToList(),
            .Col3 = l3.ToList(),
            .Points = EnumerateCombos(ordered, l1, l2, l3).Count
        }
    End Function

    Private Sub SplitRecursive(ordered As Boolean,
                               l1 As List(Of Integer),
                               l2 As List(Of Integer),
                               l3 As List(Of Integer),
                               maxPoints As Integer,
                               [out] As List(Of BetPlan),
                               depth As Integer)
        ' An empty column yields no combinations, so this branch adds no plan.
        If l1.Count = 0 OrElse l2.Count = 0 OrElse l3.Count = 0 Then Return

        Dim points As Integer = EnumerateCombos(ordered, l1, l2, l3).Count
        If points = 0 Then Return

        If points <= maxPoints Then
            [out].Add(MakePlan(ordered, l1, l2, l3))
            Return
        End If

        ' Stops runaway splitting once more than 16 halvings deep or past 300 collected plans.
        If depth >= 16 OrElse [out].Count > 300 Then
            Throw New Exception("買い目が多すぎて自動分割できませんでした。点数を減らしてください。")
        End If

        ' Picks the longest column holding at least two horses; because the comparison is strict,
        ' a tie goes to the earlier column. Example: sizes 10, 8, 8 split column 1 into 5 and 5.
        Dim cols As New List(Of List(Of Integer)) From {l1, l2, l3}
        Dim split As Integer = -1
        For i As Integer = 0 To 2
            If cols(i).Count > 1 Then
                If split < 0 OrElse cols(i).Count > cols(split).Count Then
                    split = i
                End If
            End If
        Next
        If split < 0 Then
            Throw New Exception("これ以上分割できません。点数または金額を減らしてください。")
        End If

        Dim ordinary As List(Of Integer) = cols(split)
        ' Integer halving gives the extra horse to the second part: 7 horses become 3 and 4.
        Dim half As Integer = Math.Max(1, ordinary.Count \ 2)
        Dim first As List(Of Integer) = ordinary.Take(half).ToList()
        Dim second As List(Of Integer) = ordinary.Skip(half).ToList()

        Dim firstCols As New List(Of List(Of Integer))
        For i As Integer = 0 To 2
            firstCols.Add(If(i = split, first.ToList(), cols(i).ToList()))
        Next
        SplitRecursive(ordered, firstCols(0), firstCols(1), firstCols(2),
                       maxPoints, [out], depth + 1)

        ' 2分割目は分割列に残りの馬を入れる。順序なしの場合は第1分割で使った馬を他の列から除く。
        Dim secondCols As New List(Of List(Of Integer))
        ' In ordered mode keys are positional, so partitioning one column keeps the two halves
        ' disjoint. In unordered mode the first part's horses are removed from the other columns
        ' so the same sorted key isn't built twice; whether the halves together match the original
        ' is checked in VerifyPlans.
        For i As Integer = 0 To 2
            If i = split Then
                secondCols.Add(second.ToList())
            ElseIf ordered Then
                secondCols.Add(cols(i).ToList()) ' 順序あり:重複馬は無効のみ
            Else
                secondCols.Add(cols(i).Where(Function(v) Not first.Contains(v)).ToList()) ' 順序なし:重複組回避
            End If
        Next
        SplitRecursive(ordered, secondCols(0), secondCols(1), secondCols(2),
                       maxPoints, [out], depth + 1)
    End Sub

    Private Sub VerifyPlans(ordered As Boolean,
                            original As List(Of String),
                            plans As List(Of BetPlan),
                            maxPoints As Integer)
        ' An empty plan list counts as a failed split.
        If plans Is Nothing OrElse plans.Count = 0 Then
            Throw New Exception("買い目を分割できませんでした。")
        End If
        Dim covered As New HashSet(Of String)
        Dim duplicateCount As Integer = 0
        Dim tooBigCount As Integer = 0
        ' Each plan is re-enumerated from its columns. A combination already seen in an earlier
        ' plan counts as a duplicate, and a plan over maxPoints counts as too big.
        For Each plan In plans
            Dim pcombos As List(Of String) = EnumerateCombos(ordered, plan.Col1, plan.Col2, plan.Col3)
            If pcombos.Count > maxPoints Then tooBigCount += 1
            For Each combo In pcombos
                If Not covered.Add(combo) Then duplicateCount += 1
            Next
        Next

        ' "Missing" counts original combinations that no plan produced; "extra" counts produced
        ' combinations outside the original.
        Dim originalSet As New HashSet(Of String)(original)
        Dim missing As Integer = originalSet.Where(Function(x) Not covered.Contains(x)).Count()
        Dim extra As Integer = covered.Where(Function(x) Not originalSet.Contains(x)).Count()
        ' Any nonzero count aborts, and the message reports all four numbers.
        If duplicateCount > 0 OrElse missing > 0 OrElse extra > 0 OrElse tooBigCount > 0 Then
            Throw New Exception(
                $"{originalSet.Count:N0}点を1回{MaxPointsPerSubmission}点以内へ自動分割できませんでした。" & Environment.NewLine &
                $"（検証: 重複{duplicateCount}件 / 欠落{missing}件 / 余分{extra}件 / 上限超過{tooBigCount}回）" & Environment.NewLine &
                "誤発注を避けるため中止しました。点数を減らしてください。")
        End If
    End Sub

End Module
