' Appends audit records to a per-day file, one JSON line each, linking every line to the one
' before it through the previous line's SHA-256 in prev and a running seq. One lock serializes
' writes. The first Write calls EnsureLoaded, which reads the last hash and seq from the newest
' non-empty file, so a restarted process continues the same chain. Evidence screens are saved
' under the Evidence folder and referenced from records through FileJson for Verify to recheck.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Security.Cryptography
Imports LanlaVo.Core.Infrastructure

Namespace Purchase
    ''' <summary>
    ''' 買い目の操作の記録（監査の記録）。
    ''' <para>一番の目的は監査（証拠）。あとで冷静に見直し・可視化したとき「自分に必要な素材」も同じ記録から取れるが、レコードは手段でしかない。</para>
    ''' <para>何をしたかを一行ずつ追記し、各記録の<c>prev</c>は一つ前の行の内容の印を持つ。こうして記録は
    ''' <b>日を跨いでも一本の鎖</b>になり、過去の記録が書き換え・削除されれば印が合わなくなる。</para>
    ''' </summary>
    Partial Public NotInheritable Class PurchaseAuditLog
        Public Const FilePrefix As String = "Audit_"
        Public Const EvidenceFolderName As String = "Evidence"
        Public Const MaxTextLength As Integer = 4000

        ''' <summary>
        ''' No byte-order mark, so each line's bytes, and therefore its hash, depend only on its
        ''' text.
        ''' </summary>
        Private Shared ReadOnly Utf8 As New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False)
        ''' <summary>
        ''' Japanese text is stored unescaped. Verify hashes the stored line as it is, so changing
        ''' this affects only future lines. The resolver is needed to write values added with
        ''' JsonArray.Add(Of T) (as Strings does); without it every such Write failed.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {.Encoder = Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping,
            .TypeInfoResolver = New Serialization.Metadata.DefaultJsonTypeInfoResolver()}
        Private Shared ReadOnly Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        Private ReadOnly _directory As String
        Private ReadOnly _clock As IClock
        Private ReadOnly _lock As New Object()
        ''' <summary>
        ''' _loaded, _lastHash and _seq describe the end of the chain and are read and changed only
        ''' under _lock.
        ''' </summary>
        Private _loaded As Boolean = False
        Private _lastHash As String = ""
        Private _seq As Long = 0
        Private _purchaseId As String = ""

        Public Sub New(directory As String, clock As IClock)
            _directory = directory
            _clock = clock
        End Sub

        ''' <summary>この記録の場所</summary>
        Public ReadOnly Property Directory As String
            Get
                Return _directory
            End Get
        End Property

        ''' <summary>証拠の画面を置く場所のフォルダー（この記録の中に別けて作ります）</summary>
        Public ReadOnly Property EvidenceDirectory As String
            Get
                Return Path.Combine(_directory, EvidenceFolderName)
            End Get
        End Property

        ''' <summary>
        ''' 追記に添える情報。空でなければ、追記する記録の<c>purchaseId</c>に入れる。
        ''' </summary>
        Public Property CurrentPurchaseId As String
            Get
                SyncLock _lock
                    Return _purchaseId
                End SyncLock
            End Get
            Set(value As String)
                SyncLock _lock
                    ' Nothing is stored as an empty string, which Write treats as having no
                    ' purchase ID.
                    _purchaseId = If(value, "")
                End SyncLock
            End Set
        End Property

        ''' <summary>その日のファイルの場所</summary>
        Public Function FilePath(day As Date) As String
            Return Path.Combine(_directory, $"{FilePrefix}{day:yyyyMMdd}.jsonl")
        End Function

        ''' <summary>
        ''' 1件を追記する（失敗しても操作を止めない。記録に失敗したら<c>False</c>）。
        ''' </summary>
        Public Function Write(kind As String, text As String, Optional data As JsonObject = Nothing) As Boolean
            Try
                ' The whole sequence of load, build, append and state update runs as one step, so
                ' concurrent writers cannot reuse a seq or a prev.
                SyncLock _lock
                    EnsureLoaded()
                    Dim now As DateTimeOffset = DateTimeOffset.Now
                    Dim node As New JsonObject From {
                        {"seq", _seq + 1},
                        {"time", now.ToString("yyyy-MM-dd'T'HH:mm:ss.fffzzz", Invariant)},
                        {"jst", _clock.Now.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", Invariant)},
                        {"kind", kind},
                        {"text", Trunc(text)}
                    }
                    If _purchaseId <> "" Then node("purchaseId") = _purchaseId
                    If data IsNot Nothing Then node("data") = data
                    ' 印は一つ前の行とこの行だけを指すので、一行の中で書いて読み直せる（index 不要）
                    node("prev") = _lastHash
                    Dim json = node.ToJsonString(JsonOptions)
                    IO.Directory.CreateDirectory(_directory)
                    Dim bytes = Utf8.GetBytes(json & Environment.NewLine)
                    ' The file is chosen by today's date, so a new day starts a new file while
                    ' prev still points at the previous day's last line. Other readers may open
                    ' the file meanwhile. WriteThrough and Flush(True) push the bytes to disk
                    ' before the state advances.
                    Using fs As New FileStream(FilePath(now.Date), FileMode.Append, FileAccess.Write, FileShare.Read, 4096, FileOptions.WriteThrough)
                        fs.Write(bytes, 0, bytes.Length)
                        fs.Flush(True)
                    End Using
                    ' Reached only after the append succeeded. If anything above throws, seq and
                    ' hash stay unchanged and the next record reuses them.
                    _seq += 1
                    ' Hashes json without the newline, which is exactly the text ReadAllLines
                    ' gives Verify.
                    _lastHash = HashOf(json)
                End SyncLock
                Return True
            Catch ex As Exception
                ' Any failure, including a failed load, is swallowed so that logging never stops
                ' the operation itself.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 確認の画面と、ユーザーの答えをこの記録に写す。
        ''' </summary>
        ''' <param name="title">聞いた板（グループ）の名</param>
        ''' <param name="question">何を聞かれたか</param>
        ''' <param name="accepted">はいを選んだか</param>
        Public Function WriteConfirm(title As String, question As String, accepted As Boolean, Optional data As JsonObject = Nothing) As Boolean
            ' The caller's data object is modified in place: title, question and answer are added
            ' to it.
            If data Is Nothing Then data = New JsonObject()
            data("title") = title
            data("question") = Trunc(question)
            data("answer") = If(accepted, "はい", "いいえ")
            Return Write("confirm", $"確認の画面「{title}」: {If(accepted, "はい（進める）", "いいえ（やめる）")}", data)
        End Function

        ''' <summary>
        ''' 証拠の画面1件ぶんの基点を、今の日付のフォルダーに作る。拡張子は<b>つけない</b>（呼ぶ側が
        ''' 後ろにつける）。
        ''' </summary>
        Public Function NewEvidenceBase(name As String) As String
            Dim day As Date = Date.Now
            Dim folder = IO.Directory.CreateDirectory(Path.Combine(EvidenceDirectory, day.ToString("yyyyMMdd", Invariant))).FullName
            Dim safe = If(name, "")
            safe = String.Concat(safe.Select(Function(c) If(Path.GetInvalidFileNameChars().Contains(c), "_"c, c)))
            ' The millisecond time prefix keeps evidence taken in the same second apart;
            ' characters not allowed in file names became underscores above.
            Return Path.Combine(folder, $"{day:HHmmss_fff}_{safe}")
        End Function

        ''' <summary>証拠の画面を指す印（記録の<c>data</c>に入れる・画面を置いた後で作る）</summary>
        Public Function FileJson(fullPath As String) As JsonObject
            ' Size and hash are read now, so this must run after the file is fully written.
            Dim fi As New FileInfo(fullPath)
            Return New JsonObject From {
                {"path", Infrastructure.NetFx.RelativePath(_directory, fi.FullName)},
                {"bytes", fi.Length},
                {"sha256", HashOfFile(fi.FullName)}
            }
        End Function

        ''' <summary>続いて書く前に、いまの鎖の最後（ここまでの印・通し番号）を知っておく</summary>
        Private Sub EnsureLoaded()
            If _loaded Then Return
            ' This is marked only after reading succeeds, so a failed load is tried again on the next
            ' Write.
            Dim last = LatestFile(_directory)
            ' With no non-empty file, prev stays empty and seq stays 0, so the first record gets
            ' seq 1.
            If last Is Nothing Then   ' 初めての記録は印を作る基点から
                _loaded = True
                Return
            End If
            Dim line As String = File.ReadAllLines(last, Utf8).LastOrDefault(Function(l) l.Trim() <> "")
            If line Is Nothing Then
                _loaded = True
                Return
            End If
            ' Hashed before parsing, so the next record still links to a last line that cannot be
            ' parsed.
            _lastHash = HashOf(line)
            Try
                Dim node = JsonNode.Parse(line)
                _seq = node("seq").GetValue(Of Long)()
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is NullReferenceException
                ' 最後の行だけ読めないときは、読める行の数で続きを決める
                _seq = AllFiles(_directory).Sum(Function(f) File.ReadAllLines(f, Utf8).Count(Function(l) l.Trim() <> ""))
            End Try
            _loaded = True
        End Sub

    End Class
End Namespace
