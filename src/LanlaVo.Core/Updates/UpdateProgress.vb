' Holds one step of update progress, pairing a stage with bytes done and total bytes, all set once
' by the constructor.
Namespace Updates

''' <summary>更新の進みの一目盛。バイトが分かるとき Done/Total で埋まる。</summary>
Public Structure UpdateProgress
    Public Sub New(s As UpdateStage, done As Long, total As Long)
        Stage = s : DoneBytes = done : TotalBytes = total
    End Sub
    Public ReadOnly Property Stage As UpdateStage
    Public ReadOnly Property DoneBytes As Long
    Public ReadOnly Property TotalBytes As Long
End Structure

End Namespace
