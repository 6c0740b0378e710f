Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>1レース・1券種・1点あたり同じ金額の買い目の束（投票の単位）。</summary>
    Public NotInheritable Class BetOrder
        Public Property Race As RaceKey
        Public Property BetType As BetType
        Public Property Combinations As New List(Of String)
        Public Property UnitYen As Integer
        ''' <summary>どこで作った買い目か（「手動」「テスト: …」）。</summary>
        Public Property Source As String = ""

        ''' <summary>
        ''' The product is computed in Long, so a large unit multiplied by many combinations cannot
        ''' overflow Integer.
        ''' </summary>
        Public ReadOnly Property TotalYenLong As Long
            Get
                Return CLng(UnitYen) * Combinations.Count
            End Get
        End Property

        ''' <summary>一覧・確認用の1行（「3連単 1-2-3 1-2-4  2点×100円」）。</summary>
        Public Function Describe() As String
            ' At most ten combinations are listed and the rest are only counted. For example, 12
            ' combinations show ten plus 「…ほか2点」.
            Dim shown = String.Join(" ", Combinations.Take(10))
            If Combinations.Count > 10 Then shown &= $" …ほか{Combinations.Count - 10}点"
            Return $"{BetTypeInfo.DisplayName(BetType)} {shown}  {Combinations.Count}点×{UnitYen:#,0}円"
        End Function
    End Class

End Namespace
