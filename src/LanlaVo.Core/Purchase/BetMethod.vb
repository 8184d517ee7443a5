' Enumerates ways to buy. Text is an alias of Normal, so both are the same value, 0.
Option Strict On
Option Explicit On

Namespace Purchase
''' <summary>買い方。</summary>
Public Enum BetMethod
    Normal = 0
    Box = 1
    Formation = 2
    Wheel = 3
    ''' <summary>組番を入力（BetTextParseResult で読む）。</summary>
    Text = Normal
End Enum

End Namespace
