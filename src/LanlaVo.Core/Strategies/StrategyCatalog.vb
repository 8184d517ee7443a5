' Holds the fixed vocabulary for betting-strategy conditions: the race/odds fields, the per-horse
' fields, and the operators, selectors, ticket structures and bet-type names. Three kinds of code
' use these lists. BuildCatalogText turns them into a Markdown-style key list that ends with the
' unsupported conditions. JsonSchema puts the same lists in as enums of a JSON Schema string.
' FindRaceField, FindHorseField and LabelOf map keys back to fields and display labels. Numbered
' odds keys such as odds.win.fav3 or odds.umaren.rank12 match one pattern entry by regex, and
' LabelOf puts the number into that entry's label. StrategyTicketResult holds one ticket
' combination with its odds and popularity.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports LanlaVo.Core.Models

Namespace Strategies

    ''' <summary>
    ''' 「レース条件を書くときに使える項目」を集めた台帳（カタログ）。<br/>
    ''' AI にわたすレース条件の書き方の説明や、項目の検索、条件式の名前を日本語にするときに使う。<br/>
    ''' レース情報の項目を増やしたら、ここにも足しておく。
    ''' </summary>
    Public Module StrategyCatalog

        ''' <summary>
        ''' These strings become the betType enum in JsonSchema. Each one is written into the schema
        ''' inside quotes with no escaping, so none may contain a quote or a backslash.
        ''' </summary>
        Public ReadOnly BetTypeNames As IReadOnlyList(Of String) =
            {"単勝", "複勝", "枠連", "馬連", "馬単", "ワイド", "3連複", "3連単"}

        ''' <summary>
        ''' These become the structure enum in JsonSchema; StructureDisplay has a Japanese label for
        ''' each one.
        ''' </summary>
        Public ReadOnly Structures As IReadOnlyList(Of String) =
            {"single", "box", "formation", "nagashi", "fixedPatterns"}

        ''' <summary>
        ''' These become the selector enum of each horseSets item in JsonSchema.
        ''' </summary>
        Public ReadOnly Selectors As IReadOnlyList(Of String) =
            {"popularity", "umaban", "filter", "all"}

        ''' <summary>odds.{券種}.rankN の券種の名前（→ BetType）。</summary>
        Public ReadOnly OddsTypeNames As IReadOnlyDictionary(Of String, BetType) =
            New Dictionary(Of String, BetType) From {
                {"wakuren", BetType.BracketQuinella},
                {"umaren", BetType.Quinella},
                {"wide", BetType.Wide},
                {"umatan", BetType.Exacta},
                {"trio", BetType.Trio},
                {"trifecta", BetType.Trifecta}}

        ''' <summary>
        ''' These become the op enum of every predicate in JsonSchema; OpDisplay maps each one to a
        ''' display symbol or phrase.
        ''' </summary>
        Public ReadOnly Ops As IReadOnlyList(Of String) =
            {"==", "!=", "<", "<=", ">", ">=", "in", "notin", "contains", "notcontains"}

        ''' <summary>
        ''' These are the category values passed as the first argument of each StrategyField.
        ''' </summary>
        Private Const CatRace As String = "レース"
        Private Const CatOdds As String = "オッズ"
        Private Const CatHorse As String = "馬"

        ''' <summary>レース・オッズの項目の一覧。</summary>
        Public ReadOnly RaceFields As IReadOnlyList(Of StrategyField) = BuildRaceFields()

        ''' <summary>
        ''' Module fields are initialized in the order they are written. This runs while RaceFields
        ''' is being set, before RankKeyRe, FavKeyRe and HorseFields further down, so it must not
        ''' use any of them.
        ''' </summary>
        Private Function BuildRaceFields() As IReadOnlyList(Of StrategyField)
            ' The first block is the fixed race and win-odds keys. odds.win.favN stands for every
            ' odds.win.fav1 to fav99 key, which FindRaceField matches through FavKeyRe.
            Dim list As New List(Of StrategyField) From {
                New StrategyField(CatRace, "race.place", "競馬場", "文字列", "札幌/函館/福島/新潟/東京/中山/中京/京都/阪神/小倉"),
                New StrategyField(CatRace, "race.raceNo", "レース番号", "数値", "1〜12"),
                New StrategyField(CatRace, "race.weekday", "曜日", "文字列", "月/火/水/木/金/土/日"),
                New StrategyField(CatRace, "race.startTime", "発走時刻", "文字列", "hh:mm（例 15:40）。< や >= で前後を比べられる"),
                New StrategyField(CatRace, "race.name", "レース名", "文字列", "例: ジャパンカップ / 3歳以上1勝クラス。contains で部分一致"),
                New StrategyField(CatRace, "race.class", "クラス・条件", "文字列", "例: 2歳未勝利 / 3歳以上1勝クラス / 3歳以上オープン（国際）牝（特指）。contains で部分一致（新馬 / 未勝利 / 1勝クラス / オープン / 牝 など）"),
                New StrategyField(CatRace, "race.grade", "グレード", "文字列", "G1 / G2 / G3 / L。重賞・リステッド以外は空"),
                New StrategyField(CatRace, "race.surface", "芝 / ダート / 障害", "文字列", ""),
                New StrategyField(CatRace, "race.distance", "距離 ( m )", "数値", ""),
                New StrategyField(CatRace, "race.headCount", "出走頭数", "数値", "取消・除外を除いた頭数"),
                New StrategyField(CatRace, "race.scratchCount", "取消・除外頭数", "数値", ""),
                New StrategyField(CatRace, "race.win5Leg", "WIN5 の何レース目か", "数値", "1〜5。WIN5 の対象でなければ 0"),
                New StrategyField(CatRace, "race.jockeys", "出走する騎手の一覧", "文字列", "そのレースに乗る騎手の名前を「、」でつないだもの。contains / notcontains で「◯◯騎手が乗るレース / 乗らないレース」を表す"),
                New StrategyField(CatOdds, "odds.win.favN", "N番人気 単勝", "数値", "N のところに数字を書く（例 odds.win.fav1 / odds.win.fav10）。その人気の馬がいなければ値なし。「1〜9番人気が全員20倍以下」は odds.win.fav9 <= 20"),
                New StrategyField(CatOdds, "odds.win.gap12", "1番人気と2番人気の単勝差", "数値", "fav2 - fav1"),
                New StrategyField(CatOdds, "odds.win.ratio12", "1番人気÷2番人気 の単勝比", "数値", "fav1 / fav2（例 0.5 = 1番人気が2番人気の半分）"),
                New StrategyField(CatOdds, "odds.win.ratio13", "1番人気÷3番人気 の単勝比", "数値", "fav1 / fav3（例 0.5 以下 = 1番人気が突出）"),
                New StrategyField(CatOdds, "odds.win.hasOnePointX", "単勝1.0〜1.99倍の馬がいる", "真偽", "はい / いいえ"),
                New StrategyField(CatOdds, "odds.win.count1to9_9", "単勝1.0〜9.9倍の頭数", "数値", ""),
                New StrategyField(CatOdds, "odds.win.countUnder10", "単勝10倍未満の頭数", "数値", ""),
                New StrategyField(CatOdds, "odds.win.countUnder20", "単勝20倍未満の頭数", "数値", ""),
                New StrategyField(CatOdds, "odds.win.countUnder30", "単勝30倍以下の頭数", "数値", ""),
                New StrategyField(CatOdds, "odds.win.count20s", "単勝20倍台の頭数", "数値", "20.0倍以上30.0倍未満"),
                New StrategyField(CatOdds, "odds.win.max", "単勝 最大オッズ", "数値", "最低人気の単勝")
            }
            ' Adds a count entry and a rankN pattern entry for each odds type. These six codes
            ' must stay equal to the keys of OddsTypeNames. If a code were missing from the
            ' dictionary, FindRaceField would still find its rankN field, but TryParseRankKey
            ' would fail and LabelOf would show "0番人気".
            For Each ot In {("wakuren", "枠連"), ("umaren", "馬連"), ("wide", "ワイド"),
                            ("umatan", "馬単"), ("trio", "3連複"), ("trifecta", "3連単")}
                list.Add(New StrategyField(CatOdds, $"odds.{ot.Item1}.count", $"{ot.Item2} 組合せ数", "数値", "オッズが出ている組番の数"))
                ' The example rank in the hint is 100 for trio and trifecta and 10 for the others.
                ' For example, umaren gives "odds.umaren.rank1 / odds.umaren.rank10".
                list.Add(New StrategyField(CatOdds, $"odds.{ot.Item1}.rankN", $"{ot.Item2} N番人気のオッズ", "数値",
                                           $"N のところに数字を書く（例 odds.{ot.Item1}.rank1 / odds.{ot.Item1}.rank{If(ot.Item1 = "trio" OrElse ot.Item1 = "trifecta", "100", "10")}）。" &
                                           If(ot.Item1 = "wide", "ワイドは下限のオッズ。", "") &
                                           "その人気の組番が無ければ値なし"))
            Next
            Return list
        End Function

        ''' <summary>
        ''' N is 1 to 9999 with no leading zero, so rank0 and rank01 are rejected and Integer.Parse
        ''' can never overflow. The type group is lower-case letters only and is checked against
        ''' OddsTypeNames later.
        ''' </summary>
        Private ReadOnly RankKeyRe As New Regex("^odds\.(?<type>[a-z]+)\.rank(?<n>[1-9][0-9]{0,3})$", RegexOptions.Compiled)
        ''' <summary>
        ''' N is limited to 1 to 99 here; fav100 does not match.
        ''' </summary>
        Private ReadOnly FavKeyRe As New Regex("^odds\.win\.fav(?<n>[1-9][0-9]?)$", RegexOptions.Compiled) '単勝の N番人気 単勝オッズ 専用

        ''' <summary>odds.{券種}.rankN のキーから、券種と N を読み取る。</summary>
        Public Function TryParseRankKey(key As String, ByRef bt As BetType, ByRef rank As Integer) As Boolean
            ' A Nothing key is treated as an empty string, so it fails the match instead of
            ' throwing.
            Dim m = RankKeyRe.Match(If(key, ""))
            ' If the regex matches but the type is unknown, such as odds.win.rank1, the result is
            ' False. rank is then left as it was.
            If Not m.Success OrElse Not OddsTypeNames.TryGetValue(m.Groups("type").Value, bt) Then Return False
            ' Integer.Parse uses the invariant culture, so the digits read the same on any system
            ' locale.
            rank = Integer.Parse(m.Groups("n").Value, CultureInfo.InvariantCulture)
            Return True
        End Function

        ''' <summary>odds.win.favN のキーから、N を読み取る。</summary>
        Public Function TryParseFavKey(key As String, ByRef rank As Integer) As Boolean
            Dim m = FavKeyRe.Match(If(key, ""))
            If Not m.Success Then Return False
            rank = Integer.Parse(m.Groups("n").Value, CultureInfo.InvariantCulture)
            Return True
        End Function

        ''' <summary>キーに合うレース条件の項目を返す（無ければ Nothing）。単勝で N番人気 単勝オッズ は odds.win.favN で受ける。</summary>
        Public Function FindRaceField(key As String) As StrategyField
            ' Exact keys are tried first, and pattern entries are skipped here, so only concrete
            ' keys match directly.
            Dim exact = RaceFields.FirstOrDefault(Function(x) Not x.IsPattern AndAlso x.Key = key)
            If exact IsNot Nothing Then Return exact
            Dim fav As Integer
            ' Any odds.win.fav1 to fav99 key maps to the single odds.win.favN entry.
            If TryParseFavKey(key, fav) Then Return RaceFields.FirstOrDefault(Function(x) x.Key = "odds.win.favN")
            ' The type is not checked against OddsTypeNames here. The result depends only on
            ' whether RaceFields holds an odds.{type}.rankN entry, so odds.win.rank1 returns
            ' Nothing.
            Dim m = RankKeyRe.Match(If(key, ""))
            If Not m.Success Then Return Nothing
            Dim typeKey = $"odds.{m.Groups("type").Value}.rankN"
            Return RaceFields.FirstOrDefault(Function(x) x.Key = typeKey)
        End Function

        ''' <summary>キーに合う馬別条件の項目を返す（無ければ Nothing）。</summary>
        Public Function FindHorseField(key As String) As StrategyField
            ' This is a linear search by key; an unknown key or Nothing returns Nothing.
            Return HorseFields.FirstOrDefault(Function(x) x.Key = key)
        End Function

        '------------------------------------------------------------
        '  条件の日本語
        '------------------------------------------------------------

        ''' <summary>キーを日本語の名前にかえす。見つからないキーはそのまま返す。odds.{券種}.rankN は「N番人気」の部分を具体的な番号にして返す。</summary>
        Public Function LabelOf(key As String) As String
            ' Horse fields are looked up before race fields. Horse keys all start with horse., so
            ' the two lists never compete.
            Dim h = FindHorseField(key)
            If h IsNot Nothing Then Return h.Label
            Dim f = FindRaceField(key)
            ' An unknown key is returned unchanged, and Nothing comes back as an empty string.
            If f Is Nothing Then Return If(key, "")
            If Not f.IsPattern Then Return f.Label
            Dim bt As BetType, rank As Integer
            ' Fav keys are parsed first, then rank keys. For example, odds.trio.rank15 finds the
            ' label "3連複 N番人気のオッズ", reads rank 15 and returns "3連複 15番人気のオッズ". odds.win.fav3 gives
            ' "3番人気 単勝".
            If Not TryParseFavKey(key, rank) Then TryParseRankKey(key, bt, rank)
            Return f.Label.Replace("N番人気", $"{rank}番人気")
        End Function

        ''' <summary>条件式の OP を人間が読める記号にする。</summary>
        Public Function OpDisplay(op As String) As String
            Select Case op
                Case "==" : Return "＝"
                Case "!=" : Return "≠"
                Case "<" : Return "＜"
                Case "<=" : Return "≦"
                Case ">" : Return "＞"
                Case ">=" : Return "≧"
                Case "in" : Return "のいずれか"
                Case "notin" : Return "以外"
                Case "contains" : Return "を含む"
                Case "notcontains" : Return "を含まない"
                ' Unknown operators are shown as they are, so a bad op stays visible instead of
                ' being hidden.
                Case Else : Return If(op, "")
            End Select
        End Function

        ''' <summary>代表買い目の形式を日本語にする。</summary>
        Public Function StructureDisplay(st As String) As String
            Select Case st
                Case "single" : Return "通常"
                Case "box" : Return "ボックス"
                Case "formation" : Return "フォーメーション"
                Case "nagashi" : Return "ながし"
                Case "fixedPatterns" : Return "人気の固定パターン"
                Case Else : Return If(st, "")
            End Select
        End Function

        ''' <summary>券種の表示名から BetType を返す（無ければ Nothing）。</summary>
        Public Function BetTypeOf(name As String) As BetType?
            ' This scans the bet types in order and returns the first whose display name equals
            ' name exactly. If none match, it returns Nothing, which is an empty BetType?.
            For Each bt In BetTypeInfo.AllBetTypes
                If BetTypeInfo.DisplayName(bt) = name Then Return bt
            Next
            Return Nothing
        End Function

        '------------------------------------------------------------
        '  馬別条件
        '------------------------------------------------------------

        ''' <summary>馬別条件の項目の一覧。</summary>
        Public ReadOnly HorseFields As IReadOnlyList(Of StrategyField) =
            {
                New StrategyField(CatHorse, "horse.umaban", "馬番", "数値", ""),
                New StrategyField(CatHorse, "horse.waku", "枠番", "数値", "1〜8"),
                New StrategyField(CatHorse, "horse.popularity", "単勝人気", "数値", "1=1番人気"),
                New StrategyField(CatHorse, "horse.winOdds", "単勝オッズ", "数値", ""),
                New StrategyField(CatHorse, "horse.placeMin", "複勝オッズ下限", "数値", ""),
                New StrategyField(CatHorse, "horse.placeMax", "複勝オッズ上限", "数値", ""),
                New StrategyField(CatHorse, "horse.name", "馬名", "文字列", "contains で部分一致"),
                New StrategyField(CatHorse, "horse.sex", "性別", "文字列", "牡 / 牝 / セン"),
                New StrategyField(CatHorse, "horse.age", "馬齢", "数値", ""),
                New StrategyField(CatHorse, "horse.isGelding", "セン馬", "真偽", "はい / いいえ"),
                New StrategyField(CatHorse, "horse.weightAbs", "馬体重", "数値", "kg。発表前は値なし"),
                New StrategyField(CatHorse, "horse.weightDelta", "馬体重 増減", "数値", "前走比 kg（+4 は 4、-2 は -2）。発表前・初出走は値なし"),
                New StrategyField(CatHorse, "horse.jockey", "騎手", "文字列", "contains で部分一致"),
                New StrategyField(CatHorse, "horse.trainer", "調教師", "文字列", "contains で部分一致"),
                New StrategyField(CatHorse, "horse.futan", "斤量", "数値", "kg")
            }

        ''' <summary>このアプリでは使えない条件（AI にも教えておく）。</summary>
        Public ReadOnly Unsupported As IReadOnlyList(Of String) =
            {
                "馬場状態（良・稍重・重・不良）",
                "天候",
                "回り（右・左・直線）",
                "売上・賞金・斤量条件（ハンデ戦など）",
                "前走の成績（着順・人気・距離・着差・上がり・脚質・競馬場）",
                "休み明けの日数・出走回数・通算成績",
                "血統（父・母・母の父）・毛色・馬主・生産者",
                "減量騎手の記号・ブリンカー・乗り替わり・クラスの昇降",
                "調教タイム・タイム指数・騎手や種牡馬の成績"
            }

        '------------------------------------------------------------
        '  「レース条件を書く人」に渡す説明文の材料
        '------------------------------------------------------------

        ''' <summary>レース条件を書き方の説明にする文字列（項目の一覧・未対応の一覧を含む）。</summary>
        Public Function BuildCatalogText() As String
            ' Each field becomes one line of the form "- key | type | label — description". The "
            ' — description" part is left off when the description is empty.
            Dim sb As New StringBuilder
            sb.AppendLine("## レース条件 ( raceFilters[].field / horseSets[].rankBase に使えるキー | 値の型 | 説明 )")
            For Each f In RaceFields
                ' In VB, a Nothing description also compares equal to "", so it is treated as
                ' empty too.
                sb.AppendLine($"- {f.Key} | {f.DataType} | {f.Label}" & If(f.Description <> "", $" — {f.Description}", ""))
            Next
            sb.AppendLine()
            sb.AppendLine("## 馬別条件 ( horseSets[].filter[].field / sortBy に使えるキー )")
            For Each f In HorseFields
                sb.AppendLine($"- {f.Key} | {f.DataType} | {f.Label}" & If(f.Description <> "", $" — {f.Description}", ""))
            Next
            sb.AppendLine()
            ' This heading tells the strategy writer to note an unsupported request in notes
            ' rather than in a condition.
            sb.AppendLine("## 未対応 ( このアプリでは使えない。要望があれば notes に「未対応」と書き、条件には入れない )")
            For Each u In Unsupported
                sb.AppendLine($"- {u}")
            Next
            Return sb.ToString()
        End Function

        ''' <summary>自動化の出力を合わせる JSON の書き方（レース条件の説明と同じキー一覧から作る）。</summary>
        Public Function JsonSchema() As String
            ' The helper wraps each item in double quotes and joins them with commas, giving a
            ' JSON array body such as "==","!=". It does no escaping.
            Dim s = Function(items As IEnumerable(Of String)) String.Join(",", items.Select(Function(x) $"""{x}""")) 'JSON の文字の並びを作る
            '条件式の OP は「候補から選ぶ文字」として JSON の書き方にもはっきり書く
            Dim pred = "{""type"":""object"",""properties"":{""field"":{""type"":""string""}," &
                $"""op"":{{""type"":""string"",""enum"":[{s(Ops)}]}}," &
                """value"":{""type"":""string""}},""required"":[""field"",""op"",""value""],""additionalProperties"":false}"
            ' Every object schema lists all of its properties as required and sets
            ' additionalProperties to false. A new property must be added to both properties and
            ' required.
            Dim setSchema = "{""type"":""object"",""properties"":{""id"":{""type"":""string""}," &
                $"""selector"":{{""type"":""string"",""enum"":[{s(Selectors)}]}}," &
                """ranks"":{""type"":""array"",""items"":{""type"":""integer""}},""rankBase"":{""type"":""string""},""umabans"":{""type"":""array"",""items"":{""type"":""integer""}}," &
                $"""filter"":{{""type"":""array"",""items"":{pred}}}," &
                """sortBy"":{""type"":""string""},""sortDesc"":{""type"":""boolean""},""take"":{""type"":""integer""}},""required"":[""id"",""selector"",""ranks"",""rankBase"",""umabans"",""filter"",""sortBy"",""sortDesc"",""take""],""additionalProperties"":false}"
            Dim ticketSchema = "{""type"":""object"",""properties"":{" &
                $"""betType"":{{""type"":""string"",""enum"":[{s(BetTypeNames)}]}}," &
                $"""structure"":{{""type"":""string"",""enum"":[{s(Structures)}]}}," &
                """columns"":{""type"":""array"",""items"":{""type"":""string""}},""fixedPatterns"":{""type"":""array"",""items"":{""type"":""string""}}},""required"":[""betType"",""structure"",""columns"",""fixedPatterns""],""additionalProperties"":false}"
            Dim postSchema = "{""type"":""object"",""properties"":{""minOdds"":{""type"":""number""},""maxOdds"":{""type"":""number""},""maxPoints"":{""type"":""integer""},""maxTotalYen"":{""type"":""integer""}},""required"":[""minOdds"",""maxOdds"",""maxPoints"",""maxTotalYen""],""additionalProperties"":false}"
            ' One predicate schema, pred, is used for both raceFilters and horseSets[].filter. Its
            ' value is always a string whatever the field's type.
            Return "{""type"":""object"",""properties"":{""name"":{""type"":""string""},""summary"":{""type"":""string""},""notes"":{""type"":""array"",""items"":{""type"":""string""}},""amountYen"":{""type"":""integer""}," &
                $"""raceFilters"":{{""type"":""array"",""items"":{pred}}}," &
                $"""horseSets"":{{""type"":""array"",""items"":{setSchema}}}," &
                $"""ticket"":{ticketSchema}," &
                $"""postFilters"":{postSchema}}}," &
                """required"":[""name"",""summary"",""notes"",""amountYen"",""raceFilters"",""horseSets"",""ticket"",""postFilters""],""additionalProperties"":false}"
        End Function
    End Module

    ''' <summary>1点の買い目の結果をあらわす。</summary>
    Public NotInheritable Class StrategyTicketResult

        ''' <summary>
        ''' The combination is kept as text, and the empty string is its default.
        ''' </summary>
        Public Property Combination As String = ""

        ''' <summary>この組み合わせが戦略に含まれたときのオッズ。</summary>
        Public Property Odds As OddsValue = OddsValue.Unavailable

        ''' <summary>人気順。0 は未設定。</summary>
        Public Property Popularity As Integer

        ''' <summary>表示用（例 "3-7（12.5倍）"）。オッズが無ければ組番だけ。</summary>
        Public ReadOnly Property DisplayText As String
            Get
                ' The low end of the odds is shown with one decimal place, using the current
                ' culture. For example, "3-7" with Low 12.46 shows "3-7（12.5倍）". When the odds are
                ' unavailable, only the combination is shown.
                Return Combination & If(Odds.IsAvailable, String.Format("（{0:0.0}倍）", Odds.Low), "")
            End Get
        End Property

    End Class

End Namespace
