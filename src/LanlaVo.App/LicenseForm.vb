' Shows the current license state and lets the user type a key and check it again against the
' license server. The constructor builds the layout and then calls ShowState, which renders
' whatever decision LicenseManager.Current already holds. The check button, or Enter in the key
' box, runs CheckAsync. CheckAsync normalizes the key and stores it in the shared settings, awaits
' LicenseManager.CheckAsync (which replaces Current), saves the settings, and then redraws. In
' startup mode an allowed decision closes the dialog with OK; every other way of closing it gives
' Cancel, which EnsureAtStartup treats as a reason not to start.
Imports System.ComponentModel
Imports LanlaVo.Core.Infrastructure
Imports LanlaVo.Core.Licensing
Imports LanlaVo.Core.Settings

''' <summary>ライセンス確認画面。</summary>
Friend NotInheritable Class LicenseForm : Inherits Form

    ''' <summary>
    ''' The caller's settings object: CheckAsync writes the normalized key into it and saves it, so
    ''' the entered key persists even when the check is denied.
    ''' </summary>
    Private ReadOnly _settings As AppSettings
    ''' <summary>
    ''' True when the dialog is shown by the startup check. It then centers on the screen, labels
    ''' the close button as exit, and closes itself with OK after a successful check.
    ''' </summary>
    Private ReadOnly _startup As Boolean
    ''' <summary>
    ''' Re-entrancy guard, so that a second click or Enter press while a check is still running is
    ''' ignored.
    ''' </summary>
    Private _checking As Boolean

    ''' <param name="startup">True で初回起動チェック(起動をここで止めるか決める)。</param>
    Public Sub New(settings As AppSettings, startup As Boolean)
        _settings = settings
        _startup = startup
        Text = $"ライセンス - {"ZalriVan Horse"}"
        Theme.StyleForm(Me)
        Size = New Size(620, 470)
        MinimumSize = Size
        ' The startup check shows the dialog before any main form exists, so there is no parent to
        ' center on.
        StartPosition = If(startup, FormStartPosition.CenterScreen, FormStartPosition.CenterParent)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        Dim body As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False, .Padding = New Padding(20, 16, 20, 10)
        }

        _state.AutoSize = True
        ' A width limit of 560 with height 0 makes the AutoSize label wrap inside the body's 20 px
        ' side padding and grow downward as needed.
        _state.MaximumSize = New Size(560, 0)
        _state.Font = Theme.HeadingFont
        _state.Margin = New Padding(0, 0, 0, 6)
        _message.AutoSize = True
        _message.MaximumSize = New Size(560, 0)
        _message.ForeColor = Theme.AmberColor
        _message.Margin = New Padding(0, 0, 0, 10)
        body.Controls.Add(_state)
        body.Controls.Add(_message)

        body.Controls.Add(New Label With {
            .AutoSize = True, .MaximumSize = New Size(560, 0),
            .ForeColor = Theme.TextColor, .Margin = New Padding(0, 0, 0, 10),
            .Text = "初めて起動したPCは、30日間無料でお試しいただけます。" &
                    "続けてお使いいただくには、お申込み（年 9,800円・税込）が必要です。" &
                    "クレジットカードでのお支払いは、すぐにライセンスキーが出ます。" &
                    "お振込みは、確認ができしだいキーをメールでお送りします。" &
                    "届いたキーを下に入れて「確認する」を押してください。" &
                    "1つのキーは1台のPCでお使いいただけます。"
        })

        body.Controls.Add(New Label With {
            .Text = "ライセンスキー", .AutoSize = True, .ForeColor = Theme.DimColor,
            .Margin = New Padding(0, 4, 0, 2)
        })
        Theme.StyleTextBox(_keyBox)
        _keyBox.Width = 360
        _keyBox.Font = Theme.MonoFontBold
        ' Typed letters become uppercase to match the key format; NormalizeKey still runs on the
        ' text before each check.
        _keyBox.CharacterCasing = CharacterCasing.Upper
        ' Prefilled with the saved key, so checking again needs only a click.
        _keyBox.Text = settings.License.Key
        _keyBox.SetPlaceholder("OEH-XXXX-XXXX-XXXX-XXXX")
        body.Controls.Add(_keyBox)

        _checkButton.Text = "確認する"
        _checkButton.AutoSize = True
        _checkButton.MinimumSize = New Size(120, 34)
        _checkButton.Margin = New Padding(0, 8, 0, 0)
        Theme.StyleButton(_checkButton, Theme.AccentColor)
        ' The handler awaits CheckAsync, so the UI stays responsive while the server call runs.
        AddHandler _checkButton.Click, Async Sub(s, e) Await CheckAsync()
        body.Controls.Add(_checkButton)

        body.Controls.Add(New Label With {
            .AutoSize = True, .MaximumSize = New Size(560, 0),
            .ForeColor = Theme.DimColor,
            .Margin = New Padding(0, 12, 0, 0),
            .Text = $"PCを替えるときや、キーが届かないときは {"support@vendor.example"} へご連絡ください。"
        })

        Dim bar As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom, .Height = 52, .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(12, 8, 12, 8), .BackColor = Theme.PanelColor
        }
        ' In startup mode this button ends the app, because EnsureAtStartup returns False on any
        ' result other than OK.
        Dim closeButton As New Button With {
            .Text = If(startup, "終了する", "閉じる"), .AutoSize = True, .MinimumSize = New Size(100, 34)
        }
        Theme.StyleButton(closeButton, Nothing)
        AddHandler closeButton.Click, Sub()
                                          ' An explicit Cancel makes sure this close can never
                                          ' read as OK to ShowDialog.
                                          DialogResult = DialogResult.Cancel
                                          Close()
                                      End Sub

        Dim subscribeButton As New Button With {
            .Text = "お申込みのページを開く", .AutoSize = True, .MinimumSize = New Size(170, 34),
            .Margin = New Padding(8, 0, 0, 0)
        }
        Theme.StyleButton(subscribeButton, Nothing)
        AddHandler subscribeButton.Click, Sub() OpenUrl("https://vendor.example/app/subscribe.html")
        ' RightToLeft flow places the close button at the far right and the subscribe button to
        ' its left.
        bar.Controls.AddRange(New Control() {closeButton, subscribeButton})

        Controls.Add(body)
        ' The bottom-docked bar is added after the fill panel so it claims its 52 px first and the
        ' body fills only the space above it.
        Controls.Add(bar)
        ' Pressing Enter anywhere in the form, including in the key box, runs the check.
        AcceptButton = _checkButton

        ShowState()
    End Sub

    ''' <summary>
    ''' Picks the heading and its color from LicenseManager.Current. With no decision yet, it shows
    ''' dim "not checked" text and clears the message. When allowed, it shows StatusText, in amber
    ''' if 14 or fewer days remain and otherwise in the accent color. When denied, the text is red,
    ''' and the expired-trial wording is used only when IsTrial is set and Status is "expired". In
    ''' the other cases the server's message is shown under the heading.
    ''' </summary>
    Private Sub ShowState()
        Dim decision = LicenseManager.Current
        ' A single server-clock reading is used so the status text and the near-expiry color are
        ' judged at the same instant.
        Dim nowJst = (New ServerClock()).Now
        If decision Is Nothing Then
            _state.Text = "まだ確認していません"
            _state.ForeColor = Theme.DimColor
            _message.Text = ""
            Return
        End If

        If decision.Allowed Then
            _state.Text = LicenseManager.StatusText(nowJst)
            _state.ForeColor = If(LicenseManager.IsNearExpiry(nowJst), Theme.AmberColor, Theme.AccentColor)
        Else
            _state.Text = If(decision.IsTrial AndAlso decision.Status = "expired",
                             "無料のお試しの期間が終わりました",
                             "このPCでは、まだお使いいただけません")
            _state.ForeColor = Theme.RedColor
        End If
        _message.Text = decision.Message
    End Sub

    ''' <summary>
    ''' If the shell cannot open the address (Win32Exception), the address is shown in a message box
    ''' so the user can still reach it.
    ''' </summary>
    Private Sub OpenUrl(url As String)
        Try
            ShellOpen(url)
        Catch ex As System.ComponentModel.Win32Exception
            MessageBox.Show(Me, $"ブラウザを開けませんでした。{Environment.NewLine}{url}",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The key is written into settings before the check because LicenseManager.CheckAsync reads
    ''' settings.License.Key. The settings are saved after every completed check, whatever the
    ''' outcome.
    ''' </summary>
    Private Async Function CheckAsync() As Task
        If _checking Then Return
        _checking = True
        _checkButton.Enabled = False
        _message.Text = "確かめています…"
        Dim decision As LicenseDecision
        Try
            _settings.License.Key = LicenseClient.NormalizeKey(_keyBox.Text)
            decision = Await LicenseManager.CheckAsync(_settings, Threading.CancellationToken.None)
            SettingsStore.Save(_settings, Nothing)
            ' The dialog may have been closed while the check was awaited; touching its controls
            ' after disposal would throw.
            If IsDisposed Then Return
            ShowState()
            ' Outside startup mode the dialog stays open so the user can see the new state.
            If decision.Allowed AndAlso _startup Then
                DialogResult = DialogResult.OK
                Close()
            End If
        Finally
            ' Runs even if the check or the save throws, so the guard is always released and the
            ' button re-enabled unless the form is already gone.
            _checking = False
            If Not IsDisposed Then _checkButton.Enabled = True
        End Try
    End Function
End Class
