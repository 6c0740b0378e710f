' Holds two plain data carriers: one set of tunable forecast weights with default values, and the
' racer rows, line groupings and race descriptors a forecast takes as input. Neither class has
' logic; both expose only mutable properties.
Option Strict On
Option Explicit On

Namespace Forecast
''' <summary>予想の全パラメータ（1組の値）。</summary>
Public NotInheritable Class ForecastParams
    ''' <summary>
    ''' A default tag identifying this parameter set, held as a plain string that nothing here
    ''' parses.
    ''' </summary>
    Public Property Version As String = "v1-20261122"

    Public Property BetaMen7 As Double = 0.22
    Public Property BetaMen9 As Double = 0.2
    Public Property BetaGirls As Double = 0.3
    Public Property UnknownScoreBelowMin As Double = 2.0
    Public Property ClassGapS As Double = 3.8
    Public Property ClassGapA As Double = 8.52
    Public Property ClassFadeMonths As Double = 4.0
    Public Property PosSingle As Double = 0.75
    ''' <summary>
    ''' The property initializer creates each default array per instance, so changing one instance's
    ''' array leaves other instances untouched; each array's length matches the count in its name.
    ''' </summary>
    Public Property Pos2 As Double() = {1.0, 0.8}
    Public Property Pos3 As Double() = {1.15, 1.1, 0.5}
    Public Property Pos4 As Double() = {1.3, 1.15, 0.55, 0.35}
    Public Property Men9LineShrink As Double = 0.7
    Public Property BanGapK As Double = 0.03
    Public Property BanGapMax As Double = 10.0
    Public Property LegNige As Double = 1.6
    Public Property LegRyo As Double = 1.0
    Public Property LegOi As Double = 0.35
    Public Property LegUnknown As Double = 0.8
    Public Property BackPow As Double = 0.7
    Public Property SingleLead As Double = 0.6
    Public Property LeadBoost As Double = 1.25
    Public Property BanBoost As Double = 1.45
    Public Property ThirdBoost As Double = 1.2
    Public Property BankLeadShort As Double = 1.2
    Public Property BankLeadLong As Double = 0.88
    Public Property BankBanShort As Double = 0.88
    Public Property BankBanLong As Double = 1.1
    Public Property MinMult As Double = 0.4
    Public Property MaxMult As Double = 2.5
    Public Property SecondPow As Double = 0.8
    Public Property ThirdPow As Double = 0.65
    Public Property SujiBehind As Double = 2.4
    Public Property SujiAhead As Double = 1.7
    Public Property SujiSame As Double = 1.3
    Public Property ThirdBehind As Double = 1.6
    Public Property ThirdSame As Double = 1.3
    Public Property RoughGap As Double = 2.0
End Class

''' <summary>
''' 予想に要る入力（選手行＝<see cref="Models.RacerEntry"/> ＋ ライン）。
''' </summary>
Public NotInheritable Class ForecastInput
    Public Property Race As Models.RaceKey
    ''' <summary>
    ''' Both collections default to empty arrays rather than Nothing, so a fresh instance can be
    ''' enumerated without a null check; each inner list of Lines holds integers.
    ''' </summary>
    Public Property Racers As IReadOnlyList(Of Models.RacerEntry) = Array.Empty(Of Models.RacerEntry)()
    Public Property Lines As IReadOnlyList(Of List(Of Integer)) = Array.Empty(Of List(Of Integer))()
    ''' <summary>
    ''' These text fields default to empty strings, not Nothing.
    ''' </summary>
    Public Property Grade As String = ""
    Public Property DayText As String = ""
    Public Property ClassName As String = ""
    Public Property Seri As Boolean
End Class
End Namespace
