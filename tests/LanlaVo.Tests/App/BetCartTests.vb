''' <summary>How the cart turns a bet into tickets, and splits it for IPAT's limits (255 points, 1,000,000 yen a submission).</summary>
Public Class BetCartTests

    ''' <summary>
    ''' Each int array becomes one column, so Cols({5}, {1, 2}) gives an axis column {5} and an
    ''' opponent column {1, 2}.
    ''' </summary>
    Private Shared Function Cols(ParamArray columns As Integer()()) As List(Of List(Of Integer))
        Return columns.Select(Function(c) c.ToList()).ToList()
    End Function

    ''' <summary>
    ''' AmountYen is the amount per ticket: the split checks multiply it by the ticket count to get
    ''' a part's cost.
    ''' </summary>
    Private Shared Function Item(betType As String, method As String, amountYen As Integer, ParamArray columns As Integer()()) As PurchaseCartItem
        Return New PurchaseCartItem With {.BetType = betType, .Method = method, .Columns = Cols(columns), .AmountYen = amountYen}
    End Function

    <Fact>
    Public Sub WheelsPutTheAxisAtItsPlace()
        ' The axis 5 is fixed in second place, and the opponents 1 and 2 fill first and third in
        ' both orders, giving 1-5-2 and 2-5-1.
        Assert.Equal({"1-5-2", "2-5-1"}, BetCart.EnumerateMethodCombos("3連単", "2着ながし", Cols({5}, {1, 2})))
        ' The axis 3 is first and the axis 7 is third; each opponent takes the second place.
        Assert.Equal({"3-1-7", "3-2-7"}, BetCart.EnumerateMethodCombos("3連単", "1・3着ながし", Cols({3}, {7}, {1, 2})))
        Assert.Equal({"1-4", "2-4"}, BetCart.EnumerateMethodCombos("馬単", "2着ながし", Cols({4}, {1, 2})))
        ' Unordered wheels are written smallest first.
        Assert.Equal({"2-5", "5-7"}, BetCart.EnumerateMethodCombos("馬連", "ながし", Cols({5}, {2, 7})))
        ' Both axes 2 and 1 are in every ticket and are written sorted, so each opponent adds one
        ' ticket: 1-2-3 and 1-2-4.
        Assert.Equal({"1-2-3", "1-2-4"}, BetCart.EnumerateMethodCombos("3連複", "軸2頭ながし", Cols({2, 1}, {3, 4})))
        ' One axis and three opponents give C(3,2) = 3 tickets.
        Assert.Equal({"1-2-3", "1-2-4", "1-3-4"}, BetCart.EnumerateMethodCombos("3連複", "軸1頭ながし", Cols({1}, {2, 3, 4})))
    End Sub

    <Fact>
    Public Sub BoxesAndFormationsCountAsEachBetTypeDemands()
        Dim five = {1, 2, 3, 4, 5}
        ' For five horses: 馬連 C(5,2)=10, 馬単 P(5,2)=20, 3連複 C(5,3)=10, 3連単 P(5,3)=60.
        Assert.Equal(10, BetCart.EnumerateMethodCombos("馬連", "ボックス", Cols(five)).Count)
        Assert.Equal(20, BetCart.EnumerateMethodCombos("馬単", "ボックス", Cols(five)).Count)
        Assert.Equal(10, BetCart.EnumerateMethodCombos("3連複", "ボックス", Cols(five)).Count)
        Assert.Equal(60, BetCart.EnumerateMethodCombos("3連単", "ボックス", Cols(five)).Count)
        ' Two horses of one frame make 枠連 3-3; one horse cannot fill both places of 馬連.
        Assert.Equal({"3-3", "3-4"}, BetCart.EnumerateMethodCombos("枠連", "フォーメーション", Cols({3}, {3, 4})))
        ' {1,2}×{2,3} yields 1-2, 1-3, 2-2 and 2-3; 2-2 is dropped because one horse cannot fill
        ' both places.
        Assert.Equal({"1-2", "1-3", "2-3"}, BetCart.EnumerateMethodCombos("馬連", "フォーメーション", Cols({1, 2}, {2, 3})))
        ' A 3連複 formation meeting one set in two orders buys it once.
        Assert.Equal({"1-2-3"}, BetCart.EnumerateMethodCombos("3連複", "フォーメーション", Cols({1, 2}, {2, 1}, {3})))
    End Sub

    <Fact>
    Public Sub WheelOpponentsLoseTheAxisHorses()
        Dim columns = Cols({3}, {1, 3, 5})
        ' The call returns the axis horses it removed ({3}) and edits the opponent column in
        ' place, leaving {1, 5}. A formation has no axis, so nothing is removed.
        Assert.Equal({3}, BetCart.NormalizeNagashiColumns("1着ながし", columns))
        Assert.Equal({1, 5}, columns(1))
        Assert.Empty(BetCart.NormalizeNagashiColumns("フォーメーション", Cols({3}, {1, 3})))
    End Sub

    <Fact>
    Public Sub TicketListCountsEachTicketOnce()
        Dim list As New PurchaseCartItem With {.BetType = "3連単", .Method = BetCart.TicketListMethod, .AmountYen = 300,
                                               .FixedTickets = New List(Of String) From {"1-2-3", "4-5-6", "1-2-3"}}
        ' The repeated 1-2-3 is bought once, so the subtotal is 2 tickets × 300 = 600 yen.
        Assert.Equal({"1-2-3", "4-5-6"}, BetCart.ExpandCartItemCombos(list))
        Assert.Equal(600L, BetCart.CartItemSubtotal(list))
    End Sub

    <Fact>
    Public Sub PickedTicketsBecomeOneBoxWhenTheyAreOne()
        Dim notes As New List(Of String)
        ' 3-2-1 reads as 1-2-3; with 1-2-4, 1-3-4 and 2-3-4 that makes all C(4,3)=4 tickets of
        ' {1,2,3,4}, so they become one box. 1-1-2 and the two-horse 7-8 are left out, each with a
        ' note.
        Dim items = BetCart.BuildItemsFromCombos("3連複", {"3-2-1", "1-2-4", "1-3-4", "2-3-4", "1-1-2", "7-8"}, 200, "中山", "11", "中山11R", Nothing, notes)
        Dim box = Assert.Single(items)
        Assert.Equal("ボックス", box.Method)
        Assert.Equal({1, 2, 3, 4}, box.Columns(0))
        Assert.Equal(4, box.ExpandedTickets.Count)
        Assert.Contains(notes, Function(n) n.Contains("1-1-2") AndAlso n.Contains("同じ番号"))
        Assert.Contains(notes, Function(n) n.Contains("7-8") AndAlso n.Contains("形ではない"))
    End Sub

    <Fact>
    Public Sub PickedTicketsWithNoCommonShapeSplitIntoFormationsThatBuyExactlyThem()
        Dim picked = {"1-2", "3-4", "5-6", "1-3"}
        ' These four pairs form no single box, wheel or formation. The items may be formations or
        ' carry an empty method, but together they must buy exactly the picked pairs.
        Dim items = BetCart.BuildItemsFromCombos("馬連", picked, 100, "", "", "", Nothing, New List(Of String))
        Assert.True(items.Count > 1)
        Assert.All(items, Sub(i) Assert.Contains(i.Method, {"フォーメーション", ""}))
        Dim bought = items.SelectMany(Function(i) BetCart.ExpandCartItemCombos(i)).ToList()
        Assert.Equal(picked.OrderBy(Function(c) c), bought.OrderBy(Function(c) c))
    End Sub

    <Fact>
    Public Sub PickedTicketsAreRefusedBelowOneHundredYenSteps()
        Dim notes As New List(Of String)
        ' 150 yen is not a 100-yen step, so nothing is built and a single note says so.
        Assert.Empty(BetCart.BuildItemsFromCombos("馬連", {"1-2"}, 150, "", "", "", Nothing, notes))
        Assert.Contains("100円単位", Assert.Single(notes))
    End Sub

    ''' <summary>Split parts each fit one submission and together buy the bet's tickets exactly once.</summary>
    Private Shared Sub AssertSplitCoversExactly(bet As PurchaseCartItem, maxPoints As Integer)
        ' Each part must hold 1 to maxPoints tickets, cost between 100 yen and the submission cap,
        ' and keep the bet's amount per ticket. Equal counts together with equal sets prove that
        ' no ticket is bought twice or left out.
        Dim whole = BetCart.ExpandCartItemCombos(bet)
        Dim parts = BetCart.SplitCartItemForIpatLimits(bet)
        Assert.True(parts.Count > 1, $"{whole.Count} points in one part")
        For Each part In parts
            Dim tickets = BetCart.ExpandCartItemCombos(part)
            Assert.InRange(tickets.Count, 1, maxPoints)
            Assert.InRange(CLng(part.AmountYen) * tickets.Count, 100L, BetCart.IpatMaxYenPerSubmission)
            Assert.Equal(bet.AmountYen, part.AmountYen)
        Next
        Dim bought = parts.SelectMany(Function(p) BetCart.ExpandCartItemCombos(p)).ToList()
        Assert.Equal(whole.Count, bought.Count)
        Assert.True(New HashSet(Of String)(whole).SetEquals(bought))
    End Sub

    <Fact>
    Public Sub OrderedBoxOverTheLimitSplitsIntoFormationsOfWhatItsAmountAllows()
        ' 8 horses: 336 points. At 5,000 yen a point, 200 points reach 1,000,000 yen.
        Assert.Equal(255, BetCart.MaxPointsForAmount(100))
        ' At 100 yen the 255-point limit binds; at 5,000 yen the cap binds first, since 1,000,000
        ' / 5,000 = 200.
        Assert.Equal(200, BetCart.MaxPointsForAmount(5000))
        AssertSplitCoversExactly(Item("3連単", "ボックス", 5000, {1, 2, 3, 4, 5, 6, 7, 8}), 200)
    End Sub

    <Fact>
    Public Sub UnorderedBoxOverTheLimitSplitsByItsFirstHorses()
        ' 14 horses: 364 points.
        AssertSplitCoversExactly(Item("3連複", "ボックス", 100, Enumerable.Range(1, 14).ToArray()), 255)
    End Sub

    <Fact>
    Public Sub UnorderedFormationOverTheLimitSplitsIntoGroups()
        ' 6×14×14 combinations reduce to many more than 255 distinct 3連複 tickets, which must be
        ' grouped so that no group exceeds 255.
        AssertSplitCoversExactly(Item("3連複", "フォーメーション", 100, {1, 2, 3, 4, 5, 6}, Enumerable.Range(1, 14).ToArray(), Enumerable.Range(1, 14).ToArray()), 255)
    End Sub

    <Fact>
    Public Sub FewPointsOverTheYenLimitSplitTheAmountNotTheTickets()
        ' 10 points at 150,000 yen is 1,500,000 yen: 100,000 and 50,000 a point, same tickets.
        Dim parts = BetCart.SplitCartItemForIpatLimits(Item("馬連", "ボックス", 150000, {1, 2, 3, 4, 5}))
        ' 10 tickets × 100,000 yen reach the cap exactly, and the remaining 50,000 yen a ticket
        ' goes into a second part with the same ten tickets.
        Assert.Equal({100000, 50000}, parts.Select(Function(p) p.AmountYen))
        Assert.All(parts, Sub(p) Assert.Equal(10, BetCart.ExpandCartItemCombos(p).Count))
        ' A list of picked tickets splits its amount the same way and stays that list:
        ' 16 tickets at 100,000 yen are 62,500 and 37,500 a ticket.
        Dim list As New PurchaseCartItem With {.BetType = "3連単", .Method = BetCart.TicketListMethod, .AmountYen = 100000,
                                               .FixedTickets = Enumerable.Range(3, 16).Select(Function(n) $"1-2-{n}").ToList()}
        ' Each part keeps the full FixedTickets list; only AmountYen differs between the parts.
        parts = BetCart.SplitCartItemForIpatLimits(list)
        Assert.Equal({62500, 37500}, parts.Select(Function(p) p.AmountYen))
        Assert.All(parts, Sub(p) Assert.Equal(list.FixedTickets, BetCart.ExpandCartItemCombos(p)))
    End Sub

    <Fact>
    Public Sub BoxTooWideToSplitIsRefused()
        ' Every 3連複 ticket holding horse 1 of 25 is already C(24,2) = 276 points.
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() BetCart.SplitCartItemForIpatLimits(Item("3連複", "ボックス", 100, Enumerable.Range(1, 25).ToArray())))
        ' The refusal is recognised by its message text, since any exception type is accepted.
        Assert.Contains("これ以上分割できません", ex.Message)
    End Sub
End Class
