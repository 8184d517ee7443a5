' Builds a closed rounded-rectangle path whose corners are quarter arcs of the given radius.
Option Strict On
Option Explicit On

Friend Module RoundShape

    ''' <summary>角丸長方形の Path。ボタン・番号チップ・箱見出しで使う。</summary>
    Public Function RoundedPath(r As RectangleF, radius As Single) As System.Drawing.Drawing2D.GraphicsPath
        ' Each arc sits in a d-by-d square at one corner, going clockwise from the top-left.
        Dim d = radius * 2
        Dim path As New System.Drawing.Drawing2D.GraphicsPath()
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Module
