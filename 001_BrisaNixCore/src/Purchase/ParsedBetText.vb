Namespace Purchase

    ''' <summary><see cref="BetSelection.ParseText"/> の結果。</summary>
    Public NotInheritable Class ParsedBetText
        ''' <summary>読めた組番（券種どおりの書き方、書いた順。重なりもそのまま）。</summary>
        Public ReadOnly Property Combinations As New List(Of String)
        ''' <summary>「500円」と書いた行の組番 → 1点の円。</summary>
        Public ReadOnly Property Amounts As New Dictionary(Of String, Integer)
        ''' <summary>読めなかったところの知らせ。</summary>
        Public ReadOnly Property Errors As New List(Of String)
    End Class

End Namespace
