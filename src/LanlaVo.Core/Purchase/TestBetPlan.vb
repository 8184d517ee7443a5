' Builds a fixed set of test bets from four horse numbers and turns each bet selection into
' orders. PickHorses chooses the four horses by win odds. BracketsOf gives the horse-to-bracket
' map, but only when bracket quinella is on sale. Build takes both results. It adds a normal
' selection for each bet type, plus box, formation and wheel selections, then calls ToOrders on
' every selection with the same race and unit amount. Build throws if the horses are invalid or if
' any selection produces no orders.
Option Strict On
Option Explicit On
Imports LanlaVo.Core.Models

Namespace Purchase
''' <summary>
''' テスト用の買い目を作る。開発の切り分け用 — 各券種と各投票方法が
''' 購入フォームで表示・投票できるかを確かめるための買い目を差し込む。
''' <para>
''' 出走馬 4 頭に通常・ボックス・フォーメーション(3 連単)・ながし(馬単 /
''' 3 連複)を当てはめ、実際の組み合わせにする。買い目は BetSelection.ToOrders
''' で作る。
''' </para>
''' </summary>
Public Module TestBetPlan
    ''' <summary>race のテスト用の買い目を作る。horses は出走する 4 頭の馬番(順は
    ''' 問わない)、brackets は馬番→枠番(枠連を含めるとき)、unitYen は各投票の
    ''' 1 点の金額。</summary>
    Public Function Build(race As RaceKey, horses As IReadOnlyList(Of Integer),
                          brackets As IReadOnlyDictionary(Of Integer, Integer),
                          Optional unitYen As Integer = 100) As IReadOnlyList(Of BetOrder)

        ' Rejects Nothing, a count other than four, duplicates (for {3,3,5,7}, Distinct gives 3)
        ' and numbers outside 1–18. A Nothing returned by PickHorses ends up here as an
        ' ArgumentException.
        If horses Is Nothing OrElse horses.Count <> 4 OrElse horses.Distinct().Count() <> 4 _
           OrElse horses.Any(Function(x) x < 1 OrElse x > 18) Then
            Throw New ArgumentException("テスト用の買い目には、出走する4頭が要ります。", NameOf(horses))
        End If

        ' Each role follows input order, not number order: h1 is the single-horse pick, h2 is the
        ' box member and wheel axis, and h4 is the trio wheel axis.
        Dim h1 = horses(0), h2 = horses(1), h3 = horses(2), h4 = horses(3)

        ' 全ての券種にできる通常投票(1 組の選択)。
        Dim pattern As New List(Of (Label As String, Sel As BetSelection))
        pattern.Add(("単勝 通常", Normal(BetType.Win, h1)))
        pattern.Add(("複勝 通常", Normal(BetType.Place, h1)))
        pattern.Add(("馬連 通常", Normal(BetType.Quinella, h1, h2)))
        pattern.Add(("ワイド 通常", Normal(BetType.Wide, h1, h2)))
        pattern.Add(("馬単 通常", Normal(BetType.Exacta, h1, h2)))
        pattern.Add(("3連複 通常", Normal(BetType.Trio, h1, h2, h3)))
        pattern.Add(("3連単 通常", Normal(BetType.Trifecta, h1, h2, h3)))
        ' Bracket quinella is added only when both h1 and h2 have a positive bracket and the
        ' brackets differ; two horses that are both in bracket 2 skip it.
        Dim b1 = 0, b2 = 0
        If brackets IsNot Nothing AndAlso brackets.TryGetValue(h1, b1) AndAlso brackets.TryGetValue(h2, b2) _
           AndAlso b1 > 0 AndAlso b2 > 0 AndAlso b1 <> b2 Then
            ' The combination uses the two bracket numbers, not the horse numbers.
            pattern.Add(("枠連 通常", Normal(BetType.BracketQuinella, b1, b2)))
        End If

        ' ボックス・フォーメーション(3 連単)・ながし(馬単 / 3 連複)。
        pattern.AddRange({
            ("馬連 ボックス", New BetSelection With {
                .BetType = BetType.Quinella, .Method = BetMethod.Box, .BoxNumbers = New List(Of Integer) From {h2, h3, h4}}),
            ("3連単 フォーメーション", New BetSelection With {
                .BetType = BetType.Trifecta, .Method = BetMethod.Formation,
                .First = New List(Of Integer) From {h2}, .Second = New List(Of Integer) From {h1, h3},
                .Third = New List(Of Integer) From {h1, h3}}),
            ("馬単 ながし", New BetSelection With {
                .BetType = BetType.Exacta, .Method = BetMethod.Wheel,
                .AxisNumbers = New List(Of Integer) From {h2}, .AxisPositions = New List(Of Integer) From {1},
                .Opponents = New List(Of Integer) From {h3, h4}}),
            ("3連複 ながし", New BetSelection With {
                .BetType = BetType.Trio, .Method = BetMethod.Wheel,
                .AxisNumbers = New List(Of Integer) From {h4}, .Opponents = New List(Of Integer) From {h1, h2, h3}})
            })

        ' Orders are added in pattern order, so all normal bets come before the box, formation and
        ' wheel bets.
        Dim result As New List(Of BetOrder)
        For Each p In pattern
            ' Every order made from one selection gets the same label: the test marker plus the
            ' pattern label.
            Dim orders = p.Sel.ToOrders(race, unitYen, "テスト: " & p.Label)
            ' 各選択から買い目が 1 つも生まれなければ、空の投票にせず止める。
            If orders.Count = 0 Then
                ' Throws instead of skipping, so one empty selection stops the whole build and no
                ' partial list is returned.
                Throw New InvalidOperationException($"テスト用の買い目を作れませんでした: {p.Label}")
            End If
            result.AddRange(orders)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds a normal selection with exactly one combination. When BetTypeInfo.IsOrdered is false,
    ''' the numbers are sorted ascending first, so 7,3 is formatted from 3,7; otherwise the given
    ''' order is kept.
    ''' </summary>
    Private Function Normal(bt As BetType, ParamArray numbers As Integer()) As BetSelection
        Dim s As New BetSelection With {.BetType = bt, .Method = BetMethod.Normal}
        Dim nums As IEnumerable(Of Integer) = numbers
        If Not BetTypeInfo.IsOrdered(bt) Then nums = nums.OrderBy(Function(x) x)
        s.Combinations.Add(BetTypeInfo.FormatCombination(bt, nums))
        Return s
    End Function

    ''' <summary>horses のうち取消でない・馬番 1〜18 のものから、単勝オッズ
    ''' の低い順(オッズ未取得は末尾、同じなら馬番が小さい順)に 4 頭を選ぶ。4 頭取れなければ
    ''' Nothing。</summary>
    Public Function PickHorses(horses As IEnumerable(Of HorseEntry), win As OddsSnapshot) As IReadOnlyList(Of Integer)
        ' Keeps only odds that are available and whose key parses as an integer; every other horse
        ' counts as having no odds.
        Dim o As New Dictionary(Of Integer, Double)
        If win IsNot Nothing Then
            For Each kv In win.Values
                Dim n As Integer
                If kv.Value.IsAvailable AndAlso Integer.TryParse(kv.Key, n) Then o(n) = kv.Value.Value
            Next
        End If
        ' Drops scratched horses and numbers outside 1–18, and keeps the first entry for a
        ' repeated number. It then sorts by odds, with missing odds treated as Double.MaxValue,
        ' and breaks ties by number. With odds 5:2.1, 9:2.1, 3:4.0, 7:8.5 and none for 1, the
        ' result is 5,9,3,7.
        Dim picked = horses.
            Where(Function(x) Not x.Scratched AndAlso x.Number >= 1 AndAlso x.Number <= 18).
            GroupBy(Function(x) x.Number).Select(Function(g) g.First()).
            OrderBy(Function(x) If(o.ContainsKey(x.Number), o(x.Number), Double.MaxValue)).
            ThenBy(Function(x) x.Number).
            Select(Function(x) x.Number).Take(4).ToList()
        ' Fewer than four eligible horses gives Nothing, which Build rejects.
        Return If(picked.Count = 4, picked, Nothing)
    End Function

    ''' <summary>枠連用に、出走馬の馬番→枠番を作る。枠連が発売されていなければ Nothing。</summary>
    Public Function BracketsOf(horses As IEnumerable(Of HorseEntry),
                               soldBetTypes As IEnumerable(Of BetType)) As IReadOnlyDictionary(Of Integer, Integer)
        ' When soldBetTypes is Nothing or lacks BracketQuinella, Nothing is returned and Build
        ' leaves out bracket quinella.
        If soldBetTypes Is Nothing OrElse Not soldBetTypes.Contains(BetType.BracketQuinella) Then Return Nothing
        ' Unlike PickHorses, this does not filter scratched horses and has no upper limit on
        ' numbers. Brackets below 1 are dropped, and a repeated number keeps its first bracket.
        Dim m = horses.Where(Function(x) x.Number >= 1 AndAlso x.Bracket >= 1).
                GroupBy(Function(x) x.Number).ToDictionary(Function(g) g.Key, Function(g) g.First().Bracket)
        ' An empty map becomes Nothing.
        Return If(m.Count = 0, Nothing, CType(m, IReadOnlyDictionary(Of Integer, Integer)))
    End Function
End Module
End Namespace
