' Builds a read-only help window. Text sections are stacked in one scrolling column, and a button
' bar at the bottom closes the window or opens mail and the web page. The constructor fills a
' top-down flow panel by calling Heading, Para and Bullets in reading order, and each helper adds
' auto-sized labels that wrap at a shared width. One paragraph in the automatic-purchase section
' appears only when FeatureLock reports strategy creation as locked. Both link buttons go through
' OpenUrl, so a failed launch shows a warning instead of throwing.
Imports System.ComponentModel
Imports System.Diagnostics

''' <summary>Simple help window: explains the app in casual language.</summary>
Friend NotInheritable Class HelpForm
    Inherits Form

    ''' <summary>
    ''' Everything is built here in code rather than by a designer, so the order of the calls below
    ''' is the order the sections appear on screen.
    ''' </summary>
    Public Sub New()
        Text = $"ヘルプ - {ProductName}"
        Theme.StyleForm(Me)
        Size = New Size(720, 780)
        MinimumSize = New Size(560, 480)
        StartPosition = FormStartPosition.CenterScreen

        ' With TopDown flow and WrapContents off, every label lands in a single column, and
        ' AutoScroll lets that column grow past the window height and scroll.
        Dim scroll As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True,
            .Padding = New Padding(20, 14, 20, 14)}
        ' Shared wrap width for every label. The 720-pixel window minus 20 pixels of side padding
        ' on each side leaves 680, and 640 leaves room for the vertical scrollbar. Labels keep
        ' this width even when the window shrinks toward its 560-pixel minimum, where the panel
        ' can scroll sideways instead.
        Dim w As Integer = 640
        ' The title heading overrides the default heading font with the larger title font. Its
        ' version text is computed from the current time each time the window opens.
        Heading(scroll, $"{ProductName}　{AppUpdate.VersionText(DateTime.Now)}", w, Theme.TitleFont)
        Para(scroll, "中央競馬（JRA）の開催中の全場のオッズをリアルタイムに表示し、オッズの動き（買われている馬・組番）を見つけやすくするソフトです。買い目を組み立てて、即PAT でそのまま購入できます。ライブ映像は、グリーンチャンネルWeb 無料版を画面の中に映します。", w)

        Heading(scroll, "使い方の流れ", w)
        ' Each string becomes its own bulleted label, so adding or removing a bullet only means
        ' editing this argument list.
        Bullets(scroll, w, "左の一覧でレースを選ぶと、出馬表（枠の色の馬番・馬名・性齢・斤量・騎手・馬体重・単勝と複勝のオッズ・人気）と、券種ごとのオッズが出ます。",
                "出馬表は、頭数が多いので左右2列に並べています。馬の行をクリックすると、その馬を含む組番だけにオッズ表を絞り込みます（何頭でも選べます。もう一度クリックで外れます）。",
                "券種は、単勝・複勝・枠連・馬連・ワイド・馬単・3連複・3連単です（8頭以下のレースには、枠連がありません）。",
                "オッズ表の「下落TOP」は、そのレースの中でオッズが大きく下がった（買われた）組番の順位です。行をダブルクリックすると推移グラフが開きます。",
                "オッズ表の行を右クリックして「馬券の画面に入れる」を選ぶと、その組番を「馬券を買う」の画面の買い目に入れます（Ctrl・Shift を押しながらクリックすると、何行でも選べます）。",
                "「馬券を買う」で、券種と方式（フォーメーション・ながし・ボックス・組番を入力）をボタンで選び、馬番のボタンを押して買い目を作ります（競艇版と同じ選び方）。何頭でも選べる行の「全」で、出走する馬すべてを選べます（取消・除外の馬は除きます）。「即PATで購入する」を押すと、確認のあと、即PAT にログインして投票します。",
                "「馬券を買う」の3連単・3連複の「無難」「中荒れ」「大荒れ」を押すと、そのレースの単勝の人気でフォーメーションを組んで、欄に入れます（購入はしません。人気の範囲は設定で変えられます）。",
                "購入は、裏で開いたブラウザで自動で行います（進み具合のウィンドウが出ます）。1回の投票の上限（255点・100万円）を超える買い目は、何回かに分けて投票します。",
                "ツールバーの「管理」の「即PAT ▾」の「ログイン情報」で、INET-ID・加入者番号・暗証番号・P-ARS番号を保存します。このPCのこのユーザーだけが読める形で暗号化して保存します。",
                "ツールバーの「状態」の右の「購入可能額」には、即PAT の購入限度額が出ます（起動時と購入のあとに読みます。クリックで読み直します）。",
                "右側のライブ映像は、グリーンチャンネルWeb 無料版（1ch）です。ログインは要りません。画面を開くと自動で再生を始め、映像を枠いっぱいに広げます。",
                "「元に戻す」でグリーンチャンネルのページ全体に戻り、「映像だけ」でまた広がります。「▲ ライブを大きく」で出馬表を畳むと、映像が大きくなります。「別ウィンドウ」で、好きな大きさの別のウィンドウにも開けます。",
                "「購入記録」の画面で、購入した買い目と、結果が出たあとの当たり外れを確かめられます。「要確認」は、確定の OK のあと投票結果を確認できなかった買い目です（即PAT の投票履歴で確かめてください）。",
                "設定の「動作確認モード」を入れると、即PAT の「購入する」まで進めて、確定の OK は押しません（購入しません）。初めて使うときの確認に使えます。",
                "ツールバーの「購入」の「WIN5」で、WIN5（指定された5レースの1着を全部当てる馬券。完全セレクト）を買えます。対象の5レースは JRA のレース一覧から読みます。レースごとに馬番のボタン（「全」もあります）を押し、点数（5レースで選んだ頭数の積）と金額を確かめて「即PATで購入する」を押すと、確認のあと、即PAT の WIN5 の対象レースがアプリと同じかを確かめてから投票します。",
                "WIN5 の締切は1レース目の締切です。上限（1回の購入の金額・点数）は設定の値を使います。WIN5 の購入は「WIN5 の購入記録」（購入記録と同じフォルダーの Win5_日付.jsonl）に残ります。「購入する」のあとの結果は確かめきれないので、即PAT の投票履歴で必ず確かめてください。動作確認モードでは「購入する」の手前で止めます。")

        Heading(scroll, "自動購入", w)
        ' The notice is added only when the lock is on. FeatureLock derives that from its release
        ' constant: with StrategyCreationReleased = True, ComputeLocked returns False, so this
        ' paragraph is currently skipped and only the instructions below it show.
        If FeatureLock.StrategyCreationLocked Then Para(scroll, "※ 買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。準備ができしだい、アップデートでお知らせします。下の説明は、使えるようになったあとの使い方です。", w)
        Para(scroll, "買い方（どのレースで・どの馬を・どの馬券で・いくら買うか）を作っておき、ON にした買い方で、締切の前に自動で購入します。「テスト」にした買い方は、購入せずに、同じ判定だけを行います（作った買い方が思ったとおりに動くかを、お金を使わずに確かめられます）。", w)
        Bullets(scroll, w,
                "ツールバーの「購入」の「自動購入」（または、メイン画面の左下の「自動購入」の欄の「買い方…」）で、買い方の画面を開きます。",
                "「① 新しく作る」に、買い方をふつうの文章で書いて「AI で作る」を押すと、AI がアプリ用の買い方の案を作ります（例: 中山の芝のレースで、1番人気から2〜5番人気へ馬連ながし。1点100円）。中身を確かめ、名前と1点の金額を直して「保存する」を押します。書き方に迷ったら「例文」を見てください。",
                "AI が作った案の中身（どのレースで買うか・どの馬を使うか・どう買うか・金額）と、AI の注意書きを必ず読んでください。文章と違うところがあれば、直し方を文章で書いて「AI で直す」を押すか、「やめる」で作り直します。",
                "「AI で作る」「AI で直す」は、1か月に100回まで使えます（30日間の無料お試しのあいだは、1か月に10回まで）。使い切ったときや、お使いの AI で作りたいときは、「回数を使わない方法」（指示文をコピーして、お使いの AI のチャットに貼り付け、返事を貼り付けて戻す）を使えます。",
                "AI を使うのは、買い方を作るとき・直すときだけです。レースごとの判定は、このアプリが行います。AI に送るのは、買い方の文章だけです（即PAT の情報や購入の記録は送りません）。",
                "「② 作った買い方」の一覧の左端を押すと、OFF（使わない）・テスト（判定だけ。購入しない）・ON（実際に購入する）を選べます。保存した買い方は、OFF から始まります。ON の買い方を直すと OFF に戻ります（テストの買い方は、直してもテストのままです）。",
                "テストは、メイン画面で「▶ 開始」を押しているあいだ、本番と同じ時刻に、オッズを取り直して、本番と同じに判定します。条件に合っても購入しません。即PAT にもログインしないので、ログイン情報を保存していなくても使えます。",
                "テストで条件に合ったレースは、「買っていたら」の買い目が、「今日の買い目」と「購入記録」に「テスト」として出ます。レースの結果が出ると、当たり外れと払戻も出ます（購入の合計・収支には入れず、別に出します）。",
                "テストでも、自動購入の1日の上限と、1回の購入の上限を、本番と同じに調べます。本番なら買えなかった買い目は、「テスト: 見送り（1日の上限）」「テスト: 本番では買えません」と出ます。",
                "メイン画面の左下の「自動購入」の欄に、ON・テストの買い方の一覧と、いま選んでいるレースに当てはめた判定（買い目の点数・金額、条件に合わない など）が出ます。欄の上の境目を上下にドラッグすると、欄の高さを変えられます。",
                "「▶ 開始」を押すと、確認のあと、自動購入が始まります。締切の約4分前に、オッズを取り直して判定し、条件に合えば即PAT で購入します。「■ 停止」で止まります。アプリを起動したときは、いつも「停止中」です。ON の買い方が無く、テストの買い方だけのときは、「テスト中（購入しません）」と出ます。",
                "自動購入の1日の合計の上限（はじめは 10,000円）と、締切の何秒前に判定するかは、「設定」で変えられます。1回の購入の上限は「馬券を買う」と同じです。対象は、今日のレースのうち、表示している開催場のレースです。",
                "1つのレースにつき、1つの買い方の判定は1回です（買い直しません。テストで判定したレースは、そのあと ON にしても、そのレースでは買いません）。自動で買った買い目は、「購入記録」に「［自動:買い方の名前］」、テストの買い目は「［テスト:買い方の名前］」と出ます。",
                "初めて使う買い方は、まず「テスト」にして、思ったとおりのレースで・思ったとおりの買い目になるかを確かめてから、ON にしてください。即PAT の画面の動きまで確かめたいときは、設定の「動作確認モード」を入れます（こちらは即PAT にログインして、確定の手前まで進めます）。馬場状態・天候・前走の成績・血統などは、条件に使えません。")

        Heading(scroll, "買い方の共有", w)
        Para(scroll, "作った買い方は、ほかの ZalriVan Horse の利用者と、ファイルか文字で送り合えます（LINE・メールなど。サーバーには送りません）。", w)
        Bullets(scroll, w,
                "送るとき: 「② 作った買い方」の一覧で買い方を選び、「共有 ▾」→「ファイルに書き出す」か「文字でコピーする」を押します。文字でコピーしたときは、LINE・メールなどにそのまま貼り付けて送ってください（「OEH1:」から始まる行が買い方です。途中で切らずに送ってください）。",
                "送るのは、買い方の中身（どのレースで・どの馬を・どの馬券で・いくら買うか）だけです。OFF・テスト・ON、作った日時、もとの文章は入りません。",
                "受け取ったとき: 「共有 ▾」→「共有された買い方を読み込む」で、ファイルか、コピーした文字（受け取った文の全部）から読み込みます。読み込んだ買い方は、左の欄に出ます（まだ保存していません）。",
                "読み込んだ買い方は、中身（どのレースで・どの馬を・どう買うか・1点の金額）を必ず確かめてください。よければ「保存する」を押すと、OFF で保存します。直すときは、どう直すかを文章で書いて「AI で直す」を押します。",
                "人から受け取った買い方も、まず「テスト」にして、思ったとおりに動くかを確かめてから ON にしてください。読み込んだことと、受け取った中身（SHA-256）は、購入の証跡に残ります。",
                "新しい版のアプリで書き出した買い方は、読めないことがあります。そのときは、アプリを最新の版にしてください。")

        Heading(scroll, "みんなの買い方（掲示板）", w)
        Para(scroll, "ZalriVan Horse を使っている人どうしで、買い方を見せ合う掲示板です。「自動購入の買い方」の画面の右上の「みんなの買い方」で開きます。見られるのは、アプリを使っている人（お試し中を含む）だけです。", w)
        Bullets(scroll, w,
                "見る・取り込む: 一覧で投稿を選ぶと、右に説明と中身が出ます。「取り込む」を押すと、「自動購入の買い方」の画面の左の欄に出ます（まだ保存していません）。中身を確かめてから「保存する」を押すと、OFF で保存します。",
                "並べ方: 新しい順・ダウンロード（取り込んだ人）の多い順・この30日の人気。馬券の種類や言葉で、しぼれます。取り込んだ人の数は、1人1回だけ数えます（投稿した人は数えません）。",
                "公開と非公開: 公開の買い方は、説明と中身が見え、だれでも取り込めます。非公開の買い方は、説明だけが見えます（中身は見えず、取り込めません）。",
                "投稿する: ライセンスをお持ちの方だけです（お試し中は、見る・取り込むだけです）。初めに、ほかの人に見えるニックネームを決めます。「＋ 投稿する」か、「共有 ▾」→「みんなの買い方に投稿する」で、保存してある買い方（そのまま使えるもの）を選び、名前・説明・公開か非公開かを決めて投稿します。投稿は24時間に10件までです。",
                "投稿するのは、買い方の中身・名前・説明だけです。OFF・テスト・ON と、AI に書いたもとの文章は送りません。自分の投稿は、あとから「直す…」で名前・説明・公開か非公開かを変えたり、「削除」したりできます。",
                "困った投稿は「通報…」で運営に知らせてください。ちがう人から3件の通報があった投稿は、運営が確かめるまで隠します。",
                "取り込んだ買い方も、まず「テスト」にして、思ったとおりに動くかを確かめてから ON にしてください。どの投稿から取り込んだかは、購入の証跡に残ります。")

        Heading(scroll, "購入の証跡", w)
        Para(scroll, "馬券の購入（手での購入・自動購入・WIN5）につながることは、すべて「購入の証跡」に、起きた順に残します。「買っていないのに買われた」「違う買い目になった」などのときに、何が起きたかを確かめるための記録です。", w)
        Bullets(scroll, w,
                "残すもの: 確認の画面に出した文と、押した答え（はい・いいえ）／購入の依頼（買い目・金額・締切までの秒数・そのときの設定）と結果／即PAT の確定の直前の画面と投票結果の画面（写真と画面の文。受付番号）／自動購入の開始・停止と、判定に使った買い方・オッズ・判定の結果／買い方の保存・削除と ON・テスト・OFF の切り替え／共有された買い方・みんなの買い方からの読み込み／購入にかかわる設定の変更。",
                "即PAT のログイン情報（INET-ID・暗証番号・P-ARS番号）は残しません（即PAT の画面の写真には、画面に出ている加入者の情報が写ることがあります）。",
                "保存先は、保存先のフォルダーの Purchase\Audit です（日付ごとのファイルと、画面の写真の Evidence フォルダー）。アプリは、古い証跡を消しません。",
                "各行に、前の行の SHA-256 と通し番号を入れています。あとから書き換えたり消したりすると分かります。「購入記録」の画面の「証跡を確かめる」で、書き換え・削除・差し替えが無いかを確かめられます。",
                "証跡を書けないとき（保存先に書き込めない など）は、購入しません。",
                "お問い合わせのときは、「購入記録」の画面の「証跡のフォルダー」で開いたフォルダー（Audit）を、まるごと zip にしてメールに付けてください。")

        Heading(scroll, "禁止事項", w)
        Para(scroll, "次のことを禁止します。", w)
        Bullets(scroll, w,
                "本ソフトウェアの全部または一部を、複製・転載・再配布・販売・貸与すること（インターネット上での公開・共有を含みます）",
                "1つのライセンスを、複数のPCまたは複数の人で共用すること",
                "本ソフトウェアの解析（逆コンパイル・逆アセンブルなど）・改変・リバースエンジニアリング",
                "ライセンス認証や使用期限の仕組みを回避し、または無効にすること",
                "本ソフトウェアで表示した情報を、営利の目的で第三者に提供すること",
                "法令または公序良俗に反する目的で使用すること")

        Heading(scroll, "著作権", w)
        Para(scroll, $"本ソフトウェアおよび付属の文書の著作権その他の知的財産権は、{"株式会社サンプル商会"}に帰属します。利用者に譲渡されることはありません。", w)

        Heading(scroll, "免責事項", w)
        Bullets(scroll, w,
                "表示するオッズ・結果などは JRA の公式サイトの情報をもとにしていますが、正確さ・速さを保証するものではありません。",
                "馬券の購入は、ご自身の判断と責任で行ってください。本ソフトウェアは、利用者の操作にもとづいて即PAT で投票します。通信の状態・サイトの変更などにより、購入できないこと・意図しない結果になることがあります。本ソフトウェアの利用によって生じた損害について、当社は責任を負いません。",
                "JRA の公式サイト・即PAT・グリーンチャンネルWeb は、それぞれの利用規約の範囲でお使いください（グリーンチャンネルの映像の録画・転載・公開はできません）。",
                "20歳未満の方は馬券を購入できません。のめり込みにご注意ください。")

        Heading(scroll, "お問い合わせ", w)
        ' The contact lines are joined with Environment.NewLine into one label, so they wrap and
        ' space as a single paragraph.
        Para(scroll, $"販売元: {"株式会社サンプル商会"}{Environment.NewLine}メール: {"support@horsetool.example"}{Environment.NewLine}ホームページ: {"https://horsetool.example/horse/"}", w)

        ' RightToLeft flow places the first added button at the right edge, so the close button
        ' sits rightmost and the other two follow to its left. The panel color sets the bar apart
        ' from the scrolling text.
        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom, .Height = 52, .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(12, 8, 12, 8), .BackColor = Theme.PanelColor}
        Dim btnClose As New Button With {.Text = "閉じる", .AutoSize = True, .MinimumSize = New Size(100, 34)}
        Theme.StyleButton(btnClose, Nothing)
        AddHandler btnClose.Click, Sub() Close()
        ' The 8-pixel left margin on this button and the next one spaces them apart. The close
        ' button needs no margin because it is at the edge.
        Dim btnMail As New Button With {.Text = "メールで問い合わせる", .AutoSize = True, .MinimumSize = New Size(160, 34), .Margin = New Padding(8, 0, 0, 0)}
        Theme.StyleButton(btnMail, Nothing)
        ' The mail link goes through OpenUrl rather than straight to the shell, so a machine with
        ' no mail handler gets a warning box instead of an unhandled exception.
        AddHandler btnMail.Click, Sub() OpenUrl($"mailto:{"support@horsetool.example"}")
        Dim btnHomepage As New Button With {.Text = "ホームページを開く", .AutoSize = True, .MinimumSize = New Size(160, 34), .Margin = New Padding(8, 0, 0, 0)}
        ' Only this button gets the accent color, which marks it as the main action in the bar.
        Theme.StyleButton(btnHomepage, Theme.AccentColor)
        AddHandler btnHomepage.Click, Sub() OpenUrl("https://horsetool.example/horse/")
        buttons.Controls.AddRange({btnClose, btnMail, btnHomepage})

        ' The fill panel is added before the bottom bar. WinForms docks the later-added control
        ' first, so the bar takes its 52 pixels at the bottom and the text panel fills what
        ' remains without being covered.
        Controls.Add(scroll)
        Controls.Add(buttons)
        ' Dark scrollbars are applied on Shown rather than in the constructor, so the call runs
        ' after the panel's window has actually been created.
        AddHandler Shown, Sub() Theme.UseDarkScrollbars(scroll)
    End Sub

    ''' <summary>
    ''' The optional font falls back to the theme heading font when Nothing is passed. A MaximumSize
    ''' height of 0 means no height limit, so long headings wrap at the given width and grow
    ''' downward. The 14-pixel top margin separates each section from the one before it.
    ''' </summary>
    Private Shared Sub Heading(parent As Control, text As String, width As Integer, Optional font As Font = Nothing)
        parent.Controls.Add(New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(width, 0),
                                            .Font = If(font, Theme.HeadingFont), .ForeColor = Theme.AccentColor,
                                            .Margin = New Padding(0, 14, 0, 6)})
    End Sub

    ''' <summary>
    ''' Same wrapping setup as Heading, in body text color with no extra top margin, so a paragraph
    ''' sits right under its heading.
    ''' </summary>
    Private Shared Sub Para(parent As Control, text As String, width As Integer)
        parent.Controls.Add(New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(width, 0),
                                            .ForeColor = Theme.TextColor, .Margin = New Padding(0, 0, 0, 6)})
    End Sub

    ''' <summary>
    ''' Each item gets its own label prefixed with a Japanese middle dot and indented 8 pixels, so a
    ''' long bullet wraps within its own label rather than into the next one. An empty call adds
    ''' nothing.
    ''' </summary>
    Private Shared Sub Bullets(parent As Control, width As Integer, ParamArray items As String())
        For Each item In items
            parent.Controls.Add(New Label With {.Text = "・" & item, .AutoSize = True, .MaximumSize = New Size(width, 0),
                                                .ForeColor = Theme.TextColor, .Margin = New Padding(8, 0, 0, 4)})
        Next
    End Sub

    ''' <summary>
    ''' Only launch failures of type Win32Exception or InvalidOperationException are caught and
    ''' shown in a warning with the target and the error text. Any other exception from ShellOpen
    ''' still propagates to the caller.
    ''' </summary>
    Private Sub OpenUrl(url As String)
        Try
            ShellOpen(url)
        Catch ex As Exception When TypeOf ex Is Win32Exception OrElse TypeOf ex Is InvalidOperationException
            MessageBox.Show(Me, $"開けませんでした: {url}" & Environment.NewLine & ex.Message, "ヘルプ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
