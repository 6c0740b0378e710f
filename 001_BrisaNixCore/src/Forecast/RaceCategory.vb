' Classifies a race as a seven-rider, nine-rider or Girls field.
Namespace Forecast

    ''' <summary>レースの車立区分（7車 / 9車 / ガールズ）。</summary>
    Public Enum RaceCategory
        Men7
        Men9
        Girls
    End Enum

End Namespace
