' Builds the strategy window and holds the state its two other parts share: the store, settings,
' clock, callbacks into the main window, the controls of both cards and the draft fields. The
' constructor lays out the header, the banner and two side-by-side cards. It then subscribes to
' the store's Changed event and the timer and draws the initial state; OnShown starts the timer,
' and OnFormClosing stops it and unsubscribes. The Friend Shared layout and text helpers arrange
' the cards and fill their read-only boxes, and other code in the assembly can call them as well.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies

''' <summary>自動購入の買い方を、AI で作る・直す・保存する画面。作った買い方は一覧で OFF / テスト / ON を切り替え、共有もできる。</summary>
Partial Friend NotInheritable Class StrategyForm
    Inherits Form

    Private Const Caption As String = "自動購入の買い方"

    Private ReadOnly _store As StrategyStore
    Private ReadOnly _settings As AppSettings
    Private ReadOnly _clock As IClock
    ' いま選んでいるレースのデータ（判定の試算に使う）
    Private ReadOnly _getRaceData As Func(Of StrategyRaceData)
    ''' <summary>
    ''' Asks the main window whether auto-buying is running; a Nothing callback counts as not
    ''' running.
    ''' </summary>
    Private ReadOnly _isAutoOn As Func(Of Boolean)
    Private ReadOnly _log As Action(Of String)

    Private ReadOnly _autoChip As New LightChip(LightTheme.BodyBoldFont, 12, 30)
    Private ReadOnly _autoNote As New Label()
    Private ReadOnly _boardButton As New LightButton(LightButtonKind.Secondary)
    Private _boardForm As BoardForm     ' 開いている掲示板（なければ Nothing）。1 回開けばそれを使い回す
    Private ReadOnly _bannerHost As New Panel()
    Private ReadOnly _bannerCard As New LightCard()    ' 上段に出す案内（準備中のお知らせ・使い方）の入れ物
    Private ReadOnly _banner As New WrapLabel()
    Private ReadOnly _newHeading As New SectionHeading With {.Number = 1}
    Private ReadOnly _guide As New WrapLabel()
    Private ReadOnly _input As New TextBox()
    Private ReadOnly _aiButton As New LightButton(LightButtonKind.Primary)
    Private ReadOnly _exampleButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _manualButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _usage As New Label()
    Private ReadOnly _draftTitle As New Label()
    Private ReadOnly _draftBox As New RichTextBox()
    Private ReadOnly _nameBox As New TextBox()
    Private ReadOnly _amountBox As New NumericUpDown()
    Private ReadOnly _saveButton As New LightButton(LightButtonKind.Primary)
    Private ReadOnly _discardButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _menu As ContextMenuStrip = LightTheme.CreateMenu()

    Private _draft As PurchaseStrategy   ' まだ保存していない案。なければ Nothing
    Private _editTarget As PurchaseStrategy  ' 直している最中の買い方。保存すると上書きする
    ''' <summary>
    ''' True while RunAiAsync waits for the relay. UpdateMode, closing, StartEdit, the share menu
    ''' and imports all check it.
    ''' </summary>
    Private _busy As Boolean
    Private _manualText As String = ""   ' 回数を使わない方法で渡した指示文（貼り付けた返事を案に直すときに使う）
    Private _draftImported As String = ""   ' 保存していない案を読み込んだ元（"" なら AI の案）。読み込んだ案の見方を伝えるために使う

    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _editButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _deleteButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _shareButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _retestButton As New LightButton(LightButtonKind.Secondary)
    Private ReadOnly _detail As New RichTextBox()
    Private _items As List(Of PurchaseStrategy) = New List(Of PurchaseStrategy)   ' いま並んでいる買い方
    ''' <summary>
    ''' Calls UpdateAutoNote once a second between OnShown and the close.
    ''' </summary>
    Private ReadOnly _timer As New Windows.Forms.Timer With {.Interval = 1000}

    ''' <summary>
    ''' One client shared by every instance of the form for the relay calls.
    ''' </summary>
    Private Shared ReadOnly Http As New Net.Http.HttpClient()

    ' 例文。「例文 ▾」で 1 行選ぶと、文章の欄に入る
    Private Shared ReadOnly Examples As String() = {
        "全部のレースで、1番人気から2〜5番人気へ馬連ながし。1点100円。",
        "中山と阪神の芝のレースで、単勝1倍台の馬がいるとき、その馬を1着に固定して、2〜4番人気を2着・3着にした3連単フォーメーション。1点100円。",
        "12頭以上のレースで、3連複の100番人気のオッズが260倍以下のとき、5〜8番人気の3連複ボックス。1点100円。",
        "単勝が10倍以上30倍以下の馬のうち、複勝の下限が2倍以上の馬の複勝を買う。単勝の低い順に最大3頭まで。1点200円。",
        "メインレース（11R）だけ。1番人気と2番人気の単勝の差が2倍以上あるとき、1番人気の単勝を500円。"
    }

    ''' <summary>
    ''' The window starts at 1360×960 with a 1120×820 minimum; OnLoad reduces both to fit the
    ''' screen.
    ''' </summary>
    Public Sub New(store As StrategyStore, settings As AppSettings, clock As IClock,
                    getRaceData As Func(Of StrategyRaceData), isAutoOn As Func(Of Boolean), log As Action(Of String))
        _store = store
        _settings = settings
        _clock = clock
        _getRaceData = getRaceData
        _isAutoOn = isAutoOn
        _log = log
        Me.Text = Caption
        BackColor = LightTheme.PageColor
        ForeColor = LightTheme.TextColor
        Font = LightTheme.BodyFont
        If Theme.AppIcon IsNot Nothing Then
            Me.Icon = Theme.AppIcon
        End If
        Size = New Drawing.Size(1360, 960)
        MinimumSize = New Drawing.Size(1120, 820)    ' 左の作り方も右の一覧も詰まりすぎない広さ
        StartPosition = FormStartPosition.Manual     ' OnLoad で主画面のまん中へ出す

        ' Two equal columns in one full-height row: the draft card on the left and the list on the
        ' right, with 12-pixel margins forming the gap between them.
        Dim mainLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        mainLayout.BackColor = LightTheme.PageColor
        mainLayout.Padding = New Padding(28, 20, 28, 28)
        With mainLayout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            ' 行の高さは窓いっぱい。左の作り方と右の一覧を、上から下までいっぱいに使う
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            Dim newCard = BuildNewCard()
            newCard.Margin = New Padding(0, 0, 12, 0)
            Dim listCard = BuildListCard()
            listCard.Margin = New Padding(12, 0, 0, 0)
            .Controls.Add(newCard, 0, 0)
            .Controls.Add(listCard, 1, 0)
        End With
        ' Add order matters for docking: the control added last is docked first, so the header
        ' sits at the top, the banner below it, and the card layout fills the rest.
        Controls.Add(mainLayout)
        Controls.Add(BuildBanner())      ' 上に出す案内（準備中のお知らせ・使い方）
        Controls.Add(BuildHeader())

        ' 並んでいる買い方が書き込まれたら一覧を更新する（この窓が開いたまま別の場所で保存された分も並ぶ）
        AddHandler _store.Changed, AddressOf OnStoreChanged
        ' 自動購入の状態が変わったら、窓の上の案内も書き換える
        AddHandler _timer.Tick, Sub(s, e) UpdateAutoNote()
        ' The initial state is drawn before the window is shown, so the first paint is complete;
        ' the timer starts only in OnShown.
        UpdateMode()
        RenderDraft()
        ReloadList()
        UpdateAutoNote()
    End Sub

    ''' <summary>上から tops、残りいっぱいに fill、下に bottoms を並べる。</summary>
    Friend Shared Sub Stack(host As Control, tops As Control(), fill As Control, Optional bottoms As Control() = Nothing)
        Dim bottomItems As Control() = If(bottoms, Array.Empty(Of Control)())
        ' TabIndex follows the visual order: tops, then the fill control, then the bottoms.
        Dim index As Integer = 0
        For Each c As Control In tops.Concat(New Control() {fill}).Concat(bottomItems)
            c.TabIndex = index
            index += 1
        Next
        ' The fill control is added first and the tops last, in reverse, because the control added
        ' last is docked first. So tops(0) ends up at the very top, and the fill control takes
        ' whatever space is left.
        fill.Dock = DockStyle.Fill
        host.Controls.Add(fill)
        For Each c As Control In bottomItems
            c.Dock = DockStyle.Bottom
            host.Controls.Add(c)
        Next
        For i As Integer = tops.Length - 1 To 0 Step -1
            tops(i).Dock = DockStyle.Top
            host.Controls.Add(tops(i))
        Next
    End Sub

    ''' <summary>
    ''' A plain spacer panel that Tab skips.
    ''' </summary>
    Friend Shared Function Gap(gapHeight As Integer) As Control
        Dim spacer As New Panel()
        spacer.Height = gapHeight
        spacer.TabStop = False
        Return spacer
    End Function

    ''' <summary>
    ''' Height of one line of the font, measured on a single character with unbounded size and no
    ''' padding.
    ''' </summary>
    Friend Shared Function LineHeight(measureFont As Font) As Integer
        Return TextRenderer.MeasureText("あ", measureFont, New Drawing.Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Height
    End Function

    ''' <summary>
    ''' One body line plus padY above and below, plus 2: padY 10 gives the line height plus 22.
    ''' </summary>
    Friend Shared Function ButtonHeight(padY As Integer) As Integer
        Return LineHeight(LightTheme.BodyFont) + padY * 2 + 2
    End Function

    ''' <summary>
    ''' Fixed single-line height; long text ends in an ellipsis, and &amp; is shown as written.
    ''' </summary>
    Friend Shared Function SubHeading(label As Label, headingText As String) As Label
        label.Text = headingText
        label.Font = LightTheme.SubheadingFont
        label.ForeColor = LightTheme.TextColor
        label.Height = LineHeight(LightTheme.SubheadingFont) + 4
        label.TextAlign = ContentAlignment.MiddleLeft
        label.AutoEllipsis = True
        label.UseMnemonic = False
        Return label
    End Function

    Friend Shared Function Description(label As WrapLabel, descriptionText As String) As WrapLabel
        label.Font = LightTheme.SmallFont
        label.ForeColor = LightTheme.MutedColor
        label.Text = descriptionText
        Return label
    End Function

    ''' <summary>
    ''' The top margin centres the label in a row of rowHeight: a 40-pixel row and a 20-pixel label
    ''' give 10. A colour left as Nothing is empty and falls back to the body colour.
    ''' </summary>
    Friend Shared Function RowLabel(labelText As String, rowHeight As Integer, Optional labelFont As Font = Nothing, Optional color As Color = Nothing, Optional leftMargin As Integer = 0) As Label
        Dim lbl As New Label With {.Text = labelText, .AutoSize = True, .Font = If(labelFont, LightTheme.BodyFont), .UseMnemonic = False, .ForeColor = If(color.IsEmpty, LightTheme.BodyColor, color)}
        lbl.Margin = New Padding(leftMargin, Math.Max(0, (rowHeight - lbl.PreferredHeight) \ 2), 8, 0)
        Return lbl
    End Function

    ''' <summary>
    ''' Makes the box a read-only area that Tab skips and that does not detect URLs, then wraps it
    ''' in a bordered LightField.
    ''' </summary>
    Friend Shared Function ContentField(box As RichTextBox) As LightField
        box.ReadOnly = True
        box.BorderStyle = BorderStyle.None
        box.ForeColor = LightTheme.BodyColor
        box.Font = LightTheme.BodyFont
        box.DetectUrls = False
        box.TabStop = False
        Return New LightField(box, True, LightTheme.LineColor, New Padding(20, 16, 4, 12), False)
    End Function

    ''' <summary>
    ''' The header places its children by hand on each Layout. The title sits 28 pixels from the
    ''' left, the auto-buying chip and note follow it, and the board button sits 28 pixels from the
    ''' right edge, all centred vertically. Its height is the taller of title and chip, plus 36.
    ''' </summary>
    Private Function BuildHeader() As Control
        Dim header As New Panel With {.Dock = DockStyle.Top, .BackColor = LightTheme.CardColor}
        Dim title As New Label With {.Text = Caption, .Font = LightTheme.TitleFont, .ForeColor = LightTheme.TextColor, .AutoSize = True, .UseMnemonic = False}
        _autoNote.AutoSize = True
        _autoNote.Font = LightTheme.BodyFont
        _autoNote.ForeColor = LightTheme.BodyColor
        _autoNote.UseMnemonic = False
        _boardButton.FitPadding = 20
        _boardButton.Text = "みんなの買い方"
        _boardButton.Height = ButtonHeight(8)
        AddHandler _boardButton.Click, Sub(s, e) OpenBoard()
        header.Controls.AddRange(New Control() {title, _autoChip, _autoNote, _boardButton})
        header.Height = Math.Max(title.PreferredHeight, _autoChip.Height) + 36
        AddHandler header.Layout, Sub(s, e)
                                      Dim middle As Integer = header.Height \ 2
                                      title.Location = New Point(28, middle - title.Height \ 2)
                                      _autoChip.Location = New Point(title.Right + 28, middle - _autoChip.Height \ 2)
                                      _autoNote.Location = New Point(_autoChip.Right + 10, middle - _autoNote.Height \ 2)
                                      _boardButton.Location = New Point(header.Width - 28 - _boardButton.Width, middle - _boardButton.Height \ 2)
                                  End Sub
        ' Draws the bottom separator line; Resize invalidates the header so the line is redrawn at
        ' the new width.
        AddHandler header.Paint, Sub(s, e)
                                     Using linePen As New Pen(LightTheme.LineColor)
                                         e.Graphics.DrawLine(linePen, 0, header.Height - 1, header.Width, header.Height - 1)
                                     End Using
                                 End Sub
        AddHandler header.Resize, Sub(s, e) header.Invalidate()
        Return header
    End Function

    ''' <summary>
    ''' The lock flag picks warning colours and the not-yet-available text; otherwise a short
    ''' explanation of how strategies are used is shown.
    ''' </summary>
    Private Function BuildBanner() As Control
        Dim locked As Boolean = FeatureLock.StrategyCreationLocked
        _bannerHost.Dock = DockStyle.Top
        _bannerHost.BackColor = LightTheme.PageColor
        _bannerHost.Padding = New Padding(28, 20, 28, 0)
        _bannerCard.Dock = DockStyle.Fill
        _bannerCard.Radius = 8.0F
        _bannerCard.Padding = New Padding(16, 12, 16, 12)
        _bannerCard.BackColor = If(locked, LightTheme.WarnBackColor, LightTheme.CardColor)
        _bannerCard.BorderColor = If(locked, LightTheme.WarnLineColor, LightTheme.LineColor)
        _banner.Dock = DockStyle.Top
        _banner.Font = LightTheme.BodyFont
        _banner.ForeColor = If(locked, LightTheme.WarnTextColor, LightTheme.BodyColor)
        _banner.Text = If(locked, "買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。準備ができしだい、アップデートでお知らせします。", "買い方を文章で伝えると、AI がアプリ用の買い方にします。ON にした買い方は、メイン画面の「自動購入」を開始しているあいだ、条件に合ったレースで自動で購入します（テストにした買い方は、判定だけ）。")
        _bannerCard.Controls.Add(_banner)
        _bannerHost.Controls.Add(_bannerCard)
        ' The host height follows the wrapped text: each size change of the label refits it.
        AddHandler _banner.SizeChanged, Sub(s, e) FitBanner()
        FitBanner()
        Return _bannerHost
    End Function

    ''' <summary>
    ''' Host padding (20 top, 0 bottom) plus card padding (12 + 12) plus the label height plus 2, so
    ''' a 40-pixel label gives 86.
    ''' </summary>
    Private Sub FitBanner()
        Dim wanted As Integer = _bannerHost.Padding.Vertical + _bannerCard.Padding.Vertical + _banner.Height + 2
        If _bannerHost.Height <> wanted Then
            _bannerHost.Height = wanted
        End If
    End Sub

    ''' <summary>
    ''' Appends one line at the end in the given colour and weight: the empty selection at the end
    ''' takes the formatting, and the appended text inherits it. Each call adds a trailing LF, so an
    ''' empty string adds a blank line; a colour left as Nothing means the body colour.
    ''' </summary>
    Friend Shared Sub Add(box As RichTextBox, line As String, Optional color As Color = Nothing, Optional bold As Boolean = False)
        box.SelectionStart = box.TextLength
        box.SelectionLength = 0
        box.SelectionColor = If(color.IsEmpty, LightTheme.BodyColor, color)
        box.SelectionFont = If(bold, LightTheme.BodyBoldFont, LightTheme.BodyFont)
        box.AppendText(line & vbLf)
    End Sub

    ''' <summary>
    ''' Called after the last Add: applies 1.35 line spacing, then moves the caret to the start and
    ''' scrolls there so the box opens at the top.
    ''' </summary>
    Friend Shared Sub FinishBox(box As RichTextBox)
        LightTheme.SetLineSpacing(box, 1.35)
        box.SelectionStart = 0
        box.SelectionLength = 0
        box.ScrollToCaret()
    End Sub
End Class
