Imports BrisaNix.Core.Models

''' <summary>オッズ表の1行（1つの組番）。変化率は % で、不明なら Nothing か NaN。</summary>
Friend NotInheritable Class OddsRow
    Public Property Popularity As Integer
    Public Property Combination As String = ""
    Public Property Odds As OddsValue
    ''' <summary>前回の取得からの変化率。</summary>
    Public Property PrevPct As Double?
    ''' <summary>5 分前の取得からの変化率。</summary>
    Public Property FiveMinPct As Double?
    ''' <summary>監視開始からの変化率。</summary>
    Public Property StartPct As Double?
    ''' <summary>下落 TOP の基準にした変化率。</summary>
    Public Property TopPct As Double?
    ''' <summary>下落 TOP の順位（1 始まり）。0 は圏外。</summary>
    Public Property TopRank As Integer
End Class
