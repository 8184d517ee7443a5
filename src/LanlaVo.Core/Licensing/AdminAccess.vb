' Reads an optional admin token from a local file, and decides from license API replies or from
' the last saved check whether the app may start. AdminAccess.Load turns a missing, unreadable or
' malformed file into an empty string, so startup never fails on it. LicenseClient.CheckAsync
' posts the hardware id, normalized key and client version as JSON, and Parse turns the reply into
' a LicenseResponse whose strings are never Nothing. Decide takes that response, or Nothing when
' no reply came, together with a LicenseSettings object. It writes each usable reply into the
' settings and reads them back for the offline grace path, so that object is the only state
' carried from one check to the next.
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Linq

Namespace Licensing
Public Module AdminAccess
    ''' <summary>管理者アクセストークンの置き場所（OS 標準のアプリデータ配下）。</summary>
    Public Const FileName As String = "admin_token.txt"

    ''' <summary>
    ''' Anchored and lowercase-only; Normalize lowercases first, so a file holding uppercase hex
    ''' still matches.
    ''' </summary>
    Private ReadOnly TokenRe As New Regex("^[0-9a-f]{64}$", RegexOptions.Compiled Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' 上位層が最後に読み込んだ有効なトークン。
    ''' 値は空文字か、小文字16進数64文字。
    ''' </summary>
    Public Property Token As String = ""

    ''' <summary>
    ''' Built on every read: the per-user local application data folder, then the app subfolder,
    ''' then FileName.
    ''' </summary>
    Public ReadOnly Property DefaultPath As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                "LanlaVo", FileName)
        End Get
    End Property

    ''' <summary>
    ''' トークン文字列を読み込む。
    ''' 無いファイルや読めないファイルは既定値として空文字を返す（起動を止めない）。
    ''' </summary>
    Public Function Load(filePath As String) As String
        Try
            ' A null or empty path or an absent file returns "" before any read is tried.
            If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then Return ""
            Return Normalize(File.ReadAllText(filePath))
        Catch ex As IOException
            Return ""
        Catch ex As UnauthorizedAccessException
            Return ""
        End Try
    End Function

    ''' <summary>64 桁の小文字16進ならトークンとして返し、それ以外は空文字にする。</summary>
    Public Function Normalize(text As String) As String
        ' Null becomes "", then whitespace, a byte-order mark and whitespace again are trimmed, so
        ' a BOM with a trailing newline is removed as well; for example " ABCD…(64 hex)\r\n"
        ' becomes the lowercase 64-character token.
        Dim token = If(text, "").Trim().Trim(ChrW(&HFEFF)).Trim().ToLowerInvariant()
        If Not TokenRe.IsMatch(token) Then Return ""
        Return token
    End Function

End Module

''' <summary>
''' Decide writes the last usable reply into this object and reads it back when no reply came;
''' LastExpires holds yyyy-MM-dd or "".
''' </summary>
Public NotInheritable Class LicenseSettings
    Public Property Key As String = ""
    Public Property LastStatus As String = ""
    Public Property LastKind As String = ""   ' "subscription" / "trial" / ""
    Public Property LastExpires As String = ""   ' yyyy-MM-dd / ""
    ''' <summary>
    ''' Stays DateTime.MinValue until Decide sets it, which puts the elapsed time far over the grace
    ''' limit, so the offline path is refused before the first successful check.
    ''' </summary>
    Public Property LastCheckedAt As DateTime     ' JST の確認時刻
End Class

' -----------------------------------------------------------------------------
' ライセンスの層：レスポンスの解釈、手元に保存した状況とあわせた判断、
' キーの正規化、ライセンス API の呼び出しを担う。
' -----------------------------------------------------------------------------

''' <summary>ライセンス API の応答。PHP の出力スキーマ（license.php）をそのまま写す。</summary>
Public NotInheritable Class LicenseResponse
    Public Property Status As String = ""
    Public Property Kind As String = ""
    Public Property ExpiresUntil As String = ""
    ''' <summary>
    ''' Nullable because the reply may omit the field; Decide does not read it.
    ''' </summary>
    Public Property RemainingDays As Integer?
    Public Property Today As String = ""
    Public Property Message As String = ""
End Class

''' <summary>応答を判断した結果。起動の可否を表す。</summary>
Public NotInheritable Class LicenseDecision
    Public Property Allowed As Boolean
    Public Property IsTrial As Boolean
    ''' <summary>
    ''' Nothing when the reply's date is absent or not in yyyy-MM-dd form.
    ''' </summary>
    Public Property Expires As DateTime?
    Public Property FromCache As Boolean
    Public Property Status As String = ""
    Public Property Message As String = ""

    ''' <summary>表示用の残り日数。</summary>
    Public Function RemainingDays(nowJst As DateTime) As Integer?
        If Not Expires.HasValue Then Return Nothing
        ' Compares against today's date at midnight, so an expiry of today gives 0, tomorrow gives
        ' 1, and a past expiry gives a negative count.
        Return (Expires.Value - nowJst.Date).Days
    End Function
End Class

''' <summary>ライセンス API の呼び出しと、応答の判断。</summary>
Public Module LicenseClient
    Public Const DefaultUrl As String =
        "https://licensing.example/horse/api/license.php"

    Public Const SubscribeUrl As String =
        "https://licensing.example/horse/subscribe.html"

    ''' <summary>
    ''' Compared with fractional TotalDays, so a check 7.0 days old still passes and one 7.5 days
    ''' old does not.
    ''' </summary>
    Public Const OfflineGraceDays As Integer = 7

    ' ライセンス API の応答を読む。項目名の大文字と小文字を区別しない。
    Private ReadOnly JsonOptions As New Text.Json.JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ' ライセンス API 応答をオブジェクトにする。空の応答は error として返す。
    Public Function Parse(json As String) As LicenseResponse
        ' A leading BOM is stripped first; a JSON literal null deserializes to Nothing, which
        ' becomes status "error". Absent fields keep their "" initializers, but an explicit null
        ' sets Nothing, hence the coalescing below.
        Dim result = Text.Json.JsonSerializer.Deserialize(Of LicenseResponse)(json.TrimStart(ChrW(&HFEFF)), JsonOptions)
        If result Is Nothing Then Return New LicenseResponse With {.Status = "error"}
        result.Status = If(result.Status, "")
        result.Kind = If(result.Kind, "")
        result.ExpiresUntil = If(result.ExpiresUntil, "")
        result.Today = If(result.Today, "")
        result.Message = If(result.Message, "")
        Return result
    End Function

    ''' <summary>
    ''' ライセンスキーの正規化。
    ''' 全角英数と全角空白を半角に直し、前後の空白を取り、大文字化する。
    ''' </summary>
    Public Function NormalizeKey(key As String) As String
        ' Null, empty or all-whitespace input gives "".
        If String.IsNullOrWhiteSpace(key) Then Return ""
        Dim sb As New Text.StringBuilder(key.Length)
        For Each ch In key
            ' Maps full-width U+FF01 to U+FF5E onto U+0021 to U+007E by subtracting 0xFEE0;
            ' full-width 'ａ' (U+FF41) becomes 'a', then 'A' after uppercasing.
            If ch >= ChrW(&HFF01) AndAlso ch <= ChrW(&HFF5E) Then
                sb.Append(ChrW(AscW(ch) - &HFEE0))
            ElseIf ch = ChrW(&H3000) Then
                sb.Append(" "c)
            Else
                sb.Append(ch)
            End If
        Next
        ' Trim removes only spaces at the ends, including converted ideographic spaces; spaces
        ' inside the key are kept.
        Return sb.ToString().Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' 受け取った応答を判断する。応答が得られた場合は状況を保存用の設定に書き、判断を返す。
    ''' 応答が得られない場合（通信の失敗）は手元の保存を使い、オフラインでの利用猶予を定める。
    ''' </summary>
    Public Function Decide(response As LicenseResponse, saved As LicenseSettings, nowJst As DateTime) As LicenseDecision
        ' 応答が得られた場合：判断と保存用設定の更新
        If response IsNot Nothing AndAlso response.Status <> "error" AndAlso response.Status <> "" Then
            ' Any other status, denials included, is saved too, so a later offline start succeeds
            ' only if the last saved status was "ok".
            Dim expires = ParseDate(response.ExpiresUntil)
            saved.LastStatus = response.Status
            saved.LastKind = response.Kind
            ' An unparseable expiry is saved as "", which later blocks the offline path because it
            ' needs a saved date.
            saved.LastExpires = If(expires.HasValue, expires.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
            saved.LastCheckedAt = nowJst
            ' Only "ok" allows startup; a non-ok reply with an empty message gets the fallback
            ' text, while "ok" keeps the server's message even when empty.
            Return New LicenseDecision With {
                .Allowed = (response.Status = "ok"),
                .IsTrial = (response.Kind = "trial"),
                .Expires = expires,
                .Status = response.Status,
                .Message = If(response.Message <> "" OrElse response.Status = "ok", response.Message, "ライセンスを確認できませんでした。")
            }
        End If

        ' All five conditions must hold: saved status ok, a saved expiry not yet passed, a clock
        ' not behind the last check, and at most OfflineGraceDays elapsed; for example, an ok
        ' check 3 days old with its expiry still ahead starts from cache.
        Dim savedExpires = ParseDate(saved.LastExpires)
        If saved.LastStatus = "ok" AndAlso savedExpires.HasValue AndAlso
           nowJst.Date <= savedExpires.Value AndAlso nowJst >= saved.LastCheckedAt AndAlso
           (nowJst - saved.LastCheckedAt).TotalDays <= OfflineGraceDays Then
            Return New LicenseDecision With {
                .Allowed = True,
                .IsTrial = (saved.LastKind = "trial"),
                .Expires = savedExpires,
                .FromCache = True,
                .Status = "offline",
                .Message = "ライセンスのサーバーと通信できなかったため、前回の確認結果で起動しました。"
            }
        End If

        ' The status is the reply's own (such as "error" or "") when a reply arrived, otherwise
        ' "offline"; its message is used only when non-empty.
        Return New LicenseDecision With {
            .Allowed = False,
            .Status = If(response?.Status, "offline"),
            .Message = If(response IsNot Nothing AndAlso response.Message <> "", response.Message,
                          "ライセンスのサーバーと通信できませんでした。インターネットにつながっているか確かめて、もう一度お試しください。")
        }
    End Function

    ' 日付文字列を DateTime に変換する。
    Private Function ParseDate(s As String) As DateTime?
        ' Exact yyyy-MM-dd with the invariant culture; Nothing, "" or any other form yields
        ' Nothing, and a parsed value has a midnight time.
        Dim d As DateTime
        If DateTime.TryParseExact(s, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture,
                                   Globalization.DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' ライセンス API を呼び、応答を読む。通信の失敗は例外として呼び出し元に伝わる。
    ''' </summary>
    Public Async Function CheckAsync(
            http As Net.Http.HttpClient, hardwareId As String, key As String,
            clientVersion As String, ct As Threading.CancellationToken,
            Optional url As String = DefaultUrl) As Task(Of LicenseResponse)

        ' The key is normalized here, so callers may pass raw user input.
        Dim body = Text.Json.JsonSerializer.Serialize(New Dictionary(Of String, String) From {
            {"hardwareId", hardwareId},
            {"licenseKey", NormalizeKey(key)},
            {"clientVersion", clientVersion}
        })
        Using content = New Net.Http.StringContent(body, System.Text.Encoding.UTF8, "application/json")
            Using res = Await http.PostAsync(url, content, ct).ConfigureAwait(False)
                ' A non-success HTTP status throws, like a network failure or cancellation, so no
                ' response object reaches the caller; passing Nothing to Decide then selects the
                ' cached path.
                res.EnsureSuccessStatusCode()
                Dim json = Await res.Content.ReadAsStringAsync().ConfigureAwait(False)
                Return Parse(json)
            End Using
        End Using
    End Function

End Module
End Namespace
