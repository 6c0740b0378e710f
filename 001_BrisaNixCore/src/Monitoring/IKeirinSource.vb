' Source-independent contract for race-day data, going from the venues held on a date, through
' each venue's races and progress, down to one race's sold bet types and the odds of one bet type.
' Every call is asynchronous and takes a cancellation token.
Imports BrisaNix.Core.Keirin
Imports BrisaNix.Core.Models
Namespace Monitoring

    ''' <summary>
    ''' ソースに依存しないデータ取得インターフェース。具象は <c>Keirin</c>、
    ''' ホームは全体・各開催場のサマリのみを要求する。
    ''' </summary>
    Public Interface IKeirinSource

        Function GetVenuesAsync(raceDate As Date, ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of System.Collections.Generic.IReadOnlyList(Of VenueDay))

        ''' <summary>
        ''' Races of one venue on the date, selected by its place code.
        ''' </summary>
        Function GetVenueRacesAsync(raceDate As Date, placeCode As Integer,
                                    ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of System.Collections.Generic.IReadOnlyList(Of RaceInfo))

        Function GetVenueProgressAsync(raceDate As Date, placeCode As Integer,
                                       ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of VenueProgress)

        Function GetSoldBetTypesAsync(race As RaceKey,
                                      ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of System.Collections.Generic.IReadOnlyList(Of BetType))

        ''' <summary>
        ''' Odds for a single bet type of one race.
        ''' </summary>
        Function GetOddsAsync(race As RaceKey, bt As BetType, ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of OddsFetchResult)

    End Interface

End Namespace
