Imports System.Drawing.Drawing2D

''' <summary>角丸の図形。</summary>
Friend Module RoundShape

    ''' <summary>rect の四隅を半径 radius で丸めた経路（呼び出し側で Dispose する）。</summary>
    Friend Function RoundedPath(rect As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        ' The corner arcs cannot be wider than the rectangle itself.
        Dim d = Math.Min(radius * 2, Math.Min(rect.Width, rect.Height))
        If d <= 0 Then
            path.AddRectangle(rect)
            Return path
        End If
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

End Module
