''' <summary>
'''   Master feature gate (stable). Flip StrategyCreationReleased to True to re-open the
'''   strategy-creation UI. One flag gates all of it — change it one place next release.
''' </summary>
Friend Module FeatureLock
    Private Const StrategyCreationReleased As Boolean = True

    Friend Const StrategyCreationLockedNote As String = "買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。"
    Friend Const StrategyCreationLockedDetail As String = "準備ができしだい、アップデートでお知らせします。"

    ''' <summary>
    ''' Evaluated once, when the module is first used. Because the flag is a Const, changing
    ''' availability takes a rebuild, and this value never changes during a run.
    ''' </summary>
    Private ReadOnly Locked As Boolean = ComputeLocked()
    Friend ReadOnly Property StrategyCreationLocked() As Boolean
        Get
            Return Locked
        End Get
    End Property

    ' StrategyCreationReleased = True -> unlocked.
    Private Function ComputeLocked() As Boolean
        Return If(StrategyCreationReleased, False, True)
    End Function
End Module
