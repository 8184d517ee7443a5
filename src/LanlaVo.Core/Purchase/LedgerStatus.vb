' Enumerates the states a purchase ledger entry can be recorded in, each with an explicit integer
' value.
Option Strict On
Option Explicit On

Namespace Purchase
''' <summary>購入台帳の記録状態。</summary>
Public Enum LedgerStatus
    Reserved = 0
    Confirmed = 1
    Failed = 2
    DryRun = 3
    Unknown = 4
    Prepared = 5
    Test = 6
End Enum
End Namespace
