' Keeps race results per day, both in memory and in one JSON file per day, and fills them from a
' result source. RefreshAsync uses a non-blocking gate so only one refresh runs at a time. It
' merges the day's finished-race list without replacing known races, then fetches detailed results
' for races still lacking detail and saves the file after each one. Reads and writes share one
' lock, and LoadDay loads a day's file on first touch; only detailed results are read from or
' written to disk.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Threading
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models

Namespace Results
''' <summary>取得済みレース結果のローカルキャッシュと、不足分の取得を管理するサービス。</summary>
Public NotInheritable Class ResultsService

    ''' <summary>JSON シリアライザの設定。日本語はコードのまま、列挙は文字列で保存する。</summary>
    Private Shared ReadOnly JsonOptions As JsonSerializerOptions = CreateJsonOptions()

    ''' <summary>
    ''' Built once and shared by LoadDay and SaveDay, so files are read back with the same settings
    ''' they were written with.
    ''' </summary>
    Private Shared Function CreateJsonOptions() As JsonSerializerOptions
        Dim options As New JsonSerializerOptions() With {
            .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
        }
        options.Converters.Add(New JsonStringEnumConverter())
        Return options
    End Function

    Private ReadOnly _source As IResultsSource
    Private ReadOnly _cacheDir As String
    Private ReadOnly _lock As New Object()

    ''' <summary>日ごとに読み込み済みのレース結果（遅延読み込み。Race をキーに持つ）。</summary>
    Private ReadOnly _byDay As New Dictionary(Of Date, Dictionary(Of RaceKey, RaceResult))
    ''' <summary>
    ''' A count-one semaphore used as a try-lock: RefreshAsync waits with zero timeout, so an
    ''' overlapping call returns at once instead of queuing.
    ''' </summary>
    Private ReadOnly _refreshGate As New SemaphoreSlim(1, 1)
    ''' <summary>日ごとの最終更新時刻（サービス存続中のみ保持）。</summary>
    Private ReadOnly _lastRefreshed As New Dictionary(Of Date, Date)

    ''' <summary>結果が更新されたとき通知する。</summary>
    Public Event Updated As EventHandler
    ''' <summary>一覧取得や個別結果の取得に失敗したときメッセージを通知する。</summary>
    Public Event LoadFailed As EventHandler(Of String)

    ''' <summary>サービスを作成する。</summary>
    ''' <param name="source">結果取得元。</param>
    ''' <param name="cacheDirectory">キャッシュ保存先フォルダ。</param>
    Public Sub New(source As IResultsSource, cacheDirectory As String)
        _source = source
        _cacheDir = cacheDirectory
    End Sub

    ''' <summary>指定日のキャッシュファイルのパスを返す。</summary>
    Public Function CachePath(day As Date) As String
        ' The format uses only the date part, so any time on the same day maps to the same file.
        Return Path.Combine(_cacheDir, $"{day:yyyyMMdd}.json")
    End Function

    ''' <summary>指定日のレース結果をキャッシュから返す（場コード・レース番号順）。キャッシュに無い日は空。</summary>
    Public Function GetResults(day As Date) As IReadOnlyList(Of RaceResult)
        SyncLock _lock
            ' The sorted copy is built inside the lock, so callers can enumerate it while a
            ' refresh keeps changing the dictionary.
            Return LoadDay(day.Date).Values.OrderBy(Function(r) r.PlaceCode).ThenBy(Function(r) r.RaceNo).ToList()
        End SyncLock
    End Function

    ''' <summary>指定日のうち着別詳細が未取得のレース数を返す。</summary>
    Public Function PendingDetails(day As Date) As Integer
        SyncLock _lock
            ' The count includes list-only entries merged by RefreshAsync, which exist only in
            ' memory because disk loads keep detailed results alone.
            Return LoadDay(day.Date).Values.Where(Function(r) Not r.IsDetailed).Count()
        End SyncLock
    End Function

    ''' <summary>指定日を最後に更新確認した時刻を返す。未確認なら Nothing。</summary>
    Public Function LastRefreshedAt(day As Date) As Date?
        SyncLock _lock
            Dim t As Date
            ' The stamp is set at the merge step even when no new race arrived; a failed list
            ' fetch leaves it unchanged.
            If _lastRefreshed.TryGetValue(day.Date, t) Then Return t
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>現在 取得・更新の処理が進行中かを返す。</summary>
    Public ReadOnly Property IsRefreshing As Boolean
        Get
            ' Read without the lock, so the answer may change immediately after it is returned.
            Return _refreshGate.CurrentCount = 0
        End Get
    End Property

    ''' <summary>指定日のキャッシュをメモリ上に読み込む（必要なら作成）。ロック内から呼ぶこと。</summary>
    Private Function LoadDay(day As Date) As Dictionary(Of RaceKey, RaceResult)
        Dim existing As Dictionary(Of RaceKey, RaceResult) = Nothing
        ' Once a day is registered, it is never reread from disk for the life of the service.
        If _byDay.TryGetValue(day, existing) Then Return existing

        existing = New Dictionary(Of RaceKey, RaceResult)()
        Dim path As String = CachePath(day)
        If File.Exists(path) Then
            ' Only malformed JSON is absorbed here; the day then starts empty.
            Try
                Dim list = JsonSerializer.Deserialize(Of List(Of RaceResult))(File.ReadAllText(path), JsonOptions)
                If list IsNot Nothing Then
                    For Each r In list.Where(Function(x) x.IsDetailed)
                        existing(r.Race) = r
                    Next
                End If
            Catch ex As JsonException
                ' 壊れたキャッシュは破棄扱い（取り直す）
            End Try
        End If
        ' Even an empty dictionary is registered, so a missing or corrupt file is looked at only
        ' once.
        _byDay(day) = existing
        Return existing
    End Function

    ''' <summary>メモリ上の指定日を JSON に書き出す。ロック内から呼ぶこと。</summary>
    Private Sub SaveDay(day As Date)
        Try
            Directory.CreateDirectory(_cacheDir)
            ' Indexing directly relies on callers having already called LoadDay for this day
            ' inside the same lock.
            Dim list = _byDay(day).Values.Where(Function(r) r.IsDetailed) _
                .OrderBy(Function(r) r.PlaceCode).ThenBy(Function(r) r.RaceNo).ToList()
            ' Writing to a temporary file and then moving it over the target leaves the previous
            ' file intact if the write fails.
            Dim tmp As String = CachePath(day) & ".tmp"
            File.WriteAllText(tmp, JsonSerializer.Serialize(list, JsonOptions), CsvUtil.Utf8Bom)
            Infrastructure.NetFx.MoveOverwrite(tmp, CachePath(day))
        Catch ex As IOException
            ' ディスク書き込み失敗は更新を諦める（次回取り直す）
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>指定日の結果を取得・更新する。一覧は常に取得し、着別詳細が未取得のレースを個別結果から補完する。失敗してもキャッシュは残る。</summary>
    ''' <param name="day">対象日。</param>
    ''' <param name="ct">キャンセル。</param>
    ''' <param name="detailPacing">個別結果の取得間隔（2 件目以降の取得前に挟む）。Nothing なら間隔を挟まない。</param>
    Public Async Function RefreshAsync(day As Date, ct As CancellationToken,
                                       Optional detailPacing As TimeSpan? = Nothing) As Task

        If Not Await _refreshGate.WaitAsync(0, ct).ConfigureAwait(False) Then Return
        Try
            Dim d As Date = day.Date

            ' 1) その日の結果一覧を取得する。
            Dim finished As IReadOnlyList(Of RaceResult)
            Try
                ' Cancellation passes the filter and propagates to the caller, while the Finally
                ' block still releases the gate.
                finished = Await _source.GetFinishedRacesAsync(d, ct).ConfigureAwait(False)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                RaiseEvent LoadFailed(Me, $"レース結果の一覧を取得できませんでした: {ex.Message}")
                Return
            End Try

            Dim merged As Boolean = False
            SyncLock _lock
                _lastRefreshed(d) = Date.Now
                Dim dayDict = LoadDay(d)
                ' 一覧の結果をマージする。既にあるレースは上書きしない。
                For Each r In finished
                    ' An existing entry may already be detailed, and replacing it with the list
                    ' entry would lose that detail; merged entries are not saved here.
                    If Not dayDict.ContainsKey(r.Race) Then
                        dayDict(r.Race) = r
                        merged = True
                    End If
                Next
            End SyncLock
            ' Raised after the lock is released, so handlers never run while holding it.
            If merged Then RaiseEvent Updated(Me, EventArgs.Empty)

            ' 2) 着別詳細が未取得のレースについて個別結果から補完する。
            Dim pendingKeys As List(Of RaceKey)
            SyncLock _lock
                ' Keys are snapshotted so the loop never enumerates the changing dictionary. The
                ' highest race number comes first, then place code: pending races 1 and 12 at
                ' place 01 and race 5 at place 02 are fetched in the order 12, 5, 1.
                pendingKeys = LoadDay(d).Values.Where(Function(r) Not r.IsDetailed).OrderByDescending(Function(r) r.RaceNo).ThenBy(Function(r) r.PlaceCode).Select(Function(r) r.Race).ToList()
            End SyncLock

            ' An empty list gives -1 here, so the loop body never runs.
            Dim lastIdx As Integer = pendingKeys.Count - 1
            For idx = 0 To lastIdx
                Dim rk As RaceKey = pendingKeys(idx)
                ' キャンセルされたら、ここまで保存済みの結果を残して抜ける。
                ct.ThrowIfCancellationRequested()

                ' 連続取得時の負荷軽減（初回は待たない。キャンセルを尊重して待機する）。
                If idx > 0 AndAlso detailPacing.HasValue Then
                    Await Task.Delay(detailPacing.Value, ct).ConfigureAwait(False)
                End If

                Dim detail As RaceResult
                Try
                    detail = Await _source.GetRaceResultAsync(rk, ct).ConfigureAwait(False)
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                    ' 取得できないレースは飛ばす（次回の確認対象として残す）
                    RaiseEvent LoadFailed(Me, $"{rk.DisplayName} の結果を取得できませんでした: {ex.Message}")
                    ' The race stays undetailed and is retried on the next refresh.
                    Continue For
                End Try

                ' A Nothing result leaves the race pending and raises no event. Each success is
                ' saved immediately, so progress survives cancellation.
                If detail IsNot Nothing Then
                    SyncLock _lock
                        LoadDay(d)(rk) = detail
                        SaveDay(d)
                    End SyncLock
                    RaiseEvent Updated(Me, EventArgs.Empty)
                End If
            Next
        Finally
            ' Reached on every exit after the gate was taken, including the early Return and
            ' cancellation.
            _refreshGate.Release()
        End Try
    End Function
End Class
End Namespace
