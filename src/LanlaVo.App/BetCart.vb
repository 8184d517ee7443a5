''' <summary>
''' Turns horse-racing bet selections into purchase items and keeps each item within the
''' per-submission point and yen limits. Selected combos enter BuildItemsFromCombos. It chooses a
''' single ticket, a box, a formation, several formations or one per-ticket list, then checks that
''' the expansion equals the input. EnumerateMethodCombos is the shared expander that point counts,
''' checks and splits all rely on. SplitCartItemForIpatLimits divides an oversized item either by
''' amount or by rebuilding its columns as formation chunks, and it throws unless the chunks
''' reproduce the original combos exactly. Combos are numbers joined by "-", kept in written order
''' for 馬単 and 3連単 and sorted ascending for the other multi-horse types.
''' </summary>
Public NotInheritable Class BetCart
    ''' <summary>
    ''' For each bet type, lists its methods and, for each method, one label per column. The label
    ''' count matches how many inner lists EnumerateMethodCombos reads from cols. For example,
    ''' 軸2頭ながし reads two axes from cols(0) and opponents from cols(1), while 1・2着ながし reads
    ''' cols(0)(0), cols(1)(0) and cols(2).
    ''' </summary>
    Public Shared ReadOnly MethodDefs As New Dictionary(Of String, Dictionary(Of String, String())) From {
        {"単勝", New Dictionary(Of String, String()) From {{"フォーメーション", {"馬番 (複数可)"}}}},
        {"複勝", New Dictionary(Of String, String()) From {{"フォーメーション", {"馬番 (複数可)"}}}},
        {"枠連", New Dictionary(Of String, String()) From {{"ながし", {"軸 (枠1つ)", "相手 (枠複数)"}}, {"ボックス", {"枠番 (複数)"}}, {"フォーメーション", {"1頭目 (枠複数)", "2頭目 (枠複数)"}}}},
        {"馬連", New Dictionary(Of String, String()) From {{"ながし", {"軸 (1頭)", "相手 (複数)"}}, {"ボックス", {"馬番 (複数)"}}, {"フォーメーション", {"1頭目 (複数)", "2頭目 (複数)"}}}},
        {"ワイド", New Dictionary(Of String, String()) From {{"ながし", {"軸 (1頭)", "相手 (複数)"}}, {"ボックス", {"馬番 (複数)"}}, {"フォーメーション", {"1頭目 (複数)", "2頭目 (複数)"}}}},
        {"馬単", New Dictionary(Of String, String()) From {{"1着ながし", {"軸=1着 (1頭)", "相手=2着 (複数)"}}, {"2着ながし", {"軸=2着 (1頭)", "相手=1着 (複数)"}}, {"ボックス", {"馬番 (複数)"}}, {"フォーメーション", {"1着 (複数)", "2着 (複数)"}}}},
        {"3連複", New Dictionary(Of String, String()) From {{"軸1頭ながし", {"軸 (1頭)", "相手 (複数)"}}, {"軸2頭ながし", {"軸 (2頭)", "相手 (複数)"}}, {"ボックス", {"馬番 (複数)"}}, {"フォーメーション", {"1頭目 (複数)", "2頭目 (複数)", "3頭目 (複数)"}}}},
        {"3連単", New Dictionary(Of String, String()) From {{"1着ながし", {"軸=1着 (1頭)", "相手 (複数)"}}, {"2着ながし", {"軸=2着 (1頭)", "相手 (複数)"}}, {"3着ながし", {"軸=3着 (1頭)", "相手 (複数)"}},
           {"1・2着ながし", {"軸=1着 (1頭)", "軸=2着 (1頭)", "相手 (複数)"}}, {"1・3着ながし", {"軸=1着 (1頭)", "軸=3着 (1頭)", "相手 (複数)"}}, {"2・3着ながし", {"軸=2着 (1頭)", "軸=3着 (1頭)", "相手 (複数)"}},
           {"ボックス", {"馬番 (複数)"}}, {"フォーメーション", {"1着 (複数)", "2着 (複数)", "3着 (複数)"}}}}
    }

    ''' <summary>ネット投票(IPAT)で1回あたり購入できる点数の上限 (255点)</summary>
    Public Const IpatMaxPointsPerSubmission As Integer = 255
    ''' <summary>ネット投票(IPAT)で1回あたり購入できる金額の上限 (100万円)</summary>
    Public Const IpatMaxYenPerSubmission As Long = 1000000L
    ''' <summary>買い目を1点ずつ指定する購入単位の方式名</summary>
    Public Const TicketListMethod As String = "個別"
    ''' <summary>
    ''' Rough seconds per submitted item. This and the next two constants are used only in
    ''' BuildItemsFromCombos, to weigh several formation items against one per-ticket list.
    ''' </summary>
    Private Const EstSecPerSubmission As Double = 5.0
    Private Const EstSecPerTicketSet As Double = 1.0
    Private Const EstSecTicketListBase As Double = 3.0
    ''' <summary>
    ''' Largest number of points BuildItemsFromCombos will put into one per-ticket (個別) item; larger
    ''' selections stay as formation items.
    ''' </summary>
    Private Const MaxTicketListPoints As Integer = 60

    ''' <summary>
    ''' The private constructor stops instantiation; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>馬単・3連単のように買い目の並び順が意味を持つ券種か</summary>
    Public Shared Function IsOrderedBetType(betType As String) As Boolean
        ' Only these two types keep combos in written order; every other multi-horse type is keyed
        ' by sorted numbers through SortedPair and SortedTriple.
        Return betType = "3連単" OrElse betType = "馬単"
    End Function

    ''' <summary>1点に必要な馬(枠)の数を返す (未対応の券種は 0)</summary>
    Public Shared Function HorsesPerTicket(betType As String) As Integer
        ' Callers treat 0 as unsupported: BuildItemsFromCombos rejects the type with a note,
        ' GroupCombosIntoFormations returns an empty list and ToFormationColumns returns Nothing.
        Select Case betType
            Case "単勝", "複勝"
                Return 1
            Case "枠連", "馬連", "ワイド", "馬単"
                Return 2
            Case "3連複", "3連単"
                Return 3
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>"1-2-3" 形式の買い目を馬番リストへ変換する</summary>
    Public Shared Function ParseComboNumbers(combo As String) As Integer()
        Dim nums As New List(Of Integer)()
        ' A null input becomes "", which splits to one empty part that fails TryParse and yields
        ' an empty array. Parts that are not numbers are silently dropped, so "3- x -7" gives {3,
        ' 7}; callers compare the length with HorsesPerTicket to catch malformed combos.
        For Each part In (If(combo, "")).Split("-"c)
            Dim v As Integer
            If Integer.TryParse(part.Trim(), v) Then nums.Add(v)
        Next
        Return nums.ToArray()
    End Function

    ''' <summary>円表記の文字列を 100円単位の整数へ正規化する (カンマは許容、100円未満・不正値は 0)</summary>
    Public Shared Function ParseAmountYen(s As String) As Integer
        Dim v As Integer
        ' Commas are removed before parsing and the value is truncated down to a multiple of 100.
        ' For example, "1,250" gives 1250 and then 1200, while "99" gives 0.
        If Integer.TryParse((If(s, "")).Replace(",", "").Trim(), v) Then
            If v < 100 Then Return 0
            Return (v \ 100) * 100
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Unlike ParseComboNumbers, a value that is not a number throws instead of being dropped, so
    ''' "1-2" fails here.
    ''' </summary>
    Public Shared Function ParseSingleUmaban(combo As String) As Integer
        Dim n As Integer
        If Integer.TryParse((If(combo, "")).Trim(), n) Then Return n
        Throw New Exception($"買い目「{combo}」が単一馬番として解釈できません。")
    End Function

    Public Shared Function ParsePairCombo(combo As String) As (Integer, Integer)
        ' Parts after the second are ignored, so "1-2-3" gives (1, 2), and the pair keeps its
        ' written order.
        Dim parts = (If(combo, "")).Split("-"c)
        If parts.Length < 2 Then Throw New Exception($"買い目「{combo}」を a-b 形式で解釈できません。")
        Dim a As Integer, b As Integer
        If Not Integer.TryParse(parts(0).Trim(), a) OrElse Not Integer.TryParse(parts(1).Trim(), b) Then
            Throw New Exception($"買い目「{combo}」の数値解析に失敗しました。")
        End If
        Return (a, b)
    End Function

    ''' <summary>3連複・3連単用</summary>
    Public Shared Function ParseTripleCombo(combo As String) As (Integer, Integer, Integer)
        ' Parts after the third are ignored and the numbers keep their written order; the method
        ' throws on fewer than three parts or on any part that is not a number.
        Dim parts = (If(combo, "")).Split("-"c)
        If parts.Length < 3 Then Throw New Exception($"買い目「{combo}」を a-b-c 形式で解釈できません。")
        Dim a As Integer, b As Integer, c As Integer
        If Not Integer.TryParse(parts(0).Trim(), a) OrElse Not Integer.TryParse(parts(1).Trim(), b) OrElse Not Integer.TryParse(parts(2).Trim(), c) Then
            Throw New Exception($"買い目「{combo}」の数値解析に失敗しました。")
        End If
        Return (a, b, c)
    End Function

    ''' <summary>
    ''' 指定された式別・方式・列入力から実際の買い目組み合わせ一覧を列挙する。
    ''' 入力が不正な場合はそこまでに列挙できた買い目を返す。
    ''' </summary>
    Public Shared Function EnumerateMethodCombos(betType As String, method As String, cols As List(Of List(Of Integer))) As List(Of String)
        ' res keeps first-seen order, and seen drops repeats. Because unordered types go through
        ' SortedPair or SortedTriple, "3-1" and "1-3" collapse into one ticket.
        Dim res As New List(Of String)()
        Dim seen As New HashSet(Of String)()
        ' An index error from a missing column or axis (for example ながし with only one list) is
        ' swallowed, and the combos added so far are returned. An unknown method, or a bet type
        ' with no matching case, returns whatever the Select reached, often an empty list. Callers
        ' detect a short result when comparing it with the expected set.
        Try
            Select Case method
                ' Pair types only: the single axis is paired with each opponent, so axis 3 with
                ' {1,5} gives "1-3" and "3-5".
                Case "ながし"
                    Dim axis = cols(0)(0)
                    For Each opp In cols(1)
                        AddUniqCombo(res, seen, SortedPair(axis, opp))
                    Next
                Case "1着ながし", "2着ながし", "3着ながし"
                    ' For 3連単 the axis is fixed at one position and the opponents fill the other
                    ' two. 1着ながし with axis 1 and {2,3,4} gives six triples, starting 1-2-3, 1-2-4,
                    ' 1-3-2. BuildOrderedTriples drops any triple that repeats the axis.
                    If betType = "3連単" Then
                        Dim axis = cols(0)(0)
                        Dim arr = cols(1)
                        Dim tlist As List(Of String)
                        Select Case method
                            Case "1着ながし" : tlist = BuildOrderedTriples({axis}, arr, arr)
                            Case "2着ながし" : tlist = BuildOrderedTriples(arr, {axis}, arr)
                            Case Else : tlist = BuildOrderedTriples(arr, arr, {axis}) ' 3着ながし
                        End Select
                        For Each s In tlist : AddUniqCombo(res, seen, s) : Next
                    Else
                        ' For 馬単, 1着ながし puts the axis first and every other method puts it second.
                        ' Axis 4 with {1,2} under 2着ながし gives "1-4" and "2-4".
                        Dim axis = cols(0)(0)
                        For Each opp In cols(1)
                            If method = "1着ながし" Then
                                AddUniqCombo(res, seen, $"{axis}-{opp}")
                            Else
                                AddUniqCombo(res, seen, $"{opp}-{axis}")
                            End If
                        Next
                    End If
                ' Two axes fill two fixed positions and the third column fills the remaining one.
                ' 1・2着ながし with 1, 2 and {3,4} gives 1-2-3 and 1-2-4.
                Case "1・2着ながし", "1・3着ながし", "2・3着ながし"
                    Dim xa = cols(0)(0)
                    Dim xb = cols(1)(0)
                    Dim arr = cols(2)
                    Dim tlist As List(Of String)
                    Select Case method
                        Case "1・2着ながし" : tlist = BuildOrderedTriples({xa}, {xb}, arr)
                        Case "1・3着ながし" : tlist = BuildOrderedTriples({xa}, arr, {xb})
                        Case Else : tlist = BuildOrderedTriples(arr, {xa}, {xb}) ' 2・3着ながし
                    End Select
                    For Each s In tlist : AddUniqCombo(res, seen, s) : Next
                Case "軸1頭ながし"
                    Dim axis = cols(0)(0)
                    Dim arr = cols(1)
                    ' Each unordered pair of opponents joins the axis. Axis 1 with {2,3,4} gives
                    ' C(3,2) = 3 tickets: 1-2-3, 1-2-4 and 1-3-4.
                    For i = 0 To arr.Count - 2
                        For j = i + 1 To arr.Count - 1
                            AddUniqCombo(res, seen, SortedTriple(axis, arr(i), arr(j)))
                        Next
                    Next
                Case "軸2頭ながし"
                    ' Both axes come from the first column, which must hold at least two numbers;
                    ' each opponent completes one sorted triple.
                    Dim a1 = cols(0)(0)
                    Dim a2 = cols(0)(1)
                    For Each bv In cols(1)
                        AddUniqCombo(res, seen, SortedTriple(a1, a2, bv))
                    Next
                Case "ボックス"
                    Dim nums = cols(0)
                    Select Case betType
                        Case "馬連", "ワイド", "枠連"
                            ' Every i<j pair gives C(n,2) tickets, so {1,2,3} gives 1-2, 1-3 and
                            ' 2-3.
                            For i = 0 To nums.Count - 2
                                For j = i + 1 To nums.Count - 1
                                    AddUniqCombo(res, seen, SortedPair(nums(i), nums(j)))
                                Next
                            Next
                        Case "馬単"
                            ' Every ordered pair of different numbers gives n(n-1) tickets, so
                            ' three horses give 6.
                            For Each f In nums
                                For Each g In nums
                                    If f <> g Then AddUniqCombo(res, seen, $"{f}-{g}")
                                Next
                            Next
                        Case "3連複"
                            ' Every i<j<k triple gives C(n,3) tickets, so four horses give 4.
                            For i = 0 To nums.Count - 3
                                For j = i + 1 To nums.Count - 2
                                    For k = j + 1 To nums.Count - 1
                                        AddUniqCombo(res, seen, SortedTriple(nums(i), nums(j), nums(k)))
                                    Next
                                Next
                            Next
                        Case "3連単"
                            ' A box of n horses gives n(n-1)(n-2) ordered triples, so four horses
                            ' give 24.
                            For Each s In BuildOrderedTriples(nums, nums, nums)
                                AddUniqCombo(res, seen, s)
                            Next
                        Case Else
                            ' Any other bet type, such as 単勝 or 複勝, turns each number into a
                            ' one-horse ticket.
                            For Each num In nums
                                AddUniqCombo(res, seen, num.ToString())
                            Next
                    End Select
                Case "フォーメーション"
                    Select Case betType
                        Case "単勝", "複勝"
                            For Each n In cols(0)
                                AddUniqCombo(res, seen, n.ToString())
                            Next
                        Case "馬連", "ワイド", "枠連"
                            For Each f In cols(0)
                                For Each g In cols(1)
                                    ' 枠連 keeps f = g because two horses can share a bracket, so
                                    ' "2-2" is valid. With {1,2} and {2,3}, 馬連 gives 1-2, 1-3 and
                                    ' 2-3, and 枠連 adds 2-2.
                                    If f <> g OrElse betType = "枠連" Then
                                        AddUniqCombo(res, seen, SortedPair(f, g))
                                    End If
                                Next
                            Next
                        Case "馬単"
                            For Each f In cols(0)
                                For Each g In cols(1)
                                    If f <> g Then
                                        AddUniqCombo(res, seen, $"{f}-{g}")
                                    End If
                                Next
                            Next
                        Case "3連複"
                            For Each f In cols(0)
                                For Each g In cols(1)
                                    For Each h In cols(2)
                                        ' Repeated numbers are skipped and overlapping columns
                                        ' collapse after sorting, so {1,2},{1,2},{3} gives 1-2-3
                                        ' only once.
                                        If f <> g AndAlso g <> h AndAlso f <> h Then
                                            AddUniqCombo(res, seen, SortedTriple(f, g, h))
                                        End If
                                    Next
                                Next
                            Next
                        Case "3連単"
                            For Each s In BuildOrderedTriples(cols(0), cols(1), cols(2))
                                AddUniqCombo(res, seen, s)
                            Next
                    End Select
            End Select
        Catch
        End Try
        Return res
    End Function

    Private Shared Sub AddUniqCombo(res As List(Of String), seen As HashSet(Of String), combo As String)
        ' HashSet.Add returns False for a repeat, so only the first occurrence enters res and the
        ' order stays stable.
        If seen.Add(combo) Then res.Add(combo)
    End Sub

    Private Shared Function SortedPair(a As Integer, b As Integer) As String
        ' The comparison is numeric, not textual, so (10, 9) gives "9-10". This canonical key is
        ' what lets unordered duplicates collapse.
        Return $"{Math.Min(a, b)}-{Math.Max(a, b)}"
    End Function

    Private Shared Function SortedTriple(a As Integer, b As Integer, c As Integer) As String
        ' Sorting a fresh array gives the canonical key, so (7, 2, 5) gives "2-5-7".
        Dim arr = {a, b, c}
        Array.Sort(arr)
        Return $"{arr(0)}-{arr(1)}-{arr(2)}"
    End Function

    Private Shared Function BuildOrderedTriples(c1 As IEnumerable(Of Integer), c2 As IEnumerable(Of Integer), c3 As IEnumerable(Of Integer)) As List(Of String)
        Dim res As New List(Of String)()
        Dim seen As New HashSet(Of String)()
        ' Null columns count as empty and repeats inside a column are removed first. A horse is
        ' never used twice in one triple, so {1},{1,2},{2,3} yields only "1-2-3".
        Dim l1 = If(c1, Enumerable.Empty(Of Integer)()).Distinct().ToList()
        Dim l2 = If(c2, Enumerable.Empty(Of Integer)()).Distinct().ToList()
        Dim l3 = If(c3, Enumerable.Empty(Of Integer)()).Distinct().ToList()
        For Each a In l1
            For Each b In l2
                If b = a Then Continue For
                For Each c In l3
                    If c = a OrElse c = b Then Continue For
                    AddUniqCombo(res, seen, $"{a}-{b}-{c}")
                Next
            Next
        Next
        Return res
    End Function

    ''' <summary>
    ''' ながし方式で、軸列に含まれる番号を最後の列 (相手) から取り除き、取り除いた番号を返す。
    ''' </summary>
    Public Shared Function NormalizeNagashiColumns(methodName As String, cols As List(Of List(Of Integer))) As List(Of Integer)
        Dim axis As New List(Of Integer)()
        ' Nothing is changed when there are fewer than two columns or the method name lacks ながし.
        If cols Is Nothing OrElse cols.Count < 2 Then Return axis
        If Not (If(methodName, "")).Contains("ながし") Then Return axis
        ' others is the caller's last list itself, so Remove edits cols in place. {{3},{1,3,5}}
        ' leaves cols(1) as {1,5} and returns {3}. Remove drops one occurrence per axis value.
        Dim others = cols(cols.Count - 1)
        For i = 0 To cols.Count - 2
            For Each v In cols(i)
                If others.Remove(v) Then axis.Add(v)
            Next
        Next
        Return axis
    End Function

    ''' <summary>カート1件から実際に購入すべき買い目の全列挙</summary>
    Public Shared Function ExpandCartItemCombos(item As PurchaseCartItem) As List(Of String)
        ' A ticket list is expanded with repeats removed, a method bet goes through
        ' EnumerateMethodCombos, and anything else is the single Combo string as stored.
        If item.IsTicketList Then Return item.FixedTickets.Distinct().ToList()
        If item.IsMethodBet Then Return EnumerateMethodCombos(item.BetType, item.Method, item.Columns)
        Return New List(Of String)() From {item.Combo}
    End Function

    ''' <summary>1件の点数</summary>
    Public Shared Function CartItemPoints(c As PurchaseCartItem) As Integer
        ' The floor of 1 means a method bet that expands to nothing still costs one point.
        If c.IsMethodBet OrElse c.IsTicketList Then Return Math.Max(1, ExpandCartItemCombos(c).Count)
        Return 1
    End Function

    ''' <summary>1件の小計 (点数 x 1点単価)</summary>
    Public Shared Function CartItemSubtotal(c As PurchaseCartItem) As Long
        ' The amount is widened to Long before multiplying; 200 yen per point over 6 points gives
        ' 1200.
        Return CLng(c.AmountYen) * CartItemPoints(c)
    End Function

    ''' <summary>1点毎のオッズ付きテキスト</summary>
    Public Shared Function BuildTicketLogText(item As PurchaseCartItem) As String
        ' Lists up to 500 tickets as "combo@odds" joined by " | ". Above that, or with no
        ' expansion, only Combo is returned, or "" when item is Nothing.
        If item IsNot Nothing AndAlso item.ExpandedTickets IsNot Nothing AndAlso item.ExpandedTickets.Count > 0 AndAlso
           item.ExpandedTickets.Count <= 500 Then
            Return String.Join(" | ", item.ExpandedTickets.Select(Function(t) t.Combo & "@" & t.Odds))
        End If
        Return If(item?.Combo, "")
    End Function

    ''' <summary>
    ''' 1件の購入単位を、ネット投票(IPAT)の1回あたりの上限 (IpatMaxPointsPerSubmission 点 /
    ''' IpatMaxYenPerSubmission 円) を超えないように分割する。
    ''' 分割後の買い目が元の買い目と完全に一致しない場合は、誤発注を避けるため例外とする。
    ''' </summary>
    Public Shared Function SplitCartItemForIpatLimits(item As PurchaseCartItem) As List(Of PurchaseCartItem)
        Dim result As New List(Of PurchaseCartItem)()
        If item Is Nothing Then Return result
        ' Ticket lists take the same path: within the limits they stay whole, over the yen limit
        ' only the amount is split. BuildItemsFromCombos builds them only up to MaxTicketListPoints
        ' tickets.
        Dim allCombos = ExpandCartItemCombos(item) ' 元の買い目集合
        ' Uses the same floor of 1 as CartItemPoints, so the limit checks agree with the displayed
        ' point count.
        Dim points = Math.Max(1, allCombos.Count)
        Dim total = CLng(item.AmountYen) * points
        ' 上限内なら分割せずそのまま
        If points <= IpatMaxPointsPerSubmission AndAlso total <= IpatMaxYenPerSubmission Then
            result.Add(item)
            Return result
        End If
        ' 点数は上限内だが金額が100万円を超える場合は、方式・列・買い目集合を変えず
        ' 金額だけを複数件に分割する
        If points <= IpatMaxPointsPerSubmission Then
            ' The per-item amount is capped at the largest multiple of 100 that fits the yen
            ' limit. For 10 points at 200,000 yen: 1,000,000 \ 10 \ 100 * 100 = 100,000, so two
            ' items of 100,000 are made.
            Dim perCardMax = CInt((IpatMaxYenPerSubmission \ points \ 100) * 100)
            If perCardMax < 100 Then Throw New Exception($"{points:N0}点は1点100円でも1回の上限({IpatMaxYenPerSubmission:N0}円)を超えます。点数を減らしてください。")
            Dim remaining = item.AmountYen
            While remaining > 0
                Dim share = Math.Min(perCardMax, remaining)
                ' Each amount part keeps the full method, columns and combo set; only AmountYen
                ' differs.
                result.Add(CloneCartItem(item, item.Method, item.Columns, share, allCombos))
                remaining -= share
            End While
            Return result
        End If
        ' 方式ベット以外は分割できないため、そのまま返す
        If Not item.IsMethodBet Then
            ' Items that are not method bets and exceed the point limit are returned as they are,
            ' unsplit.
            result.Add(item)
            Return result
        End If
        ' 1件あたりの最大点数 (1点の金額から逆算)
        Dim maxPoints = MaxPointsForAmount(item.AmountYen)
        ' maxPoints keeps each chunk under both limits. At 1,000 yen per point the yen limit
        ' allows 1000, capped to 255; at 10,000 yen it allows 100.
        Dim chunks As List(Of MethodChunk)
        If IsOrderedBetType(item.BetType) Then
            ' 順序を持つ券種 (馬単・3連単) は方式の列をフォーメーションへ正規化して列ごとに分割する
            chunks = BuildMethodChunks(item.BetType, item.Method, item.Columns, maxPoints)
        Else
            If item.Method = "ボックス" Then
                ' ボックスは先頭列の候補を区切ったフォーメーションへ分割する
                chunks = BuildUnorderedBoxChunks(item.BetType, item.Columns(0), maxPoints)
            Else
                ' 順序のない券種は買い目一覧をフォーメーションとして表せるまとまりにまとめる
                Dim groups = GroupCombosIntoFormations(item.BetType, allCombos, maxPoints)
                ' Unordered ながし and formation bets are regrouped from their enumerated combos
                ' rather than from their columns.
                chunks = (From c In groups Select New MethodChunk() With {.Method = "フォーメーション", .Columns = c}).ToList()
            End If
        End If
        ' Verification runs before any item is built, so a bad split throws without returning a
        ' partial list.
        VerifyChunksCoverExactly(item, allCombos, chunks)
        For Each ch In chunks
            Dim chunkCombos = EnumerateMethodCombos(item.BetType, ch.Method, ch.Columns)
            ' Each chunk keeps the original per-point amount. Its own combos filter
            ' ExpandedTickets down to that chunk's tickets.
            result.Add(CloneCartItem(item, ch.Method, ch.Columns, item.AmountYen, chunkCombos))
        Next
        Return result
    End Function

    ''' <summary>
    ''' A formation has one column per horse in a ticket.
    ''' </summary>
    Private Shared Function FormationColumnCount(betType As String) As Integer
        Return HorsesPerTicket(betType)
    End Function

    ''' <summary>1点の金額から、1回の購入で点数・金額の上限を超えずに買える最大点数を求める。</summary>
    Public Shared Function MaxPointsForAmount(amountYen As Integer) As Integer
        ' An amount under 100 is treated as 100. At 3,000 yen: 1,000,000 \ 3,000 = 333, so the
        ' result is min(255, 333) = 255. The floor of 1 keeps an amount over one million at 1.
        Dim maxByTotal As Long = IpatMaxYenPerSubmission \ Math.Max(100, amountYen) ' 1点あたりの最小金額(100円)を保つ
        Return CInt(Math.Min(CLng(IpatMaxPointsPerSubmission), Math.Max(1L, maxByTotal)))
    End Function

    ''' <summary>組み合わせ数 C(n,k)</summary>
    Private Shared Function Choose(n As Integer, k As Integer) As Long
        If k < 0 OrElse n < k Then Return 0
        Dim result As Long = 1
        For i = 1 To k
            ' Multiplying before dividing keeps each step exact. For C(5,2): 1*4\1 = 4, then 4*5\2
            ' = 10.
            result = result * (n - k + i) \ i ' 途中の積は常に割り切れる
        Next
        Return result
    End Function

    ''' <summary>順序のない券種のボックスを、先頭列の候補を区切ったフォーメーションの一覧へ分け、
    ''' 各まとまりの点数を maxPoints 以内に収める。</summary>
    Private Shared Function BuildUnorderedBoxChunks(betType As String, src As List(Of Integer), maxPoints As Integer) As List(Of MethodChunk)
        Dim rows As Integer = HorsesPerTicket(betType)
        Dim chunks As New List(Of MethodChunk)()
        Dim pool = If(src, New List(Of Integer)()).Distinct().OrderBy(Function(x) x).ToList()
        While pool.Count >= rows
            Dim take = 0
            ' The chunk whose first column is the first n horses of the sorted pool holds C(p,r) -
            ' C(p-n,r) tickets, and the largest n within maxPoints is taken. A 30-horse 馬連 box at
            ' maxPoints 255 takes n=10 (435 - 190 = 245), leaving 20 horses. Those 20 then fit in
            ' one chunk of 190.
            For n = 1 To pool.Count - rows + 1
                If Choose(pool.Count, rows) - Choose(pool.Count - n, rows) > maxPoints Then Exit For
                take = n
            Next
            If take = 0 Then Throw New Exception("これ以上分割できません。点数または金額を減らしてください。")
            Dim cols As New List(Of List(Of Integer)) From {pool.Take(take).ToList()}
            For i = 2 To rows
                ' Later columns keep the whole current pool, including the taken horses, so pairs
                ' inside the first n horses are not lost.
                cols.Add(pool.ToList()) ' 2列目以降は残りの全候補
            Next
            chunks.Add(New MethodChunk() With {.Method = "フォーメーション", .Columns = cols})
            pool = pool.Skip(take).ToList()
            ' More than 200 chunks throws instead of creating an unbounded number of submissions.
            If chunks.Count > 200 Then Throw New Exception("買い目が多すぎて自動分割できませんでした。点数を減らしてください。")
        End While
        Return chunks
    End Function

    ''' <summary>
    ''' 買い目一覧を、フォーメーションとして表せるまとまりごとの列の組に分ける。
    ''' 最後の1頭を除いた馬番が同じ買い目をまとめた後、点数が maxPoints を超えず
    ''' フォーメーションとして同じ買い目集合になるまとまり同士を結合する。
    ''' </summary>
    Public Shared Function GroupCombosIntoFormations(betType As String, combos As IEnumerable(Of String), maxPoints As Integer) As List(Of List(Of List(Of Integer)))
        Dim rows As Integer = HorsesPerTicket(betType)
        If rows = 0 Then Return New List(Of List(Of List(Of Integer)))()
        Dim list = If(combos, Enumerable.Empty(Of String)()).Distinct().ToList()
        If list.Count = 0 Then Return New List(Of List(Of List(Of Integer)))()
        ' 1頭の券種は馬番順に並べ、maxPoints 件ずつに区切る
        If rows = 1 Then
            ' One-horse types need no structure, so the sorted numbers are cut into slices of
            ' maxPoints; 300 horses at 255 give 255 and 45.
            Dim uniq = (From t In list Select ParseComboNumbers(t)(0)).Distinct().OrderBy(Function(x) x).ToList()
            Dim singles As New List(Of List(Of List(Of Integer)))()
            For i = 0 To uniq.Count - 1 Step Math.Max(1, maxPoints)
                Dim part = uniq.Skip(i).Take(Math.Max(1, maxPoints)).ToList()
                singles.Add(New List(Of List(Of Integer)) From {part})
            Next
            Return singles
        End If
        ' The numeric comparer keeps "2-…" before "10-…", so the groups below have ordered last
        ' columns.
        Dim sorted = list.OrderBy(Function(t) t, Comparer(Of String).Create(AddressOf CompareCombo)).ToList()
        ' 最後の1頭を除いた馬番が同じ買い目を1つのまとまりにする
        Dim groups As New List(Of (cols As List(Of List(Of Integer)), combos As List(Of String)))()
        ' Combos sharing everything but the last number form one group. 3連複 {1-2-5, 1-2-7, 1-3-5}
        ' gives the groups {1},{2},{5,7} and {1},{3},{5}.
        For Each grp In sorted.GroupBy(Function(t) String.Join("-", ParseComboNumbers(t).Take(rows - 1)))
            Dim members = grp.ToList()
            Dim axisNums = ParseComboNumbers(members(0)).Take(rows - 1).ToList()
            Dim cols As New List(Of List(Of Integer))()
            For Each v In axisNums
                cols.Add(New List(Of Integer) From {v})
            Next
            cols.Add(members.Select(Function(t) ParseComboNumbers(t)(rows - 1)).Distinct().OrderBy(Function(x) x).ToList())
            ' Each group must enumerate back to exactly its members; otherwise the combos cannot
            ' be shown as a formation and the method throws.
            If Not SameCombos(EnumerateMethodCombos(betType, "フォーメーション", cols), New HashSet(Of String)(members)) Then
                Throw New Exception($"{betType} の買い目 ( {String.Join(",", members)} ) を投票画面の形に変換できませんでした。")
            End If
            groups.Add((cols, members))
        Next
        ' 列ごとの和集合で買い目集合が変わらないまとまり同士を結合する (時間制限付き)
        Dim sw = Stopwatch.StartNew()
        Dim changed = True
        ' Repeated passes merge groups until a pass changes nothing or 1.5 seconds pass. Stopping
        ' early still leaves a valid list, just with more groups.
        While changed AndAlso sw.ElapsedMilliseconds < 1500
            changed = False
            Dim i As Integer = 0
            While i < groups.Count - 1 AndAlso sw.ElapsedMilliseconds < 1500
                Dim j As Integer = i + 1
                While j < groups.Count
                    Dim merged As Boolean = False
                    ' Merging the two groups from the earlier example gives {1},{2,3},{5,7}, which
                    ' also produces 1-3-7. That is 4 tickets instead of 3, so the union is
                    ' rejected.
                    If groups(i).combos.Count + groups(j).combos.Count <= maxPoints Then
                        Dim merge As New List(Of List(Of Integer))()
                        For c = 0 To rows - 1
                            merge.Add(groups(i).cols(c).Union(groups(j).cols(c)).Distinct().OrderBy(Function(x) x).ToList())
                        Next
                        Dim merged_combos = groups(i).combos.Concat(groups(j).combos).ToList()
                        If SameCombos(EnumerateMethodCombos(betType, "フォーメーション", merge), New HashSet(Of String)(merged_combos)) Then
                            groups(i) = (merge, merged_combos)
                            groups.RemoveAt(j)
                            merged = True : changed = True
                        End If
                    End If
                    ' After a merge, j stays put, because RemoveAt shifted the next group into
                    ' slot j and the grown group i is tried against it.
                    If Not merged Then j += 1
                End While
                i += 1
            End While
        End While
        Return (From g In groups Select g.cols).ToList()
    End Function

    ''' <summary>買い目を馬番の昇順で比較する</summary>
    Private Shared Function CompareCombo(a As String, b As String) As Integer
        ' Numbers are compared position by position, so "2-10" sorts before "10-2"; as text, "10"
        ' would come first.
        Dim pa = ParseComboNumbers(a), pb = ParseComboNumbers(b)
        For i = 0 To Math.Min(pa.Length, pb.Length) - 1
            If pa(i) <> pb(i) Then Return pa(i).CompareTo(pb(i))
        Next
        Return pa.Length.CompareTo(pb.Length)
    End Function

    ''' <summary>1件の方式ベットを最大点数以内のフォーメーションのまとまりへ分ける。</summary>
    Private Shared Function BuildMethodChunks(betType As String, method As String, cols As List(Of List(Of Integer)), maxPoints As Integer) As List(Of MethodChunk)
        Dim chunks As New List(Of MethodChunk)()
        Dim fcols = ToFormationColumns(betType, method, cols)
        ' Nothing back from ToFormationColumns means the method cannot be turned into formation
        ' columns, so splitting stops with a message to reduce points.
        If fcols Is Nothing Then Throw New Exception($"{betType} {method} は自動分割に対応していません。点数を減らして予約し直してください。")
        SplitFormationRecursive(betType, fcols, maxPoints, chunks, 0)
        Return chunks
    End Function

    ''' <summary>方式ベットの列をフォーメーション形式の列へ正規化する。</summary>
    Private Shared Function ToFormationColumns(betType As String, method As String, cols As List(Of List(Of Integer))) As List(Of List(Of Integer))
        Dim rows = FormationColumnCount(betType)
        If rows = 0 OrElse cols Is Nothing OrElse cols.Count = 0 Then Return Nothing
        Select Case method
            Case "フォーメーション"
                ' A formation must already have one column per horse; each list is copied so
                ' splitting never changes the caller's columns.
                If cols.Count <> rows Then Return Nothing
                Return (From c In cols Select c.ToList()).ToList()
            Case "ボックス"
                ' A box becomes one copy of its numbers per position; EnumerateMethodCombos drops
                ' repeated horses later.
                Dim src = cols(0).ToList()
                Dim result As New List(Of List(Of Integer))
                For i = 1 To rows
                    result.Add(src.ToList())
                Next
                Return result
            Case "ながし", "1着ながし", "2着ながし", "3着ながし", "1・2着ながし", "1・3着ながし", "2・3着ながし", "軸1頭ながし", "軸2頭ながし"
                ' The last column holds the opponents, and every earlier column is gathered as
                ' axes for 軸2頭ながし.
                Dim opponents = cols(cols.Count - 1).ToList()
                Dim axes As New List(Of Integer)
                For i = 0 To cols.Count - 2
                    axes.AddRange(cols(i))
                Next
                Dim result As New List(Of List(Of Integer))
                Select Case method
                    Case "1着ながし" ' 軸, 相手, 相手
                        result.Add(cols(0).ToList())
                        For i = 2 To rows
                            result.Add(opponents.ToList())
                        Next
                    Case "2着ながし"
                        ' 馬単 2着ながし has two positions, opponent then axis; 3連単 puts the axis in the
                        ' middle.
                        If rows = 2 Then ' 相手, 軸
                            result.Add(opponents.ToList())
                            result.Add(cols(0).ToList())
                        Else ' 相手, 軸, 相手
                            result.Add(opponents.ToList())
                            result.Add(cols(0).ToList())
                            result.Add(opponents.ToList())
                        End If
                    Case "3着ながし" ' 相手, 相手, 軸
                        result.Add(opponents.ToList())
                        result.Add(opponents.ToList())
                        result.Add(cols(0).ToList())
                    Case "1・2着ながし" ' 軸1, 軸2, 相手
                        result.Add(cols(0).ToList())
                        result.Add(cols(1).ToList())
                        result.Add(opponents.ToList())
                    Case "1・3着ながし" ' 軸1, 相手, 軸2
                        result.Add(cols(0).ToList())
                        result.Add(opponents.ToList())
                        result.Add(cols(1).ToList())
                    Case "2・3着ながし" ' 相手, 軸1, 軸2
                        result.Add(opponents.ToList())
                        result.Add(cols(0).ToList())
                        result.Add(cols(1).ToList())
                    Case "軸1頭ながし" ' 軸, 相手, 相手
                        result.Add(cols(0).ToList())
                        result.Add(opponents.ToList())
                        result.Add(opponents.ToList())
                    Case "軸2頭ながし" ' 軸1, 軸2, 相手
                        ' Both axes for 軸2頭ながし come from the first column, each in its own column.
                        result.Add(New List(Of Integer) From {axes(0)})
                        result.Add(New List(Of Integer) From {axes(1)})
                        result.Add(opponents.ToList())
                    Case Else
                        ' Plain ながし becomes axis then opponents, giving two columns.
                        result.Add(cols(0).ToList())
                        result.Add(opponents.ToList())
                End Select
                ' A layout that does not match the type's column count, such as 3着ながし for 馬単,
                ' gives Nothing.
                If result.Count <> rows Then Return Nothing
                Return result
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>フォーメーションの列を、点数が maxPoints を超えないまとまりへ分ける。
    ''' 上限を超える場合は候補の最も多い列を2つに分けて再帰的に処理する。</summary>
    Private Shared Sub SplitFormationRecursive(betType As String, cols As List(Of List(Of Integer)), maxPoints As Integer, outList As List(Of MethodChunk), depth As Integer)
        ' An empty column yields no tickets, so that branch adds nothing.
        If (cols.Any(Function(c) c Is Nothing OrElse c.Count = 0)) Then Return
        ' Points are counted through the same enumeration as everywhere else, so repeated or
        ' overlapping horses are already removed.
        Dim count = EnumerateMethodCombos(betType, "フォーメーション", cols).Count
        If count = 0 Then Return
        If count <= maxPoints Then
            outList.Add(New MethodChunk() With {.Method = "フォーメーション", .Columns = (From c In cols Select c.ToList()).ToList()})
            Return
        End If
        ' This check comes only after a too-large count, so a branch that already fits is accepted
        ' at any depth.
        If depth >= 16 OrElse outList.Count > 200 Then Throw New Exception("買い目が多すぎて自動分割できませんでした。点数を減らしてください。")
        ' 候補の最も多い列を前半と後半の2つに分ける
        Dim target = -1
        ' The column with the most numbers is split, and ties go to the earliest column. Columns
        ' of one number cannot be split, and if all are single it throws.
        For i = 0 To cols.Count - 1
            If cols(i).Count > 1 Then
                If target < 0 OrElse cols(i).Count > cols(target).Count Then target = i
            End If
        Next
        If target < 0 Then Throw New Exception("これ以上分割できません。点数または金額を減らしてください。")
        Dim splitCol = cols(target)
        ' The first half gets count \ 2, at least 1, so {1,2,3,4,5} splits into {1,2} and {3,4,5}.
        Dim half = Math.Max(1, splitCol.Count \ 2)
        Dim firstHalf = splitCol.Take(half).ToList()
        Dim secondHalf = splitCol.Skip(half).ToList()
        Dim isOrdered = IsOrderedBetType(betType)
        Dim firstCols As New List(Of List(Of Integer))
        For i = 0 To cols.Count - 1
            firstCols.Add(If(i = target, firstHalf.ToList(), cols(i).ToList()))
        Next
        ' The halves split the target column, so for ordered types the two branches never share a
        ' ticket: they differ in that position.
        SplitFormationRecursive(betType, firstCols, maxPoints, outList, depth + 1)
        Dim secondCols As New List(Of List(Of Integer))
        ' For unordered types, dropping the first-half numbers from the other columns stops the
        ' second branch from producing combos that contain them. VerifyChunksCoverExactly checks
        ' whether both branches together match the original.
        For i = 0 To cols.Count - 1
            If i = target Then
                secondCols.Add(secondHalf.ToList())
            ElseIf isOrdered Then
                ' 順序を持つ券種は他の列をそのまま使う
                secondCols.Add(cols(i).ToList())
            Else
                ' 順序のない券種は前半で使った番号を他の列から除き、重複を避ける
                secondCols.Add(cols(i).Where(Function(v) Not firstHalf.Contains(v)).ToList())
            End If
        Next
        SplitFormationRecursive(betType, secondCols, maxPoints, outList, depth + 1)
    End Sub

    ''' <summary>
    ''' 分割後の買い目が元の買い目と完全に一致するかを検証する。
    ''' 重複・欠落・余分のいずれかがあれば、誤発注を避けるため例外とする。
    ''' </summary>
    Private Shared Sub VerifyChunksCoverExactly(item As PurchaseCartItem, original As List(Of String), chunks As List(Of MethodChunk))
        ' Zero chunks is treated as failure, not as an empty purchase.
        If chunks Is Nothing OrElse chunks.Count = 0 Then Throw New Exception($"{item.BetType} {item.Method}: 買い目を分割できませんでした。")
        Dim chunkSet As New HashSet(Of String)()
        Dim dupCount As Integer = 0
        ' Repeats are counted across chunks, since each chunk's own enumeration is already unique;
        ' one ticket in two chunks would be bought twice.
        For Each ch In chunks
            For Each c In EnumerateMethodCombos(item.BetType, ch.Method, ch.Columns)
                If Not chunkSet.Add(c) Then dupCount += 1
            Next
        Next
        Dim origSet As New HashSet(Of String)(original)
        ' Missing means original combos that no chunk produces; extra means chunk combos that were
        ' not in the original.
        Dim missing = origSet.Where(Function(c) Not chunkSet.Contains(c)).Count()
        Dim extra = chunkSet.Where(Function(c) Not origSet.Contains(c)).Count()
        If dupCount > 0 OrElse missing > 0 OrElse extra > 0 Then
            Throw New Exception($"{item.BetType} {item.Method}（{origSet.Count:N0}点）を1回{IpatMaxPointsPerSubmission}点以内へ" &
                                 "自動分割できませんでした。" & Environment.NewLine &
                                 $"（分割案の検証: 重複{dupCount}件 / 欠落{missing}件 / 余分{extra}件）" & Environment.NewLine &
                                 "誤発注を避けるため中止しました。点数を減らして予約し直してください。")
        End If
    End Sub

    ''' <summary>元の件をもとに、方式・列・金額を差し替えた新しい購入単位を作る</summary>
    Private Shared Function CloneCartItem(src As PurchaseCartItem, method As String, cols As List(Of List(Of Integer)), amountYen As Integer, combos As List(Of String)) As PurchaseCartItem
        ' Columns are deep-copied so later changes to the source do not reach the clone.
        Dim colsClone As List(Of List(Of Integer)) = If(cols Is Nothing, Nothing, (From c In cols Select c.ToList()).ToList())
        Dim comboText = src.Combo
        If colsClone IsNot Nothing AndAlso colsClone.Count > 0 Then
            ' Combo becomes the column text, with commas within a column and "|" between columns,
            ' such as "1,2|3,4,5".
            comboText = String.Join("|", colsClone.Select(Function(c) String.Join(",", c)))
        End If
        Dim expanded As List(Of PurchaseTicketOdds) = Nothing
        If src.ExpandedTickets IsNot Nothing AndAlso combos IsNot Nothing Then
            ' Only odds entries for this clone's combos are kept, so each split item shows just
            ' its own tickets.
            expanded = src.ExpandedTickets.Where(Function(t) combos.Contains(t.Combo)).ToList()
        End If
        Return New PurchaseCartItem() With {
            .BetType = src.BetType, .Method = method, .Columns = colsClone, .Combo = comboText,
            .AmountYen = amountYen, .RaceLabel = src.RaceLabel, .PlaceText = src.PlaceText,
            .RaceNoText = src.RaceNoText, .ExpandedTickets = expanded,
            .FixedTickets = If(src.FixedTickets Is Nothing, Nothing, src.FixedTickets.ToList())}
    End Function

    ''' <summary>選択された買い目一覧を、1点・ボックス・フォーメーション・個別の購入単位へまとめる。
    ''' 変換結果が元の買い目と一致しない場合は、誤発注を避けるため例外とする。</summary>
    Public Shared Function BuildItemsFromCombos(betType As String, combos As IEnumerable(Of String), amountYen As Integer, placeText As String, raceNoText As String, raceLabel As String, oddsByCombo As IDictionary(Of String, String), notes As List(Of String)) As List(Of PurchaseCartItem)
        Dim result As New List(Of PurchaseCartItem)()
        ' Without a caller list, notes go to a local list that is then discarded.
        If notes Is Nothing Then notes = New List(Of String)()
        Dim rows = HorsesPerTicket(betType)
        If rows = 0 Then
            notes.Add($"券種「{betType}」は購入に対応していません。")
            Return result
        End If
        ' Amounts must be whole hundreds and at least 100, so 250 is refused rather than rounded
        ' as ParseAmountYen would do.
        If amountYen < 100 OrElse (amountYen Mod 100) <> 0 Then
            notes.Add($"1点の金額 {amountYen}円 は100円単位ではないため購入しません。")
            Return result
        End If
        Dim isOrdered = IsOrderedBetType(betType)
        Dim points As New List(Of String)()
        Dim dupStraight As New List(Of String)()
        Dim seenStraight As New HashSet(Of String)()
        For Each c In If(combos, Enumerable.Empty(Of String)())
            Dim nums = ParseComboNumbers(c)
            ' Combos with the wrong count of numbers, or any number of 0 or below, are skipped
            ' with a note.
            If nums.Length <> rows OrElse nums.Any(Function(v) v <= 0) Then
                notes.Add($"買い目「{c}」は{betType}の形ではないため除外しました。")
                Continue For
            End If
            ' A repeated number is allowed only as a 枠連 pair such as "3-3". Those are kept apart
            ' and bought as separate single tickets.
            If nums.Distinct().Count() <> rows Then
                ' 枠連の「A-A」のような同じ番号の買い目は1点ずつ購入する
                If betType = "枠連" AndAlso rows = 2 Then
                    Dim dupCombo = $"{nums(0)}-{nums(1)}"
                    If seenStraight.Add(dupCombo) Then dupStraight.Add(dupCombo)
                Else
                    notes.Add($"買い目「{c}」に同じ番号が含まれるため除外しました。")
                End If
                Continue For
            End If
            ' Unordered multi-horse types are keyed sorted, so "5-2" and "2-5" count once; ordered
            ' and one-horse types keep their order.
            Dim key As String = If(Not isOrdered AndAlso rows <> 1, String.Join("-", nums.OrderBy(Function(v) v)), String.Join("-", nums))
            If seenStraight.Add(key) Then points.Add(key)
        Next
        ' When every combo was rejected, the result is empty and notes explains why.
        If points.Count = 0 AndAlso dupStraight.Count = 0 Then Return result
        ' remainingSet is the exact ticket set the final check expects; 枠連 same-number pairs are
        ' added below.
        Dim remainingSet As New HashSet(Of String)(points)
        If points.Count <> 0 Then
            ' 1点なら1件、1頭の券種はフォーメーション1件
            If points.Count = 1 Then
                result.Add(NewItem(betType, "", Nothing, points(0), amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
            ElseIf rows = 1 Then
                ' Several one-horse tickets become one formation with a single column of sorted
                ' numbers.
                Dim uniq = (From v In points Select ParseComboNumbers(v)(0)).Distinct().OrderBy(Function(v) v).ToList()
                result.Add(NewItem(betType, "フォーメーション", New List(Of List(Of Integer)) From {uniq}, "", amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
            Else
                ' 全買い目に現れる番号の一覧
                Dim listPool = (From c In points Select ParseComboNumbers(c)).SelectMany(Function(v) v).Distinct().OrderBy(Function(v) v).ToList()
                Dim diagCols As New List(Of List(Of Integer)) From {listPool} ' ボックスとして表す場合の列
                Dim formCols As New List(Of List(Of Integer)) ' 位置ごとの候補を並べたフォーメーション
                For i = 0 To rows - 1
                    Dim ii = i
                    formCols.Add((From c In points Select ParseComboNumbers(c)(ii)).Distinct().OrderBy(Function(v) v).ToList())
                Next
                ' 順序のない券種では、すべての買い目に含まれる番号を軸としたながし形式を試す
                Dim nagashiCols As List(Of List(Of Integer)) = Nothing
                If Not isOrdered Then
                    ' Axes are the numbers found in every combo. 馬連 {1-5, 2-5, 5-7} has axis {5},
                    ' giving {5},{1,2,7}.
                    Dim axis = listPool.Where(Function(x) points.All(Function(p) ParseComboNumbers(p).Contains(x))).ToList()
                    If axis.Count >= 1 AndAlso axis.Count < rows Then
                        Dim others = listPool.Where(Function(x) Not axis.Contains(x)).ToList()
                        nagashiCols = New List(Of List(Of Integer))
                        For Each a In axis : nagashiCols.Add(New List(Of Integer) From {a}) : Next
                        While nagashiCols.Count < rows
                            nagashiCols.Add(others.ToList()) ' 残りの列は相手の候補
                        End While
                    End If
                End If
                ' The shapes are tried in order: box, position formation, then the axis layout.
                ' For {1-5, 2-5, 5-7}, the position formation {1,2,5},{5,7} gives 5 tickets, so
                ' only the axis layout matches.
                If SameCombos(EnumerateMethodCombos(betType, "ボックス", diagCols), remainingSet) Then
                    result.Add(NewItem(betType, "ボックス", diagCols, "", amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
                ElseIf SameCombos(EnumerateMethodCombos(betType, "フォーメーション", formCols), remainingSet) Then
                    result.Add(NewItem(betType, "フォーメーション", formCols, "", amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
                ElseIf nagashiCols IsNot Nothing AndAlso SameCombos(EnumerateMethodCombos(betType, "フォーメーション", nagashiCols), remainingSet) Then
                    result.Add(NewItem(betType, "フォーメーション", nagashiCols, "", amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
                Else
                    ' 1件にまとめられないときは、フォーメーションとして表せるまとまりへ分ける
                    Dim fGroups As List(Of List(Of List(Of Integer))) = GroupCombosIntoFormations(betType, points, MaxPointsForAmount(amountYen))
                    Dim fChunkCost As Double = EstSecPerSubmission * fGroups.Count
                    Dim tlFallback As Double = EstSecTicketListBase + EstSecPerTicketSet * points.Count
                    ' A 3連単 selection of 10 points in 3 groups costs 15 seconds as formations but
                    ' 13 as a list, so one list is used. 20 points in 4 groups costs 20 against
                    ' 23, so formations stay.
                    If (betType = "3連複" OrElse betType = "3連単") AndAlso fGroups.Count > 1 AndAlso points.Count <= MaxTicketListPoints AndAlso tlFallback < fChunkCost Then
                        ' 3連複/3連単で分割件数が多い場合は、買い目を1点ずつ指定する1件にする
                        Dim t As New PurchaseCartItem() With {.BetType = betType, .Method = TicketListMethod}
                        ' Tickets are sorted numerically and Combo lists them separated by commas;
                        ' missing odds are stored as "".
                        t.FixedTickets = points.OrderBy(Function(v) v, Comparer(Of String).Create(AddressOf CompareCombo)).ToList()
                        t.AmountYen = amountYen : t.RaceLabel = raceLabel : t.PlaceText = placeText : t.RaceNoText = raceNoText
                        t.Combo = String.Join(",", t.FixedTickets)
                        t.ExpandedTickets = t.FixedTickets.Select(Function(x)
                                                                      Dim odds As String = ""
                                                                      If oddsByCombo IsNot Nothing Then oddsByCombo.TryGetValue(x, odds)
                                                                      Return New PurchaseTicketOdds() With {.Combo = x, .Odds = If(odds, "")}
                                                                  End Function).ToList()
                        result.Add(t)
                    Else
                        For Each g In fGroups
                            result.Add(NewItem(betType, "フォーメーション", g, "", amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
                        Next
                    End If
                End If
            End If
        End If
        ' Each 枠連 same-number pair becomes its own single-ticket item and joins the expected set.
        For Each s In dupStraight
            result.Add(NewItem(betType, "", Nothing, s, amountYen, placeText, raceNoText, raceLabel, oddsByCombo))
            remainingSet.Add(s)
        Next
        ' Every built item is re-expanded, and any ticket repeated across items is counted.
        Dim expanded As New HashSet(Of String)(), dupCount As Integer = 0
        For Each item In result
            For Each c In ExpandCartItemCombos(item)
                If Not expanded.Add(c) Then dupCount += 1
            Next
        Next
        ' Any repeat, or any difference from the expected set, throws, so a mismatched conversion
        ' is never returned for purchase.
        If dupCount > 0 OrElse Not expanded.SetEquals(remainingSet) Then
            Throw New Exception($"{betType} の買い目の変換結果が一致しませんでした ( 重複{dupCount}件 / " &
                                $"元{remainingSet.Count}点 / 変換後{expanded.Count}点 )。誤発注を避けるため購入しません。")
        End If
        Return result
    End Function

    Private Shared Function SameCombos(list As List(Of String), target As HashSet(Of String)) As Boolean
        ' The count check rejects lists holding repeats or extra entries, which SetEquals alone
        ' would not catch.
        If list Is Nothing OrElse list.Count <> target.Count Then Return False
        Return target.SetEquals(list)
    End Function

    Private Shared Function NewItem(betType As String, method As String, cols As List(Of List(Of Integer)), combo As String, amountYen As Integer, placeText As String, raceNoText As String, raceLabel As String, oddsByCombo As IDictionary(Of String, String)) As PurchaseCartItem
        Dim item As New PurchaseCartItem() With {.BetType = betType, .Method = method, .Columns = If(cols Is Nothing, Nothing, (From c In cols Select c.ToList()).ToList()),
                                                 .AmountYen = amountYen, .RaceLabel = raceLabel, .PlaceText = placeText, .RaceNoText = raceNoText}
        ' Method bets, as PurchaseCartItem decides, get column text as Combo. Anything else has
        ' Method cleared and uses the given combo.
        If item.IsMethodBet Then
            item.Combo = String.Join("|", item.Columns.Select(Function(c) String.Join(",", c)))
        Else
            item.Method = "" : item.Combo = combo
        End If
        ' Odds are looked up by the expanded combo string, so the keys in oddsByCombo must use the
        ' same form; misses give "".
        item.ExpandedTickets = ExpandCartItemCombos(item).Select(Function(t)
                                                                     Dim odds As String = ""
                                                                     If oddsByCombo IsNot Nothing Then oddsByCombo.TryGetValue(t, odds)
                                                                     Return New PurchaseTicketOdds() With {.Combo = t, .Odds = If(odds, "")}
                                                                 End Function).ToList()
        Return item
    End Function

    ''' <summary>
    ''' Pairs a method name with its columns as one proposed piece of a split before it becomes a
    ''' cart item.
    ''' </summary>
    Private Class MethodChunk
        Public Property Method As String = ""
        Public Property Columns As New List(Of List(Of Integer))()
    End Class

End Class
