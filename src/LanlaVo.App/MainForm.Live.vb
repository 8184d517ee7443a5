' Supplies the live-broadcast parts of the main form from the race monitor, venue settings and
' clock. LiveHeading builds a one-line summary of the latest started race and the next race. The
' separate LiveWindow gets that text through a delegate, so it follows the clock. ApplyAutoLive
' shows or hides the embedded live panel, then LayoutLive resizes its video.
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models
Imports LanlaVo.Core.Monitoring
Imports LanlaVo.Core.Purchase
Imports LanlaVo.Core.Settings

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' 現在時刻に基づく見出し文字列（ライブ中継ウィンドウの見出しに使用）
    Private Function LiveHeading(now As Date) As String
        ' A race counts toward the heading only if its time is known, it is not closed, and its
        ' venue is enabled.
        Dim races = _monitor.GetRaces().Where(Function(r) r.TimeKnown AndAlso r.Status <> RaceSaleStatus.Closed AndAlso _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode)).ToList()
        ' 直近に発走したレース（発走済みの中でもっとも後の発走）と次に発走するレース（未発走の中でもっとも早い締切）をそれぞれ1件ずつ表示。
        Dim lastRace = races.Where(Function(r) r.StartTime <= now).OrderByDescending(Function(r) r.StartTime).FirstOrDefault()
        Dim nextRace = races.Where(Function(r) r.StartTime > now).OrderBy(Function(r) r.Deadline).FirstOrDefault()
        Dim parts As New List(Of String) From {"グリーンチャンネル"}
        If lastRace IsNot Nothing Then
            parts.Add($"{lastRace.Key.VenueName} {lastRace.Key.RaceNo}R {(If(lastRace.StartTime > now, "まもなく発走", "発走"))} {lastRace.StartTime:HH:mm}")
        End If
        ' The "あと " prefix is stripped because the surrounding text already says the time runs
        ' until the deadline.
        If nextRace IsNot Nothing Then parts.Add($"次 {nextRace.Key.VenueName} {nextRace.Key.RaceNo}R 発走 {nextRace.StartTime:HH:mm}（締切まで {Theme.FormatRemaining(nextRace.Deadline - now).Replace("あと ", "")}）")
        ' The day-over message needs at least one timed race at an enabled venue, closed ones
        ' included. A day with no schedule therefore shows only the channel name.
        If lastRace Is Nothing AndAlso nextRace Is Nothing AndAlso _monitor.GetRaces().Any(Function(r) r.TimeKnown AndAlso _settings.Monitor.IsVenueEnabled(r.Key.PlaceCode)) Then parts.Add("本日のレースは終わりました")
        Return String.Join("　｜　", parts)
    End Function

    ' 親の高さから上部見出しバーと買い目帯の高さを除いて映像高さを再計算する。
    Private Sub LayoutLive()
        Dim tabs = _live.Parent : If tabs Is Nothing Then Return
        Dim branchWidth = _live.ClientSize.Width - _live.Padding.Horizontal
        Dim chrome = tabs.Padding.Vertical + _liveBar.Height + 200 + 30 + _live.Padding.Vertical + _live.BetsHeight
        ' This is the 16:9 height for the usable width; for example, a width of 960 gives 960 * 9
        ' \ 16 = 540.
        Dim videoByAspect = branchWidth * 9 \ 16
        ' The height is at least 160 and otherwise the smaller of the aspect height and the space
        ' left after chrome. With 700 client height and 400 chrome, Min(540, 300) gives 300.
        _live.VideoHeight = Math.Max(160, Math.Min(videoByAspect, tabs.ClientSize.Height - chrome))
    End Sub

    ' 視聴する ON/OFF の状態から映像の表示を組み立て直す。
    Private Sub ApplyAutoLive()
        ' 視聴=ON なら映像を表示し、中継を開始する。
        If _autoLive.Checked Then
            _live.Visible = True
            _live.ShowLive()
        Else
            ' 視聴する＝OFF なら中継を停止し、映像を閉じる。
            _live.ShowWaiting("")
            _live.Visible = False
        End If
        _betsCheckedAt = Date.MinValue
        LayoutLive()
    End Sub

    ' ライブ中継ウィンドウを開く（既に開いていれば前面に出す）。
    Private Sub OpenLiveWindow()
        If _liveWindow IsNot Nothing AndAlso Not _liveWindow.IsDisposed Then
            If _liveWindow.WindowState = FormWindowState.Minimized Then _liveWindow.WindowState = FormWindowState.Normal
            _liveWindow.Activate() : Return
        End If
        ' A lambda lets the window rebuild the heading from the current clock whenever it asks.
        _liveWindow = New LiveWindow(Function() LiveHeading(_clock.Now))
        AddHandler _liveWindow.LogMessage, Sub(s, msg) AppendLog(_clock.Now, msg)
        _liveWindow.Show(Me)
        AppendLog(_clock.Now, "ライブ中継（グリーンチャンネル 無料版）を別のウィンドウで開きました。")
    End Sub

    '「yyyyMMdd-place-raceno」形式の記録キーをパースしてレースキーに戻す。
    Private Shared Function RaceKeyOfEntry(entry As LedgerEntry) As RaceKey?
        Dim parts = entry.Race.Split("-"c)
        Dim day As Date
        Dim place As Integer, raceNo As Integer
        ' Anything other than three dash-separated parts, or any unparsable part, yields Nothing;
        ' for example, "yyyyMMdd-3-11" becomes place 3, race 11.
        If parts.Length <> 3 OrElse Not Date.TryParseExact(parts(0), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) _
           OrElse Not Integer.TryParse(parts(1), place) OrElse Not Integer.TryParse(parts(2), raceNo) Then Return Nothing
        Return New RaceKey(day, place, raceNo)
    End Function

End Class
