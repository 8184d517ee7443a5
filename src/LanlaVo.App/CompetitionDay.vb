''' <summary>開催日の判定。</summary>
Friend Module CompetitionDay
    ''' <summary>実在の日付か（未設定の既定値 Date.MinValue でない）。結果の突き合わせに使う。</summary>
    Friend Function IsPhysical(day As Date) As Boolean
        ' Only the date part is compared, so any time on Date.MinValue's day still counts as
        ' unset.
        Return day.Date > Date.MinValue.Date
    End Function
End Module
