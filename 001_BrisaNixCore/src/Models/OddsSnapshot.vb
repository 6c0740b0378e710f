' Holds one fetch of odds for a race and bet type, keyed by combination string, and derives a
' popularity ranking from it on demand. Ranked builds the ranking once and caches it.
' HasSameValues compares two snapshots by their odds alone, ignoring fetch time, page state and
' site update time.
Namespace Models
''' <summary>
''' ある組番号集合の倍率を引いた結果。人気順ランキングを持つ。
''' </summary>
Public NotInheritable Class OddsSnapshot
    Public Sub New(race As RaceKey, betType As BetType, fetchedAt As Date,
                   state As OddsPageState, siteUpdatedAt As TimeSpan?,
                   values As IReadOnlyDictionary(Of String, OddsValue))
        Me.Race = race
        Me.BetType = betType
        Me.FetchedAt = fetchedAt
        Me.State = state
        Me.SiteUpdatedAt = siteUpdatedAt
        Me.Values = values
    End Sub

    Public ReadOnly Property Race As RaceKey
    Public ReadOnly Property BetType As BetType
    Public ReadOnly Property FetchedAt As Date
    Public ReadOnly Property State As OddsPageState
    Public ReadOnly Property SiteUpdatedAt As TimeSpan?
    Public ReadOnly Property Values As IReadOnlyDictionary(Of String, OddsValue)

    ''' <summary>
    ''' Filled on the first Ranked call and never reset, so later changes to the dictionary behind
    ''' Values are not reflected.
    ''' </summary>
    Private _ranked As IReadOnlyList(Of RankedOdds)

    ''' <summary>利用可能な組番号を低倍率順に並べ、人気番号を振る。</summary>
    Public Function Ranked() As IReadOnlyList(Of RankedOdds)
        If _ranked Is Nothing Then
            ' Available entries sort by Low, with ties broken by High. For example, A(1.5–2.0),
            ' B(1.5–1.8) and C(2.1) rank as B=1, A=2, C=3.
            Dim ordered = Values.Where(Function(kv) kv.Value.IsAvailable) _
                                .OrderBy(Function(kv) kv.Value.Low) _
                                .ThenBy(Function(kv) kv.Value.High) _
                                .ToList()
            Dim list As New List(Of RankedOdds)
            For i As Integer = 0 To ordered.Count - 1
                list.Add(New RankedOdds With {.Combination = ordered(i).Key, .Odds = ordered(i).Value, .Popularity = i + 1})
            Next
            ' 欠場などは末尾に（人気外）
            For Each kv In Values.Where(Function(x) Not x.Value.IsAvailable)
                list.Add(New RankedOdds With {.Combination = kv.Key, .Odds = kv.Value, .Popularity = 0})
            Next
            _ranked = list.AsReadOnly()
        End If
        Return _ranked
    End Function

    ''' <summary>同じタイミングのスナップショット比較用（値が同一なら True）。</summary>
    Public Function HasSameValues(other As OddsSnapshot) As Boolean
        ' Comparing counts first means a key present only in other fails here without scanning it.
        If other Is Nothing OrElse other.Values.Count <> Values.Count Then Return False
        For Each kv In Values
            Dim o As OddsValue
            If Not other.Values.TryGetValue(kv.Key, o) Then Return False
            If kv.Value.IsAvailable <> o.IsAvailable Then Return False
            ' Low and High are compared only when both sides are available, so unavailable entries
            ' with leftover differing numbers still count as equal.
            If kv.Value.IsAvailable AndAlso (kv.Value.Low <> o.Low OrElse kv.Value.High <> o.High) Then Return False
        Next
        Return True
    End Function
End Class
End Namespace
