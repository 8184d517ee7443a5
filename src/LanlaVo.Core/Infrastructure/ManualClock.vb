' Provides an IClock whose time changes only when Now is set or Advance moves it, for
' deterministic time in tests.
Namespace Infrastructure
''' <summary>テスト・ドライラン向けの固定/手動 IClock 実装。</summary>
Public NotInheritable Class ManualClock
    Implements IClock

    Public Property Now As DateTime Implements IClock.Now

    Public Sub New(now As DateTime)
        Me.Now = now
    End Sub

    Public Sub Advance(span As TimeSpan)
        Now += span
    End Sub
End Class
End Namespace
