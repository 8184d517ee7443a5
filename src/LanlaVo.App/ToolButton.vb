' Draws a flat rounded button itself instead of using the system look. The kind passed to the
' constructor fixes the fill, border and text colors and the horizontal padding, and these never
' change afterward. The mouse overrides flip the hover and pressed flags and invalidate, and
' OnPaint picks colors from the flags and Enabled on every paint. With AutoSize on,
' GetPreferredSize sets the size from the caption.
Option Strict On
Option Explicit On

''' <summary>ツールボタンの見た目の種類。</summary>
Friend Enum ToolButtonKind
    Quiet   ' 既定面 + 淡いボーダー(主でない操作)
    Primary ' 金 — ダイアログの主動作
    View    ' 青地 — 一覧表示系
End Enum

''' <summary>角丸の面を自前で描くツールボタン。</summary>
Friend NotInheritable Class ToolButton
    Inherits Button

    ''' <summary>ツールバーの共通高さ。</summary>
    Public Const ButtonHeight As Integer = 34

    ''' <summary>
    ''' Color.Empty marks a part that is not drawn at all: Primary has no border, and Quiet has no
    ''' fill.
    ''' </summary>
    Private ReadOnly _fill, _fillHover, _border, _borderHover As Color
    Private ReadOnly _text, _textHover As Color
    Private ReadOnly _padX As Integer
    Private _hover, _pressed As Boolean

    Private Shared ReadOnly PrimaryFont As New Font("Yu Gothic UI", 10.5!, FontStyle.Bold)
    Private Shared ReadOnly QuietFont As New Font("Yu Gothic UI", 9.0!)

    Public Sub New(kind As ToolButtonKind, caption As String)
        ' UserPaint, with all painting done in WM_PAINT, hands drawing entirely to OnPaint;
        ' ResizeRedraw repaints on every resize.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Text = caption
        Cursor = Cursors.Hand
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        Margin = New Padding(0)
        Select Case kind
            Case ToolButtonKind.Primary
                _fill = ColorTranslator.FromHtml("#EFA831") : _fillHover = ColorTranslator.FromHtml("#FFBC56")
                _border = Color.Empty : _borderHover = Color.Empty ' 塗りのみ(枠線なし)
                _text = ColorTranslator.FromHtml("#1B1408") : _textHover = _text : _padX = 22
                Font = PrimaryFont
            Case ToolButtonKind.View
                _fill = ColorTranslator.FromHtml("#11212C") : _fillHover = ColorTranslator.FromHtml("#182E3D")
                _border = ColorTranslator.FromHtml("#2D5A78") : _borderHover = _border
                _text = ColorTranslator.FromHtml("#B4DEFC") : _textHover = _text : _padX = 12
                Font = Theme.UiFont
            Case Else
                _fill = Color.Empty : _fillHover = Color.Empty
                _border = ColorTranslator.FromHtml("#30363B") : _borderHover = ColorTranslator.FromHtml("#4A5157")
                _text = ColorTranslator.FromHtml("#9AA1A6") : _textHover = ColorTranslator.FromHtml("#D9DDE0") : _padX = 10
                Font = QuietFont
        End Select
    End Sub

    Public Overrides Function GetPreferredSize(proposedSize As Size) As Size
        ' proposedSize is ignored. Width is the single-line caption width plus padding on both
        ' sides, and height is always 34; a 60-pixel Primary caption gives 104 by 34.
        Dim w = TextRenderer.MeasureText(Text, Font, New Size(Integer.MaxValue, Integer.MaxValue),
                                         TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Width
        Return New Size(w + 2 * _padX, ButtonHeight)
    End Function

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _hover = True : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Leaving also clears the pressed flag, so dragging out while the button is held drops the
        ' pressed look.
        _hover = False : _pressed = False : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
        MyBase.OnMouseDown(mevent)
        _pressed = True : Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
        MyBase.OnMouseUp(mevent)
        _pressed = False : Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
        Dim g = pevent.Graphics
        ' Clearing with the parent's background makes the corners outside the rounded path match
        ' the surface behind the button.
        g.Clear(If(Parent Is Nothing, PanelColor, Parent.BackColor))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim hot = Enabled AndAlso _hover
        Dim fill = If(hot, _fillHover, _fill)
        ' Pressing darkens the fill by 10 percent. Quiet has no fill, so it shows no pressed
        ' change.
        If Enabled AndAlso _pressed AndAlso Not fill.IsEmpty Then fill = ControlPaint.Dark(fill, 0.1F)
        Dim border = If(hot, _borderHover, _border)
        ' The half-pixel inset makes the 1-pixel outline fall on whole pixels; the corner radius
        ' is 6.
        Using path = RoundedPath(New RectangleF(0.5F, 0.5F, Width - 1, Height - 1), 6.0F)
            If Not fill.IsEmpty Then
                Using br As New SolidBrush(fill) : g.FillPath(br, path) : End Using
            End If
            If Not border.IsEmpty Then
                Using outline As New Pen(border, 1)
                    g.DrawPath(outline, path)
                End Using
            End If
        End Using
        ' Disabled buttons ignore hover for every part and draw the caption in FaintColor.
        ' NoPrefix draws & literally instead of as a mnemonic.
        Dim captionColor = If(Not Enabled, Theme.FaintColor, If(hot, _textHover, _text))
        TextRenderer.DrawText(g, Text, Font, ClientRectangle, captionColor,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.SingleLine Or TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
    End Sub

End Class
