' Plain data types for keirin parsing: a venue list entry, a venue header with race keys, and an
' odds fetch result for one race and bet type, plus an exception for parse failures.
Imports BrisaNix.Core.Models

Namespace Keirin

    Public NotInheritable Class KeirinParseException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)

        End Sub

        ''' <summary>
        ''' Keeps the underlying failure as InnerException so its cause stays visible.
        ''' </summary>
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)

        End Sub

    End Class

    Public NotInheritable Class VenueListEntry
        Public Property Venue As VenueDay
        Public Property Key As String = ""
        Public Property HasResults As Boolean
    End Class

    Public NotInheritable Class VenueHeader
        Public Property Progress As VenueProgress
        ''' <summary>
        ''' Created empty with each instance, so entries can be added without a null check.
        ''' </summary>
        Public Property RaceKeys As New Dictionary(Of Integer, String)()
    End Class

    Public NotInheritable Class OddsFetchResult
        Public Property Race As RaceKey
        Public Property BetType As BetType
        Public Property State As OddsPageState
        ''' <summary>
        ''' Starts as an empty array, so callers can enumerate it without a null check.
        ''' </summary>
        Public Property Snapshots As IReadOnlyList(Of OddsSnapshot) = Array.Empty(Of OddsSnapshot)()
        Public Property Message As String = ""
    End Class

End Namespace
