' Provides a window for browsing a shared board of purchase strategies and for posting, editing,
' deleting, reporting and importing entries through BoardClient. On show, LoadMeAsync fetches this
' PC's account status and ShowMe reflects it in the header. ReloadAsync then loads a page of posts
' into _posts, and FillGrid/FillRows mirror that list into the grid. Selection runs through
' ShowSelectedAsync into ShowDetail, which fills the right pane and calls UpdateButtons. Two
' version counters drop responses that arrive after a newer request, _filling mutes selection
' events while rows are rebuilt, and SetBusy makes the board-changing actions exclusive. An import
' parses the downloaded JSON with StrategyShare.Parse and hands the result to the injected
' importer delegate.
Imports LanlaVo.Core.Updates
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Strategies

''' <summary>
''' みんなの買い方（投稿の掲示板）を見る・投稿する・取り込む画面
''' </summary>
Partial Friend NotInheritable Class BoardForm

    Private Const Caption As String = "みんなの買い方"
    ''' <summary>
    ''' One HttpClient is shared by every instance of the form and passed to each BoardClient call,
    ''' so no request creates its own connection.
    ''' </summary>
    Private Shared ReadOnly Http As New System.Net.Http.HttpClient()

    ''' <summary>
    ''' The order of this array must match the order of the items in the sort combo box, because
    ''' ReloadAsync turns the combo's SelectedIndex back into a BoardSort by indexing this array.
    ''' </summary>
    Private Shared ReadOnly SortChoices As (Sort As BoardSort, Text As String)() = New (BoardSort, String)() {
        (BoardSort.Newest, "新しい順"),
        (BoardSort.Downloads, "ダウンロードの多い順"),
        (BoardSort.Recent, "この30日の人気")
    }

    Private ReadOnly _store As StrategyStore
    Private ReadOnly _settings As AppSettings
    Private ReadOnly _clock As IClock
    ''' <summary>
    ''' Receives the parse result and a readable label from ImportAsync; the result is passed on as
    ''' is, together with any Problems it lists.
    ''' </summary>
    Private ReadOnly _importer As Action(Of StrategyShareResult, String)
    Private ReadOnly _log As Action(Of String)

    ''' <summary>
    ''' Holds every page loaded so far. The grid rows mirror this list one to one and in the same
    ''' order, and each row's Tag is the matching BoardPost.
    ''' </summary>
    Private ReadOnly _posts As New List(Of BoardPost)()
    ''' <summary>
    ''' Zero-based number of the last page loaded; "もっと見る" asks for _page + 1, and a fresh reload
    ''' asks for page 0.
    ''' </summary>
    Private _page As Integer
    Private _hasMore As Boolean

    ''' <summary>
    ''' The last account status from LoadMeAsync. It stays Nothing until the first response arrives,
    ''' and PostAsync and SetBusy test it before allowing a post.
    ''' </summary>
    Private _me As BoardResult
    ''' <summary>
    ''' Incremented by every ReloadAsync call; a list response is applied only if no later reload
    ''' has started, so an older, slower reply cannot overwrite a newer one.
    ''' </summary>
    Private _listVersion As Integer
    ''' <summary>
    ''' Same guard as _listVersion, but for detail fetches in ShowSelectedAsync, so a quick change
    ''' of selection discards the earlier post's reply.
    ''' </summary>
    Private _detailVersion As Integer
    ''' <summary>
    ''' The post shown in the right pane. After GetAsync returns, this can be the fetched copy
    ''' rather than the list object, so it may carry StrategyJson that the list entry lacks.
    ''' </summary>
    Private _shown As BoardPost
    ''' <summary>
    ''' Set only when ShowDetail parsed the shown post's content successfully; EditAsync passes it
    ''' to the edit dialog.
    ''' </summary>
    Private _shownStrategy As PurchaseStrategy
    ''' <summary>
    ''' True while a post, import, report, edit, delete or nickname request is running. Those
    ''' methods return early when it is set, but list reloads do not check it.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' True only while FillRows rebuilds the grid, so the many SelectionChanged events raised by
    ''' clearing and re-adding rows do not each start a detail fetch.
    ''' </summary>
    Private _filling As Boolean
    ''' <summary>
    ''' The text OnGridPaint draws when the grid has no rows: a loading line, an error message from
    ''' the server, or one of the "nothing found" texts chosen in ReloadAsync.
    ''' </summary>
    Private _emptyText As String = "読み込んでいます…"
    ''' <summary>
    ''' The board endpoint is resolved once per form from an environment variable, with a built-in
    ''' default, through JraUrls.BaseFrom.
    ''' </summary>
    Private _url As String = Core.Jra.JraUrls.BaseFrom(Environment.GetEnvironmentVariable("LANLAVO_BOARD_URL"), "https://board.example/horse/api/board.php")

    ''' <summary>
    ''' Builds the whole window synchronously, but makes no network call; the first requests are
    ''' made in OnShown.
    ''' </summary>
    Public Sub New(store As StrategyStore, settings As AppSettings, clock As IClock,
        importer As Action(Of StrategyShareResult, String), log As Action(Of String))
        _store = store
        _settings = settings
        _clock = clock
        _importer = importer
        _log = log

        Text = Caption
        BackColor = LightTheme.PageColor
        ForeColor = LightTheme.TextColor
        Font = LightTheme.BodyFont
        If Theme.AppIcon IsNot Nothing Then Icon = Theme.AppIcon
        Size = New Size(1320, 900)
        MinimumSize = New Size(1080, 720)
        ' Manual placement because OnLoad computes the position itself, centring on the owner or
        ' on the screen under the cursor.
        StartPosition = FormStartPosition.Manual

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = LightTheme.PageColor,
            .Padding = New Padding(28, 20, 28, 28)
        }
        ' The list card gets 58% of the width and the detail card 42%, with 12 px margins facing
        ' each other, which gives a 24 px gap between them.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim listCard As Control = BuildListCard()
        listCard.Margin = New Padding(0, 0, 12, 0)
        Dim detailCard As Control = BuildDetailCard()
        detailCard.Margin = New Padding(12, 0, 0, 0)
        layout.Controls.Add(listCard, 0, 0)
        layout.Controls.Add(detailCard, 1, 0)
        Controls.Add(layout)

        ' Top-docked controls that are added later are laid out first, so the header ends up at
        ' the very top with the banner under it, and the Fill layout added before both takes the
        ' rest.
        Controls.Add(BuildBanner())
        Controls.Add(BuildHeader())

        ' Starts the header in its "checking" state with posting disabled, and fills the right
        ' pane with the guidance text until OnShown loads real data.
        ShowMe(Nothing)
        ShowDetail(Nothing)
    End Sub

    ''' <summary>上の案内の帯（説明の文の高さに合わせる）</summary>
    Private Function BuildBanner() As Control
        Dim band As New Panel() With {
            .Dock = DockStyle.Top,
            .BackColor = LightTheme.PageColor,
            .Padding = New Padding(28, 20, 28, 0)
        }
        Dim card As New LightCard() With {
            .Dock = DockStyle.Fill,
            .Radius = 8,
            .Padding = New Padding(16, 12, 16, 12)
        }
        Dim note As New WrapLabel() With {
            .Dock = DockStyle.Top,
            .Font = LightTheme.BodyFont,
            .ForeColor = LightTheme.BodyColor,
            .Text = "ZalriVan Horse を使っている人どうしで、買い方を見せ合う掲示板です。" &
                    "「公開」の買い方は、中身を見て取り込めます。「非公開」の買い方は、説明だけを見られます。" &
                    "取り込んだ買い方は OFF で始まります。中身を確かめ、まず「テスト」で試してから ON にしてください。"
        }
        card.Controls.Add(note)
        band.Controls.Add(card)
        ' The band's height has to follow the wrapped text. For example, with 20 px of band
        ' padding at the top, 24 px of card padding and a 60 px note, the result is 20 + 24 + 60 +
        ' 2 = 106. The height is set only when it differs, so an unchanged value triggers no extra
        ' layout pass.
        Dim resize = Sub()
                         Dim h As Integer = band.Padding.Vertical + card.Padding.Vertical + note.Height + 2
                         If band.Height <> h Then band.Height = h
                     End Sub
        ' A WrapLabel's height changes when its width changes, so the band is resized each time
        ' the note resizes, and once right away for the initial size.
        AddHandler note.SizeChanged, Sub(s, e) resize.Invoke()
        resize.Invoke()
        Return band
    End Function

    ''' <summary>
    ''' DropDownList means only the listed choices can be selected; nothing can be typed in. The 10
    ''' px right margin spaces the controls in the flow row.
    ''' </summary>
    Private Shared Sub StyleCombo(box As ComboBox, width As Integer)
        box.DropDownStyle = ComboBoxStyle.DropDownList
        box.FlatStyle = FlatStyle.Flat
        box.BackColor = LightTheme.FieldColor
        box.ForeColor = LightTheme.TextColor
        box.Font = LightTheme.BodyFont
        box.Width = width
        box.Margin = New Padding(0, 0, 10, 0)
    End Sub

    Private Function BuildListCard() As Control
        Dim card As New LightCard() With {.Dock = DockStyle.Fill, .Padding = New Padding(24)}

        Dim heading As New SectionHeading() With {.Number = 1, .Height = Math.Max(32, StrategyForm.LineHeight(LightTheme.HeadingFont) + 4)}
        heading.SetTitle("投稿", "")

        Dim rowHeight As Integer = StrategyForm.ButtonHeight(8)

        StyleCombo(_sortBox, 200)
        For Each choice In SortChoices
            _sortBox.Items.Add(choice.Text)
        Next
        ' Index 0 is the first SortChoices entry (newest first), which is also the default when
        ' ReloadAsync sees an index of -1.
        _sortBox.SelectedIndex = 0

        StyleCombo(_betTypeBox, 140)
        ' Item 0 means "every bet type". ReloadAsync sends an empty bet type whenever index 0 is
        ' selected and sends the item text otherwise, so item 0 must stay first.
        _betTypeBox.Items.Add("すべての馬券")
        For Each name As String In StrategyCatalog.BetTypeNames
            _betTypeBox.Items.Add(name)
        Next
        _betTypeBox.SelectedIndex = 0

        _mineBox.Text = "自分の投稿だけ"
        _mineBox.AutoSize = True
        _mineBox.Font = LightTheme.BodyFont
        _mineBox.ForeColor = LightTheme.BodyColor

        ' SelectionChangeCommitted fires only on a user's change, not when code sets
        ' SelectedIndex, so PostAsync's reset of the sort box does not reload by itself.
        AddHandler _sortBox.SelectionChangeCommitted, Async Sub() Await ReloadAsync()
        AddHandler _betTypeBox.SelectionChangeCommitted, Async Sub() Await ReloadAsync()
        ' CheckedChanged also fires when code sets Checked, so PostAsync's switch to "mine" starts
        ' a reload here as well as its own; the later one wins through _listVersion.
        AddHandler _mineBox.CheckedChanged, Async Sub() Await ReloadAsync()

        Dim sortLine As New FlowLayoutPanel() With {.Height = rowHeight, .WrapContents = False}
        sortLine.Controls.AddRange(New Control() {StrategyForm.RowLabel("並べ方", rowHeight), _sortBox, _betTypeBox, _mineBox})
        For Each c As Control In New Control() {_sortBox, _betTypeBox, _mineBox}
            ' Centres each control vertically in the row through its top margin. For example, a 36
            ' px row with a 24 px combo gives (36 − 24) \ 2 = 6; a control taller than the row
            ' gets 0.
            c.Margin = New Padding(c.Margin.Left, Math.Max(0, (rowHeight - c.PreferredSize.Height) \ 2), c.Margin.Right, 0)
        Next

        _queryBox.BorderStyle = BorderStyle.None
        _queryBox.Font = LightTheme.BodyFont
        _queryBox.ForeColor = LightTheme.TextColor
        ' Caps the search text at 50 characters; the box's text is sent unchanged as the query in
        ' ReloadAsync.
        _queryBox.MaxLength = 50
        _queryBox.SetPlaceholder("名前・説明・ニックネームで探す")
        ' Enter runs the search. Suppressing the key press keeps the single-line box from beeping
        ' or taking the key as input.
        AddHandler _queryBox.KeyDown, Async Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Await ReloadAsync()
                                          End If
                                      End Sub
        Dim queryField As New LightField(_queryBox, False, Nothing, Nothing, True) With {.Size = New Size(320, rowHeight), .Margin = New Padding(0, 0, 10, 0)}
        _searchButton.FitPadding = 18
        _searchButton.Text = "探す"
        _searchButton.Height = rowHeight
        AddHandler _searchButton.Click, Async Sub() Await ReloadAsync()
        Dim reload As New LightButton(LightButtonKind.Secondary) With {.FitPadding = 18}
        reload.Text = "最新にする"
        reload.Height = rowHeight
        ' Refreshes the account status first and then the list, one after the other, so the header
        ' and the list both reflect the server's current state.
        AddHandler reload.Click, Async Sub()
                                     Await LoadMeAsync()
                                     Await ReloadAsync()
                                 End Sub
        Dim searchLine As New FlowLayoutPanel() With {.Height = rowHeight, .WrapContents = False}
        searchLine.Controls.AddRange(New Control() {queryField, _searchButton, reload})

        LightTheme.StyleGrid(_grid)
        _grid.MultiSelect = False
        _grid.ShowCellToolTips = True

        ' 公開は、取り込める「公開」の買い方／非公開は、説明だけを見られる「非公開」
        For Each c In New (Name As String, Header As String, Sample As String, Weight As Single, NumberRight As Boolean)() {
            ("vis", "公開", "", 0.0F, False),
            ("title", "名前", "", 170.0F, False),
            ("nick", "投稿者", "", 90.0F, False),
            ("bet", "馬券", "3連単", 0.0F, False),
            ("dl", "取り込み", "9,999", 0.0F, True),
            ("recent", "30日", "9,999", 0.0F, True),
            ("date", "投稿日", "2026/12/31", 0.0F, False)
        }
            Dim col As New DataGridViewTextBoxColumn()
            col.Name = c.Name
            col.HeaderText = c.Header
            col.SortMode = DataGridViewColumnSortMode.NotSortable
            ' A positive weight makes the column share the free width. The chip column is sized
            ' from a chip, and the rest fit the wider of the header and a sample value, plus 22 px
            ' for padding.
            If c.Weight > 0 Then
                col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                col.FillWeight = c.Weight
                col.MinimumWidth = 60
            ElseIf c.Name = "vis" Then
                ' Sized from the chip for "隠された" plus 16 px, so the chip drawn in
                ' OnGridCellPainting (inset 8 px, at most cell width − 12) fits inside the cell.
                col.Width = LightTheme.ChipSize("隠された", LightTheme.SmallBoldFont, False, 10, 24).Width + 16
            Else
                col.Width = Math.Max(TextRenderer.MeasureText(c.Header, LightTheme.SmallBoldFont).Width,
                    TextRenderer.MeasureText(c.Sample, LightTheme.BodyFont).Width) + 22
            End If
            If c.NumberRight Then
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            _grid.Columns.Add(col)
        Next
        ' Columns are found by name here, but FillRows, ImportAsync and OnGridCellPainting use
        ' indexes 0, 1, 4 and 5, so changing the order of the column array breaks those methods.
        _grid.Columns("title").DefaultCellStyle.Font = LightTheme.BodyBoldFont
        _grid.Columns("date").DefaultCellStyle.ForeColor = LightTheme.MutedColor

        AddHandler _grid.CellPainting, AddressOf OnGridCellPainting
        AddHandler _grid.Paint, AddressOf OnGridPaint
        ' Rounded clipping depends on the control's size, so it is reapplied on every resize. With
        ' no rows the grid is repainted so that the centred empty-state text moves with the new
        ' size.
        AddHandler _grid.Resize, Sub()
                                     LightTheme.ClipRounded(_grid, 7)
                                     If _grid.Rows.Count = 0 Then _grid.Invalidate()
                                 End Sub
        ' Fires for user clicks and for selection changes made in code; ShowSelectedAsync ignores
        ' those raised while _filling is set.
        AddHandler _grid.SelectionChanged, Async Sub() Await ShowSelectedAsync()
        ' RowIndex is −1 for the header row, so double-clicking a column header does not start an
        ' import.
        AddHandler _grid.CellDoubleClick, Async Sub(s, e)
                                              If e.RowIndex >= 0 Then Await ImportAsync()
                                          End Sub

        Dim gridCard As New LightCard() With {.Radius = 8, .Padding = New Padding(1)}
        _grid.Dock = DockStyle.Fill
        gridCard.Controls.Add(_grid)

        Dim bottomH As Integer = StrategyForm.ButtonHeight(10)
        _countLabel.AutoSize = True
        _countLabel.Font = LightTheme.SmallFont
        _countLabel.ForeColor = LightTheme.MutedColor
        _countLabel.UseMnemonic = False
        _moreButton.FitPadding = 18
        _moreButton.Text = "もっと見る"
        _moreButton.Height = bottomH
        _moreButton.Visible = False
        AddHandler _moreButton.Click, Async Sub() Await ReloadAsync(append:=True)
        _postButton.FitPadding = 24
        _postButton.Text = "＋ 投稿する"
        _postButton.Height = bottomH
        _postButton.Enabled = False
        AddHandler _postButton.Click, Async Sub() Await PostAsync(Nothing)
        Dim bottomBar As New Panel() With {.Height = bottomH}
        bottomBar.Controls.AddRange(New Control() {_countLabel, _moreButton, _postButton})
        ' Puts the post button on the right and the "more" button at the left. The count label
        ' follows the "more" button when it is visible and starts at x 0 otherwise, and it is
        ' centred vertically in the bar's height.
        AddHandler bottomBar.Layout, Sub()
                                          _postButton.Location = New Point(bottomBar.Width - _postButton.Width, 0)
                                          _moreButton.Location = New Point(0, 0)
                                          Dim labelLeft As Integer = If(_moreButton.Visible, _moreButton.Right + 12, 0)
                                          _countLabel.Location = New Point(labelLeft, (bottomH - _countLabel.Height) \ 2)
                                      End Sub

        ' The grid card sits between the fixed rows above and below it, so the list takes whatever
        ' height the card has left.
        StrategyForm.Stack(card,
            {heading, StrategyForm.Gap(14), sortLine, StrategyForm.Gap(10), searchLine, StrategyForm.Gap(14)},
            gridCard,
            {StrategyForm.Gap(14), bottomBar})
        Return card
    End Function

    Private Function BuildDetailCard() As Control
        Dim card As New LightCard() With {.Dock = DockStyle.Fill, .Padding = New Padding(24)}

        Dim heading As New SectionHeading() With {.Number = 2, .Height = Math.Max(32, StrategyForm.LineHeight(LightTheme.HeadingFont) + 4)}
        heading.SetTitle("選んだ投稿", "")

        Dim field As LightField = StrategyForm.ContentField(_detail)

        Dim rowHeight As Integer = StrategyForm.ButtonHeight(10)
        Dim buttons As New FlowLayoutPanel() With {.Height = rowHeight, .WrapContents = False}
        For Each item In New (LightButton, String)() {
            (_importButton, "取り込む"), (_reportButton, "通報…"), (_editButton, "直す…"), (_deleteButton, "削除")}
            ' The import button gets extra padding (26 instead of 18) so that it stands out as the
            ' main action.
            item.Item1.FitPadding = If(item.Item1 Is _importButton, 26, 18)
            item.Item1.Text = item.Item2
            item.Item1.Height = rowHeight
            buttons.Controls.Add(item.Item1)
        Next
        AddHandler _importButton.Click, Async Sub() Await ImportAsync()
        AddHandler _reportButton.Click, Async Sub() Await ReportAsync()
        AddHandler _editButton.Click, Async Sub() Await EditAsync()
        AddHandler _deleteButton.Click, Async Sub() Await DeleteAsync()

        Dim hint As WrapLabel = StrategyForm.Description(New WrapLabel(),
            "取り込んだ買い方は、「自動購入の買い方」の画面の左の欄に出ます（まだ保存していません）。中身を確かめてから保存してください。")
        hint.Font = LightTheme.TinyFont

        StrategyForm.Stack(card,
            {heading, StrategyForm.Gap(14)},
            field,
            {StrategyForm.Gap(14), buttons, StrategyForm.Gap(8), hint})
        Return card
    End Function

    ''' <summary>公開／非公開の欄を色の付いた印にする</summary>
    Private Sub OnGridCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Only data cells in column 0 (the visibility column) are custom drawn; rows without a
        ' BoardPost tag fall back to default painting.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 0 Then Return
        Dim post As BoardPost = TryCast(_grid.Rows(e.RowIndex).Tag, BoardPost)
        If post Is Nothing Then Return
        ' Paints background, border and selection highlight first, so a selected row keeps its
        ' highlight behind the chip.
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground)

        Dim txt As String
        Dim back As Color
        Dim fore As Color
        ' The hidden state is checked before the public state, so a hidden public post shows the
        ' warning chip.
        If post.IsHidden Then
            txt = "隠された" : back = LightTheme.WarnBackColor : fore = LightTheme.DangerColor
        ElseIf post.IsPublic Then
            txt = "公開" : back = LightTheme.GreenChipBack : fore = LightTheme.GreenChipText
        Else
            txt = "非公開" : back = LightTheme.GrayChipBack : fore = LightTheme.GrayChipText
        End If
        Dim size As Size = LightTheme.ChipSize(txt, LightTheme.SmallBoldFont, False, 10, 26)
        ' The chip sits 8 px from the cell's left edge, centred vertically, and its width is
        ' capped at the cell width − 12. For example, a 90 px chip in an 80 px cell is drawn 68 px
        ' wide.
        Dim rect As New Rectangle(e.CellBounds.X + 8,
            e.CellBounds.Y + (e.CellBounds.Height - size.Height) \ 2,
            Math.Min(size.Width, e.CellBounds.Width - 12), size.Height)
        LightTheme.DrawChip(e.Graphics, rect, txt, back, fore, LightTheme.SmallBoldFont, Nothing, Nothing, 10)
        ' Marks the cell as handled, so the default painting does not draw the cell's empty text
        ' over the chip.
        e.Handled = True
    End Sub

    Private Sub OnGridPaint(sender As Object, e As PaintEventArgs)
        If _grid.Rows.Count <= 0 Then
            Dim headerHeight As Integer = If(_grid.ColumnHeadersVisible, _grid.ColumnHeadersHeight, 0)
            ' Covers the area below the column headers with 12 px side insets; the Math.Max(1, …)
            ' keeps the rectangle from having a zero or negative size in a very small grid.
            Dim rect As New Rectangle(12, headerHeight, Math.Max(1, _grid.ClientSize.Width - 24),
                Math.Max(1, _grid.ClientSize.Height - headerHeight))
            ' NoPrefix keeps an "&" in a server message from being drawn as a mnemonic underline.
            TextRenderer.DrawText(e.Graphics, _emptyText, LightTheme.BodyFont, rect, LightTheme.FaintColor,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix)
        End If
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Centres on the owner window when it exists and is not minimized; otherwise it uses the
        ' working area of the screen under the mouse pointer.
        Dim monitor As Rectangle = If(Owner IsNot Nothing AndAlso Owner.WindowState <> FormWindowState.Minimized,
            Owner.Bounds, Screen.FromPoint(Cursor.Position).WorkingArea)
        Dim area As Rectangle = Screen.FromRectangle(monitor).WorkingArea
        ' Both the minimum size and the size are reduced to the working area, so the form fits on
        ' small screens. For example, a 1280×700 area turns 1320×900 into 1280×700 and the minimum
        ' into 1080×700.
        MinimumSize = New Size(Math.Min(MinimumSize.Width, area.Width), Math.Min(MinimumSize.Height, area.Height))
        Size = New Size(Math.Min(Width, area.Width), Math.Min(Height, area.Height))
        ' Centres on the chosen rectangle. For example, an owner at x 0 that is 1920 px wide and a
        ' 1320 px form give x = (1920 − 1320) \ 2 = 300.
        Dim x As Integer = monitor.Left + (monitor.Width - Me.Width) \ 2
        Dim y As Integer = monitor.Top + (monitor.Height - Me.Height) \ 2
        ' Clamps the centred position so the whole form stays inside the working area, even when
        ' the owner window reaches past the screen edge.
        Location = New Point(Math.Max(area.Left, Math.Min(x, area.Right - Me.Width)),
            Math.Max(area.Top, Math.Min(y, area.Bottom - Me.Height)))
    End Sub

    ''' <summary>
    ''' Builds new credentials for every request from the hardware id, the license key, the display
    ''' version and the admin token, so a license key changed in settings is used on the next call.
    ''' </summary>
    Private Function Auth() As BoardAuth
        Return New BoardAuth(LicenseManager.HardwareId, _settings.License.Key,
            AppVersion.ToDisplay(AppUpdate.CurrentVersion), LicenseManager.AdminToken)
    End Function

    Private Function BoardUrl() As String
        Return _url
    End Function

    ''' <summary>このPCの投稿状況を上の帯に出す</summary>
    Private Sub ShowMe(res As BoardResult)
        ' Shows one of five states: Nothing is "still checking", a failed request shows the
        ' server's message, a PC that cannot post can still view and import, a missing nickname
        ' still allows posting (PostAsync asks for one first), and otherwise the nickname and the
        ' daily quota appear.
        _me = res
        If res Is Nothing Then
            _meChip.SetChip("確かめています…", LightTheme.GrayChipBack, LightTheme.GrayChipText)
            _meNote.Text = ""
            _nicknameButton.Visible = False
            _postButton.Enabled = False
        ElseIf Not res.Ok Then
            _meChip.SetChip("使えません", LightTheme.WarnBackColor, LightTheme.DangerColor)
            _meNote.Text = res.Message
            _nicknameButton.Visible = False
            _postButton.Enabled = False
        ElseIf Not res.CanPost Then
            _meChip.SetChip("見る・取り込む", LightTheme.BlueChipBack, LightTheme.BlueChipText)
            _meNote.Text = If(res.Note <> "", res.Note, "投稿は、ライセンスをお持ちの方だけです。")
            _nicknameButton.Visible = False
            _postButton.Enabled = False
        ElseIf res.Nickname = "" Then
            _meChip.SetChip("ニックネームがまだです", LightTheme.WarnBackColor, LightTheme.WarnStrongColor)
            _meNote.Text = "投稿するときに、ほかの人にはニックネームが見えます。"
            _nicknameButton.Text = "ニックネームを決める"
            _nicknameButton.Visible = True
            _postButton.Enabled = True
        Else
            _meChip.SetChip("投稿者: " & res.Nickname, LightTheme.GreenChipBack, LightTheme.GreenChipText)
            ' Admins, and a quota of zero or less, get the "no limit" text. Otherwise the quota is
            ' shown, so PostsPerDay 3 with PostsLast24h 1 reads "24時間に 3 件まで（いま 1 件）".
            _meNote.Text = If(res.IsAdmin OrElse res.PostsPerDay <= 0,
                $"運営（管理者）として使っています。投稿の数に上限はありません（この24時間に {res.PostsLast24h} 件）",
                $"投稿は24時間に {res.PostsPerDay} 件まで（いま {res.PostsLast24h} 件）")
            _nicknameButton.Text = "ニックネームを変える"
            _nicknameButton.Visible = True
            _postButton.Enabled = True
        End If
        ' The chip's width changes with its text, and the header's Layout handler positions the
        ' note and the button relative to the chip, so a new layout pass is forced.
        If _meChip.Parent IsNot Nothing Then _meChip.Parent.PerformLayout()
    End Sub

    ''' <summary>一覧を入れ直す（入れ直すあいだの選択の変化は無視し、最後に1回だけ右の欄を出す）</summary>
    Private Sub FillGrid(selectId As Integer)
        ' Try/Finally clears _filling even if a row fails to add, otherwise every later selection
        ' change would be ignored.
        _filling = True
        Try
            FillRows(selectId)
        Finally
            _filling = False
        End Try
        ' Runs once after the rebuild for the final selection. The task is not awaited, so
        ' FillGrid returns before the detail fetch completes.
        Call ShowSelectedAsync()
    End Sub

    ''' <summary>
    ''' The first cell is left empty because OnGridCellPainting draws the visibility chip in its
    ''' place.
    ''' </summary>
    Private Sub FillRows(selectId As Integer)
        _grid.Rows.Clear()
        For Each p As BoardPost In _posts
            ' Counts use the "#,0" format, so 12345 downloads shows as "12,345"; dates are
            ' shortened by ShortDate.
            Dim row As Integer = _grid.Rows.Add("", p.Title, p.Nickname, p.BetType,
                $"{p.Downloads:#,0}", $"{p.RecentDownloads:#,0}", ShortDate(p.CreatedAt))
            _grid.Rows(row).Tag = p
            _grid.Rows(row).Cells(1).ToolTipText = p.Title
            _grid.Rows(row).Cells(4).ToolTipText = "取り込んだ人の数（1人1回。投稿した人は数えません）"
            _grid.Rows(row).Cells(5).ToolTipText = "この30日に取り込んだ人の数"
        Next
        _grid.ClearSelection()
        Dim selected As Boolean = False
        ' A positive selectId selects that post and makes its title cell current, which also
        ' scrolls the row into view. An id not found in the list falls back to the first row.
        If selectId > 0 Then
            For Each row As DataGridViewRow In _grid.Rows
                If CType(row.Tag, BoardPost).Id = selectId Then
                    row.Selected = True
                    _grid.CurrentCell = row.Cells(1)
                    selected = True
                    Exit For
                End If
            Next
        End If
        ' With no selectId, or an id that is not in the list, the first row is selected so the
        ' right pane always shows something when posts exist.
        If Not selected AndAlso _grid.Rows.Count > 0 Then _grid.Rows(0).Selected = True
        ' For example, 20 posts with more pages read "20 件（続きがあります）"; with no posts the label is
        ' empty and the grid paints _emptyText instead.
        _countLabel.Text = If(_posts.Count = 0, "", $"{_posts.Count} 件{If(_hasMore, "（続きがあります）", "")}")
        _moreButton.Visible = _hasMore
        If _moreButton.Parent IsNot Nothing Then _moreButton.Parent.PerformLayout()
        _grid.Invalidate()
    End Sub

    ''' <summary>
    ''' Parses the server's timestamp with the invariant culture and shows only the date part as
    ''' year/month/day; text that does not parse is shown unchanged.
    ''' </summary>
    Private Shared Function ShortDate(serverTime As String) As String
        Dim t As DateTime
        If DateTime.TryParse(serverTime, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, t) Then
            Return t.ToString("yyyy/MM/dd")
        End If
        Return serverTime
    End Function

    Private Function SelectedPost() As BoardPost
        ' MultiSelect is off, so at most one row is selected; Nothing here means there is no
        ' selection at all.
        If _grid.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(_grid.SelectedRows(0).Tag, BoardPost)
    End Function

    ''' <summary>右の欄に、1つの投稿の説明と中身を出す</summary>
    Private Sub ShowDetail(p As BoardPost, Optional loadError As String = "")
        ' _shownStrategy is reset on every call, so it holds a strategy only when this call parses
        ' one successfully.
        _shown = p
        _shownStrategy = Nothing
        _detail.Clear()
        With _detail
            If p Is Nothing Then
                StrategyForm.Add(_detail, "左の一覧で投稿を選ぶと、ここに説明と中身が出ます。", LightTheme.MutedColor)
                StrategyForm.Add(_detail, "")
                StrategyForm.Add(_detail, "・「公開」の買い方は、中身（どのレースで・どの馬を・どの馬券で・いくら買うか）を見て、取り込めます。", LightTheme.MutedColor)
                StrategyForm.Add(_detail, "・「非公開」の買い方は、説明だけを見られます（中身は見られず、取り込めません）。", LightTheme.MutedColor)
                StrategyForm.Add(_detail, "・取り込んだ買い方は、「自動購入の買い方」の画面で、中身を確かめてから OFF で保存します。", LightTheme.MutedColor)
                StrategyForm.FinishBox(_detail)
                UpdateButtons()
                Return
            End If

            StrategyForm.Add(_detail, p.Title, LightTheme.AccentHoverColor, True)
            StrategyForm.Add(_detail,
                $"投稿者: {If(p.Nickname = "", "（不明）", p.Nickname)}　｜　{If(p.IsPublic, "公開", "非公開")}" &
                If(p.BetType = "", "", "　｜　" & p.BetType),
                LightTheme.MutedColor)
            StrategyForm.Add(_detail,
                $"取り込み {p.Downloads:#,0} 人（この30日 {p.RecentDownloads:#,0} 人）　｜　投稿 {ShortDate(p.CreatedAt)}" &
                If(p.UpdatedAt <> "" AndAlso ShortDate(p.UpdatedAt) <> ShortDate(p.CreatedAt), "（更新 " & ShortDate(p.UpdatedAt) & "）", ""),
                LightTheme.MutedColor)
            If p.Mine AndAlso p.IsHidden Then
                StrategyForm.Add(_detail, "")
                StrategyForm.Add(_detail, "■ この投稿は隠されています（ほかの人には見えません）", LightTheme.DangerColor, True)
                If p.HiddenReason <> "" Then StrategyForm.Add(_detail, "　" & p.HiddenReason, LightTheme.DangerColor)
                StrategyForm.Add(_detail, "　心当たりが無いときは、サポートへご連絡ください。", LightTheme.DangerColor)
            End If
            StrategyForm.Add(_detail, "")
            StrategyForm.Add(_detail, "■ 説明", LightTheme.TextColor, True)
            For Each line As String In p.Description.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
                StrategyForm.Add(_detail, "　" & line)
            Next
            StrategyForm.Add(_detail, "")

            ' The order of the checks matters: someone else's private post never shows its
            ' content, even if JSON came back; a fetch error is shown next; empty JSON means the
            ' fetch is still pending.
            If Not p.IsPublic AndAlso Not p.Mine Then
                StrategyForm.Add(_detail, "■ 中身は非公開です", LightTheme.TextColor, True)
                StrategyForm.Add(_detail, "　投稿した人が、中身（どのレースで・どの馬を・どう買うか）を見せない設定にしています。取り込めません。", LightTheme.MutedColor)
            ElseIf loadError <> "" Then
                StrategyForm.Add(_detail, "■ 中身を読めませんでした", LightTheme.DangerColor, True)
                StrategyForm.Add(_detail, "　" & loadError, LightTheme.DangerColor)
            ElseIf p.StrategyJson = "" Then
                StrategyForm.Add(_detail, "中身を読んでいます…", LightTheme.MutedColor)
            Else
                ' Parsing uses the injected clock's current time rather than the system clock.
                Dim parsed As StrategyShareResult = StrategyShare.Parse(p.StrategyJson, _clock.Now)
                If Not parsed.Ok Then
                    StrategyForm.Add(_detail, "■ 中身を読めませんでした", LightTheme.DangerColor, True)
                    StrategyForm.Add(_detail, "　" & parsed.Message, LightTheme.DangerColor)
                Else
                    _shownStrategy = parsed.Strategy
                    StrategyForm.Add(_detail, If(p.IsPublic, "■ 中身", "■ 中身（非公開。あなたにだけ見えています）"), LightTheme.TextColor, True)
                    If parsed.Strategy.Summary.Trim() <> "" Then StrategyForm.Add(_detail, "　" & parsed.Strategy.Summary.Trim())
                    For Each line As String In StrategyText.Describe(parsed.Strategy)
                        ' Section lines from StrategyText start with "■", which is swapped for "□"
                        ' so they read as sub-sections of the "■ 中身" heading above them.
                        If line.StartsWith("■", StringComparison.Ordinal) Then
                            StrategyForm.Add(_detail, line.Replace("■", "□"), LightTheme.TextColor, True)
                        Else
                            StrategyForm.Add(_detail, line)
                        End If
                    Next
                    ' Content that parsed but uses things this app version cannot run is listed in
                    ' red, while the content itself is still shown.
                    If parsed.Problems.Count > 0 Then
                        StrategyForm.Add(_detail, "")
                        StrategyForm.Add(_detail, "■ この版のアプリでは使えません", LightTheme.DangerColor, True)
                        For Each problem As String In parsed.Problems
                            StrategyForm.Add(_detail, "　・" & problem, LightTheme.DangerColor)
                        Next
                    End If
                End If
            End If
            StrategyForm.FinishBox(_detail)
        End With
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Import is allowed for public posts and for the user's own posts; report is only for other
    ''' people's posts. Edit and delete appear only on the user's own posts, and every action is
    ''' disabled while _busy is set.
    ''' </summary>
    Private Sub UpdateButtons()
        Dim p As BoardPost = _shown
        _importButton.Enabled = p IsNot Nothing AndAlso (p.IsPublic OrElse p.Mine) AndAlso Not _busy
        _reportButton.Enabled = p IsNot Nothing AndAlso Not p.Mine AndAlso Not _busy
        _editButton.Visible = p IsNot Nothing AndAlso p.Mine
        _deleteButton.Visible = p IsNot Nothing AndAlso p.Mine
        _editButton.Enabled = Not _busy
        _deleteButton.Enabled = Not _busy
        ' With no post shown, the report button stays visible but disabled, so the button row
        ' keeps its shape.
        _reportButton.Visible = p Is Nothing OrElse Not p.Mine
    End Sub

    Private Sub SetBusy(value As Boolean)
        _busy = value
        UseWaitCursor = value
        UpdateButtons()
        ' The post button needs a successful status that allows posting, so it stays off before
        ' LoadMeAsync returns and during any running action.
        _postButton.Enabled = Not value AndAlso _me IsNot Nothing AndAlso _me.Ok AndAlso _me.CanPost
    End Sub

    ''' <summary>
    ''' Async Sub override: the status request finishes before the list request starts, so the
    ''' header shows the status before the list is filled.
    ''' </summary>
    Protected Overrides Async Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ActiveControl = _grid
        Await LoadMeAsync()
        Await ReloadAsync()
    End Sub

    ''' <summary>
    ''' The form can be closed while the request is pending; IsDisposed keeps ShowMe from touching
    ''' controls that have been disposed.
    ''' </summary>
    Private Async Function LoadMeAsync() As Task
        Dim res As BoardResult = Await BoardClient.MeAsync(Http, Auth(), Threading.CancellationToken.None, BoardUrl())
        If Not IsDisposed Then ShowMe(res)
    End Function

    ''' <summary>一覧を読み直す。append のときは「もっと見る」で次のページを足す。</summary>
    Private Async Function ReloadAsync(Optional append As Boolean = False, Optional selectId As Integer = 0) As Task
        ' Captures this reload's number; after the await, a mismatch means a newer reload has
        ' started, and this response is dropped.
        _listVersion += 1
        Dim version As Integer = _listVersion
        ' Appending asks for the next page after the last one loaded; any other reload starts
        ' again at page 0.
        Dim nextPage As Integer = If(append, _page + 1, 0)
        If Not append Then
            _emptyText = "読み込んでいます…"
            _grid.Invalidate()
        End If
        ' SelectedIndex is −1 only when nothing is selected; clamping it to 0 falls back to newest
        ' first.
        Dim sort As BoardSort = SortChoices(Math.Max(0, _sortBox.SelectedIndex)).Sort
        Dim betType As String = If(_betTypeBox.SelectedIndex > 0, CStr(_betTypeBox.SelectedItem), "")
        ' Disabled while the request runs so a second click cannot ask for the same page twice; it
        ' is enabled again only when this is still the latest reload.
        _moreButton.Enabled = False
        Dim res As BoardResult = Await BoardClient.ListAsync(Http, Auth(), sort, betType, _mineBox.Checked,
            _queryBox.Text, nextPage, Threading.CancellationToken.None, BoardUrl())
        ' Both checks are needed: the form may have closed, or the filters may have changed and
        ' started a newer reload.
        If IsDisposed OrElse version <> _listVersion Then Return
        _moreButton.Enabled = True
        ' A failed fresh load clears the list and shows the server's message in the empty grid. A
        ' failed append keeps the rows already loaded and leaves _page unchanged, so "もっと見る"
        ' retries the same page.
        If Not res.Ok Then
            If Not append Then
                _posts.Clear()
                _hasMore = False
                FillGrid(selectId)
            End If
            _emptyText = res.Message
            _grid.Invalidate()
            _countLabel.Text = ""
            Return
        End If
        ' _page advances only after a successful response, so paging stays consistent with what is
        ' actually in _posts.
        If Not append Then _posts.Clear()
        _page = nextPage
        _hasMore = res.HasMore
        _posts.AddRange(res.Posts)
        _emptyText = If(_mineBox.Checked, "まだ投稿していません。「＋ 投稿する」で、作った買い方を投稿できます。",
            If(_queryBox.Text.Trim() <> "" OrElse _betTypeBox.SelectedIndex > 0, "合う投稿がありません。", "まだ投稿がありません。"))
        ' An explicit selectId wins. When appending, the shown post stays selected. Otherwise 0
        ' selects the first row. For example, appending page 2 while post 42 is shown keeps 42
        ' selected.
        FillGrid(If(selectId > 0, selectId, If(append, _shown?.Id, Nothing).GetValueOrDefault()))
    End Function

    ''' <summary>
    ''' Shows the list copy at once, then fetches the full post for public posts and the user's own,
    ''' since only those can show their content.
    ''' </summary>
    Private Async Function ShowSelectedAsync() As Task
        If _filling Then Return
        Dim p As BoardPost = SelectedPost()
        _detailVersion += 1
        Dim detailVersion As Integer = _detailVersion
        ShowDetail(p)
        If p Is Nothing OrElse (Not p.IsPublic AndAlso Not p.Mine) Then Return
        Dim res As BoardResult = Await BoardClient.GetAsync(Http, Auth(), p.Id, Threading.CancellationToken.None, BoardUrl())
        ' Drops the reply if the form closed or the selection changed during the fetch, so the
        ' pane never shows an older post.
        If IsDisposed OrElse detailVersion <> _detailVersion Then Return
        ' On failure, the list copy is shown again with the message, which ShowDetail prints in
        ' the content section.
        If Not res.Ok OrElse res.Post Is Nothing Then
            ShowDetail(p, res.Message)
        Else
            ShowDetail(res.Post)
        End If
    End Function

    ''' <summary>
    ''' Works on _shown rather than the grid selection, so a double-click imports the post that is
    ''' in the right pane.
    ''' </summary>
    Private Async Function ImportAsync() As Task
        Dim shown As BoardPost = _shown
        If shown Is Nothing OrElse _busy Then Return
        If Not shown.IsPublic AndAlso Not shown.Mine Then
            MessageBox.Show(Me, "この買い方は非公開です（説明だけを見られます。取り込めません）。", Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' SetBusy in Try/Finally clears the busy state even when the download throws, so the
        ' buttons are usable again.
        SetBusy(True)
        Dim res As BoardResult
        Try
            res = Await BoardClient.DownloadAsync(Http, Auth(), shown.Id, Threading.CancellationToken.None, BoardUrl())
        Finally
            SetBusy(False)
        End Try
        If IsDisposed Then Return
        ' A missing post or empty JSON counts as a failure; the server's message is shown when it
        ' has one.
        If Not res.Ok OrElse res.Post Is Nothing OrElse res.Post.StrategyJson = "" Then
            MessageBox.Show(Me, If(res.Message <> "", res.Message, "取り込めませんでした。"), Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim parsed As StrategyShareResult = StrategyShare.Parse(res.Post.StrategyJson, _clock.Now)
        Dim label As String = $"みんなの買い方 #{res.Post.Id}「{res.Post.Title}」（{If(res.Post.Nickname = "", "投稿者不明", res.Post.Nickname)}）"
        ' Refreshes the download counts in _posts and in grid cells 4 and 5 directly instead of
        ' reloading, so the selection and scroll position stay where they are.
        Dim row As Integer = _posts.FindIndex(Function(x) x.Id = res.Post.Id)
        If row >= 0 Then
            _posts(row).Downloads = res.Post.Downloads
            _posts(row).RecentDownloads = res.Post.RecentDownloads
            For Each r As DataGridViewRow In _grid.Rows
                If CType(r.Tag, BoardPost).Id = res.Post.Id Then
                    r.Cells(4).Value = $"{res.Post.Downloads:#,0}"
                    r.Cells(5).Value = $"{res.Post.RecentDownloads:#,0}"
                End If
            Next
        End If
        _log.Invoke($"みんなの買い方から取り込みました: {label}")
        ' The log line is written before the importer is called, with the same label.
        _importer.Invoke(parsed, label)
    End Function

    Private Async Function ReportAsync() As Task
        Dim shown As BoardPost = _shown
        If shown Is Nothing OrElse shown.Mine OrElse _busy Then Return
        Dim reason As String = BoardDialogs.AskText(Me, "通報する",
            $"「{shown.Title}」（{shown.Nickname}）を運営に知らせます。理由を書いてください。" & Environment.NewLine &
            "例: 説明と中身がちがう／ふさわしくない言葉／宣伝・勧誘／ほかの人の買い方をそのまま載せている",
            "", 500, True, "通報する")
        ' Nothing means the dialog was cancelled, so no report is sent.
        If reason Is Nothing Then Return
        SetBusy(True)
        Dim res As BoardResult
        Try
            res = Await BoardClient.ReportAsync(Http, Auth(), shown.Id, reason, Threading.CancellationToken.None, BoardUrl())
        Finally
            SetBusy(False)
        End Try
        If IsDisposed Then Return
        ' The server's message is shown whether the report succeeded or not; only the icon
        ' changes.
        MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, If(res.Ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Function

    Private Async Function EditAsync() As Task
        Dim shown As BoardPost = _shown
        If shown Is Nothing OrElse Not shown.Mine OrElse _busy Then Return
        ' The dialog starts from the post and from any strategy parsed by ShowDetail; its result
        ' sends only the title, the description and the public setting.
        Dim input As BoardPostInput = BoardDialogs.AskPost(Me, Nothing, shown, _shownStrategy)
        If input Is Nothing Then Return
        SetBusy(True)
        Dim res As BoardResult
        Try
            res = Await BoardClient.UpdateAsync(Http, Auth(), shown.Id, input.Title, input.Description, input.IsPublic,
                Threading.CancellationToken.None, BoardUrl())
        Finally
            SetBusy(False)
        End Try
        If IsDisposed Then Return
        If Not res.Ok Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _log.Invoke($"みんなの買い方の投稿「{input.Title}」を直しました（{If(input.IsPublic, "公開", "非公開")}）。")
        ' Reloads from the first page and selects the edited post, so the pane shows its updated
        ' text.
        Await ReloadAsync(selectId:=shown.Id)
    End Function

    Private Async Function DeleteAsync() As Task
        Dim shown As BoardPost = _shown
        If shown Is Nothing OrElse Not shown.Mine OrElse _busy Then Return
        ' Button2 makes "No" the default, so pressing Enter does not delete.
        If MessageBox.Show(Me,
                $"「{shown.Title}」を、みんなの買い方から削除しますか？" & Environment.NewLine &
                "（取り込んだ人の買い方は消えません。あなたのPCの買い方も、そのままです）",
                Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        SetBusy(True)
        Dim res As BoardResult
        Try
            res = Await BoardClient.DeleteAsync(Http, Auth(), shown.Id, Threading.CancellationToken.None, BoardUrl())
        Finally
            SetBusy(False)
        End Try
        If IsDisposed Then Return
        If Not res.Ok Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _log.Invoke($"みんなの買い方の投稿「{shown.Title}」を削除しました。")
        ' The deleted post is gone, so the reload starts over at page 0 and selects the first row.
        Await ReloadAsync()
    End Function

    ''' <summary>
    ''' Returns True only when the server accepted the name, which PostAsync uses to stop when the
    ''' dialog is cancelled or rejected.
    ''' </summary>
    Private Async Function EditNicknameAsync() As Task(Of Boolean)
        If _busy Then Return False
        ' The dialog is prefilled with the current nickname, or with an empty text while the
        ' status is still unknown.
        Dim current As String = If(_me?.Nickname, "")
        Dim name As String = BoardDialogs.AskText(Me, "ニックネーム",
            "みんなの買い方で、投稿した人として出る名前です（2〜16文字。ほかの人と同じ名前は使えません）。" &
            Environment.NewLine &
            If(_me IsNot Nothing AndAlso _me.IsAdmin,
               "運営（管理者）なので、「公式」「運営」を含む名前も使えます（例: ZalriVan 公式）。メールアドレス・URL は使えません。",
               "本名・メールアドレス・URL は入れないでください。運営と見分けのつかない名前（公式・運営 など）も使えません。"),
            current, 16, False, "決める")
        If name Is Nothing Then Return False
        SetBusy(True)
        Dim res As BoardResult
        Try
            res = Await BoardClient.SetNicknameAsync(Http, Auth(), name, Threading.CancellationToken.None, BoardUrl())
        Finally
            SetBusy(False)
        End Try
        If IsDisposed Then Return False
        If Not res.Ok Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        _log.Invoke($"みんなの買い方のニックネームを「{res.Nickname}」にしました。")
        ' Loads the status again so the header chip shows the new name and switches the button to
        ' "change".
        Await LoadMeAsync()
        Return True
    End Function

    ''' <summary>
    ''' Friend so other windows can open the post dialog with a strategy chosen in advance; the post
    ''' button passes Nothing.
    ''' </summary>
    Friend Async Function PostAsync(strategy As PurchaseStrategy) As Task
        If _busy Then Return
        ' A status that is still missing, for example when the post is started before OnShown's
        ' request returns, is loaded here once before the checks.
        If _me Is Nothing Then Await LoadMeAsync()
        If _me Is Nothing OrElse Not _me.Ok Then
            MessageBox.Show(Me, If(_me?.Message, "サーバーと通信できませんでした。"), Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not _me.CanPost Then
            MessageBox.Show(Me, If(_me.Note <> "", _me.Note, "投稿は、ライセンスをお持ちの方だけです。"), Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If _me.Nickname = "" Then
            MessageBox.Show(Me, "投稿する前に、ニックネームを決めてください（ほかの人には、投稿した人としてニックネームが見えます）。",
                Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' A nickname is required before posting; if the dialog is cancelled or the name is
            ' refused, the post is abandoned.
            If Not Await EditNicknameAsync() Then Return
        End If

        ' The dialog gets every stored strategy, so the user can pick one, with the given strategy
        ' chosen in advance.
        Dim strategies As List(Of PurchaseStrategy) = _store.LoadAll()
        Dim input As BoardPostInput = BoardDialogs.AskPost(Me, strategies, Nothing, strategy)
        If input Is Nothing Then Return

        SetBusy(True)
        Dim res As BoardResult
        Try
            res = Await BoardClient.PostAsync(Http, Auth(), input.Title, input.Description, input.IsPublic,
                input.Strategy, Threading.CancellationToken.None, BoardUrl())
        Finally
            SetBusy(False)
        End Try
        If IsDisposed Then Return
        ' The duplicate status is checked before Ok. The existing post is shown by switching to
        ' "mine" and selecting the id the server returned.
        If res.Status = "duplicate" Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting Checked raises CheckedChanged, which also reloads; the explicit reload below
            ' starts later, so its result is the one kept.
            _mineBox.Checked = True
            Await ReloadAsync(selectId:=res.Id)
            Return
        End If
        If Not res.Ok Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _log.Invoke($"みんなの買い方に投稿しました: 「{input.Title}」（{If(input.IsPublic, "公開", "非公開")}）")
        MessageBox.Show(Me,
            $"「{input.Title}」を投稿しました（{If(input.IsPublic, "公開: 説明と中身が見え、だれでも取り込めます", "非公開: 説明だけが見えます")}）。" & Environment.NewLine &
            "あとから「直す…」で、名前・説明・公開か非公開か を変えられます。",
            Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Resets the sort to newest first so the new post appears near the top; setting the index
        ' in code does not raise SelectionChangeCommitted.
        _sortBox.SelectedIndex = 0
        ' Reloads the status first so the post count for the last 24 hours is current, then
        ' reloads the list with the new post selected.
        Await LoadMeAsync()
        Await ReloadAsync(selectId:=res.Id)
    End Function

#Region " 上の帯 "

    Private Function BuildHeader() As Control
        Dim header As New Panel() With {.Dock = DockStyle.Top, .BackColor = LightTheme.CardColor}
        Dim title As New Label() With {.Text = Caption, .Font = LightTheme.TitleFont,
            .ForeColor = LightTheme.TextColor, .AutoSize = True, .UseMnemonic = False}
        _meNote.AutoSize = True
        _meNote.Font = LightTheme.SmallFont
        _meNote.ForeColor = LightTheme.MutedColor
        _meNote.UseMnemonic = False
        _nicknameButton.FitPadding = 16
        _nicknameButton.Text = "ニックネームを決める"
        _nicknameButton.Height = StrategyForm.ButtonHeight(7)
        _nicknameButton.Visible = False
        AddHandler _nicknameButton.Click, Async Sub() Await EditNicknameAsync()
        ' The chip is given its text before the header height is computed below, so its height
        ' already counts.
        _meChip.SetChip("確かめています…", LightTheme.GrayChipBack, LightTheme.GrayChipText)

        header.Controls.AddRange(New Control() {title, _meChip, _meNote, _nicknameButton})
        ' The header's height fits the taller of the title and the chip, plus 36 px, which leaves
        ' 18 px above and below.
        header.Height = Math.Max(title.PreferredHeight, _meChip.Height) + 36
        ' Centres everything on the header's middle line: the title 28 px from the left, the chip
        ' 28 px after the title, the note 10 px after the chip, and the nickname button 28 px from
        ' the right edge.
        AddHandler header.Layout, Sub()
                                      Dim cy As Integer = header.Height \ 2
                                      title.Location = New Point(28, cy - title.Height \ 2)
                                      _meChip.Location = New Point(title.Right + 28, cy - _meChip.Height \ 2)
                                      _meNote.Location = New Point(_meChip.Right + 10, cy - _meNote.Height \ 2)
                                      _nicknameButton.Location = New Point(header.Width - 28 - _nicknameButton.Width,
                                                                           cy - _nicknameButton.Height \ 2)
                                  End Sub
        ' Draws a one-pixel bottom border on the last row of pixels inside the header.
        AddHandler header.Paint, Sub(s, e)
                                     Using pen As New Pen(LightTheme.LineColor)
                                         e.Graphics.DrawLine(pen, 0, header.Height - 1, header.Width, header.Height - 1)
                                     End Using
                                 End Sub
        ' The border spans the full width, so it is redrawn after every resize instead of being
        ' left at the old width.
        AddHandler header.Resize, Sub() header.Invalidate()
        Return header
    End Function

#End Region

End Class
