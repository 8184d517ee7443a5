' Stores bets as JSON lines in one append-only file per race date. It also keeps an in-memory map
' for each day, keyed by OrderId, where the latest line for an id wins. Append and Entries both
' read through LoadDay while holding one lock. LoadDay compares the file's size and UTC write time
' with the stamp saved at the last load or append. It rereads the whole file when either value
' differs, so edits made outside this class are picked up. FromOrder builds the entry to append
' from a BetOrder.
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports LanlaVo.Core.Infrastructure

Namespace Purchase

    ''' <summary>
    ''' 投票台帳。1投票=1行のJSON（JSONL）。抹消は状態再記録（追記）で行う。
    ''' </summary>
    Public NotInheritable Class PurchaseLedger
        Private ReadOnly _directory As String
        Private ReadOnly _lock As New Object()
        Private ReadOnly _byDay As New Dictionary(Of Date, Dictionary(Of String, LedgerEntry))()
        ''' <summary>
        ''' This is the file size and write time seen at the last load or append of each day. It is
        ''' compared against the file on every LoadDay.
        ''' </summary>
        Private ReadOnly _stamps As New Dictionary(Of Date, (Size As Long, LastWrite As Date))()

        Private Shared ReadOnly JsonOptions As JsonSerializerOptions = CreateJsonOptions()

        Private Shared Function CreateJsonOptions() As JsonSerializerOptions
            Dim o As New JsonSerializerOptions()
            o.Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
            ' Enums such as BetType and Status are written and read by name, not by number.
            o.Converters.Add(New JsonStringEnumConverter())
            Return o
        End Function

        Public Sub New(directory As String)
            _directory = directory
        End Sub

        ''' <summary>台帳ファイルパス（レース日付で分割）。</summary>
        Public Function FilePath(day As Date) As String
            Return System.IO.Path.Combine(_directory, $"Ledger_{day:yyyyMMdd}.jsonl")
        End Function

        Public Shared Function RaceDateOf(entry As LedgerEntry) As Date
            ' Race must begin with an eight-digit yyyyMMdd date. A shorter string throws
            ' ArgumentOutOfRangeException and a non-date throws FormatException, in both cases
            ' before anything is written.
            Return Date.ParseExact(entry.Race.Substring(0, 8), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub Append(entry As LedgerEntry)
            ' The file is chosen by race date, not by the entry's Time.
            Dim day = RaceDateOf(entry)
            SyncLock _lock
                ' Loading first brings the cache in line with any outside edit. Otherwise the
                ' restamp below would mark the file as current while the map still lacked those
                ' lines.
                Dim map = LoadDay(day)
                System.IO.Directory.CreateDirectory(_directory)
                System.IO.File.AppendAllText(FilePath(day),
                    JsonSerializer.Serialize(entry, JsonOptions) & Environment.NewLine, CsvUtil.Utf8Bom)
                ' Replaces any earlier entry with the same OrderId, the same rule LoadDay uses
                ' when it reads the file.
                map(entry.OrderId) = entry
                ' Because this stamps the file after our own write, the next LoadDay does not
                ' reread the file just for this line.
                _stamps(day) = StampOf(FilePath(day))  ' 不整合検知用に同じロック内で更新
            End SyncLock
        End Sub

        Public Function Entries(day As Date) As IReadOnlyList(Of LedgerEntry)
            SyncLock _lock
                ' day.Date drops the time of day so it matches the midnight keys from RaceDateOf.
                ' The list is a new copy, but its entries are the cached objects.
                Return LoadDay(day.Date).Values.OrderBy(Function(e) e.Time).ToList()
            End SyncLock
        End Function

        Private Shared Function StampOf(p As String) As (Long, Date)
            Dim fi = New System.IO.FileInfo(p)
            ' A missing file stamps as (0, Date.MinValue), so a file created later reads as
            ' changed.
            If Not fi.Exists Then Return (0L, Date.MinValue)
            Return (fi.Length, fi.LastWriteTimeUtc)
        End Function

        Private Function LoadDay(day As Date) As Dictionary(Of String, LedgerEntry)
            ' 外部でファイル本体が書き換わったら台帳から取り直す（キャッシュと不整合にしない）
            Dim m As Dictionary(Of String, LedgerEntry) = Nothing
            Dim p = FilePath(day)
            Dim stamp = StampOf(p)
            Dim prev As (Size As Long, LastWrite As Date) = Nothing
            If _byDay.TryGetValue(day, m) AndAlso _stamps.TryGetValue(day, prev) AndAlso prev.Size = stamp.Item1 AndAlso prev.LastWrite = stamp.Item2 Then Return m
            m = New Dictionary(Of String, LedgerEntry)()
            ' The stamp is taken before reading, and the map is rebuilt from scratch on every
            ' reread.
            _stamps(day) = stamp
            If System.IO.File.Exists(p) Then
                For Each line As String In System.IO.File.ReadAllLines(p, CsvUtil.Utf8Bom)
                    If String.IsNullOrWhiteSpace(line) Then Continue For
                    Try
                        Dim e = JsonSerializer.Deserialize(Of LedgerEntry)(line, JsonOptions)
                        ' A later line with the same OrderId replaces an earlier one, so the last
                        ' recorded status wins. A line holding JSON null is skipped.
                        If e IsNot Nothing Then m(e.OrderId) = e
                    Catch ex As JsonException
                        ' 壊れた行は飛ばす（台帳は続行）
                    End Try
                Next
            End If
            _byDay(day) = m
            Return m
        End Function

        ''' <summary>BetOrder から LedgerEntry を作る。</summary>
        Public Shared Function FromOrder(order As BetOrder, isDryRun As Boolean, status As LedgerStatus, time As Date) As LedgerEntry
            ' Combinations are copied with ToList, so later changes to the order's list leave the
            ' entry unchanged. ReceiptNo and Message stay empty, and a null Source becomes "".
            Return New LedgerEntry With {
                .OrderId = order.OrderId,
                .Fingerprint = order.Fingerprint,
                .Race = order.Race.ToString(),
                .RaceName = order.Race.DisplayName,
                .BetType = order.BetType,
                .Combinations = order.Combinations.ToList(),
                .UnitYen = order.UnitYen,
                .TotalYen = order.TotalYen,
                .IsDryRun = isDryRun,
                .Status = status,
                .Time = time,
                .Source = If(order.Source, "")
            }
        End Function

    End Class
End Namespace
