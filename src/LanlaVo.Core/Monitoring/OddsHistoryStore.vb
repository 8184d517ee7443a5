Imports LanlaVo.Core.Models

Namespace Monitoring

    ''' <summary>
    ''' Thread-safe in-memory time series of odds snapshots keyed by (RaceKey, BetType).
    ''' Add snapshots in FetchedAt order. Skips duplicate entries (same State and same values as the latest snapshot).
    ''' </summary>
    Public NotInheritable Class OddsHistoryStore

        ''' <summary>
        ''' Guards both dictionaries together, so a series and its last-checked time always change
        ''' as one step.
        ''' </summary>
        Private ReadOnly _lock As New Object()
        Private ReadOnly _series As New Dictionary(Of (RaceKey, BetType), List(Of OddsSnapshot))()
        Private ReadOnly _lastChecked As New Dictionary(Of (RaceKey, BetType), DateTime)()

        ''' <summary>Limits per-series memory consumption. Oldest entries truncated beyond this count.</summary>
        Public Property MaxSnapshotsPerSeries As Integer = 1000

        ''' <summary>
        ''' Try to add the snapshot. If the latest snapshot is identical (State unchanged AND HasSameValues), 
        ''' the value is ignored and False is returned. Otherwise, stored and True is returned.
        ''' </summary>
        Public Function Add(snapshot As OddsSnapshot) As Boolean
            Dim key = (snapshot.Race, snapshot.BetType)
            SyncLock _lock
                ' Recorded before the duplicate check, so it advances even when the snapshot is
                ' discarded; LastCheckedAt can be later than Latest().FetchedAt.
                _lastChecked(key) = snapshot.FetchedAt
                Dim list As List(Of OddsSnapshot) = Nothing
                If Not _series.TryGetValue(key, list) Then
                    list = New List(Of OddsSnapshot)()
                    _series(key) = list
                End If
                If list.Count > 0 Then
                    Dim last = list(list.Count - 1)
                    ' Only the newest entry is compared, so a reading that returns to an earlier
                    ' value is stored again.
                    If last.State = snapshot.State AndAlso last.HasSameValues(snapshot) Then
                        ' Strictly duplicate, retain old FetchedAt and discard new snapshot
                        Return False
                    End If
                End If
                list.Add(snapshot)
                ' Trimming happens only on a stored add. With 1000 stored and the limit lowered to
                ' 500, the next stored add makes 1001 and removes the oldest 501.
                If list.Count > MaxSnapshotsPerSeries Then
                    list.RemoveRange(0, list.Count - MaxSnapshotsPerSeries)
                End If
                Return True
            End SyncLock
        End Function

        Public Function Latest(race As RaceKey, bt As BetType) As OddsSnapshot
            SyncLock _lock
                Dim list As List(Of OddsSnapshot) = Nothing
                If _series.TryGetValue((race, bt), list) AndAlso list.Count > 0 Then
                    Return list(list.Count - 1)
                End If
                Return Nothing
            End SyncLock
        End Function

        Public Function Series(race As RaceKey, bt As BetType) As IReadOnlyList(Of OddsSnapshot)
            SyncLock _lock
                Dim list As List(Of OddsSnapshot) = Nothing
                ' Returns a copy so callers can enumerate it outside the lock while Add keeps
                ' changing the list.
                If _series.TryGetValue((race, bt), list) Then Return list.ToArray()
                Return Array.Empty(Of OddsSnapshot)()
            End SyncLock
        End Function

        Public Function LastCheckedAt(race As RaceKey, bt As BetType) As Date?
            SyncLock _lock
                Dim dt As Date
                If _lastChecked.TryGetValue((race, bt), dt) Then Return dt
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Return the snapshot just before or at the specified time (from the series).</summary>
        Public Function AtOrBefore(race As RaceKey, bt As BetType, time As Date) As OddsSnapshot
            SyncLock _lock
                Dim list As List(Of OddsSnapshot) = Nothing
                If Not _series.TryGetValue((race, bt), list) Then Return Nothing
                ' Assumes ascending FetchedAt order. Returns Nothing when time is earlier than
                ' every retained entry, including after old entries are trimmed.
                For i = list.Count - 1 To 0 Step -1
                    If list(i).FetchedAt <= time Then Return list(i)
                Next
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Return the snapshot right before the last one. Nothing if 0 or 1 snapshots.</summary>
        Public Function Previous(race As RaceKey, bt As BetType) As OddsSnapshot
            SyncLock _lock
                Dim list As List(Of OddsSnapshot) = Nothing
                ' Duplicates are never stored, so this is the last reading that differed from the
                ' latest.
                If _series.TryGetValue((race, bt), list) AndAlso list.Count > 1 Then Return list(list.Count - 2)
                Return Nothing
            End SyncLock
        End Function

        Public Sub Clear()
            SyncLock _lock
                _series.Clear()
                _lastChecked.Clear()
            End SyncLock
        End Sub

    End Class

End Namespace
