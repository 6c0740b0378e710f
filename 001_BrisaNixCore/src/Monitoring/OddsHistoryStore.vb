Imports BrisaNix.Core.Models

Namespace Monitoring

    ''' <summary>
    ''' レース・券種ごとのオッズの推移。値が変わったときだけ新しいスナップショットを積む。
    ''' 監視ループが書き、画面が読む（どのスレッドからでも使える）。
    ''' </summary>
    Public NotInheritable Class OddsHistoryStore

        ''' <summary>
        ''' One per race and bet type; created by the first Add for that pair and never removed.
        ''' </summary>
        Private NotInheritable Class Entry
            ' Replaced, never changed in place, so a series handed out stays as it was.
            Public Series As OddsSnapshot() = Array.Empty(Of OddsSnapshot)()
            Public CheckedAt As Date
        End Class

        ''' <summary>
        ''' Guards the dictionary and every Entry field; Add and each reader take it for the whole
        ''' call.
        ''' </summary>
        Private ReadOnly _gate As New Object
        Private ReadOnly _entries As New Dictionary(Of (RaceKey, BetType), Entry)

        ''' <summary>取得したスナップショットを記録する。前回と値も状態も同じなら積まず、確認時刻だけ進める。</summary>
        ''' <returns>新しいスナップショットとして積んだとき True。</returns>
        Public Function Add(snapshot As OddsSnapshot) As Boolean
            SyncLock _gate
                Dim e As Entry = Nothing
                If Not _entries.TryGetValue((snapshot.Race, snapshot.BetType), e) Then
                    e = New Entry
                    _entries((snapshot.Race, snapshot.BetType)) = e
                End If
                ' The check time advances on every Add, even when the snapshot is not stored;
                ' LastCheckedAt reports it.
                e.CheckedAt = snapshot.FetchedAt
                Dim last = e.Series.LastOrDefault()
                ' A change of state alone (the odds turning final) is stored too, so Latest shows it.
                If last IsNot Nothing AndAlso last.State = snapshot.State AndAlso last.HasSameValues(snapshot) Then Return False
                ' A new array is built for each stored change, so an array already returned by
                ' Series keeps its length and contents while later snapshots go into a fresh one.
                e.Series = e.Series.Concat({snapshot}).ToArray()
                Return True
            End SyncLock
        End Function

        ''' <summary>最新のスナップショット。値が変わるまで同じインスタンスを返す。まだなければ Nothing。</summary>
        Public Function Latest(race As RaceKey, bt As BetType) As OddsSnapshot
            ' Because an unchanged snapshot is not stored, this returns the same instance across
            ' repeated checks until the values or the state change.
            Return Series(race, bt).LastOrDefault()
        End Function

        ''' <summary>値が変わるごとのスナップショット（古い順）。</summary>
        Public Function Series(race As RaceKey, bt As BetType) As IReadOnlyList(Of OddsSnapshot)
            SyncLock _gate
                Dim e As Entry = Nothing
                ' The stored array is handed out without copying; Add replaces it rather than
                ' writing into it, so the caller can read it outside the lock.
                Return If(_entries.TryGetValue((race, bt), e), e.Series, Array.Empty(Of OddsSnapshot)())
            End SyncLock
        End Function

        ''' <summary>最後にオッズを確かめた時刻（値が変わらなくても進む）。まだなら Date.MinValue。</summary>
        Public Function LastCheckedAt(race As RaceKey, bt As BetType) As Date
            SyncLock _gate
                Dim e As Entry = Nothing
                ' MinValue marks a pair that has never been checked.
                Return If(_entries.TryGetValue((race, bt), e), e.CheckedAt, Date.MinValue)
            End SyncLock
        End Function

    End Class

End Namespace
