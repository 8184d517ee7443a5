Option Strict On
Option Explicit On

Namespace Models
''' <summary>出走馬 1 頭（単勝・複勝ページの 1 行）。</summary>
Public NotInheritable Class HorseEntry
    ''' <summary>
    ''' RaceInfo looks horses up by this number and uses the first match.
    ''' </summary>
    Public Property Number As Integer
    ''' <summary>
    ''' 0 means no bracket was read, and RaceInfo.BracketOf then derives one from the field size.
    ''' </summary>
    Public Property Bracket As Integer
    Public Property Name As String = ""
    Public Property SexAge As String = ""
    Public Property Jockey As String = ""
    Public Property Trainer As String = ""
    ''' <summary>斤量。読めなければ 0。</summary>
    Public Property Burden As Double
    Public Property BodyWeight As Integer
    ''' <summary>馬体重の増減（例 "+4"）。</summary>
    Public Property BodyWeightDiff As String = ""
    Public Property Scratched As Boolean
    ''' <summary>"取消"・"除外"・"中止"。</summary>
    Public Property Note As String = ""
End Class
End Namespace
