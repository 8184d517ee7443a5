' Drives the right-hand card: the grid of stored strategies, their OFF/Test/ON modes, the detail
' pane and sharing by file, by clipboard text or through the board window. The detail pane shows a
' trial evaluation against the race selected in the main window. ReloadList reloads _items from
' the store, keeps the selection by FileId and then calls ShowDetail, which validates and
' evaluates the selected strategy again. SetMode saves mode changes through _store, and StartEdit
' hands a copy of a strategy to the draft side. Every import path ends in AcceptImport, which
' turns the shared strategy into an unsaved draft; store changes are picked up by OnStoreChanged
' and replayed on the UI thread.
Imports System.Runtime.InteropServices
Imports System.Text.Json.Nodes
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Strategies
Imports LanlaVo.Core.Updates

Partial Friend NotInheritable Class StrategyForm
    Inherits Form

    ''' <summary>
    ''' Each column definition reads as (name, header, fixed width, fill weight, right-aligned). A
    ''' positive weight makes the column fill with a 60-pixel minimum; otherwise the fixed width
    ''' applies. So "on" is 84 wide, "amount" 78, and name, ticket and summary share the rest as
    ''' 150:130:180.
    ''' </summary>
    Private Function BuildListCard() As Control
        Dim card As New LightCard With {.Dock = DockStyle.Fill, .Padding = New Padding(24)}
        Dim heading As New SectionHeading With {.Number = 2, .Height = Math.Max(32, LineHeight(LightTheme.HeadingFont) + 4)}
        heading.SetTitle("作った買い方", "", Nothing, Nothing)
        Dim note As WrapLabel = Description(New WrapLabel(), "左端をクリックして、OFF・テスト・ON を選びます。テストは判定だけ（購入しません）。ON は、実際に購入します。")
        Dim legend As New FlowLayoutPanel With {.WrapContents = False}
        ' Uses the same chip colours as OnGridCellPainting, so the legend matches the chips drawn
        ' in the grid.
        Dim legendItems As (String, Color, Color)() = {
            ("OFF：使わない", LightTheme.GrayChipBack, LightTheme.GrayChipText),
            ("テスト：判定だけ", LightTheme.BlueChipBack, LightTheme.BlueChipText),
            ("ON：実際に購入", LightTheme.GreenChipBack, LightTheme.GreenChipText)}
        For Each item In legendItems
            Dim chip As New LightChip(LightTheme.TinyFont, 10, 24)
            chip.SetChip(item.Item1, item.Item2, item.Item3, Nothing)
            legend.Controls.Add(chip)
            legend.Height = chip.Height
        Next
        LightTheme.StyleGrid(_grid)
        _grid.MultiSelect = False
        _grid.ShowCellToolTips = True
        Dim columnDefs As (String, String, Integer, Single, Boolean)() = {
            ("on", "状態", 84, 0.0F, False),
            ("name", "名前", 0, 150.0F, False),
            ("ticket", "買い方", 0, 130.0F, False),
            ("amount", "1点", 78, 0.0F, True),
            ("summary", "内容", 0, 180.0F, False)}
        For Each def In columnDefs
            Dim col As New DataGridViewTextBoxColumn With {.Name = def.Item1, .HeaderText = def.Item2, .SortMode = DataGridViewColumnSortMode.NotSortable}
            If def.Item4 > 0.0F Then
                col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                col.FillWeight = def.Item4
                col.MinimumWidth = 60
            Else
                col.Width = def.Item3
            End If
            If def.Item5 Then
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            _grid.Columns.Add(col)
        Next
        _grid.Columns("name").DefaultCellStyle.Font = LightTheme.BodyBoldFont
        _grid.Columns("summary").DefaultCellStyle.ForeColor = LightTheme.MutedColor
        _grid.Columns("summary").DefaultCellStyle.SelectionForeColor = LightTheme.MutedColor
        ' CellPainting draws the mode chips in column 0, and Paint draws the empty-list message.
        AddHandler _grid.CellPainting, AddressOf OnGridCellPainting
        AddHandler _grid.Paint, AddressOf OnGridPaint
        AddHandler _grid.Resize, Sub(s, e)
                                     ' The rounded clip is redone on each size change. An empty
                                     ' grid is repainted in full so the centred message follows
                                     ' the new size.
                                     LightTheme.ClipRounded(_grid, 7.0F)
                                     If _grid.Rows.Count = 0 Then
                                         _grid.Invalidate()
                                     End If
                                 End Sub
        AddHandler _grid.CellClick, Sub(s, e)
                                        ' Only the first column opens the mode menu; header clicks
                                        ' have RowIndex −1 and are ignored.
                                        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 0 Then
                                            ShowModeMenu(e.RowIndex)
                                        End If
                                    End Sub
        AddHandler _grid.CellMouseMove, Sub(s, e) _grid.Cursor = If(e.RowIndex >= 0 AndAlso e.ColumnIndex = 0, Cursors.Hand, Cursors.Default)
        ' Mono's grid clears its selection while the form disposes it, after the detail box is
        ' gone, so the detail is not redrawn then.
        AddHandler _grid.SelectionChanged, Sub(s, e) If Not Disposing Then ShowDetail()
        ' Double-clicking any other column starts an edit, which leaves column 0 for the mode
        ' menu.
        AddHandler _grid.CellDoubleClick, Sub(s, e)
                                              If e.RowIndex >= 0 AndAlso e.ColumnIndex > 0 Then
                                                  StartEdit()
                                              End If
                                          End Sub
        ' Room for the header plus 180 pixels of rows, plus 2 for the 1-pixel padding on each
        ' side.
        Dim gridCard As New LightCard With {.Radius = 8.0F, .Padding = New Padding(1), .Height = _grid.ColumnHeadersHeight + 180 + 2}
        _grid.Dock = DockStyle.Fill
        gridCard.Controls.Add(_grid)
        Dim rowButtonHeight As Integer = ButtonHeight(9)
        Dim buttonRow As New FlowLayoutPanel With {.Height = rowButtonHeight, .WrapContents = False}
        Dim buttonDefs As (LightButton, String)() = {
            (_editButton, "この買い方を直す"),
            (_deleteButton, "削除"),
            (_retestButton, "判定し直す"),
            (_shareButton, "共有 ▾")}
        For Each item In buttonDefs
            item.Item1.FitPadding = 18
            item.Item1.Text = item.Item2
            item.Item1.Height = rowButtonHeight
            buttonRow.Controls.Add(item.Item1)
        Next
        AddHandler _editButton.Click, Sub(s, e) StartEdit()
        AddHandler _deleteButton.Click, Sub(s, e) DeleteSelected()
        ' Re-testing only redraws the detail, which evaluates the selected strategy against
        ' whatever race the main window has selected at that moment.
        AddHandler _retestButton.Click, Sub(s, e) ShowDetail()
        AddHandler _shareButton.Click, Sub(s, e) ShowShareMenu()
        Dim detailTitle As Label = SubHeading(New Label(), "選んだ買い方の中身と、いま選んでいるレースでの判定")
        Dim detailField As LightField = ContentField(_detail)
        Stack(card, New Control() {heading, Gap(6), note, Gap(16), legend, Gap(16), gridCard, Gap(16), buttonRow, Gap(16), detailTitle, Gap(8)}, detailField, Nothing)
        Return card
    End Function

    ''' <summary>
    ''' With no rows, draws the placeholder centred below the header. Math.Max keeps the area at
    ''' least 1 pixel high when the grid is no taller than its header.
    ''' </summary>
    Private Sub OnGridPaint(sender As Object, e As PaintEventArgs)
        If _grid.Rows.Count <= 0 Then
            Dim headerHeight As Integer = If(_grid.ColumnHeadersVisible, _grid.ColumnHeadersHeight, 0)
            Dim area As New Rectangle(0, headerHeight, _grid.ClientSize.Width, Math.Max(1, _grid.ClientSize.Height - headerHeight))
            TextRenderer.DrawText(e.Graphics, "まだ買い方がありません。", LightTheme.BodyFont, area, LightTheme.FaintColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke posts the reload to this form's message loop, so it runs on the UI thread
    ''' whatever thread raised Changed, and only after the current handler returns. Before the
    ''' handle exists, or after disposal, the event is dropped.
    ''' </summary>
    Private Sub OnStoreChanged(sender As Object, e As EventArgs)
        If Not IsDisposed AndAlso IsHandleCreated Then
            BeginInvoke(New Action(Sub() ReloadList()))
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row is selected or the row's tag is not a strategy.
    ''' </summary>
    Private Function SelectedStrategy() As PurchaseStrategy
        If _grid.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Return TryCast(_grid.SelectedRows(0).Tag, PurchaseStrategy)
    End Function

    ''' <summary>
    ''' Keeps the selection by FileId across the reload. An explicit selectId, passed after a save,
    ''' wins over the current selection; if no row matches, the first row is selected. ShowDetail
    ''' runs at the end in every case, an empty list included.
    ''' </summary>
    Private Sub ReloadList(Optional selectId As String = Nothing)
        If IsDisposed Then Return
        Dim keepId As String = If(selectId, SelectedStrategy()?.FileId)
        ' _items is replaced with the fresh list, which UpdateAutoNote counts on each tick.
        _items = _store.LoadAll()
        _grid.Rows.Clear()
        For Each s As PurchaseStrategy In _items
            ' Column 0 gets empty text because OnGridCellPainting draws the mode chip there.
            Dim index As Integer = _grid.Rows.Add("", s.Name, String.Format("{0} {1}", s.Ticket.BetType, StrategyCatalog.StructureDisplay(s.Ticket.Structure)), String.Format("{0:#,0}円", s.AmountYen), StrategyText.OneLine(s))
            _grid.Rows(index).Tag = s
            _grid.Rows(index).Cells(0).ToolTipText = "クリックで OFF / テスト / ON を選びます"
            _grid.Rows(index).Cells(1).ToolTipText = s.Name
            _grid.Rows(index).Cells(2).ToolTipText = CStr(_grid.Rows(index).Cells(2).Value)
            _grid.Rows(index).Cells(4).ToolTipText = StrategyText.OneLine(s)
        Next
        _grid.ClearSelection()
        For Each row As DataGridViewRow In _grid.Rows
            If DirectCast(row.Tag, PurchaseStrategy).FileId = keepId Then
                row.Selected = True
                ' Setting CurrentCell also scrolls the reselected row into view.
                _grid.CurrentCell = row.Cells(1)
                Exit For
            End If
        Next
        If _grid.SelectedRows.Count = 0 AndAlso _grid.Rows.Count > 0 Then
            _grid.Rows(0).Selected = True
        End If
        ShowDetail()
    End Sub

    ''' <summary>
    ''' Handles only the mode column. It paints the background, border and selection itself, then
    ''' the chip, and sets Handled so the grid does not paint the cell over it.
    ''' </summary>
    Private Sub OnGridCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 0 Then Return
        Dim s As PurchaseStrategy = TryCast(_grid.Rows(e.RowIndex).Tag, PurchaseStrategy)
        If s Is Nothing Then Return
        e.Paint(e.ClipBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground)
        Dim chipText As String
        Dim back As Color
        Dim fore As Color
        Dim dotColor As Color
        Select Case s.Mode
            Case StrategyMode.Test
                chipText = "テスト"
                back = LightTheme.BlueChipBack
                fore = LightTheme.BlueChipText
            Case StrategyMode.Buy
                chipText = "ON"
                back = LightTheme.GreenChipBack
                fore = LightTheme.GreenChipText
                ' Only ON rows get a dot; for the other modes dotColor keeps its default Color
                ' value.
                dotColor = LightTheme.GreenChipText
            Case Else
                chipText = "OFF"
                back = LightTheme.GrayChipBack
                fore = LightTheme.GrayChipText
        End Select
        Dim chipSize As Drawing.Size = LightTheme.ChipSize(chipText, LightTheme.SmallBoldFont, False, 12, 26)
        ' The chip sits 10 pixels from the cell's left edge, centred vertically, and its width is
        ' capped at the cell width minus 14. In the 84-pixel column a 60-pixel chip keeps its
        ' width, while an 80-pixel one is cut to 70.
        Dim chipRect As New Rectangle(e.CellBounds.X + 10, e.CellBounds.Y + (e.CellBounds.Height - chipSize.Height) \ 2, Math.Min(chipSize.Width, e.CellBounds.Width - 14), chipSize.Height)
        LightTheme.DrawChip(e.Graphics, chipRect, chipText, back, fore, LightTheme.SmallBoldFont, Nothing, dotColor, 12)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The current mode is marked with a dot. Each item captures its own mode from the loop, so
    ''' choosing it calls SetMode with that value.
    ''' </summary>
    Private Sub ShowModeMenu(rowIndex As Integer)
        Dim s As PurchaseStrategy = TryCast(_grid.Rows(rowIndex).Tag, PurchaseStrategy)
        If s Is Nothing Then Return
        _menu.Items.Clear()
        Dim choices As (StrategyMode, String)() = {
            (StrategyMode.Off, "OFF ― 使わない"),
            (StrategyMode.Test, "テスト ― 判定だけ行う（購入しません。即PAT にも触りません）"),
            (StrategyMode.Buy, "ON ― 条件に合えば、実際に購入する")}
        For Each choice In choices
            Dim mode As StrategyMode = choice.Item1
            LightTheme.AddMenuItem(_menu, If(s.Mode = mode, "● ", "　 ") & choice.Item2, Sub() SetMode(s, mode), True)
        Next
        _menu.Items.Add(New ToolStripSeparator())
        LightTheme.AddMenuItem(_menu, "テストも ON も、メイン画面の「自動購入」を開始しているあいだだけ動きます", Nothing, False)
        ' Anchored under the clicked cell, 6 pixels in from its left edge.
        Dim cell As Rectangle = _grid.GetCellDisplayRectangle(0, rowIndex, False)
        _menu.Show(_grid, New Point(cell.Left + 6, cell.Bottom))
    End Sub

    ''' <summary>
    ''' Choosing the current mode does nothing. Test and ON require a strategy without validation
    ''' problems, while OFF is always allowed. ON also requires a Yes to a confirmation that
    ''' describes the strategy and whether auto-buying is running.
    ''' </summary>
    Private Sub SetMode(s As PurchaseStrategy, mode As StrategyMode)
        If s Is Nothing OrElse s.Mode = mode Then Return
        ' Read once up front, so the confirmation and the Test notice describe the same state.
        Dim autoOn As Boolean = _isAutoOn IsNot Nothing AndAlso _isAutoOn()
        If mode <> StrategyMode.Off Then
            Dim problems As List(Of String) = StrategyValidator.Validate(s)
            If problems.Count > 0 Then
                MessageBox.Show(Me, String.Format("「{0}」は、このままでは使えません。", s.Name) & Environment.NewLine & Environment.NewLine &
                                String.Join(Environment.NewLine, problems.Take(6).Select(Function(p) "・" & p)) &
                                Environment.NewLine & Environment.NewLine &
                                "「この買い方を直す」で直してください。",
                                Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If
        If mode = StrategyMode.Buy Then
            ' The DryRun setting only adds a line to the confirmation; the saved mode is ON either
            ' way.
            Dim message As String = String.Format("「{0}」を ON にします。", s.Name) & Environment.NewLine & Environment.NewLine &
                String.Join(Environment.NewLine, StrategyText.Describe(s)) & Environment.NewLine & Environment.NewLine &
                If(autoOn, "自動購入は「動作中」です。ON にすると、次に条件に合ったレースから、実際に馬券を購入します。", "メイン画面の「自動購入」を開始すると、条件に合ったレースで、実際に馬券を購入します。") &
                If(_settings.Purchase.DryRun, Environment.NewLine & "（いまは動作確認モードなので、確定の OK は押しません＝購入しません）", "") &
                Environment.NewLine & Environment.NewLine & "ON にしますか？"
            Dim confirmed As Boolean = MessageBox.Show(Me, message, Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
            ' The answer is audited whether it is Yes or No; ?. skips the record when the store
            ' has no audit log.
            _store.Audit?.WriteConfirm("自動購入の買い方（ON にする）", message, confirmed, New JsonObject() From {{"strategy", AutoBuyPlanner.AuditStrategy(s)}})
            If Not confirmed Then Return
        End If
        ' If the save fails, the in-memory mode is put back, so the grid keeps showing what is
        ' stored.
        Dim previous As StrategyMode = s.Mode
        s.Mode = mode
        Try
            _store.Save(s, _clock.Now)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            s.Mode = previous
            MessageBox.Show(Me, "保存できませんでした: " & ex.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Select Case mode
            Case StrategyMode.Test
                _log(String.Format("買い方「{0}」を テスト にしました（判定だけを行い、購入しません）。", s.Name))
            Case StrategyMode.Buy
                _log(String.Format("買い方「{0}」を ON にしました。", s.Name))
            Case Else
                _log(String.Format("買い方「{0}」を OFF にしました。", s.Name))
        End Select
        ' Shown only when a strategy is set to Test while auto-buying is stopped, to explain how
        ' the test starts.
        If mode = StrategyMode.Test AndAlso Not autoOn Then
            ' Counted from a fresh load after the save, so ON strategies saved elsewhere are
            ' included. With any ON strategy present, the notice becomes a warning that starting
            ' would also buy for real.
            Dim onCount As Integer = _store.LoadAll().Where(Function(x) x.Mode = StrategyMode.Buy).Count()
            Dim lines As New List(Of String) From {
                String.Format("「{0}」をテストにしました。", s.Name),
                "",
                "メイン画面の左下の「自動購入」で「▶ 開始」を押すと、テストが始まります。",
                "・締切の少し前に、オッズを取り直して、本番と同じに判定します。",
                "・条件に合っても、購入しません（即PAT にも触りません）。",
                "・「買っていたら」の買い目と当たり外れが、「今日の買い目」と「購入記録」に「テスト」として出ます。"}
            If onCount > 0 Then
                lines.AddRange(New String() {"", String.Format("※ ON の買い方が {0}件あります。開始すると、ON の買い方は実際に購入します。", onCount)})
            End If
            MessageBox.Show(Me, String.Join(Environment.NewLine, lines), Caption, MessageBoxButtons.OK, If(onCount > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        End If
    End Sub

    ''' <summary>
    ''' Edits the selected strategy on the draft side. The draft is a clone, so box edits and AI
    ''' changes leave the listed object alone until SaveDraft. _editTarget keeps the original, whose
    ''' mode SaveDraft reads.
    ''' </summary>
    Private Sub StartEdit()
        If _busy OrElse FeatureLock.StrategyCreationLocked Then Return
        Dim s As PurchaseStrategy = SelectedStrategy()
        If s Is Nothing Then Return
        ' Asks only when an unsaved new or imported draft would be lost. An edit already in
        ' progress is replaced without asking, since its original is still stored.
        If _draft Is Nothing OrElse _editTarget IsNot Nothing OrElse
           MessageBox.Show(Me, "左の欄に、まだ保存していない案があります。捨てて、選んだ買い方を直しますか？", Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            _editTarget = s
            _draft = s.Clone()
            _draftImported = ""
            _input.Clear()
            _nameBox.Text = _draft.Name
            ' Same rounding to whole hundreds and the same 100–400000 clamp as AcceptDraft.
            _amountBox.Value = Math.Max(_amountBox.Minimum, Math.Min(_amountBox.Maximum, New Decimal((_draft.AmountYen \ 100) * 100)))
            UpdateMode()
            RenderDraft()
            _input.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Deletion needs a Yes, with No as the default button; IO and access errors leave everything
    ''' as it was.
    ''' </summary>
    Private Sub DeleteSelected()
        Dim s As PurchaseStrategy = SelectedStrategy()
        If s Is Nothing OrElse MessageBox.Show(Me, String.Format("「{0}」を削除しますか？（ファイルを消します。元には戻せません）", s.Name), Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            _store.Delete(s)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MessageBox.Show(Me, "削除できませんでした: " & ex.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' If the deleted strategy is the one being edited, the edit draft is dropped too. The two
        ' are compared by FileId because the draft is a clone.
        If _editTarget IsNot Nothing AndAlso _editTarget.FileId = s.FileId Then
            _draft = Nothing
            _editTarget = Nothing
            UpdateMode()
            RenderDraft()
        End If
        _log(String.Format("買い方「{0}」を削除しました。", s.Name))
    End Sub

    ''' <summary>
    ''' Makes sure the store folder exists, then passes it to explorer in quotes so a path with
    ''' spaces arrives as one argument.
    ''' </summary>
    Private Sub OpenFolder()
        Try
            Dim folder As String = AppPaths.EnsureDir(_store.Directory)
            Process.Start(New ProcessStartInfo("explorer.exe", String.Format("""{0}""", folder)) With {.UseShellExecute = True})
        Catch ex As Exception When TypeOf ex Is ComponentModel.Win32Exception OrElse TypeOf ex Is IO.IOException
            MessageBox.Show(Me, "フォルダーを開けませんでした: " & ex.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Export, copy and post are disabled without a selection, and their actions also return on
    ''' Nothing. The two imports are disabled while the AI is working, because AcceptImport would
    ''' replace the draft under it.
    ''' </summary>
    Private Sub ShowShareMenu()
        If FeatureLock.StrategyCreationLocked Then Return
        Dim s As PurchaseStrategy = SelectedStrategy()
        Dim hasSelection As Boolean = s IsNot Nothing
        _menu.Items.Clear()
        LightTheme.AddMenuItem(_menu, If(hasSelection, String.Format("「{0}」を、ファイルに書き出す…", s.Name), "選んだ買い方を、ファイルに書き出す…"), Sub() ExportToFile(s), hasSelection)
        LightTheme.AddMenuItem(_menu, If(hasSelection, String.Format("「{0}」を、文字でコピーする（LINE・メールなどに貼り付けて送れます）", s.Name), "選んだ買い方を、文字でコピーする"), Sub() CopyShareText(s), hasSelection)
        LightTheme.AddMenuItem(_menu, If(hasSelection, String.Format("「{0}」を、みんなの買い方に投稿する…", s.Name), "選んだ買い方を、みんなの買い方に投稿する…"), Sub() PostToBoard(s), hasSelection)
        _menu.Items.Add(New ToolStripSeparator())
        LightTheme.AddMenuItem(_menu, "共有された買い方を読み込む（ファイルから）…", AddressOf ImportFromFile, Not _busy)
        LightTheme.AddMenuItem(_menu, "共有された買い方を読み込む（コピーした文字から）", AddressOf ImportFromClipboard, Not _busy)
        LightTheme.AddMenuItem(_menu, "みんなの買い方（掲示板）を開く", Sub() OpenBoard(), True)
        _menu.Items.Add(New ToolStripSeparator())
        LightTheme.AddMenuItem(_menu, "保存先のフォルダーを開く", AddressOf OpenFolder, True)
        _menu.Items.Add(New ToolStripSeparator())
        LightTheme.AddMenuItem(_menu, "書き出すのは買い方の中身だけです（OFF / テスト / ON と、もとの文章は入りません）", Nothing, False)
        _menu.Show(_shareButton, New Point(0, _shareButton.Height))
    End Sub

    ' 掲示板の窓を開く（開いていれば前に出す）
    Private Function OpenBoard() As BoardForm
        ' A closed modeless form is disposed, so a new board is created then; otherwise the
        ' existing one is restored and brought forward. ImportFromBoard is handed over as the
        ' callback, so board imports also end in AcceptImport.
        If _boardForm Is Nothing OrElse _boardForm.IsDisposed Then
            _boardForm = New BoardForm(_store, _settings, _clock, AddressOf ImportFromBoard, _log)
            _boardForm.Show(Me)
        Else
            If _boardForm.WindowState = FormWindowState.Minimized Then
                _boardForm.WindowState = FormWindowState.Normal
            End If
            _boardForm.Activate()
        End If
        Return _boardForm
    End Function

    Private Sub ImportFromBoard(res As StrategyShareResult, source As String)
        ' Called from the board window, which can outlive this form; then the call returns at
        ' once.
        If IsDisposed Then Return
        ' As for the file and clipboard imports: while the AI is working its answer would replace the draft.
        If _busy Then
            MessageBox.Show(Me, "AI が買い方を作っているあいだは、取り込めません。終わってから、もう一度「取り込む」を押してください。", Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Restores and activates this window so the draft, and any unsaved-draft question, appear
        ' in front of the board.
        If WindowState = FormWindowState.Minimized Then
            WindowState = FormWindowState.Normal
        End If
        Activate()
        AcceptImport(res, source)
    End Sub

    ''' <summary>
    ''' Version text stamped into exported files and share text.
    ''' </summary>
    Private Shared Function CurrentVersionText() As String
        Return AppVersion.ToDisplay(AppUpdate.CurrentVersion)
    End Function

    ''' <summary>
    ''' Writes the share JSON as UTF-8 without a byte-order mark. The dialog starts on the desktop
    ''' and asks before overwriting an existing file.
    ''' </summary>
    Private Sub ExportToFile(s As PurchaseStrategy)
        If s Is Nothing Then Return
        Using dialog As New SaveFileDialog With {
                .Title = "買い方を書き出す",
                .Filter = "ZalriVan Horse の買い方 (*.json)|*.json|すべてのファイル (*.*)|*.*",
                .DefaultExt = "json",
                .AddExtension = True,
                .FileName = StrategyShare.SuggestFileName(s),
                .OverwritePrompt = True,
                .InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                IO.File.WriteAllText(dialog.FileName, StrategyShare.ToShareJson(s, CurrentVersionText(), _clock.Now), New System.Text.UTF8Encoding(False))
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                MessageBox.Show(Me, "書き出せませんでした: " & ex.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
            _log(String.Format("買い方「{0}」を書き出しました: {1}", s.Name, dialog.FileName))
            MessageBox.Show(Me, String.Format("「{0}」を書き出しました。", s.Name) & Environment.NewLine & dialog.FileName & Environment.NewLine & Environment.NewLine &
                            "このファイルを、LINE・メールなどで送ってください。" & Environment.NewLine &
                            "受け取った人は、ZalriVan Horse の「自動購入」の画面で「共有 ▾」→「共有された買い方を読み込む」（ファイルから）で読み込めます。" & Environment.NewLine & Environment.NewLine &
                            "※ 書き出したのは買い方の中身だけです（OFF / テスト / ON と、もとの文章は入りません）。",
                            Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Puts the share text on the clipboard; if the clipboard cannot be opened, the user is asked
    ''' to try again and nothing is logged.
    ''' </summary>
    Private Sub CopyShareText(s As PurchaseStrategy)
        If s Is Nothing Then Return
        Try
            Clipboard.SetText(StrategyShare.ToShareText(s, CurrentVersionText(), _clock.Now))
        Catch ex As ExternalException
            MessageBox.Show(Me, "クリップボードにコピーできませんでした。もう一度お試しください。", Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        _log(String.Format("買い方「{0}」を、共有用の文字でコピーしました。", s.Name))
        MessageBox.Show(Me, String.Format("「{0}」を、共有用の文字でコピーしました。", s.Name) & Environment.NewLine & Environment.NewLine &
                        "LINE・メールなどに貼り付けて送ってください（「OEH1:」から始まる行が買い方です。途中で切らずに送ってください）。" & Environment.NewLine &
                        "受け取った人は、全部をコピーしてから、ZalriVan Horse の「自動購入」の画面で「共有 ▾」→「共有された買い方を読み込む」（コピーした文字から）で読み込めます。" & Environment.NewLine & Environment.NewLine &
                        "※ 書き出したのは買い方の中身だけです（OFF / テスト / ON と、もとの文章は入りません）。",
                        Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' ParseFile reads and checks the chosen file. A failed result is shown by AcceptImport, which
    ''' returns before any state changes.
    ''' </summary>
    Private Sub ImportFromFile()
        If _busy OrElse FeatureLock.StrategyCreationLocked Then Return
        Using dialog As New OpenFileDialog With {
                .Title = "共有された買い方を読み込む",
                .Filter = "ZalriVan Horse の買い方 (*.json)|*.json|すべてのファイル (*.*)|*.*",
                .CheckFileExists = True,
                .Multiselect = False}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The source label keeps only the file name, not its folder.
            AcceptImport(StrategyShare.ParseFile(dialog.FileName, _clock.Now), "ファイル: " & IO.Path.GetFileName(dialog.FileName))
        End Using
    End Sub

    Private Sub ImportFromClipboard()
        If _busy OrElse FeatureLock.StrategyCreationLocked Then Return
        Dim pasted As String = ""
        Try
            If Clipboard.ContainsText() Then
                pasted = Clipboard.GetText()
            End If
        Catch ex As Exception When TypeOf ex Is ExternalException OrElse TypeOf ex Is Runtime.Serialization.SerializationException   ' Mono, when the owner answers formats it did not offer
        End Try
        ' An empty or whitespace clipboard is answered here rather than handed to the parser.
        If pasted.Trim() = "" Then
            MessageBox.Show(Me, "コピーした文字がありません。" & Environment.NewLine & Environment.NewLine &
                            "受け取った文（「OEH1:」から始まる行を含む全部）をコピーしてから、もう一度押してください。",
                            Caption, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        AcceptImport(StrategyShare.Parse(pasted, _clock.Now), "コピーした文字")
    End Sub

    ' 読み込んだ買い方を、保存していない案として出す（保存していない案があれば、捨ててよいか聞く）
    Private Sub AcceptImport(res As StrategyShareResult, source As String)
        ' A failed parse ends in its message only. An existing draft, new or edited, is replaced
        ' only after a Yes. The import is then audited with its kind, hash and problems, and shown
        ' as an unsaved draft through AcceptDraft.
        If Not res.Ok Then
            MessageBox.Show(Me, res.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If _draft IsNot Nothing Then
            Dim current As String = If(_editTarget IsNot Nothing, String.Format("「{0}」を直している途中です", _editTarget.Name), "左の欄に、まだ保存していない案があります")
            If MessageBox.Show(Me, current & "。捨てて、読み込んだ買い方を出しますか？", Caption, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If
        End If
        Dim s As PurchaseStrategy = res.Strategy
        ' Made of the source label, plus exporter and export time when the share names an
        ' exporter; the 'T' between date and time is shown as a space.
        Dim origin As String = source & If(res.ExportedBy <> "", String.Format("。{0} で {1} に書き出したもの", res.ExportedBy, res.ExportedAt.Replace("T"c, " "c)), "")
        s.SourceText = String.Format("（共有された買い方を読み込みました。{0}）", origin)
        _store.Audit?.Write("strategy.imported", String.Format("共有された買い方を読み込みました（まだ保存していません）: 「{0}」（{1}）", s.Name, origin), New JsonObject() From {
            {"source", source},
            {"kind", res.Kind},
            {"sha256", res.Sha256},
            {"exportedBy", res.ExportedBy},
            {"exportedAt", res.ExportedAt},
            {"problems", PurchaseAuditLog.Strings(res.Problems)},
            {"strategy", AutoBuyPlanner.AuditStrategy(s)}})
        _log(String.Format("共有された買い方「{0}」を読み込みました（{1}）。中身を確かめてから保存してください。", s.Name, source))
        ' _editTarget is cleared so the import is no longer tied to a stored strategy being edited
        ' and is saved as a new one.
        _editTarget = Nothing
        _manualText = ""
        AcceptDraft(s, source)
        ' Problems are reported after the draft is shown, so they can be read against the preview;
        ' the draft is kept either way.
        If res.Problems.Count > 0 Then
            MessageBox.Show(Me, String.Format("「{0}」を読み込みましたが、このままでは使えません。", s.Name) & Environment.NewLine & Environment.NewLine &
                            String.Join(Environment.NewLine, res.Problems.Take(6).Select(Function(p) "・" & p)) &
                            Environment.NewLine & Environment.NewLine &
                            "足りないところを文章で書いて、「AI で直す」を押してください（送ってくれた人に、新しい版のアプリで書き出したものかも確かめてください）。",
                            Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' 選んだ買い方の中身と、いま選んでいるレースでの判定を出す
    Private Sub ShowDetail()
        ' Edit is off in locked builds. Share stays on without a selection because its menu also
        ' holds the imports. Delete and re-test need a selection.
        Dim s As PurchaseStrategy = SelectedStrategy()
        _editButton.Enabled = s IsNot Nothing AndAlso Not FeatureLock.StrategyCreationLocked
        _shareButton.Enabled = Not FeatureLock.StrategyCreationLocked
        _deleteButton.Enabled = s IsNot Nothing
        _retestButton.Enabled = s IsNot Nothing
        _detail.Clear()
        If s Is Nothing Then
            Add(_detail, "まだ買い方がありません。")
            If FeatureLock.StrategyCreationLocked Then
                Add(_detail, "買い方を作る・直す機能は、ただいま準備中です（この版では使えません）。準備ができしだい、アップデートでお知らせします。", LightTheme.MutedColor)
            Else
                Add(_detail, "左の「① 新しく作る」に買い方を文章で書いて、「AI で作る」を押してください。", LightTheme.MutedColor)
            End If
        Else
            WriteStrategy(_detail, s, StrategyValidator.Validate(s))
            If s.SourceText <> "" Then
                Add(_detail, "")
                Add(_detail, "■ もとの文章", LightTheme.TextColor, True)
                ' Splitting on CRLF before LF keeps stray CR characters out of the lines, and
                ' empty lines are dropped.
                For Each line As String In s.SourceText.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Add(_detail, "　" & line, LightTheme.MutedColor)
                Next
            End If
        End If
        ' Files the store could not read are listed under every detail view, whether a strategy is
        ' selected or not.
        For Each loadError As String In _store.LoadErrors
            Add(_detail, "")
            Add(_detail, "読めなかったファイル: " & loadError, LightTheme.WarnStrongColor)
        Next
        FinishBox(_detail)
    End Sub

    ''' <summary>
    ''' Runs on each 1-second timer tick. Running with no ON strategy shows as testing, since
    ''' nothing is bought then. The counts come from _items, so they reflect the last ReloadList.
    ''' </summary>
    Private Sub UpdateAutoNote()
        Dim running As Boolean = _isAutoOn IsNot Nothing AndAlso _isAutoOn()
        Dim onCount As Integer = _items.Where(Function(s) s.Mode = StrategyMode.Buy).Count()
        Dim testCount As Integer = _items.Where(Function(s) s.Mode = StrategyMode.Test).Count()
        Dim counts As String = String.Format("ON {0}件・テスト {1}件", onCount, testCount)
        Dim noteText As String
        If running AndAlso onCount = 0 Then
            _autoChip.SetChip("自動購入: テスト中", LightTheme.BlueChipBack, LightTheme.BlueChipText, LightTheme.BlueChipText)
            noteText = String.Format("（{0}。購入しません）", counts)
        ElseIf running Then
            _autoChip.SetChip("自動購入: 動作中", LightTheme.GreenChipBack, LightTheme.GreenChipText, LightTheme.GreenChipText)
            noteText = String.Format("（{0}）", counts)
        Else
            _autoChip.SetChip("自動購入: 停止中", LightTheme.GrayChipBack, LightTheme.GrayChipText, LightTheme.FaintColor)
            noteText = String.Format("（{0}。開始は、メイン画面の左下の「自動購入」）", counts)
        End If
        ' The label is written only when its text changes, so the per-second tick leaves an
        ' unchanged header alone.
        If _autoNote.Text <> noteText Then
            _autoNote.Text = noteText
        End If
    End Sub

    ''' <summary>
    ''' Shared writer for the draft preview and the detail pane. It writes the name and summary,
    ''' then the described lines with ■ lines in bold, then the AI's notes in warning colour. It
    ''' ends with either the problem list or, only when there are no problems, the race evaluation.
    ''' </summary>
    Private Sub WriteStrategy(box As RichTextBox, s As PurchaseStrategy, problems As List(Of String))
        Add(box, s.Name, LightTheme.AccentHoverColor, True)
        If s.Summary.Trim() <> "" Then
            Add(box, s.Summary.Trim())
        End If
        Add(box, "")
        For Each line As String In StrategyText.Describe(s)
            If line.StartsWith("■", StringComparison.Ordinal) Then
                Add(box, line, LightTheme.TextColor, True)
            Else
                Add(box, line)
            End If
        Next
        If s.Notes.Count > 0 Then
            Add(box, "")
            Add(box, "■ AI からの注記（読んで確かめてください）", LightTheme.WarnStrongColor, True)
            For Each noteLine As String In s.Notes
                Add(box, "　・" & noteLine, LightTheme.WarnStrongColor)
            Next
        End If
        If problems IsNot Nothing AndAlso problems.Count > 0 Then
            Add(box, "")
            Add(box, "■ このままでは保存・使用できません", LightTheme.DangerColor, True)
            For Each problem As String In problems
                Add(box, "　・" & problem, LightTheme.DangerColor)
            Next
        Else
            Add(box, "")
            WriteEvaluation(box, s)
        End If
    End Sub

    ' いま選んでいるレースに当てはめたときの結果を書く
    Private Sub WriteEvaluation(box As RichTextBox, s As PurchaseStrategy)
        ' _getRaceData may be Nothing or may return Nothing; both cases show the hint to select a
        ' race.
        Dim race As StrategyRaceData = If(_getRaceData Is Nothing, Nothing, _getRaceData())
        If race Is Nothing Then
            Add(box, "■ いま選んでいるレースでの判定", LightTheme.TextColor, True)
            Add(box, "　メイン画面でレースを選ぶと、そのレースに当てはめた結果がここに出ます。", LightTheme.MutedColor)
            Return
        End If
        Dim result As StrategyEvalResult = StrategyEvaluator.Evaluate(s, race)
        Dim key As RaceKey = race.Race.Key
        Add(box, String.Format("■ いま選んでいるレース（{0}）に当てはめると", key.DisplayName), LightTheme.TextColor, True)
        ' Green when the result can buy, the warning colour when it has problems, plain text
        ' otherwise.
        Add(box, "　" & result.ShortText(), If(result.CanBuy, LightTheme.GreenChipText, If(result.Problems.Count > 0, LightTheme.WarnStrongColor, LightTheme.TextColor)), True)
        For Each reason As String In result.FilterReasons
            Add(box, "　　" & reason, If(reason.StartsWith("×", StringComparison.Ordinal), LightTheme.WarnStrongColor, LightTheme.MutedColor))
        Next
        For Each horse As String In result.SetSummary
            Add(box, "　　馬 " & horse, LightTheme.MutedColor)
        Next
        If result.Tickets.Count > 0 Then
            ' Lists at most 40 combinations, with odds where available; for example, 45 tickets
            ' end the line with "…ほか5点".
            Dim combos As IEnumerable(Of String) = result.Tickets.Take(40).Select(Function(t) t.Combination & If(t.Odds.IsAvailable, String.Format("（{0:0.0}倍）", t.Odds.Low), ""))
            Add(box, "　　買い目 " & String.Join("　", combos) & If(result.Tickets.Count > 40, String.Format(" …ほか{0}点", result.Tickets.Count - 40), ""))
        End If
        For Each msg As String In result.Messages
            Add(box, "　　※ " & msg, LightTheme.MutedColor)
        Next
        ' The first problem is left out here; only the entries after it are listed.
        For Each problem As String In result.Problems.Skip(1)
            Add(box, "　　※ " & problem, LightTheme.WarnStrongColor)
        Next
        Add(box, "　（いまのオッズでの試算です。自動購入のときは、締切の少し前にオッズを取り直して判定します）", LightTheme.MutedColor)
    End Sub

    ' 選んだ買い方を、掲示板の窓から投稿する
    Private Async Sub PostToBoard(s As PurchaseStrategy)
        ' Runs from a menu lambda: opens or reuses the board window and awaits its posting of the
        ' strategy.
        If s Is Nothing Then Return
        Await OpenBoard().PostAsync(s)
    End Sub
End Class
