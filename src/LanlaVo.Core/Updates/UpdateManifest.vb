' Holds the update manifest read from JSON. Property names match without regard to case, and every
' null string is replaced with an empty one, so callers can use the strings without null checks.
Imports System.Text.Json

Namespace Updates

    ''' <summary>更新用マニフェスト（JSON）の中身をメモリに載せたもの。ファイルは作らない。</summary>
    Public NotInheritable Class UpdateManifest

        ''' <summary>
        ''' One shared options instance is reused for every Parse call.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True
        }

        ''' <summary>このマニフェストが指す最新バージョン。</summary>
        Public Property Version As String = ""

        ''' <summary>この最新版に関する下限のバージョン。</summary>
        Public Property MinVersion As String = ""

        ''' <summary>アップデート用 zip のダウンロード URL。</summary>
        Public Property UpdateZipUrl As String = ""

        ''' <summary>zip の SHA-256（64桁の 16進）。ダウンロード後にこれで検証する。</summary>
        Public Property UpdateZipSha256 As String = ""

        ''' <summary>zip のバイト数（無ければ 0）。</summary>
        Public Property UpdateZipSize As Long = 0

        ''' <summary>ブラウザで開くダウンロードページの URL。</summary>
        Public Property DownloadUrl As String = ""

        ''' <summary>更新内容。</summary>
        Public Property Notes As String = ""

        ''' <summary>JSON 文字列からマニフェストを作る。</summary>
        Public Shared Function Parse(json As String) As UpdateManifest
            ' 先頭の BOM を除いてから読む。プロパティ名の大文字小文字は区別しない。
            Dim m = JsonSerializer.Deserialize(Of UpdateManifest)(json.TrimStart(ChrW(&HFEFF)), JsonOptions)
            ' The JSON literal null deserializes to Nothing, and an empty manifest is returned in
            ' its place.
            If m Is Nothing Then
                Return New UpdateManifest()
            End If
            ' A property set explicitly to null in the JSON overwrites the "" default, so it is
            ' reset here; UpdateZipSize is a Long and needs no such step.
            m.Version = If(m.Version, "")
            m.MinVersion = If(m.MinVersion, "")
            m.UpdateZipUrl = If(m.UpdateZipUrl, "")
            m.UpdateZipSha256 = If(m.UpdateZipSha256, "")
            m.DownloadUrl = If(m.DownloadUrl, "")
            m.Notes = If(m.Notes, "")
            Return m
        End Function

    End Class

End Namespace
