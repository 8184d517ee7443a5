' Holds the light theme's shared colors and fonts as read-only module fields, built once, plus
' drawing and styling helpers that read them. Chips are drawn in two steps: ChipSize measures text
' with the same flags DrawChip draws with, and SectionHeading passes that size back as DrawChip's
' rectangle with the same font and padX. ClipRounded, StyleGrid, CreateMenu and AddMenuItem
' configure new or existing WinForms objects in place, and SetLineSpacing sends a native
' paragraph-format message to a RichTextBox. Field initializers run top to bottom, so FamilyName
' must stay above the Font fields that use it.
Imports System.Runtime.InteropServices

''' <summary>
''' ライトテーマのデザイントークン(色・フォント・余白)。
''' デザインの唯一の正本。カスタムコントロール・UIParts・各ページはここを参照する。
''' 値の追加・差し替えはここに集約し、参照側でハードコードしない。
''' </summary>
Friend Module LightTheme

    ' ---------- 色 ----------
    ' 背景・サーフェス
    Public ReadOnly PageColor As Color = ColorTranslator.FromHtml("#F4F2EE")         ' ページ
    Public ReadOnly CardColor As Color = Color.White            ' 白面(ボタン通常面もこれ)
    Public ReadOnly LineColor As Color = ColorTranslator.FromHtml("#E3DFD8")         ' 枠線・区切り
    Public ReadOnly FieldLineColor As Color = ColorTranslator.FromHtml("#D8D3CB")         ' 欄枠
    Public ReadOnly FieldColor As Color = ColorTranslator.FromHtml("#FAF9F7")         ' 欄背景
    ' 文字
    Public ReadOnly TextColor As Color = ColorTranslator.FromHtml("#2A2723")         ' 主本文
    Public ReadOnly BodyColor As Color = ColorTranslator.FromHtml("#4A453F")         ' 補助本文・見出し補色
    Public ReadOnly MutedColor As Color = ColorTranslator.FromHtml("#6B655C")         ' 淡文
    Public ReadOnly FaintColor As Color = ColorTranslator.FromHtml("#8C867D")         ' 最淡文
    Public ReadOnly DisabledTextColor As Color = ColorTranslator.FromHtml("#9A948B")         ' 無効文字
    ' アクセント
    Public ReadOnly AccentColor As Color = ColorTranslator.FromHtml("#C8661A")         ' 強調色(濃)
    Public ReadOnly AccentHoverColor As Color = ColorTranslator.FromHtml("#B4570F")         ' ホバー
    Public ReadOnly AccentPressedColor As Color = ColorTranslator.FromHtml("#8A3F06")         ' 押下
    Public ReadOnly AccentSoftColor As Color = ColorTranslator.FromHtml("#F3DCC2")         ' 淡強調面
    Public ReadOnly AccentSoftTextColor As Color = ColorTranslator.FromHtml("#8A4A0C")         ' 淡強調面の文字(無効時)
    Public ReadOnly SelectionColor As Color = ColorTranslator.FromHtml("#FBEEDF")         ' 選択帯
    ' 警告
    Public ReadOnly WarnBackColor As Color = ColorTranslator.FromHtml("#FFF4E6")         ' 警告面
    Public ReadOnly WarnLineColor As Color = ColorTranslator.FromHtml("#F1D2A8")         ' 警告枠
    Public ReadOnly WarnTextColor As Color = ColorTranslator.FromHtml("#8A4A0C")         ' 警告文字
    Public ReadOnly WarnStrongColor As Color = ColorTranslator.FromHtml("#A4520C")         ' 警告強調
    ' 状態(要対応チップ)
    Public ReadOnly DangerColor As Color = ColorTranslator.FromHtml("#B42318")         ' 要対応
    Public ReadOnly GrayChipBack As Color = ColorTranslator.FromHtml("#ECEAE6")         ' 入場チップ面
    Public ReadOnly GrayChipText As Color = ColorTranslator.FromHtml("#4A453F")         ' 入場チップ文字
    Public ReadOnly BlueChipBack As Color = ColorTranslator.FromHtml("#E3EEFA")         ' 更新済チップ面
    Public ReadOnly BlueChipText As Color = ColorTranslator.FromHtml("#1F5A96")         ' 更新済チップ文字
    Public ReadOnly GreenChipBack As Color = ColorTranslator.FromHtml("#E2F3E6")         ' 確定チップ面
    Public ReadOnly GreenChipText As Color = ColorTranslator.FromHtml("#1D6B35")         ' 確定チップ文字

    ' ---------- フォント ----------
    Private ReadOnly FamilyName As String = ResolveFamily()                    ' 実フォント解決結果

    ''' <summary>表示上の実フォント。BIZ UDPゴシック → Yu Gothic UI → 既定の順。</summary>
    Private Function ResolveFamily() As String
        ' Candidates are tried in order. The FontFamily constructor throws ArgumentException for a
        ' family that is not installed, which moves on to the next. The first family is listed in
        ' both a Latin and a katakana spelling.
        For Each candidate In New String() {
        "BIZ UDPGothic", "BIZ UDPゴシック", "Yu Gothic UI"}

            Try
                Using family As New FontFamily(candidate)
                    ' The FontFamily is only a probe and is disposed on return. The resolved
                    ' family's Name is returned rather than the candidate string, and the fonts
                    ' below are built from it.
                    Return family.Name
                End Using
            Catch exception As ArgumentException
            End Try
        Next

        ' If no candidate is installed, the family of the system message-box font is used.
        Return SystemFonts.MessageBoxFont.FontFamily.Name
    End Function

    ''' <summary>
    ''' These fonts are created once and shared by every control that assigns them, so disposing one
    ''' would break every other user.
    ''' </summary>
    Public ReadOnly TitleFont As Font = New Font(FamilyName, 16.5F, FontStyle.Bold)        ' 16.5pt 太字　タイトル・金額
    Public ReadOnly HeadingFont As Font = New Font(FamilyName, 15.0F, FontStyle.Bold)        ' 15pt 太字　主見出し
    Public ReadOnly SubheadingFont As Font = New Font(FamilyName, 12.0F, FontStyle.Bold)        ' 12pt 太字　ボタン文字
    Public ReadOnly BodyFont As Font = New Font(FamilyName, 11.25F)     ' 15px　 本文
    Public ReadOnly BodyBoldFont As Font = New Font(FamilyName, 11.25F, FontStyle.Bold)  ' 15px　 本文・強調
    Public ReadOnly SmallFont As Font = New Font(FamilyName, 10.5F)      ' 14px　 補助
    Public ReadOnly SmallBoldFont As Font = New Font(FamilyName, 10.5F, FontStyle.Bold)        ' 14px　 補助・強調
    Public ReadOnly TinyFont As Font = New Font(FamilyName, 9.75F)      ' 13px　 極小
    Public ReadOnly TinyBoldFont As Font = New Font(FamilyName, 9.75F, FontStyle.Bold)  ' 13px　 極小・強調

    ' ---------- 描画 ----------

    Private Const ChipFlags As TextFormatFlags =
        TextFormatFlags.NoPrefix Or
        TextFormatFlags.NoPadding Or
        TextFormatFlags.SingleLine

    ''' <summary>チップ寸法を文字実寸から求める(高さは最小24、幅は文字の実測寸法に余白を足す)。</summary>
    Public Function ChipSize(
        ByVal text As String,
        ByVal font As Font,
        Optional ByVal withDot As Boolean = False,
        Optional ByVal padX As Integer = 10,
        Optional ByVal minHeight As Integer = 24
    ) As Size

        ' Measured with the same ChipFlags that DrawChip uses and with no size limit, so the
        ' result is the full single-line width.
        Dim textSize = TextRenderer.MeasureText(
            text,
            font,
            New Size(Int32.MaxValue, Int32.MaxValue),
            ChipFlags
        )

        ' Width adds padX on both sides plus 14 for the dot column (an 8px dot and a 6px gap in
        ' DrawChip). Example: 40x17 text, padX 10 and withDot give 74 wide and Max(24, 23) = 24
        ' tall.
        Return New Size(
            textSize.Width + padX * 2 + If(withDot, 14, 0),
            Math.Max(minHeight, textSize.Height + 6)
        )
    End Function

    ''' <summary>丸角塗り＋文字(＋任意のドット、任意の枠線)。</summary>
    Public Sub DrawChip(
        ByVal g As Graphics,
        ByVal r As Rectangle,
        ByVal text As String,
        ByVal back As Color,
        ByVal fore As Color,
        ByVal font As Font,
        Optional ByVal dot As Color = Nothing,
        Optional ByVal border As Color = Nothing,
        Optional ByVal padX As Integer = 10
    )

        ' The caller's smoothing mode is saved and restored before the text is drawn, so the
        ' Graphics is left as it was found.
        Dim smoothing = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Dim left As Integer
        ' A radius of half the height turns the ends into semicircles. The half-pixel inset keeps
        ' a 1px border inside r.
        Using path = RoundShape.RoundedPath(
            New RectangleF(r.X + 0.5F, r.Y + 0.5F, r.Width - 1.0F, r.Height - 1.0F),
            (r.Height - 1) / 2.0F
        )
            Using brush As New SolidBrush(back)
                g.FillPath(brush, path)
            End Using

            If Not border.IsEmpty Then
                Using pen As New Pen(border)
                    g.DrawPath(pen, path)
                End Using
            End If
        End Using

        ' Text starts padX in from the left, and a dot pushes it 14 further, matching ChipSize.
        ' The 8px dot is centred vertically. In the example, r.X 0 gives left 10, then 24.
        left = r.X + padX
        If Not dot.IsEmpty Then
            Using dotBrush As New SolidBrush(dot)
                g.FillEllipse(dotBrush, left, r.Y + (r.Height - 8) / 2.0F, 8, 8)
            End Using

            left += 14
        End If

        g.SmoothingMode = smoothing
        ' The text box ends padX from the right edge plus 4px of slack, and is at least 1 wide. In
        ' the example, 74 - 24 - 10 + 4 = 44, which fits the 40px text.
        TextRenderer.DrawText(
            g,
            text,
            font,
            New Rectangle(
                left,
                r.Y,
                Math.Max(1, r.Right - left - padX + 4),
                r.Height
            ),
            fore,
            ChipFlags Or TextFormatFlags.VerticalCenter
        )
    End Sub

    ''' <summary>コントロールを丸角クリップし(幅0以下は無視)、リサイズにも追従する。</summary>
    Public Sub ClipRounded(ByVal c As Control, ByVal radius As Single)

        ' The handler captures c and radius and rebuilds the Region from the control's current
        ' size each time it runs.
        Dim applyClip As EventHandler =
            Sub(sender As Object, e As EventArgs)

                ' Zero or negative sizes are skipped, which leaves the previous Region in place.
                If c.Width <= 0 OrElse c.Height <= 0 Then Return

                ' The old Region is kept until the new one is assigned and only then disposed, so
                ' the control never holds a disposed Region.
                Dim old = c.Region
                Using path = RoundShape.RoundedPath(
                    New RectangleF(0, 0, c.Width, c.Height),
                    radius
                )
                    c.Region = New Region(path)
                End Using

                If old IsNot Nothing Then old.Dispose()
            End Sub

        ' Each call adds another Resize handler. The first clip is applied right away rather than
        ' on the next resize.
        AddHandler c.Resize, applyClip

        applyClip(c, EventArgs.Empty)
    End Sub

    ' EM_SETPARAFORMAT / PFM_LINESPACING : RichTextBox段落行間(行送り=DyLineSpacing/20 pt)
    Private Const EM_SETPARAFORMAT As Integer = &H447
    Private Const PFM_LINESPACING As UInteger = &H100

    ''' <summary>
    ''' Sequential layout mirrors the native PARAFORMAT2 field order, so the fields' order and types
    ''' must match it exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure PARAFORMAT2

        Public cbSize As Integer
        Public dwMask As UInteger
        Public wNumbering As Short
        Public wReserved As Short
        Public dxStartIndent As Integer
        Public dxRightIndent As Integer
        Public dxOffset As Integer
        Public wAlignment As Short
        Public cTabCount As Short
        ''' <summary>
        ''' ByValArray with SizeConst 32 marshals rgxTabs inline as 32 integers, so the array must
        ''' have exactly 32 elements.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=32)>
        Public rgxTabs() As Integer
        Public dySpaceBefore As Integer
        Public dySpaceAfter As Integer
        Public dyLineSpacing As Integer
        Public sStyle As Short
        Public bLineSpacingRule As Byte
        Public bOutlineLevel As Byte
        Public wShadingWeight As Short
        Public wShadingStyle As Short
        Public wNumberingStart As Short
        Public wNumberingStyle As Short
        Public wNumberingTab As Short
        Public wBorderSpace As Short
        Public wBorderWidth As Short
        Public wBorders As Short

    End Structure

    ''' <summary>
    ''' The ByRef structure is marshaled to native memory for the SendMessageW call and copied back
    ''' afterwards.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Function SendParaFormat(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByRef lParam As PARAFORMAT2) As IntPtr
    End Function

    ''' <summary>RichTextBox の行送りを lines 行(1.0=20pt)に固定(全段落。選択範囲は復元)。WINE/非Windowsは例外を吸収し、行間なしへフォールバック。</summary>
    Public Sub SetLineSpacing(ByVal box As RichTextBox, ByVal lines As Double)

        Try
            Dim pf As New PARAFORMAT2()
            ' cbSize tells the control which structure size it received. dwMask limits it to the
            ' line-spacing fields, so the zeroed remaining fields are ignored.
            pf.cbSize = Marshal.SizeOf(GetType(PARAFORMAT2))
            pf.dwMask = PFM_LINESPACING
            ' The value is in twips (20 per pt, 20pt per line): lines = 1.5 sends 600. CInt rounds
            ' half to even.
            pf.bLineSpacingRule = 4               ' 指定行送り(6ptフォントでも20ptに固定)
            pf.dyLineSpacing = CInt(lines * 400)
            ' Allocated to the 32 entries that the marshaling attribute declares.
            pf.rgxTabs = New Integer(31) {}

            ' EM_SETPARAFORMAT changes only the paragraphs in the current selection, so everything
            ' is selected first. The caller's selection is restored in Finally even if the send
            ' throws. Reading box.Handle creates the window handle if it does not exist yet.
            Dim selBegin = box.SelectionStart
            Dim selLength = box.SelectionLength
            box.SelectAll()
            Try
                SendParaFormat(box.Handle, EM_SETPARAFORMAT, IntPtr.Zero, pf)
            Finally
                box.Select(selBegin, selLength)
            End Try
        Catch ex As EntryPointNotFoundException
        Catch ex As DllNotFoundException
        End Try
    End Sub

    ''' <summary>ContextMenuStrip をライトテーマ化(白面・角枠・細線仕切り・境界色の選択塗り。操作内容に依らず同一規格)。</summary>
    Public Function CreateMenu() As ContextMenuStrip

        ' Each call builds a new menu that the caller owns. Turning off ShowImageMargin removes
        ' the icon column, and the renderer takes its colors from LightMenuColors.
        Dim menu = New ContextMenuStrip()
        menu.ShowImageMargin = False
        menu.Font = BodyFont
        menu.BackColor = CardColor
        menu.ForeColor = TextColor
        menu.Renderer = New ToolStripProfessionalRenderer(New LightMenuColors())

        Return menu
    End Function

    ''' <summary>
    ''' メニュー項目追加（文字色はトークンから。enabled=False で淡色。
    ''' メニュー dispose で子項目も dispose されるため生存はメニュー寿命に従う）。
    ''' </summary>
    Public Function AddMenuItem(
        ByVal menu As ContextMenuStrip,
        ByVal text As String,
        ByVal onClick As Action,
        Optional ByVal enabled As Boolean = True
    ) As ToolStripMenuItem

        ' A disabled item gets FaintColor as well as Enabled = False. Passing Nothing for onClick
        ' attaches no handler.
        Dim item = New ToolStripMenuItem(text)

        item.ForeColor = If(enabled, TextColor, FaintColor)
        item.Enabled = enabled
        item.Padding = New Padding(4, 3, 4, 3)

        ' The lambda adapts the parameterless Action to the sender/EventArgs signature of Click.
        If onClick IsNot Nothing Then AddHandler item.Click, Sub() onClick()

        menu.Items.Add(item)

        Return item
    End Function

    ' 選択・枠・仕切りの色をトークンに揃える色表
    Private NotInheritable Class LightMenuColors
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property ToolStripDropDownBackground() As Color
            Get
                Return CardColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder() As Color
            Get
                Return FieldLineColor
            End Get
        End Property

        ''' <summary>
        ''' The outline drawn around the highlighted item.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder() As Color
            Get
                Return WarnLineColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected() As Color
            Get
                Return SelectionColor
            End Get
        End Property

        ''' <summary>
        ''' The gradient begin and end both equal MenuItemSelected, so the highlight is a solid
        ''' fill.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin() As Color
            Get
                Return SelectionColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd() As Color
            Get
                Return SelectionColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark() As Color
            Get
                Return LineColor
            End Get
        End Property

        ''' <summary>
        ''' The separator's light half matches the menu background, so only the LineColor half
        ''' shows, as a single thin line.
        ''' </summary>
        Public Overrides ReadOnly Property SeparatorLight() As Color
            Get
                Return CardColor
            End Get
        End Property

    End Class

    ''' <summary>DataGridView をライトテーマ化(全グリッドが同一規格)。</summary>
    Public Sub StyleGrid(ByVal grid As DataGridView)

        ' 明→暗の直接描画フリッカー抑止
        Theme.EnableDoubleBuffer(grid)

        ' 外観
        grid.BackgroundColor = CardColor
        grid.BorderStyle = BorderStyle.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grid.GridColor = LineColor
        ' Header visual styles must be off, or the header cell style colors below are not used.
        grid.EnableHeadersVisualStyles = False

        ' 見出し(クリーム面・枠なし)
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        grid.ColumnHeadersDefaultCellStyle.BackColor = PageColor
        grid.ColumnHeadersDefaultCellStyle.ForeColor = BodyColor
        grid.ColumnHeadersDefaultCellStyle.Font = SmallBoldFont
        ' The header selection colors equal the normal ones, so headers never show a highlight.
        grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = PageColor
        grid.ColumnHeadersDefaultCellStyle.SelectionForeColor = BodyColor
        grid.ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 4, 0)
        ' Header resizing must be disabled, or the fixed 40px header height is replaced by
        ' autosizing.
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.ColumnHeadersHeight = 40

        ' 行(選択は選択帯色塗り)
        grid.DefaultCellStyle.BackColor = CardColor
        grid.DefaultCellStyle.ForeColor = TextColor
        grid.DefaultCellStyle.Font = BodyFont
        grid.DefaultCellStyle.SelectionBackColor = SelectionColor
        grid.DefaultCellStyle.SelectionForeColor = TextColor
        grid.DefaultCellStyle.Padding = New Padding(8, 0, 4, 0)

        ' 操作・行構成
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        ' Read-only with no user add or delete, so rows change only from code.
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' The row template affects only rows added after this call; rows already in the grid keep
        ' their height.
        grid.RowTemplate.Height = 40
    End Sub

End Module
