' Shows odds rows in a virtual-mode grid whose display order is the order of `_rows`. `SetRows`
' replaces that list and sorts it by the current sort column and direction. It then sets the row
' count, reselects rows by combination string and restores the scroll position. The grid pulls
' cell text from `_rows` on demand in `OnCellValueNeeded`, sets colours in `OnCellFormatting` and
' draws the combination and rank-badge cells itself. A header click changes the sort state and
' then calls `SetRows` again with the current list.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports LanlaVo.Core.Models

''' <summary>表示行</summary>
Friend NotInheritable Class OddsRow
    Public Property Popularity As Integer
    Public Property Combination As String = ""
    Public Property Odds As OddsValue
    ''' <summary>前回更新比の%。非存在は NaN</summary>
    Public Property PrevPct As Double = Double.NaN
    ''' <summary>5分前比の%</summary>
    Public Property FiveMinPct As Double = Double.NaN
    ''' <summary>監視開始比の%</summary>
    Public Property StartPct As Double = Double.NaN
    ''' <summary>下落TOP順位 (1..N, 0=圏外)</summary>
    Public Property TopRank As Integer
    ''' <summary>
    ''' Change percent used only to pick the rank badge colour; when it is NaN, both comparisons are
    ''' false and the badge gets the accent colour.
    ''' </summary>
    Public Property TopPct As Double = Double.NaN
End Class

''' <summary>オッズ表示グリッド (仮想モード)</summary>
Friend NotInheritable Class OddsGrid
    Inherits DataGridView

    ''' <summary>
    ''' These indices must match the order of the `Columns.Add` calls in the constructor.
    ''' </summary>
    Private Const ColPop As Integer = 0
    Private Const ColCombo As Integer = 1
    Private Const ColOdds As Integer = 2
    Private Const ColPrev As Integer = 3
    Private Const ColFive As Integer = 4
    Private Const ColStart As Integer = 5
    Private Const ColRank As Integer = 6

    ''' <summary>
    ''' Row index i in the grid always maps to `_rows(i)`; `ApplySort` replaces this list with a
    ''' newly sorted one.
    ''' </summary>
    Private _rows As New List(Of OddsRow)
    ''' <summary>組番→表示枠を返す関数</summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property BracketOf As Func(Of Integer, Integer)

    Public Sub New()
        Theme.StyleGrid(Me)
        ' In virtual mode the cells store no values, so every displayed value comes through
        ' `OnCellValueNeeded`.
        VirtualMode = True
        MultiSelect = True
        Columns.Add(MakeColumn("人気", 52, DataGridViewContentAlignment.MiddleRight))
        Columns.Add(MakeColumn("組番", 116, DataGridViewContentAlignment.MiddleLeft))
        Columns.Add(MakeColumn("オッズ", 96, DataGridViewContentAlignment.MiddleRight))
        Columns.Add(MakeColumn("前回比", 76, DataGridViewContentAlignment.MiddleRight))
        Columns.Add(MakeColumn("5分前比", 76, DataGridViewContentAlignment.MiddleRight))
        Columns.Add(MakeColumn("監視開始比", 90, DataGridViewContentAlignment.MiddleRight))
        Columns.Add(MakeColumn("下落TOP10", 52, DataGridViewContentAlignment.MiddleCenter))
        Columns(ColOdds).DefaultCellStyle.Font = Theme.MonoFontBold
        For Each c As DataGridViewColumn In Columns
            ' Programmatic mode stops the grid from sorting on its own; `ApplySort` does the
            ' ordering and the header click handler sets the sort glyph.
            c.SortMode = DataGridViewColumnSortMode.Programmatic
        Next
        ' Fill lets the last column take up whatever width remains.
        Columns(ColRank).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
    End Sub

    Private Shared Function MakeColumn(header As String, width As Integer, align As DataGridViewContentAlignment) As DataGridViewColumn
        Dim c As New DataGridViewTextBoxColumn With {.HeaderText = header, .Width = width}
        c.DefaultCellStyle.Alignment = align
        c.HeaderCell.Style.Alignment = align
        Return c
    End Function

    Public Sub SetTopCount(count As Integer)
        ' Changes only the header text; rank values still come from `TopRank` on each row.
        Columns(ColRank).HeaderText = $"下落TOP{count}"
    End Sub

    ''' <summary>選択中の組番 (表示行の選択)</summary>
    Public Function SelectedCombinations() As IReadOnlyList(Of String)
        ' The index filter skips grid rows that have no list entry. Ordering by index returns the
        ' combinations in display order rather than in selection order.
        Return SelectedRows.Cast(Of DataGridViewRow)().
            Where(Function(r) r.Index < _rows.Count).
            OrderBy(Function(r) r.Index).
            Select(Function(r) _rows(r.Index).Combination).ToList
    End Function

    ''' <summary>右クリック時に未選択セルを選択してからメニューを開く</summary>
    Protected Overrides Sub OnCellMouseDown(e As DataGridViewCellMouseEventArgs)
        ' A right-click on an unselected row replaces the selection with that row. A right-click
        ' inside an existing multi-selection keeps the selection as it is.
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < RowCount AndAlso Not Rows(e.RowIndex).Selected Then
            ClearSelection()
            Rows(e.RowIndex).Selected = True
        End If
        MyBase.OnCellMouseDown(e)
    End Sub

    ''' <summary>データセット (選択・スクロール位置を維持)</summary>
    Public Sub SetRows(newRows As List(Of OddsRow))
        ' Selection is captured by combination string, not by index, because sorting or new data
        ' can move rows. If two rows share a combination, both are reselected.
        Dim selected As New HashSet(Of String)(SelectedCombinations())
        ' The scroll position is restored by index, so the view keeps the same offset even when
        ' the rows under it change.
        Dim firstIdx = FirstDisplayedScrollingRowIndex
        _rows = newRows
        ApplySort()
        ' `RowCount` is assigned only when the count actually differs.
        If RowCount <> _rows.Count Then RowCount = _rows.Count
        ClearSelection()
        For i = 0 To _rows.Count - 1
            If selected.Contains(_rows(i).Combination) Then Rows(i).Selected = True
        Next
        If firstIdx >= 0 AndAlso firstIdx < RowCount Then FirstDisplayedScrollingRowIndex = firstIdx
        ' Repaints so that virtual cells query their values again from the new list.
        Invalidate()
    End Sub

    Private _sortColumn As Integer = ColPop
    Private _sortDescending As Boolean

    Private Sub ApplySort()
        Dim key As Func(Of OddsRow, Double)
        Select Case _sortColumn
            ' Popularity 0 is mapped to `MaxValue`, so it sorts last when ascending but first when
            ' descending. For example, 3, 0, 1 ascending becomes 1, 3, 0.
            Case ColPop : key = Function(r) If(r.Popularity = 0, Double.MaxValue, r.Popularity)
            Case ColOdds : key = Function(r) If(Not r.Odds.IsAvailable, Double.MaxValue, r.Odds.Value)
            Case ColPrev : key = Function(r) NanLast(r.PrevPct)
            Case ColFive : key = Function(r) NanLast(r.FiveMinPct)
            Case ColStart : key = Function(r) NanLast(r.StartPct)
            Case ColRank : key = Function(r) If(r.TopRank = 0, Double.MaxValue, r.TopRank)
            ' The combination column falls here with a dummy key, because it is sorted separately
            ' below.
            Case Else : key = Function(r) 0.0
        End Select
        If _sortColumn = ColCombo Then
            ' The combination column always sorts ascending by `CombinationOrder` and ignores
            ' `_sortDescending`.
            _rows = _rows.OrderBy(Function(r) BetTypeInfo.CombinationOrder(r.Combination)).ToList
        ElseIf _sortDescending Then
            ' LINQ ordering is stable, so rows with equal keys keep their previous relative order.
            _rows = _rows.OrderByDescending(key).ToList
        Else
            _rows = _rows.OrderBy(key).ToList
        End If
    End Sub

    ''' <summary>
    ''' Without this mapping, NaN would compare as the smallest double and missing values would sort
    ''' first when ascending.
    ''' </summary>
    Private Shared Function NanLast(v As Double) As Double
        Return If(Double.IsNaN(v), Double.MaxValue, v)
    End Function

    Protected Overrides Sub OnColumnHeaderMouseClick(e As DataGridViewCellMouseEventArgs)
        MyBase.OnColumnHeaderMouseClick(e)
        ' Clicking the same column again flips the direction; clicking a different column starts
        ' it ascending.
        If _sortColumn = e.ColumnIndex Then
            _sortDescending = Not _sortDescending
        Else
            _sortColumn = e.ColumnIndex
            _sortDescending = False
        End If
        For Each c As DataGridViewColumn In Columns
            c.HeaderCell.SortGlyphDirection = SortOrder.None
        Next
        Columns(_sortColumn).HeaderCell.SortGlyphDirection = If(_sortDescending, SortOrder.Descending, SortOrder.Ascending)
        ' Passes the current list back in, so the re-sort keeps the selection and the scroll
        ' position.
        SetRows(_rows)
    End Sub

    Protected Overrides Sub OnCellValueNeeded(e As DataGridViewCellValueEventArgs)
        MyBase.OnCellValueNeeded(e)
        ' Guards against a request for a row that the list does not have.
        If e.RowIndex >= _rows.Count Then Return
        Dim r = _rows(e.RowIndex)
        Select Case e.ColumnIndex
            Case ColPop : e.Value = If(r.Popularity > 0, r.Popularity.ToString(), "-")
            Case ColCombo : e.Value = r.Combination
            Case ColOdds : e.Value = r.Odds.ToString()
            Case ColPrev : e.Value = Pct(r.PrevPct)
            Case ColFive : e.Value = Pct(r.FiveMinPct)
            Case ColStart : e.Value = Pct(r.StartPct)
            Case ColRank : e.Value = If(r.TopRank > 0, r.TopRank.ToString(), "")
        End Select
    End Sub

    Private Shared Function Pct(v As Double) As String
        If Double.IsNaN(v) Then Return ""
        ' Small values show as "0.0%" with no sign, so neither "+0.0%" nor "-0.0%" appears. For
        ' example, -0.04 gives "0.0%", 2.36 gives "+2.4%" and -12 gives "-12.0%".
        If Math.Abs(v) < 0.05 Then Return "0.0%"
        Return $"{If(v > 0, "+", "")}{v:0.0}%"
    End Function

    Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
        MyBase.OnCellFormatting(e)
        If e.RowIndex < 0 OrElse e.RowIndex >= _rows.Count Then Return
        Dim r = _rows(e.RowIndex)
        Select Case e.ColumnIndex
            Case ColPop
                ' Popularity 1 to 3 gets the accent colour; everything else, including 0 (no
                ' rank), is dimmed.
                e.CellStyle.ForeColor = If(r.Popularity >= 1 AndAlso r.Popularity <= 3, Theme.AccentColor, Theme.DimColor)
            Case ColOdds
                ' Uses the 5-minute change, or the previous-update change when that is NaN. A fall
                ' of 10% or more turns the odds red; for example, `FiveMinPct` NaN with `PrevPct`
                ' -12 gives red.
                Dim p = If(Double.IsNaN(r.FiveMinPct), r.PrevPct, r.FiveMinPct)
                e.CellStyle.ForeColor = If(Not Double.IsNaN(p) AndAlso p <= -10, Theme.RedColor, Theme.TextColor)
            Case ColPrev : e.CellStyle.ForeColor = Theme.ChangeColor(r.PrevPct)
            Case ColFive : e.CellStyle.ForeColor = Theme.ChangeColor(r.FiveMinPct)
            Case ColStart : e.CellStyle.ForeColor = Theme.ChangeColor(r.StartPct)
        End Select
    End Sub

    Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
        ' Only the combination and rank cells are drawn here; all other cells use the default
        ' painting.
        If e.RowIndex >= 0 AndAlso e.RowIndex < _rows.Count AndAlso (e.ColumnIndex = ColCombo OrElse e.ColumnIndex = ColRank) Then
            ' Passing True paints the selection background when the cell is selected.
            e.PaintBackground(e.CellBounds, True)
            Dim r = _rows(e.RowIndex)
            If e.ColumnIndex = ColCombo Then
                Theme.DrawCombination(e.Graphics, r.Combination, e.CellBounds, Theme.UiFontBold, BracketOf)
            ElseIf r.TopRank > 0 Then
                ' Centres a 26×18 badge in the cell; in a 52×24 cell it sits 13 px from the left
                ' and 3 px from the top.
                Dim badge As New RectangleF(e.CellBounds.X + (e.CellBounds.Width - 26) / 2.0F, e.CellBounds.Y + (e.CellBounds.Height - 18) / 2.0F, 26, 18)
                ' Badge colour is red at -20% or lower, amber at -10% or lower, and accent
                ' otherwise; for example, -15 gives amber.
                Dim c = If(r.TopPct <= -20, Theme.RedColor, If(r.TopPct <= -10, Theme.AmberColor, Theme.AccentColor))
                Using p = Theme.RoundedRect(badge, 3), b As New SolidBrush(c)
                    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                    e.Graphics.FillPath(b, p)
                End Using
                TextRenderer.DrawText(e.Graphics, r.TopRank.ToString(), Theme.UiFontBold, Rectangle.Round(badge), Theme.BgColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End If
            ' Marks the cell as handled so the grid does not draw its default text over the custom
            ' drawing.
            e.Handled = True
        Else
            MyBase.OnCellPainting(e)
        End If
    End Sub

End Class
