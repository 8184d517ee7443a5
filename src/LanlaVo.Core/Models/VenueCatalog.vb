Option Strict On
Option Explicit On

Namespace Models
''' <summary>JRA の場コード（01〜10）と場名（略称）の表。</summary>
Public Module VenueCatalog
    ''' <summary>
    ''' The order fixes the codes: code 1 is index 0 (札幌), and code 10 is 小倉.
    ''' </summary>
    Private ReadOnly Names As String() = {"札幌", "函館", "福島", "新潟", "東京", "中山", "中京", "京都", "阪神", "小倉"}

    ''' <summary>場名を | でつないだ正規表現の選択肢（札幌|函館|…|小倉）。</summary>
    Public ReadOnly NamePattern As String = String.Join("|", Names)

    Public Function IsKnown(placeCode As Integer) As Boolean
        Return placeCode >= 1 AndAlso placeCode <= Names.Length
    End Function

    ''' <summary>場名。知らないコードは「場NN」。</summary>
    Public Function VenueName(placeCode As Integer) As String
        ' Codes outside 1 to 10 are padded to two digits: 0 gives 場00 and 12 gives 場12.
        Return If(IsKnown(placeCode), Names(placeCode - 1), $"場{placeCode:00}")
    End Function
End Module
End Namespace
