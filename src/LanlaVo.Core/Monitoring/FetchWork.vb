Imports LanlaVo.Core.Models

Namespace Monitoring

    ''' <summary>1 fetch の対象（race × bet type）とフォーカス情報</summary>
    Public Structure FetchWork
        ''' <summary>
        ''' Each work item names exactly one race and one bet type, so a single fetch covers one
        ''' series.
        ''' </summary>
        Public Property Race As RaceKey
        Public Property BetType As BetType
        ''' <summary>このレースの focus マーク</summary>
        Public Property IsFocus As Boolean
    End Structure

End Namespace
