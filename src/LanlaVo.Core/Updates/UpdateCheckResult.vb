' Compares a parsed update manifest with the running version. The constructor normalizes the
' current version and parses the manifest version once. IsNewer compares the two. CanAutoUpdate
' also requires an http(s) ZIP URL, SHA-256 text accepted by UpdateInstaller.IsSha256Hex, and a
' current version at or above any minimum the manifest sets.
Option Strict On
Option Explicit On

Namespace Updates
''' <summary>
''' 更新確認の結果。マニフェストと現在バージョンから「新しいか」「自動更新可能か」を導く。
''' </summary>
Public NotInheritable Class UpdateCheckResult

    Public Sub New(manifest As UpdateManifest, currentVersion As Version)
        Me.Manifest = manifest
        Me.CurrentVersion = AppVersion.Normalize(currentVersion)
        ' The manifest is dereferenced here, so it must not be Nothing. An unparsable version
        ' string leaves LatestVersion as Nothing, which makes IsNewer False.
        Me.LatestVersion = AppVersion.Parse(manifest.Version)
    End Sub

    Public ReadOnly Property Manifest As UpdateManifest
    Public ReadOnly Property CurrentVersion As Version
    Public ReadOnly Property LatestVersion As Version

    ''' <summary>公開済みバージョンが現在より新しいか。</summary>
    Public ReadOnly Property IsNewer As Boolean
        Get
            Return LatestVersion IsNot Nothing AndAlso LatestVersion > CurrentVersion
        End Get
    End Property

    ''' <summary>新しいバージョンがあり、かつ更新元が信頼できる場合に自動更新へ進める。</summary>
    Public ReadOnly Property CanAutoUpdate As Boolean
        Get
            If Not IsNewer Then Return False
            ' 信頼できない更新元（http(s)以外のZIP URL/不正ハッシュ）では自動適用しない。
            Dim src = Manifest
            If Not IsWebUrl(src.UpdateZipUrl) OrElse
               Not UpdateInstaller.IsSha256Hex(src.UpdateZipSha256) Then Return False
            ' MinVersion を満たさないと自動更新しない（手動更新案内へ）。
            Dim minV = AppVersion.Parse(src.MinVersion)
            Return minV Is Nothing OrElse CurrentVersion >= minV
        End Get
    End Property

    ''' <summary>
    ''' Only absolute http or https URLs pass; relative paths, file URIs and Nothing fail.
    ''' </summary>
    Private Shared Function IsWebUrl(url As String) As Boolean
        Dim u As Uri = Nothing
        Return Uri.TryCreate(url, UriKind.Absolute, u) AndAlso
               (u.Scheme = Uri.UriSchemeHttps OrElse u.Scheme = Uri.UriSchemeHttp)
    End Function

End Class
End Namespace
