Imports System.Net.Http
Imports System.Threading
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies

''' <summary>「AI で作る / AI で直す」と「回数を使わない方法」: the strategy screen's calls, against the relay stand-in.</summary>
Public Class StrategyAiTests
    ''' <summary>
    ''' One shared HttpClient serves every relay call in the class.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient()
    ''' <summary>
    ''' A fixed time is passed as the current time to every generate and paste call, so the results
    ''' do not depend on the clock.
    ''' </summary>
    Private Shared ReadOnly Now As New Date(2026, 4, 6, 10, 0, 0)

    Private Shared Function RelayUrl() As String
        Return TestHosts.Url("relay")
    End Function

    ''' <summary>
    ''' Runs the async client call synchronously against the relay address that the test hosts
    ''' report.
    ''' </summary>
    Private Shared Function Generate(hw As String, text As String, current As PurchaseStrategy) As StrategyAiResult
        Return StrategyAiClient.GenerateAsync(Http, hw, "", "1.0.0", text, current, Now, CancellationToken.None, RelayUrl()).GetAwaiter().GetResult()
    End Function

    <Fact>
    Public Sub MakeThenFixADraftWithTheUsesLeftShown()
        ' A fresh hw id gives a monthly counter with no uses yet. The first make leaves 19 of 20
        ' uses, and the fix leaves 18.
        Dim hw = "tests-" & Guid.NewGuid().ToString("N")
        Dim made = Generate(hw, "中山の芝で、1番人気から2〜5番人気へ馬連ながし。1点300円。", Nothing)
        Assert.True(made.Ok, made.Message)
        Assert.Empty(made.Problems)
        Assert.Equal("馬連", made.Strategy.Ticket.BetType)
        Assert.Equal("nagashi", made.Strategy.Ticket.Structure)
        Assert.Equal(300, made.Strategy.AmountYen)
        Assert.Equal(StrategyMode.Off, made.Strategy.Mode)
        Assert.NotEqual("", made.Strategy.Summary)
        Assert.Equal("今月の残り 19回 / 20回", made.UsageText())

        ' Passing the made strategy as the current one asks the relay to fix it, not to make a new
        ' one. The name stays the same, and the source text is marked as a fix.
        Dim fixedUp = Generate(hw, "３連複のボックスにして、1点100円", made.Strategy)
        Assert.True(fixedUp.Ok, fixedUp.Message)
        Assert.Empty(fixedUp.Problems)
        Assert.Equal("3連複", fixedUp.Strategy.Ticket.BetType)
        Assert.Equal("box", fixedUp.Strategy.Ticket.Structure)
        Assert.Equal(100, fixedUp.Strategy.AmountYen)
        Assert.Equal(made.Strategy.Name, fixedUp.Strategy.Name)
        Assert.Contains("（直し）", fixedUp.Strategy.SourceText)
        Assert.Equal("今月の残り 18回 / 20回", fixedUp.UsageText())
    End Sub

    <Fact>
    Public Sub PastTheMonthlyLimitTheRelaysMessageComesBack()
        Dim hw = "tests-" & Guid.NewGuid().ToString("N")
        Dim usage = StrategyAiClient.GetUsageAsync(Http, hw, "", "1.0.0", CancellationToken.None, RelayUrl()).GetAwaiter().GetResult()
        Assert.Equal(0, usage.Used)
        Dim res As StrategyAiResult = Nothing
        ' The loop runs Limit + 1 times. With a limit of 20, calls 1 to 20 must succeed, and call
        ' 21 is the refused one checked after the loop.
        For i = 1 To usage.Limit.Value + 1
            res = Generate(hw, "1番人気の単勝", Nothing)
            If i <= usage.Limit.Value Then Assert.True(res.Ok, res.Message)
        Next
        Assert.False(res.Ok)
        Assert.Equal("limit", res.Status)
        Assert.Contains($"{usage.Limit.Value}回までです", res.Message)
        Assert.Equal("今月の残り 0回 / 20回", res.UsageText())
    End Sub

    <Fact>
    Public Sub APastedAnswerBecomesTheDraftAndABrokenOneShowsItsError()
        Dim prompt = StrategyPrompt.BuildManualPrompt("1番人気の単勝を500円", Nothing)
        Assert.Contains("1番人気の単勝を500円", prompt)
        ' The JSON is wrapped in chat-like text before and after, so FromPastedText has to find
        ' the object inside the surrounding prose.
        Dim answer = "はい、こちらです。" & vbLf & StrategyJson.ToSchemaJson(StrategyPrompt.Example1()) & vbLf & "以上です。"
        Dim res = StrategyAiClient.FromPastedText(answer, "1番人気の単勝を500円", Nothing, Now)
        Assert.True(res.Ok, res.Message)
        Assert.Empty(res.Problems)
        Assert.Equal("Dream5-8", res.Strategy.Name)
        ' SourceText is taken from the request text passed in, not from the pasted answer.
        Assert.Equal("1番人気の単勝を500円", res.Strategy.SourceText)

        ' An object cut off before its closing brace gives the brace message; a complete but
        ' malformed object, as on the following lines, gives the unreadable message.
        Dim broken = StrategyAiClient.FromPastedText("{ ""name"": ""x"", ""ticket"": ", "", Nothing, Now)
        Assert.False(broken.Ok)
        Assert.Contains("{ から }", broken.Message)
        Dim unreadable = StrategyAiClient.FromPastedText("{ ""name"": }", "", Nothing, Now)
        Assert.False(unreadable.Ok)
        Assert.Contains("読めませんでした", unreadable.Message)
    End Sub
End Class
