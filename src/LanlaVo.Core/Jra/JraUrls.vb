' Holds the JRA site's base address and page names, and builds access URLs from them. The base is
' read from LANLAVO_JRA_BASE once, when the module is initialized, so changing the variable later
' has no effect.
Namespace Jra
''' <summary>
''' JRA サイトのエンドポイント。
''' </summary>
Public Module JraUrls
    ''' <summary>環境変数 LANLAVO_JRA_BASE があればその URL（別のサーバーで動かすとき）。</summary>
    Public ReadOnly BaseUrl As String = BaseFrom(Environment.GetEnvironmentVariable("LANLAVO_JRA_BASE"), "https://www.jra.go.jp")

    Public ReadOnly TopPage As String = BaseUrl & "/"

    ''' <summary>空白なら既定の URL、そうでなければ末尾の / を除いた値。</summary>
    Public Function BaseFrom(value As String, defaultUrl As String) As String
        ' TrimEnd removes every trailing slash, so joining with "/" in AccessUrl never produces a
        ' double slash.
        Return If(String.IsNullOrWhiteSpace(value), defaultUrl, value.Trim().TrimEnd("/"c))
    End Function

    '''<summary>アクセス系エンドポイント（CGI）</summary>
    Public Const OddsAccess As String = "accessO.html"
    Public Const CardAccess As String = "accessD.html"
    Public Const ResultAccess As String = "accessS.html"

    ' 動的セクションのキー（カード系・結果系）
    Public Const CardTopKey As String = "pw01dli00/F3"
    Public Const ResultTopKey As String = "pw01sli00/AF"

    ' グリーンチャンネルのライブページ
    Public Const GreenChannelLive As String = "https://sp.gch.jp/jra"

    Public Function AccessUrl(access As String) As String
        ' For example, AccessUrl(OddsAccess) gives <base>/JRADB/accessO.html.
        Return $"{BaseUrl}/JRADB/{access}"
    End Function
End Module
End Namespace
