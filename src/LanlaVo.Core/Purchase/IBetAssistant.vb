Option Strict On
Option Explicit On

Imports System.Threading
Imports LanlaVo.Core.Models

Namespace Purchase
''' <summary>
''' 購入アシストの契約。UI がプロバイダへ注入する前提の薄い契約。
''' </summary>
Public Interface IBetAssistant

    ''' <summary>買い目を投票画面へ取り込む（アシスト準備）。</summary>
    Function PrepareAsync(orders As IReadOnlyList(Of BetOrder), ct As CancellationToken) As Task(Of BetPrepareResult)

End Interface
End Namespace
