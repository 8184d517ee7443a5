' Records WIN5 purchases as JSON lines, one file per race day, and reads them back. FromOrder
' copies an order's day, race labels, horses and amounts into an entry. Append writes it to the
' file named by the entry's Day. Entries reads one day's file, keeps the last line for each
' OrderId and sorts the result by Time. On a single Win5Ledger instance, reads and writes go
' through one lock and share the same JSON options and encoding.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports LanlaVo.Core.Infrastructure

Namespace Purchase
''' <summary>WIN5 の購入記録1件（JSON の1行に対応）。</summary>
Public NotInheritable Class Win5LedgerEntry
    ''' <summary>買い目から購入記録を作る。</summary>
    Public Shared Function FromOrder(order As Win5Order, isDryRun As Boolean, status As LedgerStatus, time As DateTime,
                                     Optional fingerprint As String = Nothing) As Win5LedgerEntry
        Dim e As New Win5LedgerEntry() With {.OrderId = order.OrderId}
        ' An explicit fingerprint replaces the one computed from the order; otherwise the order's
        ' current legs and unit amount produce it.
        e.Fingerprint = If(fingerprint, order.Fingerprint)
        ' The day comes from the first leg's race date, so the record lands in that race day's
        ' file; with no legs it falls back to the time passed in.
        e.Day = If(order.Legs.Count > 0, order.Legs(0).Race.RaceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture), time.ToString("yyyyMMdd", CultureInfo.InvariantCulture))
        e.Races = order.Legs.Select(Function(l) $"{l.Race.VenueName}{l.Race.RaceNo}R").ToList()
        ' Each leg's horses are copied into a new list, so later edits to the order's lists do not
        ' change the entry.
        e.Horses = order.Legs.Select(Function(l) l.Horses.ToList()).ToList()
        e.UnitYen = order.UnitYen
        e.Points = order.Points()
        e.TotalYen = order.TotalYen()
        e.IsDryRun = isDryRun
        e.Status = status
        e.Time = time
        Return e
    End Function

    Public Property OrderId As String = ""
    Public Property Fingerprint As String = ""
    Public Property Day As String = ""          ' yyyyMMdd（対象レースの開催日）
    Public Property Races As List(Of String) = New List(Of String)()
    Public Property Horses As List(Of List(Of Integer)) = New List(Of List(Of Integer))()
    Public Property UnitYen As Integer
    Public Property Points As Long
    Public Property TotalYen As Long
    Public Property IsDryRun As Boolean
    Public Property Status As LedgerStatus
    Public Property Time As DateTime
    Public Property Message As String = ""

    Public ReadOnly Property CountsAsSpent As Boolean
        Get
            ' Confirmed and Unknown both count as money spent, so the duplicate check in
            ' Win5Guard.Check also blocks an order whose earlier outcome was never settled.
            Return Status = LedgerStatus.Confirmed OrElse Status = LedgerStatus.Unknown
        End Get
    End Property
End Class

''' <summary>日付ごとに WIN5 の名簿ファイル（Win5_yyyyMMdd.jsonl、1行1件）を読み書きする。</summary>
Public NotInheritable Class Win5Ledger
    Private Shared ReadOnly JsonOptions As Global.System.Text.Json.JsonSerializerOptions = CreateJsonOptions()

    Private Shared Function CreateJsonOptions() As Global.System.Text.Json.JsonSerializerOptions
        ' Relaxed escaping keeps Japanese venue names readable in the file; the enum converter
        ' writes Status by name, which Entries reads back with the same options.
        Dim options As New Global.System.Text.Json.JsonSerializerOptions() With {
            .Encoder = Global.System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping
        }
        options.Converters.Add(New Global.System.Text.Json.Serialization.JsonStringEnumConverter())
        Return options
    End Function
    Public Sub New(directory As String)
        _directory = directory
    End Sub

    Private ReadOnly _directory As String
    Private ReadOnly _lock As New Object()

    ''' <summary>指定日の名簿ファイルのパス。</summary>
    Public Function FilePath(day As Date) As String
        Return IO.Path.Combine(_directory, $"Win5_{day:yyyyMMdd}.jsonl")
    End Function

    ''' <summary>記録を1件、名簿ファイルの末尾に追記する。</summary>
    Public Sub Append(entry As Win5LedgerEntry)
        ' Day must be exactly yyyyMMdd; otherwise ParseExact throws before anything is written.
        Dim day As Date = DateTime.ParseExact(entry.Day, "yyyyMMdd", CultureInfo.InvariantCulture)
        SyncLock _lock
            IO.Directory.CreateDirectory(_directory)
            IO.File.AppendAllText(FilePath(day), JsonSerializer.Serialize(entry, JsonOptions) & Environment.NewLine, CsvUtil.Utf8Bom)
        End SyncLock
    End Sub

    ''' <summary>指定日の記録を読み込む（同一注文IDは後勝ち）。</summary>
    Public Function Entries(day As Date) As IReadOnlyList(Of Win5LedgerEntry)
        Dim map As New Dictionary(Of String, Win5LedgerEntry)()
        Dim path = FilePath(day.Date)
        SyncLock _lock
            If IO.File.Exists(path) Then
                For Each line As String In IO.File.ReadAllLines(path, CsvUtil.Utf8Bom)
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    Try
                        Dim e = JsonSerializer.Deserialize(Of Win5LedgerEntry)(line, JsonOptions)
                        ' A later line with the same OrderId replaces an earlier one, so appending
                        ' an updated status supersedes the old record; lines Unknown then
                        ' Confirmed for one order leave only Confirmed. Blank lines and lines that
                        ' fail JSON parsing are skipped.
                        If e IsNot Nothing Then map(e.OrderId) = e
                    Catch ex As JsonException
                    End Try
                Next
            End If
        End SyncLock
        ' The result is ordered by Time, not by position in the file.
        Return map.Values.OrderBy(Function(e) e.Time).ToList()
    End Function
End Class
End Namespace
