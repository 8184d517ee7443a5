Option Strict On
Option Explicit On

Namespace Models
''' <summary>1 日 1 場の開催（例 2回中山4日）。</summary>
Public NotInheritable Class VenueDay
    Public Property PlaceCode As Integer
    Public Property RaceDate As Date
    Public Property Kai As Integer
    Public Property Nichi As Integer
    Public Property Title As String = ""
    Public Property Cancelled As Boolean
    Public Property StatusText As String = ""

    Public ReadOnly Property Name As String
        Get
            ' Unknown codes give 場NN, as in VenueCatalog.VenueName.
            Return VenueCatalog.VenueName(PlaceCode)
        End Get
    End Property
End Class

''' <summary>レース一覧から読んだ 1 場の進み具合。</summary>
Public NotInheritable Class VenueProgress
    Public Property PlaceCode As Integer
    Public Property RaceCount As Integer
    ''' <summary>
    ''' These are read-only properties created with New, so each instance owns its sets and
    ''' dictionary and callers fill them.
    ''' </summary>
    Public ReadOnly Property CancelledRaces As New HashSet(Of Integer)
    Public ReadOnly Property EndedRaces As New HashSet(Of Integer)
    Public ReadOnly Property StartTimes As New Dictionary(Of Integer, Date)

    ''' <summary>開催ごと中止（全レースが中止）。</summary>
    Public ReadOnly Property Cancelled As Boolean
        Get
            ' A RaceCount of 0 means the count is unknown and never counts as cancelled. With 12
            ' races, 12 cancelled race numbers give True and 11 give False.
            Return RaceCount > 0 AndAlso CancelledRaces.Count >= RaceCount
        End Get
    End Property
End Class
End Namespace
