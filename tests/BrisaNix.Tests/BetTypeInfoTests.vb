Imports BrisaNix.Core.Models

''' <summary>
''' Checks combination formatting, parsing and the sort key.
''' </summary>
Public Class BetTypeInfoTests
    <Fact>
    Public Sub OrderedTypesUseDashAndUnorderedUseEquals()
        Assert.Equal("1-2-3", BetTypeInfo.FormatCombination(BetType.Trifecta, {1, 2, 3}))
        Assert.Equal("1=2=3", BetTypeInfo.FormatCombination(BetType.Trio, {1, 2, 3}))
        Assert.Equal(New Integer() {3, 1}, BetTypeInfo.ParseCombination("3-1"))
        ' The key puts 1-2-4 ahead of 1-3-2, so the second car decides before the third.
        Assert.True(BetTypeInfo.CombinationOrder("1-2-4") < BetTypeInfo.CombinationOrder("1-3-2"))
    End Sub
End Class
