' Models a five-leg WIN5 ticket and derives its point count, cost and identity fingerprint. It
' also splits oversized tickets and checks a ticket against the live target races before a real
' purchase. Points multiplies the horse counts of the legs, and TotalYen scales that by the unit
' amount. SplitForLimits recursively halves the widest leg until each piece fits under a
' 1,000,000-yen-per-vote cap. Check compares legs with targets position by position, then checks
' limits, the first race's deadline and earlier ledger entries with the same Fingerprint.
Option Strict On
Option Explicit On

Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Models

Namespace Purchase
''' <summary>1つの WIN5 買い目（5レース分）。</summary>
Public NotInheritable Class Win5Order
    Public Sub New()
        ' Each new order, including each piece built by Split, gets a fresh 32-hex-digit id.
        OrderId = Guid.NewGuid().ToString("N")
        Legs = New List(Of Win5Leg)()
        UnitYen = 100
    End Sub
    ''' <summary>内部管理用の注文ID。</summary>
    Public Property OrderId As String
    ''' <summary>5レース分の選択（並び順は対象レースの順）。</summary>
    Public Property Legs As List(Of Win5Leg)
    ''' <summary>1点の金額（円）。</summary>
    Public Property UnitYen As Integer

    ''' <summary>総点数（各レースの選択頭数の積）。</summary>
    Public Function Points() As Long
        ' Anything other than exactly five legs, or any leg with no horses, gives 0 points;
        ' 4×18×3×2×4 gives 1,728, and TotalYen at 100 yen is then 172,800.
        If Legs.Count <> 5 Then Return 0
        Dim p As Long = 1
        For Each leg In Legs
            If leg.Horses.Count = 0 Then Return 0
            p *= leg.Horses.Count
        Next
        Return p
    End Function

    ''' <summary>合計金額（円）。</summary>
    Public Function TotalYen() As Long
        Return Points() * CLng(UnitYen)
    End Function

    ''' <summary>「4×18×3×2×4」のような点数の内訳テキスト。</summary>
    Public Function CountsText() As String
        Return String.Join("×", Legs.Select(Function(l) l.Horses.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>「阪神11R 1・3 / 東京11R 2・5 / ...」のような表示。</summary>
    Public Function Describe() As String
        Return String.Join(" / ", Legs.Select(Function(l) $"{l.Race.VenueName}{l.Race.RaceNo}R {String.Join("・", l.Horses)}"))
    End Function

    ''' <summary>同一注文の判定に使うフィンガープリント。</summary>
    Public ReadOnly Property Fingerprint As String
        Get
            ' Horses are joined in list order, so the same horses in another order give a
            ' different fingerprint; the unit amount is part of it too.
            Return $"WIN5|" & String.Join("|", Legs.Select(Function(l) $"{l.Race}:{String.Join(",", l.Horses)}")) & $"|{UnitYen}"
        End Get
    End Property

    ''' <summary>
    ''' 点数が多く1回の投票の上限を超える場合に分割する。
    ''' 最も頭数の多いレースを軸に二分割して再帰する（1点の金額は変えない）。
    ''' </summary>
    Public Function SplitForLimits() As List(Of Win5Order)
        Dim result As New List(Of Win5Order)()
        ' Amounts under 100 yen come back unsplit as the single original order; Win5Guard.Check
        ' reports them separately.
        If UnitYen < 100 Then
            result.Add(Me) : Return result
        End If
        ' Integer division: 100 yen allows 10,000 points per piece and 1,000 yen allows 1,000;
        ' above 1,000,000 yen the result is 0 and the call throws.
        Dim maxPoints As Long = 1000000L \ UnitYen
        If maxPoints <= 0 Then
            Throw New InvalidOperationException($"1点 {UnitYen:#,0}円は、1回の投票の上限 {1000000L:#,0}円を超えています。金額を下げてください。")
        End If
        Split(Legs.Select(Function(l) l.Horses.ToList()).ToList(), maxPoints, result)
        Return result
    End Function

    ''' <summary>
    ''' The sets run parallel to Legs by index; each recursion replaces one set with a half and
    ''' passes the other lists along unchanged.
    ''' </summary>
    Private Sub Split(sets As List(Of List(Of Integer)), maxPoints As Long, out As List(Of Win5Order))
        Dim prod As Long = 1
        For Each s In sets
            prod *= s.Count
        Next
        If prod <= maxPoints Then
            Dim one As New Win5Order() With {.UnitYen = UnitYen}
            For i = 0 To Legs.Count - 1
                one.Legs.Add(Legs(i).Clone(sets(i)))
            Next
            out.Add(one)
            Return
        End If
        Dim axis = -1
        For i = 0 To sets.Count - 1
            If sets(i).Count > 1 Then
                ' Strict greater-than keeps the first of several equally large legs; a leg with
                ' one horse cannot be halved.
                If axis < 0 OrElse sets(i).Count > sets(axis).Count Then axis = i
            End If
        Next
        If axis < 0 Then
            Throw New InvalidOperationException($"1点の金額が高すぎて、1回の投票の上限（{1000000L:#,0}円）に収まりません。金額を下げてください。")
        End If
        Dim errors = sets(axis)
        ' At 1,000 yen, 4×18×3×2×4 = 1,728 exceeds 1,000, so the 18-horse leg splits into 9 and 9,
        ' giving two orders of 864 points each; with an odd count the second half takes the extra
        ' horse.
        Dim half As Integer = errors.Count \ 2
        For h = 0 To 1
            Dim part = If(h = 0, errors.Take(half).ToList(), errors.Skip(half).ToList())
            Dim copy = sets.Select(Function(s, i) If(i = axis, part, s)).ToList()
            Split(copy, maxPoints, out)
        Next
    End Sub
End Class

''' <summary>WIN5 で買ってよいかを確かめるガード。</summary>
Public Module Win5Guard

    ''' <summary>
    ''' 今この買い目を実購入してよい状態かを確かめる。だめな理由を列挙し、問題なければ空の一覧を返す。
    ''' targets は WIN5 の対象5レース（順番どおり）。
    ''' </summary>
    Public Function Check(order As Win5Order, targets As IReadOnlyList(Of RaceInfo), settings As PurchaseSettings,
                          now As DateTime, Optional bought As IEnumerable(Of Win5LedgerEntry) = Nothing) As List(Of String)
        Dim warnings As New List(Of String)()
        ' Missing targets or legs return at once, because the per-leg loop indexes positions 0 to
        ' 4.
        If targets Is Nothing OrElse targets.Count <> 5 Then
            warnings.Add("WIN5 の対象レースが分かりません")
            Return warnings
        End If
        If order Is Nothing OrElse order.Legs.Count <> 5 Then
            warnings.Add("WIN5 の買い目がありません")
            Return warnings
        End If

        If order.UnitYen < 100 OrElse order.UnitYen Mod 100 <> 0 Then warnings.Add($"1点の金額が100円単位ではありません（{order.UnitYen}円）")

        For i = 0 To 4
            Dim leg = order.Legs(i)
            Dim target = targets(i)
            Dim label = $"{i + 1}レース目（{target.Key.VenueName}{target.Key.RaceNo}R）"
            ' A leg must point at the same race as the target in its position; on a mismatch or an
            ' empty selection, the rest of that leg's checks are skipped.
            If leg.Race <> target.Key Then
                warnings.Add($"{label}の対象レースが変わりました。画面を開き直してください") : Continue For
            End If
            If leg.Horses.Count = 0 Then
                warnings.Add($"{label}の馬を選んでください") : Continue For
            End If
            If target.Status = RaceSaleStatus.Cancelled Then warnings.Add($"{label}は中止です")
            ' 馬番の実在確認
            Dim maxN = target.MaxNumber
            ' The range check runs only when the target reports a positive field size.
            If maxN > 0 Then
                Dim strayHorse = leg.Horses.Where(Function(h) h < 1 OrElse h > maxN).ToList()
                If strayHorse.Count > 0 Then
                    warnings.Add($"{label}は{maxN}頭立てです。出走しない馬番が入っています（{String.Join("・", strayHorse)}）")
                End If
            End If
            ' 買い目の馬が取消・除外で外れていないか（馬番で判定）
            Dim scratched = target.Horses.Where(Function(h) h.Scratched).
                Select(Function(h) h.Number).ToHashSet()
            Dim gone = leg.Horses.Where(Function(h) scratched.Contains(h)).ToList()
            If gone.Count > 0 Then
                warnings.Add($"{label}に取消・除外の馬が入っています（{String.Join("・", gone)}番）")
            End If
        Next
        ' Any warning so far, including a bad unit amount, returns before the limit, deadline and
        ' duplicate checks run.
        If warnings.Count > 0 Then Return warnings

        ' 点数・金額の上限
        Dim points = order.Points()
        If points > settings.MaxPointsPerOrder Then
            warnings.Add($"点数が上限を超えています（{points:#,0}点 > {settings.MaxPointsPerOrder:#,0}点。上限は設定で変えられます）")
        End If
        Dim total = order.TotalYen()
        If total > settings.MaxPerRaceYen Then
            warnings.Add($"1回の購入の上限を超えます（{total:#,0}円 > 上限{settings.MaxPerRaceYen:#,0}円。上限は設定で変えられます）")
        End If

        ' 締切 = 1レース目の締切
        Dim margin = TimeSpan.FromSeconds(settings.DeadlineMarginSeconds)
        ' The whole ticket closes with the first target race; with a 60-second margin and 45
        ' seconds left the warning shows 45 seconds remaining, and a passed deadline shows 0.
        Dim remaining = targets(0).Deadline - now
        If remaining < margin Then
            warnings.Add($"WIN5 の締切（1レース目の締切）の{settings.DeadlineMarginSeconds}秒前を過ぎています（残り{Math.Max(0, CInt(remaining.TotalSeconds))}秒）")
        End If

        ' 重複
        If bought IsNot Nothing AndAlso bought.Any(Function(e) e.CountsAsSpent AndAlso e.Fingerprint = order.Fingerprint) Then
            warnings.Add("同じ WIN5 の買い目を、今日すでに購入しています（購入記録を確かめてください）")
        End If
        Return warnings
    End Function
End Module
End Namespace
