' Provides two owner-drawn WinForms controls. The circular floating button clips itself to an
' ellipse region on every resize and tracks hover and press from mouse events, while the caller
' sets the active state. When an image is set, it paints that image. Otherwise it paints a
' state-coloured circle with a vector icon drawn on a 34-unit design grid, scaled to the circle.
' The side tab paints a path rounded on its left, with a fill that changes on hover and a chevron
' whose direction follows Expanded. Every state change calls Invalidate, so the next paint reads
' the current fields.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Friend Class OMRBlenderViewportFloatingButton
    Inherits Control


    ''' <summary>
    ''' Selects the vector icon to draw; when an image is set, it also decides whether a backdrop
    ''' circle is painted under the image.
    ''' </summary>
    Private _iconType As OMRBlenderViewportButtonIcon = OMRBlenderViewportButtonIcon.Zoom
    Private _isHovered As Boolean = False
    Private _isPressed As Boolean = False
    ''' <summary>
    ''' A persistent highlight controlled by the caller; in the colour priority it ranks below
    ''' pressed and above hover.
    ''' </summary>
    Private _isActiveVisual As Boolean = False
    ''' <summary>
    ''' The control only holds a reference to the image; nothing here disposes it, so the caller
    ''' keeps ownership of both the old and the new image.
    ''' </summary>
    Private _customImage As Image = Nothing

    ''' <summary>
    ''' The idle circle colours darken step by step from normal to hover to pressed; the active
    ''' colour is a light blue tint instead of a gray.
    ''' </summary>
    Private Shared ReadOnly NormalCircleColor As Color = Color.FromArgb(248, 248, 248)
    Private Shared ReadOnly HoverCircleColor As Color = Color.FromArgb(236, 236, 236)
    Private Shared ReadOnly PressedCircleColor As Color = Color.FromArgb(218, 218, 218)
    Private Shared ReadOnly ActiveCircleColor As Color = Color.FromArgb(214, 239, 252)
    Private Shared ReadOnly BorderCircleColor As Color = Color.FromArgb(188, 188, 188)
    Private Shared ReadOnly IconColor As Color = Color.FromArgb(55, 55, 55)

    Public Property CustomImage As Image
        Get
            Return _customImage
        End Get
        Set(value As Image)
            ' Compares by reference, so assigning the same image object again does not repaint.
            If _customImage IsNot value Then
                _customImage = value
                Invalidate()
            End If
        End Set
    End Property

    Public Property IsActiveVisual As Boolean
        Get
            Return _isActiveVisual
        End Get
        Set(Value As Boolean)
            If _isActiveVisual <> Value Then
                _isActiveVisual = Value
                Invalidate()
            End If
        End Set
    End Property

    Public Property IconType As OMRBlenderViewportButtonIcon
        Get
            Return _iconType
        End Get
        Set(Value As OMRBlenderViewportButtonIcon)
            ' Unlike the other setters, this one repaints even when the value is unchanged.
            _iconType = Value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' With UserPaint, AllPaintingInWmPaint and OptimizedDoubleBuffer, all drawing happens in
        ' OnPaint into a buffer; ResizeRedraw repaints the whole control on resize.
        ' SupportsTransparentBackColor must be set before BackColor is made transparent, because
        ' WinForms rejects a transparent BackColor otherwise.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or
                 ControlStyles.SupportsTransparentBackColor Or ControlStyles.StandardClick Or
                 ControlStyles.StandardDoubleClick, True)
        BackColor = Color.Transparent
        DoubleBuffered = True
        TabStop = False
        Cursor = Cursors.Hand
    End Sub

    ''' <summary>
    ''' Replaces the control Region with an ellipse matching the client size, so painting and mouse
    ''' hits outside the circle are clipped away.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)

        ' Sizes of 0 or 1 pixel are skipped, and whatever region was set before stays in place.
        If ClientSize.Width > 1 AndAlso ClientSize.Height > 1 Then
            ' The old region is kept so it can be disposed only after the new one is assigned;
            ' this way the control never points at a disposed region.
            Dim oldRegion As Region = Region
            Using graphicsPath As New GraphicsPath()
                graphicsPath.AddEllipse(0, 0, ClientSize.Width, ClientSize.Height)
                Region = New Region(graphicsPath)
            End Using
            If oldRegion IsNot Nothing Then oldRegion.Dispose()
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _isHovered = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _isHovered = False
        ' Leaving also clears the press, so a drag that exits the button while held down does not
        ' stay drawn as pressed.
        _isPressed = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only the left button shows the pressed look; other buttons still reach the base handlers
        ' and raise their events.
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

        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.CompositingQuality = CompositingQuality.HighQuality
        g.PixelOffsetMode = PixelOffsetMode.HighQuality
        g.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' The 0.75 margin on each side keeps the 0.75-wide border stroke, which straddles the
        ' ellipse outline, inside the client area. For example, a 34×34 client gives a 32.5
        ' diameter placed at 0.75, 0.75.
        Dim borderMargin As Single = 0.75F

        Dim availableWidth As Single = Math.Max(1.0F, ClientSize.Width - (borderMargin * 2.0F))
        Dim availableHeight As Single = Math.Max(1.0F, ClientSize.Height - (borderMargin * 2.0F))
        ' Taking the shorter side keeps the circle round and centred. For example, a 40×30 client
        ' gives 38.5 by 28.5 available space, a diameter of 28.5, and an offset of 5.75, 0.75.
        Dim circleDiameter As Single = Math.Max(1.0F, Math.Min(availableWidth, availableHeight))

        Dim circleBounds As New RectangleF(
            (ClientSize.Width - circleDiameter) / 2.0F,
            (ClientSize.Height - circleDiameter) / 2.0F,
            circleDiameter,
            circleDiameter)

        ' The image path returns early and never calls ResolveCircleColor, so hover, press and
        ' active states have no visible effect while an image is set.
        If _customImage IsNot Nothing Then
            ' Only the Zoom and Grid icon types get a fixed light backdrop and border under the
            ' image; the other types draw the image alone.
            If _iconType = OMRBlenderViewportButtonIcon.Zoom OrElse _iconType = OMRBlenderViewportButtonIcon.Grid Then
                Using backgroundBrush As New SolidBrush(Color.FromArgb(246, 246, 246))
                    g.FillEllipse(backgroundBrush, circleBounds)
                End Using

                Using borderPen As New Pen(Color.FromArgb(190, 190, 190), 0.75F)
                    g.DrawEllipse(borderPen, circleBounds)
                End Using
            End If

            DrawCustomImage(g, circleBounds)
            Return
        End If

        Dim circleColor As Color = ResolveCircleColor()

        Using brush As New SolidBrush(circleColor)
            g.FillEllipse(brush, circleBounds)
        End Using

        Using pen As New Pen(BorderCircleColor, 0.75F)
            g.DrawEllipse(pen, circleBounds)
        End Using

        DrawIcon(g, circleBounds)
    End Sub

    ''' <summary>
    ''' Stretches the image to the full circle bounds, ignoring its aspect ratio, then restores the
    ''' previous interpolation mode so the Graphics is left as it was found.
    ''' </summary>
    Private Sub DrawCustomImage(graphics As Graphics, circleBounds As RectangleF)
        If graphics Is Nothing OrElse _customImage Is Nothing Then Return

        Dim imageBounds As RectangleF = circleBounds
        Dim previousInterpolationMode As InterpolationMode = graphics.InterpolationMode
        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' Mockup rule: background assets are full-circle and touch button borders.
        graphics.DrawImage(_customImage, imageBounds)

        graphics.InterpolationMode = previousInterpolationMode
    End Sub

    ''' <summary>
    ''' The priority is pressed, then active, then hover, then normal; for example, pressing an
    ''' active button shows the pressed gray rather than the blue.
    ''' </summary>
    Private Function ResolveCircleColor() As Color
        If _isPressed Then Return PressedCircleColor
        If _isActiveVisual Then Return ActiveCircleColor
        If _isHovered Then Return HoverCircleColor
        Return NormalCircleColor
    End Function

    ''' <summary>
    ''' An icon value not listed here leaves just the circle and border.
    ''' </summary>
    Private Sub DrawIcon(graphics As Graphics, circleBounds As RectangleF)
        Select Case _iconType
            Case OMRBlenderViewportButtonIcon.Zoom
                DrawZoomIcon(graphics, circleBounds)
            Case OMRBlenderViewportButtonIcon.Pan
                DrawPanIcon(graphics, circleBounds)
            Case OMRBlenderViewportButtonIcon.Camera
                DrawCameraIcon(graphics, circleBounds)
            Case OMRBlenderViewportButtonIcon.Grid
                DrawGridIcon(graphics, circleBounds)
        End Select
    End Sub

    ''' <summary>
    ''' Icon coordinates are in units of a 34-wide design circle. The scale is width / 34, so a 34
    ''' px circle uses them as-is and a 68 px circle doubles them. The stroke is 2 units but never
    ''' thinner than 1 px.
    ''' </summary>
    Private Sub DrawZoomIcon(graphics As Graphics, bounds As RectangleF)
        Dim scale As Single = bounds.Width / 34.0F
        Using pen As New Pen(IconColor, Math.Max(1.0F, 2.0F * scale))
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round

            ' The 12-unit lens at 8.5, 7.5 is centred on 14.5, 13.5, which is where the two 6-unit
            ' plus strokes below cross.
            Dim magRect As New RectangleF(
                bounds.Left + (8.5F * scale),
                bounds.Top + (7.5F * scale),
                12.0F * scale,
                12.0F * scale)
            graphics.DrawEllipse(pen, magRect)

            ' The handle runs diagonally down and right from near the lens rim.
            graphics.DrawLine(pen, bounds.Left + (18.0F * scale), bounds.Top + (18.0F * scale), bounds.Left + (25.0F * scale), bounds.Top + (25.0F * scale))
            graphics.DrawLine(pen, bounds.Left + (14.5F * scale), bounds.Top + (10.5F * scale), bounds.Left + (14.5F * scale), bounds.Top + (16.5F * scale))
            graphics.DrawLine(pen, bounds.Left + (11.5F * scale), bounds.Top + (13.5F * scale), bounds.Left + (17.5F * scale), bounds.Top + (13.5F * scale))
        End Using
    End Sub

    Private Sub DrawPanIcon(graphics As Graphics, bounds As RectangleF)
        Dim scale As Single = bounds.Width / 34.0F
        Using pen As New Pen(IconColor, Math.Max(1.0F, 2.0F * scale))
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            pen.LineJoin = LineJoin.Round

            Dim palm As New RectangleF(
                bounds.Left + (11.0F * scale),
                bounds.Top + (14.0F * scale),
                12.0F * scale,
                10.0F * scale)
            ' In GDI+, a sweep from 0 to 180 degrees runs clockwise through the bottom, so only
            ' the lower half of this 12×10 ellipse is drawn, forming the base of the palm.
            graphics.DrawArc(pen, palm, 0.0F, 180.0F)

            ' Five finger strokes sit 3 units apart from x 11 to x 23, with the middle one
            ' reaching highest at 7.5. The last line is a thumb slanting out to the left.
            graphics.DrawLine(pen, bounds.Left + (11.0F * scale), bounds.Top + (18.0F * scale), bounds.Left + (11.0F * scale), bounds.Top + (12.0F * scale))
            graphics.DrawLine(pen, bounds.Left + (14.0F * scale), bounds.Top + (16.0F * scale), bounds.Left + (14.0F * scale), bounds.Top + (8.5F * scale))
            graphics.DrawLine(pen, bounds.Left + (17.0F * scale), bounds.Top + (15.5F * scale), bounds.Left + (17.0F * scale), bounds.Top + (7.5F * scale))
            graphics.DrawLine(pen, bounds.Left + (20.0F * scale), bounds.Top + (16.0F * scale), bounds.Left + (20.0F * scale), bounds.Top + (9.0F * scale))
            graphics.DrawLine(pen, bounds.Left + (23.0F * scale), bounds.Top + (18.0F * scale), bounds.Left + (23.0F * scale), bounds.Top + (12.0F * scale))
            graphics.DrawLine(pen, bounds.Left + (11.0F * scale), bounds.Top + (18.0F * scale), bounds.Left + (8.5F * scale), bounds.Top + (15.5F * scale))
        End Using
    End Sub

    Private Sub DrawCameraIcon(graphics As Graphics, bounds As RectangleF)
        Dim scale As Single = bounds.Width / 34.0F

        ' Uses a thinner 1.8-unit stroke than the zoom and pan icons.
        Using pen As New Pen(IconColor, Math.Max(1.0F, 1.8F * scale))
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            pen.LineJoin = LineJoin.Round

            Dim bodyRect As New RectangleF(
                bounds.Left + (8.0F * scale),
                bounds.Top + (11.5F * scale),
                18.0F * scale,
                12.5F * scale)
            graphics.DrawRectangle(pen, bodyRect.X, bodyRect.Y, bodyRect.Width, bodyRect.Height)

            ' The 2.5-unit-high top bump ends at y 11.5, exactly on the body's top edge.
            graphics.DrawRectangle(pen,
                                           bounds.Left + (11.0F * scale),
                                           bounds.Top + (9.0F * scale),
                                           6.0F * scale,
                                           2.5F * scale)

            graphics.DrawEllipse(pen,
                                         bounds.Left + (14.0F * scale),
                                         bounds.Top + (14.0F * scale),
                                         6.0F * scale,
                                         6.0F * scale)

            ' These three lines draw a wedge on the right that starts at the body's right edge at
            ' x 26 (8 + 18) and opens out to x 29.
            graphics.DrawLine(pen, bounds.Left + (26.0F * scale), bounds.Top + (15.0F * scale), bounds.Left + (29.0F * scale), bounds.Top + (13.0F * scale))
            graphics.DrawLine(pen, bounds.Left + (29.0F * scale), bounds.Top + (13.0F * scale), bounds.Left + (29.0F * scale), bounds.Top + (22.5F * scale))
            graphics.DrawLine(pen, bounds.Left + (29.0F * scale), bounds.Top + (22.5F * scale), bounds.Left + (26.0F * scale), bounds.Top + (20.5F * scale))
        End Using
    End Sub

    Private Sub DrawGridIcon(graphics As Graphics, bounds As RectangleF)
        Dim scale As Single = bounds.Width / 34.0F
        ' Uses a 1.5-unit stroke with a floor of 0.9 px, lighter than the other icons.
        Using iconPen As New Pen(IconColor, Math.Max(0.9F, 1.5F * scale))
            iconPen.StartCap = LineCap.Round
            iconPen.EndCap = LineCap.Round
            iconPen.LineJoin = LineJoin.Round

            Dim left As Single = bounds.Left + (8.0F * scale)
            Dim top As Single = bounds.Top + (10.0F * scale)
            Dim right As Single = bounds.Left + (26.0F * scale)
            Dim bottom As Single = bounds.Top + (24.0F * scale)

            ' Outer rectangle
            graphics.DrawRectangle(iconPen, left, top, right - left, bottom - top)

            ' 2 vertical lines
            graphics.DrawLine(iconPen, left + (6.0F * scale), top, left + (6.0F * scale), bottom)
            graphics.DrawLine(iconPen, left + (12.0F * scale), top, left + (12.0F * scale), bottom)

            ' 2 horizontal lines
            graphics.DrawLine(iconPen, left, top + (4.7F * scale), right, top + (4.7F * scale))
            graphics.DrawLine(iconPen, left, top + (9.4F * scale), right, top + (9.4F * scale))
        End Using
    End Sub
End Class

Friend Class OMRBlenderSideTabControl
    Inherits Control

    Public Property Expanded As Boolean
        Get
            Return _Expanded
        End Get
        Set(value As Boolean)
            If _Expanded <> value Then
                _Expanded = value
                Invalidate()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Controls only the chevron direction; this class never changes it itself, so the caller sets
    ''' it.
    ''' </summary>
    Private _Expanded As Boolean
    Private _Hovering As Boolean

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint, True)
        ' The background matches the idle fill, so outside the rounded corners the control looks
        ' the same gray when it is not hovered.
        BackColor = Color.FromArgb(54, 54, 54)
        TabStop = False
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        _Hovering = True
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        _Hovering = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        ' A zero-sized control paints nothing past the base handler.
        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Dim fillColor As Color = If(_Hovering, Color.FromArgb(78, 78, 78), Color.FromArgb(54, 54, 54))
        Dim borderColor As Color = Color.FromArgb(105, 105, 105)
        Dim chevronColor As Color = Color.FromArgb(224, 224, 224)

        Using path As GraphicsPath = CreateTabPath(ClientRectangle)
            Using fillBrush As New SolidBrush(fillColor)
                e.Graphics.FillPath(fillBrush, path)
            End Using

            Using borderPen As New Pen(borderColor, 1.0F)
                e.Graphics.DrawPath(borderPen, path)
            End Using
        End Using

        DrawChevron(e.Graphics, chevronColor)
    End Sub

    ''' <summary>
    ''' Builds a shape rounded only on the left, with square right corners. The radius is width \ 3
    ''' clamped to 2–5: width 4 gives 2, width 9 gives 3 and width 30 gives 5. Insetting by half a
    ''' pixel keeps the 1 px border on pixel centres, so it is not clipped at the exclusive Right
    ''' and Bottom edges.
    ''' </summary>
    Private Function CreateTabPath(bounds As Rectangle) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim radius As Single = Math.Max(2, Math.Min(5, bounds.Width \ 3))
        Dim left As Single = bounds.Left + 0.5F
        Dim top As Single = bounds.Top + 0.5F
        Dim right As Single = bounds.Right - 0.5F
        Dim bottom As Single = bounds.Bottom - 0.5F
        Dim diameter As Single = radius * 2.0F

        path.StartFigure()
        ' The top-left arc runs from 180 to 270 degrees and the bottom-left arc from 90 to 180.
        ' CloseFigure then draws the left edge back to the start of the first arc.
        path.AddArc(left, top, diameter, diameter, 180.0F, 90.0F)
        path.AddLine(left + radius, top, right, top)
        path.AddLine(right, top, right, bottom)
        path.AddLine(right, bottom, left + radius, bottom)
        path.AddArc(left, bottom - diameter, diameter, diameter, 90.0F, 90.0F)
        path.CloseFigure()

        Return path
    End Function

    ''' <summary>
    ''' An expanded tab shows a right-pointing chevron and a collapsed one shows a left-pointing
    ''' chevron. The half-width is 20% of the width, at least 2, and the half-height is 11% of the
    ''' height, at least 4. For example, a 20×60 tab gives 4 and 6.6.
    ''' </summary>
    Private Sub DrawChevron(graphics As Graphics, chevronColor As Color)
        Dim centerX As Single = ClientSize.Width / 2.0F
        Dim centerY As Single = ClientSize.Height / 2.0F
        Dim halfWidth As Single = Math.Max(2.0F, ClientSize.Width * 0.2F)
        Dim halfHeight As Single = Math.Max(4.0F, ClientSize.Height * 0.11F)
        Dim points() As PointF

        If Expanded Then
            points = {
                New PointF(centerX - halfWidth, centerY - halfHeight),
                New PointF(centerX + halfWidth, centerY),
                New PointF(centerX - halfWidth, centerY + halfHeight)
            }
        Else
            points = {
                New PointF(centerX + halfWidth, centerY - halfHeight),
                New PointF(centerX - halfWidth, centerY),
                New PointF(centerX + halfWidth, centerY + halfHeight)
            }
        End If

        ' The stroke scales with the value DeviceDpiOf returns: 96 gives 1.35 and 144 gives about
        ' 2.03. It never drops below 1.2.
        Using pen As New Pen(chevronColor, Math.Max(1.2F, DeviceDpiOf(Me) / 96.0F * 1.35F))
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            pen.LineJoin = LineJoin.Round
            graphics.DrawLines(pen, points)
        End Using
    End Sub
End Class
