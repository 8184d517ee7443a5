' Defines the bet types, odds page states and race sale statuses as enumerations with explicit
' integer values.
Option Strict On
Option Explicit On

Namespace Models
''' <summary>式別。</summary>
Public Enum BetType
    Win = 0
    Place = 1
    BracketQuinella = 2
    Quinella = 3
    Wide = 4
    Exacta = 5
    Trio = 6
    Trifecta = 7
End Enum

''' <summary>オッズページの状態。</summary>
Public Enum OddsPageState
    NoData = 0        ' データなし（未発売など）
    Live = 1          ' 未確定（暫定オッズ）
    Final = 2         ' 確定
    ''' <summary>
    ''' Unlike RaceSaleStatus, an unset OddsPageState defaults to NoData (0), not Unknown.
    ''' </summary>
    Unknown = 3       ' 解析前（まだ決まっていない）
End Enum

''' <summary>レースの発売状況。</summary>
Public Enum RaceSaleStatus
    Unknown = 0
    BeforeSale = 1
    OnSale = 2
    Closed = 3
    Cancelled = 4
End Enum
End Namespace
