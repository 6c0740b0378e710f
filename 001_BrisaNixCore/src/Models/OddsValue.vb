Imports System.Globalization

Namespace Models
''' <summary>1つの組番のオッズ。ワイドなどは下限〜上限の幅を持つ。</summary>
Public Structure OddsValue
    ''' <summary>
    ''' Only this constructor sets IsAvailable, so every default-initialised value, including array
    ''' slots, counts as unavailable.
    ''' </summary>
    Public Sub New(low As Double, high As Double)
        Me.Low = low
        Me.High = high
        IsAvailable = True
    End Sub

    ''' <summary>欠場・発売なしなど、オッズがないことを表す値（既定値と同じ）。</summary>
    Public Shared ReadOnly Property Unavailable As OddsValue
        Get
            ' All fields are zero and IsAvailable is False, the same as the structure's default
            ' value.
            Return New OddsValue()
        End Get
    End Property

    Public ReadOnly Property Low As Double
    Public ReadOnly Property High As Double
    Public ReadOnly Property IsAvailable As Boolean

    ''' <summary>並べ替えやグラフに使う代表値（下限）。</summary>
    Public ReadOnly Property Value As Double
        Get
            ' NaN instead of 0 for missing odds, so an unavailable value cannot be mistaken for a
            ' real low price.
            Return If(IsAvailable, Low, Double.NaN)
        End Get
    End Property

    Public ReadOnly Property IsRange As Boolean
        Get
            ' Equal bounds, as in New OddsValue(3.4, 3.4), are a single value, not a range.
            Return IsAvailable AndAlso High > Low
        End Get
    End Property

    Public Overrides Function ToString() As String
        If Not IsAvailable Then Return "-"
        Dim lo = Low.ToString("0.0", CultureInfo.InvariantCulture)
        ' Invariant culture keeps "." as the decimal sign: (2.3, 4.5) prints "2.3-4.5" and (12,
        ' 12) prints "12.0".
        Return If(IsRange, lo & "-" & High.ToString("0.0", CultureInfo.InvariantCulture), lo)
    End Function
End Structure

''' <summary>人気順に並べた1組番のオッズ。</summary>
Public NotInheritable Class RankedOdds
    Public Property Combination As String = ""
    Public Property Odds As OddsValue
    ''' <summary>1始まりの人気。0 は人気外（オッズなし）。</summary>
    Public Property Popularity As Integer
End Class
End Namespace
