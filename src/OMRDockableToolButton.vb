' Renders a custom-painted button whose face colour follows its active, pressed and hovered state,
' with an image scaled to fit inside it. The mouse overrides set the hover and pressed flags, and
' the IsActive and ToolImage setters change their fields. Each of these calls Invalidate, so
' OnPaint always redraws from the current fields. The control owns the assigned image: replacing
' it or disposing the control disposes the previous instance, so callers must not hand in an image
' they still use elsewhere.
Imports System.Drawing.Drawing2D

''' <summary>
''' Draws one docked tool button with an optional scaled image.
''' </summary>
Friend NotInheritable Class OMRDockableToolButton
    Inherits Control

    ''' <summary>
    ''' Owned image, disposed by the ToolImage setter when replaced and by Dispose when the control
    ''' goes away.
    ''' </summary>
    Private _toolImage As System.Drawing.Image
    Private _isActive As Boolean
    Private _isHovered As Boolean
    Private _isPressed As Boolean

    Public Sub New()
        ' All painting happens in WM_PAINT into a double buffer, which avoids flicker from a
        ' separate background erase. ResizeRedraw is needed because the image size and position
        ' are computed from ClientSize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.SupportsTransparentBackColor Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)
        BackColor = Color.FromArgb(75, 77, 82)
        Cursor = Cursors.Hand
        TabStop = False
    End Sub

    Public Property ToolImage As System.Drawing.Image
        Get
            Return _toolImage
        End Get
        Set(value As System.Drawing.Image)
            ' The reference check stops a reassignment of the same instance from disposing it and
            ' leaving the field pointing at a disposed image.
            If Not ReferenceEquals(_toolImage, value) Then
                If _toolImage IsNot Nothing Then
                    _toolImage.Dispose()
                End If
                _toolImage = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If _isActive <> value Then
                _isActive = value
                Invalidate()
            End If
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _isHovered = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isHovered = False
        ' Leaving also clears the pressed flag, so dragging out with the button held does not
        ' leave pressed shading behind.
        _isPressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left Then
            _isPressed = True
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            _isPressed = False
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        e.Graphics.CompositingQuality = CompositingQuality.HighQuality

        ' The outline is one pixel smaller because DrawRectangle draws the right and bottom edges
        ' one pixel outside the given size. Math.Max keeps a zero-size control from getting a
        ' negative width.
        Dim outline = New Rectangle(0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        ' Active wins over pressed, which wins over hovered, so an active button keeps its colour
        ' under the mouse.
        Dim fill As Color = If(_isActive, Color.FromArgb(86, 108, 128),
                           If(_isPressed, Color.FromArgb(104, 106, 112),
                           If(_isHovered, Color.FromArgb(96, 98, 104), Color.FromArgb(86, 88, 94))))
        Using brush As New SolidBrush(fill)
            e.Graphics.FillRectangle(brush, outline)
        End Using

        Using pen As New Pen(Color.FromArgb(55, 57, 62), 1.0F)
            e.Graphics.DrawRectangle(pen, outline)
        End Using

        If _toolImage Is Nothing OrElse ClientSize.Width <= 4 OrElse ClientSize.Height <= 4 Then Return
        ' The image is fitted into a box at 72% of the client size. For a 40x30 client that gives
        ' 29x22 (28.8 and 21.6 rounded by CInt).
        Dim targetWidth As Integer = Math.Max(1, CInt(ClientSize.Width * 0.72))
        Dim targetHeight As Integer = Math.Max(1, CInt(ClientSize.Height * 0.72))
        ' One shared ratio keeps the aspect ratio. For a 64x32 image, min(29/64, 22/32) = 0.453125
        ' gives 29x14, because CInt rounds 14.5 to even.
        Dim ratio As Double = Math.Min(targetWidth / Math.Max(1, _toolImage.Width), targetHeight / Math.Max(1, _toolImage.Height))
        Dim imageWidth As Integer = Math.Max(1, CInt(_toolImage.Width * ratio))
        Dim imageHeight As Integer = Math.Max(1, CInt(_toolImage.Height * ratio))
        ' Centred by integer division: (40-29)\2 = 5 and (30-14)\2 = 8 for the example above.
        Dim imageBounds = New Rectangle((ClientSize.Width - imageWidth) \ 2,
                                        (ClientSize.Height - imageHeight) \ 2,
                                        imageWidth, imageHeight)
        ' The source rectangle covers the whole image in pixels, so the full picture is scaled
        ' into imageBounds.
        e.Graphics.DrawImage(_toolImage, imageBounds, 0, 0, _toolImage.Width, _toolImage.Height, GraphicsUnit.Pixel)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The image is released only on an explicit Dispose, not from the finalizer path.
        If disposing AndAlso _toolImage IsNot Nothing Then
            _toolImage.Dispose()
            _toolImage = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
