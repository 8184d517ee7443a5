Partial Class LiveWindow

    Private ReadOnly _panel As New LivePanel With {.Standalone = True, .Dock = DockStyle.Fill}
    Private ReadOnly _timer As New Timer With {.Interval = 1000}
End Class
