''' <summary>The 組番を入力 box of the ticket window: BetSelection.ParseText reads what is typed or pasted.</summary>
Public Class BetTextEntryTests

    <Fact>
    Public Sub TypedCombinationsAreReadInTheirNormalForm()
        ' Full-width digits and long-vowel marks read as digits and hyphens; orderless types sort.
        Assert.Equal({"1=2=3"}, BetSelection.ParseText(BetType.Trio, "３ー１ー２").Combinations)
        ' 馬連 is orderless, so 2=1 is read as the sorted 1=2 and written with =.
        Assert.Equal({"1=2"}, BetSelection.ParseText(BetType.Quinella, "2=1").Combinations)
        ' Single digits may run together; ordered types keep the order.
        Assert.Equal({"3-1-2", "1-2-3"}, BetSelection.ParseText(BetType.Trifecta, "3-1-2、123").Combinations)
        ' For 単勝 the space separates two horses, and 12 stays horse 12 rather than running
        ' together as two digits.
        Assert.Equal({"5", "12"}, BetSelection.ParseText(BetType.Win, "5 12").Combinations)
        ' 枠連 allows one frame twice, so 3-3 is kept and written as 3=3.
        Assert.Equal({"3=3"}, BetSelection.ParseText(BetType.BracketQuinella, "3-3").Combinations)
    End Sub

    <Fact>
    Public Sub AnAmountCountsForTheCombinationsOfItsLine()
        ' An amount, written as @1,400 or as 2,000円, applies to every combination on its own line.
        ' The 5-6 line has none, so Amounts has no key for 5=6.
        Dim r = BetSelection.ParseText(BetType.Quinella, "1-2 3-4 @1,400" & vbCrLf & "5-6" & vbLf & "7-8 2,000円")
        Assert.Empty(r.Errors)
        Assert.Equal({"1=2", "3=4", "5=6", "7=8"}, r.Combinations)
        Assert.Equal(1400, r.Amounts("1=2"))
        Assert.Equal(1400, r.Amounts("3=4"))
        Assert.False(r.Amounts.ContainsKey("5=6"))
        Assert.Equal(2000, r.Amounts("7=8"))
    End Sub

    <Fact>
    Public Sub WhatCannotBeBoughtIsNamedWithItsLine()
        Dim errors = BetSelection.ParseText(BetType.Quinella,
            String.Join(vbLf, "1-2 @100 @200", "3-4 150円", "5-6 500,000円", "1-19", "500", "2-1", "@300")).Errors
        Assert.Contains(errors, Function(e) e.StartsWith("1行目: ") AndAlso e.Contains("金額が2つあります"))
        Assert.Contains(errors, Function(e) e.StartsWith("2行目: ") AndAlso e.Contains("100円単位"))
        Assert.Contains(errors, Function(e) e.StartsWith("3行目: ") AndAlso e.Contains("大きすぎます"))
        Assert.Contains(errors, Function(e) e.StartsWith("4行目: ") AndAlso e.Contains("馬番は1〜18"))
        Assert.Contains(errors, Function(e) e.StartsWith("5行目: ") AndAlso e.Contains("（金額なら「500円」と書きます）"))
        Assert.Contains(errors, Function(e) e = "6行目: 1=2 が重複しています")
        Assert.Contains(errors, Function(e) e.StartsWith("7行目: ") AndAlso e.Contains("金額だけで買い目がありません"))
        Assert.Equal(7, errors.Count)

        ' Each of these inputs gives exactly one error: a horse used twice, = used for the ordered
        ' 馬単, and frame 9 outside 1 to 8.
        Assert.Contains("同じ馬が2回", Assert.Single(BetSelection.ParseText(BetType.Trifecta, "1-1-2").Errors))
        Assert.Contains("着順どおり", Assert.Single(BetSelection.ParseText(BetType.Exacta, "1=2").Errors))
        Assert.Contains("枠番は1〜8", Assert.Single(BetSelection.ParseText(BetType.BracketQuinella, "9-1").Errors))
    End Sub
End Class
