' Implements IBetAssistant without placing a bet. It always reports success, with the orders'
' total and a message saying only a record was made.
Namespace Purchase

    ''' <summary>「記録のみ」動線。記録するが投票はしない。</summary>
    Public NotInheritable Class RecordOnlyAssistant
        Implements IBetAssistant

        Public Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), ct As Threading.CancellationToken) As Task(Of BetPrepareResult) Implements IBetAssistant.PrepareAsync
            ' Summed as Long, then capped: two orders of 1,500,000,000 yen report 2,147,483,647.
            ' An empty list gives 0.
            Dim total = orders.Sum(Function(o) o.TotalYenLong)
            Return Task.FromResult(New BetPrepareResult With {
                .Success = True,
                .TotalYen = CInt(Math.Min(total, Integer.MaxValue)),
                .Message = "記録のみ（投票はしていません）"
            })
        End Function
    End Class

End Namespace
