' Draws a two-column race card: horse numbers 1–9 go down the left and the rest down the right.
' Each row shows name, sex/age with weight carried, jockey, body weight, win odds, popularity, the
' place odds range and the five-minute win odds change. SetData stores the race and odds snapshots
' and rebuilds a number-to-popularity map. It clears the selection only when the race itself
' changes. OnPaint lays out columns through MakeLayout and hands each row to DrawRow, while the
' mouse handlers map pixels back to horse numbers through NumberAt, which relies on the same
' LeftCount and ColumnWidth split as painting, so both must change together.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports LanlaVo.Core.Models

''' <summary>
''' 出馬表。馬名・性齢/斤量・騎手・馬体重(増減)に加え、単勝・人気・複勝と
''' 5分前比を同じ行にまとめる（出走取消は薄色）。
''' 左が 1〜9、右が 10〜。行クリックで選択をトグルする。
''' </summary>
Friend NotInheritable Class HorseTable
    Inherits Control

    ''' <summary>
    ''' Uses double-buffered user painting and redraws on resize, because the layout depends on
    ''' Width; the fixed height fits the header plus nine rows (22 + 9 × 24 = 238).
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
                 Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        BackColor = Theme.BgColor
        Height = PreferredTableHeight
    End Sub

    Public Event SelectionChanged As EventHandler

    ''' <summary>
    ''' Painting and hit-testing share these heights; NumberAt finds the row by dividing the
    ''' distance below HeaderHeight by RowHeight.
    ''' </summary>
    Public Const HeaderHeight As Integer = 22
    Public Const RowHeight As Integer = 24
    Public Const RowsPerColumn As Integer = 9
    ''' <summary>常置の高さ。多すぎる行数でもここに収まり、スクロールは発生しない。</summary>
    Public Const PreferredTableHeight As Integer = 240
    ''' <summary>
    ''' Sets the horizontal gap between the two halves; clicks that land in it hit no horse.
    ''' </summary>
    Private Const ColumnGap As Integer = 10

    ' 各列の横幅。MakeLayout が横幅の余裕に応じて付帯列を落とすので、ここの字幅は目安。
    Private Const NumberW As Integer = 30
    Private Const SexW As Integer = 76    ' 性齢(6)+斤量(5)がほぼ収まる字幅
    Private Const WeightW As Integer = 78 ' 馬体重+増減(480(-10))
    Private Const PopW As Integer = 40    ' 人気1〜2桁(14〜18)に十分
    Private Const PlaceW As Integer = 86  ' 複勝レンジ(29.4-30)ほどの桁数が入る字幅
    Private Const ChangeW As Integer = 56 ' 5分前比(-66.7%/+120%等)に十分

    Private _race As RaceInfo
    Private _win, _place As OddsSnapshot
    ''' <summary>
    ''' Holds the win odds change in percent, keyed by horse number; NaN entries are skipped when
    ''' drawing.
    ''' </summary>
    Private _winChange As IReadOnlyDictionary(Of Integer, Double)
    ''' <summary>
    ''' Maps horse number to popularity rank and is rebuilt from the win snapshot on every SetData;
    ''' horses without a rank are absent, which DrawRow reads as 0.
    ''' </summary>
    Private _popularity As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' A set, so toggling never adds a duplicate; callers read it in ascending order through
    ''' SelectedNumbers.
    ''' </summary>
    Private ReadOnly _selected As New HashSet(Of Integer)()
    ''' <summary>
    ''' Holds the horse number under the mouse, or 0 for none; horse numbers start at 1, so 0 is
    ''' free to mean no row.
    ''' </summary>
    Private _hover As Integer

    Private Shared ReadOnly NameFont As Font = New Font("Yu Gothic UI", 10.0F, FontStyle.Bold)
    Private Shared ReadOnly OddsFont As Font = New Font("Consolas", 10.5F, FontStyle.Bold)

    Public ReadOnly Property SelectedNumbers As IReadOnlyList(Of Integer)
        Get
            ' Returns a sorted copy, so callers get a stable order and cannot change the internal
            ' set.
            Return _selected.OrderBy(Function(n) n).ToList()
        End Get
    End Property

    Public Sub ClearSelection(Optional raise As Boolean = True)
        ' Returning early when nothing is selected keeps the event from firing without a real
        ' change; passing raise = False clears silently.
        If _selected.Count = 0 Then Return
        _selected.Clear()
        Invalidate()
        If raise Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    Public Sub SetData(race As RaceInfo, win As OddsSnapshot, place As OddsSnapshot,
                       winChange As IReadOnlyDictionary(Of Integer, Double))
        ' The race counts as changed when exactly one side is Nothing, or when both exist with
        ' different keys, so an odds-only refresh of the same race keeps the user's selection.
        Dim raceChanged = (race Is Nothing) <> (_race Is Nothing) _
                          OrElse (race IsNot Nothing AndAlso _race IsNot Nothing AndAlso race.Key <> _race.Key)
        _race = race
        _win = win
        _place = place
        _winChange = winChange

        ' 人気順。人気が付いていない馬は対象外（0）。
        _popularity = New Dictionary(Of Integer, Integer)()
        If win IsNot Nothing Then
            For Each r In win.Ranked()
                Dim num As Integer
                ' Keeps only ranked entries whose combination parses as a single integer horse
                ' number; a rank of 0 means there is no popularity yet.
                If r.Popularity > 0 AndAlso Integer.TryParse(r.Combination, num) Then
                    _popularity(num) = r.Popularity
                End If
            Next
        End If

        ' Clears the selection and raises the event only for a different race, and only if
        ' something was selected.
        If raceChanged AndAlso _selected.Count > 0 Then
            _selected.Clear()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End If
        Invalidate()
    End Sub

    Private Function HorseCount() As Integer
        If _race Is Nothing Then Return 0
        ' Capped at 18, the most that two columns of nine rows can show.
        Return Math.Min(18, _race.MaxNumber)
    End Function

    ' 左列に入る頭数（9頭以下は全部左、それを超えると左に9頭）。
    Private Function LeftCount(count As Integer) As Integer
        If count <= RowsPerColumn Then Return count
        ' Up to the cap of 18, (count + 1) \ 2 never exceeds 9, so any count above nine puts
        ' exactly nine on the left; 14 horses gives 9 left and 5 right.
        Return Math.Max(RowsPerColumn, (count + 1) \ 2)
    End Function

    Private Function ColumnWidth() As Integer
        ' Each half gets half the width left after the gap, rounded down; Width 610 gives 300 per
        ' column, with the right column starting at 310.
        Return (Width - ColumnGap) \ 2
    End Function

    ''' <summary>座標に対応する馬番。見つからなければ 0。</summary>
    Private Function NumberAt(p As Point) As Integer
        Dim count = HorseCount()
        If count = 0 OrElse p.Y < HeaderHeight Then Return 0
        ' With Width 610 and 14 horses, the point (320, 70) gives row (70 - 22) \ 24 = 2 and lies
        ' right of 310, so n = 9 + 2 + 1 = 12.
        Dim row = (p.Y - HeaderHeight) \ RowHeight
        Dim left = LeftCount(count)
        Dim colW = ColumnWidth()
        Dim n As Integer
        If p.X < colW Then
            n = row + 1
            ' Rows below the last left-hand horse return 0 instead of running on into the right
            ' column's numbers.
            If n > left Then Return 0
        ElseIf p.X >= colW + ColumnGap Then
            n = left + row + 1
        Else
            Return 0
        End If
        ' Right-column rows past the last horse fall outside 1..count and return 0.
        Return If(n >= 1 AndAlso n <= count, n, 0)
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim n = NumberAt(e.Location)
        ' Repaints only when the hovered number changes, not on every mouse move.
        If n <> _hover Then
            _hover = n
            Cursor = If(n > 0, Cursors.Hand, Cursors.Default)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        If _hover <> 0 Then
            _hover = 0
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only the left button toggles; a miss (0) leaves the selection alone and raises no event.
        If e.Button <> MouseButtons.Left Then Return
        Dim n = NumberAt(e.Location)
        If n = 0 Then Return
        ' クリックで選択をトグルする。
        If _selected.Contains(n) Then
            _selected.Remove(n)
        Else
            _selected.Add(n)
        End If
        Invalidate()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' X offsets are measured from a column's left edge; a dropped optional column keeps -1, which
    ''' DrawHeader and DrawRow test with &gt;= 0.
    ''' </summary>
    Private Structure ColumnLayout
        Public NumberX, NameX, NameW, SexX, JockeyX, JockeyW, WeightX As Integer
        Public WinX, WinW, PopX, PlaceX, ChangeX As Integer
    End Structure

    ''' <summary>
    ''' 列幅を決める。まず固定列（馬番＋単勝＋人気＋5分前比）を確保し、
    ''' 横幅に余裕があれば 複勝・性齢斤量・馬体重 の順に付帯列を足し、
    ''' 残りを 馬名(6):騎手(4) で分け合う。余裕がない列は省略記号で丸まる。
    ''' </summary>
    Private Shared Function MakeLayout(width As Integer) As ColumnLayout
        Dim l As New ColumnLayout()
        l.WinW = 62 ' 単勝オッズの列幅
        l.SexX = -1
        l.WeightX = -1
        l.PlaceX = -1

        ' 固定列を確保した残りに付帯列が入る余地があれば置き、余裕がなければその列は落とす。
        Dim fixedW = PopW + l.WinW + PopW + ChangeW + 4 ' 番+単+人+比+境界
        ' Each optional column is added only if the width left after it still meets a threshold;
        ' the checks run in order, and each counts the width already committed before it. At width
        ' 300 none fits (300 - 202 - 86 = 12 < 190); at 800 all three fit, leaving 358.
        Dim place = width - fixedW - PlaceW >= 190      ' 複勝の余地
        If place Then fixedW += PlaceW
        Dim sex = width - fixedW - SexW >= 220          ' 性齢斤量の余地
        If sex Then fixedW += SexW
        Dim w = width - fixedW - WeightW >= 250         ' 馬体重の余地
        If w Then fixedW += WeightW
        ' 残り横幅を馬名:騎手(6:4)で分ける
        Dim rest = Math.Max(80, width - fixedW)
        l.NameW = CInt(rest * 0.6)
        l.JockeyW = rest - l.NameW
        ' Columns are placed left to right in display order; at width 300 this gives NumberX 4,
        ' NameX 40, JockeyX 99, WinX 138, PopX 200 and ChangeX 240.
        Dim pos As Integer = 4
        l.NumberX = pos : pos += 36
        l.NameX = pos : pos += l.NameW
        If sex Then l.SexX = pos : pos += SexW
        l.JockeyX = pos : pos += l.JockeyW
        If w Then l.WeightX = pos : pos += WeightW
        l.WinX = pos : pos += l.WinW
        l.PopX = pos : pos += PopW
        If place Then l.PlaceX = pos : pos += PlaceW
        l.ChangeX = pos
        Return l
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(BackColor)
        Dim count = HorseCount()
        ' With no race yet, only the background is drawn; a race with no horse numbers shows the
        ' loading text instead.
        If _race Is Nothing Then Return
        If count = 0 Then
            TextRenderer.DrawText(g, "出馬表を読み込んでいます…", Theme.SmallFont,
                                  New Rectangle(0, 8, Width, 20), Theme.DimColor, TextFormatFlags.Default)
            Return
        End If
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim colW = ColumnWidth()
        ' One layout serves both halves, because both columns have the same width.
        Dim lay = MakeLayout(colW)
        Dim left = LeftCount(count)

        DrawHeader(g, 0, lay, colW)
        ' The right header is drawn only when some horses spill into the right column.
        If count > left Then DrawHeader(g, colW + ColumnGap, lay, colW)
        For number = 1 To count
            ' Uses the same split as NumberAt: numbers up to left go down the first column, and
            ' the rest restart at row 0 in the second.
            Dim col = If(number <= left, 0, 1)
            Dim row = If(number <= left, number - 1, number - left - 1)
            Dim b As New Rectangle(col * (colW + ColumnGap), HeaderHeight + row * RowHeight, colW, RowHeight)
            DrawRow(g, number, b, lay)
        Next
    End Sub

    Private Shared Sub DrawHeader(g As Graphics, x0 As Integer, l As ColumnLayout, width As Integer)
        Using br As New SolidBrush(Theme.RaisedColor)
            g.FillRectangle(br, x0, 0, width, HeaderHeight - 2)
        End Using
        Dim fl = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding
        Dim fr = fl Or TextFormatFlags.Right
        Dim h = HeaderHeight - 2
        Dim f = Theme.SmallFont, c = Theme.DimColor
        TextRenderer.DrawText(g, "馬番", f, New Rectangle(x0 + l.NumberX, 0, 34, h), c, fl)
        TextRenderer.DrawText(g, "馬名", f, New Rectangle(x0 + l.NameX, 0, l.NameW, h), c, fl)
        If l.SexX >= 0 Then TextRenderer.DrawText(g, "性齢 斤量", f, New Rectangle(x0 + l.SexX, 0, SexW, h), c, fl)
        TextRenderer.DrawText(g, "騎手", f, New Rectangle(x0 + l.JockeyX, 0, l.JockeyW, h), c, fl)
        If l.WeightX >= 0 Then TextRenderer.DrawText(g, "馬体重", f, New Rectangle(x0 + l.WeightX, 0, WeightW, h), c, fl)
        TextRenderer.DrawText(g, "単勝", f, New Rectangle(x0 + l.WinX, 0, l.WinW - 4, h), c, fr)
        TextRenderer.DrawText(g, "人気", f, New Rectangle(x0 + l.PopX, 0, 34, h), c, fr)
        If l.PlaceX >= 0 Then TextRenderer.DrawText(g, "複勝", f, New Rectangle(x0 + l.PlaceX, 0, 82, h), c, fr)
        TextRenderer.DrawText(g, "5分前比", f, New Rectangle(x0 + l.ChangeX, 0, 54, h), c, fr)
    End Sub

    Private Sub DrawRow(g As Graphics, number As Integer, b As Rectangle, l As ColumnLayout)
        ' A number with no entry still gets its chip, so the row's position stays visible, but the
        ' method returns before drawing any text.
        Dim entry = _race.Horses.FirstOrDefault(Function(x) x.Number = number)
        Dim scratched = entry IsNot Nothing AndAlso entry.Scratched
        Dim selected = _selected.Contains(number)

        ' A selected row gets an accent-tinted fill and a hovered row a plain panel fill; the fill
        ' stops one pixel short to leave room for the bottom border line.
        If selected OrElse number = _hover Then
            Using br As New SolidBrush(If(selected, Theme.Blend(Theme.PanelColor, Theme.AccentColor, 0.22), Theme.PanelColor))
                g.FillRectangle(br, b.X, b.Y, b.Width, b.Height - 1)
            End Using
        End If
        Using p As New Pen(Theme.BorderColor)
            g.DrawLine(p, b.X, b.Bottom - 1, b.Right, b.Bottom - 1)
        End Using
        ' 選択中の行はアクセント色の枠で示す（暗い線ではなくハイコントラスト）。
        If selected Then
            Using p As New Pen(Theme.AccentColor)
                g.DrawRectangle(p, b.X, b.Y, b.Width - 1, b.Height - 2)
            End Using
        End If

        Dim fl = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding
        Dim fr = fl Or TextFormatFlags.Right
        Dim nameColor = If(scratched, Theme.FaintColor, Theme.TextColor)
        Dim subColor = If(scratched, Theme.FaintColor, Theme.DimColor)
        ' 行の下端の枠線（Bottom-1 の細い線）ぶんを差し引いて中央寄せする。
        Dim ty = b.Y
        Dim th = b.Height - 1

        ' ゼッケン（枠色）
        Theme.DrawNumberChip(g, number, _race.BracketOf(number),
                             New RectangleF(b.X + l.NumberX, ty + 3, 26, th - 6), Theme.UiFontBold)

        If entry Is Nothing Then Return

        ' 馬名
        TextRenderer.DrawText(g, entry.Name, NameFont, New Rectangle(b.X + l.NameX, ty, l.NameW - 4, th), nameColor, fl)

        ' 性齢＋斤量（薄色）
        If l.SexX >= 0 Then
            ' A NaN burden prints nothing, and Trim then drops the trailing space so only the
            ' sex/age remains.
            Dim bd = If(Double.IsNaN(entry.Burden), "", entry.Burden.ToString("0.0", CultureInfo.InvariantCulture))
            TextRenderer.DrawText(g, $"{entry.SexAge} {bd}".Trim(), Theme.SmallFont,
                                  New Rectangle(b.X + l.SexX, ty, 72, th), subColor, fl)
        End If

        ' 騎手
        TextRenderer.DrawText(g, entry.Jockey, Theme.UiFont, New Rectangle(b.X + l.JockeyX, ty, l.JockeyW - 4, th), subColor, fl)

        ' 馬体重＋増減（小さな薄色）
        If l.WeightX >= 0 AndAlso entry.BodyWeight > 0 Then
            Dim diff = If(entry.BodyWeightDiff = "", "", $"({entry.BodyWeightDiff})")
            TextRenderer.DrawText(g, $"{entry.BodyWeight}{diff}", Theme.SmallFont, New Rectangle(b.X + l.WeightX, ty, 74, th), subColor, fl)
        End If

        ' A scratched horse shows its note, or a default label, in red across the win and
        ' popularity columns, and all odds are skipped.
        If scratched Then
            TextRenderer.DrawText(g, If(entry.Note = "", "取消", entry.Note), Theme.UiFontBold,
                                  New Rectangle(b.X + l.WinX, ty, l.WinW + PopW - 6, th), Theme.RedColor, fr)
            Return
        End If

        ' The odds snapshots are keyed by the invariant string of the horse number, while the
        ' popularity and change maps use the integer.
        Dim key = number.ToString(CultureInfo.InvariantCulture)
        Dim popularity = 0
        _popularity.TryGetValue(number, popularity)

        ' 単勝オッズ（人気とオッズに応じた色付き）
        Dim w As OddsValue = Nothing
        If _win IsNot Nothing AndAlso _win.Values.TryGetValue(key, w) AndAlso w.IsAvailable Then
            ' The favourite is drawn in the accent colour, other odds under 10 in normal text, and
            ' longer odds dimmed.
            Dim oc = If(popularity = 1, Theme.AccentColor, If(w.Value < 10, Theme.TextColor, Theme.DimColor))
            TextRenderer.DrawText(g, w.ToString(), OddsFont, New Rectangle(b.X + l.WinX, ty, l.WinW - 4, th), oc, fr)
        End If

        ' 人気順（1〜3 を控えめに強調）
        If popularity > 0 Then
            Dim pc = If(popularity <= 3, Theme.AccentColor, Theme.DimColor)
            TextRenderer.DrawText(g, popularity.ToString(), Theme.UiFontBold, New Rectangle(b.X + l.PopX, ty, 34, th), pc, fr)
        End If

        ' 複勝レンジ
        Dim z As OddsValue = Nothing
        If l.PlaceX >= 0 AndAlso _place IsNot Nothing AndAlso _place.Values.TryGetValue(key, z) AndAlso z.IsAvailable Then
            TextRenderer.DrawText(g, z.ToString(), Theme.SmallFont, New Rectangle(b.X + l.PlaceX, ty, 82, th), Theme.DimColor, fr)
        End If

        ' 5分前比（単勝オッズの変化率）
        Dim c As Double
        If _winChange IsNot Nothing AndAlso _winChange.TryGetValue(number, c) AndAlso Not Double.IsNaN(c) Then
            ' Changes within ±0.05 print as a flat 0.0%, so rounding never puts a sign on zero;
            ' other positive values get an explicit plus, so 12.34 becomes +12.3%.
            Dim ct = If(Math.Abs(c) < 0.05, "0.0%", $"{If(c > 0, "+", "")}{c:0.0}%")
            TextRenderer.DrawText(g, ct, Theme.SmallFont, New Rectangle(b.X + l.ChangeX, ty, 54, th), Theme.ChangeColor(c), fr)
        End If
    End Sub

End Class
