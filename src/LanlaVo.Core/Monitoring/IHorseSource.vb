Option Strict On
Option Explicit On

Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models

Namespace Monitoring
''' <summary>
''' オッズモニタリングのデータ源に必要な操作の契約（最小版）。
''' UI がプロバイダへ注入する前提の薄い契約。
''' </summary>
Public Interface IHorseSource

    ''' <summary>指定日の開催場一覧。</summary>
    Function GetVenuesAsync(raceDate As Date, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of VenueDay))

    ''' <summary>指定日・開催場のレース一覧。</summary>
    Function GetVenueRacesAsync(raceDate As Date, placeCode As Integer, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RaceInfo))

    ''' <summary>指定日・開催場の進行状況。</summary>
    Function GetVenueProgressAsync(raceDate As Date, placeCode As Integer, ct As Threading.CancellationToken) As Task(Of VenueProgress)

    ''' <summary>指定レースで発売中の式別。</summary>
    Function GetSoldBetTypesAsync(race As RaceKey, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of BetType))

    ''' <summary>指定レース・式別のオッズ。</summary>
    Function GetOddsAsync(race As RaceKey, bt As BetType, ct As Threading.CancellationToken) As Task(Of OddsFetchResult)

End Interface
End Namespace
