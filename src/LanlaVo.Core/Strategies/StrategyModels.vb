' Defines the data model of one purchase strategy as it binds from JSON: race conditions, horse
' sets, a ticket structure, post-assembly limits and state flags. Enabled and Test are the stored
' form of the three-way Mode, while FilePath and FileId are runtime-only. Normalize repairs fields
' that deserialization left null or untrimmed. StrategyJson.Parse calls Normalize, and Clone goes
' through Parse, so clones also come back normalized.
Imports System.Text.Json.Serialization

Namespace Strategies

    ''' <summary>買い方のON/OFF状態。Enabled と Test の2つの真偽値から導出</summary>
    Public Enum StrategyMode
        ''' <summary>除外(OFF)。Enabled=false かつ Test=false</summary>
        Off
        ''' <summary>テスト。Enabled=false かつ Test=true</summary>
        Test
        ''' <summary>買う(ON)。Enabled=true(Testに関わらず)</summary>
        Buy
    End Enum

    ''' <summary>条件1件。Field / Op / Value(文字列)</summary>
    Public NotInheritable Class StrategyCondition
        ''' <summary>
        ''' Value is a string even for numeric or yes/no conditions because StrategyJson.Parse
        ''' converts JSON numbers and booleans to text before binding.
        ''' </summary>
        Public Property Field As String = ""
        Public Property Op As String = ""
        Public Property Value As String = ""
    End Class

    ''' <summary>軸候補 or 紐候補のレース内馬集合</summary>
    Public NotInheritable Class StrategyHorseSet
        Public Property Id As String = ""
        ''' <summary>
        ''' "all" applies only when the key is missing. An explicit null becomes "" after Normalize,
        ''' not "all".
        ''' </summary>
        Public Property Selector As String = "all"
        ''' <summary>
        ''' A null list from JSON is replaced by an empty one in Normalize, and the same happens for
        ''' Umabans.
        ''' </summary>
        Public Property Ranks As New List(Of Integer)
        Public Property RankBase As String = ""
        Public Property Umabans As New List(Of Integer)
        Public Property Filter As New List(Of StrategyCondition)
        Public Property SortBy As String = ""
        Public Property SortDesc As Boolean
        Public Property Take As Integer
    End Class

    ''' <summary>構造定義</summary>
    Public NotInheritable Class StrategyTicket
        ''' <summary>
        ''' These defaults apply only to missing keys. An explicit null BetType or Structure becomes
        ''' "" in Normalize.
        ''' </summary>
        Public Property BetType As String = "3連複"
        Public Property [Structure] As String = "box"
        Public Property Columns As New List(Of String)
        Public Property FixedPatterns As New List(Of String)
    End Class

    ''' <summary>組み立て後の最終候補に掛ける事後フィルタ</summary>
    Public NotInheritable Class StrategyPostFilters
        ''' <summary>
        ''' Each limit is 0 when its key is missing.
        ''' </summary>
        Public Property MinOdds As Double
        Public Property MaxOdds As Double
        Public Property MaxPoints As Integer
        Public Property MaxTotalYen As Integer
    End Class

    ''' <summary>買い方(ファイル1つ=1個)</summary>
    Public NotInheritable Class PurchaseStrategy

        ' --- JSONスキーマに持つフィールド ---

        Public Property Name As String = ""
        Public Property Summary As String = ""
        Public Property Notes As New List(Of String)
        ''' <summary>
        ''' AmountYen is 100 when the key is missing.
        ''' </summary>
        Public Property AmountYen As Integer = 100
        Public Property RaceFilters As New List(Of StrategyCondition)
        Public Property HorseSets As New List(Of StrategyHorseSet)
        ''' <summary>
        ''' An explicit null in JSON would leave Ticket or PostFilters as Nothing. Normalize
        ''' replaces them with fresh default instances.
        ''' </summary>
        Public Property Ticket As StrategyTicket = New StrategyTicket()
        Public Property PostFilters As StrategyPostFilters = New StrategyPostFilters()

        ''' <summary>ON/OFF</summary>
        Public Property Enabled As Boolean

        ''' <summary>テストモード(任意JSONキー・省略時はfalse)</summary>
        Public Property Test As Boolean

        ''' <summary>作成日時</summary>
        Public Property CreatedAt As DateTime

        ''' <summary>買い方の自由記述メモ</summary>
        Public Property SourceText As String = ""

        ' --- 管理用(JSONには保存しない) ---

        ''' <summary>保存先フルパス(読込/保存時だけ使う・JSONには保存しない)</summary>
        <JsonIgnore> Public Property FilePath As String = ""

        ''' <summary>識別ID(拡張子を除いたファイル名)</summary>
        <JsonIgnore> Public ReadOnly Property FileId As String
            Get
                ' The result is "" when FilePath is empty. For example, "strategies/foo.json"
                ' gives "foo".
                Return If(FilePath <> "", IO.Path.GetFileNameWithoutExtension(FilePath), "")
            End Get
        End Property

        ''' <summary>EnabledとTestの組み合わせから導出する3状態(保存実体はこの2つの真偽値)</summary>
        <JsonIgnore> Public Property Mode As StrategyMode
            Get
                ' Enabled wins, so a file with Enabled=true and Test=true reads as Buy.
                If Enabled Then Return StrategyMode.Buy
                If Test Then Return StrategyMode.Test
                Return StrategyMode.Off
            End Get
            Set(value As StrategyMode)
                ' The setter writes both flags, so at most one is true. Buy sets (True, False),
                ' Test sets (False, True) and Off sets (False, False).
                Enabled = (value = StrategyMode.Buy)
                Test = (value = StrategyMode.Test)
            End Set
        End Property

        ''' <summary>空/nullフィールドを正規化する</summary>
        Public Sub Normalize()
            ' 不整合: Enabled=true なら Test は false に丸める
            If Enabled Then Test = False
            ' Only Name is trimmed. Summary and SourceText are just null-guarded, so their
            ' surrounding whitespace is kept.
            Name = If(Name, "").Trim()
            Summary = If(Summary, "")
            SourceText = If(SourceText, "")
            ' Null, empty and whitespace-only notes are dropped, and the notes that remain are not
            ' trimmed.
            Notes = If(Notes, New List(Of String)).Where(Function(n) Not String.IsNullOrWhiteSpace(n)).ToList()
            RaceFilters = CleanConditions(RaceFilters)
            ' Null horse sets are removed first so that the loop below can safely dereference h.
            HorseSets = If(HorseSets, New List(Of StrategyHorseSet)).Where(Function(h) h IsNot Nothing).ToList()
            For Each h In HorseSets
                h.Id = If(h.Id, "").Trim()
                h.Selector = If(h.Selector, "").Trim()
                h.Ranks = If(h.Ranks, New List(Of Integer))
                h.RankBase = If(h.RankBase, "").Trim()
                h.Umabans = If(h.Umabans, New List(Of Integer))
                h.Filter = CleanConditions(h.Filter)
                h.SortBy = If(h.SortBy, "").Trim()
            Next
            Ticket = If(Ticket, New StrategyTicket())
            Ticket.BetType = If(Ticket.BetType, "").Trim()
            Ticket.Structure = If(Ticket.Structure, "").Trim()
            ' Blank columns are kept as "" so the column count and positions stay the same. Fixed
            ' patterns, on the line below, drop blanks after trimming.
            Ticket.Columns = If(Ticket.Columns, New List(Of String)).Select(Function(c) (If(c, "")).Trim()).ToList()
            Ticket.FixedPatterns = If(Ticket.FixedPatterns, New List(Of String)).Select(Function(c) (If(c, "")).Trim()).Where(Function(c) c <> "").ToList()
            PostFilters = If(PostFilters, New StrategyPostFilters())
        End Sub

        Private Shared Function CleanConditions(list As List(Of StrategyCondition)) As List(Of StrategyCondition)
            ' A new list is returned, but the condition objects in it are the same instances,
            ' edited in place. For example, [null, {field:" odds "}] gives one condition with
            ' Field "odds", Op "" and Value "".
            Dim out = If(list, New List(Of StrategyCondition)).Where(Function(c) c IsNot Nothing).ToList()
            For Each c In out
                c.Field = If(c.Field, "").Trim()
                c.Op = If(c.Op, "").Trim()
                c.Value = If(c.Value, "").Trim()
            Next
            Return out
        End Function

        ''' <summary>検証用のディープコピー(シリアライズ往復)。FilePathはJSON化対象外のため引き継ぐ</summary>
        Public Function Clone() As PurchaseStrategy
            ' The copy is made by round-tripping through indented JSON and Parse. FilePath is
            ' copied by hand because JsonIgnore keeps it out of the JSON.
            Dim c = StrategyJson.Parse(StrategyJson.ToJson(Me))
            c.FilePath = FilePath
            Return c
        End Function

    End Class

End Namespace
