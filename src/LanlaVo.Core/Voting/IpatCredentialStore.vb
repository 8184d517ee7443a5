' Persists IPAT login credentials as a DPAPI-encrypted file tied to the current Windows user. Save
' trims the four fields, serializes them to UTF-8 JSON, encrypts them with a fixed app-specific
' entropy, and replaces the file through a temporary copy. Load reverses those steps. TryLoad
' turns decryption, I/O and JSON failures into Nothing. The plaintext JSON buffers are zeroed once
' they have been used.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.Versioning
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports LanlaVo.Core.Infrastructure

Namespace Voting
''' <summary>
''' IPAT 認証情報の安全な保存。
'''
''' 保存先は <see cref="AppPaths.SettingsDirectory"/> 配下の <c>ipat.cred</c>。暗号化は
''' Windows の DPAPI（<see cref="ProtectedData"/>、System.Security.Cryptography.ProtectedData）
''' を用い、ユーザーアカウントに紐づいて保護する（同じ Windows ユーザーでのみ復号可能）。
''' 暗号化した不透明なバイト列をそのままファイルへ書く（中身は読めない）。
'''
''' 平文のパスワードファイルは置かない。
''' DPAPI は Windows 専用のため、この保存機能は Windows 専用とする（[SupportedOSPlatform]）。
''' </summary>
<SupportedOSPlatform("windows")>
Public NotInheritable Class IpatCredentialStore
    ''' <summary>DPAPI の追加エントロピー（本アプリ固有）。</summary>
    Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("LanlaVo.Ipat.v1")

    Private ReadOnly _FilePath As String

    ''' <summary>保存ファイルのパス。テストや複数プロファイル用に差し替え可能。</summary>
    Public Sub New(Optional filePath As String = Nothing)
        ' Passing Nothing selects ipat.cred in the settings directory; any other path, even an
        ' empty one, is used as given.
        _FilePath = If(filePath, Path.Combine(AppPaths.SettingsDirectory, "ipat.cred"))
    End Sub

    ''' <summary>保存先パス（読み出し専用）。</summary>
    Public ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property

    ''' <summary>保存済みの資格があるか。</summary>
    Public Function Exists() As Boolean
        Return File.Exists(FilePath)
    End Function

    ''' <summary>資格を DPAPI で暗号化して保存する（上書き）。</summary>
    Public Sub Save(cred As IpatCredentials)
        ' Each field is trimmed into a new object, leaving the caller's instance unchanged. None
        ' of the four fields may be Nothing here.
        Dim json = JsonSerializer.SerializeToUtf8Bytes(
            New IpatCredentials With {
                .InetId = cred.InetId.Trim(),
                .SubscriberNo = cred.SubscriberNo.Trim(),
                .Pin = cred.Pin.Trim(),
                .ParsNo = cred.ParsNo.Trim()
            })
        Try
            ' Load must pass the same entropy and scope to Unprotect, or decryption fails.
            Dim cipher = ProtectedData.Protect(json, Entropy, DataProtectionScope.CurrentUser)
            Dim dir = Path.GetDirectoryName(FilePath)
            If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
            ' The encrypted bytes go to a sibling .tmp file first and are only then moved onto the
            ' target path.
            Dim tmp = FilePath & ".tmp"
            File.WriteAllBytes(tmp, cipher)
            Infrastructure.NetFx.MoveOverwrite(tmp, FilePath)
        Finally
            Array.Clear(json, 0, json.Length) ' 機密バッファを消去
        End Try
    End Sub

    ''' <summary>資格を読み出す。未保存なら Nothing。破損・改ざん・ユーザー差し替え時は例外。</summary>
    Public Function Load() As IpatCredentials
        If Not Exists() Then Return Nothing
        Dim cipher = File.ReadAllBytes(FilePath)
        ' Unprotect throws CryptographicException when the bytes were altered or were protected by
        ' another Windows user, and TryLoad depends on that type.
        Dim json = ProtectedData.Unprotect(cipher, Entropy, DataProtectionScope.CurrentUser)
        Try
            ' A file whose JSON is the literal null also yields Nothing.
            Return JsonSerializer.Deserialize(Of IpatCredentials)(json)
        Finally
            Array.Clear(json, 0, json.Length)
        End Try
    End Function

    ''' <summary>読み出しを試み、破損・不可なら Nothing を返す（UI の起動時用、例外を出さない）。</summary>
    Public Function TryLoad() As IpatCredentials
        Try
            Return Load()
        Catch ex As Exception When TypeOf ex Is CryptographicException OrElse
                                   TypeOf ex Is IOException OrElse
                                   TypeOf ex Is JsonException
            Return Nothing
        End Try
    End Function

    ''' <summary>保存済み資格を削除する。</summary>
    Public Sub Delete()
        If Exists() Then File.Delete(FilePath)
    End Sub
End Class
End Namespace
