' Holds the app's one palette and font set as module fields, plus helpers that color, paint and
' style WinForms controls from them. The color helpers map bracket numbers, venue codes, percent
' changes and remaining time to colors, using Blend and FromHsl for the arithmetic.
' DrawCombination parses a bet string and lays out chips, which DrawNumberChip fills along a
' RoundedRect path. StyleForm hooks HandleCreated so that the Win32 dark title bar is applied
' whenever the form's window is created.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>アプリ全体の配色・フォント定義とコントロール装飾ヘルパー集。</summary>
Friend Module Theme
#Region "Win32 呼び出し(ダークタイトルバー / スクロールバー)"
    ' WinForms 既定コントロールを暗色化する Windows 呼び出し。DwmSetWindowAttribute /
    ' SetWindowTheme は Windows 10 以降を前提とするため、API 不在時は黙ってスキップする
    ' (古い OS ではライト表示のままになるが動作は壊さない)。
    <DllImport("dwmapi.dll")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer,
                                           ByRef value As Integer, size As Integer) As Integer
    End Function

    <DllImport("uxtheme.dll", CharSet:=CharSet.Unicode)>
    Private Function SetWindowTheme(hwnd As IntPtr, appName As String, idList As String) As Integer
    End Function
#End Region

#Region "カラーパレット(単一ソース)"
    ' ベース面。近黒で僅かに温かみを持たせる(純黒は避け、目の疲れと "デジタル感" を緩和)。
    Public ReadOnly BgColor As Color = ColorTranslator.FromHtml("#0A0907")
    ' 面(低彩度グレーにわずかな暖色を混ぜている)。
    Public ReadOnly PanelColor As Color = ColorTranslator.FromHtml("#16140F")
    Public ReadOnly RaisedColor As Color = ColorTranslator.FromHtml("#221E16") ' 選択・ホバー面
    ''' <summary>
    ''' RaisedColor and BorderColor are used beyond plain surfaces: StyleGrid paints column headers
    ''' with RaisedColor and row selection with BorderColor, and StyleButton uses BorderColor as the
    ''' pressed background.
    ''' </summary>
    Public ReadOnly BorderColor As Color = ColorTranslator.FromHtml("#3A3324")
    ' 文字。主・副の2段階のみ。
    Public ReadOnly TextColor As Color = ColorTranslator.FromHtml("#F4F0E6")
    Public ReadOnly DimColor As Color = ColorTranslator.FromHtml("#ADA595")
    Public ReadOnly FaintColor As Color = ColorTranslator.FromHtml("#746C5C") ' 非アクティブ表示
    ' 唯一のアクセント(金)とシグナル色。
    Public ReadOnly AccentColor As Color = ColorTranslator.FromHtml("#E9C25E") ' 金 — 主要操作・選択
    Public ReadOnly BlueColor As Color = ColorTranslator.FromHtml("#56B6E8") ' 空色 — 人気が上がった
    Public ReadOnly AmberColor As Color = ColorTranslator.FromHtml("#FF9248") ' 橙 — 注意・控除率
    Public ReadOnly RedColor As Color = ColorTranslator.FromHtml("#F0645A") ' 赤 — 人気が下がった/エラー
    Public ReadOnly PurpleColor As Color = ColorTranslator.FromHtml("#C08BE8") ' 紫 — 調整中/特殊状態
#End Region

#Region "フォント"
    ' 本文は小さめに抑え、グリッドへの情報密度を稼ぐ。
    Public ReadOnly UiFont As New Font("Yu Gothic UI", 9.75F)
    Public ReadOnly UiFontBold As New Font("Yu Gothic UI", 9.75F, FontStyle.Bold)
    Public ReadOnly SmallFont As New Font("Yu Gothic UI", 8.25F)
    Public ReadOnly TitleFont As New Font("Yu Gothic UI", 15.0!, FontStyle.Bold)
    Public ReadOnly HeadingFont As New Font("Yu Gothic UI", 12.0!, FontStyle.Bold)
    Public ReadOnly MonoFont As New Font("Consolas", 10.0!)
    Public ReadOnly MonoFontBold As New Font("Consolas", 11.0!, FontStyle.Bold)
    Public ReadOnly CountdownFont As New Font("Consolas", 18.0!, FontStyle.Bold)
#End Region

#Region "枠色(JRA 標準: 1白 2黒 3赤 4青 5黄 6緑 7橙 8桃)"
    ''' <summary>枠番の背景色(JRA 標準配色)。文字色は BracketFore を使用する。</summary>
    Public Function BracketBack(bracket As Integer) As Color
        ' Brackets 1 to 8 get fixed colors. Bracket 0, which DrawCombination passes when no
        ' horse-to-bracket mapping is given, falls to a mid grey, as does any other value.
        Select Case bracket
            Case 1 : Return ColorTranslator.FromHtml("#F2F2F2") ' 白
            Case 2 : Return ColorTranslator.FromHtml("#1C1C1C") ' 黒
            Case 3 : Return ColorTranslator.FromHtml("#E53935") ' 赤
            Case 4 : Return ColorTranslator.FromHtml("#1E6FD9") ' 青
            Case 5 : Return ColorTranslator.FromHtml("#FDD835") ' 黄
            Case 6 : Return ColorTranslator.FromHtml("#2E9D4E") ' 緑
            Case 7 : Return ColorTranslator.FromHtml("#F57C00") ' 橙
            Case 8 : Return ColorTranslator.FromHtml("#F48FB1") ' 桃
            Case Else : Return Color.FromArgb(96, 96, 96)
        End Select
    End Function

    ''' <summary>枠番の文字色。白・黄・桃の背景では黒文字にする。</summary>
    Public Function BracketFore(bracket As Integer) As Color
        ' Only 1, 5 and 8 get near-black text, matching their light backgrounds. Brackets 0, 2 to
        ' 4, 6 and 7, and any out-of-range value, get white.
        Select Case bracket
            Case 1, 5, 8 : Return Color.FromArgb(20, 20, 20)
            Case Else : Return Color.White
        End Select
    End Function
#End Region

    ''' <summary>場所コードを色相に当てたパステル色。タイムライン等の付帯色用。</summary>
    Public Function VenueColor(placeCode As Integer) As Color
        ' Each code step rotates the hue by about 137.5 degrees, wrapped into 0 to 360, so
        ' neighboring codes land far apart. Code 1 gives 137.5, code 2 gives 275.0, and code 5
        ' gives 327.5 (687.54 minus 360).
        Return FromHsl(placeCode * 137.508 Mod 360, 0.55, 0.58) ' 黄金角(137.5)で分散し隣と被らせない
    End Function

    ''' <summary>オッズ/人気の前日比(%)に対する色。上がった場合は空色、
    ''' 下がった場合は赤の濃淡で示し、変化がほぼ無い場合は副文字色を返す。</summary>
    Public Function ChangeColor(pct As Double) As Color
        ' NaN and changes under 0.05 percent in either direction count as no change.
        If Double.IsNaN(pct) OrElse Math.Abs(pct) < 0.05 Then Return DimColor
        If pct < 0 Then
            ' Drops saturate at -20 percent and never start below 35 percent red. At -2, t is 0.1
            ' and the weight 0.415; at -10, t is 0.5 and the weight 0.675; at -30 the weight is
            ' capped at 1.
            Dim t = Math.Min(1.0, (-pct) / 20.0)
            Return Blend(TextColor, RedColor, 0.35 + 0.65 * t) ' 下がり: 赤
        Else
            ' Rises start from the dim text color at zero weight and reach full blue at +20
            ' percent: +5 gives t 0.25, and +40 is capped at 1.
            Dim t = Math.Min(1.0, pct / 20.0)
            Return Blend(DimColor, BlueColor, t) ' 上がり: 空色(t=1 で +20% 相当)
        End If
    End Function

    ''' <summary>2色を t(0..1) で線形補間する。</summary>
    Public Function Blend(a As Color, b As Color, t As Double) As Color
        ' Clamping keeps every channel inside 0..255, and the result is always opaque because the
        ' input alpha is dropped. CInt rounds each channel: blending 0 toward 255 at t 0.5 gives
        ' 127.5, which rounds to 128.
        t = Math.Max(0, Math.Min(1, t))
        Return Color.FromArgb(
            CInt(a.R + (CInt(b.R) - a.R) * t),
            CInt(a.G + (CInt(b.G) - a.G) * t),
            CInt(a.B + (CInt(b.B) - a.B) * t))
    End Function

    Public Function FromHsl(h As Double, s As Double, l As Double) As Color
        ' Standard HSL to RGB, with h in degrees and s, l in 0..1. Here c is the chroma, x the
        ' middle component and m the offset added to every channel. For h 0, s 0.55, l 0.58 this
        ' gives c 0.462, x 0, m 0.349, so RGB 207, 89, 89.
        Dim c = (1 - Math.Abs(2 * l - 1)) * s
        Dim x = c * (1 - Math.Abs((h / 60) Mod 2 - 1))
        Dim m = l - c / 2
        Dim r, g, b As Double
        ' The 60-degree sector decides which of r, g and b gets c, x or 0. An h of 360 gives
        ' sector 6, which Mod 6 folds back to sector 0.
        Select Case CInt(Math.Floor(h / 60)) Mod 6
            Case 0 : r = c : g = x : b = 0
            Case 1 : r = x : g = c : b = 0
            Case 2 : r = 0 : g = c : b = x
            Case 3 : r = 0 : g = x : b = c
            Case 4 : r = x : g = 0 : b = c
            Case Else : r = c : g = 0 : b = x
        End Select
        Return Color.FromArgb(CInt((r + m) * 255), CInt((g + m) * 255), CInt((b + m) * 255))
    End Function

    ''' <summary>角丸長方形パス。枠番グリッドの数字チップ描画に使う。</summary>
    Public Function RoundedRect(r As RectangleF, radius As Single) As Drawing2D.GraphicsPath
        ' Four quarter arcs sit in d-by-d corner squares, clockwise from the top-left, with
        ' straight edges joining them. CloseFigure adds the left edge. The layout is the same as
        ' RoundShape.RoundedPath.
        Dim d = radius * 2
        Dim path As New Drawing2D.GraphicsPath()
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>枠色チップに数字を描く。</summary>
    Public Sub DrawNumberChip(g As Graphics, number As Integer, bracket As Integer,
                              rect As RectangleF, font As Font)
        ' The anti-alias mode is set on the caller's Graphics and stays in place after the chip is
        ' drawn.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using path = RoundedRect(rect, 3.0F)
            Using br As New SolidBrush(BracketBack(bracket))
                g.FillPath(br, path)
                If bracket = 2 OrElse bracket = 0 Then ' 黒チップ・枠番なしは輪郭で地の黒と区別
                    Using outline As New Pen(Color.FromArgb(110, 110, 110))
                        g.DrawPath(outline, path)
                    End Using
                End If
            End Using
        End Using
        ' Text goes through GDI TextRenderer, so the float rectangle is rounded to whole pixels
        ' and the number is centered in it with no padding.
        TextRenderer.DrawText(g, number.ToString(), font, Rectangle.Round(rect),
                              BracketFore(bracket), TextFormatFlags.HorizontalCenter Or
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
    End Sub

    ''' <summary>買い目の組み合わせを枠色チップの列で描く。
    ''' bracketOf は馬番→枠番の解決に使う(省略可)。</summary>
    Public Sub DrawCombination(g As Graphics, combination As String, bounds As Rectangle,
                               font As Font, bracketOf As Func(Of Integer, Integer))
        Dim parts As Integer()
        Try
            ' A combination the parser rejects with FormatException draws nothing; any other
            ' exception from the parser is not caught here.
            parts = LanlaVo.Core.Models.BetTypeInfo.ParseCombination(combination)
        Catch ex As FormatException
            Return
        End Try
        Dim isDead = combination.Contains("-"c)
        ' Chips are at most 20 pixels high and leave 3 pixels above and below in shorter rows;
        ' width is the height plus 4. A 26-pixel row gives 20-by-24 chips.
        Dim chipH = Math.Min(bounds.Height - 6, 20)
        Dim chipW = chipH + 4
        Dim sepW = If(parts.Length > 1, 11, 0) ' "-" か "=" の桁用幅
        ' Layout runs left to right from a 6-pixel inset and is centered vertically. For three
        ' parts in a 26-pixel row, chips start at offsets 6, 41 and 76 with 11-pixel separators
        ' between them, ending at 100.
        Dim x = CSng(bounds.X) + 6.0F
        Dim y = CSng(bounds.Y) + CSng(bounds.Height - chipH) / 2.0F
        For i = 0 To parts.Length - 1
            ' Without a bracketOf delegate every chip gets bracket 0, so each is drawn grey with
            ' an outline.
            DrawNumberChip(g, parts(i), If(bracketOf Is Nothing, 0, bracketOf(parts(i))),
                           New RectangleF(x, y, chipW, chipH), font)
            x += CSng(chipW)
            If i < parts.Length - 1 Then
                TextRenderer.DrawText(g, If(isDead, "-", "="), SmallFont,
                                      New Rectangle(CInt(x), CInt(y), sepW, chipH),
                                      DimColor, TextFormatFlags.HorizontalCenter Or
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                x += CSng(sepW)
            End If
        Next
    End Sub

    ''' <summary>コントロールのダブルバッファを有効化する。</summary>
    Public Sub EnableDoubleBuffer(c As Control)
        ' DoubleBuffered is protected on Control, so it is set through reflection. If the property
        ' is not found, the null-conditional call does nothing.
        Dim p = GetType(Control).GetProperty("DoubleBuffered",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        p?.SetValue(c, CObj(True))
    End Sub

    ''' <summary>ボタンを装飾する。emphasis を指定すると枠線と文字をその色にする。</summary>
    Public Sub StyleButton(b As Button, Optional emphasis As Color = Nothing)
        b.FlatStyle = FlatStyle.Flat
        ' The optional Color defaults to Color.Empty, so IsEmpty tells whether the caller passed
        ' an emphasis color; the border and the text then both use it.
        b.FlatAppearance.BorderColor = If(emphasis.IsEmpty, BorderColor, emphasis)
        b.FlatAppearance.MouseOverBackColor = RaisedColor
        b.FlatAppearance.MouseDownBackColor = BorderColor
        b.BackColor = PanelColor
        b.ForeColor = If(emphasis.IsEmpty, TextColor, emphasis)
        b.Font = UiFont
        b.Cursor = Cursors.Hand
        b.UseVisualStyleBackColor = False
    End Sub

    ''' <summary>DataGridView に統一の暗色テーマを適用する。</summary>
    Public Sub StyleGrid(grid As DataGridView)
        EnableDoubleBuffer(grid)
        grid.BackgroundColor = PanelColor
        grid.BorderStyle = BorderStyle.None
        grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grid.GridColor = BorderColor
        grid.EnableHeadersVisualStyles = False
        grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        grid.ColumnHeadersDefaultCellStyle.BackColor = RaisedColor
        grid.ColumnHeadersDefaultCellStyle.ForeColor = DimColor
        grid.ColumnHeadersDefaultCellStyle.Font = SmallFont
        grid.ColumnHeadersDefaultCellStyle.SelectionBackColor = RaisedColor
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        grid.ColumnHeadersHeight = 28
        grid.DefaultCellStyle.BackColor = PanelColor
        grid.DefaultCellStyle.ForeColor = TextColor
        grid.DefaultCellStyle.Font = UiFont
        grid.DefaultCellStyle.SelectionBackColor = BorderColor
        grid.DefaultCellStyle.SelectionForeColor = TextColor
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowTemplate.Height = 26
    End Sub

    ''' <summary>残り時間の表示("あと 12:34" / "あと 1:23:45" / "締切")。</summary>
    Public Function FormatRemaining(span As TimeSpan) As String
        If span <= TimeSpan.Zero Then Return "締切"
        ' From one hour up, whole hours come from TotalHours, so spans over a day keep counting
        ' hours: 90 minutes gives あと 1:30:00. Seconds are truncated, not rounded.
        If span.TotalHours >= 1 Then
            Return $"あと {CInt(Math.Floor(span.TotalHours))}:{span.Minutes:00}:{span.Seconds:00}"
        End If
        Return $"あと {span.Minutes:00}:{span.Seconds:00}"
    End Function

    ''' <summary>残り時間を色で示す。</summary>
    Public Function RemainingColor(span As TimeSpan) As Color
        ' Thresholds are inclusive: exactly 120 seconds is red, 121 to 300 seconds is amber, and
        ' anything longer gets the dim color.
        If span <= TimeSpan.Zero Then Return FaintColor
        If span.TotalSeconds <= 120 Then Return RedColor
        If span.TotalSeconds <= 300 Then Return AmberColor
        Return DimColor
    End Function

    ''' <summary>コントロールと子のスクロールバーを暗色テーマにする。</summary>
    Public Sub UseDarkScrollbars(c As Control)
        ' Only missing-DLL and missing-entry-point failures are swallowed; any other exception
        ' reaches the caller.
        Try
            ' Reading Handle creates the window if it does not exist yet. Only direct ScrollBar
            ' children are themed, not nested ones, and the API's return value is ignored.
            SetWindowTheme(c.Handle, "DarkMode_Explorer", Nothing)
            For Each child As Control In c.Controls
                If TypeOf child Is ScrollBar Then SetWindowTheme(child.Handle, "DarkMode_Explorer", Nothing)
            Next
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse
                                   TypeOf ex Is EntryPointNotFoundException
            ' Windows 10 より古い OS では該当 API が存在せずスキップする。
        End Try
    End Sub

    Public Sub UseDarkTitleBar(f As Form)
        Try
            ' The value is passed by reference as a 4-byte integer, matching the size argument.
            ' The returned status is ignored.
            Dim [on] = 1
            DwmSetWindowAttribute(f.Handle, 20, [on], 4) 'DWMWA_USE_IMMERSIVE_DARK_MODE (Win10 2004+)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse
                                   TypeOf ex Is EntryPointNotFoundException
            ' 暗色化できなくても背景色だけは適用されている
        End Try
    End Sub

    ''' <summary>フォーム共通の下地。Icon は任意。</summary>
    Public Sub StyleForm(f As Form)
        f.BackColor = BgColor
        f.ForeColor = TextColor
        f.Font = UiFont
        If AppIcon IsNot Nothing Then f.Icon = AppIcon
        ' Hooking HandleCreated darkens the title bar every time the window handle is created,
        ' including when it is recreated. Each call to StyleForm adds another handler.
        AddHandler f.HandleCreated, Sub() UseDarkTitleBar(f)
    End Sub

#Region "アプリアイコン(読み込みは初回利用時)"
    Private _appIcon As Icon
    Private _appIconLoaded As Boolean

    Public ReadOnly Property AppIcon As Icon
        Get
            ' The flag is set before the lookup, so the resource is searched only once. If it is
            ' missing, AppIcon stays Nothing and StyleForm skips the icon.
            If Not _appIconLoaded Then
                _appIconLoaded = True
                Using stream = GetType(Theme).Assembly.
                    GetManifestResourceStream("LanlaVo.ico")
                    If stream IsNot Nothing Then _appIcon = New Icon(stream)
                End Using
            End If
            Return _appIcon
        End Get
    End Property

#End Region

    ''' <summary>ContextMenuStrip をダークテーマで生成する。</summary>
    Public Function CreateMenu() As ContextMenuStrip
        Dim m As New ContextMenuStrip()
        m.ShowImageMargin = False
        m.Font = UiFont
        m.BackColor = PanelColor
        m.ForeColor = TextColor
        m.Renderer = New ToolStripProfessionalRenderer(New DarkMenuColors())
        Return m
    End Function

    Private NotInheritable Class DarkMenuColors
        Inherits ProfessionalColorTable

        Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
            Get
                Return PanelColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuBorder As Color
            Get
                Return BorderColor
            End Get
        End Property

        ''' <summary>
        ''' The highlighted item gets an accent border over a flat RaisedColor fill, because both
        ''' gradient ends below are the same color.
        ''' </summary>
        Public Overrides ReadOnly Property MenuItemBorder As Color
            Get
                Return AccentColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelected As Color
            Get
                Return RaisedColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
            Get
                Return RaisedColor
            End Get
        End Property

        Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
            Get
                Return RaisedColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorDark As Color
            Get
                Return BorderColor
            End Get
        End Property

        Public Overrides ReadOnly Property SeparatorLight As Color
            Get
                Return BorderColor
            End Get
        End Property

    End Class

    ''' <summary>項目を追加する。enabled=False は FaintColor で無効表示。</summary>
    Public Function AddMenuItem(menu As ContextMenuStrip, text As String, onClick As Action,
                                Optional detail As String = "", Optional enabled As Boolean = True) _
                                As ToolStripMenuItem
        ' The detail text appears only in the shortcut-text column and binds no key.
        Dim item As New ToolStripMenuItem(text) With {
            .ForeColor = If(enabled, TextColor, FaintColor), .Enabled = enabled, .ShortcutKeyDisplayString = detail}
        ' A Nothing onClick leaves the item without a click handler. Otherwise the handler ignores
        ' its sender and event arguments and just invokes the action.
        If onClick IsNot Nothing Then AddHandler item.Click, (Sub(s, e) onClick())
        menu.Items.Add(item)
        Return item
    End Function

    ''' <summary>テキストボックス系を装飾する。</summary>
    Public Sub StyleTextBox(t As TextBoxBase)
        t.BackColor = PanelColor
        t.ForeColor = TextColor
        t.BorderStyle = BorderStyle.FixedSingle
        t.Font = UiFont
    End Sub

End Module
