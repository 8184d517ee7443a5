' Holds the product's name, seller, support contact and web page as fixed text constants for use
' within this assembly.
Option Explicit On
Option Infer Off
Option Strict On

''' <summary>
''' 販売元・サポート・公開ページなどの製品情報です。
''' </summary>
Friend Module ProductInfo
    ''' <summary>
    ''' Callers compile these constant values into their own code, so a change takes effect only
    ''' after rebuilding.
    ''' </summary>
    Friend Const ProductName As String = "ZalriVan Horse"
    Friend Const Seller As String = "株式会社サンプル商会"
    Friend Const SupportEmail As String = "support@zalrivan.example"
    Friend Const HomePageUrl As String = "https://zalrivan.example/horse/"
End Module
