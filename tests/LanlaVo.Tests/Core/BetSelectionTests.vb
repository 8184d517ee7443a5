Imports LanlaVo.Core.Purchase

Public Class BetSelectionTests
    ''' <summary>
    ''' Fixed race key used only to check that ToOrders copies it onto every order it returns.
    ''' </summary>
    Private Shared ReadOnly Key As New RaceKey(New Date(2026, 4, 5), 6, 11)

    ''' <summary>
    ''' Sets only the bet type and method. Tests then call AddRange on Combinations and write to
    ''' Amounts straight away, so a new BetSelection must already hold both collections.
    ''' </summary>
    Private Shared Function Sel(bt As BetType, method As BetMethod) As BetSelection
        Return New BetSelection With {.BetType = bt, .Method = method}
    End Function

    ''' <summary>
    ''' Turns a list of integers into the List(Of Integer) that BoxNumbers and AxisPositions take.
    ''' </summary>
    Private Shared Function L(ParamArray n As Integer()) As List(Of Integer)
        Return n.ToList()
    End Function

    ' ---- normal ----

    <Fact>
    Public Sub NormalNormalizesDropsUnreadableAndDuplicatesAndSortsByNumber()
        ' Quinella inputs: "2=1" and "1=2" both become "1=2" and only one is kept. "x=1" cannot be
        ' read and "1=2=3" has three horses, so both are dropped. The results are ordered by
        ' number, so "1=2" comes before "3=12".
        Dim s = Sel(BetType.Quinella, BetMethod.Normal)
        s.Combinations.AddRange({"3=12", "2=1", "1=2", "x=1", "1=2=3"})
        Assert.Equal({"1=2", "3=12"}, s.Expand())
    End Sub

    ' ---- box ----

    <Fact>
    Public Sub BoxCountsChoicesForUnorderedAndArrangementsForOrderedTypes()
        ' A trio box over 4 horses gives C(4,3) = 4 unordered triples, each written in ascending
        ' order whatever order the numbers were given in.
        Dim trio = Sel(BetType.Trio, BetMethod.Box) : trio.BoxNumbers = L(4, 1, 3, 2)
        Assert.Equal({"1=2=3", "1=2=4", "1=3=4", "2=3=4"}, trio.Expand())

        ' A trifecta box counts arrangements instead: 4×3×2 = 24. "4-3-2" shows that descending
        ' orders are included.
        Dim trifecta = Sel(BetType.Trifecta, BetMethod.Box) : trifecta.BoxNumbers = L(1, 2, 3, 4)
        Dim t = trifecta.Expand()
        Assert.Equal(24, t.Count)
        Assert.Contains("4-3-2", t)
    End Sub

    <Fact>
    Public Sub BoxIgnoresOutOfRangeAndRepeatedNumbersAndNeedsEnoughOfThem()
        ' The repeated 1 counts once, and 19 and 0 fall outside 1–18, so only horse 1 remains.
        ' That is fewer than the two a quinella needs, so Expand returns nothing while Validate
        ' reports both problems.
        Dim s = Sel(BetType.Quinella, BetMethod.Box) : s.BoxNumbers = L(1, 1, 19, 0)
        Assert.Empty(s.Expand())
        Assert.Contains("ボックスは2頭以上選んでください", s.Validate())
        Assert.Contains("選んだ馬に1〜18以外の番号があります: 19,0", s.Validate())
        ' Adding 2 gives two valid horses and exactly one pair.
        s.BoxNumbers.Add(2)
        Assert.Equal({"1=2"}, s.Expand())
    End Sub

    ' ---- formation ----

    Private Shared Function Formation(bt As BetType, first As Integer(), second As Integer(), ParamArray third As Integer()) As BetSelection
        ' Third is a ParamArray, so two-place bet types can leave it off and get an empty list.
        Return New BetSelection With {.BetType = bt, .Method = BetMethod.Formation, .First = first.ToList(), .Second = second.ToList(), .Third = third.ToList()}
    End Function

    <Fact>
    Public Sub FormationTakesOneFromEachGroupWithoutRepeatingAHorse()
        ' First {1,2} × second {1,2,3} gives 6 ordered pairs. 1-1 and 2-2 repeat a horse and are
        ' dropped, leaving 4.
        Assert.Equal({"1-2", "1-3", "2-1", "2-3"}, Formation(BetType.Exacta, {1, 2}, {1, 2, 3}).Expand())
    End Sub

    <Fact>
    Public Sub UnorderedFormationCollapsesTheSameSetOfHorses()
        ' (1,2,3) and (2,1,3) are the same set, so they collapse to one "1=2=3". Triples with a
        ' repeated horse are dropped, which leaves two.
        Assert.Equal({"1=2=3", "1=2=4"}, Formation(BetType.Trio, {1, 2}, {1, 2}, 3, 4).Expand())
    End Sub

    <Fact>
    Public Sub BracketFormationMayUseTheSameFrameTwice()
        ' Bracket numbers are frames, and one frame can hold two runners, so 3 with 3 is a valid
        ' "3=3".
        Assert.Equal({"3=3", "3=5"}, Formation(BetType.BracketQuinella, {3}, {3, 5}).Expand())
    End Sub

    <Fact>
    Public Sub FormationValidation()
        ' Win has only one place to fill, so formation does not apply. The passed Second list is
        ' irrelevant.
        Dim single_ = Formation(BetType.Win, {1}, {})
        Assert.Empty(single_.Expand())
        Assert.Equal({"単勝にフォーメーションはありません"}, single_.Validate())
        ' A trifecta needs a third group. An empty one gives no combinations and a single message
        ' about the third place.
        Dim emptyGroup = Formation(BetType.Trifecta, {1}, {2})
        Assert.Empty(emptyGroup.Expand())
        Assert.Equal({"3着の馬を選んでください"}, emptyGroup.Validate())
        ' The only candidate, 1 with 1, repeats a horse, so no combination can be made at all.
        Assert.Equal({"組み合わせができません（どの組み合わせも同じ馬が重なります）"}, Formation(BetType.Exacta, {1}, {1}).Validate())
    End Sub

    ' ---- wheel ----

    Private Shared Function Wheel(bt As BetType, axis As Integer(), ParamArray opponents As Integer()) As BetSelection
        ' Builds a wheel selection. Opponents are given last as a ParamArray.
        Return New BetSelection With {.BetType = bt, .Method = BetMethod.Wheel, .AxisNumbers = axis.ToList(), .Opponents = opponents.ToList()}
    End Function

    <Fact>
    Public Sub UnorderedWheelPairsTheAxisWithEachChoiceOfOpponentsAndDropsTheAxisFromThem()
        ' Axis 1 is removed from the opponents, leaving 5. A trio then needs 2 of them: C(5,2) =
        ' 10. Horse 1 is the lowest number, so it leads every sorted triple. The removal is
        ' reported as a note, not as an error.
        Dim s = Wheel(BetType.Trio, {1}, 1, 2, 3, 4, 5, 6)
        Dim r = s.Expand()
        Assert.Equal(10, r.Count)
        Assert.All(r, Sub(c) Assert.StartsWith("1=", c))
        Assert.StartsWith("軸と同じ馬が相手にも選ばれています（その馬は自動で相手から外して", s.Notes().Single())
    End Sub

    <Fact>
    Public Sub OrderedWheelPutsTheAxisInItsPlace()
        ' With no AxisPositions set, the axis takes first place: 5-1 and 5-2.
        Assert.Equal({"5-1", "5-2"}, Wheel(BetType.Exacta, {5}, 1, 2).Expand())   ' 1st by default
        ' Axis 7 is fixed in second place, and the 4 opponents fill first and third in order: 4×3
        ' = 12.
        Dim second = Wheel(BetType.Trifecta, {7}, 1, 2, 3, 4)
        second.AxisPositions = L(2)
        Dim r = second.Expand()
        Assert.Equal(12, r.Count)
        Assert.All(r, Sub(c) Assert.Equal("7", c.Split("-"c)(1)))
    End Sub

    <Fact>
    Public Sub MultiWheelLetsTheAxisTakeAnyPlace()
        ' Multi lets axis 1 sit in any of the 3 places. The 5 opponents fill the other two in
        ' order: 5×4 = 20, and 20×3 = 60.
        Dim s = Wheel(BetType.Trifecta, {1}, 2, 3, 4, 5, 6)
        s.AxisPositions = L(1) : s.Multi = True
        Dim r = s.Expand()
        Assert.Equal(60, r.Count)
        Assert.Contains("2-3-1", r)
    End Sub

    <Fact>
    Public Sub BracketWheelKeepsAnOpponentEqualToTheAxis()
        ' Unlike horse bets, a bracket wheel keeps an opponent equal to the axis, which gives
        ' "3=3". It only adds a note, so Validate stays empty.
        Dim s = Wheel(BetType.BracketQuinella, {3}, 3, 5)
        Assert.Equal({"3=3", "3=5"}, s.Expand())
        Assert.Empty(s.Validate())
        Assert.StartsWith("軸と同じ枠が相手にも選ばれています", s.Notes().Single())
    End Sub

    <Fact>
    Public Sub WheelValidation()
        ' Each case is built so that exactly one rule fails. This shows that Validate returns just
        ' that message.
        Assert.Equal({"複勝にながしはありません"}, Wheel(BetType.Place, {1}, 2).Validate())
        Assert.Equal({"軸の馬を選んでください"}, Wheel(BetType.Quinella, {}, 2, 3).Validate())
        ' The axis lists horse 1 twice, so no combination is produced.
        Dim repeated = Wheel(BetType.Trio, {1, 1}, 2, 3)
        Assert.Empty(repeated.Expand())
        Assert.Contains("軸に同じ馬が2回あります", repeated.Validate())
        ' A quinella allows one axis horse. Two make Expand empty.
        Dim tooMany = Wheel(BetType.Quinella, {1, 2}, 3)
        Assert.Empty(tooMany.Expand())
        Assert.Equal({"軸は1頭までです"}, tooMany.Validate())
        ' Two axis horses both assigned to second place is an invalid position assignment.
        Dim badPlace = Wheel(BetType.Trifecta, {1, 2}, 3, 4)
        badPlace.AxisPositions = L(2, 2)
        Assert.Empty(badPlace.Expand())
        Assert.Equal({"軸の着の指定が正しくありません"}, badPlace.Validate())
        ' Once axis 1 is removed, only horse 2 is left as an opponent, but a trio wheel needs two.
        Dim fewOpponents = Wheel(BetType.Trio, {1}, 1, 2)
        Assert.Empty(fewOpponents.Expand())
        Assert.Equal({"相手を軸以外から2頭以上選んでください"}, fewOpponents.Validate())
    End Sub

    ' ---- normal validation, amounts, orders ----

    <Fact>
    Public Sub NormalValidation()
        ' A Normal selection with no combinations fails with a single message.
        Assert.Equal({"買い目を入力してください"}, Sel(BetType.Win, BetMethod.Normal).Validate())

        ' "1=3" uses the unordered separator, which an exacta does not accept. The 150 yen stake
        ' for "1-2" is not a multiple of 100. Both errors appear in one Validate call.
        Dim s = Sel(BetType.Exacta, BetMethod.Normal)
        s.Combinations.AddRange({"1-2", "1=3"})
        s.Amounts("1-2") = 150
        Dim v = s.Validate()
        Assert.Contains("馬単の組番として正しくありません: 1=3", v)
        Assert.Contains("1-2 の金額が100円単位ではありません（150円）", v)
    End Sub

    ''' <summary>
    ''' The bounds 100 and 400000 pass. Zero, a non-multiple of 100, and one step above the cap
    ''' fail.
    ''' </summary>
    <Theory>
    <InlineData(100, True)>
    <InlineData(400000, True)>
    <InlineData(0, False)>
    <InlineData(150, False)>
    <InlineData(400100, False)>
    Public Sub AStakeIsAWholeHundredUpTo400000(yen As Integer, ok As Boolean)
        Assert.Equal(ok, BetSelection.IsValidUnit(yen))
    End Sub

    <Fact>
    Public Sub OrdersAreOnePerStakeInAscendingYenUsingPerCombinationAmounts()
        ' The default stake is 200 and "2" is overridden to 500. One order is made per distinct
        ' stake, in ascending yen: 200 covers "1" and "3", and 500 covers "2".
        Dim s = Sel(BetType.Win, BetMethod.Normal)
        s.Combinations.AddRange({"1", "2", "3"})
        s.Amounts("2") = 500
        Dim orders = s.ToOrders(Key, 200, "手入力")
        Assert.Equal({200, 500}, orders.Select(Function(o) o.UnitYen))
        Assert.Equal({"1", "3"}, orders(0).Combinations)
        Assert.Equal({"2"}, orders(1).Combinations)
        Assert.All(orders, Sub(o)
                               Assert.Equal(Key, o.Race)
                               Assert.Equal("手入力", o.Source)
                           End Sub)
    End Sub

    <Fact>
    Public Sub PerCombinationAmountsApplyOnlyToNormal()
        ' Box is not Normal, so the 1000 yen entry for "1=2" is ignored. All three pairs go into
        ' one order at the default 100.
        Dim s = Sel(BetType.Quinella, BetMethod.Box)
        s.BoxNumbers = L(1, 2, 3)
        s.Amounts("1=2") = 1000
        Dim orders = s.ToOrders(Key, 100, "")
        Assert.Equal(100, orders.Single().UnitYen)
        Assert.Equal(3, orders.Single().Combinations.Count)
    End Sub

    ' ---- 組番を入力 (text) ----

    <Fact>
    Public Sub TextReadsFullWidthDashesCommasInAmountsAndNormalizes()
        ' Full-width digits, dash and space are read like ASCII, and amounts may contain commas.
        ' The amount at the end of a line ("2,000円") applies to every combination on that line,
        ' both "3=5" and "3=12". "5-3" becomes "3=5", and the list is ordered by number.
        Dim r = BetSelection.ParseText(BetType.Quinella, "１ー２　@1,400" & vbCrLf & "5-3、12=3 2,000円")
        Assert.Empty(r.Errors)
        Assert.Equal({"1=2", "3=5", "3=12"}, r.Combinations)
        Assert.Equal(1400, r.Amounts("1=2"))
        Assert.Equal(2000, r.Amounts("3=5"))
        Assert.Equal(2000, r.Amounts("3=12"))
    End Sub

    <Fact>
    Public Sub TextWithoutAmountLeavesTheDefaultAndFeedsOrders()
        ' Only a combination written with an amount gets an Amounts entry. "4=5=6" has none, so
        ' ToOrders gives it the default 100, and the orders come out at 100 and 300.
        Dim r = BetSelection.ParseText(BetType.Trio, "123 @300" & vbLf & "4=5=6")
        Assert.Empty(r.Errors)
        Assert.False(r.Amounts.ContainsKey("4=5=6"))
        Dim s = Sel(BetType.Trio, BetMethod.Normal)
        s.Combinations.AddRange(r.Combinations)
        For Each kv In r.Amounts : s.Amounts(kv.Key) = kv.Value : Next
        Assert.Equal({100, 300}, s.ToOrders(Key, 100, "").Select(Function(o) o.UnitYen))
    End Sub

    <Fact>
    Public Sub TextSingleSlotReadsOneNumberPerToken()
        ' For a single-horse bet each token must be one horse number. "123" is rejected while "1"
        ' and "12" are kept.
        Dim r = BetSelection.ParseText(BetType.Win, "1 12 123")
        Assert.Equal({"1", "12"}, r.Combinations)
        Assert.Equal({"「123」は馬番を1つずつ、空白で区切って書いてください（例：1 3 12）"}, r.Errors)
    End Sub

    <Theory>
    <InlineData(BetType.Exacta, "1=2", "「1=2」：馬単は着順どおりなので「-」で区切ります")>
    <InlineData(BetType.Quinella, "1-2-3", "「1-2-3」は2頭の組番ではありません")>
    <InlineData(BetType.Quinella, "1-123", "「1-123」は組番として読めません")>
    <InlineData(BetType.Quinella, "1-19", "「1-19」：馬番は1〜18です")>
    <InlineData(BetType.Quinella, "3-3", "「3-3」：同じ馬が2回入っています")>
    <InlineData(BetType.BracketQuinella, "3-9", "「3-9」：枠番は1〜8です")>
    <InlineData(BetType.Quinella, "abc", "「abc」は組番として読めません")>
    <InlineData(BetType.Quinella, "500", "（金額なら「500円」と書きます）")>
    <InlineData(BetType.Trio, "120", "「120」：馬番は1〜18です")>
    <InlineData(BetType.Quinella, "1-2 150円", "金額「150円」は100円単位で書いてください")>
    <InlineData(BetType.Quinella, "1-2 @400100", "金額「@400100」が大きすぎます（上限 400,000円）")>
    <InlineData(BetType.Quinella, "1-2 @99999999999", "が大きすぎます")>
    <InlineData(BetType.Quinella, "1-2 @100 @200", "金額が2つあります（100円と200円）")>
    <InlineData(BetType.Quinella, "@100", "金額だけで買い目がありません")>
    Public Sub TextReportsEachUnreadableToken(bt As BetType, text As String, message As String)
        ' Assert.Single requires each input to produce exactly one error, and the message must
        ' contain the expected text.
        Assert.Contains(message, Assert.Single(BetSelection.ParseText(bt, text).Errors))
    End Sub

    <Fact>
    Public Sub TextBracketMayRepeatAFrame()
        ' Like bracket wheels, text input lets a frame number repeat.
        Assert.Equal({"3=3"}, BetSelection.ParseText(BetType.BracketQuinella, "3-3").Combinations)
    End Sub

    <Fact>
    Public Sub TextKeepsTheFirstOfADuplicateAndNamesLinesOnlyWhenThereAreSeveral()
        Dim r = BetSelection.ParseText(BetType.Quinella, "1-2 @500" & vbCrLf & vbCrLf & "2=1 @300")
        Assert.Equal({"1=2"}, r.Combinations)
        Assert.Equal(500, r.Amounts("1=2"))
        Assert.Equal({"3行目: 1=2 が重複しています"}, r.Errors)
    End Sub
End Class
