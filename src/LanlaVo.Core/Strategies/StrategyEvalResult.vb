' Holds one race's evaluation outcome for passing between display and approval, and derives from
' it whether buying is possible, the total stake and a one-line status. ShortText checks problems
' first, then the race filter, then empty tickets, so the earliest matching case decides the
' message.
Option Strict On
Option Explicit On
Imports System.Linq
Imports LanlaVo.Core.Models

Namespace Strategies

    ''' <summary>
    ''' 1レース分の評価結果（画面表示/承認処理の受け渡し用）。
    ''' </summary>
    Public NotInheritable Class StrategyEvalResult
        Public Property BetType As BetType
        Public Property RaceOk As Boolean
        Public Property FilterReasons As New List(Of String)
        Public Property SetSummary As New List(Of String)
        Public Property Tickets As New List(Of StrategyTicketResult)
        Public Property DroppedByFilter As Integer
        Public Property Messages As New List(Of String)
        Public Property Problems As New List(Of String)
        Public Property AmountYen As Integer

        Public ReadOnly Property CanBuy As Boolean
            Get
                ' Buying needs a passing race, no recorded problems and at least one ticket.
                Return RaceOk AndAlso Problems.Count = 0 AndAlso Tickets.Count > 0
            End Get
        End Property

        Public ReadOnly Property TotalYen As Long
            Get
                ' Widening to Long before multiplying keeps a large per-ticket amount times many
                ' tickets from overflowing Integer.
                Return CLng(AmountYen) * CLng(Tickets.Count)
            End Get
        End Property

        Public Function ShortText() As String
            If Problems.Count > 0 Then
                Return "判定できません：" & Problems(0)
            End If
            If Not RaceOk Then
                ' Uses the first filter reason marked with a leading "×", with the mark removed;
                ' with none, only the bare message is returned.
                Dim r = FilterReasons.FirstOrDefault(Function(x) x.StartsWith("×", StringComparison.Ordinal))
                Return "条件に合いません" & If(r Is Nothing, "", "：" & r.Substring(1).Trim())
            End If
            If Tickets.Count = 0 Then
                Return "条件には合いますが、買い目がありません" & If(Messages.Count > 0, "：" & Messages(0), "")
            End If
            ' For example, 6 tickets at 1000 yen shows 1,000 and 6,000 through the #,0 format.
            Return $"{BetTypeInfo.DisplayName(BetType)} {Tickets.Count}点 × {AmountYen:#,0}円 = {TotalYen:#,0}円"
        End Function
    End Class

End Namespace
