' Draws a rounded pill containing a running or stopped badge, followed by a caption and a colored
' value text, all taken from state pushed in through SetRunning and SetInfo. Both setters repaint
' only when a value actually changes. Each paint measures the badge text to size the badge and
' moves _badgeRight to just past it. The mouse handlers use that boundary to show a hand cursor
' and to raise InfoClicked for left clicks to the right of the badge. Before the first paint, the
' boundary is its initial 90 pixels.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D

''' <summary>
''' タイトルバーに埋め込む自動購入状態 + 残高のピル型バッジ。
''' 左側に状態バッジ、その右に淡色キャプションと色付き残高テキストを描画する。
''' SetInfo(caption, text, color) でキャプションと残高テキスト・色を設定する。
''' ポーリングTimerなし・外部から受け取った状態を描画するだけ。
''' </summary>
Friend NotInheritable Class StatusPill
    Inherits Control

    Private Shared ReadOnly ValueFont As Font = New Font("Consolas", 10.5!)
    Private Shared ReadOnly PillColor As Color = ColorTranslator.FromHtml("#1B1F22")
    Private Shared ReadOnly RunningColor As Color = ColorTranslator.FromHtml("#F28A2E")
    Private Shared ReadOnly RunningText As Color = ColorTranslator.FromHtml("#1A0E04")
    Private Shared ReadOnly StoppedColor As Color = ColorTranslator.FromHtml("#262C30")
    Private Shared ReadOnly CaptionColor As Color = ColorTranslator.FromHtml("#8B9297")

    Private _running As Boolean
    Private _caption As String = "本日の開催"
    Private _balance As String = "確認中…"
    Private _balanceColor As Color = Theme.DimColor

    ''' <summary>バッジ右側のキャプション/残高部をクリックした(=インフォ表示要求)。</summary>
    Public Event InfoClicked As EventHandler

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        Size = New Size(252, 34)
        Margin = New Padding(0)
    End Sub

    ''' <summary>自動購入の状態をセットする(変化時のみ再描画)。</summary>
    Public Sub SetRunning(running As Boolean)
        ' Skips the repaint when the state is unchanged.
        If _running = running Then Return
        _running = running
        Invalidate()
    End Sub

    ''' <summary>バッジ隣の淡色キャプションと色付き残高テキストをセット
    ''' (変化時のみ再描画)。</summary>
    Public Sub SetInfo(caption As String, text As String, color As Color)
        ' All three values must match for the repaint to be skipped; a change to any one of them
        ' redraws the pill.
        If _caption = caption AndAlso _balance = text AndAlso _balanceColor = color Then Return
        _caption = caption
        _balance = text
        _balanceColor = color
        Invalidate()
    End Sub

    ' バッジより右(_badgeRight 以降)をクリックするとインフォを開く
    Private _badgeRight As Integer = 90

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Assigns the cursor only when it differs, so moving the mouse does not reset it on every
        ' event.
        Dim c = If(e.X >= _badgeRight, Cursors.Hand, Cursors.Default)
        If Cursor <> c Then Cursor = c
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button = MouseButtons.Left AndAlso e.X >= _badgeRight Then RaiseEvent InfoClicked(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Fills with the parent's background so that the corners outside the rounded outline blend
        ' in, falling back to the panel color when there is no parent.
        g.Clear(If(Parent IsNot Nothing, Parent.BackColor, Theme.PanelColor))
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' ピル全体の背景
        Using outer = RoundShape.RoundedPath(New RectangleF(0.5!, 0.5!, Width - 1.0!, Height - 1.0!), 6!)
            Using f = New SolidBrush(PillColor)
                g.FillPath(f, outer)
            End Using
        End Using

        Dim fmt = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or
                  TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding

        ' 状態バッジ(幅はテキスト計測)
        Dim badgeCaption = If(_running, "●  監視中", "停止")
        Dim badgeW = TextRenderer.MeasureText(badgeCaption, Theme.UiFontBold,
                                              New Size(Integer.MaxValue, Integer.MaxValue),
                                              fmt).Width + 22
        Dim badge = New RectangleF(4.0!, 4.0!, badgeW, Height - 8.0!)
        Using bp = RoundShape.RoundedPath(badge, 4!)
            Using bb = New SolidBrush(If(_running, RunningColor, StoppedColor))
                g.FillPath(bb, bp)
            End Using
        End Using
        TextRenderer.DrawText(g, badgeCaption, Theme.UiFontBold,
                              Rectangle.Round(badge),
                              If(_running, RunningText, Theme.DimColor),
                              fmt Or TextFormatFlags.HorizontalCenter)

        ' The clickable area starts 4 px past the badge, inside the 10 px gap before the caption,
        ' so it follows the badge width of the most recent paint.
        _badgeRight = CInt(badge.Right) + 4
        Dim textX = CInt(badge.Right) + 10
        ' バッジ隣の淡色キャプション
        Dim caption = _caption
        ' The caption's measured width decides where the value text starts: 6 px after it.
        Dim capW = TextRenderer.MeasureText(caption, Theme.SmallFont,
                                            New Size(Integer.MaxValue, Integer.MaxValue),
                                            fmt).Width
        TextRenderer.DrawText(g, caption, Theme.SmallFont,
                              New Rectangle(textX, 0, capW + 2, Height),
                              CaptionColor, fmt)
        textX += capW + 6
        ' The value width never drops below 10 px, even when a long caption pushes the text near
        ' the right edge.
        TextRenderer.DrawText(g, _balance, ValueFont,
                              New Rectangle(textX, 0, Math.Max(10, Width - textX - 4), Height),
                              _balanceColor, fmt)
    End Sub
End Class
