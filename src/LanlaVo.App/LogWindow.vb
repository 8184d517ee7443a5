''' <summary>
''' ログ表示用ウィンドウ。開いたままにしておけば、Append で追記される新規行が即座に反映される。
''' </summary>
Friend NotInheritable Class LogWindow
    Inherits Form

    ''' <summary>
    ''' Character cap for the box; once the text exceeds it, Append keeps only the last 150000
    ''' characters, so 300001 characters shrink to 150000 before the new line is added.
    ''' </summary>
    Private Const MaxTextLength As Integer = 300000
    Private ReadOnly _box As TextBox

    Public Sub New(lines As IEnumerable(Of String), openFolder As Action)
        Text = "ログ"
        Theme.StyleForm(Me)
        Size = New Size(960, 600)
        MinimumSize = New Size(480, 300)
        StartPosition = FormStartPosition.CenterScreen

        _box = New TextBox With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .WordWrap = True
        }
        Theme.StyleTextBox(_box)
        _box.Font = Theme.UiFont
        _box.BorderStyle = BorderStyle.None
        ' The trailing newline lets the first Append start on its own line, since Append only adds
        ' a newline after each line.
        _box.Text = String.Join(Environment.NewLine, lines) & Environment.NewLine

        Dim bottomBar = New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 50,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(12, 8, 12, 8),
            .BackColor = Theme.PanelColor
        }

        Dim closeButton = New Button With {
            .Text = "閉じる",
            .AutoSize = True,
            .MinimumSize = New Size(100, 32)
        }
        Theme.StyleButton(closeButton)
        AddHandler closeButton.Click, Sub(s, e) Close()

        Dim folderButton = New Button With {
            .Text = "フォルダを開く",
            .AutoSize = True,
            .MinimumSize = New Size(130, 32),
            .Margin = New Padding(8, 0, 0, 0)
        }
        Theme.StyleButton(folderButton)
        ' With a null openFolder, this button does nothing.
        AddHandler folderButton.Click, Sub(s, e) openFolder?.Invoke()

        ' The bar flows right to left, so the close button sits rightmost and the folder button to
        ' its left.
        bottomBar.Controls.AddRange({closeButton, folderButton})

        Dim contentPanel = New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(12, 10, 4, 10),
            .BackColor = Theme.PanelColor
        }
        contentPanel.Controls.Add(_box)

        Controls.Add(contentPanel)
        Controls.Add(bottomBar)

        ' Pressing Escape triggers the close button.
        CancelButton = closeButton

        ' The box is scrolled to its end only once the form is shown, so the newest lines are
        ' visible on open.
        AddHandler Shown,
            Sub(s, e)
                Theme.UseDarkScrollbars(_box)
                ScrollToEnd()
            End Sub
    End Sub

    Public Sub Append(line As String)
        ' The length is checked before appending, so the text can briefly exceed the cap by one
        ' line.
        If _box.TextLength > MaxTextLength Then
            ' 溢れる分は古い行を捨てる(描画コストも上限で抑える)
            _box.Text = _box.Text.Substring(_box.TextLength - 150000)
        End If
        _box.AppendText(line & Environment.NewLine)
    End Sub

    Private Sub ScrollToEnd()
        _box.SelectionStart = _box.TextLength
        _box.SelectionLength = 0
        _box.ScrollToCaret()
    End Sub

End Class
