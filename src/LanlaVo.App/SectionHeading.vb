''' <summary>ライトテーマの節見出し(独立コントロール)。番号丸＋15pt太字見出し＋文字実寸の警告チップ。</summary>
Friend NotInheritable Class SectionHeading
    Inherits Control

    Private _number As Integer = 1              ' 番号
    Private _title As String = ""               ' 見出し名
    Private _chip As String = ""                ' 要対応項目数のチップ文字
    ''' <summary>
    ''' _chipBack and _chipFore never hold Empty, because SetTitle replaces an Empty argument with
    ''' the warning colors.
    ''' </summary>
    Private _chipBack As Color = WarnBackColor  ' チップ面の色
    Private _chipFore As Color = WarnStrongColor    ' チップ文字の色

    Public Sub New()

        SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.UserPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw,
            True
        )

        ' Not selectable and not a tab stop, so the heading never takes keyboard focus.
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False

        Height = 32
    End Sub

    ''' <summary>番号(変化時に再描画)。</summary>
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Number As Integer
        Get
            Return _number
        End Get

        Set(ByVal value As Integer)
            _number = value
            ' Repaints on every assignment, including one that leaves the value unchanged.
            Invalidate()
        End Set
    End Property

    ''' <summary>見出しと要対応チップを設定(既定=警告色。明示すればその色。非表示は空文字)。</summary>
    Public Sub SetTitle(
        ByVal title As String,
        Optional ByVal chip As String = "",
        Optional ByVal chipBack As Color = Nothing,
        Optional ByVal chipFore As Color = Nothing
    )

        Dim back = If(chipBack.IsEmpty, WarnBackColor, chipBack)
        Dim fore = If(chipFore.IsEmpty, WarnStrongColor, chipFore)

        ' Returns without repainting when the title, the chip text and the resolved colors all
        ' match the current ones. A Nothing chip compares equal to an empty one here.
        If _title = title AndAlso _chip = chip AndAlso
           _chipBack = back AndAlso _chipFore = fore Then Return

        _title = title
        ' Nothing is stored as an empty string, so the later chip checks only need to compare with
        ' "".
        _chip = If(chip, "")
        _chipBack = back
        _chipFore = fore

        ' アクセシブル名は見出し＋チップ文字
        AccessibleName =
            If(_chip = "", title, title & "（" & _chip & "）")

        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        Dim g = e.Graphics
        g.Clear(If(Parent Is Nothing, CardColor, Parent.BackColor))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' The circle is 28px and centred vertically; with the default Height of 32, circleTop is
        ' 2.
        Dim circleTop = (Height - 28) \ 2

        ' 番号丸(28px・強調色・中央に番号)

        Using brush As New SolidBrush(LightTheme.AccentColor)
            g.FillEllipse(brush, 0, circleTop, 28, 28)
        End Using

        TextRenderer.DrawText(
            g,
            _number.ToString(),
            BodyBoldFont,
            New Rectangle(0, circleTop, 28, 28),
            Color.White,
            TextFormatFlags.NoPadding Or
            TextFormatFlags.VerticalCenter Or
            TextFormatFlags.HorizontalCenter
        )

        ' 見出し(15pt太字)とチップ(文字実寸)

        Dim flags = TextFormatFlags.NoPrefix Or
               TextFormatFlags.NoPadding Or
               TextFormatFlags.SingleLine Or
               TextFormatFlags.VerticalCenter Or
               TextFormatFlags.EndEllipsis

        ' 見出し(番号円の右・残幅に収める。チップは後に残り幅へ収める)
        Dim chipExtent = If(
            _chip = "",
            Size.Empty,
            LightTheme.ChipSize(_chip, TinyBoldFont)
        )

        Dim gap = 10
        Dim padX = 38

        ' The title width is its measured width, or less if that does not fit. The space available
        ' starts at 38 (the 28px circle plus a 10px gap), leaves room for the chip plus its gap,
        ' and is never under 20. Example: Width 300 and a 74px chip leave 300 - 38 - 84 = 178. A
        ' 120px title uses 120; a 250px title is cut to 178 with an ellipsis.
        Dim titleWidth As Integer = Math.Min(
            Math.Max(20, Width - padX - If(_chip = "", 0, chipExtent.Width + gap)),
            TextRenderer.MeasureText(_title, LightTheme.HeadingFont, New Size(Int32.MaxValue, Height), flags).Width
        )

        TextRenderer.DrawText(
            g,
            _title,
            LightTheme.HeadingFont,
            New Rectangle(padX, 0, titleWidth, Height),
            LightTheme.TextColor,
            flags
        )

        ' The chip sits right after the drawn title, not at the right edge; in the example it
        ' starts at 38 + 120 + 10 = 168. ChipSize and DrawChip both use TinyBoldFont and the
        ' default padX, so the measured text fits.
        If _chip <> "" Then
            LightTheme.DrawChip(
                g,
                New Rectangle(
                    padX + titleWidth + gap,
                    (Height - chipExtent.Height) \ 2,
                    chipExtent.Width,
                    chipExtent.Height
                ),
                _chip,
                _chipBack,
                _chipFore,
                TinyBoldFont
            )
        End If
    End Sub

End Class
