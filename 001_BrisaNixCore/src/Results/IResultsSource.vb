' Contract for results after the close: either every finished race of a date or the result of a
' single race.
Imports BrisaNix.Core.Models
Namespace Results

    ''' <summary>
    ''' 締め後のレース結果取得のインターフェース。Web（例: <c>TokenRaceData</c>）は
    ''' 結果が遅く未確定の場合があるため <c>result Is Nothing</c> は「未確定」と「無い」
    ''' の両方を意味する。Web は補正のみ、確定はZalriVan。
    ''' </summary>
    Public Interface IResultsSource

        ''' <summary>
        ''' Returns the results listed for the given date.
        ''' </summary>
        Function GetFinishedRacesAsync(raceDate As Date, ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of System.Collections.Generic.IReadOnlyList(Of RaceResult))

        Function GetRaceResultAsync(race As RaceKey, ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of RaceResult)

    End Interface

End Namespace
