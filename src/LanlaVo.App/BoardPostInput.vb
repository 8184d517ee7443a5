Imports LanlaVo.Core.Strategies

''' <summary>
''' 掲示板への投稿内容を集めたもの。
''' </summary>
Friend NotInheritable Class BoardPostInput

    ''' <summary>題名</summary>
    Public Property Title As String = ""

    ''' <summary>説明</summary>
    Public Property Description As String = ""

    ''' <summary>掲示板に出すなら True。</summary>
    Public Property IsPublic As Boolean = True

    ''' <summary>買い方</summary>
    Public Property Strategy As PurchaseStrategy

End Class
