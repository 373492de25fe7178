' Paints a single image scaled to fit inside the control and centred, with high-quality
' interpolation, over a flat background colour. Setting Image stores the reference and invalidates
' the control, which leads to OnPaint. OnPaint clears the background itself, then takes the
' aspect-preserving target rectangle from CalculateImageDestinationRectangle and draws into it.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

Friend Class HighQualityImageButton
    Inherits Control

    Private CurrentImage As Image

    Public Property Image() As Image
        Get
            Return CurrentImage
        End Get
        Set(ByVal value As Image)
            CurrentImage = value
            ' The image is held by reference. Invalidate queues a repaint so the new picture shows
            ' without the caller forcing one.
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' Double buffering with all painting in WM_PAINT avoids flicker. ResizeRedraw repaints on
        ' every resize so the fitted rectangle is recomputed.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint, True)
        UpdateStyles()

        BackColor = SystemColors.Control
        TabStop = False
        ' Reports the control to accessibility tools as a push button.
        AccessibleRole = AccessibleRole.PushButton
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The background is cleared here explicitly so each frame starts from a plain BackColor
        ' fill.
        OnPaintBackground(e)

        ' Stops after the background when there is no image or no area to draw into.
        If CurrentImage Is Nothing Then Return
        If ClientSize.Width <= 0 Then Return
        If ClientSize.Height <= 0 Then Return

        e.Graphics.CompositingQuality = CompositingQuality.HighQuality
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

        Dim destinationRect As RectangleF = CalculateImageDestinationRectangle()
        e.Graphics.DrawImage(CurrentImage, destinationRect)
    End Sub

    Private Function CalculateImageDestinationRectangle() As RectangleF
        Dim availableWidth As Single = Math.Max(0.0F, CSng(ClientSize.Width))
        Dim availableHeight As Single = Math.Max(0.0F, CSng(ClientSize.Height))
        ' Also guards the divisions below when the client size is zero.
        If availableWidth <= 0.0F OrElse availableHeight <= 0.0F Then Return RectangleF.Empty

        ' The smaller scale factor keeps the aspect ratio. For example, a 100x50 client and a
        ' 200x200 image give scales of 0.5 and 0.25. With 0.25 the image becomes 50x50, drawn at
        ' left 25 and top 0.
        Dim scaleX As Single = availableWidth / CurrentImage.Width
        Dim scaleY As Single = availableHeight / CurrentImage.Height
        Dim scale As Single = Math.Min(scaleX, scaleY)
        Dim imageWidth As Single = CurrentImage.Width * scale
        Dim imageHeight As Single = CurrentImage.Height * scale
        Dim imageLeft As Single = (ClientSize.Width - imageWidth) / 2.0F
        Dim imageTop As Single = (ClientSize.Height - imageHeight) / 2.0F

        Return New RectangleF(imageLeft, imageTop, imageWidth, imageHeight)
    End Function

End Class
