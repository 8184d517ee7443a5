' Builds the prompt text for a language model that turns a Japanese description of how to bet into
' purchase-strategy JSON. BuildSystemPrompt writes fixed conversion rules, appends the condition
' catalogue from StrategyCatalog, and then appends three worked examples serialized by
' StrategyJson. BuildUserMessage trims the user's text and, when editing, puts the existing
' strategy's JSON in front of it. BuildManualPrompt joins the system prompt, the JSON Schema and
' the user message into one block of text. The module holds no state, so every call rebuilds the
' whole text and the example strategies from scratch.
Imports System.Text
Imports LanlaVo.Core.Models

Namespace Strategies

    ''' <summary>
    ''' 文章から購入戦略の JSON を組み立てる LLM に渡すプロンプトを作る。
    ''' </summary>
    Public Module StrategyPrompt

        Public Const Version As String = "horse-2"

        ''' <summary>
        ''' A fresh instance is built on every call, so serializing an example never sees changes
        ''' made to an earlier one.
        ''' </summary>
        Public Function Example1() As PurchaseStrategy
            Dim s As New PurchaseStrategy With {
                .Name = "Dream5-8",
                .Summary = "全開催場の全レースで、3連複100番人気オッズが260以下のとき、5〜8番人気の3連複4頭BOX ( 4点 ) を1点100円で買う。",
                .AmountYen = 100
            }
            ' Follows the system prompt's own rule that the default 100 yen must be recorded in
            ' notes.
            s.Notes.Add("1点の金額の指定が無いため100円とした。")
            ' The threshold is passed as the string "260" because the prompt requires every
            ' condition value to be a string.
            s.RaceFilters.Add(Cond("odds.trio.rank100", "<=", "260"))
            ' Four popularity ranks boxed on 3連複 give C(4,3) = 4 combinations, which matches the
            ' 4点 stated in the summary.
            s.HorseSets.Add(New StrategyHorseSet With {
                .Id = "A", .Selector = "popularity", .Ranks = New List(Of Integer) From {5, 6, 7, 8}
            })
            ' A box takes exactly one column, the id of the single horse set.
            s.Ticket = New StrategyTicket With {
                .BetType = "3連複",
                .Structure = "box",
                .Columns = New List(Of String) From {"A"}
            }
            Return s
        End Function


        Public Function Example2() As PurchaseStrategy
            Dim s As New PurchaseStrategy With {
                .Name = "中山限定 3連単",
                .Summary = "中山の芝で、出走10頭以上かつ単勝1.0〜1.99倍の馬がいるとき、人気順位の固定10パターンで3連単を1点100円で買う。",
                .AmountYen = 100
            }
            s.Notes.Add("1点の金額の指定が無いため100円とした。")
            ' Four race filters are listed, and the prompt tells the model to AND all race filters
            ' together.
            s.RaceFilters.Add(Cond("race.place", "==", "中山"))
            s.RaceFilters.Add(Cond("race.surface", "==", "芝"))
            s.RaceFilters.Add(Cond("race.headCount", ">=", "10"))
            ' A boolean condition is written as "はい", following the prompt's true/false
            ' convention.
            s.RaceFilters.Add(Cond("odds.win.hasOnePointX", "==", "はい"))
            ' fixedPatterns leaves HorseSets and Columns empty; each pattern is a popularity order
            ' such as 4-7-1, and order matters because 3連単 is ordered. The ten patterns match the
            ' 10パターン in the summary.
            s.Ticket = New StrategyTicket With {
                .BetType = "3連単",
                .Structure = "fixedPatterns",
                .FixedPatterns = New List(Of String) From {"4-7-1", "7-4-1", "4-1-7", "7-1-4", "7-1-9", "1-9-7", "1-7-9", "4-6-1", "6-4-1", "6-1-4"}
            }
            Return s
        End Function

        Public Function Example3() As PurchaseStrategy
            Dim s As New PurchaseStrategy With {
                .Name = "1番人気軸 ワイドながし",
                .Summary = "12頭以上のレースで、1番人気を軸に、単勝20倍以下で牝馬以外の馬を相手にしたワイドながし。オッズ3倍以上の買い目だけ、最大6点、1点200円。",
                .AmountYen = 200
            }
            ' There is no note here because the amount, 200 yen, is stated explicitly in the
            ' request.
            s.RaceFilters.Add(Cond("race.headCount", ">=", "12"))
            s.HorseSets.Add(New StrategyHorseSet With {.Id = "軸", .Selector = "popularity", .Ranks = New List(Of Integer) From {1}})
            Dim ai As New StrategyHorseSet With {.Id = "相手", .Selector = "filter"}
            ai.Filter.Add(Cond("horse.winOdds", "<=", "20"))
            ai.Filter.Add(Cond("horse.sex", "!=", "牝"))
            ' The axis set is popularity rank 1, so excluding rank 1 keeps the favourite out of
            ' its own partner set.
            ai.Filter.Add(Cond("horse.popularity", "!=", "1"))
            s.HorseSets.Add(ai)
            ' For nagashi the axis columns come first and the partner column comes last, as the
            ' prompt's column rule requires.
            s.Ticket = New StrategyTicket With {.BetType = "ワイド", .Structure = "nagashi", .Columns = New List(Of String) From {"軸", "相手"}}
            ' MinOdds 3 drops bets under 3x. MaxPoints 6 caps the count, and per the prompt the
            ' cheapest-odds bets are the ones kept.
            s.PostFilters = New StrategyPostFilters With {.MinOdds = 3, .MaxPoints = 6}
            Return s
        End Function


        ''' system メッセージを作る。変換ルールと使える条件はコードから生成する。
        Public Function BuildSystemPrompt() As String
            ' The sections are written in a fixed order: rules, unsupported or ambiguous requests,
            ' explicit condition lines, editing an existing strategy, naming, field catalogue, and
            ' examples.
            Dim sb As New StringBuilder()
            sb.AppendLine("あなたは中央競馬の投票アプリ「ZalriVan Horse」の設定アシスタントです。")
            sb.AppendLine("ユーザーが日本語で説明する「買い方」を、アプリが解釈できる購入戦略JSONに変換します。")
            sb.AppendLine("出力は指定スキーマのJSONのみです。説明文は summary と notes に日本語で書きます。")
            sb.AppendLine("このJSONは、条件に合ったレースで実際のお金で馬券を自動購入するのに使われます。書かれていないことを勝手に足さないでください。")
            sb.AppendLine()
            sb.AppendLine("# 変換ルール")
            sb.AppendLine("- raceFilters: レース単位の条件。field は下の『レース条件』のキーだけを使う。すべて AND。")
            sb.AppendLine("- horseSets: 馬の集合。selector は popularity ( ranks=単勝の人気順位 ) / umaban ( 馬番 ) / filter ( 馬別条件の AND ) / all。id は短い名前 ( 例 ""A"", ""軸"", ""相手"" )。")
            sb.AppendLine("  『上位N頭』は selector=all + take=N、『〜の馬』は selector=filter。使わない配列は空配列、使わない数値は 0、使わない文字列は空文字にする。")
            sb.AppendLine("  filter / all は sortBy で並べ替えてから take 頭を取る ( sortBy が空なら人気の順 )。")
            sb.AppendLine("- ticket.structure: single ( 1頭ずつ / 組そのまま ) / box / formation ( columns に着順ごとの集合id ) / nagashi ( columns=[軸集合…, 相手集合] ) / fixedPatterns ( 人気順位の固定組合せ ""4-7-1"" など )。")
            sb.AppendLine("  columns には horseSets の id を入れる。box と single は 1 つ、formation は着順の数だけ ( 馬連/ワイド/枠連/馬単=2, 3連複/3連単=3 )、nagashi は軸列 + 最後に相手列。fixedPatterns は columns も horseSets も空でよい。")
            sb.AppendLine("  作った horseSets は、必ず ticket.columns で使う ( 使わない集合は作らない )。")
            sb.AppendLine("- 馬単/3連単は順序あり、それ以外は順不同。枠連は馬の集合から枠番に自動変換される。")
            sb.AppendLine("- op: == != < <= > >= in ( カンマ区切りのいずれか ) notin ( カンマ区切りのどれでもない。完全一致 ) contains ( 部分一致 ) notcontains ( 部分一致しない )。value は必ず文字列。真偽は ""はい""/""いいえ""。")
            sb.AppendLine("  数値の項目に contains / notcontains は使えない。文字列の項目に < > は使えない ( 発走時刻 race.startTime だけは ""15:00"" の形で比べられる )。")
            sb.AppendLine("- postFilters: minOdds/maxOdds ( 買い目オッズの下限/上限 ), maxPoints ( 最大点数。超えたらオッズが低い順に残す ), maxTotalYen ( 合計上限 )。指定が無ければ 0。")
            sb.AppendLine("- amountYen は 1点あたりの金額 ( 100円単位 )。指定が無ければ 100。")
            sb.AppendLine("- 『1番人気が突出』『1番人気のオッズが3番人気の半分以下』のような比率は odds.win.ratio13 ( fav1÷fav3 ) や odds.win.ratio12 ( fav1÷fav2 ) を使う ( 例: odds.win.ratio13 <= 0.5 )。")
            sb.AppendLine("- 人気順位が他の値で決まる場合 ( 例: 単勝30倍以下の頭数の次の2頭 ) は selector=popularity, rankBase=基準項目キー ( 例 ""odds.win.countUnder30"" ), ranks=[1,2] ( 基準値からの相対 )。通常は rankBase を空文字にする。")
            sb.AppendLine("- popularity / umaban の集合にも filter を付けられる。その場合は「その中で条件に合う馬」になる ( 例: 1〜5番人気のうち単勝3倍以上 )。")
            sb.AppendLine("- 『◯◯騎手が乗るレースは見送り / だけ買う』は race.jockeys の notcontains / contains で表す。『◯◯騎手の馬を買う / 外す』は horse.jockey を使う。")
            sb.AppendLine("- 『牝馬限定戦』はクラス・条件 ( race.class ) に「牝」を含む。『新馬戦』『未勝利戦』『重賞』なども race.class / race.grade で表す ( 重賞は race.grade in G1,G2,G3 )。")
            sb.AppendLine()
            sb.AppendLine("# 表せない要望・あいまいな要望")
            sb.AppendLine("- 下の『未対応』にあるデータを使う要望は、条件に入れず、notes に「未対応」と理由を書く。似た別の条件に置き換えない。")
            sb.AppendLine("- 文が2通り以上に読める場合は、自然なほうを採り、notes に「採った読み方」と「別の読み方」の両方を書く ( 例: 「10kg以上増えた馬と減った馬を除く」→ 増減とも10kg以上を除く、と読んだ。減った馬は全部除く読み方もある )。")
            sb.AppendLine("- 「荒れそう」「穴っぽい」「適当に」「いい感じに」のように、数字で決められない要望は、勝手に仮定して埋めない。その部分は条件にも集合にも入れず、notes に「何を決めてほしいか」を具体例つきで書く。")
            sb.AppendLine("  買う馬の選び方そのものが決まらないときは、horseSets と ticket.columns を空にする ( アプリが保存を止めて、ユーザーに聞き返す )。")
            sb.AppendLine("- 「休み明け」の日数のように世間で目安がある言葉は、目安の値を使ってよい。使った値は notes に書く。1点の金額が無いときの 100円も notes に書く。")
            sb.AppendLine()
            sb.AppendLine("# 明示条件の行 ( 最優先 )")
            sb.AppendLine("入力には、ユーザーが一覧から項目を選んで追加した次の形の行が含まれることがある。")
            sb.AppendLine("{ } の中がアプリ用の正確な指定で、前の文字は表示用。{ } の中のキー・演算子・値は一字一句そのまま使い、言い換え・省略・値の変更をしないこと。")
            sb.AppendLine("- 【レース条件】… {キー 演算子 値} → raceFilters に入れる")
            sb.AppendLine("- 【馬の条件:集合名】… {キー 演算子 値} → id が集合名の horseSets の filter に入れる。集合が無ければ作り ( selector=filter )、その集合を ticket.columns で必ず使う")
            sb.AppendLine("- 【買い方】… {bet 券種 組み方} → ticket.betType と ticket.structure にする")
            sb.AppendLine("- 【絞り込み】… {minOdds 値} / {maxOdds 値} / {maxPoints 値} / {maxTotalYen 値} → postFilters の同名の項目")
            sb.AppendLine("- 【金額】… {amount 値} → amountYen")
            sb.AppendLine("文章の部分と明示条件が食い違う場合は明示条件を優先し、その旨を notes に書く。")
            sb.AppendLine()
            sb.AppendLine("# 現在の戦略 ( 直しの依頼 )")
            sb.AppendLine("入力に【現在の戦略】として JSON が付いている場合は、それを出発点にして【文章の指示】どおりに修正した完全な戦略を返す。")
            sb.AppendLine("- 文章で触れていない条件・集合・買い目・金額は変えずにそのまま残す。")
            sb.AppendLine("- name は、指示が無ければ変えない。summary と notes は、直したあとの内容に合わせて書き直す。")
            sb.AppendLine()
            sb.AppendLine("# name と summary")
            sb.AppendLine("- name は内容が分かる短い名前 ( 20文字くらいまで )。")
            sb.AppendLine("- summary は「どのレースで・どの馬を・どう買うか・いくらで」を1〜2文で。JSON に入れた内容と必ず一致させる。")
            sb.AppendLine()
            sb.AppendLine("# 使える条件 ( これ以外の field は使わない )")
            ' The allowed fields come from StrategyCatalog, so the list the model sees follows the
            ' code instead of being hand-written here.
            sb.AppendLine(StrategyCatalog.BuildCatalogText())

            sb.AppendLine("# 出力例")
            sb.AppendLine("## 例1: 「全レースで、3連複100番人気が260以下なら5〜8番人気の3連複BOX」")
            ' The examples go through the same ToSchemaJson that BuildUserMessage uses for the
            ' current strategy, so the model sees one JSON shape throughout.
            sb.AppendLine(StrategyJson.ToSchemaJson(Example1()))

            sb.AppendLine("## 例2: 「中山の芝、10頭以上で単勝1倍台の馬がいるとき、人気順の固定パターンで3連単」")
            sb.AppendLine(StrategyJson.ToSchemaJson(Example2()))

            sb.AppendLine("## 例3: 「1番人気を軸に、単勝20倍以下で牝馬以外の馬へワイドながし、3倍以上だけ最大6点、1点200円。12頭以上のレースだけ」")
            sb.AppendLine(StrategyJson.ToSchemaJson(Example3()))

            Return sb.ToString()
        End Function

        ''' user メッセージを作る。直すときは現在の戦略も付ける。
        Public Function BuildUserMessage(text As String, current As PurchaseStrategy) As String
            ' A Nothing text becomes an empty string, so the result is never Nothing.
            Dim t As String = If(text, "").Trim()
            ' With no current strategy, the message is just the trimmed request text with no
            ' labels.
            If current Is Nothing Then Return t
            ' These two labels are the exact headings that the system prompt's editing section
            ' tells the model to look for.
            Return "【現在の戦略】" & vbLf & StrategyJson.ToSchemaJson(current) & vbLf & vbLf &
                   "【文章の指示】" & vbLf & t
        End Function

        ''' 手動実行のときにコピーするプロンプト全文 ( system メッセージ + user メッセージ + 返答のスキーマ )
        Public Function BuildManualPrompt(text As String, current As PurchaseStrategy) As String
            ' Unlike the API path, this single text carries the reply schema inline, placed
            ' between the rules and the user's text.
            Dim sb As New StringBuilder()
            sb.Append(BuildSystemPrompt())
            sb.AppendLine()
            sb.AppendLine("# 返事の形")
            sb.AppendLine("次の JSON Schema に合う JSON を1つだけ返してください。前置き・説明・コードブロックの記号は付けないでください。")
            sb.AppendLine(StrategyCatalog.JsonSchema())
            sb.AppendLine()
            sb.AppendLine("# ユーザーの文章")
            sb.AppendLine(BuildUserMessage(text, current))
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' This shorthand keeps the example filter lists to one line per condition.
        ''' </summary>
        Private Function Cond(field As String, op As String, value As String) As StrategyCondition
            Return New StrategyCondition With {.Field = field, .Op = op, .Value = value}
        End Function

    End Module

End Namespace
