' Draws a scrollable list of races, painting only the 42-pixel rows that fall inside the visible
' area and shifting them by the docked scroll bar's pixel offset. SetRaces replaces the list and
' recomputes the scroll range. The selection is held as a RaceKey rather than an index, so it
' stays selected across a list replacement when the same key is still present. Clicks and
' navigation keys go through SelectIndex, which scrolls the row into view, repaints and raises
' SelectedRaceChanged only when the key actually changes. SelectRace sets the selection from
' outside without raising the event. Remaining time is computed from NowProvider during each
' paint, so the countdown moves only when the control repaints.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports LanlaVo.Core.Models

''' <summary>
''' レース一覧 (左ペイン): 全会場のレースを一覧表示する自前スクロールのリスト。
''' 行高42pxの固定ピッチで、表示範囲の行のみ描画する。
''' レース行: 会場色バー・発走時刻(大きめ等幅)・会場・レース番号・競走名
''' (重賞グレードは強調)・コース/頭数/変更注記の副行・状態+残り時間。
''' 選択行はRaised背景+アクセント枠。クリックまたはキー操作で選択。
''' </summary>
Friend NotInheritable Class RaceListView
    Inherits Control

    ''' <summary>行高さ(px)。1行2段表示になるため大きめ。</summary>
    Public Const RowHeight As Integer = 42

    ''' <summary>
    ''' Starts as an empty list so painting, hit-testing and key handling work before SetRaces is
    ''' first called; SetRaces stores the caller's list reference as given.
    ''' </summary>
    Private _races As IReadOnlyList(Of RaceInfo) = Array.Empty(Of RaceInfo)()
    ''' <summary>
    ''' Nothing means no selection; a key that is not in the current list makes SelectedRace return
    ''' Nothing and keyboard navigation start from index -1.
    ''' </summary>
    Private _selectedKey As RaceKey?
    Private ReadOnly _scrollBar As New VScrollBar()

    Public Event SelectedRaceChanged As EventHandler

    ''' <summary>残り時間表示の基準となる現在時刻(テストから差し替え可能に)。</summary>
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(
        ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property NowProvider As Func(Of DateTime) = Function() DateTime.Now

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.Selectable Or ControlStyles.UserPaint, True)
        BackColor = Theme.PanelColor
        ForeColor = Theme.TextColor
        TabStop = True

        _scrollBar.Dock = DockStyle.Right
        _scrollBar.Visible = False
        ' Rows are drawn at an offset of ScrollY, so any change of the scroll value needs a full
        ' repaint.
        AddHandler _scrollBar.ValueChanged, Sub() Invalidate()
        Controls.Add(_scrollBar)
    End Sub

    Public ReadOnly Property SelectedRace As RaceInfo
        Get
            If Not _selectedKey.HasValue Then Return Nothing
            Return _races.FirstOrDefault(Function(r) r.Key = _selectedKey.Value)
        End Get
    End Property

    Private ReadOnly Property ScrollY As Integer
        Get
            ' A hidden bar's Value is ignored so that a leftover offset cannot shift rows when
            ' everything fits.
            Return If(_scrollBar.Visible, _scrollBar.Value, 0)
        End Get
    End Property

    ''' <summary>行描画に使える幅(スクロールバー表示時はその分を引く)。</summary>
    Private ReadOnly Property ContentWidth As Integer
        Get
            Return ClientSize.Width - If(_scrollBar.Visible, _scrollBar.Width, 0)
        End Get
    End Property

    Public Function RaceAt(p As Point) As RaceInfo
        ' Points over the scroll bar or above the control hit no row.
        If p.X >= ContentWidth OrElse p.Y < 0 Then Return Nothing
        ' Integer division maps a pixel to a row; for example, p.Y = 10 with ScrollY = 84 gives 94
        ' \ 42 = 2, the third row.
        Dim idx = (p.Y + ScrollY) \ RowHeight
        If idx >= 0 AndAlso idx < _races.Count Then Return _races(idx)
        Return Nothing
    End Function

    Public Sub SetRaces(races As IReadOnlyList(Of RaceInfo))
        _races = races
        UpdateScrollBar()
        Invalidate()
    End Sub

    Public Sub SelectRace(key As RaceKey)
        _selectedKey = key
        ' An unknown key gives -1, which EnsureVisible ignores; the key is still stored and no
        ' event is raised.
        EnsureVisible(IndexOf(key))
        Invalidate()
    End Sub

    Private Function IndexOf(key As RaceKey) As Integer
        For i = 0 To _races.Count - 1
            If _races(i).Key = key Then Return i
        Next
        Return -1
    End Function

    ''' <summary>表示行数に応じてスクロールバーを出し分ける。</summary>
    Private Sub UpdateScrollBar()
        ' Guards against a negative height so the fit test below stays meaningful.
        Dim viewH = Math.Max(0, ClientSize.Height)
        Dim total = _races.Count * RowHeight
        If total <= viewH Then
            _scrollBar.Visible = False
            _scrollBar.Minimum = 0
            ' Keeps Maximum from being below Minimum before Value is reset.
            If _scrollBar.Maximum < 0 Then _scrollBar.Maximum = 0
            _scrollBar.Value = 0
            Return
        End If
        ' Value は LargeChange の後端までだけ移動できる規約:
        ' 実際にスクロール可能な最大値 = total - viewH を Value の上限に反映する。
        _scrollBar.Visible = True
        _scrollBar.Minimum = 0
        _scrollBar.SmallChange = RowHeight
        _scrollBar.LargeChange = Math.Max(RowHeight, viewH)
        ' With Maximum = total - 1 and LargeChange = viewH, the furthest the user can drag is
        ' Maximum - LargeChange + 1 = total - viewH; for example, 20 rows give 840 px, and with a
        ' 300 px view that is 839 - 300 + 1 = 540.
        _scrollBar.Maximum = total - 1
        Dim maxValue = Math.Max(0, total - viewH)
        ' After a resize or a shorter list, pulls the offset back so that no empty space appears
        ' below the last row.
        If _scrollBar.Value > maxValue Then _scrollBar.Value = maxValue
    End Sub

    Private Sub ScrollTo(value As Integer)
        If Not _scrollBar.Visible Then Return
        ' Uses the same limit as UpdateScrollBar and clamps into 0..maxValue, which keeps Value
        ' inside the bar's Minimum..Maximum range.
        Dim maxValue = Math.Max(0, _races.Count * RowHeight - ClientSize.Height)
        _scrollBar.Value = Math.Max(0, Math.Min(maxValue, value))
    End Sub

    Private Sub EnsureVisible(index As Integer)
        If index < 0 OrElse Not _scrollBar.Visible Then Return
        Dim top = index * RowHeight
        If top < ScrollY Then
            ScrollTo(top)
        ElseIf top + RowHeight > ScrollY + ClientSize.Height Then
            ScrollTo(top + RowHeight - ClientSize.Height)
        End If
    End Sub

    Private Sub SelectIndex(index As Integer)
        If index < 0 OrElse index >= _races.Count Then Return
        Dim key = _races(index).Key
        ' Reselecting the current row does nothing, so SelectedRaceChanged fires only on a real
        ' change.
        If _selectedKey.HasValue AndAlso _selectedKey.Value = key Then Return
        _selectedKey = key
        EnsureVisible(index)
        Invalidate()
        RaiseEvent SelectedRaceChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' A new height can change whether all rows fit, so the bar's visibility and range are
        ' recomputed.
        UpdateScrollBar()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Takes focus on click so that the arrow and paging keys reach OnKeyDown afterwards.
        Focus()
        If e.Button = MouseButtons.Left AndAlso e.X < ContentWidth Then
            ' Clicks below the last row produce an index that SelectIndex rejects.
            SelectIndex((e.Y + ScrollY) \ RowHeight)
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Moves three rows per event whatever the size of Delta; a positive Delta (wheel up)
        ' lowers the offset.
        ScrollTo(ScrollY - Math.Sign(e.Delta) * RowHeight * 3)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            ' Claiming these keys as input keys stops them from being used for focus navigation,
            ' so OnKeyDown receives them.
            Case Keys.Up, Keys.Down, Keys.PageUp, Keys.PageDown, Keys.Home, Keys.[End]
                Return True
            Case Else
                Return MyBase.IsInputKey(keyData)
        End Select
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If _races.Count = 0 Then Return
        ' With no selection, current is -1, so Up gives Max(0, -2) = 0 and Down gives 0; the first
        ' key press selects the first row.
        Dim current = If(_selectedKey.HasValue, IndexOf(_selectedKey.Value), -1)
        ' A page is the number of whole rows that fit, with a minimum of 1 so that a very short
        ' control still moves.
        Dim page = Math.Max(1, ClientSize.Height \ RowHeight)
        Select Case e.KeyCode
            Case Keys.Up : SelectIndex(Math.Max(0, current - 1))
            Case Keys.Down : SelectIndex(Math.Min(_races.Count - 1, current + 1))
            Case Keys.PageUp : SelectIndex(Math.Max(0, current - page))
            Case Keys.PageDown : SelectIndex(Math.Min(_races.Count - 1, current + page))
            Case Keys.Home : SelectIndex(0)
            Case Keys.End : SelectIndex(_races.Count - 1)
        End Select
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(Theme.PanelColor)

        ' An empty list, whether still loading or genuinely empty, shows the loading text instead
        ' of rows.
        If _races.Count = 0 Then
            TextRenderer.DrawText(g, "レース一覧を読み込んでいます…", Theme.SmallFont,
                                  New Rectangle(0, 12, ContentWidth, 20), Theme.DimColor,
                                  TextFormatFlags.HorizontalCenter)
            Return
        End If

        Dim now = NowProvider.Invoke()
        Dim firstIdx = Math.Max(0, ScrollY \ RowHeight)
        ' Includes the partly visible bottom row; for example, ScrollY 50 and a height of 300 draw
        ' rows 1 through 350 \ 42 = 8.
        Dim lastIdx = Math.Min(_races.Count - 1, (ScrollY + ClientSize.Height) \ RowHeight)

        For i = firstIdx To lastIdx
            ' The top row may start above zero and is clipped by the control.
            Dim bounds = New Rectangle(0, i * RowHeight - ScrollY, ContentWidth, RowHeight)
            DrawRow(g, _races(i), bounds, now)
        Next
    End Sub

    Private Sub DrawRow(g As Graphics, r As RaceInfo, b As Rectangle, now As Date)
        Dim selected = _selectedKey.HasValue AndAlso _selectedKey.Value = r.Key
        Dim remaining = r.Deadline - now
        ' A row counts as closed once its deadline has passed, even while its status is still
        ' OnSale; closed rows get faint text and no countdown.
        Dim closed = remaining <= TimeSpan.Zero OrElse
                     r.Status = RaceSaleStatus.Closed OrElse
                     r.Status = RaceSaleStatus.Cancelled

        ' 選択行の背景
        If selected Then
            Using shade = New SolidBrush(Theme.RaisedColor)
                g.FillRectangle(shade, b)
            End Using
        End If

        ' 会場色バー(左端)
        Using venueBrush = New SolidBrush(Theme.VenueColor(r.Key.PlaceCode))
            g.FillRectangle(venueBrush, b.X, b.Y + 4, 4, b.Height - 8)
        End Using

        If selected Then
            Using accentPen = New Pen(Theme.AccentColor, 1.0F)
                ' Drawn after the venue bar so the accent border lies on top of it.
                g.DrawRectangle(accentPen, b.X, b.Y, b.Width - 1, b.Height - 1)
            End Using
        End If

        ' 区切り線
        Using divPen = New Pen(Theme.BorderColor)
            g.DrawLine(divPen, b.X + 8, b.Bottom - 1, b.Right - 8, b.Bottom - 1)
        End Using

        Dim nameColor = If(closed, Theme.FaintColor, Theme.TextColor)
        Dim fmt = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or
                  TextFormatFlags.NoPadding

        ' 発走時刻(大きめ等幅・最重要情報)・会場略称・レース番号
        TextRenderer.DrawText(g, If(r.TimeKnown, r.StartTime.ToString("HH:mm"), "--:--"), Theme.MonoFontBold,
                              New Rectangle(b.X + 12, b.Y, 52, b.Height), nameColor, fmt)
        TextRenderer.DrawText(g, r.Key.VenueName, Theme.UiFontBold,
                              New Rectangle(b.X + 66, b.Y, 40, b.Height), nameColor, fmt)
        TextRenderer.DrawText(g, $"{r.Key.RaceNo}R", Theme.MonoFontBold,
                              New Rectangle(b.X + 104, b.Y, 36, b.Height), nameColor, fmt)

        ' 競走名: 重賞グレード付きはアクセント色で強調
        Dim gradePrefix = If(r.Grade <> "", $"[{r.Grade}] ", "")
        Dim nameFont = If(r.Grade <> "", Theme.UiFontBold, Theme.SmallFont)
        ' The name area stops 136 px before the right edge, leaving room for the status text (from
        ' Right - 132) and the clock (from Right - 86), and is never narrower than 40 px.
        TextRenderer.DrawText(g, gradePrefix & r.RaceName, nameFont,
                              New Rectangle(b.X + 142, b.Y + 4, Math.Max(40, b.Right - 136 - (b.X + 142)), 18),
                              If(closed, Theme.FaintColor, If(r.Grade <> "", Theme.AccentColor, Theme.TextColor)),
                              fmt)

        ' 副行: コース / 頭数(取得済みの場合) / 変更注記
        Dim changeNote = r.ChangeNote.Replace("発走時刻変更", "時刻変更")
        Dim parts = New String() {r.Course,
                                  If(r.HorseCount > 0, $"{r.HorseCount}頭", ""),
                                  changeNote}
        ' Empty parts are dropped so a missing course, a zero horse count or no change note leaves
        ' no extra spaces.
        Dim sub1 = String.Join(" ", parts.Where(Function(s) s <> ""))
        ' Amber is chosen from the original ChangeNote, and only while the race is still open.
        TextRenderer.DrawText(g, sub1, Theme.SmallFont,
                              New Rectangle(b.X + 142, b.Y + 22, Math.Max(40, b.Right - 136 - (b.X + 142)), 16),
                              If(r.ChangeNote <> "" AndAlso Not closed, Theme.AmberColor, Theme.FaintColor),
                              fmt)

        ' 状態+残り時間(右寄せ)
        Dim statusText As String
        Select Case r.Status
            Case RaceSaleStatus.OnSale : statusText = "発売中"
            Case RaceSaleStatus.BeforeSale : statusText = "発売前"
            Case RaceSaleStatus.Closed : statusText = "締切"
            Case RaceSaleStatus.Cancelled : statusText = "中止"
            Case Else : statusText = ""
        End Select
        ' BeforeSale and unlisted statuses keep the dim color.
        Dim statusColor = Theme.DimColor
        Select Case r.Status
            Case RaceSaleStatus.OnSale : statusColor = Theme.AccentColor
            Case RaceSaleStatus.Cancelled : statusColor = Theme.RedColor
            Case RaceSaleStatus.Closed : statusColor = Theme.FaintColor
        End Select
        ' 残り時間が0以下なら、発売中のままでも締切として表示する。
        If remaining <= TimeSpan.Zero AndAlso r.Status = RaceSaleStatus.OnSale Then
            ' Overrides the OnSale label so that it agrees with the closed styling and the hidden
            ' countdown.
            statusText = "締切"
            statusColor = Theme.FaintColor
        End If
        TextRenderer.DrawText(g, statusText, Theme.SmallFont,
                              New Rectangle(b.Right - 132, b.Y, 44, b.Height), statusColor, fmt)

        ' 締切・中止でなければ残り時間を表示する。
        If Not closed Then
            ' For example, 1 h 5 min 30 s shows "1:05:30", while 4 min 7 s shows "04:07"; the
            ' remaining time here is always positive because closed rows skip this block.
            Dim clock = If(remaining.TotalHours >= 1.0,
                           remaining.ToString("h\:mm\:ss"),
                           remaining.ToString("mm\:ss"))
            TextRenderer.DrawText(g, clock, Theme.MonoFont,
                                  New Rectangle(b.Right - 86, b.Y, 78, b.Height),
                                  Theme.RemainingColor(remaining),
                                  fmt Or TextFormatFlags.Right)
        End If
    End Sub

End Class
