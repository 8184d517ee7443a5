Namespace Infrastructure
''' <summary>現在時刻の出どころ（JST）。サーバー推定・手動の実装がある。</summary>
Public Interface IClock
    ''' <summary>
    ''' The Kind of the returned DateTime is not fixed by this interface.
    ''' </summary>
    ReadOnly Property Now As DateTime
End Interface
End Namespace
