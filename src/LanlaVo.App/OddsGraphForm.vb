' Shows a window that plots how the odds of chosen combinations change over time for one race and
' bet type, drawn with ScottPlot. SetTarget stores the race, bet type and combinations and forces
' a redraw. A 2-second timer then calls Redraw unforced, which rebuilds only when a signature of
' race, bet type, snapshot count and combinations changes. Odds are plotted as log10 values
' against OLE Automation dates, and a hand-built left-axis tick set maps those log positions back
' to round odds labels.
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring

Partial Friend NotInheritable Class MainForm
    Inherits Form
End Class

Friend NotInheritable Class OddsGraphForm
    Inherits Form

    Private ReadOnly _monitor As OddsMonitor
    Private ReadOnly _plot As New ScottPlot.WinForms.FormsPlot()
    Private ReadOnly _caption As New Label()
    Private ReadOnly _timer As New Timer() With {.Interval = 2000}
    ''' <summary>
    ''' Stays Nothing until SetTarget is called, and until then every Redraw returns at once.
    ''' </summary>
    Private _race As RaceKey? = Nothing
    Private _betType As BetType
    Private _combos As IReadOnlyList(Of String)
    ''' <summary>
    ''' Holds the signature of the last drawn state, which Redraw compares to skip rebuilding the
    ''' plot on timer ticks.
    ''' </summary>
    Private _signature As String = ""

    ''' <summary>
    ''' Redraw keeps only the values within a factor of 1.6 of the observed range: for odds from 2.3
    ''' to 12 it keeps 1.4375 to 19.2, which gives the ticks 1.5 through 15.
    ''' </summary>
    Private Shared ReadOnly NiceOdds As Double() =
        {1.0, 1.2, 1.5, 2, 3, 4, 5, 7, 10, 15, 20, 30, 50, 70, 100, 150, 200,
         300, 500, 700, 1000, 1500, 2000, 3000, 5000, 10000}

    ''' <summary>
    ''' Colors follow each combination's position in the list and wrap with Mod after the twelfth.
    ''' </summary>
    Private Shared ReadOnly Palette As String() =
        {"#E9C25E", "#56B6E8", "#FF9248", "#F0645A", "#C08BE8", "#7EE0E0",
         "#3FD9A4", "#B8D86B", "#FF79C6", "#9AA7FF", "#F4EEE8", "#ABA196"}

    Public Sub New(monitor As OddsMonitor)
        MyBase.New()
        _monitor = monitor
        Text = "オッズ推移グラフ"
        Theme.StyleForm(Me)
        Size = New Size(980, 600)
        StartPosition = FormStartPosition.CenterParent
        _caption.Dock = DockStyle.Top
        _caption.Height = 30
        _caption.Padding = New Padding(10, 6, 0, 0)
        _caption.Font = Theme.UiFontBold
        _caption.ForeColor = Theme.TextColor
        _plot.Dock = DockStyle.Fill
        Controls.Add(_plot)
        ' The caption is added after the plot so the Top-docked caption claims its strip before
        ' the Fill plot takes the remaining space.
        Controls.Add(_caption)

        StylePlot()
        AddHandler _timer.Tick, Sub(s, e) Redraw(False)
        _timer.Start()
    End Sub

    ''' <summary>表示対象レースと表示する組番を指定する。combos=Nothing なら人気上位を自動で選ぶ。</summary>
    Public Sub SetTarget(race As RaceKey, bt As BetType, combos As IReadOnlyList(Of String))
        _race = race
        _betType = bt
        _combos = combos
        ' The redraw is forced so the graph rebuilds even when the same target is set again.
        Redraw(True)
    End Sub

    Private Shared Function ToPlotColor(col As Color) As ScottPlot.Color
        ' Only the RGB channels are copied, so the result is fully opaque.
        Return New ScottPlot.Color(col.R, col.G, col.B)
    End Function

    Private Sub StylePlot()
        Dim plt = _plot.Plot

        ' The X values are ToOADate numbers, which this tick generator labels as times.
        plt.Axes.DateTimeTicksBottom() ' 横軸を時刻の目盛りにする

        plt.FigureBackground.Color = ToPlotColor(Theme.BgColor)
        plt.DataBackground.Color = ToPlotColor(Theme.PanelColor)
        plt.Axes.Color(ToPlotColor(Theme.DimColor))
        plt.Grid.MajorLineColor = ToPlotColor(Theme.BorderColor)

        plt.Legend.BackgroundColor = ToPlotColor(Theme.RaisedColor)
        plt.Legend.FontColor = ToPlotColor(Theme.TextColor)
        plt.Legend.OutlineColor = ToPlotColor(Theme.BorderColor)
        plt.Font.Set("Yu Gothic UI")
        ' Added once: each call adds another legend panel, which Clear does not remove.
        plt.ShowLegend(ScottPlot.Edge.Right)
    End Sub

    Private Sub Redraw(force As Boolean)
        If Not _race.HasValue Then Return
        Dim r = _race.Value
        Dim series = _monitor.History.Series(r, _betType)
        ' The snapshot count stands in for content, so new snapshots trigger a redraw but changes
        ' inside existing snapshots do not.
        Dim sig = $"{r}|{_betType}|{series.Count}|{If(_combos Is Nothing, "", String.Join(",", _combos))}"
        If Not force AndAlso sig = _signature Then Return
        _signature = sig

        Dim plt = _plot.Plot
        plt.Clear()

        _caption.Text = $"{r.DisplayName}  {BetTypeInfo.DisplayName(_betType)}" &
            $"  （{If(_combos Is Nothing, "人気上位", "選択した組番")}・推移 {series.Count} 回）"

        ' With an empty history, only the caption and an empty plot are shown.
        Dim latest = If(series.Count = 0, Nothing, series(series.Count - 1))
        If latest Is Nothing Then
            _plot.Refresh()
            Return
        End If

        ' 描く組番列：明示指定があればそれを、無ければ現在の人気上位数点
        Dim combos As IReadOnlyList(Of String) = _combos
        If combos Is Nothing Then
            ' Three-slot bet types show the top 10 combinations and the others show the top 8,
            ' taken in the latest snapshot's Ranked order.
            Dim n = If(BetTypeInfo.SlotCount(_betType) = 3, 10, 8)
            ' Entries without a positive Popularity are skipped.
            combos = latest.Ranked().Where(Function(x) x.Popularity > 0).Take(n).Select(Function(x) x.Combination).ToList()
        End If

        ' These track raw odds across all plotted lines, not log values, and ymax stays 0 when
        ' nothing is plotted, which skips the custom ticks.
        Dim ymin = Double.MaxValue, ymax As Double = 0
        For i = 0 To combos.Count - 1
            Dim combo = combos(i)
            Dim xs As New List(Of Double)
            Dim ys As New List(Of Double)
            For Each s In series
                Dim v As OddsValue
                If s.Values.TryGetValue(combo, v) AndAlso v.IsAvailable Then
                    xs.Add(s.FetchedAt.ToOADate())
                    ' Odds are stored as log10, so 10 is plotted at 1 and 100 at 2, which matches
                    ' the tick positions below.
                    ys.Add(Math.Log10(v.Value))
                    ymin = Math.Min(ymin, v.Value)
                    ymax = Math.Max(ymax, v.Value)
                End If
            Next
            ' A combination with no available value gets no line but still uses up its palette
            ' index.
            If xs.Count = 0 Then Continue For
            Dim latV As OddsValue
            latest.Values.TryGetValue(combo, latV)
            Dim col = plt.Add.Scatter(xs.ToArray(), ys.ToArray())
            col.LegendText = $"{combo}  {latV}"
            col.Color = ScottPlot.Color.FromHex(Palette(i Mod Palette.Length))
            col.LineWidth = 2
            col.MarkerSize = 4
        Next

        ' 締切時刻の縦線
        Dim info = _monitor.GetRace(r)
        If info IsNot Nothing Then
            Dim ln = plt.Add.VerticalLine(info.Deadline.ToOADate())
            ln.Color = ToPlotColor(Theme.RedColor)
            ln.LinePattern = ScottPlot.LinePattern.Dashed
            ln.Text = "締切"
        End If

        If ymax > 0 Then
            Dim ticks As New ScottPlot.TickGenerators.NumericManual()
            ' Ticks are placed at log10 positions to match the plotted Y values, while their
            ' labels show the raw odds.
            For Each v In NiceOdds.Where(Function(x) x >= ymin / 1.6 AndAlso x <= ymax * 1.6)
                ticks.AddMajor(Math.Log10(v), v.ToString("0.#"))
            Next
            plt.Axes.Left.TickGenerator = ticks
        End If

        ' Autoscale runs after every plottable has been added so the axes cover all lines and the
        ' deadline marker.
        plt.Axes.AutoScale()
        _plot.Refresh()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The timer is stopped and disposed here so no Tick can call Redraw on a closed form.
        _timer.Stop()
        _timer.Dispose()
        MyBase.OnFormClosed(e)
    End Sub
End Class
