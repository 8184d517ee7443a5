Imports LanlaVo.Core.Strategies

''' <summary>
''' Each test starts from a strategy that validates with no messages and changes one thing, so any
''' message that comes back is caused by that change.
''' </summary>
Public Class StrategyValidatorTests

    ''' <summary>A strategy that passes: trio box of the top three favourites.</summary>
    Private Shared Function Valid() As PurchaseStrategy
        Dim s As New PurchaseStrategy With {.Name = "上位人気の3連複", .AmountYen = 100}
        s.HorseSets.Add(New StrategyHorseSet With {.Id = "A", .Selector = "popularity", .Ranks = {1, 2, 3}.ToList()})
        s.Ticket = New StrategyTicket With {.BetType = "3連複", .Structure = "box", .Columns = {"A"}.ToList()}
        Return s
    End Function

    ''' <summary>
    ''' Valid() builds a new strategy on each call, so a change made in one case never reaches
    ''' another; the validator's whole list is returned.
    ''' </summary>
    Private Shared Function ErrorsAfter(change As Action(Of PurchaseStrategy)) As List(Of String)
        Dim s = Valid()
        change(s)
        Return StrategyValidator.Validate(s)
    End Function

    ''' <summary>The one problem the change causes.</summary>
    Private Shared Function OneError(change As Action(Of PurchaseStrategy)) As String
        ' Assert.Single fails on zero or several messages, so OneError also proves that the change
        ' caused nothing else.
        Return Assert.Single(ErrorsAfter(change))
    End Function

    Private Shared Function Cond(field As String, op As String, value As String) As StrategyCondition
        Return New StrategyCondition With {.Field = field, .Op = op, .Value = value}
    End Function

    ''' <summary>
    ''' Columns are split on commas and patterns on spaces, and empty entries are dropped, so ""
    ''' gives an empty list rather than a list holding one empty string.
    ''' </summary>
    Private Shared Function Ticket(kind As String, structure_ As String, columns As String, Optional patterns As String = "") As StrategyTicket
        Return New StrategyTicket With {.BetType = kind, .Structure = structure_,
            .Columns = columns.Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList(),
            .FixedPatterns = patterns.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToList()}
    End Function

    <Fact>
    Public Sub AWellFormedStrategyHasNoProblems()
        Assert.Empty(StrategyValidator.Validate(Valid()))
        ' A missing strategy gives a single message rather than an exception.
        Assert.Equal({"買い方がありません。"}, StrategyValidator.Validate(Nothing))
    End Sub

    <Fact>
    Public Sub AmountMustBeAWholeHundredUpTo400000()
        ' Zero gets the same "whole hundred" message as 150, so an amount must be at least 100.
        Assert.Equal("1点の金額は100円単位です（今は 150円）。", OneError(Sub(s) s.AmountYen = 150))
        Assert.Equal("1点の金額は100円単位です（今は 0円）。", OneError(Sub(s) s.AmountYen = 0))
        ' 400,100 is the first whole hundred above the limit, and the message shows it with a
        ' thousands separator.
        Assert.Equal("1点の金額が大きすぎます（400,100円）。", OneError(Sub(s) s.AmountYen = 400100))
    End Sub

    ''' <summary>
    ''' The cases cover an unknown field, a bad operator, an empty value, a text operator on a
    ''' number, non-numbers in lists and comparisons, a yes/no field with an ordering operator or a
    ''' wrong word, and an ordering operator on text; "odds.win.favN" is refused while
    ''' "odds.win.fav3" passes below.
    ''' </summary>
    <Theory>
    <InlineData("race.weather", "==", "晴", "「race.weather」は、このアプリでは使えません")>
    <InlineData("odds.win.favN", "<", "3", "「odds.win.favN」は、このアプリでは使えません")>
    <InlineData("race.raceNo", "=>", "11", "「レース番号」の演算子「=>」が正しくありません")>
    <InlineData("race.raceNo", "==", "", "「レース番号」の値が空です")>
    <InlineData("race.name", "contains", "", "「レース名」の値が空です")>
    <InlineData("race.raceNo", "contains", "1", "「レース番号」は数値なので")>
    <InlineData("race.raceNo", "in", "10,十一", "「10,十一」に、数値でないものがあります")>
    <InlineData("race.raceNo", ">=", "十", "「十」が数値ではありません")>
    <InlineData("odds.win.hasOnePointX", ">", "はい", "なので、＝ か ≠ だけ使えます")>
    <InlineData("odds.win.hasOnePointX", "==", "yes", "の値は「はい」か「いいえ」です（今は「yes」）")>
    <InlineData("race.place", "<", "中山", "「競馬場」は文字なので、大小の比較はできません")>
    Public Sub EachRaceConditionIsCheckedAgainstItsFieldType(field As String, op As String, value As String, message As String)
        ' The condition goes into the race filters, and the message must be the only one, start
        ' with the race-condition prefix and contain the case's fragment.
        Dim e = OneError(Sub(s) s.RaceFilters.Add(Cond(field, op, value)))
        Assert.StartsWith("レースの条件", e)
        Assert.Contains(message, e)
    End Sub

    <Fact>
    Public Sub ConditionsThatFitTheirFieldTypePass()
        Assert.Empty(ErrorsAfter(Sub(s)
            ' An empty value passes for the grade, unlike the empty race number and race name
            ' refused above.
            s.RaceFilters.Add(Cond("race.grade", "==", ""))
            ' A clock time such as "15:00" can be compared with >= on the start time.
            s.RaceFilters.Add(Cond("race.startTime", ">=", "15:00"))
            s.RaceFilters.Add(Cond("odds.win.fav3", "<=", "10"))
            s.RaceFilters.Add(Cond("odds.trio.rank100", "<", "300"))
        End Sub))
    End Sub

    <Fact>
    Public Sub HorseSetsNeedAUniqueName()
        ' Only membership is checked, because clearing the name can bring further messages along
        ' with this one.
        Assert.Contains("名前の無い馬の集まりがあります。", ErrorsAfter(Sub(s) s.HorseSets(0).Id = ""))
        ' A repeated set name is reported once, with the name in the message.
        Assert.Equal("馬の集まり「A」が2つあります。", OneError(Sub(s) s.HorseSets.Add(New StrategyHorseSet With {.Id = "A", .Selector = "all"})))
    End Sub

    <Theory>
    <InlineData("best", "", "の選び方「best」が正しくありません")>
    <InlineData("popularity", "", "に、人気の指定がありません")>
    <InlineData("popularity", "0,19", "の人気は 1〜18 で指定します")>
    <InlineData("umaban", "", "に、馬番の指定がありません")>
    <InlineData("umaban", "19", "の馬番は 1〜18 で指定します")>
    <InlineData("filter", "", "に、馬の条件がありません")>
    Public Sub EachSelectorNeedsItsOwnSpecification(selector As String, numbers As String, message As String)
        ' One parsed list serves as both Ranks and Umabans, so each selector reads the numbers
        ' that apply to it; "0,19" shows that values past both ends of 1–18 give a single message.
        Dim list = numbers.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) Integer.Parse(x)).ToList()
        ' Set A is replaced whole, so the ranks from Valid() do not carry over.
        Assert.Equal("馬の集まり「A」" & message & "。",
                     OneError(Sub(s) s.HorseSets(0) = New StrategyHorseSet With {.Id = "A", .Selector = selector, .Ranks = list, .Umabans = list}))
    End Sub

    <Fact>
    Public Sub RankBaseMustBeANumericRaceFieldAndOnlyForPopularity()
        Assert.Empty(ErrorsAfter(Sub(s) s.HorseSets(0).RankBase = "race.scratchCount"))
        ' A text field such as the racecourse is refused as a rank base.
        Assert.Contains("（数値の項目だけ）", OneError(Sub(s) s.HorseSets(0).RankBase = "race.place"))
        ' A rank base is refused for any selector other than popularity, even when the field
        ' itself would be accepted.
        Assert.Contains("人気の基準は、人気で選ぶときだけ使えます", OneError(Sub(s)
            s.HorseSets(0).Selector = "all"
            s.HorseSets(0).RankBase = "race.scratchCount"
        End Sub))
    End Sub

    <Fact>
    Public Sub SortTakeAndHorseConditionsAreChecked()
        Assert.Contains("並べ替え「horse.speed」は使えません", OneError(Sub(s) s.HorseSets(0).SortBy = "horse.speed"))
        Assert.Contains("頭数（take）が負です", OneError(Sub(s) s.HorseSets(0).Take = -1))
        Assert.Contains("条件「horse.sire」は、このアプリでは使えません", OneError(Sub(s) s.HorseSets(0).Filter.Add(Cond("horse.sire", "==", "x"))))
        ' The full message names the set, the field's display name for horse.age, and the value.
        Assert.Equal("馬の集まり「A」の条件「馬齢」の値「三」が数値ではありません。", OneError(Sub(s) s.HorseSets(0).Filter.Add(Cond("horse.age", "<=", "三"))))
    End Sub

    <Fact>
    Public Sub AnUnknownBetTypeStopsFurtherTicketChecks()
        ' OneError proves that once the bet type is unknown, nothing else is reported: not the
        ' "spiral" structure, not the missing set B, and not the negative MaxOdds.
        Assert.Equal("券種「三連複」が正しくありません。", OneError(Sub(s)
            s.Ticket = Ticket("三連複", "spiral", "A,B")
            s.PostFilters.MaxOdds = -1
        End Sub))
    End Sub

    <Fact>
    Public Sub ColumnsMustNameExistingSetsAndEverySetMustBeUsed()
        Assert.Contains("買い方が、無い馬の集まり「B」を使っています。", ErrorsAfter(Sub(s) s.Ticket.Columns.Add("B")))
        ' Every set that no column uses is named inside the parentheses.
        Assert.Equal("買い方に使っていない馬の集まりがあります（B）。", OneError(Sub(s) s.HorseSets.Add(New StrategyHorseSet With {.Id = "B", .Selector = "all"})))
    End Sub

    <Theory>
    <InlineData("box", "3連複", "", "買う馬が決まっていません")>
    <InlineData("single", "3連複", "A,B", "「通常」は、馬の集まりを1つだけ")>
    <InlineData("formation", "単勝", "A", "単勝にフォーメーションはありません。")>
    <InlineData("formation", "3連単", "A,B", "3連単のフォーメーションは、馬の集まりを3つ並べます（今は2つ）")>
    <InlineData("nagashi", "複勝", "A,B", "複勝にながしはありません。")>
    <InlineData("nagashi", "馬連", "A", "馬連のながしは、軸と相手の馬の集まりを2〜2つ並べます（今は1つ）")>
    <InlineData("spiral", "3連複", "A,B", "組み方「spiral」が正しくありません")>
    Public Sub EachStructureNeedsItsColumnCount(structure_ As String, kind As String, columns As String, message As String)
        ' Set B is added in every case so that "A,B" names existing sets; a case can also bring an
        ' unused-set message, so only one message is required to start with the expected text.
        Dim errors = ErrorsAfter(Sub(s)
            s.HorseSets.Add(New StrategyHorseSet With {.Id = "B", .Selector = "all"})
            s.Ticket = Ticket(kind, structure_, columns)
        End Sub)
        Assert.Contains(errors, Function(e) e.StartsWith(message))
    End Sub

    <Fact>
    Public Sub FixedPatternsNeedOneDistinctRankPerSlotAndIgnoreUnusedSets()
        ' With fixed patterns, no columns are needed and the unused set A is not reported; both
        ' "-" and ">" separate ranks in "1-2 2>1".
        Assert.Empty(ErrorsAfter(Sub(s) s.Ticket = Ticket("馬単", "fixedPatterns", "", "1-2 2>1")))
        Assert.Equal("人気の固定パターンが空です。", OneError(Sub(s) s.Ticket = Ticket("馬単", "fixedPatterns", "")))
        ' "1-1-2" repeats a rank, "1-2" is one rank short and "1-2-x" has a non-number, and each
        ' bad pattern gets its own message.
        Dim bad = ErrorsAfter(Sub(s) s.Ticket = Ticket("3連単", "fixedPatterns", "", "1-1-2 1-2 1-2-x"))
        Assert.Equal(3, bad.Count)
        Assert.All(bad, Sub(e) Assert.EndsWith("が3連単に合いません（人気を3つ、「-」でつなぎます）。", e))
    End Sub

    <Fact>
    Public Sub PostFiltersMustBeNonNegativeOrderedAndAboveTheStake()
        Assert.Equal("絞り込みの値が負です。", OneError(Sub(s) s.PostFilters.MaxPoints = -1))
        ' A minimum of 20 above a maximum of 10 is refused, while either value alone is fine.
        Assert.Equal("絞り込みのオッズの下限が、上限より大きくなっています。", OneError(Sub(s)
            s.PostFilters.MinOdds = 20
            s.PostFilters.MaxOdds = 10
        End Sub))
        ' A total cap of 400 yen is below the 500 yen stake of one point, so not even one point
        ' could be bought.
        Assert.Equal("合計の上限が、1点の金額より小さくなっています。", OneError(Sub(s)
            s.AmountYen = 500
            s.PostFilters.MaxTotalYen = 400
        End Sub))
    End Sub

    <Fact>
    Public Sub RepeatedMessagesCollapse()
        ' Two nameless sets and an empty column would each report a nameless set, but the
        ' validator keeps repeated messages only once.
        Dim errors = ErrorsAfter(Sub(s)
            s.HorseSets.Clear()
            s.HorseSets.Add(New StrategyHorseSet With {.Id = "", .Selector = "all"})
            s.HorseSets.Add(New StrategyHorseSet With {.Id = "", .Selector = "all"})
            s.Ticket.Columns = {""}.ToList()
        End Sub)
        ' This overload requires exactly one element equal to the given message; other, different
        ' messages may still be present.
        Assert.Single(errors, "名前の無い馬の集まりがあります。")
    End Sub

    ''' <summary>
    ''' "4-5-1" keeps its order, and " 1 --2→3=4 " shows that spaces, runs of separators, "→" and
    ''' "=" are accepted; 0, 19, a leading "+" and an empty text all give Nothing.
    ''' </summary>
    <Theory>
    <InlineData("4-5-1", "4,5,1")>
    <InlineData(" 1 --2→3=4 ", "1,2,3,4")>
    <InlineData("0-1", Nothing)>
    <InlineData("1-19", Nothing)>
    <InlineData("+1-2", Nothing)>
    <InlineData("", Nothing)>
    Public Sub RankPatterns(pattern As String, expected As String)
        Dim r = StrategyValidator.ParsePattern(pattern)
        ' The ranks are joined into "4,5,1" form for comparison, and Nothing is compared as
        ' Nothing.
        Assert.Equal(expected, If(r Is Nothing, Nothing, String.Join(",", r)))
    End Sub
End Class
