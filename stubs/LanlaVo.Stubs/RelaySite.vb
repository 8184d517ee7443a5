' Plain stand-in for the AI strategy relay (settings.json Strategy.RelayUrl), for running and
' testing the program. It is NOT the relay: the relay's real work is a language model, and no
' language model is rebuilt here. This code only reads the plain facts it can find in the message
' (bet type, structure, popularity ranks, amount, venue, surface, head count, race number) and
' builds a strategy from the schema the request carries (/work/shared/hosts.md section 4).
'   POST JSON {action, hardwareId, licenseKey, clientVersion, [adminToken]}
'     usage     -> {status:"ok", used, limit}
'     generate  (+ promptVersion, system, schema, message)
'               -> {status:"ok", strategy, used, limit}, or {status:"limit", message, used, limit}
' Uses per hardwareId and month (JST) are kept in <data>/relay-usage.json; the monthly limit is
' read on every request from <data>/relay-limit.txt (one number, default 20).
Imports System.Globalization
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Public NotInheritable Class RelaySite
    Implements IStubSite

    Public Const DefaultLimit As Integer = 20
    Public Const LimitFileName As String = "relay-limit.txt"
    Public Const UsageFileName As String = "relay-usage.json"

    Private ReadOnly _dataDir As String

    Public Sub New(dataDir As String)
        _dataDir = dataDir
    End Sub

    Public Sub Handle(ctx As HttpListenerContext) Implements IStubSite.Handle
        If ctx.Request.HttpMethod <> "POST" Then
            Reply(ctx, 405, New JsonObject From {{"status", "error"}, {"message", "POST only"}})
            Return
        End If
        Dim req = ReadJsonObject(ctx)
        If req Is Nothing Then
            Reply(ctx, 400, New JsonObject From {{"status", "error"}, {"message", "JSON の要求ではありません。"}})
            Return
        End If
        Dim hardwareId = Text(req, "hardwareId")
        If hardwareId = "" Then
            Reply(ctx, 200, New JsonObject From {{"status", "license"}, {"message", "この PC を確かめられませんでした（hardwareId がありません）。"}})
            Return
        End If
        Dim limit = MonthlyLimit()
        Dim usage = LoadUsage()
        Dim key = $"{Jst():yyyy-MM}|{hardwareId}"
        Dim used = If(usage.ContainsKey(key), CInt(usage(key)), 0)
        Select Case Text(req, "action")
            Case "usage"
                Reply(ctx, 200, New JsonObject From {{"status", "ok"}, {"used", used}, {"limit", limit}})
            Case "generate"
                If used >= limit Then
                    Reply(ctx, 200, New JsonObject From {
                        {"status", "limit"},
                        {"message", $"今月の「AI で作る」は {limit}回までです（もう {used}回 使いました）。来月になると、また使えます。「回数を使わない方法」は、回数に関係なく使えます。"},
                        {"used", used}, {"limit", limit}})
                    Return
                End If
                Dim schema = TryCast(req("schema"), JsonObject)
                Dim message = Text(req, "message")
                If schema Is Nothing OrElse message.Trim() = "" Then
                    Reply(ctx, 200, New JsonObject From {{"status", "refused"}, {"message", "型（schema）か、頼む文（message）がありません。"}})
                    Return
                End If
                Dim strategy = Draft(schema, message, Text(req, "system"))
                used += 1
                usage(key) = used
                SaveUsage(usage)
                Reply(ctx, 200, New JsonObject From {{"status", "ok"}, {"strategy", strategy}, {"used", used}, {"limit", limit}})
            Case Else
                Reply(ctx, 400, New JsonObject From {{"status", "error"}, {"message", "action は generate か usage です。"}})
        End Select
    End Sub

    ' ===== the strategy =====

    ''' <summary>Builds the strategy object: a skeleton of every property the schema names, then
    ''' what the message says. A revision (【現在の戦略】 … 【文章の指示】) starts from the current
    ''' strategy and changes only what the instruction mentions.</summary>
    Public Shared Function Draft(schema As JsonObject, message As String, system As String) As JsonObject
        Dim s = CType(Skeleton(schema), JsonObject)
        Dim instruction = message
        Dim current As JsonObject = Nothing
        Const CurMark As String = "【現在の戦略】", TextMark As String = "【文章の指示】"
        Dim ci = message.IndexOf(CurMark, StringComparison.Ordinal)
        Dim ti = message.IndexOf(TextMark, StringComparison.Ordinal)
        If ci >= 0 AndAlso ti > ci Then
            Try
                current = TryCast(JsonNode.Parse(message.Substring(ci + CurMark.Length, ti - ci - CurMark.Length)), JsonObject)
            Catch ex As JsonException
            End Try
            instruction = message.Substring(ti + TextMark.Length)
        End If
        If current IsNot Nothing Then
            For Each kv In current.ToList()
                If s.ContainsKey(kv.Key) Then s(kv.Key) = kv.Value?.DeepClone()
            Next
        End If
        Dim t = Normalize(instruction)
        Dim ticketSchema = Prop(schema, "ticket")
        Dim setSchema = TryCast(Prop(schema, "horseSets")?("items"), JsonObject)
        Dim betTypes = EnumOf(Prop(ticketSchema, "betType"))
        Dim structures = EnumOf(Prop(ticketSchema, "structure"))
        Dim notes As New List(Of String) From {"この案は、中継の代役が文章から読み取れたこと（券種・組み方・人気・金額・競馬場など）だけで作りました（AI ではありません）。"}

        ' bet type: the last one said to be bought (「複勝を買う」), else the last one named
        ' (「単勝1倍台の馬がいるとき、…3連単フォーメーション」 buys 3連単)
        Dim ticket = TryCast(s("ticket"), JsonObject)
        Dim betType = betTypes.Select(Function(b) (b, t.LastIndexOf(b & "を", StringComparison.Ordinal))).
            Where(Function(x) x.Item2 >= 0).OrderByDescending(Function(x) x.Item2).Select(Function(x) x.b).FirstOrDefault()
        If betType Is Nothing Then
            betType = betTypes.Select(Function(b) (b, t.LastIndexOf(b, StringComparison.Ordinal))).
                Where(Function(x) x.Item2 >= 0).OrderByDescending(Function(x) x.Item2).Select(Function(x) x.b).FirstOrDefault()
        End If
        Dim currentBet = If(ticket IsNot Nothing, Text(ticket, "betType"), "")
        If betType Is Nothing Then
            If current IsNot Nothing AndAlso betTypes.Contains(currentBet) Then
                betType = currentBet
            Else
                betType = If(betTypes.Contains("単勝"), "単勝", betTypes.FirstOrDefault())
                notes.Add($"券種が読み取れなかったため{betType}とした。")
            End If
        End If
        Dim slots = If(betType.StartsWith("3連", StringComparison.Ordinal), 3, If(betType = "単勝" OrElse betType = "複勝", 1, 2))

        ' structure from its words; single-horse types are always "single"
        Dim struct As String = Nothing
        If slots > 1 Then
            If t.Contains("ボックス") OrElse t.ToUpperInvariant().Contains("BOX") Then
                struct = "box"
            ElseIf t.Contains("ながし") OrElse t.Contains("流し") Then
                struct = "nagashi"
            ElseIf t.Contains("フォーメーション") Then
                struct = "formation"
            End If
        End If
        Dim groups = RankGroups(t)
        Dim rebuild = current Is Nothing OrElse struct IsNot Nothing OrElse groups.Count > 0 OrElse betType <> currentBet
        If rebuild Then
            If struct Is Nothing Then struct = If(slots = 1, "single", "box")
            If Not structures.Contains(struct) Then struct = structures.FirstOrDefault()
            Dim sets As New List(Of (Id As String, Ranks As List(Of Integer)))
            Dim columns As New List(Of String)
            Dim all = groups.SelectMany(Function(g) g).Distinct().ToList()
            Select Case struct
                Case "nagashi"
                    Dim axis = If(groups.Count > 0, groups(0), New List(Of Integer) From {1})
                    Dim rest = groups.Skip(1).SelectMany(Function(g) g).Distinct().Where(Function(r) Not axis.Contains(r)).ToList()
                    If rest.Count = 0 Then rest = Enumerable.Range(1, 6).Where(Function(r) Not axis.Contains(r)).Take(5).ToList()
                    sets.Add(("軸", axis)) : sets.Add(("相手", rest))
                    columns.AddRange({"軸", "相手"})
                Case "formation"
                    Dim first = If(groups.Count > 0, groups(0), New List(Of Integer) From {1})
                    Dim rest = groups.Skip(1).SelectMany(Function(g) g).Distinct().ToList()
                    If rest.Count = 0 Then rest = Enumerable.Range(1, 5).Where(Function(r) Not first.Contains(r)).ToList()
                    sets.Add(("1列目", first)) : sets.Add(("2列目から", rest))
                    columns.Add("1列目")
                    For i = 2 To slots : columns.Add("2列目から") : Next
                Case Else
                    Dim ranks = all
                    If ranks.Count < slots Then
                        ' Too few horses for the type: the most popular ones fill it up.
                        Dim wanted = If(slots = 1, 1, slots + 1)
                        ranks = ranks.Concat(Enumerable.Range(1, 18)).Distinct().Take(Math.Max(wanted, ranks.Count)).OrderBy(Function(r) r).ToList()
                        notes.Add($"人気が足りない・読み取れなかったため {String.Join("・", ranks)}番人気 とした。")
                    End If
                    sets.Add(("A", ranks))
                    columns.Add("A")
            End Select
            Dim arr As New JsonArray()
            For Each hs In sets
                Dim o = If(setSchema IsNot Nothing, CType(Skeleton(setSchema), JsonObject), New JsonObject())
                o("id") = hs.Id
                o("selector") = "popularity"
                o("ranks") = New JsonArray(hs.Ranks.Select(Function(r) CType(r, JsonNode)).ToArray())
                arr.Add(o)
            Next
            s("horseSets") = arr
            ticket = CType(Skeleton(ticketSchema), JsonObject)
            ticket("betType") = betType
            ticket("structure") = struct
            ticket("columns") = New JsonArray(columns.Select(Function(c) CType(c, JsonNode)).ToArray())
            s("ticket") = ticket
        End If

        ' amount per point
        Dim m = Regex.Match(t, "(\d[\d,]*)\s*円")
        If m.Success Then
            Dim yen = Integer.Parse(m.Groups(1).Value.Replace(",", ""), CultureInfo.InvariantCulture)
            s("amountYen") = Math.Min(400000, Math.Max(100, (yen \ 100) * 100))
        ElseIf current Is Nothing Then
            s("amountYen") = 100
            notes.Add("1点の金額の指定が無いため100円とした。")
        End If

        ' race conditions the system prompt offers
        Dim filters = If(TryCast(s("raceFilters"), JsonArray), New JsonArray())
        s("raceFilters") = filters
        For i = filters.Count - 1 To 0 Step -1
            Dim field = Text(TryCast(filters(i), JsonObject), "field")
            If Not Offered(system, field) Then
                filters.RemoveAt(i)
                notes.Add($"このアプリで使えない条件「{field}」を外した。")
            End If
        Next
        Dim places = {"札幌", "函館", "福島", "新潟", "東京", "中山", "中京", "京都", "阪神", "小倉"}.Where(Function(p) t.Contains(p)).ToList()
        If places.Count > 0 Then SetFilter(filters, system, "race.place", If(places.Count = 1, "==", "in"), String.Join(",", places))
        If t.Contains("ダート") Then
            SetFilter(filters, system, "race.surface", "==", "ダート")
        ElseIf t.Contains("芝") Then
            SetFilter(filters, system, "race.surface", "==", "芝")
        End If
        m = Regex.Match(t, "(\d+)\s*頭以上")
        If m.Success Then SetFilter(filters, system, "race.headCount", ">=", m.Groups(1).Value)
        m = Regex.Match(t, "(?<![\d.])(\d{1,2})\s*R(?![A-Za-z])")
        If m.Success Then
            SetFilter(filters, system, "race.raceNo", "==", m.Groups(1).Value)
        ElseIf t.Contains("メインレース") Then
            SetFilter(filters, system, "race.raceNo", "==", "11")
        End If
        If Regex.IsMatch(t, "倍|騎手|牝|馬体重|オッズ") Then
            notes.Add("オッズ・騎手・性別・馬体重などの条件は、この代役では読み取れません（入っていません）。")
        End If

        ' name, summary, notes
        Dim finalTicket = CType(s("ticket"), JsonObject)
        Dim structText = StructureText(Text(finalTicket, "structure"))
        Dim where = If(filters.Count = 0, "全開催場",
                       String.Join("・", filters.OfType(Of JsonObject)().Select(Function(f) $"{Text(f, "field")} {Text(f, "op")} {Text(f, "value")}")) & " ")
        If current Is Nothing OrElse Text(s, "name") = "" Then
            Dim name = $"{If(places.Count > 0, String.Join("・", places) & " ", "")}{Text(finalTicket, "betType")}{structText}"
            s("name") = If(name.Length > 20, name.Substring(0, 20), name)
        End If
        Dim horses = String.Join("、", CType(s("horseSets"), JsonArray).OfType(Of JsonObject)().
            Select(Function(h) $"{Text(h, "id")}={RanksText(TryCast(h("ranks"), JsonArray))}"))
        s("summary") = $"{where}のレースで、{horses}の{Text(finalTicket, "betType")}{structText}を1点{CInt(s("amountYen")):#,0}円で買う。"
        s("notes") = New JsonArray(notes.Select(Function(n) CType(n, JsonNode)).ToArray())
        Return s
    End Function

    ''' <summary>Default value for a schema node: objects get every property, enums their first
    ''' word, strings "", numbers 0, booleans false, arrays [].</summary>
    Private Shared Function Skeleton(node As JsonNode) As JsonNode
        Dim o = TryCast(node, JsonObject)
        If o Is Nothing Then Return Nothing
        Dim en = EnumOf(o)
        If en.Count > 0 Then Return JsonValue.Create(en(0))
        Select Case Text(o, "type")
            Case "object"
                Dim r As New JsonObject()
                Dim props = TryCast(o("properties"), JsonObject)
                If props IsNot Nothing Then
                    For Each kv In props
                        r(kv.Key) = Skeleton(kv.Value)
                    Next
                End If
                Return r
            Case "array" : Return New JsonArray()
            Case "string" : Return JsonValue.Create("")
            Case "integer", "number" : Return JsonValue.Create(0)
            Case "boolean" : Return JsonValue.Create(False)
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared Function Prop(schema As JsonNode, name As String) As JsonObject
        Return TryCast(TryCast(schema?("properties"), JsonObject)?(name), JsonObject)
    End Function

    Private Shared Function EnumOf(o As JsonObject) As List(Of String)
        Dim arr = TryCast(o?("enum"), JsonArray)
        If arr Is Nothing Then Return New List(Of String)
        Return arr.Where(Function(x) x IsNot Nothing).Select(Function(x) x.ToString()).ToList()
    End Function

    ''' <summary>Half-width digits and letters, 三連 as 3連, one kind of range mark (〜).</summary>
    Private Shared Function Normalize(text As String) As String
        Dim sb As New StringBuilder()
        For Each ch In If(text, "")
            If ch >= "０"c AndAlso ch <= "９"c OrElse ch >= "Ａ"c AndAlso ch <= "Ｚ"c OrElse ch >= "ａ"c AndAlso ch <= "ｚ"c Then
                sb.Append(ChrW(AscW(ch) - &HFEE0))
            ElseIf ch = "～"c OrElse ch = "~"c OrElse ch = "－"c Then
                sb.Append("〜"c)
            ElseIf ch = "，"c Then
                sb.Append(","c)
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString().Replace("三連", "3連")
    End Function

    ''' <summary>Popularity groups in the order written: 「1番人気から2〜5番人気」 gives [1], [2,3,4,5].</summary>
    Private Shared Function RankGroups(t As String) As List(Of List(Of Integer))
        Dim groups As New List(Of List(Of Integer))
        For Each m As Match In Regex.Matches(t, "(\d{1,2})(?:\s*[〜\-]\s*(\d{1,2}))?\s*番人気")
            Dim a = Integer.Parse(m.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim b = If(m.Groups(2).Success, Integer.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture), a)
            If a > b Then
                Dim x = a
                a = b
                b = x
            End If
            Dim g = Enumerable.Range(a, b - a + 1).Where(Function(r) r >= 1 AndAlso r <= 18).ToList()
            If g.Count > 0 Then groups.Add(g)
        Next
        Return groups
    End Function

    ''' <summary>Whether the system prompt's field list offers the field (odds.win.fav3 as odds.win.favN).</summary>
    Private Shared Function Offered(system As String, field As String) As Boolean
        Return If(system, "").Contains("- " & Regex.Replace(field, "(fav|rank)\d+$", "$1N") & " ")
    End Function

    ''' <summary>Adds (or replaces) a race condition, only for a field the system prompt lists.</summary>
    Private Shared Sub SetFilter(filters As JsonArray, system As String, field As String, op As String, value As String)
        If Not Offered(system, field) Then Return
        For i = filters.Count - 1 To 0 Step -1
            If TypeOf filters(i) Is JsonObject AndAlso Text(CType(filters(i), JsonObject), "field") = field Then filters.RemoveAt(i)
        Next
        filters.Add(New JsonObject From {{"field", field}, {"op", op}, {"value", value}})
    End Sub

    Private Shared Function StructureText(st As String) As String
        Select Case st
            Case "box" : Return "ボックス"
            Case "nagashi" : Return "ながし"
            Case "formation" : Return "フォーメーション"
            Case Else : Return ""
        End Select
    End Function

    Private Shared Function RanksText(ranks As JsonArray) As String
        If ranks Is Nothing OrElse ranks.Count = 0 Then Return "（なし）"
        Return String.Join("・", ranks.Select(Function(r) r.ToString())) & "番人気"
    End Function

    ' ===== usage =====

    Private Function MonthlyLimit() As Integer
        Dim path = IO.Path.Combine(_dataDir, LimitFileName)
        Dim n As Integer
        If File.Exists(path) AndAlso Integer.TryParse(File.ReadAllText(path).Trim(), NumberStyles.None, CultureInfo.InvariantCulture, n) Then Return n
        Return DefaultLimit
    End Function

    Private Function LoadUsage() As JsonObject
        Dim path = IO.Path.Combine(_dataDir, UsageFileName)
        If File.Exists(path) Then
            Try
                Dim o = TryCast(JsonNode.Parse(File.ReadAllText(path)), JsonObject)
                If o IsNot Nothing Then Return o
            Catch ex As JsonException
            End Try
        End If
        Return New JsonObject()
    End Function

    Private Sub SaveUsage(usage As JsonObject)
        Directory.CreateDirectory(_dataDir)
        File.WriteAllText(IO.Path.Combine(_dataDir, UsageFileName), usage.ToJsonString(), New UTF8Encoding(False))
    End Sub

    Private Shared Function Jst() As DateTime
        Return DateTime.UtcNow.AddHours(9)
    End Function

    Private Shared Function Text(o As JsonObject, name As String) As String
        Dim n = o?(name)
        If n Is Nothing OrElse n.GetValueKind() <> JsonValueKind.String Then Return ""
        Return n.GetValue(Of String)()
    End Function

    Private Shared Sub Reply(ctx As HttpListenerContext, status As Integer, body As JsonObject)
        Send(ctx, status, "application/json; charset=utf-8",
             New UTF8Encoding(False).GetBytes(body.ToJsonString(New JsonSerializerOptions With {.Encoder = Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})))
    End Sub
End Class
