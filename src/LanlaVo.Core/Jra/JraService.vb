' Declares an exception type that takes a message and an optional inner exception, plus three
' behaviour-free data holders whose properties all have public setters; most string and collection
' properties start empty rather than Nothing.
Imports LanlaVo.Core.Jra
Imports LanlaVo.Core.Models

Namespace Jra
    Public NotInheritable Class JraParseException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>
        ''' Passing inner to the base constructor keeps the underlying exception as InnerException.
        ''' </summary>
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public NotInheritable Class VenueListEntry
        Public Property Venue As VenueDay
        Public Property Key As String = ""
        Public Property FromResults As Boolean
    End Class

    Public NotInheritable Class VenueSchedule
        Public Property Races As New List(Of RaceInfo)
        Public Property Progress As VenueProgress
        ''' <summary>
        ''' Both integer-to-string maps start empty and are filled only by callers.
        ''' </summary>
        Public Property OddsKeys As New Dictionary(Of Integer, String)
        Public Property ResultKeys As New Dictionary(Of Integer, String)
    End Class

    Public NotInheritable Class OddsFetchResult
        Public Property Race As RaceKey
        Public Property BetType As BetType
        Public Property State As OddsPageState
        ''' <summary>
        ''' Starts as the shared empty array, so callers can enumerate it before any assignment.
        ''' </summary>
        Public Property Snapshots As IReadOnlyList(Of OddsSnapshot) = Array.Empty(Of OddsSnapshot)()
        Public Property Message As String = ""
        ''' <summary>
        ''' Has no initializer, so it is Nothing until assigned, unlike the neighbouring lists and
        ''' strings.
        ''' </summary>
        Public Property Horses As IReadOnlyList(Of HorseEntry)
        Public Property StartTime As DateTime?
        Public Property RaceName As String = ""
        Public Property Course As String = ""
        Public Property TypeKeys As IReadOnlyDictionary(Of BetType, String) = New Dictionary(Of BetType, String)
        Public Property ResultKey As String = ""
    End Class
End Namespace
