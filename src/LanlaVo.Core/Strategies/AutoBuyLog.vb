' Records each automatic-buy decision as one JSON object per line in a per-day file and answers
' per-day queries from it. AutoBuyRecord is one line, carrying the outcome and the amount, and its
' CountsAsSpent and ShortText interpret the outcome for totals and display. AutoBuyLog loads a
' day's file into memory on first use, then appends to both the file and the cached list. Every
' public read or write goes through one lock, so within a process the cache and the file stay in
' step. Outcomes are stored by name.
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models

Namespace Strategies
    ''' <summary>
    ''' 自動買い履歴の1行（JSON Lines）。
    ''' 「いくら使ったか」は買った行だけを集計し、見送り・上限超え等は 0円とする。
    ''' </summary>
    Public NotInheritable Class AutoBuyRecord
        ''' <summary>対象レースのキー（RaceKey.ToString()）。</summary>
        Public Property Race As String = ""
        Public Property RaceName As String = ""
        Public Property StrategyId As String = ""
        Public Property StrategyName As String = ""
        Public Property Time As Date
        Public Property Outcome As AutoBuyOutcome
        Public Property BetType As String = ""
        Public Property Points As Integer
        Public Property TotalYen As Integer

        ''' <summary>表示用メッセージ（Failed はエラーコード等）。</summary>
        Public Property Message As String = ""

        ''' <summary>テスト購入だったか（本番と区別するため、表示に「テスト」を付ける）。</summary>
        Public Property IsTest As Boolean

        ''' <summary>
        ''' Unknown counts because the purchase may have been accepted. For example, Bought 2,000
        ''' plus Unknown 1,000 counts as 3,000, while Test, DryRun and the skip outcomes count
        ''' nothing.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property CountsAsSpent As Boolean
            Get
                Return Outcome = AutoBuyOutcome.Bought OrElse Outcome = AutoBuyOutcome.Unknown
            End Get
        End Property

        ''' <summary>一覧に並べる1行の表示文。</summary>
        Public Function ShortText() As String
            ' Test, Bought and Unknown show the yen amount, and DryRun shows only the points. The
            ' skip outcomes get the test prefix, while Failed picks its whole text from IsTest.
            ' Any other value falls to Case Else.
            Select Case Outcome
                Case AutoBuyOutcome.Test
                    Return $"テスト {BetType} {Points}点 {TotalYen:#,0}円（購入していません）"
                Case AutoBuyOutcome.Bought
                    Return $"購入 {BetType} {Points}点 {TotalYen:#,0}円"
                Case AutoBuyOutcome.DryRun
                    Return $"動作確認 {BetType} {Points}点（購入していません）"
                Case AutoBuyOutcome.Skipped
                    Return TestPrefix() & "見送り（条件に合わない）"
                Case AutoBuyOutcome.NoTickets
                    Return TestPrefix() & "見送り（買い目なし）"
                Case AutoBuyOutcome.OverBudget
                    Return TestPrefix() & "見送り（1日の上限）"
                Case AutoBuyOutcome.Failed
                    Return If(IsTest, "テスト: 本番では買えません", "購入できず")
                Case AutoBuyOutcome.Unknown
                    Return $"要確認 {BetType} {Points}点 {TotalYen:#,0}円"
                Case Else
                    Return TestPrefix() & "判定できず"
            End Select
        End Function

        Private Function TestPrefix() As String
            Return If(IsTest, "テスト: ", "")
        End Function
    End Class

    ''' <summary>
    ''' 自動買いの履歴ログ（JSON Lines）。追記と集計を行う。
    ''' </summary>
    Public NotInheritable Class AutoBuyLog
        Private ReadOnly _directory As String
        Private ReadOnly _lock As New Object()
        ''' <summary>
        ''' Per-day cache keyed by the date part only; once a day is filled, queries read this list
        ''' rather than the file.
        ''' </summary>
        Private ReadOnly _byDay As New Dictionary(Of Date, List(Of AutoBuyRecord))()

        Private Shared ReadOnly JsonOptions As JsonSerializerOptions = CreateJsonOptions()

        Private Shared Function CreateJsonOptions() As JsonSerializerOptions
            Dim options = New JsonSerializerOptions With {
                .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            }
            options.Converters.Add(New JsonStringEnumConverter())
            Return options
        End Function

        ''' <summary>
        ''' The directory is created on the first Append, not here.
        ''' </summary>
        Public Sub New(directory As String)
            _directory = directory
        End Sub

        Public Function FilePath(day As Date) As String
            ' One file per calendar day, named with the yyyyMMdd pattern, so the time of day never
            ' changes which file is used.
            Return IO.Path.Combine(_directory, $"AutoBuy_{day:yyyyMMdd}.jsonl")
        End Function

        ''' <summary>1件追記し、メモリ上の一覧にも反映する。</summary>
        Public Sub Append([record] As AutoBuyRecord, day As Date)
            SyncLock _lock
                ' The day must be loaded before writing. If the file were written first, a
                ' first-time load would read the new line, and the Add below would then duplicate
                ' it.
                Dim list = LoadDay(day.Date)
                IO.Directory.CreateDirectory(_directory)
                ' The trailing newline keeps exactly one object per line for LoadDay.
                IO.File.AppendAllText(FilePath(day.Date),
                    JsonSerializer.Serialize([record], JsonOptions) & Environment.NewLine,
                    CsvUtil.Utf8Bom)
                list.Add([record])
            End SyncLock
        End Sub

        Public Function Records(day As Date) As IReadOnlyList(Of AutoBuyRecord)
            SyncLock _lock
                ' ToList hands back a copy, so callers can enumerate it outside the lock while
                ' Append keeps adding.
                Return LoadDay(day.Date).ToList()
            End SyncLock
        End Function

        ''' <summary>レースの判定結果を返す（未判定なら Nothing）。判定は1日1発なので最後の1件。</summary>
        Public Function Find([race] As RaceKey, strategyId As String) As AutoBuyRecord
            ' The day comes from the race date, so a record is found only if it was appended under
            ' that same day. When a race was judged more than once, the last match wins.
            Dim raceText = [race].ToString()
            SyncLock _lock
                Return LoadDay([race].RaceDate.Date).LastOrDefault(
                    Function(r) r.Race = raceText AndAlso r.StrategyId = strategyId)
            End SyncLock
        End Function

        ''' <summary>その日に実際に使った金額（受付結果が不明な分も含む）。</summary>
        Public Function SpentYen(day As Date) As Long
            SyncLock _lock
                ' Summing as Long keeps many Integer amounts from overflowing.
                Return LoadDay(day.Date).Where(Function(r) r.CountsAsSpent).Sum(Function(r) CLng(r.TotalYen))
            End SyncLock
        End Function

        ''' <summary>その日の「テスト購入」で扱った金額。実際には使っていない。</summary>
        Public Function TestYen(day As Date) As Long
            SyncLock _lock
                ' Only the Test outcome is counted here; IsTest on other outcomes does not matter.
                Return LoadDay(day.Date).Where(Function(r) r.Outcome = AutoBuyOutcome.Test).Sum(Function(r) CLng(r.TotalYen))
            End SyncLock
        End Function

        Private Function LoadDay(day As Date) As List(Of AutoBuyRecord)
            Dim list As List(Of AutoBuyRecord) = Nothing
            ' Callers hold _lock, which is the only guard on the dictionary.
            If _byDay.TryGetValue(day, list) Then Return list

            list = New List(Of AutoBuyRecord)()
            Dim path = FilePath(day)
            If IO.File.Exists(path) Then
                For Each line As String In IO.File.ReadAllLines(path, CsvUtil.Utf8Bom)
                    ' Blank lines, such as a trailing empty line, are skipped before parsing.
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    Try
                        Dim record = JsonSerializer.Deserialize(Of AutoBuyRecord)(line, JsonOptions)
                        If record IsNot Nothing Then list.Add(record)
                    Catch ex As JsonException
                        ' 壊れた行は読み飛ばす
                    End Try
                Next
            End If
            ' The list is cached even when the file is missing, so an empty day is not checked on
            ' disk again.
            _byDay(day) = list
            Return list
        End Function
    End Class
End Namespace
