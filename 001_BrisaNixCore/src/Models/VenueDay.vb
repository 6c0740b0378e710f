' One schedule row for a venue and day. Name is looked up from PlaceCode through VenueCatalog on
' every read rather than stored, so it follows any change to PlaceCode.
Namespace Models
''' <summary>1開催日程の行。</summary>
Public NotInheritable Class VenueDay
    Public Property PlaceCode As Integer
    Public Property BroadcastCode As Integer
    Public Property RaceDate As Date
    Public Property Title As String = ""
    Public Property Grade As String = ""

    ''' <summary>ミッドナイト等の時間帯表示。</summary>
    Public Property TimeZoneLabel As String = ""
    Public Property Tags As New List(Of String)
    Public Property PeriodText As String = ""
    Public Property DayText As String = ""
    Public Property StatusText As String = ""
    Public Property Cancelled As Boolean
    Public Property AdvanceSale As Boolean
    Public ReadOnly Property Name As String
        Get
            Return VenueCatalog.VenueName(PlaceCode)
        End Get
    End Property

End Class
End Namespace
