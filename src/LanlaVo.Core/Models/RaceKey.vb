Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Models
''' <summary>レースの識別子（開催日・場コード・レース番号）。ToString は "yyyyMMdd-場-R"。</summary>
Public Structure RaceKey
    Implements IEquatable(Of RaceKey)

    Public ReadOnly Property RaceDate As Date
    Public ReadOnly Property PlaceCode As Integer
    Public ReadOnly Property RaceNo As Integer

    Public Sub New(raceDate As Date, placeCode As Integer, raceNo As Integer)
        ' The time of day is dropped, so keys built from different times on the same day are
        ' equal.
        _RaceDate = raceDate.Date
        _PlaceCode = placeCode
        _RaceNo = raceNo
    End Sub

    Public ReadOnly Property VenueName As String
        Get
            ' Unknown place codes show as 場NN.
            Return VenueCatalog.VenueName(PlaceCode)
        End Get
    End Property

    ''' <summary>表示名（例 "4/6 中山11R"）。</summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' M/d has no zero padding, so month 4, day 6 shows as 4/6.
            Return $"{RaceDate.ToString("M/d", CultureInfo.InvariantCulture)} {VenueName}{RaceNo}R"
        End Get
    End Property

    Public Overloads Function Equals(other As RaceKey) As Boolean Implements IEquatable(Of RaceKey).Equals
        Return RaceDate = other.RaceDate AndAlso PlaceCode = other.PlaceCode AndAlso RaceNo = other.RaceNo
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Nothing, or a boxed value of any other type, is never equal.
        Return TypeOf obj Is RaceKey AndAlso Equals(DirectCast(obj, RaceKey))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The tuple hash uses the same three fields as Equals, so equal keys hash alike in
        ' dictionaries.
        Return (RaceDate, PlaceCode, RaceNo).GetHashCode()
    End Function

    Public Shared Operator =(a As RaceKey, b As RaceKey) As Boolean
        Return a.Equals(b)
    End Operator

    Public Shared Operator <>(a As RaceKey, b As RaceKey) As Boolean
        Return Not a.Equals(b)
    End Operator

    Public Overrides Function ToString() As String
        ' Place code and race number are not padded: place 6, race 11 ends in "-6-11".
        Return $"{RaceDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)}-{PlaceCode}-{RaceNo}"
    End Function
End Structure
End Namespace
