' Holds the process-wide license decision and runs the license check. CheckAsync sends HardwareId,
' the saved key and the app version to the server. It turns HTTP errors, timeouts and malformed
' JSON into a null response, then lets LicenseClient.Decide combine that response with the saved
' license settings and the server-clock time. The result becomes Current. EnsureAtStartup runs
' this check synchronously before the app starts and opens LicenseForm only when the check is
' denied. StatusText, IsNearExpiry and PassedExpiry all read Current, so they reflect the latest
' check.
Imports System.Net.Http
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Licensing
Imports LanlaVo.Core.Settings
Imports LanlaVo.Core.Updates

''' <summary>ライセンスの実行時状態と、起動時の確認フロー。</summary>
Friend Module LicenseManager

    Friend ReadOnly Property AdminToken As String
        Get
            Return AdminAccess.Token
        End Get
    End Property
    Friend Sub LoadAdminToken()

    End Sub


    Friend Property Current As LicenseDecision

    ''' <summary>このPC固有の一致判定名(利用者には見せない)。
    ''' Windows の製造元プロダクトID + コンピュータ名から作る。
    ''' 比べるだけなので一方向に出来ていればよく、元に戻る情報は一切含まない。</summary>
    Friend ReadOnly Property HardwareId As String
        Get
            ' The static local keeps the hash for the life of the process, so the registry is read
            ' at most once.
            Static cached As String = Nothing
            If cached Is Nothing Then
                ' If ProductId is absent or unreadable, it stays empty and the ID then depends on
                ' the machine name alone.
                Dim machineId As String = ""
                Try
                    Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                        machineId = TryCast(key?.GetValue("ProductId"), String)
                        If machineId Is Nothing Then machineId = ""
                    End Using
                Catch ex As SecurityException          'プロダクトIDが読めない環境でも
                Catch ex As UnauthorizedAccessException 'コンピュータ名だけでキーは作れる
                End Try
                ' "ProductId|MachineName|LanlaVo" hashes to 64 lowercase hex characters; changing
                ' this format changes the ID sent for every PC.
                cached = NetFx.Sha256Hex(
                    Encoding.UTF8.GetBytes($"{machineId}|{Environment.MachineName}|LanlaVo"))
            End If
            Return cached
        End Get
    End Property

    ''' <summary>起動の前に一度だけ呼ぶ。保存済みのキーで通っていれば何もせず通し、
    ''' 通らなければライセンス画面を出す。True=起動してよい。</summary>
    Friend Function EnsureAtStartup() As Boolean
        Dim settings = SettingsStore.Load(Nothing)
        ' Task.Run moves the async check off the calling thread, so blocking on GetResult cannot
        ' deadlock on a UI synchronization context.
        Dim decision = Task.Run(Function() CheckAsync(settings, Threading.CancellationToken.None)).GetAwaiter().GetResult()
        ' The settings are saved after the check, whatever its outcome.
        SettingsStore.Save(settings, Nothing)
        If decision.Allowed Then Return True

        Using form As New LicenseForm(settings, startup:=True)
            ' Only a successful check inside the form returns OK and lets startup continue.
            Return form.ShowDialog() = DialogResult.OK
        End Using
    End Function

    ''' <summary>画面の下に出しておく状態表示。</summary>
    Friend Function StatusText(nowJst As Date) As String
        Dim d = Current
        If d Is Nothing Then Return "ライセンス 未確認"
        If Not d.Allowed Then Return "ライセンス 使用できません"
        ' For example, a trial with RemainingDays of -2 shows "あと0日" because Math.Max clamps the
        ' count at zero.
        Dim left = d.RemainingDays(nowJst)
        If d.IsTrial Then
            Return If(left.HasValue, $"お試し あと{Math.Max(0, left.Value)}日", "お試し中")
        End If
        Return If(d.Expires.HasValue, $"ライセンス {d.Expires:yyyy/MM/dd} まで", "ライセンス 有効")
    End Function

    ''' <summary>期限が近く、色を変えて知らせるときに True。</summary>
    Friend Function IsNearExpiry(nowJst As Date) As Boolean
        If Current Is Nothing Then Return False

        Dim left = Current.RemainingDays(nowJst)
        ' The 14-day threshold is inclusive: 14 days left counts as near, 15 does not, and a null
        ' day count never does.
        Return left.HasValue AndAlso left.Value <= 14
    End Function

    ''' <summary>JSTの今日が期限日より後なら True。</summary>
    Friend Function PassedExpiry(nowJst As Date) As Boolean
        ' Only the date part is compared, so this is False on the expiry day itself and True from
        ' the following day.
        Return Current IsNot Nothing AndAlso
               Current.Expires.HasValue AndAlso
               nowJst.Date > Current.Expires.Value
    End Function

    Friend Async Function CheckAsync(settings As AppSettings, ct As Threading.CancellationToken) As Task(Of LicenseDecision)
        Dim response As LicenseResponse = Nothing
        Try
            ' A new client is created for each check with a 10-second timeout; a timeout surfaces
            ' as TaskCanceledException, which is caught below.
            Using http = New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
                response = Await LicenseClient.CheckAsync(
                    http, HardwareId, settings.License.Key, AppVersion.ToDisplay(AppUpdate.CurrentVersion), ct,
                    "https://vendor.example/app/api/license.php").ConfigureAwait(False)
            End Using
        Catch ex As HttpRequestException
            ' All three failures collapse into Nothing, leaving the no-response case to
            ' LicenseClient.Decide.
            response = Nothing
        Catch ex As TaskCanceledException
            response = Nothing
        Catch ex As System.Text.Json.JsonException
            response = Nothing
        End Try

        Dim decision = LicenseClient.Decide(response, settings.License, (New ServerClock()).Now)
        ' This is the only place Current is assigned, so the form and the status helpers always
        ' see the latest check.
        Current = decision
        Return decision
    End Function
End Module
