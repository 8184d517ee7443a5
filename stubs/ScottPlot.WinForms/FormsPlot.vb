' Stand-in for the ScottPlot.WinForms FormsPlot control (ScottPlot.WinForms is not served by the
' package registry). It renders the ScottPlot core Plot to a PNG image at the control's size and
' paints that image. Only the members the program uses are provided: the control itself, Plot
' and Refresh(). No mouse interaction (pan/zoom) is implemented.

''' <summary>
''' A control that shows a ScottPlot <see cref="ScottPlot.Plot"/>. Call <see cref="Refresh"/> after
''' changing the plot to redraw it.
''' </summary>
Public Class FormsPlot
    Inherits Control

    ''' <summary>The plot drawn by this control.</summary>
    Public ReadOnly Property Plot As New ScottPlot.Plot()

    ''' <summary>Last rendered image; Nothing until the first paint or after a change.</summary>
    Private _image As Bitmap

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw, True)
        DoubleBuffered = True
    End Sub

    ''' <summary>Renders the plot again and repaints the control.</summary>
    Public Overrides Sub Refresh()
        DropImage()
        MyBase.Refresh()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        DropImage()
        MyBase.OnSizeChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim w = ClientSize.Width
        Dim h = ClientSize.Height
        If w <= 0 OrElse h <= 0 Then Return
        If _image Is Nothing OrElse _image.Width <> w OrElse _image.Height <> h Then
            DropImage()
            _image = RenderPlot(w, h)
        End If
        If _image IsNot Nothing Then e.Graphics.DrawImageUnscaled(_image, 0, 0)
    End Sub

    ''' <summary>
    ''' Renders <see cref="Plot"/> through ScottPlot core (SkiaSharp) and converts the PNG bytes
    ''' into a System.Drawing bitmap. A failed render leaves the control blank with the message.
    ''' </summary>
    Private Function RenderPlot(w As Integer, h As Integer) As Bitmap
        Try
            Dim png = Plot.GetImageBytes(w, h, ScottPlot.ImageFormat.Png)
            Using ms As New MemoryStream(png), decoded As New Bitmap(ms)
                ' Copy so the bitmap does not depend on the stream staying open.
                Return New Bitmap(decoded)
            End Using
        Catch ex As Exception
            Dim bmp As New Bitmap(w, h)
            Using g = Graphics.FromImage(bmp), br As New SolidBrush(ForeColor)
                g.Clear(BackColor)
                g.DrawString("Plot rendering failed: " & ex.Message, Font, br, New RectangleF(4, 4, w - 8, h - 8))
            End Using
            Return bmp
        End Try
    End Function

    Private Sub DropImage()
        If _image IsNot Nothing Then
            _image.Dispose()
            _image = Nothing
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then DropImage()
        MyBase.Dispose(disposing)
    End Sub
End Class
