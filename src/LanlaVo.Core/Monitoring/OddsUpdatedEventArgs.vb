' Event data reporting one odds fetch for a race, pairing the fetch result with the bet types
' whose history changed.
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models

Namespace Monitoring

    Public NotInheritable Class OddsUpdatedEventArgs
        Inherits EventArgs
        Public Property Race As RaceKey
        Public Property Result As OddsFetchResult
        ''' <summary>この fetch で履歴が新規観測された bet type 一覧（履歴変化なしは空）</summary>
        Public Property ChangedBetTypes As IReadOnlyList(Of BetType)
    End Class

End Namespace
