Imports BrisaNix.Core.Models

Namespace Purchase

    ''' <summary>投票に入れる前の買い目の形式チェック。</summary>
    Public Module PurchaseGuard

        ''' <summary>
        ''' 組番が券種どおりの書き方か（車数、区切り、番号の範囲、着順なしは小さい順）。
        ''' 車番の券種は同じ車を2度使えない。枠番は同じ枠どうし（4=4）を認める。
        ''' </summary>
        Public Function IsValidCombination(bt As BetType, combination As String) As Boolean
            If String.IsNullOrWhiteSpace(combination) Then Return False
            ' Ordered types are split on '-' and unordered types on '='. A token using the other
            ' character then fails the length test.
            Dim sep = If(BetTypeInfo.IsOrdered(bt), "-"c, "="c)
            Dim parts = combination.Split(sep)
            If parts.Length <> BetTypeInfo.CarCount(bt) Then Return False
            ' Bracket types allow 1 to 6 and other types 1 to 9. Each part must be a single digit,
            ' so 10 fails.
            Dim maxCar = If(BetTypeInfo.IsBracket(bt), 6, 9)
            Dim cars As New List(Of Integer)
            For Each p In parts
                If p.Length <> 1 OrElse p(0) < "1"c OrElse p(0) > ChrW(AscW("0"c) + maxCar) Then Return False
                cars.Add(AscW(p(0)) - AscW("0"c))
            Next
            ' Repeats are refused only for non-bracket types, so a bracket 4=4 passes.
            If Not BetTypeInfo.IsBracket(bt) AndAlso cars.Distinct().Count() <> cars.Count Then Return False
            ' Unordered types must not decrease, so 2=1 fails. Equal neighbours can only reach
            ' this check for bracket types.
            If Not BetTypeInfo.IsOrdered(bt) Then
                For i = 1 To cars.Count - 1
                    If cars(i) < cars(i - 1) Then Return False
                Next
            End If
            Return True
        End Function

    End Module

End Namespace
