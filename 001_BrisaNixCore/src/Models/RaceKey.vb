' Identifies a race by date, venue code and race number as an immutable value. Equality, hashing
' and both operators use exactly these three fields, so keys work as dictionary keys. The text
' properties format the fields for request parameters and display.
Imports System.Globalization

Namespace Models
''' <summary>1レースの一意な識別子。</summary>
Public Structure RaceKey
    Implements IEquatable(Of RaceKey)

    Public Sub New(raceDate As Date, placeCode As Integer, raceNo As Integer)
        ' Dropping the time part makes keys built from different times on the same day compare
        ' equal.
        Me.RaceDate = raceDate.Date
        Me.PlaceCode = placeCode
        Me.RaceNo = raceNo
    End Sub

    Public ReadOnly Property RaceDate As Date
    Public ReadOnly Property PlaceCode As Integer
    Public ReadOnly Property RaceNo As Integer

    ''' <summary>yyyyMMdd 形式の開催日（パラメータ用）。</summary>
    Public ReadOnly Property DateText As String
        Get
            Return RaceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End Get
    End Property

    ''' <summary>2桁ゼロ埋めの場コード（パラメータ用）。</summary>
    Public ReadOnly Property PlaceText As String
        Get
            ' Pads to at least two digits: 5 gives "05", while 123 stays "123".
            Return PlaceCode.ToString("00", CultureInfo.InvariantCulture)
        End Get
    End Property

    Public ReadOnly Property VenueName As String
        Get
            Return VenueCatalog.VenueName(PlaceCode)
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Return $"{VenueName} {RaceNo}R"
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' For example, place 3 and race 7 give "<yyyyMMdd>-03-07".
        Return $"{DateText}-{PlaceText}-{RaceNo:00}"
    End Function

    Public Overloads Function Equals(other As RaceKey) As Boolean Implements IEquatable(Of RaceKey).Equals
        Return RaceDate = other.RaceDate AndAlso PlaceCode = other.PlaceCode AndAlso RaceNo = other.RaceNo
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only a boxed RaceKey can match, so Nothing or any other type gives False.
        Return TypeOf obj Is RaceKey AndAlso Equals(DirectCast(obj, RaceKey))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same fields Equals compares, so equal keys always share a hash.
        Return HashCode.Combine(RaceDate, PlaceCode, RaceNo)
    End Function

    Public Shared Operator =(a As RaceKey, b As RaceKey) As Boolean
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(a As RaceKey, b As RaceKey) As Boolean
        Return Not a.Equals(b)
    End Operator
End Structure
End Namespace
