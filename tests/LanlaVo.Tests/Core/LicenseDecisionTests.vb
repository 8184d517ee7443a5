Imports LanlaVo.Core.Licensing

''' <summary>
''' The start-up licence decision. No key is made here: these cases feed the decision the
''' server's answer (or its absence) and the state saved from an earlier check.
''' </summary>
Public Class LicenseDecisionTests
    ''' <summary>
    ''' Fixed clock shared by every case, so ages and expiry comparisons are exact.
    ''' </summary>
    Private Shared ReadOnly Now As New Date(2026, 4, 10, 10, 0, 0)

    ''' <summary>
    ''' A saved state as left by a successful earlier check at checkedAt.
    ''' </summary>
    Private Shared Function SavedOk(checkedAt As Date, Optional expires As String = "2026-12-31", Optional kind As String = "subscription") As LicenseSettings
        Return New LicenseSettings With {.LastStatus = "ok", .LastKind = kind, .LastExpires = expires, .LastCheckedAt = checkedAt}
    End Function

    <Fact>
    Public Sub UnreachableServerWithNothingSavedIsRefused()
        ' Nothing stands for no answer from the server.
        Dim d = LicenseClient.Decide(Nothing, New LicenseSettings(), Now)
        Assert.False(d.Allowed)
        Assert.False(d.FromCache)
        Assert.Equal("offline", d.Status)
        Assert.StartsWith("ライセンスのサーバーと通信できませんでした。", d.Message)
    End Sub

    <Fact>
    Public Sub AnErrorAnswerCountsAsNoAnswerAndKeepsItsMessage()
        Dim answer As New LicenseResponse With {.Status = "error", .Message = "メンテナンス中です"}
        Dim saved As New LicenseSettings()
        Dim d = LicenseClient.Decide(answer, saved, Now)
        Assert.False(d.Allowed)
        Assert.Equal("error", d.Status)
        Assert.Equal("メンテナンス中です", d.Message)
        ' An error answer leaves the saved state untouched, so an empty LastStatus stays empty.
        Assert.Equal("", saved.LastStatus)
    End Sub

    <Fact>
    Public Sub ARefusingAnswerIsRefusedAndOverwritesTheSavedOk()
        Dim saved = SavedOk(Now.AddDays(-1))
        Dim answer As New LicenseResponse With {.Status = "expired", .Kind = "subscription", .ExpiresUntil = "2026-04-01"}
        ' A refusing answer replaces the saved ok status and check time, so a later offline start
        ' cannot fall back on it.
        Dim d = LicenseClient.Decide(answer, saved, Now)
        Assert.False(d.Allowed)
        Assert.Equal("ライセンスを確認できませんでした。", d.Message)
        Assert.Equal("expired", saved.LastStatus)
        Assert.Equal(Now, saved.LastCheckedAt)
        ' Later, offline, the saved state no longer lets the program start.
        Assert.False(LicenseClient.Decide(Nothing, saved, Now.AddHours(1)).Allowed)
    End Sub

    <Fact>
    Public Sub ASavedOkOlderThanSevenDaysIsRefused()
        Dim saved = SavedOk(Now, kind:="trial")
        ' Seven days and one second after the last check, even a trial's saved ok no longer allows
        ' a start.
        Assert.False(LicenseClient.Decide(Nothing, saved, Now.AddDays(7).AddSeconds(1)).Allowed)
    End Sub

    <Fact>
    Public Sub ASavedOkPastItsExpiryDayIsRefused()
        ' The expiry day is the day before Now.
        Dim saved = SavedOk(Now.AddDays(-1), expires:="2026-04-09")
        Assert.False(LicenseClient.Decide(Nothing, saved, Now).Allowed)
    End Sub

    <Fact>
    Public Sub AClockBeforeTheLastCheckIsRefused()
        ' A last check one minute in the future means the clock moved back, which is refused.
        Assert.False(LicenseClient.Decide(Nothing, SavedOk(Now.AddMinutes(1)), Now).Allowed)
    End Sub

End Class
