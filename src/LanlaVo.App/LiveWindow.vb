''' <summary>ライブ中継を開く窓。</summary>
Friend NotInheritable Class LiveWindow : Inherits Form

    ''' <summary>
    ''' Called for the current heading text when the window is shown and on every timer tick.
    ''' </summary>
    Private ReadOnly _heading As Func(Of String)

    Public Event LogMessage As EventHandler(Of String)

    Public Sub New(heading As Func(Of String))
        _heading = heading
        Text = "ライブ中継 - グリーンチャンネル"
        Theme.StyleForm(Me)
        Size = New Size(1000, 680)
        MinimumSize = New Size(420, 300)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(_panel)
        ' Forwards the panel's log messages with this window as the sender.
        AddHandler _panel.LogMessage, Sub(s, msg) RaiseEvent LogMessage(Me, msg)

        '見出しは開いている間ずっと1秒ごとに現在のを追う
        AddHandler _timer.Tick, Sub() _panel.SetHeading(_heading())
        ' The heading is set as soon as the window appears, so it is not blank until the first
        ' tick.
        AddHandler Shown, Sub()
                              _panel.SetHeading(_heading())
                              _panel.ShowLive()
                              _timer.Start()
                          End Sub
        ' The timer is stopped and disposed on close so that Tick no longer calls into the panel
        ' after the window has closed.
        AddHandler FormClosed, Sub()
                                   _timer.Stop()
                                   _timer.Dispose()
                                   '閉じるときは放送を止める
                                   _panel.ShowWaiting("")
                               End Sub
    End Sub
End Class
