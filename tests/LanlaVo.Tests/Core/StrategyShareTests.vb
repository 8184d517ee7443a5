Imports LanlaVo.Core.Strategies

Public Class StrategyShareTests
    ''' <summary>
    ''' A fixed clock is passed to both ToShareCode and Parse, so the result does not depend on when
    ''' the test runs.
    ''' </summary>
    Private Shared ReadOnly Now As New Date(2026, 4, 6, 10, 0, 0)

    <Fact>
    Public Sub ShareCodeRoundTripsAndKeepsZlibFraming()
        Dim s As New PurchaseStrategy With {.Name = "1番人気の単勝", .Mode = StrategyMode.Buy}
        Dim code = StrategyShare.ToShareCode(s, "1.0.0", Now)
        ' The prefix is five characters long, which is why Substring(5) below skips exactly it.
        Assert.StartsWith("OEH1:", code)

        ' The body is zlib: CMF 0x78, a header divisible by 31, and an Adler-32 trailer.
        Dim b64 = code.Substring(5).Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Base64url drops the trailing padding, and this restores it: a body of length 10 gets (4
        ' - 2) Mod 4 = 2 "=" signs, and one of length 12 gets (4 - 0) Mod 4 = 0.
        b64 &= New String("="c, (4 - b64.Length Mod 4) Mod 4)
        Dim raw = Convert.FromBase64String(b64)
        Assert.Equal(&H78, CInt(raw(0)))
        Assert.Equal(0, (CInt(raw(0)) * 256 + raw(1)) Mod 31)

        Dim back = StrategyShare.Parse(code, Now)
        Assert.True(back.Ok, back.Message)
        Assert.Equal(s.Name, back.Strategy.Name)
        ' Imported strategies always come in switched off.
        Assert.Equal(StrategyMode.Off, back.Strategy.Mode)
    End Sub

    <Fact>
    Public Sub BrokenCodeIsRefusedWithItsMessage()
        ' "!!!!" is not valid base64url, so Parse refuses it, and its message names the expected
        ' prefix.
        Dim res = StrategyShare.Parse("OEH1:!!!!", Now)
        Assert.False(res.Ok)
        Assert.Contains("OEH1:", res.Message)
    End Sub
End Class
