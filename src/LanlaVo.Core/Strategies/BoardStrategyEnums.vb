Option Strict On
Option Explicit On

Namespace Strategies
''' <summary>BOARDタブ一覧の並び替え。</summary>
Public Enum BoardSort
    Newest = 0      ' 新しい順
    Downloads = 1   ' DL数順
    Recent = 2      ' 最近使った順
End Enum

''' <summary>自動買いの結果。</summary>
Public Enum AutoBuyOutcome
    Bought = 0        ' 発注
    DryRun = 1        ' Dry-run（送らず記録）
    Skipped = 2       ' スキップ
    NoTickets = 3     ' 買い目なし
    OverBudget = 4    ' 予算超過
    Failed = 5        ' 失敗
    Unknown = 6       ' 発注の成否が不明
    NoData = 7        ' データなし
    ''' <summary>
    ''' Test takes the next free number, so earlier outcomes keep theirs.
    ''' </summary>
    Test = 8          ' テスト運転
End Enum

''' <summary>自動買いの発注タイミング。</summary>
Public Enum AutoBuyTiming
    Before = 0
    Decide = 1
    TooLate = 2
End Enum
End Namespace
