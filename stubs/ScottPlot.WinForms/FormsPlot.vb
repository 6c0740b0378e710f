' Stand-in for ScottPlot.WinForms.FormsPlot (the ScottPlot.WinForms package is not served here): a control that draws its real ScottPlot.Plot.
Imports System.Drawing.Imaging
Imports GdiPixelFormat = System.Drawing.Imaging.PixelFormat
Imports SkiaSharp

Namespace ScottPlot.WinForms

    ''' <summary>ScottPlot の Plot を描くだけのコントロール（マウスでの拡大や移動はしない）。</summary>
    Public NotInheritable Class FormsPlot
        Inherits Control

        ''' <summary>描く図。</summary>
        Public ReadOnly Property Plot As New ScottPlot.Plot()

        Public Sub New()
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        ''' <summary>図をコントロールの大きさで描く（Refresh も再描画を通ってここに来る）。</summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Width < 1 OrElse Height < 1 Then Return
            ' Skia's Bgra8888 premultiplied matches the memory layout of GDI+'s 32bppPArgb, so the
            ' plot renders straight into the bitmap's pixels.
            Using image As New Bitmap(Width, Height, GdiPixelFormat.Format32bppPArgb)
                Dim pixels = image.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.WriteOnly, image.PixelFormat)
                Try
                    Using surface = SKSurface.Create(New SKImageInfo(Width, Height, SKColorType.Bgra8888, SKAlphaType.Premul), pixels.Scan0, pixels.Stride)
                        Plot.Render(surface.Canvas, Width, Height)
                    End Using
                Finally
                    image.UnlockBits(pixels)
                End Try
                e.Graphics.DrawImageUnscaled(image, 0, 0)
            End Using
        End Sub

    End Class

End Namespace
