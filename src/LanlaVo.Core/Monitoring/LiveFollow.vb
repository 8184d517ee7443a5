' Decides which race to keep following after its deadline, and holds finished races back before
' they pass to result history. Pick filters races to a post-deadline window, drops dismissed keys,
' then prefers races with bets and then the latest deadline. ResultDisplayTracker remembers when
' each race key was first reported finished and releases it once ResultDisplayTime has passed.
' First-seen times are never cleared, so a released race is returned again on any later call that
' includes it.
Imports LanlaVo.Core.Models

Namespace Monitoring

''' <summary>「発走直後でも買い計画のあるレースを、結果確定まで追い続ける」ための純関数。</summary>
Public Module LiveFollow
    ''' <summary>締切からこの時間が経過するとレースを見限る上限（結果確定待ちの打ち止め）。</summary>
    Public ReadOnly RaceTime As TimeSpan = TimeSpan.FromMinutes(15)

    ''' <summary>結果の全券種が揃ってから「結果履歴」に残すまでの表示時間。</summary>
    Public ReadOnly ResultDisplayTime As TimeSpan = TimeSpan.FromSeconds(90)

    ''' <summary>
    ''' 追跡対象レースを1つ選ぶ。締切が過ぎて <see cref="RaceTime"/> 以内・中止でない・見限っていないレースのうち、
    ''' <paramref name="hasBets"/>（買い計画あり）のものを優先し、次に締切の最も遅いもの。対象が無ければ Nothing。
    ''' </summary>
    Public Function Pick(races As IEnumerable(Of RaceInfo), now As Date, hasBets As Func(Of RaceInfo, Boolean),
                         Optional dismissed As ISet(Of RaceKey) = Nothing) As RaceInfo
        ' The window is half-open: a 10:00 deadline qualifies from 10:00 up to, but not including,
        ' 10:15. Descending on the Boolean puts races with bets first, because True sorts after
        ' False. An empty result yields Nothing.
        Return races.
            Where(Function(r) r.Status <> RaceSaleStatus.Cancelled AndAlso r.TimeKnown AndAlso
                              r.Deadline <= now AndAlso r.Deadline + RaceTime > now AndAlso
                              (dismissed Is Nothing OrElse Not dismissed.Contains(r.Key))).
            OrderByDescending(Function(r) hasBets(r)).
            ThenByDescending(Function(r) r.Deadline).
            FirstOrDefault()
    End Function
End Module

''' <summary>
''' 「結果の全券種が揃ってから <see cref="LiveFollow.ResultDisplayTime"/> 経過したレース」だけを
''' 結果履歴へ渡すためのトラッカー。取得失敗→再取得で払戻が揃う場合もあるため、初めて終局を
''' 観測してから一定時間だけ保留する処理を一か所に包む（呼び出し側は終局にしたレースを毎回
''' <see cref="Update"/> へ渡すだけでよい）。
''' </summary>
Public NotInheritable Class ResultDisplayTracker
    ''' <summary>
    ''' Maps each race key to the time it was first passed in as finished.
    ''' </summary>
    Private ReadOnly _firstSeen As New Dictionary(Of RaceKey, Date)

    ''' <summary><paramref name="finished"/> に含まれるレースを「このtickで終局を観測した」として記録し、
    ''' <paramref name="now"/> 時点で表示時間（<see cref="LiveFollow.ResultDisplayTime"/>）を超えているものを返す。</summary>
    Public Function Update(finished As IEnumerable(Of RaceKey), now As Date) As List(Of RaceKey)
        Dim ready As New List(Of RaceKey)
        For Each k In finished
            Dim seen As Date
            ' The first sighting stamps now, so a race first seen at 10:00:00 becomes ready on
            ' calls at 10:01:30 or later.
            If Not _firstSeen.TryGetValue(k, seen) Then
                _firstSeen(k) = now
                seen = now
            End If
            ' Held races left out of this call are neither returned nor forgotten.
            If now - seen >= LiveFollow.ResultDisplayTime Then ready.Add(k)
        Next
        Return ready
    End Function
End Class

End Namespace
