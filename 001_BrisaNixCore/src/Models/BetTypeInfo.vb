Namespace Models
''' <summary>券種ごとの表示名・車数・組番の書き方。</summary>
Public Module BetTypeInfo

    ''' <summary>全券種（表示・タブの順）。</summary>
    Public ReadOnly Property AllBetTypes As IReadOnlyList(Of BetType) = New List(Of BetType) From {
        BetType.Trifecta, BetType.Trio, BetType.Exacta, BetType.Quinella, BetType.Wide,
        BetType.BracketExacta, BetType.BracketQuinella}.AsReadOnly()

    ''' <summary>枠番を使わない券種（7車立て以下で発売される券種）。</summary>
    Public ReadOnly Property CarBetTypes As IReadOnlyList(Of BetType) =
        AllBetTypes.Where(Function(b) Not IsBracket(b)).ToList().AsReadOnly()

    ''' <summary>
    ''' Case Else covers BracketQuinella and any value not listed, so an unknown value is shown as
    ''' 2枠複 instead of failing.
    ''' </summary>
    Public Function DisplayName(bt As BetType) As String
        Select Case bt
            Case BetType.Trifecta : Return "3連単"
            Case BetType.Trio : Return "3連複"
            Case BetType.Exacta : Return "2車単"
            Case BetType.Quinella : Return "2車複"
            Case BetType.Wide : Return "ワイド"
            Case BetType.BracketExacta : Return "2枠単"
            Case Else : Return "2枠複"
        End Select
    End Function

    ''' <summary>券種の短い記号（表示名のあとに添える）。</summary>
    Public Function CodeOf(bt As BetType) As String
        ' Same order and fallback as DisplayName; the returned code already includes its
        ' parentheses.
        Select Case bt
            Case BetType.Trifecta : Return "(3T)"
            Case BetType.Trio : Return "(3F)"
            Case BetType.Exacta : Return "(2T)"
            Case BetType.Quinella : Return "(2F)"
            Case BetType.Wide : Return "(W)"
            Case BetType.BracketExacta : Return "(WT)"
            Case Else : Return "(WF)"
        End Select
    End Function

    ''' <summary>組番の車（枠）の数。</summary>
    Public Function CarCount(bt As BetType) As Integer
        ' Only Trifecta and Trio use three cars; every other bet type, the bracket ones included,
        ' uses two.
        Return If(bt = BetType.Trifecta OrElse bt = BetType.Trio, 3, 2)
    End Function

    Public Function IsBracket(bt As BetType) As Boolean
        ' CarBetTypes above is built from this test, so both bracket types are left out of it.
        Return bt = BetType.BracketExacta OrElse bt = BetType.BracketQuinella
    End Function

    ''' <summary>着順を問う券種か。</summary>
    Public Function IsOrdered(bt As BetType) As Boolean
        ' Ordered types are joined with "-" by FormatCombination, all others with "=".
        Return bt = BetType.Trifecta OrElse bt = BetType.Exacta OrElse bt = BetType.BracketExacta
    End Function

    ''' <summary>組番の文字列。着順ありは「1-2-3」、なしは「1=2=3」。並べ替えは呼び出し側で行う。</summary>
    Public Function FormatCombination(bt As BetType, cars As IEnumerable(Of Integer)) As String
        ' No sorting happens here: Trio with cars 3, 1, 2 gives "3=1=2", so callers sort unordered
        ' combinations first to get "1=2=3".
        Return String.Join(If(IsOrdered(bt), "-", "="), cars)
    End Function

    ''' <summary>組番の文字列から車番を取り出す（「-」「=」のどちらでも）。</summary>
    Public Function ParseCombination(combination As String) As Integer()
        ' A null or empty combination gives an empty array, which CombinationOrder turns into key
        ' 0.
        If String.IsNullOrEmpty(combination) Then Return Array.Empty(Of Integer)()
        ' Both separators are accepted and blank pieces dropped, so "1--2" reads as 1, 2; a
        ' non-numeric piece makes CInt throw.
        Return combination.Split({"-"c, "="c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(s) CInt(s.Trim())).ToArray()
    End Function

    ''' <summary>組番の並べ替えキー（車番の辞書順: 1-2-3 &lt; 1-2-4 &lt; 1-3-2）。</summary>
    Public Function CombinationOrder(combination As String) As Long
        Dim key As Long = 0
        For Each c In ParseCombination(combination)
            ' Each number shifts the key one decimal place: "1-2-3" gives 123, "1-2-4" 124,
            ' "1-3-2" 132, so the order matches the summary while every car number is a single
            ' digit.
            key = key * 10 + c
        Next
        Return key
    End Function

End Module
End Namespace
