' Plain data holders for a strategy-sharing board: BoardPost describes one shared strategy entry
' and BoardResult wraps a status with a post list, a single post, an id or posting-quota fields,
' while BoardAuth bundles identifying credentials. The derived flags compare exact lowercase
' strings.
Namespace Strategies

    Public NotInheritable Class BoardPost
        Public Property Id As Integer
        Public Property Title As String = ""
        Public Property Description As String = ""
        Public Property Nickname As String = ""
        Public Property BetType As String = ""
        ''' <summary>
        ''' Defaults to "public", so a post whose visibility is never set reports IsPublic true.
        ''' </summary>
        Public Property Visibility As String = "public"
        Public Property Downloads As Integer
        Public Property RecentDownloads As Integer
        Public Property CreatedAt As String = ""
        Public Property UpdatedAt As String = ""
        Public Property Mine As Boolean
        Public Property Status As String = ""
        Public Property HiddenReason As String = ""
        Public Property StrategyJson As String = ""
        Public Property StrategySha256 As String = ""

        Public ReadOnly Property IsPublic As Boolean
            Get
                ' Exact, case-sensitive comparison: "Public" or an empty value counts as not
                ' public.
                Return Visibility = "public"
            End Get
        End Property

        Public ReadOnly Property IsHidden As Boolean
            Get
                ' Status defaults to empty, so IsHidden stays false until Status is exactly
                ' "hidden".
                Return Status = "hidden"
            End Get
        End Property
    End Class

    Public NotInheritable Class BoardResult
        Public Property Status As String = ""
        Public Property Message As String = ""
        ''' <summary>
        ''' Starts as an empty list, so callers can iterate it without a null check when no posts
        ''' were set.
        ''' </summary>
        Public Property Posts As New List(Of BoardPost)()
        Public Property HasMore As Boolean
        Public Property Post As BoardPost
        Public Property Id As Integer
        Public Property CanPost As Boolean
        Public Property Nickname As String = ""
        Public Property PostsLast24h As Integer
        Public Property PostsPerDay As Integer
        Public Property Note As String = ""
        Public Property IsAdmin As Boolean

        Public ReadOnly Property Ok As Boolean
            Get
                ' False for the default empty Status; only the exact string "ok" counts as
                ' success.
                Return Status = "ok"
            End Get
        End Property
    End Class

    Public NotInheritable Class BoardAuth
        Public Sub New(hardwareId As String, licenseKey As String, clientVersion As String, Optional adminToken As String = "")
            ' If() turns Nothing into an empty string, so none of the four credential properties
            ' is ever Nothing.
            Me.HardwareId = If(hardwareId, "")
            Me.LicenseKey = If(licenseKey, "")
            Me.ClientVersion = If(clientVersion, "")
            Me.AdminToken = If(adminToken, "")
        End Sub

        Public ReadOnly Property HardwareId As String
        Public ReadOnly Property LicenseKey As String
        Public ReadOnly Property ClientVersion As String
        Public ReadOnly Property AdminToken As String
    End Class

End Namespace
