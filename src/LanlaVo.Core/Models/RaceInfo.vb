Option Strict On
Option Explicit On

Namespace Models
''' <summary>1 レースの情報（レース一覧と単勝・複勝ページから）。</summary>
Public NotInheritable Class RaceInfo
    Public Property Key As RaceKey
    Public Property Deadline As Date
    Public Property StartTime As Date
    Public Property TimeKnown As Boolean
    Public Property Status As RaceSaleStatus
    Public Property StatusText As String = ""
    Public Property RaceName As String = ""
    Public Property ClassName As String = ""
    Public Property Grade As String = ""
    Public Property ChangeNote As String = ""
    Public Property Course As String = ""
    Public Property HorseCount As Integer
    Public Property Horses As IReadOnlyList(Of HorseEntry) = New List(Of HorseEntry)()
    ''' <summary>WIN5 の何レース目か（1〜5）。対象外は 0。</summary>
    Public Property Win5Leg As Integer

    ''' <summary>最大の馬番。頭数がわからなければ 0。</summary>
    Public ReadOnly Property MaxNumber As Integer
        Get
            ' When horses are listed, this gives the highest listed number, not the count.
            If Horses IsNot Nothing AndAlso Horses.Count > 0 Then Return Horses.Max(Function(h) h.Number)
            Return HorseCount
        End Get
    End Property

    ''' <summary>馬番の枠番。ページの枠があればそれ、なければ頭数から JRA の決まりで割り当てる。</summary>
    Public Function BracketOf(number As Integer) As Integer
        Dim h = If(Horses, New List(Of HorseEntry)()).FirstOrDefault(Function(x) x.Number = number)
        ' A bracket read from the page wins over the computed one.
        If h IsNot Nothing AndAlso h.Bracket > 0 Then Return h.Bracket
        Dim n = MaxNumber
        ' With eight runners or fewer, each horse has its own bracket. This also covers an unknown
        ' field size of 0.
        If n <= 8 Then Return number
        ' 8 枠に分け、後ろの枠から 1 頭ずつ多く入れる（例 10 頭: 1〜6 枠 1 頭、7・8 枠 2 頭）。
        Dim per = n \ 8, extra = n Mod 8
        Dim smallBrackets = 8 - extra
        If number <= smallBrackets * per Then Return (number - 1) \ per + 1
        ' For 18 runners, per is 2 and extra is 2, so six small brackets of 2 take numbers 1 to 12
        ' and 12 falls in bracket 6. Number 13 gives 6 + 0 \ 3 + 1 = 7, and 18 gives 6 + 5 \ 3 + 1
        ' = 8.
        Return smallBrackets + (number - smallBrackets * per - 1) \ (per + 1) + 1
    End Function

    ''' <summary>馬番の馬名。わからなければ空文字。</summary>
    Public Function HorseName(number As Integer) As String
        Dim h = If(Horses, New List(Of HorseEntry)()).FirstOrDefault(Function(x) x.Number = number)
        ' An unknown number gives an empty string.
        Return If(h Is Nothing, "", h.Name)
    End Function
End Class
End Namespace
