' Fetches the published update manifest over HTTP and wraps it in an UpdateCheckResult. Each call
' resolves the URL from the environment variable or the default and appends a unique timestamp
' query. It then reads the body as text, parses it with UpdateManifest.Parse, and compares it with
' the supplied current version. The caller supplies the HttpClient.
Option Strict On
Option Explicit On

Imports System.Net.Http
Imports System.Threading

Namespace Updates
''' <summary>
''' 更新チェッカー。
'''
''' マニフェストURLは <see cref="DefaultManifestUrl"/>。環境変数
''' <c>LANLAVO_UPDATE_MANIFEST</c> で上書きできる。
'''
''' キャッシュを避けるため、URLにタイムスタンプのクエリを付与してキャッシュバスターにする。
''' 通信失敗や不正なJSONの例外は呼び出し側へそのまま伝わる。
''' </summary>
Public NotInheritable Class UpdateChecker

    ''' <summary>既定のマニフェスト配信URL。</summary>
    Public Const DefaultManifestUrl As String = "https://updates.example/horse/config.json"

    ''' <summary>マニフェストURLを環境変数で上書きするための変数名。</summary>
    Public Const ManifestUrlVariable As String = "LANLAVO_UPDATE_MANIFEST"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' 現在有効なマニフェストURL。優先順は
    '''   1) 環境変数（起動オーバーライド）
    '''   2) <see cref="DefaultManifestUrl"/>
    ''' </summary>
    Public Shared ReadOnly Property ManifestUrl As String
        Get
            Dim env = Environment.GetEnvironmentVariable(ManifestUrlVariable)
            ' Surrounding whitespace in the variable is dropped, and a variable holding only
            ' whitespace falls back to the default.
            If Not String.IsNullOrWhiteSpace(env) Then Return env.Trim()
            Return DefaultManifestUrl
        End Get
    End Property

    ''' <summary>
    ''' 公開マニフェストを取得し、現在バージョンと比較した結果を返す。
    ''' URL末尾にタイムスタンプのクエリを付与してキャッシュを避ける。
    ''' </summary>
    Public Shared Async Function CheckAsync(http As HttpClient,
                                            currentVersion As Version,
                                            ct As CancellationToken) As Task(Of UpdateCheckResult)
        Dim url = ManifestUrl
        ' A URL that already has a query gets the timestamp joined with an ampersand, so
        ' config.json?ch=beta becomes config.json?ch=beta&t= followed by the ticks.
        Dim sep = If(url.Contains("?"c), "&", "?")
        ' UTC ticks differ from call to call, giving each request a distinct URL.
        Dim cacheBust = url & sep & "t=" & DateTime.UtcNow.Ticks.ToString()
        ' GetStringAsync throws on a non-success status. ConfigureAwait(False) lets parsing
        ' continue off the caller's synchronization context.
        Dim json = Await http.GetStringAsync(cacheBust).ConfigureAwait(False)
        Dim manifest = UpdateManifest.Parse(json)
        Return New UpdateCheckResult(manifest, currentVersion)
    End Function

End Class
End Namespace
