' Holds a low and a high odds value, with NaN in Low marking odds that were not published. Parse
' reads text that is either a single number or a low-high range, rejecting zero, negatives and
' unreadable parts as unavailable, and ToString writes the value back with one decimal place.
' RankedOdds pairs a combination string with its odds and popularity rank.
Option Strict On


Namespace Models
    ''' <summary>オッズを表す値。複勝とワイドは下限と上限の組で来るため、2つをもつ。オッズが未発表で来ることもある。</summary>
    Public Structure OddsValue

        ''' <summary>下限、期待値の計算に用いる値。</summary>
        Public ReadOnly Property Low As Double

        ''' <summary>上限。オッズが幅で来なかった場合は下限と等しい。</summary>
        Public ReadOnly Property High As Double

        ''' <summary>
        ''' No checks are made; Unavailable is the pair NaN, NaN.
        ''' </summary>
        Public Sub New(low As Double, high As Double)
            _Low = low
            _High = high
        End Sub

        ''' <summary>オッズが来なかったときの値。</summary>
        Public Shared ReadOnly Property Unavailable As OddsValue
            Get
                Return New OddsValue(Double.NaN, Double.NaN)
            End Get
        End Property

        Public ReadOnly Property IsAvailable As Boolean
            Get
                ' Only Low is checked.
                Return Not Double.IsNaN(Low)
            End Get
        End Property

        ''' <summary>オッズに幅があるか（複勝、ワイド）。</summary>
        Public ReadOnly Property IsRange As Boolean
            Get
                ' A single value stores High equal to Low, so it is not a range.
                Return IsAvailable AndAlso High <> Low
            End Get
        End Property

        ''' <summary>期待値の計算に用いる値。</summary>
        Public ReadOnly Property Value As Double
            Get
                Return Low
            End Get
        End Property

        ''' <summary>単一の値（"2.5"）か区間（"1.5-2.3"）をパースする。</summary>
        Public Shared Function Parse(text As String) As OddsValue
            If text Is Nothing Then Return Unavailable
            ' Commas are dropped as thousands separators ("1,234.5" becomes 1234.5), and a
            ' no-break space becomes a space that Trim can remove.
            Dim t = text.Replace(",", "").Replace(ChrW(&HA0), " "c).Trim()
            If t.Length = 0 Then Return Unavailable

            ' 区間区切りは先頭以外の最初の '-'（負の値を考慮する）。
            Dim dash = t.IndexOf("-"c, 1)
            ' A leading '-' is skipped by starting the search at index 1; "1.5-2.3" gives (1.5,
            ' 2.3), and if either side fails the result is Unavailable, with no retry as a single
            ' number.
            If dash > 0 Then
                Dim low As Double, high As Double
                If TryNum(t.Substring(0, dash), low) AndAlso TryNum(t.Substring(dash + 1), high) Then
                    Return New OddsValue(low, high)
                End If
                Return Unavailable
            End If

            Dim v As Double
            If TryNum(t, v) Then Return New OddsValue(v, v)

            Return Unavailable
        End Function

        Private Shared Function TryNum(s As String, ByRef v As Double) As Boolean
            ' The v > 0 test rejects zero and negatives, so "-2.5" ends up Unavailable.
            Return Double.TryParse(s.Trim(),
                System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0
        End Function

        Public Overrides Function ToString() As String
            If Not IsAvailable Then Return "-"
            If IsRange Then
                ' Range (1.5, 2.3) prints "1.5-2.3"; a single value of 12 prints "12.0".
                Return $"{Low.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture)}-" &
                       $"{High.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture)}"
            End If
            Return Low.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture)
        End Function
    End Structure

    ''' <summary>組番、オッズ、人気順の組。</summary>
    Public NotInheritable Class RankedOdds
        Public Property Combination As String = ""
        Public Property Odds As OddsValue
        Public Property Popularity As Integer
    End Class
End Namespace
