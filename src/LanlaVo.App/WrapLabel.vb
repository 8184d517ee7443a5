''' <summary>
''' テキストをラベル幅に折り返して行ごとに描画する軽量コントロール。
''' <see cref="FitHeight"/> で <see cref="Height"/> を実際の総行数に合わせ続けるため、
''' 親のレイアウトが折り返し行を採寸できる。
''' 折り返しは <see cref="FitCount"/>（幅内最長接頭辞の二分探索）＋
''' <see cref="AdjustBreak"/>（行頭・行末禁則・英単語分断防止）の規則ベースで行う。
''' </summary>
Friend NotInheritable Class WrapLabel
    Inherits Control

    ''' <summary>
    ''' Characters that may not begin a line; AdjustBreak moves the break past them so they stay at
    ''' the end of the previous line.
    ''' </summary>
    Private Const NoLineStart As String =
        "、。，．,.!?！？：；・）」』】〕〉》｝)]}ーぁぃぅぇぉっゃゅょゎァィゥェォッャュョヮ々"
    ''' <summary>
    ''' Opening brackets that may not end a line; AdjustBreak moves the break before them so they
    ''' start the next line.
    ''' </summary>
    Private Const NoLineEnd As String = "（「『【〔〈《｛([{"
    ''' <summary>
    ''' Measure and OnPaint both use these flags, so each line is drawn with the same metrics it was
    ''' measured with.
    ''' </summary>
    Private Const Flags As TextFormatFlags =
        TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or
        TextFormatFlags.NoPadding

    ''' <summary>
    ''' Cached wrap result, valid only for the width stored in _linesWidth.
    ''' </summary>
    Private _lines As List(Of String)
    ''' <summary>
    ''' -1 never equals a real width, because callers pass at least 1, so setting it forces GetLines
    ''' to wrap the text again.
    ''' </summary>
    Private _linesWidth As Integer = -1
    ''' <summary>
    ''' Re-entrancy guard: setting Height raises OnSizeChanged, which calls FitHeight again.
    ''' </summary>
    Private _fitting As Boolean
    Private _lineRatio As Single = 1.6F

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        AccessibleRole = AccessibleRole.StaticText
    End Sub

    ''' <summary>行間隔／フォント行の倍率（既定 1.6、最小 1.0）。</summary>
    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(
        System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property LineRatio As Single
        Get
            Return _lineRatio
        End Get
        Set(value As Single)
            ' Values below 1.0 are raised to 1.0, so the line pitch is never smaller than the
            ' font's natural line height.
            _lineRatio = Math.Max(1.0F, value)
            FitHeight()
            Invalidate()
        End Set
    End Property

    ' The screen's DPI, read once: Mono has no Control.DeviceDpi.
    Private Shared ReadOnly ScreenDpiY As Single = ReadScreenDpiY()

    Private Shared Function ReadScreenDpiY() As Single
        Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
            Return g.DpiY
        End Using
    End Function

    ''' <summary>
    ''' Vertical distance between line tops. For example, 12pt at 96 DPI gives 16px; 16 × 1.6 =
    ''' 25.6, rounded up to 26. The result is never less than Font.Height.
    ''' </summary>
    Private Function Pitch() As Integer
        Dim natural As Single = Font.SizeInPoints * ScreenDpiY / 72.0F
        Return Math.Max(Font.Height, CInt(Math.Ceiling(natural * _lineRatio)))
    End Function

    ''' <summary>
    ''' Width of the widest hard line without wrapping, plus horizontal padding and 2px.
    ''' </summary>
    Public Function LongestLineWidth() As Integer
        Dim longest As Integer = 0
        For Each ln As String In Text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
            longest = Math.Max(longest,
                TextRenderer.MeasureText(ln, Font, New Size(Integer.MaxValue, Integer.MaxValue),
                    TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or
                    TextFormatFlags.NoPadding).Width)
        Next
        Return longest + Padding.Horizontal + 2
    End Function

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        ' Text changes invalidate the cache even at the same width, so the stale lines are not
        ' reused.
        _linesWidth = -1
        FitHeight()
        Invalidate()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        _linesWidth = -1
        FitHeight()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Only the wrap width changes here, so the width-keyed cache misses without an explicit reset.
    ''' </summary>
    Protected Overrides Sub OnPaddingChanged(e As EventArgs)
        MyBase.OnPaddingChanged(e)
        FitHeight()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Resizing refits Height to the new line count; ResizeRedraw handles the repaint.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        FitHeight()
    End Sub

    Private Sub FitHeight()
        ' A zero-width control is not sized, because no wrap width can be computed yet.
        If _fitting OrElse Width <= 0 Then Return
        _fitting = True
        Try
            Dim lines As List(Of String) = GetLines(Math.Max(1, Width - Padding.Horizontal))
            ' Empty text yields a single empty line, so it is special-cased to padding-only height
            ' and not to one line's pitch.
            Dim h As Integer = If(Text = "", 0, lines.Count * Pitch()) +
                Padding.Vertical
            ' Height is set only on a real change, which limits further size events.
            If Height <> h Then Height = h
        Finally
            _fitting = False
        End Try
    End Sub

    Private Function Measure(s As String) As Integer
        Return TextRenderer.MeasureText(s, Font, New Size(Integer.MaxValue, Integer.MaxValue),
            Flags).Width
    End Function

    ''' <summary>maxWidth を超えない最長接頭辞の長さ（1 文字目は幅に収まらなくても必ず置く）。</summary>
    Private Function FitCount(s As String, maxWidth As Integer) As Integer
        ' When the whole string fits, the result is the full length and AdjustBreak is skipped by
        ' the caller.
        If Measure(s) <= maxWidth Then Return s.Length
        Dim lo As Integer = 1
        Dim hi As Integer = s.Length - 1
        While lo < hi
            ' Rounds up so lo always advances; hi starts at Length-1 because the full length is
            ' already known not to fit.
            Dim mid As Integer = (lo + hi + 1) \ 2
            If Measure(s.Substring(0, mid)) <= maxWidth Then
                lo = mid
            Else
                hi = mid - 1
            End If
        End While
        Return lo
    End Function

    ''' <summary>
    ''' 折り位置 n を日本語組版の規則で調整する:
    ''' 句読点・閉じ括弧頭を前の行末へ送り追い込み、開き括弧末を次行へ送り、英単語の分断を避ける。
    ''' </summary>
    Private Shared Function AdjustBreak(s As String, n As Integer) As Integer
        ' If the break falls inside an ASCII word, move it back to the start of that word. For
        ' "hello world" broken after "wo" (n=8), w backs up to 6. A word that starts at index 0 is
        ' left split, because there is nowhere earlier to break.
        If IsWordChar(s(n - 1)) AndAlso IsWordChar(s(n)) Then
            Dim w As Integer = n - 1
            While w > 0 AndAlso IsWordChar(s(w - 1))
                w -= 1
            End While
            If w > 0 Then n = w
        End If
        ' This may push n to s.Length, putting the whole remainder on one line even if it
        ' overflows.
        Do While n < s.Length AndAlso NoLineStart.IndexOf(s(n)) >= 0
            n += 1
        Loop
        ' n stays above 1 so at least one character is placed, and stays below Length so the end
        ' of a paragraph is never pulled back.
        Do While n > 1 AndAlso n < s.Length AndAlso NoLineEnd.IndexOf(s(n - 1)) >= 0
            n -= 1
        Loop
        Return n
    End Function

    ''' <summary>
    ''' Only ASCII letters, digits, '_' and '-' count, so CJK text can break between any two
    ''' characters.
    ''' </summary>
    Private Shared Function IsWordChar(c As Char) As Boolean
        Return c < ChrW(128) AndAlso (Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c)
    End Function

    Private Function GetLines(maxWidth As Integer) As List(Of String)
        If _lines IsNot Nothing AndAlso _linesWidth = maxWidth Then Return _lines
        Dim lines As New List(Of String)
        For Each para As String In Text.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
            Dim rest As String = para
            ' Blank hard lines are kept as empty lines, so consecutive line feeds still take
            ' vertical space.
            If rest = "" Then
                lines.Add("")
                Continue For
            End If
            While rest <> ""
                Dim n As Integer = FitCount(rest, maxWidth)
                If n < rest.Length Then n = AdjustBreak(rest, n)
                lines.Add(rest.Substring(0, n).TrimEnd())
                ' Leading spaces on the next line are dropped; trailing whitespace on the current
                ' line was already trimmed.
                rest = rest.Substring(n).TrimStart(" "c)
            End While
        Next
        _lines = lines
        _linesWidth = maxWidth
        Return lines
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        If Text = "" Then Return
        Dim step_ As Integer = Pitch()
        ' Centers the font's line height inside each pitch slot. With pitch 26 and Font.Height 19,
        ' the first baseline box starts 3px below Padding.Top.
        Dim y As Integer = Padding.Top + (step_ - Font.Height) \ 2
        For Each ln As String In GetLines(Math.Max(1, Width - Padding.Horizontal))
            TextRenderer.DrawText(e.Graphics, ln, Font, New Point(Padding.Left, y),
                ForeColor, Flags)
            y += step_
        Next
    End Sub

End Class

''' <summary>
''' 文字チップ（カラーバッジ）。文字サイズに応じて <see cref="Size"/> を自己採寸する。
''' Paint はコントロールの <see cref="BackColor"/> ではなく親の背景色で下地を塗る。
''' <see cref="Margin"/> は右 8・他 0 に設定する。
''' </summary>
Friend NotInheritable Class LightChip
    Inherits Control

    Private _back As Color = LightTheme.GrayChipBack
    Private _fore As Color = LightTheme.GrayChipText
    Private _dot As Color = Color.Empty
    Private ReadOnly _padX As Integer
    Private ReadOnly _minHeight As Integer

    Public Sub New(font As Font, Optional padX As Integer = 10, Optional minHeight As Integer = 24)
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or
            ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, False)
        TabStop = False
        Me.Font = font
        _padX = padX
        _minHeight = minHeight
        Margin = New Padding(0, 0, 8, 0)
    End Sub

    ''' <summary>内容を設定し、必要なときだけサイズを自己採寸して再描画する。</summary>
    Public Sub SetChip(text As String, back As Color, fore As Color, Optional dot As Color = Nothing)
        ' The Width > 0 check makes the first call size the chip even when its values equal the
        ' defaults.
        If Me.Text = text AndAlso _back = back AndAlso _fore = fore AndAlso
           _dot = dot AndAlso Width > 0 Then Return
        Me.Text = text
        _back = back
        _fore = fore
        _dot = dot
        ' An empty dot colour, which the default Nothing becomes, tells ChipSize to leave out the
        ' dot.
        Size = LightTheme.ChipSize(text, Font, Not dot.IsEmpty, _padX, _minHeight)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Painting the surround in the parent's colour makes the area outside the drawn chip match
        ' its container.
        e.Graphics.Clear(If(Parent Is Nothing, LightTheme.CardColor, Parent.BackColor))
        LightTheme.DrawChip(e.Graphics, ClientRectangle, Text, _back, _fore, Font, _dot,
            Nothing, _padX)
    End Sub

End Class
