' Turns a purchase strategy into shareable text and reads such text back into a strategy. Export
' wraps the schema JSON of a strategy in an envelope with format, version, app and exportedAt,
' then writes it either as indented JSON or as a compact string: zlib-compressed,
' base64url-encoded and prefixed with the code marker. Import goes through Parse, whether the
' input comes from a file (ParseFile) or from pasted text. Parse decides between code, share
' envelope and bare strategy, then hands the strategy object to StrategyJson.Parse. The result is
' switched to Off and carries the validator's problems.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Namespace Strategies

    ''' <summary>買い方を取り込めたか、取り込めなかったときの理由（ファイルも共有された文字も、同じ入口で取り込む）。</summary>
    Public NotInheritable Class StrategyShareResult
        Public Property Ok As Boolean
        Public Property Message As String = ""
        Public Property Strategy As PurchaseStrategy
        ''' <summary>
        ''' Filled from StrategyValidator.Validate only on success; these findings do not clear Ok,
        ''' so a result can be Ok and still list problems.
        ''' </summary>
        Public Property Problems As New List(Of String)
        ''' <summary>共有された中身なら "share"、共有された文字（コード）なら "code"、手で作った買い方のファイルなら "plain"。</summary>
        Public Property Kind As String = ""
        ''' <summary>受け取った中身の SHA-256（改ざん検知のため監査ログに記録する。ファイルならファイルそのもの、文字なら受け取った文字）。</summary>
        Public Property Sha256 As String = ""
        ''' <summary>共有に添えられていた書き出し元（アプリ名・時刻）。手で作った買い方では空。</summary>
        Public Property ExportedBy As String = ""
        Public Property ExportedAt As String = ""
    End Class

    ''' <summary>
    ''' 買い方の共有（書き出し・取り込み）。ふたつの運び方を持つ:
    '''   - ファイル（.json）を渡す。
    '''   - 短い文字列（「OEH1:」で始まる文字）を渡す。手紙・チャット・動画の説明欄で運べる。
    ''' どちらも、<see cref="StrategySchema"/> の形の <see cref="PurchaseStrategy"/> を取り出す。
    ''' 取り込んだ買い方は必ず <see cref="StrategyMode.Off"/> で入る（利用者が自分で ON にするまで買わない）。
    ''' </summary>
    Public Module StrategyShare

        ''' <summary>共有ファイルの形式の印。読み込み時に別の中身を取り違えないための印。</summary>
        Public Const FormatName As String = "zalrivan-horse-strategy"
        ''' <summary>
        ''' Parse refuses an envelope whose version is higher than this; a lower or missing version
        ''' (read as 0) is accepted.
        ''' </summary>
        Public Const FormatVersion As Integer = 1

        '' 短い共有文字の先頭の印（「OEH1」の数字は世代）。完全形のファイルとは区別して入れる。
        Public Const CodePrefix As String = "OEH1:"

        '' 共有文字として受け付ける最大の長さ（長すぎる入力は弾く。ふざけた入力での浪費を防ぐ）。
        Public Const MaxInputLength As Integer = 200000

        '' 解凍（伸び縮み）しても、これより大きくはしない（解凍での浪費を防ぐ）。
        Private Const MaxInflatedBytes As Integer = 1000000

        '' ファイルを選ぶ画面の絞り込み。
        Public Const FileFilter As String = "ZalriVan Horse の買い方 (*.json)|*.json|すべてのファイル (*.*)|*.*"

        '' 共有された買い方の読み込み方（共有文に添える案内）。
        Public Const HowToImport As String = "ZalriVan Horse の「自動購入」の画面で「共有 ▾」→「共有された買い方を読み込む」"

        Private ReadOnly WriteOptions As New JsonSerializerOptions With {
            .WriteIndented = True,
            .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
        }
        Private ReadOnly CompactOptions As New JsonSerializerOptions With {
            .WriteIndented = False,
            .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
        }

        '' 受け取る短い型（コードの先頭「OEH1:」と、あとに続く文字の塊。途中に改行や空白を挟んでもよい）。
        '' 別の世代の印なら、その数字を Groups(1) で読めるようにしておく。
        Private ReadOnly CodePattern As New Regex("OEH(\d+):([A-Za-z0-9_\-]+(?:[ \t]*\r?\n[ \t]*[A-Za-z0-9_\-]+)*)", RegexOptions.CultureInvariant)

        '' 読める文字の決め打ち（UTF-8・壊れた読み方を黙らせず拒む）。
        '' ファイルが UTF-8 以外なら、黙って文字化けさせず「読めません」で止める。
        Private ReadOnly StrictUtf8 As New UTF8Encoding(False, True)

        '' --- 書き出し ---

        ''' <summary>共有用の JSON 全文（改行ありで人にも読みやすい形）。</summary>
        Public Function ToShareJson(s As PurchaseStrategy, appVersion As String, now As Date) As String
            Return ShareNode(s, appVersion, now).ToJsonString(WriteOptions)
        End Function

        ''' <summary>
        ''' 共有用の短い文字（1行で表した中身を圧縮して、アドレスに使える字だけに写したもの、先頭に
        ''' <see cref="CodePrefix"/>）。手紙・チャット・動画の説明欄に貼れる長さに縮める。
        ''' </summary>
        Public Function ToShareCode(s As PurchaseStrategy, appVersion As String, now As Date) As String
            ' The compact JSON, with no indentation, keeps the compressed code short.
            Dim compact = ShareNode(s, appVersion, now).ToJsonString(CompactOptions)
            Dim raw = Encoding.UTF8.GetBytes(compact)
            Using ms As New MemoryStream()
                ' leaveOpen keeps ms usable after z is disposed. Disposing z at its End Using
                ' flushes the last compressed block, which is why ms.ToArray is read only after
                ' the inner Using.
                Using z As New ZLibStream(ms, CompressionLevel.Optimal, leaveOpen:=True)
                    z.Write(raw, 0, raw.Length)
                End Using
                ' Converts to base64url without padding: '+' becomes '-', '/' becomes '_', and
                ' trailing '=' is dropped. TryInflate reverses each step.
                Dim body = Convert.ToBase64String(ms.ToArray()) _
                    .TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
                Return CodePrefix & body
            End Using
        End Function

        ''' <summary>
        ''' 人にそのまま送る文（見出し→一行の中身→共有された文字→読み込み方の順で並べたもの）。
        ''' これをコピーして友達に送る。
        ''' </summary>
        Public Function ToShareText(s As PurchaseStrategy, appVersion As String, now As Date) As String
            ' The code sits on its own line, so CodePattern can find it even when the whole
            ' message, heading and instructions included, is pasted back.
            Dim lines As New List(Of String) From {
                $"【ZalriVan Horse の買い方】{s.Name}",
                StrategyText.OneLine(s),
                ToShareCode(s, appVersion, now),
                $"（読み込み方: {HowToImport}（コピーした文字から））"
            }
            Return String.Join(Environment.NewLine, lines)
        End Function

        Private Function ShareNode(s As PurchaseStrategy, appVersion As String, now As Date) As JsonObject
            Return New JsonObject From {
                {"format", FormatName},
                {"version", FormatVersion},
                {"app", ("ZalriVan Horse " & appVersion).Trim()},
                {"exportedAt", now.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)},
                {"strategy", JsonNode.Parse(StrategyJson.ToSchemaJson(s))}
            }
        End Function

        ''' <summary>
        ''' 書き出しファイルの既定名:
        ''' 「LanlaVo_買い方_（買い方の名前）.json」。ファイルに使えない文字は「_」にそろえ、
        ''' 長すぎる名前は短くする（名前が無いときは「買い方」）。
        ''' </summary>
        Public Function SuggestFileName(s As PurchaseStrategy) As String
            Dim sb As New StringBuilder()
            ' s? lets a Nothing strategy fall through to the default name.
            For Each ch In (If(s?.Name, "").Trim())
                ' Each character that is invalid in a file name, or is a control character,
                ' becomes '_'; for example "A/B" gives "A_B".
                sb.Append(If(Path.GetInvalidFileNameChars().Contains(ch) OrElse Char.IsControl(ch), "_"c, ch))
            Next
            ' Leading and trailing dots and spaces are trimmed after the replacement, so a name
            ' made only of them ends up empty and gets the default.
            Dim name = sb.ToString().Trim("."c, " "c)
            If name.Length > 40 Then name = name.Substring(0, 40)
            If name = "" Then name = "買い方"
            Return $"LanlaVo_買い方_{name}.json"
        End Function

        '' --- 取り込み（入口は2つ。どちらも買い方になる形を取り出し、必ず OFF に改める） ---

        ''' <summary>
        ''' 共有ファイル（.json）を読み、<see cref="PurchaseStrategy"/> に取り出す（中身の読み方は <see cref="Parse"/> と同じ）。
        ''' ファイルの SHA-256 も記録する（改ざん検知のための監査ログ用）。
        ''' </summary>
        Public Function ParseFile(path As String, now As Date) As StrategyShareResult
            Dim bytes As Byte()
            Dim text As String
            Try
                Dim fi As New FileInfo(path)
                If Not fi.Exists Then _
                    Return Fail(New StrategyShareResult(), "ファイルが見つかりません。")
                ' The size is checked before reading, so an oversized file is never loaded; here
                ' the limit applies to bytes, while in Parse it applies to characters.
                If fi.Length > MaxInputLength Then _
                    Return Fail(New StrategyShareResult(), "ファイルが大きすぎます。ZalriVan Horse の買い方のファイルではないようです。")
                bytes = File.ReadAllBytes(path)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException _
                    OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is ArgumentException
                Return Fail(New StrategyShareResult(), "ファイルを読めませんでした: " & ex.Message)
            End Try
            Try
                ' The strict decoder throws on invalid byte sequences, so a non-UTF-8 file is
                ' rejected rather than read as garbled text.
                text = StrictUtf8.GetString(bytes)
            Catch ex As DecoderFallbackException
                Return Fail(New StrategyShareResult(), "このファイルは、ZalriVan Horse の買い方のファイルではないようです（文字として読めません）。")
            End Try
            Dim res = Parse(text, now)
            ' Replaces the hash Parse took of the decoded text with one over the raw file bytes,
            ' so the log matches the file itself, on failure results too.
            res.Sha256 = Infrastructure.NetFx.Sha256Hex(bytes)
            Return res
        End Function

        ''' <summary>
        ''' 共有された文字を読む。文の型は2つ:
        '''   - 完全な形（共有ファイルの中身、または手で作った買い方データそのもの）。
        '''     書き出した人のアプリが新しすぎる版なら、古い解釈で読まずに断る。
        '''   - 短い文字（「OEH1:」で始まる）: 続く塊を解凍して完全な形に戻して読む。
        ''' どちらの形でも取り込んだ買い方は必ず <see cref="StrategyMode.Off"/> で入る。
        ''' 問題点（<see cref="StrategyValidator.Validate"/>）も調べる。
        ''' </summary>
        Public Function Parse(text As String, now As Date) As StrategyShareResult
            Dim res As New StrategyShareResult()
            Dim source = If(text, "")
            '' 監査で照合できるよう、受け取った文の SHA-256 を記録しておく。
            res.Sha256 = Infrastructure.NetFx.Sha256Hex(Encoding.UTF8.GetBytes(source))
            ' The hash above is taken before this check, so even rejected input leaves a hash in
            ' the result.
            If source.Trim() = "" Then _
                Return Fail(res, "読み込む買い方がありません。共有された文字（またはファイル）を確かめてください。")
            If source.Length > MaxInputLength Then _
                Return Fail(res, "中身が大きすぎます。ZalriVan Horse の買い方ではないようです。")

            '' 入ってきた型を見わける: 「OEH1:」があれば短い文、そうでなければ中身（形）。
            Dim compact As String = Nothing
            Dim isCode = False
            ' Match searches anywhere in the text, so a code inside a longer message is still
            ' found; a match such as "OEH2:..." gets the newer-version message.
            Dim codeMatch = CodePattern.Match(source)
            If codeMatch.Success Then
                If codeMatch.Groups(1).Value <> "1" Then _
                    Return Fail(res, "新しい版のアプリで書き出された買い方です。アプリを最新の版にしてから、もう一度お試しください。")
                compact = DecodeCode(codeMatch.Groups(2).Value)
                If compact Is Nothing Then _
                    Return Fail(res, "共有された文字を読めませんでした。途中で切れていないか、「OEH1:」から最後までを全部コピーしたかを確かめてください。")
                isCode = True
            Else
                '' 前後に余計な文が付いていても、最初の「{」から最後の「}」までを中身として受け取る。
                Dim braceStart = source.IndexOf("{"c)
                Dim braceEnd = source.LastIndexOf("}"c)
                ' Requires a '{' followed later by a '}'; input with neither, or with '}' only
                ' before '{', is rejected here.
                If braceStart < 0 OrElse braceEnd <= braceStart Then _
                    Return Fail(res, "ZalriVan Horse の買い方が見つかりません。共有された文字を全部（「OEH1:」から最後まで）コピーしてから、もう一度お試しください。")
                ' For "see this {...} thanks", only the part from the first '{' through the last
                ' '}' is kept.
                compact = source.Substring(braceStart, braceEnd - braceStart + 1)
            End If

            Dim root As JsonNode
            Try
                ' A leading U+FEFF would make JsonNode.Parse fail, so it is removed first.
                root = JsonNode.Parse(compact.TrimStart(ChrW(&HFEFF)))
            Catch ex As JsonException
                Return Fail(res, "買い方を読めませんでした（形が合いません）。共有された文字（またはファイル）を、そのまま使ってください。")
            End Try
            If root Is Nothing OrElse root.GetValueKind() <> JsonValueKind.Object Then _
                Return Fail(res, "ZalriVan Horse の買い方ではありません。")

            Dim obj = root.AsObject()
            Dim strategyNode As JsonNode = obj
            ' A non-empty "format" marks the share envelope; without it, the whole object is taken
            ' as a bare strategy.
            Dim format = ReadString(obj, "format")
            If format <> "" Then
                '' 共有ファイルの形（format・version・strategy を持つ）。
                If format <> FormatName Then _
                    Return Fail(res, "ZalriVan Horse の買い方ではありません。")
                ' An envelope with version 2 is refused. A missing version, or one written as 1.0
                ' (ReadInt cannot parse it), reads as 0 and passes.
                If ReadInt(obj, "version") > FormatVersion Then _
                    Return Fail(res, "新しい版のアプリで書き出された買い方です。アプリを最新の版にしてから、もう一度お試しください。")
                strategyNode = Find(obj, "strategy")
                If strategyNode Is Nothing OrElse strategyNode.GetValueKind() <> JsonValueKind.Object Then _
                    Return Fail(res, "買い方の中身が入っていません。")
                '' 書き出し元を監査に残す。
                res.ExportedBy = ReadString(obj, "app")
                res.ExportedAt = ReadString(obj, "exportedAt")
                ' Code input is labelled "code" whether or not it carries an envelope; only
                ' uncompressed input is split into "share" and "plain".
                res.Kind = If(isCode, "code", "share")
            Else
                '' 手で作ったファイル（買い方データそのもの）もそのまま受け取る。
                res.Kind = If(isCode, "code", "plain")
            End If
            ' A "ticket" key (any casing) is the minimum proof that the object is a strategy;
            ' anything else is left to StrategyJson.Parse.
            If Find(strategyNode.AsObject(), "ticket") Is Nothing Then _
                Return Fail(res, "ZalriVan Horse の買い方ではありません（馬券の種類が入っていません）。")

            Dim parsed As PurchaseStrategy
            Try
                ' Only the strategy subtree is serialized again and parsed, so the envelope fields
                ' never reach StrategyJson.
                parsed = StrategyJson.Parse(strategyNode.ToJsonString())
            Catch ex As Exception When TypeOf ex Is JsonException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is InvalidOperationException
                Return Fail(res, "買い方を読めませんでした（形が合いません）。")
            End Try
            '' 取り込んだ買い方は必ず OFF から。作成日時は取り込んだ時刻にし、元のファイルとのつながりは消す。
            parsed.Mode = StrategyMode.Off
            ' CreatedAt becomes the import time, and FilePath is cleared so that a later Save
            ' writes a new file instead of overwriting a path from the sender.
            parsed.CreatedAt = now
            parsed.SourceText = ""
            parsed.FilePath = ""
            If parsed.Name = "" Then parsed.Name = "共有された買い方"

            res.Strategy = parsed
            res.Problems = StrategyValidator.Validate(parsed)
            res.Ok = True
            Return res
        End Function

        '' --- 短い型（「OEH1:」のあとの塊）を完全な形へ戻す ---

        ''' <summary>
        ''' 塊を読む。コピーの際に折り返されて入った改行を読み流してつなぎ、いちばん長いものから
        ''' 順に、読めるまで短くして試す。
        ''' 読めたら中身の JSON（一行の文）、だめなら Nothing。
        ''' </summary>
        Private Function DecodeCode(body As String) As String
            ' Splits the code on line breaks, together with the spaces or tabs around them, so a
            ' code wrapped as "abc\n def" gives the parts "abc" and "def".
            Dim parts = Regex.Split(body, "[ \t]*\r?\n[ \t]*").Where(Function(p) p <> "").ToList()
            ' Tries all the parts first, then drops trailing parts one at a time. A plain word on
            ' the line after the code, which the pattern also captured, is dropped this way.
            For i = parts.Count To 1 Step -1
                Dim result = TryInflate(String.Concat(parts.Take(i)))
                If result IsNot Nothing Then Return result
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' 塊を解凍して中身の JSON（一行の文）に戻す。読めなければ Nothing。
        ''' （解凍しながら大きさを数え、<see cref="MaxInflatedBytes"/> を超えたら止める——解凍での浪費を避ける。）
        ''' </summary>
        Private Function TryInflate(code As String) As String
            Dim b64 = code.Replace("-"c, "+"c).Replace("_"c, "/"c)
            ' Restores the padding: a remainder of 2 adds "==" and a remainder of 3 adds "=". A
            ' remainder of 1 cannot come from base64, so it is rejected without decoding.
            Select Case b64.Length Mod 4
                Case 1 : Return Nothing
                Case 2 : b64 &= "=="
                Case 3 : b64 &= "="
            End Select
            Try
                Dim raw = Convert.FromBase64String(b64)
                ' Decodes, then decompresses into sink in 8 KB reads instead of a single copy, so
                ' the size check below can stop early.
                Using ms As New MemoryStream(raw), z As New ZLibStream(ms, CompressionMode.Decompress), sink As New MemoryStream()
                    Dim buf(8191) As Byte
                    Dim n As Integer
                    Do
                        n = z.Read(buf, 0, buf.Length)
                        If n <= 0 Then Exit Do
                        sink.Write(buf, 0, n)
                        ' Stops once more than MaxInflatedBytes has been written, so a small code
                        ' that expands hugely gives Nothing.
                        If sink.Length > MaxInflatedBytes Then Return Nothing
                    Loop
                    Dim text = StrictUtf8.GetString(sink.ToArray())
                    Dim node = JsonNode.Parse(text)
                    ' Only an object counts as a success, so a valid JSON array or scalar makes
                    ' DecodeCode try a shorter prefix.
                    If node Is Nothing OrElse node.GetValueKind() <> JsonValueKind.Object Then Return Nothing
                    Return text
                End Using
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidDataException _
                    OrElse TypeOf ex Is DecoderFallbackException OrElse TypeOf ex Is JsonException
                Return Nothing
            End Try
        End Function

        '' --- ちいさな助け ---

        Private Function Fail(res As StrategyShareResult, message As String) As StrategyShareResult
            ' Sha256 and Kind keep any values set earlier, so the audit can still identify
            ' rejected input.
            res.Ok = False
            res.Message = message
            res.Strategy = Nothing
            Return res
        End Function

        '' どんな字の表記にしてもよく読めるように、名前（大文字・小文字を問わない）で探す。
        Private Function Find(obj As JsonObject, name As String) As JsonNode
            ' Keys are compared ignoring case, and the first matching key in the object wins when
            ' several differ only in case.
            For Each kv In obj
                If String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase) Then
                    Return kv.Value
                End If
            Next
            Return Nothing
        End Function

        '' 値を文字で取り出す（番号だったものも文字に写す）。
        Private Function ReadString(obj As JsonObject, name As String) As String
            Dim node = Find(obj, name)
            If node Is Nothing Then Return ""
            Select Case node.GetValueKind()
                Case JsonValueKind.String : Return node.GetValue(Of String)().Trim()
                ' A number is returned as its JSON text, so 1 gives "1" but 1.0 gives "1.0".
                Case JsonValueKind.Number : Return node.ToJsonString()
            End Select
            Return ""
        End Function

        Private Function ReadInt(obj As JsonObject, name As String) As Integer
            Dim v As Integer
            ' Returns 0 when the value is missing, is not a whole number, or is out of the Integer
            ' range.
            If Integer.TryParse(ReadString(obj, name), NumberStyles.Integer, CultureInfo.InvariantCulture, v) Then Return v
            Return 0
        End Function

    End Module
End Namespace
