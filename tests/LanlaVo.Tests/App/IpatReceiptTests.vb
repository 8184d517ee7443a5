''' <summary>The receipt number read from IPAT's page after a vote, kept in the audit and history.</summary>
Public Class IpatReceiptTests

    Public Sub New()
        ' IpatSession reads LANLAVO_IPAT_BASE when the class is first touched.
        TestHosts.EnsureStarted()
    End Sub

    <Fact>
    Public Sub ReceiptNumberIsTheNumberAfterItsLabelOnly()
        Assert.Equal("0012345", IpatSession.FindReceiptNo("加入者番号 98765432" & vbLf & "投票を受け付けました。受付番号：0012345 合計 1,200円"))
        ' Full-width digits come back as they stand.
        Assert.Equal("１２３４", IpatSession.FindReceiptNo("受付番号 １２３４"))
        Assert.Equal("", IpatSession.FindReceiptNo("加入者番号 98765432"))
        Assert.Equal("", IpatSession.FindReceiptNo(Nothing))
    End Sub
End Class
