' REPLACEMENT for SkiaSharp.Views.WindowsForms' SKControl and SkiaSharp.Views.Desktop's
' SKPaintSurfaceEventArgs, which no package source here serves. A Windows Forms control that
' raises PaintSurface with a real SKSurface of its client size and paints the result onto itself.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports SkiaSharp

Namespace SkiaSharp.Views.Desktop

    Public Class SKPaintSurfaceEventArgs
        Inherits EventArgs

        Public Sub New(surface As SKSurface, info As SKImageInfo)
            Me.Surface = surface
            Me.Info = info
        End Sub

        Public ReadOnly Property Surface As SKSurface
        Public ReadOnly Property Info As SKImageInfo
    End Class

    Public Class SKControl
        Inherits Control

        Public Event PaintSurface As EventHandler(Of SKPaintSurfaceEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim width = ClientSize.Width
            Dim height = ClientSize.Height
            If width <= 0 OrElse height <= 0 Then Return

            Dim info As New SKImageInfo(width, height, SKColorType.Bgra8888, SKAlphaType.Premul)
            Using bitmap As New Bitmap(width, height, PixelFormat.Format32bppPArgb)
                Dim data = bitmap.LockBits(New Rectangle(0, 0, width, height), ImageLockMode.WriteOnly, bitmap.PixelFormat)
                Try
                    Using surface = SKSurface.Create(info, data.Scan0, data.Stride)
                        OnPaintSurface(New SKPaintSurfaceEventArgs(surface, info))
                        surface.Canvas.Flush()
                    End Using
                Finally
                    bitmap.UnlockBits(data)
                End Try
                e.Graphics.DrawImage(bitmap, 0, 0)
            End Using
        End Sub

        Protected Overridable Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
            RaiseEvent PaintSurface(Me, e)
        End Sub
    End Class

End Namespace
