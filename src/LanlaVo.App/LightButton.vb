''' <summary>ライトテーマのボタン。自描画の丸角で、色はトークンから取る。</summary>
Friend NotInheritable Class LightButton
    Inherits Button

    ''' <summary>
    ''' Set once in the constructor. The constructor uses it to choose the bold font for Primary,
    ''' and OnPaint uses it to choose the face, outline and focus-ring colors.
    ''' </summary>
    Private ReadOnly _kind As LightButtonKind   ' 種別(以後不変)
    ''' <summary>
    ''' _hover and _pressed feed OnPaint's color choice. Both branches check disabled, then pressed,
    ''' then hover, then rest, so the pressed look wins over hover.
    ''' </summary>
    Private _hover As Boolean                   ' ホバー中
    Private _pressed As Boolean                 ' 押下中

    ''' <summary>
    ''' Text that ends in this exact string (ordinal compare) is drawn as its label followed by a
    ''' painted triangle, not as the character itself.
    ''' </summary>
    Private Const DropMark = "▾"   ' ドロップダウンボタンを示す末尾マーカー

    ''' <summary>パディング幅(0=固定幅。正の値なら Text 変更時に文字列幅＋余白へ合わせる)。</summary>
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property FitPadding As Integer

    ''' <summary>指定種別で生成。フォントは強調のみ太字。</summary>
    Public Sub New(ByVal kind As LightButtonKind)

        ' All drawing happens in OnPaint. ResizeRedraw repaints the whole face on size changes,
        ' because the rounded path depends on Width and Height.
        SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.UserPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw,
            True
        )
        _kind = kind
        Font = If(kind = LightButtonKind.Primary, BodyBoldFont, BodyFont)
        Cursor = Cursors.Hand
        ' Height 40 matches the single-line LightField height, so buttons and fields line up in a
        ' row.
        Height = 40
        Margin = New Padding(0, 0, 10, 0)
        UseVisualStyleBackColor = False
    End Sub

    ''' <summary>幅を文字列幅＋余白(padX・左右各)に合わせる。</summary>
    Public Sub FitWidth(Optional ByVal padX As Integer = 20)

        Dim unit = TextRenderer.MeasureText(
            Text,
            Font,
            New Size(Int32.MaxValue, Int32.MaxValue),
            TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine
        )

        ' Example: text measuring 80px with the default padX of 20 gives Width 120. The whole Text
        ' is measured, including any trailing drop mark.
        Width = unit.Width + (padX * 2)
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)

        MyBase.OnMouseEnter(e)

        _hover = True
        Invalidate()
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)

        MyBase.OnMouseLeave(e)

        _hover = False
        ' Leaving also clears the pressed look. Re-entering shows hover only, because _pressed is
        ' set again only by a new left-button press.
        _pressed = False

        Invalidate()
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub OnMouseDown(ByVal mevent As MouseEventArgs)

        MyBase.OnMouseDown(mevent)

        ' Only the left button gives the pressed look; other buttons still reach the base handler.
        If mevent.Button = MouseButtons.Left Then

            _pressed = True
            Invalidate()
        End If
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub OnMouseUp(ByVal mevent As MouseEventArgs)

        MyBase.OnMouseUp(mevent)

        ' A release of any mouse button clears the pressed look.
        _pressed = False
        Invalidate()
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)

        MyBase.OnEnabledChanged(e)

        ' Disabling clears hover and pressed so that re-enabling starts from the rest look.
        ' OnPaint checks Enabled before either flag anyway.
        If Not Enabled Then
            _hover = False
            _pressed = False
        End If

        Invalidate()
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)

        MyBase.OnTextChanged(e)

        ' With a positive FitPadding, every Text change resizes the button. With 0, the width set
        ' by the caller is kept.
        If FitPadding > 0 Then FitWidth(FitPadding)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)

        Dim g = pevent.Graphics
        ' Clearing with the parent's background makes the corners outside the rounded path match
        ' the surface underneath. CardColor is used while there is no parent.
        g.Clear(If(Parent Is Nothing, CardColor, Parent.BackColor))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim face As Color
        Dim border As Color
        Dim fore As Color

        ' 表面・枠・文字色(_kind で分岐)
        If _kind = LightButtonKind.Primary Then

            If Not Enabled Then
                face = AccentSoftColor
                fore = AccentSoftTextColor
            ElseIf _pressed Then
                face = AccentPressedColor
                fore = Color.White
            ElseIf _hover Then
                face = AccentHoverColor
                fore = Color.White
            Else
                face = LightTheme.AccentColor
                fore = Color.White
            End If

            ' An Empty border means the Primary face gets no outline; the IsEmpty check before
            ' DrawPath depends on this.
            border = Color.Empty
        Else

            border = FieldLineColor

            If Not Enabled Then
                face = PageColor
                fore = DisabledTextColor
            ElseIf _pressed Then
                face = GrayChipBack
                fore = LightTheme.TextColor
            ElseIf _hover Then
                face = PageColor
                fore = LightTheme.TextColor
                ' Hover is the only state that replaces the FieldLineColor outline.
                border = ColorTranslator.FromHtml("#C9C3B9")
            Else
                face = CardColor
                fore = LightTheme.TextColor
            End If
        End If

        ' 表面・枠(丸角8)
        Using path = RoundShape.RoundedPath(
            New RectangleF(0.5F, 0.5F, Width - 1.0F, Height - 1.0F),
            8
        )
            ' The rectangle is inset by half a pixel and shrunk by one, so the 1px outline's
            ' centre line stays inside the client area on every side.
            Using brush As New SolidBrush(face)
                g.FillPath(brush, path)
            End Using

            If Not border.IsEmpty Then

                Using pen As New Pen(border)
                    g.DrawPath(pen, path)
                End Using
            End If
        End Using

        ' キーボードフォーカス枠(内側)

        If Focused AndAlso ShowFocusCues AndAlso Enabled Then

            ' The ring is drawn 3px inside the edge with radius 6, so it nests within the radius-8
            ' face. It is white on the accent face and accent-colored on the light face, and it is
            ' shown only while focus cues are on.
            Using pen As New Pen(
                If(_kind = LightButtonKind.Primary, Color.White, LightTheme.AccentColor),
                1.5F
            )
                Using path = RoundShape.RoundedPath(
                    New RectangleF(3, 3, Width - 7.0F, Height - 7.0F),
                    6
                )
                    g.DrawPath(pen, path)
                End Using
            End Using
        End If

        ' 文字(末尾▾なら「文字＋小▾」を中央に描く。他は標準描画)

        If Text.EndsWith(DropMark, StringComparison.Ordinal) Then

            ' The drop mark and any spaces before it are removed. The label is measured with the
            ' same flags used to draw it, so the layout widths agree.
            Dim label = Text.Substring(0, Text.Length - DropMark.Length).TrimEnd()
            Dim nominal = TextRenderer.MeasureText(
                g,
                label,
                Font,
                New Size(Int32.MaxValue, Height),
                TextFormatFlags.NoPrefix Or
                TextFormatFlags.NoPadding Or
                TextFormatFlags.SingleLine Or
                TextFormatFlags.VerticalCenter
            )
            ' The label, a 7px gap and a 9px-wide triangle are centred as one block. Example:
            ' Width 120 and a 60px label give a block of 76 and a left edge of (120-76)\2 = 22;
            ' the text box is 2px wider than measured.
            TextRenderer.DrawText(
                g,
                label,
                Font,
                New Rectangle(
                    (Width - (nominal.Width + 7 + 9)) \ 2,
                    0,
                    nominal.Width + 2,
                    Height
                ),
                fore,
                TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding Or
                TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
            )

            ' Continuing the example, the arrow starts at 22 + 60 + 7 = 89, spans to 98 and has
            ' its tip at 93.5.
            Dim arrowLeft = (Width - (nominal.Width + 7 + 9)) \ 2 + nominal.Width + 7

            ' The triangle is 5px tall. For Height 40, termY = 17.5 + 1 = 18.5, so it runs from
            ' 18.5 to 23.5, one pixel below the true centre.
            Dim termY = (Height - 5) / 2.0F + 1
            Using brush As New SolidBrush(fore)
                g.FillPolygon(
                    brush,
                    {
                        New PointF(arrowLeft, termY),
                        New PointF(arrowLeft + 9, termY),
                        New PointF(arrowLeft + 4.5F, termY + 5)
                    }
                )
            End Using
        Else

            ' Plain text is centred in the whole client rectangle. NoPrefix keeps an ampersand
            ' from turning into a mnemonic underline.
            TextRenderer.DrawText(
                g,
                Text,
                Font,
                ClientRectangle,
                fore,
                TextFormatFlags.NoPrefix Or
                TextFormatFlags.NoPadding Or
                TextFormatFlags.SingleLine Or
                TextFormatFlags.VerticalCenter Or
                TextFormatFlags.HorizontalCenter
            )
        End If

    End Sub

End Class
