' Rereads every audit file in name order as one continuous chain and reports tampering without
' writing anything. Verify walks each non-blank line and checks two things: that its prev equals
' the hash of the previous readable line, and that its seq follows on by one. It then passes the
' line's data to CheckFiles, which compares each referenced evidence file's SHA-256 with the
' stored value. Problems are collected as text in AuditVerifyResult, whose Ok simply means the
' list is empty. The same partial class also holds the JSON builders that callers use to fill a
' record's data.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Models

Namespace Purchase

    ''' <summary>監査の記録を読み直し、書き換え・消去がないかを確かめた結果</summary>
    Public NotInheritable Class AuditVerifyResult
        Public Property Files As Integer = 0
        ''' <summary>
        ''' Counts only lines that parsed as a JSON object; blank and unreadable lines are not
        ''' counted.
        ''' </summary>
        Public Property Records As Integer = 0
        ''' <summary>記録が指している証拠の画面のファイル</summary>
        Public Property EvidenceFiles As Integer = 0
        ''' <summary>
        ''' Each entry is one readable problem prefixed with the file name and line number, and one
        ''' record can add several.
        ''' </summary>
        Public Property Problems As New List(Of String)
        Public ReadOnly Property Ok As Boolean
            Get
                Return Problems.Count = 0
            End Get
        End Property
        Public Function Summary() As String
            Dim s = $"ファイル {Files}個・記録 {Records}件・証拠の画面のファイル {EvidenceFiles}個"
            If Ok Then
                Return s & "。書き換え・削除・差し替えは見つかりませんでした。"
            End If
            Return s & $"。問題が {Problems.Count}件 見つかりました。"
        End Function
    End Class

    Partial Public NotInheritable Class PurchaseAuditLog

        ''' <summary>
        ''' Ordinal name order is also time order, because names are FilePrefix plus a yyyyMMdd day.
        ''' A missing directory gives an empty list, so Verify reports zero files instead of
        ''' throwing.
        ''' </summary>
        Private Shared Function AllFiles(directory As String) As List(Of String)
            If Not IO.Directory.Exists(directory) Then Return New List(Of String)
            Return IO.Directory.GetFiles(directory, $"{FilePrefix}*.jsonl") _
                            .OrderBy(Function(f) Path.GetFileName(f), StringComparer.Ordinal).ToList()
        End Function

        ''' <summary>記録を読まないでロード（再開）するために、いま開くべき最新のファイル</summary>
        Private Shared Function LatestFile(directory As String) As String
            ' Skips zero-length files, so an empty file created for a new day does not hide the
            ' real last record. Returns Nothing when no file has content.
            Return AllFiles(directory).LastOrDefault(Function(f) New FileInfo(f).Length > 0)
        End Function

        ''' <summary>
        ''' 記録の書き換え・消去・日を跨いだつなぎの改ざんを確かめます（読取のみ・書かない）。
        ''' 各記録の<c>prev</c>が一つ前の行の内容の印と一致し、通し番号が飛んでいなければ問題なし。
        ''' </summary>
        Public Shared Function Verify(directory As String) As AuditVerifyResult
            Dim result As New AuditVerifyResult()
            ' The chain runs across all files, not per file: prevHash is the hash of the last
            ' readable line, lastSeq is the seq its successor must carry, and first stays true
            ' until any non-blank line is seen.
            Dim prevHash As String = ""
            Dim lastSeq As Long = 0
            Dim first As Boolean = True
            Dim afterUnreadable As Boolean = False

            For Each auditFile In AllFiles(directory)
                result.Files += 1
                Dim lineNo = 0
                For Each line In File.ReadAllLines(auditFile, Utf8)
                    lineNo += 1
                    ' Blank lines are skipped but still counted in lineNo, so reported line
                    ' numbers match the file as opened in an editor.
                    If line.Trim() = "" Then Continue For
                    Dim where = $"{Path.GetFileName(auditFile)} の {lineNo}行目"
                    Dim node As JsonObject = Nothing
                    Try
                        ' Valid JSON that is not an object, such as a bare number or an array,
                        ' also becomes Nothing and is reported as unreadable.
                        node = TryCast(JsonNode.Parse(line), JsonObject)
                    Catch ex As JsonException
                        node = Nothing
                    End Try

                    If node Is Nothing Then
                        result.Problems.Add($"{where}: 読めません（壊れています）。")
                        ' The next record's prev and seq point at what this line held before it was
                        ' damaged, so they are not checked against it: one damaged line is reported
                        ' once, not three times.
                        afterUnreadable = True : first = False
                        Continue For
                    End If
                    result.Records += 1

                    ' A missing prev reads as an empty string. So the first record of the whole
                    ' chain must have no prev or an empty one; anything else means earlier records
                    ' are gone.
                    Dim prev = StrOf(node("prev"))
                    If afterUnreadable Then
                    ElseIf first Then
                        If prev <> "" Then
                            result.Problems.Add($"{where}: これより前の記録が見つかりません（前の日のファイルが消された可能性があります）。")
                        End If
                    Else
                        ' Any change to the previous line's text, even whitespace, changes its
                        ' hash and fails this comparison on the following record.
                        If prev <> prevHash Then
                            result.Problems.Add($"{where}: 前の行とのつながりが合いません（前の行が書き換えられたか、消された可能性があります）。")
                        End If
                    End If

                    Dim seq As Long = 0
                    Try
                        ' A missing seq leaves node("seq") as Nothing, so GetValue throws
                        ' NullReferenceException; a non-number throws one of the other listed
                        ' exceptions. In both cases seq stays 0.
                        seq = node("seq").GetValue(Of Long)()
                    Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is NullReferenceException
                        result.Problems.Add($"{where}: 通し番号がありません。")
                    End Try
                    ' A zero seq was already reported above, so it is not reported again as a gap.
                    ' Example: after seq 5, lastSeq is 6, so a next seq of 8 reports that 6 was
                    ' expected but 8 was found.
                    If Not first AndAlso Not afterUnreadable AndAlso seq <> 0 AndAlso seq <> lastSeq Then
                        result.Problems.Add($"{where}: 通し番号が飛んでいます（{lastSeq} のはずが {seq}。行が消された可能性があります）。")
                    End If
                    ' Updated from this record's seq even after a mismatch, so one deleted line
                    ' gives a single gap report instead of one on every later line.
                    lastSeq = seq + 1

                    ' 記録している証拠の画面のファイルが無ければ／いじられていれば、問題
                    CheckFiles(directory, node("data"), where, result)

                    ' Hashes the raw line text rather than re-serialized JSON, so a reformatted
                    ' but equivalent line still breaks the chain.
                    prevHash = HashOf(line)
                    first = False : afterUnreadable = False
                Next
            Next
            Return result
        End Function

        ''' <summary>記録の中にある証拠の画面のファイルの印を、実物と突き合わせる（再帰・読取のみ）</summary>
        Private Shared Sub CheckFiles(directory As String, node As JsonNode, where As String, r As AuditVerifyResult)
            ' Walks arrays and objects depth-first and ignores plain values. An object holding
            ' both path and sha256 counts as one evidence reference, the shape FileJson builds,
            ' and its children are not searched further.
            If node Is Nothing Then Return
            If TypeOf node Is JsonArray Then
                For Each item In node.AsArray()
                    CheckFiles(directory, item, where, r)
                Next
            ElseIf TypeOf node Is JsonObject Then
                Dim o = node.AsObject()
                If o.ContainsKey("path") AndAlso o.ContainsKey("sha256") Then
                    Dim rel = StrOf(o("path"))
                    ' The stored path is relative to the log directory, the same base FileJson
                    ' used to make it.
                    Dim full = Path.Combine(directory, rel)
                    r.EvidenceFiles += 1
                    If Not File.Exists(full) Then
                        r.Problems.Add($"{where}: 証拠のファイル {rel} がありません。")
                    ElseIf Not String.Equals(HashOfFile(full), StrOf(o("sha256")), StringComparison.OrdinalIgnoreCase) Then
                        r.Problems.Add($"{where}: 証拠のファイル {rel} の中身が、記録したときと違います（差し替えられた可能性があります）。")
                    End If
                Else
                    For Each kv In o
                        CheckFiles(directory, kv.Value, where, r)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Non-string values come back as their JSON text, for example the number 5 gives "5", and
        ''' a missing node gives an empty string.
        ''' </summary>
        Private Shared Function StrOf(n As JsonNode) As String
            If n Is Nothing Then Return ""
            Try
                Return n.GetValue(Of String)()
            Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
                Return n.ToJsonString()
            End Try
        End Function

        ''' <summary>
        ''' Write, EnsureLoaded and Verify all hash through here, so every link uses the same UTF-8
        ''' bytes without a byte-order mark.
        ''' </summary>
        Public Shared Function HashOf(line As String) As String
            Return Infrastructure.NetFx.Sha256Hex(Utf8.GetBytes(line))
        End Function

        Public Shared Function HashOfFile(path As String) As String
            Using fs = File.OpenRead(path)
                Return Infrastructure.NetFx.Sha256Hex(fs)
            End Using
        End Function

        ''' <summary>
        ''' Example: 4005 characters with max 4000 keeps the first 4000 and appends a note that 5
        ''' were omitted. Nothing becomes an empty string.
        ''' </summary>
        Public Shared Function Trunc(s As String, Optional max As Integer = MaxTextLength) As String
            s = If(s, "")
            If s.Length > max Then Return s.Substring(0, max) & $"…（以下 {s.Length - max} 文字を省略）"
            Return s
        End Function

        Public Shared Function Strings(items As IEnumerable(Of String)) As JsonArray
            Dim a As New JsonArray()
            ' A Nothing sequence gives an empty array, and Nothing items become empty strings.
            For Each s In If(items, Enumerable.Empty(Of String)())
                a.Add(If(s, ""))
            Next
            Return a
        End Function

        Public Shared Function OrderJson(o As BetOrder) As JsonObject
            Return New JsonObject From {
                {"orderId", o.OrderId},
                {"race", o.Race.ToString()},
                {"raceName", o.Race.DisplayName},
                {"betType", BetTypeInfo.DisplayName(o.BetType)},
                {"points", o.Combinations.Count},
                {"combinations", Strings(o.Combinations)},
                {"unitYen", o.UnitYen},
                {"totalYen", o.TotalYenLong},
                {"source", If(o.Source, "")}
            }
        End Function

        Public Shared Function OrdersJson(orders As IEnumerable(Of BetOrder)) As JsonArray
            Dim a As New JsonArray()
            For Each o In If(orders, Enumerable.Empty(Of BetOrder)())
                a.Add(OrderJson(o))
            Next
            Return a
        End Function

        Public Shared Function EntryJson(e As LedgerEntry) As JsonObject
            Return New JsonObject From {
                {"orderId", e.OrderId},
                {"race", e.Race},
                {"betType", BetTypeInfo.DisplayName(e.BetType)},
                {"points", e.Combinations.Count},
                {"combinations", Strings(e.Combinations)},
                {"unitYen", e.UnitYen},
                {"totalYen", e.TotalYen},
                {"status", e.Status.ToString()},
                {"isDryRun", e.IsDryRun},
                {"message", If(e.Message, "")},
                {"source", If(e.Source, "")}
            }
        End Function

        ''' <summary>
        ''' A Nothing race stores only known=false. When the time is unknown, deadline is empty and
        ''' secondsToDeadline is JSON null. Otherwise the value is deadline minus now rounded to one
        ''' decimal, for example 95.26 becomes 95.3, and it turns negative once the deadline has
        ''' passed.
        ''' </summary>
        Public Shared Function RaceJson(race As RaceInfo, now As Date) As JsonObject
            If race Is Nothing Then Return New JsonObject From {{"known", False}}
            Return New JsonObject From {
                {"race", race.Key.ToString()},
                {"raceName", race.Key.DisplayName},
                {"deadline", If(race.TimeKnown, race.Deadline.ToString("yyyy-MM-dd'T'HH:mm:ss", Invariant), "")},
                {"secondsToDeadline", If(race.TimeKnown, CType(Math.Round((race.Deadline - now).TotalSeconds, 1), JsonNode), Nothing)},
                {"status", race.Status.ToString()},
                {"headCount", race.HorseCount}
            }
        End Function

        Public Shared Function SettingsJson(s As PurchaseSettings) As JsonObject
            ' A Nothing settings object gives an empty JSON object rather than an exception inside
            ' the caller's record.
            If s Is Nothing Then Return New JsonObject()
            Return New JsonObject From {
                {"dryRun", s.DryRun},
                {"maxPerRaceYen", s.MaxPerRaceYen},
                {"maxPointsPerOrder", s.MaxPointsPerOrder},
                {"deadlineMarginSeconds", s.DeadlineMarginSeconds}
            }
        End Function
    End Class
End Namespace
