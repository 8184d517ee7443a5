''' <summary>ライトテーマの白面カード基底。グラフィックス自描画の丸角クリップ(ちらつき・継目なし)。</summary>
Friend Class LightCard
    Inherits Panel

    ''' <summary>角丸半径。</summary>
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property Radius As Single

    ''' <summary>枠線色。</summary>
    <ComponentModel.Browsable(False)>
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property BorderColor As Color

    ''' <summary>
    ''' The defaults are radius 12, a LineColor outline and a CardColor face; LightField overrides
    ''' all three after this constructor runs.
    ''' </summary>
    Public Sub New()

        Radius = 12
        BorderColor = LineColor

        SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.UserPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw,
            True
        )

        BackColor = CardColor
    End Sub

    ''' <summary>背景を丸角クリップで自描画(OS既定のクリア塗りと内容の継目=ちらつきを防ぐ)。</summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        Dim g = e.Graphics
        ' Only the background is custom-drawn. The area outside the rounded path takes the
        ' parent's color (PageColor with no parent), then the face is filled with BackColor and
        ' outlined with BorderColor. Setting Radius or BorderColor does not repaint by itself, so
        ' callers must Invalidate, as LightField.SetBorder does.
        g.Clear(If(Parent Is Nothing, PageColor, Parent.BackColor))
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        Using path = RoundShape.RoundedPath(
            New RectangleF(0.5F, 0.5F, Width - 1.0F, Height - 1.0F),
            Radius
        )

            Using brush As New SolidBrush(BackColor)
                g.FillPath(brush, path)
            End Using

            Using pen As New Pen(BorderColor)
                g.DrawPath(pen, path)
            End Using
        End Using
    End Sub

End Class
