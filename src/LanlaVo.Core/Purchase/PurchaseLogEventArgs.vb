Namespace Purchase
    ''' <summary>
    ''' 購入処理の動作ログを通知するイベントの引数
    ''' </summary>
    Public NotInheritable Class PurchaseLogEventArgs
        Inherits EventArgs

        ''' <summary>ログ発生時刻</summary>
        Public Property Time As DateTime

        ''' <summary>購入処理の報告内容（長文可）</summary>
        Public Property Message As String = ""

        ''' <summary>エラー表示として扱うか</summary>
        Public Property IsError As Boolean
    End Class
End Namespace
