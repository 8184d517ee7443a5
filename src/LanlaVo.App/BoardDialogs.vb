' Builds two modal input dialogs for the community board in the light theme: a single-text prompt,
' and a post/edit form that asks for a strategy, a title, a description and a visibility. Shared
' helpers create the form, the text boxes, the wrapped prompts and a cancel/OK button row, and
' Layout stacks the finished controls top to bottom and sizes the form from them. Each public
' function's OK Click handler checks the input, stores the result in a captured local and only
' then sets DialogResult to OK. ShowDialog therefore returns OK only after the checks pass, and
' cancel or the close box yields Nothing.
Imports LanlaVo.Core
Imports LanlaVo.Core.Strategies

''' <summary>みんなの買い方（ボード）の、作る時のかんたんな入力ダイアログ（ライトテーマ揃え）。</summary>
''' <remarks>
''' 出すのは、シンプルな入口だけ:
'''   ・<see cref="AskText"/> … 1つの文字だけ集める（先頭ニックネームの決定／返信）。
'''   ・<see cref="AskPost"/> … まず買い方を選び（投稿時）、そのあと 名前・説明と「公開 / 非公開」を聞く（投稿・編集）。
''' 「非公開」は、説明だけを見せ、中身は見せない。
''' 買い方の中身は、選んだ（そのまま使える）買い方から送る（変えるときは、削除して投稿し直す）。
''' </remarks>
Friend Module BoardDialogs

    ''' <summary>
    ''' Full-width controls use DialogWidth minus Pad on both sides, so 680 - 24 * 2 = 632 pixels.
    ''' </summary>
    Private Const DialogWidth As Integer = 680
    Private Const Pad As Integer = 24

    ''' <summary>
    ''' Creates a fixed-size dialog with no minimize or maximize box and no taskbar entry, centred
    ''' on its owner and coloured from LightTheme.
    ''' </summary>
    Private Function NewDialog(ByVal title As String) As Form
        Dim d As New Form With {.Text = title,
                                .BackColor = LightTheme.CardColor,
                                .ForeColor = LightTheme.TextColor,
                                .Font = LightTheme.BodyFont,
                                .FormBorderStyle = FormBorderStyle.FixedDialog,
                                .MaximizeBox = False,
                                .MinimizeBox = False,
                                .ShowInTaskbar = False,
                                .StartPosition = FormStartPosition.CenterParent}
        ' With AutoScaleMode None the form does not rescale its children for font or DPI, so the
        ' pixel sizes computed in this module stay exactly as set.
        d.AutoScaleMode = AutoScaleMode.None
        ' The form keeps its default icon when the theme supplies none.
        If Theme.AppIcon IsNot Nothing Then d.Icon = Theme.AppIcon
        Return d
    End Function

    Private Function NewText(ByVal maxLength As Integer, ByVal multiline As Boolean,
                             ByVal initial As String) As TextBox
        Dim t As New TextBox With {.BorderStyle = BorderStyle.None,
                                   .Font = LightTheme.BodyFont,
                                   .ForeColor = LightTheme.TextColor,
                                   .MaxLength = maxLength,
                                   .Multiline = multiline}
        If multiline Then
            t.AcceptsReturn = True
            t.ScrollBars = ScrollBars.Vertical
            ' Turns every line break into CRLF, which a multiline TextBox needs in order to show a
            ' break. Collapsing CRLF first stops it from doubling: "a\r\nb\nc" becomes "a\nb\nc"
            ' and then "a\r\nb\r\nc", while a single pass would give "a\r\r\nb". A Nothing initial
            ' becomes an empty box.
            t.Text = (If(initial, "")).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        Else
            t.Text = If(initial, "")
        End If
        Return t
    End Function

    ''' <summary>
    ''' An omitted color arrives as Color.Empty, so the IsEmpty test picks BodyColor. An omitted
    ''' font falls back to BodyFont.
    ''' </summary>
    Private Function NewPrompt(ByVal text As String, ByVal width As Integer,
                               Optional ByVal font As Font = Nothing,
                               Optional ByVal color As Color = Nothing) As WrapLabel
        Return New WrapLabel With {.Font = If(font, LightTheme.BodyFont),
                                   .ForeColor = If(color.IsEmpty, LightTheme.BodyColor, color),
                                   .Width = width, .Text = text, .LineRatio = 1.5F}
    End Function

    ''' <summary>やめる／OK の並び（FlowLayoutPanel）。戻り値は入れ物。ok には OK ボタンが入る。</summary>
    Private Function ButtonRow(ByVal f As Form, ByVal okText As String,
                               ByRef ok As LightButton) As Control
        Dim bh As Integer = StrategyForm.ButtonHeight(9)
        ' RightToLeft flow puts the first control added (cancel) at the right edge and OK to its
        ' left, and OK's 10-pixel right margin separates the two.
        Dim row As New FlowLayoutPanel With {.Height = bh, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
        Dim cancel As New LightButton(LightButtonKind.Secondary) With {.FitPadding = 22, .Text = "やめる", .Height = bh,
                                         .Margin = New Padding(0), .DialogResult = DialogResult.Cancel}
        ' OK has no DialogResult, so clicking it leaves the form open until the caller's Click
        ' handler sets f.DialogResult.
        ok = New LightButton(LightButtonKind.Primary) With {.FitPadding = 26, .Text = okText, .Height = bh,
                                    .Margin = New Padding(0, 0, 10, 0)}
        row.Controls.AddRange({cancel, ok})
        ' Making cancel the form's CancelButton lets Esc close the dialog with
        ' DialogResult.Cancel.
        f.CancelButton = cancel
        Return row
    End Function

    ''' <summary>
    ''' Places the parts in order at x = Pad, each directly below the previous one; vertical spacing
    ''' comes only from the Gap controls in the list.
    ''' </summary>
    Private Sub Layout(ByVal f As Form, ByVal parts As IEnumerable(Of Control))
        Dim y As Integer = Pad
        For Each p As Control In parts
            p.Location = New Point(Pad, y)
            ' Controls still at width 0, and every FlowLayoutPanel such as the button row, are
            ' stretched to the 632-pixel content width.
            If p.Width = 0 OrElse TypeOf p Is FlowLayoutPanel Then p.Width = DialogWidth - Pad * 2
            f.Controls.Add(p)
            y += p.Height
        Next
        ' The client height is the running y plus a bottom Pad; for parts 40 and 30 high, y ends
        ' at 24 + 70 = 94 and the client height is 118.
        f.ClientSize = New Size(DialogWidth, y + Pad)
    End Sub

    ''' <summary>1つの文字だけを聞く（先頭のニックネームの決定、返信）。決定なら本文／キャンセルなら Nothing。</summary>
    ''' <param name="multiline">True=複数行（返信の本文など）。</param>
    Public Function AskText(ByVal owner As IWin32Window, ByVal title As String,
                            ByVal prompt As String, ByVal initial As String,
                            ByVal maxLength As Integer, ByVal multiline As Boolean,
                            ByVal okText As String) As String
        Using f As Form = NewDialog(title)
            Dim w As Integer = DialogWidth - Pad * 2
            Dim inputBox As TextBox = NewText(maxLength, multiline, initial)
            ' For multiline input the field is fixed at 150 pixels high; single-line input keeps
            ' LightField's own height.
            Dim inputField As New LightField(inputBox, multiline, Nothing, Nothing, True) With {.Width = w}
            If multiline Then inputField.Height = 150
            Dim counter As New Label With {.AutoSize = False, .Width = w,
                                           .Height = StrategyForm.LineHeight(LightTheme.TinyFont) + 4,
                                           .Font = LightTheme.TinyFont, .ForeColor = LightTheme.FaintColor,
                                           .TextAlign = ContentAlignment.MiddleRight, .UseMnemonic = False}
            ' The counter shows the untrimmed length against maxLength; refresh runs once now and
            ' again on every TextChanged.
            Dim refresh = Sub()
                              counter.Text = $"{inputBox.TextLength} / {maxLength} 文字"
                          End Sub
            AddHandler inputBox.TextChanged, Sub() refresh()
            refresh()
            Dim ok As LightButton = Nothing
            Dim okRow As Control = ButtonRow(f, okText, ok)
            ' The accepted text is stored here by the Click handler and stays Nothing unless the
            ' check passes.
            Dim href As String = Nothing
            AddHandler ok.Click, Sub()
                                     ' Whitespace-only input is rejected, and the value returned
                                     ' is the trimmed text, not the raw box contents.
                                     Dim s As String = inputBox.Text.Trim()
                                     If s = "" Then
                                         MessageBox.Show(f, "入れてください。", title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                         inputBox.Focus()
                                         Return
                                     End If
                                     href = s
                                     ' Setting DialogResult on the modal form closes it, so
                                     ' ShowDialog below returns OK.
                                     f.DialogResult = DialogResult.OK
                                 End Sub
            ' Enter submits only single-line input; in multiline mode AcceptsReturn lets Enter
            ' insert a new line instead.
            If Not multiline Then f.AcceptButton = ok
            Layout(f, {NewPrompt(prompt, w), StrategyForm.Gap(12),
                       inputField, counter, StrategyForm.Gap(12), okRow})
            ' Selecting all on Shown lets typing replace the initial text straight away.
            AddHandler f.Shown, Sub()
                                    inputBox.Focus()
                                    inputBox.SelectAll()
                                End Sub
            Return If(f.ShowDialog(owner) = DialogResult.OK, href, Nothing)
        End Using
    End Function

    ''' <summary>
    ''' みんなの買い方の投稿を聞く: まず買い方を選び（投稿時。編集時は直す中身）、そのあと名前・説明と「公開 / 非公開」。
    ''' 決定なら入力、キャンセル（やめる・× ）なら Nothing。
    ''' </summary>
    ''' <param name="mine">画面にある、今投稿できる（そのまま使える）買い方の一覧。</param>
    ''' <param name="existing">直すときの今の投稿。新しく投稿するときは Nothing。</param>
    ''' <param name="preselect">最初から選んでおく買い方（編集時は、中身として表示する買い方）。</param>
    Public Function AskPost(ByVal owner As IWin32Window,
                            ByVal mine As List(Of PurchaseStrategy),
                            ByVal existing As BoardPost,
                            ByVal preselect As PurchaseStrategy) As BoardPostInput

        ' Passing an existing post switches the dialog to edit mode, where only title, description
        ' and visibility can change.
        Dim editing As Boolean = (existing IsNot Nothing)
        Dim okText As String = If(editing, "投稿を直す", "みんなの買い方に投稿する")

        ' In edit mode usable stays empty and the combo box is never shown.
        Dim usable As New List(Of PurchaseStrategy)()

        If Not editing Then
            ' Only strategies with no validation errors can be posted; a Nothing list counts as
            ' empty. The combo items are added in this list's order, so SelectedIndex indexes
            ' usable directly.
            usable = If(mine, New List(Of PurchaseStrategy)()).
                    Where(Function(s) StrategyValidator.Validate(s).Count = 0).ToList()
            ' With nothing postable, the user is told so and Nothing is returned without opening
            ' the dialog.
            If usable.Count = 0 Then
                MessageBox.Show(owner,
                                "投稿できる買い方がありません。" & Environment.NewLine &
                                "「自動購入の買い方」の画面で買い方を作って保存してから、投稿してください" &
                                "（そのまま使える買い方だけを投稿できます）。",
                                okText, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return Nothing
            End If
            ' A preselected strategy must match a usable one by FileId; otherwise the function
            ' refuses and returns Nothing.
            If preselect IsNot Nothing AndAlso
               Not usable.Any(Function(s) s.FileId = preselect.FileId) Then
                MessageBox.Show(owner,
                                $"「{preselect.Name}」は、このままでは使えないため、投稿できません。" & Environment.NewLine &
                                "「この買い方を直す」で直してから、投稿してください。",
                                okText, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return Nothing
            End If
        End If

        Using f As Form = NewDialog(okText)
            Dim W As Integer = DialogWidth - Pad * 2
            ' Builds a bold section heading at full width, bottom-aligned so it sits just above
            ' the control it labels.
            Dim caption = Function(t As String) As Control
                              Return New Label With {.Text = t, .Font = LightTheme.BodyBoldFont, .ForeColor = LightTheme.TextColor,
                                                     .AutoSize = False, .Width = W,
                                                     .Height = StrategyForm.LineHeight(LightTheme.BodyBoldFont) + 8,
                                                     .TextAlign = ContentAlignment.BottomLeft, .UseMnemonic = False}
                          End Function

            Dim parts As New List(Of Control)()

            ' まず買い方を選ぶ（投稿時）。編集時は、直す中身の表示のみ。
            Dim stratCombo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList,
                                                 .FlatStyle = FlatStyle.Flat,
                                                 .BackColor = LightTheme.FieldColor, .ForeColor = LightTheme.TextColor,
                                                 .Font = LightTheme.BodyFont, .Width = W}
            ' Room for two small lines; longer summaries end in an ellipsis.
            Dim subLabel As New Label With {.AutoSize = False, .Width = W,
                                            .Height = StrategyForm.LineHeight(LightTheme.SmallFont) * 2 + 6,
                                            .Font = LightTheme.SmallFont, .ForeColor = LightTheme.MutedColor,
                                            .AutoEllipsis = True, .UseMnemonic = False}

            parts.Add(caption("買い方"))
            ' In edit mode only the preselected strategy's name and one-line summary are shown,
            ' with a note that the content is fixed.
            If editing Then
                If preselect IsNot Nothing Then
                    subLabel.Text = $"{preselect.Name}: {StrategyText.OneLine(preselect)}"
                    parts.Add(subLabel)
                End If
                parts.Add(NewPrompt("中身は変えられません（変えるときは、この投稿を削除して、投稿し直してください）。",
                                    W, LightTheme.SmallFont, LightTheme.MutedColor))
            Else
                For Each s As PurchaseStrategy In usable
                    stratCombo.Items.Add($"{s.Name}（{s.Ticket.BetType} {StrategyCatalog.StructureDisplay(s.Ticket.Structure)}・1点{s.AmountYen:#,0}円）")
                Next
                parts.Add(stratCombo)
                parts.Add(StrategyForm.Gap(4))
                parts.Add(subLabel)
            End If

            ' 名前・説明（投稿時は、選んだ買い方の名前・説明の下書きから入る）
            Dim titleBox As TextBox = NewText(40, False, If(editing, existing.Title, ""))
            Dim titleField As New LightField(titleBox, False, Nothing, Nothing, True) With {.Width = W}
            Dim descriptionBox As TextBox = NewText(1000, True, If(editing, existing.Description, ""))
            descriptionBox.SetPlaceholder("どんな考えの買い方か・ねらい・使うときの注意など")
            Dim descriptionField As New LightField(descriptionBox, True, Nothing, Nothing, True) With {.Width = W, .Height = 170}
            Dim counter As New Label With {.AutoSize = False, .Width = W,
                                           .Height = StrategyForm.LineHeight(LightTheme.TinyFont) + 4,
                                           .Font = LightTheme.TinyFont, .ForeColor = LightTheme.FaintColor,
                                           .TextAlign = ContentAlignment.MiddleRight, .UseMnemonic = False}
            AddHandler descriptionBox.TextChanged, Sub()
                                                       counter.Text = $"{descriptionBox.TextLength} / {1000} 文字"
                                                   End Sub
            counter.Text = $"{descriptionBox.TextLength} / {1000} 文字"
            parts.AddRange({StrategyForm.Gap(10), caption($"名前（{40}文字まで）"), titleField,
                            StrategyForm.Gap(10), caption("説明（公開でも非公開でも、だれにでも見えます）"),
                            descriptionField, counter})

            ' 公開 / 非公開（ひとつのパネルにまとめる）
            Dim publicRadio As New RadioButton With {.Text = "公開 ― 説明と中身を見せる（だれでも中身を見て、取り込めます）",
                                                     .AutoSize = False, .Width = W,
                                                     .Height = StrategyForm.LineHeight(LightTheme.BodyFont) + 12,
                                                     .Font = LightTheme.BodyFont, .ForeColor = LightTheme.TextColor,
                                                     .UseMnemonic = False}
            Dim privateRadio As New RadioButton With {.Text = "非公開 ― 説明だけを見せる（中身は見せません。ほかの人は取り込めません）",
                                                      .AutoSize = False, .Width = W, .Height = publicRadio.Height,
                                                      .Font = LightTheme.BodyFont, .ForeColor = LightTheme.TextColor,
                                                      .UseMnemonic = False}
            ' Putting both radio buttons in one panel makes them a single mutually exclusive
            ' group.
            Dim visBox As New Panel With {.Width = W, .Height = publicRadio.Height * 2}
            publicRadio.Location = New Point(0, 0)
            privateRadio.Location = New Point(0, publicRadio.Height)
            visBox.Controls.AddRange({publicRadio, privateRadio})
            ' New posts default to public; an edited post keeps its current visibility.
            publicRadio.Checked = If(editing, existing.IsPublic, True)
            privateRadio.Checked = editing AndAlso Not existing.IsPublic
            parts.AddRange({StrategyForm.Gap(6), caption("見せ方"), visBox})

            ' このアプリで送るもの
            Dim note As WrapLabel = NewPrompt("送るのは、買い方の中身・名前・説明だけです（OFF / テスト / ON と、AI に書いたもとの文章は送りません）。" &
                                              "ほかの人には、投稿した人としてニックネームが見えます。" &
                                              "取り込んだ人の買い方は OFF で始まり、その人が確かめてから使います。",
                                              W, LightTheme.TinyFont, LightTheme.MutedColor)
            Dim okBtn As LightButton = Nothing
            Dim okRow As Control = ButtonRow(f, If(editing, "直す", "投稿する"), okBtn)
            parts.AddRange({StrategyForm.Gap(10), note, StrategyForm.Gap(16), okRow})

            ' 買い方を選び直したときは、名前・説明の欄を下書きで入れ替える。
            ' ただし、手で直した欄には触れない（最後の下書きと同じときだけ入れ替える）。
            Dim autoTitle As String = ""
            Dim autoDesc As String = ""

            AddHandler stratCombo.SelectedIndexChanged,
                Sub()
                    If stratCombo.SelectedIndex < 0 Then Return
                    Dim s As PurchaseStrategy = usable(stratCombo.SelectedIndex)
                    subLabel.Text = StrategyText.OneLine(s)
                    ' Drafts are clipped to the field limits because MaxLength does not restrict
                    ' text assigned in code.
                    Dim d2 As String = Clip(s.Name, 40)
                    Dim s2 As String = Clip(s.Summary.Trim(), 1000)
                    If titleBox.Text = autoTitle Then titleBox.Text = d2
                    If descriptionBox.Text = autoDesc Then descriptionBox.Text = s2
                    autoTitle = d2
                    autoDesc = s2
                End Sub
            If Not editing Then
                ' With no preselect, or if FindIndex returns -1, Math.Max selects the first entry.
                Dim pre As Integer = If(preselect Is Nothing, 0,
                                        Math.Max(0, usable.FindIndex(Function(s) s.FileId = preselect.FileId)))
                ' Assigning SelectedIndex fires the handler added above, which fills the summary
                ' line and the first drafts. For this reason it must come after the AddHandler.
                stratCombo.SelectedIndex = pre
            End If

            Dim result As BoardPostInput = Nothing

            ' Checks run in order (title, then description, then a selected strategy), and only
            ' the first failing one is reported.
            AddHandler okBtn.Click,
                Sub()
                    Dim t As String = titleBox.Text.Trim()
                    Dim d As String = descriptionBox.Text.Trim()
                    Dim err As String = ""
                    If t = "" Then
                        err = "名前を入れてください。"
                    ElseIf d = "" Then
                        err = "説明を入れてください（非公開のときは、説明だけがほかの人に見えます）。"
                    ElseIf Not editing AndAlso stratCombo.SelectedIndex < 0 Then
                        err = "投稿する買い方を選んでください。"
                    End If
                    ' On an error the handler returns and the dialog stays open with result still
                    ' Nothing.
                    If err <> "" Then MessageBox.Show(f, err, okText, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return

                    Dim isPublic As Boolean = publicRadio.Checked
                    ' Edit results carry no Strategy, since a post's content cannot be changed
                    ' here.
                    If editing Then
                        result = New BoardPostInput With {.Title = t, .Description = d, .IsPublic = isPublic}
                    Else
                        Dim s As PurchaseStrategy = usable(stratCombo.SelectedIndex)
                        ' New posts need an explicit Yes on a confirmation that spells out what
                        ' the chosen visibility exposes.
                        Dim msg As String =
                            $"「{t}」を、{If(isPublic, "公開", "非公開")}で投稿します。" & Environment.NewLine & Environment.NewLine &
                            If(isPublic,
                               "説明と中身（どのレースで・どの馬を・どの馬券で・いくら買うか）が、アプリを使っている人全員に見え、だれでも取り込めます。",
                               "説明だけが、アプリを使っている人全員に見えます（中身は見せません）。") &
                            Environment.NewLine & Environment.NewLine &
                            "投稿しますか？"
                        ' Answering No returns from the handler and leaves the dialog open for
                        ' further edits.
                        If MessageBox.Show(f, msg, okText, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                           MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then Return
                        result = New BoardPostInput With {.Title = t, .Description = d,
                                                          .IsPublic = isPublic, .Strategy = s}
                    End If
                    f.DialogResult = DialogResult.OK
                End Sub
            ' Layout runs after every part has been added, because it sizes the form from their
            ' total height.
            Layout(f, parts)
            AddHandler f.Shown, Sub() titleBox.Focus()
            ' Cancel or the close box returns Nothing even if result had been set earlier.
            If f.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Treats Nothing as "" and cuts the string to at most max UTF-16 characters; a 45-character
    ''' name with max 40 keeps its first 40.
    ''' </summary>
    Private Function Clip(ByVal s As String, ByVal max As Integer) As String
        s = If(s, "")
        Return If(s.Length <= max, s, s.Substring(0, max))
    End Function

End Module
