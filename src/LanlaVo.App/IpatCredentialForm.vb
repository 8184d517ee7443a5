' Shows a modal dialog for editing the four login values held by an IpatCredentialStore. The
' constructor builds a two-column table, loads any saved record into _existing and the ID boxes,
' and enables deletion according to the store. SaveCredentials fills blank secret boxes from
' _existing, checks the values with IpatCredentials.Validate, then writes through the store.
' DeleteCredentials asks for confirmation before deleting. Both paths show store errors in the red
' label and keep the dialog open, closing with DialogResult.OK only on success.
Imports LanlaVo.Core.Voting

Friend NotInheritable Class IpatCredentialForm
    Inherits Form

    Private ReadOnly _store As IpatCredentialStore
    Private ReadOnly _inetId As New TextBox()
    Private ReadOnly _subscriberNo As New TextBox()
    Private ReadOnly _pin As New TextBox()
    Private ReadOnly _parsNo As New TextBox()
    Private ReadOnly _show As New CheckBox()
    Private ReadOnly _error As New Label()

    ''' <summary>
    ''' Nothing when Load returns Nothing or throws a CryptographicException; SaveCredentials falls
    ''' back to it for secret boxes left blank.
    ''' </summary>
    Private ReadOnly _existing As IpatCredentials

    Public Sub New(store As IpatCredentialStore)
        _store = store
        Text = "即PAT のログイン情報"
        StyleForm(Me)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 470)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .Padding = New Padding(18, 14, 18, 8)
        }
        With layout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' Running row index; AddField takes it ByRef and advances it, so fields stack down the
            ' table in call order.
            Dim row = 0
            Dim intro As New Label() With {
                .Text = "即PAT のログインに使う4つの番号を保存すると、馬券を買うとき・購入限度額を読むときに、自動でログインします。",
                .AutoSize = True,
                .MaximumSize = New Size(520, 0),
                .ForeColor = Theme.TextColor,
                .Margin = New Padding(0, 0, 0, 12)
            }
            .Controls.Add(intro, 0, row)
            .SetColumnSpan(intro, 2)
            row += 1

            AddField(layout, row, "INET-ID", _inetId, maxLength:=16, secret:=False)
            AddField(layout, row, "加入者番号", _subscriberNo, maxLength:=16, secret:=False)
            AddField(layout, row, "暗証番号", _pin, maxLength:=8, secret:=True)
            AddField(layout, row, "P-ARS番号", _parsNo, maxLength:=8, secret:=True)

            _show.Text = "暗証番号・P-ARS番号を表示する"
            _show.AutoSize = True
            _show.ForeColor = DimColor
            ' The check box masks or unmasks only the two secret boxes; the ID boxes are created
            ' unmasked.
            AddHandler _show.CheckedChanged,
                Sub()
                    _pin.UseSystemPasswordChar = Not _show.Checked
                    _parsNo.UseSystemPasswordChar = Not _show.Checked
                End Sub
            .Controls.Add(_show, 1, row)
            row += 1

            Dim note As New Label() With {
                .Text = "・このPCの、このWindowsユーザーだけが読める形で暗号化して保存します（別のPCや別のユーザーでは読めません）。" & Environment.NewLine &
                        "・入れるのは、即PAT のログインの画面（https://www.ipat.jra.go.jp/）だけです。" &
                        "ほかのページ・ほかのサイトには入れません。" & Environment.NewLine &
                        "・保存すると、このWindowsユーザーでこのアプリを使える人は、番号を知らなくても馬券を購入できるようになります。" & Environment.NewLine &
                        "・「即PATで購入する」を押すと、確認のあと、実際に投票します" &
                        "（設定の「動作確認モード」を入れると、確定の OK を押しません）。" & Environment.NewLine &
                        "・自動のログインに失敗したときは、自動ではやり直しません（続けて失敗すると、JRA 側でロックされることがあるため）。",
                .AutoSize = True,
                .MaximumSize = New Size(520, 0),
                .ForeColor = DimColor,
                .Font = Theme.SmallFont,
                .Margin = New Padding(0, 10, 0, 6)
            }
            .Controls.Add(note, 0, row)
            .SetColumnSpan(note, 2)
            row += 1

            _error.AutoSize = True
            _error.ForeColor = RedColor
            _error.MaximumSize = New Size(520, 0)
            .Controls.Add(_error, 0, row)
            .SetColumnSpan(_error, 2)
        End With

        Dim buttons As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 50,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(12, 8, 12, 8),
            .BackColor = PanelColor
        }
        Dim save As New Button() With {.Text = "保存", .AutoSize = True, .MinimumSize = New Size(90, 32)}
        ' Cancel closes through its own DialogResult, while save and delete set DialogResult only
        ' after the store call succeeds.
        Dim cancel As New Button() With {.Text = "キャンセル", .AutoSize = True, .MinimumSize = New Size(90, 32), .Margin = New Padding(8, 0, 0, 0), .DialogResult = DialogResult.Cancel}
        Dim delete As New Button() With {.Text = "保存した情報を消す", .AutoSize = True, .MinimumSize = New Size(140, 32), .Margin = New Padding(8, 0, 0, 0)}
        StyleButton(save, Theme.AccentColor)
        StyleButton(cancel)
        StyleButton(delete)
        AddHandler save.Click, Sub() SaveCredentials()
        AddHandler delete.Click, Sub() DeleteCredentials()
        buttons.Controls.AddRange({save, cancel, delete})
        AcceptButton = save
        CancelButton = cancel

        Controls.Add(layout)
        Controls.Add(buttons)

        ' Only a CryptographicException is caught, so the form opens empty with a message and the
        ' user can re-enter and overwrite; other exceptions from Load leave the constructor.
        Try
            _existing = _store.Load()
        Catch ex As Security.Cryptography.CryptographicException
            _error.Text = "保存した情報を読めませんでした（別のユーザーで保存したか、壊れています）。入れ直してください。"
        End Try
        If _existing IsNot Nothing Then
            _inetId.Text = _existing.InetId
            _subscriberNo.Text = _existing.SubscriberNo
            ' Stored secrets are never written back into the boxes; the placeholder tells the user
            ' that a blank box keeps the saved value.
            _pin.SetPlaceholder("変えないときは空のまま")
            _parsNo.SetPlaceholder("変えないときは空のまま")
        End If
        ' Based on Exists rather than _existing, so a stored record that failed to decrypt can
        ' still be deleted.
        delete.Enabled = _store.Exists()
    End Sub

    ''' <summary>
    ''' Puts the label in column 0 and the box in column 1 of the current row, then increments row;
    ''' the IME is disabled so typed characters go straight into the box.
    ''' </summary>
    Private Shared Sub AddField(layout As TableLayoutPanel, ByRef row As Integer, labelText As String, box As TextBox, maxLength As Integer, secret As Boolean)
        layout.Controls.Add(New Label() With {.Text = labelText, .AutoSize = True, .ForeColor = Theme.TextColor, .Margin = New Padding(0, 6, 0, 0)}, 0, row)
        box.Width = 220
        box.MaxLength = maxLength
        box.UseSystemPasswordChar = secret
        box.ImeMode = ImeMode.Disable
        StyleTextBox(box)
        layout.Controls.Add(box, 1, row)
        row += 1
    End Sub

    Private Sub SaveCredentials()
        ' Trimming comes before the fallback, so a whitespace-only box counts as blank and keeps
        ' the saved value.
        Dim pin = _pin.Text.Trim()
        Dim parsNo = _parsNo.Text.Trim()
        If pin = "" AndAlso _existing IsNot Nothing Then pin = _existing.Pin
        If parsNo = "" AndAlso _existing IsNot Nothing Then parsNo = _existing.ParsNo

        ' Receives the untrimmed ID texts but the resolved secrets; any non-Nothing result is
        ' shown and the save stops. For example, with a saved PIN and an empty PIN box, the saved
        ' PIN is validated and saved again.
        Dim message = IpatCredentials.Validate(_inetId.Text, _subscriberNo.Text, pin, parsNo)
        If message IsNot Nothing Then
            _error.Text = message
            Return
        End If

        ' Crypto, I/O and access errors leave the dialog open for another try; any other exception
        ' propagates.
        Try
            _store.Save(New IpatCredentials() With {
                .InetId = _inetId.Text.Trim(),
                .SubscriberNo = _subscriberNo.Text.Trim(),
                .Pin = pin,
                .ParsNo = parsNo
            })
        Catch ex As Exception When TypeOf ex Is Security.Cryptography.CryptographicException OrElse
                               TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            _error.Text = $"保存できませんでした: {ex.Message}"
            Return
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub DeleteCredentials()
        ' Any answer other than Yes leaves the store unchanged.
        If MessageBox.Show(Me, "保存した即PAT のログイン情報を消しますか？（消すと、自動ではログインしなくなり、このアプリから購入できなくなります）", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            _store.Delete()
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            _error.Text = $"消せませんでした: {ex.Message}"
            Return
        End Try
        ' Deletion also returns OK, so the caller gets the same result after either change.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
