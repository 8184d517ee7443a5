' Enumerations for the severity of monitoring log entries and the basis for ranking odds movers.
Option Strict On
Option Explicit On

Namespace Monitoring
''' <summary>監視ログの記録レベル。</summary>
Public Enum MonitorLogLevel
    Info = 0
    Warning = 1
    ''' <summary>
    ''' The brackets are needed because Error is a Visual Basic keyword.
    ''' </summary>
    [Error] = 2
End Enum

''' <summary>値動き上位ランキングの基準。</summary>
Public Enum TopMoverBasis
    FiveMinutes = 0   ' 直近5分の変化
    SinceStart = 1    ' 開始からの変化
    Previous = 2      ' 前回からの変化
End Enum
End Namespace
