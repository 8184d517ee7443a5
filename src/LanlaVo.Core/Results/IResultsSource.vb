Option Strict On
Option Explicit On

Imports LanlaVo.Core.Models

Namespace Results
''' <summary>
''' 結果（払戻）データ源に必要な操作の契約（最小版）。UI がプロバイダへ注入する前提の薄い契約。
''' </summary>
Public Interface IResultsSource

    ''' <summary>指定日の確定済みレース一覧。</summary>
    Function GetFinishedRacesAsync(raceDate As Date, ct As Threading.CancellationToken) As Task(Of IReadOnlyList(Of RaceResult))

    ''' <summary>指定レースの確定結果（払戻金つき）。</summary>
    Function GetRaceResultAsync(race As RaceKey, ct As Threading.CancellationToken) As Task(Of RaceResult)

End Interface
End Namespace
