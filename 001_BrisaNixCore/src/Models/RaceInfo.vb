' Plain data holders for a race card: race-level properties plus one RacerEntry per car. RaceInfo
' derives display text from its Racers and Lines lists. Collections and strings start non-empty or
' as empty lists, so readers need no null checks.
Namespace Models
''' <summary>出走表（レース概要・出走表から取得可能な情報）。</summary>
Public NotInheritable Class RaceInfo
    Public Property Key As RaceKey
    Public Property Deadline As Date
    Public Property StartTime As Date
    Public Property Status As RaceSaleStatus
    Public Property StatusText As String = ""
    Public Property ClassName As String = ""
    Public Property Racers As New List(Of RacerEntry)

    ''' <summary>ライン（車番の並び）。</summary>
    Public Property Lines As New List(Of List(Of Integer))
    Public Property LineName As String = ""

    Public Property Seri As Boolean

    ''' <summary>車番から選手名を引く（見つからなければ空文字）。</summary>
    Public Function RacerName(car As Integer) As String
        ' If car numbers repeat, the first match wins. An unknown car or an empty list gives "".
        Dim r = Racers.FirstOrDefault(Function(x) x.Car = car)
        Return If(r Is Nothing, "", r.Name)
    End Function

    ''' <summary>ラインの表示文字列。「1-2-3 / 4-5」形式。</summary>
    Public ReadOnly Property LineText As String
        Get
            ' For example, Lines {{1,2,3},{4,5}} gives "1-2-3 / 4-5", and an empty Lines gives "".
            Return String.Join(" / ", Lines.Select(Function(l) String.Join("-", l)))
        End Get
    End Property
End Class

''' <summary>出走表の1選手分の情報。</summary>
Public NotInheritable Class RacerEntry
    Public Property Car As Integer
    Public Property Name As String = ""
    Public Property PlayerCode As String = ""
    Public Property Absent As Boolean
    Public Property Bracket As Integer
    Public Property Prefecture As String = ""
    Public Property LegType As String = ""
    Public Property Mark As String = ""

    Public Property Note As String = ""
    Public Property HasDetails As Boolean

    Public Property Rank As String = ""
    Public Property Graduation As String = ""
    Public Property Age As Integer
    ''' <summary>
    ''' The NaN defaults separate a missing rate from a real 0. Every comparison with NaN is false,
    ''' so test these with Double.IsNaN.
    ''' </summary>
    Public Property Score As Double = Double.NaN
    Public Property WinRate As Double = Double.NaN
    Public Property Rate2 As Double = Double.NaN
    Public Property Rate3 As Double = Double.NaN
    Public Property NigeCount As Integer
    Public Property MakuriCount As Integer
    Public Property SashiCount As Integer
    Public Property MarkCount As Integer
    Public Property BackCount As Integer
    Public Property HomeCount As Integer
    Public Property StartCount As Integer
    Public Property PrevRank As String = ""
End Class
End Namespace
