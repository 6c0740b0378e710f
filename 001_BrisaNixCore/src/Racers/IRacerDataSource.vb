' Contract for pre-race data: the entries on a race card, and a rider photo returned as raw bytes
' and looked up by player code.
Imports BrisaNix.Core.Models
Namespace Racers

    ''' <summary>
    ''' レース前データ取得のインターフェース。出走表・選手画像を一つの
    ''' ソース（例: <c>TokenRaceData</c>）から取得する。
    ''' </summary>
    Public Interface IRacerDataSource

        Function GetRaceCardAsync(race As RaceKey, ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of IReadOnlyList(Of RacerEntry))

        Function GetRacerPhotoAsync(playerCode As String, ct As System.Threading.CancellationToken) As System.Threading.Tasks.Task(Of Byte())

    End Interface

End Namespace
