' Paints the geometry drawing canvas and holds the geometry those drawings rely on: grid
' background, circle axes with their radial handle, handles and end heads for line shapes, and red
' angle arcs with degree labels. A circle is stored as two corner points whose shorter extent
' fixes a square, and therefore its center and radius, while ControlPoints(0) holds the radial
' handle's direction. The circle helpers keep that handle projected onto the current radius, and
' the drag helper rewrites both the corners and the handle together. Each angle annotation can
' also append a hit target with padded label and arc bounds to a caller-supplied list. The paint
' handler empties AngleLabelHitTargets first, so anything added to it later in the same paint
' describes only the current frame.
Imports System.Globalization

Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    ''' <summary>
    ''' Selects the grid colour; its index is read directly by GetGridColor. ReadOnly, so it can
    ''' only be assigned during construction.
    ''' </summary>
    Private ReadOnly GridColorCombo As ComboBox
    ''' <summary>
    ''' Selects the grid spacing; DrawBackground returns without drawing anything while this is
    ''' Nothing.
    ''' </summary>
    Private ReadOnly GridTypeCombo As ComboBox
    ''' <summary>
    ''' Only tested for Nothing in the code here: when it is missing, DrawBackground draws neither
    ''' the grid nor the axes.
    ''' </summary>
    Private ReadOnly AxesModeCombo As ComboBox

    ''' <summary>
    ''' Clamps the projection of location onto the segment to the range 0..1, so points beyond
    ''' either end measure to the nearer endpoint. Example: segment (0,0)-(10,0) and location (15,3)
    ''' give projection 1.5, clamped to 1, so the distance is from (10,0): sqrt(25+9) ≈ 5.83.
    ''' </summary>
    Private Shared Function DistanceToSegment(firstPoint As PointF, secondPoint As PointF, location As Point) As Double
        Dim dx As Double = secondPoint.X - firstPoint.X
        Dim dy As Double = secondPoint.Y - firstPoint.Y
        Dim lengthSquared As Double = dx * dx + dy * dy
        ' A squared length of 0.01 or less means the two ends are within 0.1 pixel of each other;
        ' treating the segment as a single point avoids dividing by almost zero.
        If lengthSquared <= 0.01 Then Return Distance(firstPoint, location)
        Dim projection As Double = ((location.X - firstPoint.X) * dx +
            (location.Y - firstPoint.Y) * dy) / lengthSquared
        projection = Math.Max(0.0, Math.Min(1.0, projection))
        Return Distance(
            New PointF(
                CSng(firstPoint.X + projection * dx),
                CSng(firstPoint.Y + projection * dy)),
            location)
    End Function

    Private Shared Function DistanceBetweenPointFs(firstPoint As PointF, secondPoint As PointF) As Double
        Dim dx As Double = firstPoint.X - secondPoint.X
        Dim dy As Double = firstPoint.Y - secondPoint.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Takes an integer Point (for example a mouse location) against a floating PointF, which lets
    ''' DistanceToSegment measure to its projected point without converting types.
    ''' </summary>
    Private Shared Function Distance(firstPoint As PointF, secondPoint As Point) As Double
        Dim dx As Double = firstPoint.X - secondPoint.X
        Dim dy As Double = firstPoint.Y - secondPoint.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    Private Sub DrawingCanvas_Paint(sender As Object, e As PaintEventArgs)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        ' Clearing with the canvas colour wipes the previous frame before any layer is drawn on
        ' top.
        e.Graphics.Clear(DrawingCanvas.BackColor)
        ' Emptied on every paint, before drawing, so hit regions left from an earlier frame are
        ' not carried over.
        AngleLabelHitTargets.Clear()
        Dim drawingAreaBounds As Rectangle = GetDrawingAreaBounds()
        ' The background is passed the drawing area's own size, so the background is laid out
        ' within that area and not across the whole canvas.
        DrawDrawingAreaBackground(
            e.Graphics,
            drawingAreaBounds,
            drawingAreaBounds.Size)
        DrawGeometryInsideDrawingArea(e.Graphics, drawingAreaBounds)
    End Sub

    ''' <summary>
    ''' Draws the diameter axes that the shape enables and always draws the radius line out to the
    ''' radial handle. It then adds angle annotations when the shape asks for them. The circle's
    ''' rectangle is expected to be square, because only its width is used for the radius.
    ''' </summary>
    Private Shared Sub DrawCircleAxes(
            graphics As Graphics,
            shape As GeometryShape,
            circleRect As RectangleF,
            Optional angleHitTargets As List(Of AngleAnnotationHitTarget) = Nothing)
        Dim radius As Single = circleRect.Width / 2.0F
        ' A collapsed circle has no axes or angles to show.
        If radius <= 0.0F Then Return
        Dim center As New PointF(
            circleRect.Left + radius,
            circleRect.Top + radius)
        ' The axes use the shape's own stroke pen. This pen is disposed before the red angle
        ' annotations are drawn, and those use their own pen.
        Using centerAxesPen As Pen = CreateGeometryPen(shape)
            If shape.ShowCircleHorizontalAxis Then
                graphics.DrawLine(
                    centerAxesPen,
                    center.X - radius,
                    center.Y,
                    center.X + radius,
                    center.Y)
            End If
            If shape.ShowCircleVerticalAxis Then
                graphics.DrawLine(
                    centerAxesPen,
                    center.X,
                    center.Y - radius,
                    center.X,
                    center.Y + radius)
            End If
            ' Radial handle: its position lives in ControlPoints(0).
            Dim radialHandle As PointF = GetCircleHandlePoint(shape)
            graphics.DrawLine(centerAxesPen, center, radialHandle)
        End Using
        ' Angles are measured against whichever axes are visible, so with both axes hidden nothing
        ' is drawn even when this flag is set.
        If shape.ShowCircleAngleAnnotation Then
            DrawCircleAngleAnnotations(
                graphics,
                shape,
                center,
                radius,
                angleHitTargets)
        End If
    End Sub

    ''' <summary>
    ''' Measures the angle from each visible axis to the radial handle around the center. Index 0 is
    ''' the horizontal axis and index 1 the vertical axis; these indexes key the per-angle hidden
    ''' state. Example: a handle straight below the center gives 90° from the horizontal axis and
    ''' 180° from the vertical axis.
    ''' </summary>
    Private Shared Sub DrawCircleAngleAnnotations(
            graphics As Graphics,
            shape As GeometryShape,
            center As PointF,
            radius As Single,
            Optional angleHitTargets As List(Of AngleAnnotationHitTarget) = Nothing)
        If radius <= 0.0F Then Return
        ' Runs before either IsCircleAngleLabelHidden lookup.
        EnsureCircleAngleVisibilityState(shape)
        Dim horizontalAxisPoint As New PointF(center.X + radius, center.Y)
        ' Screen Y grows downward, so subtracting the radius puts this point at the top of the
        ' circle.
        Dim verticalAxisPoint As New PointF(center.X, center.Y - radius)
        Dim radialHandle As PointF = GetCircleHandlePoint(shape)
        ' The stroke is at least 1.5 pixels, so arcs stay visible on hairline shapes. Round caps
        ' and joins smooth the polyline that approximates each arc.
        Using anglePen As New Pen(
            Color.Red,
            Math.Max(1.5F, shape.StrokeWidth)) With {
                .StartCap = Drawing2D.LineCap.Round,
                .EndCap = Drawing2D.LineCap.Round,
                .LineJoin = Drawing2D.LineJoin.Round
            }
        Using angleBrush As New SolidBrush(Color.Red)
        Using angleFont As New Font("Segoe UI", 9.0F, FontStyle.Bold)
            If shape.ShowCircleHorizontalAxis Then
                ' The radial handle opens an independent
                ' three-vertex angle at the center.
                DrawCircleAngleAnnotation(
                    graphics,
                    horizontalAxisPoint,
                    center,
                    radialHandle,
                    anglePen,
                    angleBrush,
                    angleFont,
                    shape,
                    0,
                    Not IsCircleAngleLabelHidden(shape, 0),
                    angleHitTargets)
            End If
            If shape.ShowCircleVerticalAxis Then
                DrawCircleAngleAnnotation(
                    graphics,
                    verticalAxisPoint,
                    center,
                    radialHandle,
                    anglePen,
                    angleBrush,
                    angleFont,
                    shape,
                    1,
                    Not IsCircleAngleLabelHidden(shape, 1),
                    angleHitTargets)
            End If
        End Using
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' The angle at vertexPoint between the arms to previousPoint and nextPoint, drawn as a sampled
    ''' red arc with a centered label. When drawLabel is False nothing is drawn, but the hit target
    ''' is still recorded, so a hidden angle keeps a clickable region. DrawLineAngleAnnotation
    ''' computes the geometry the same way; only the identity stored in the hit target differs.
    ''' </summary>
    Private Shared Sub DrawCircleAngleAnnotation(
            graphics As Graphics,
            previousPoint As PointF,
            vertexPoint As PointF,
            nextPoint As PointF,
            anglePen As Pen,
            angleBrush As Brush,
            angleFont As Font,
            shape As GeometryShape,
            angleIndex As Integer,
            drawLabel As Boolean,
            angleHitTargets As List(Of AngleAnnotationHitTarget))
        Dim incomingX As Double = previousPoint.X - vertexPoint.X
        Dim incomingY As Double = previousPoint.Y - vertexPoint.Y
        Dim outgoingX As Double = nextPoint.X - vertexPoint.X
        Dim outgoingY As Double = nextPoint.Y - vertexPoint.Y
        Dim incomingLength As Double = Math.Sqrt(
            incomingX * incomingX +
            incomingY * incomingY)
        Dim outgoingLength As Double = Math.Sqrt(
            outgoingX * outgoingX +
            outgoingY * outgoingY)
        ' An arm shorter than 0.1 pixel has no usable direction, so no angle and no hit target are
        ' produced.
        If incomingLength < 0.1 OrElse outgoingLength < 0.1 Then Return
        Dim cosine As Double =
            (incomingX * outgoingX +
             incomingY * outgoingY) /
            (incomingLength * outgoingLength)
        ' Rounding can push the normalized dot product slightly beyond ±1, and Math.Acos returns
        ' NaN there. Clamping keeps the label numeric. The result is always the unsigned angle in
        ' the range 0..180°.
        cosine = Math.Max(-1.0, Math.Min(1.0, cosine))
        Dim angleDegrees As Double = Math.Acos(cosine) * 180.0 / Math.PI
        Dim startAngle As Double = Math.Atan2(
            incomingY,
            incomingX)
        ' The sweep is signed, so the arc can turn either way from the incoming arm to the
        ' outgoing arm. The loops below wrap it into the range -π..π, so the arc always takes the
        ' shorter way round and matches angleDegrees.
        Dim sweepAngle As Double = Math.Atan2(
            outgoingY,
            outgoingX) - startAngle
        While sweepAngle > Math.PI
            sweepAngle -= 2.0 * Math.PI
        End While
        While sweepAngle < -Math.PI
            sweepAngle += 2.0 * Math.PI
        End While
        ' The arc radius is 28% of the shorter arm, kept between 8 and 28 pixels. Example: arms of
        ' 50 and 100 give 14, and arms of 200 would give 56, which is capped at 28.
        Dim arcRadius As Single = CSng(Math.Min(
            28.0R,
            Math.Max(
                8.0R,
                Math.Min(incomingLength, outgoingLength) * 0.28R)))
        ' Allows about one segment per 10° of sweep (18/π segments per radian), with at least 12.
        ' Example: 90° gives 9, raised to 12; 180° gives 18. The array declared next has samples +
        ' 1 entries, because a VB array bound is inclusive.
        Dim samples As Integer = Math.Max(
            12,
            CInt(Math.Ceiling(Math.Abs(sweepAngle) * 18.0 / Math.PI)))
        Dim points(samples) As PointF
        For index As Integer = 0 To samples
            Dim amount As Double = index / CDbl(samples)
            Dim angle As Double = startAngle + sweepAngle * amount
            points(index) = New PointF(
                vertexPoint.X + arcRadius * CSng(Math.Cos(angle)),
                vertexPoint.Y + arcRadius * CSng(Math.Sin(angle)))
        Next
        If drawLabel Then
            graphics.DrawLines(anglePen, points)
        End If
        Dim minimumX As Single = points(0).X
        Dim maximumX As Single = points(0).X
        Dim minimumY As Single = points(0).Y
        Dim maximumY As Single = points(0).Y
        For Each point As PointF In points
            minimumX = Math.Min(minimumX, point.X)
            maximumX = Math.Max(maximumX, point.X)
            minimumY = Math.Min(minimumY, point.Y)
            maximumY = Math.Max(maximumY, point.Y)
        Next
        ' The hit box is the sampled arc's extent plus an 8-pixel margin on each side, so the thin
        ' arc can be clicked near its stroke.
        Dim arcBounds As RectangleF = RectangleF.FromLTRB(
            minimumX - 8.0F,
            minimumY - 8.0F,
            maximumX + 8.0F,
            maximumY + 8.0F)
        Dim labelText As String =
            angleDegrees.ToString(
                "0.#", CultureInfo.InvariantCulture) & "°"
        Dim labelSize As SizeF = graphics.MeasureString(labelText, angleFont)
        ' The label sits on the bisector of the arc, AngleAnnotationTextGap beyond the arc radius,
        ' centered on that point by its measured size.
        Dim labelAngle As Double = startAngle + sweepAngle / 2.0
        Dim labelRadius As Single = arcRadius + AngleAnnotationTextGap
        Dim labelCenter As New PointF(
            vertexPoint.X + labelRadius * CSng(Math.Cos(labelAngle)),
            vertexPoint.Y + labelRadius * CSng(Math.Sin(labelAngle)))
        Dim labelX As Single = labelCenter.X - labelSize.Width / 2.0F
        Dim labelY As Single = labelCenter.Y - labelSize.Height / 2.0F
        If angleHitTargets IsNot Nothing Then
            angleHitTargets.Add(
                New AngleAnnotationHitTarget With {
                    .Shape = shape,
                    .VertexIndex = -1,
                    .IsCircleAnnotation = True,
                    .CircleAnnotationIndex = angleIndex,
                    .LabelBounds = New RectangleF(
                        labelX - 4.0F,
                        labelY - 4.0F,
                        labelSize.Width + 8.0F,
                        labelSize.Height + 8.0F),
                    .ArcBounds = arcBounds
                })
        End If
        If drawLabel Then
            graphics.DrawString(
                labelText, angleFont, angleBrush,
                labelX, labelY
            )
        End If
    End Sub

    ''' <summary>
    ''' Draws the single draggable handle at the projected radial handle point, as a 10×10 marker
    ''' centered there in the shape's handle style.
    ''' </summary>
    Private Shared Sub DrawCircleHandle(
            graphics As Graphics,
            shape As GeometryShape)
        Dim center As PointF = GetCircleCenter(shape)
        Dim controlPoint As PointF = GetCircleHandlePoint(shape)
        Using handleBrush As New SolidBrush(Color.White)
        Using handlePen As New Pen(
            Color.FromArgb(25, 150, 210), 1.5F)
            Select Case shape.HandleStyle
                Case GeometryHandleStyle.HollowCircle
                    graphics.DrawEllipse(
                        handlePen,
                        controlPoint.X - 5.0F,
                        controlPoint.Y - 5.0F,
                        10.0F,
                        10.0F)
                Case GeometryHandleStyle.Square
                    graphics.FillRectangle(
                        handleBrush,
                        controlPoint.X - 5.0F,
                        controlPoint.Y - 5.0F,
                        10.0F,
                        10.0F)
                    graphics.DrawRectangle(
                        handlePen,
                        controlPoint.X - 5.0F,
                        controlPoint.Y - 5.0F,
                        10.0F,
                        10.0F)
                Case GeometryHandleStyle.Arrow
                    ' The two-point list (center, handle) with index 1 makes the arrow point
                    ' outward along the radius, away from the center.
                    DrawArrowHandle(
                        graphics,
                        handleBrush,
                        handlePen,
                        New List(Of PointF) From {center, controlPoint},
                        1)
                ' An unrecognised style falls back to the filled white circle with a blue outline.
                Case Else
                    graphics.FillEllipse(
                        handleBrush,
                        controlPoint.X - 5.0F,
                        controlPoint.Y - 5.0F,
                        10.0F,
                        10.0F)
                    graphics.DrawEllipse(
                        handlePen,
                        controlPoint.X - 5.0F,
                        controlPoint.Y - 5.0F,
                        10.0F,
                        10.0F)
            End Select
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws a handle at the start point, at each control point and at the end point, in that
    ''' order, using the same marker shapes as DrawCircleHandle.
    ''' </summary>
    Private Shared Sub DrawLineHandles(
            graphics As Graphics,
            shape As GeometryShape)
        Using handleBrush As New SolidBrush(Color.White)
        Using handlePen As New Pen(
            Color.FromArgb(25, 150, 210), 1.5F)
            Dim points As New List(Of PointF) From {shape.StartPoint}
            points.AddRange(shape.ControlPoints)
            points.Add(shape.EndPoint)
            ' This is the last index the loop reaches; the loop bound below is inclusive.
            Dim effectivePointCount As Integer = points.Count - 1
            ' A closed shape whose end repeats its start would otherwise get two handles at one
            ' spot. Example: a closed triangle A,B,C,A has 4 points and last index 3; that index
            ' is lowered to 2, so handles are drawn at A, B and C only.
            If shape.IsClosed AndAlso points.Count > 1 AndAlso
               ArePointsCoincident(points(0), points(points.Count - 1)) Then
                effectivePointCount -= 1
            End If
            For index As Integer = 0 To effectivePointCount
                Dim point As PointF = points(index)
                Select Case shape.HandleStyle
                    Case GeometryHandleStyle.HollowCircle
                        graphics.DrawEllipse(
                            handlePen,
                            point.X - 5.0F,
                            point.Y - 5.0F,
                            10.0F,
                            10.0F)
                    Case GeometryHandleStyle.Square
                        graphics.FillRectangle(
                            handleBrush,
                            point.X - 5.0F,
                            point.Y - 5.0F,
                            10.0F,
                            10.0F)
                        graphics.DrawRectangle(
                            handlePen,
                            point.X - 5.0F,
                            point.Y - 5.0F,
                            10.0F,
                            10.0F)
                    Case GeometryHandleStyle.Arrow
                        ' The whole point list is passed, so the arrow can orient itself from the
                        ' neighbours of this index.
                        DrawArrowHandle(
                            graphics,
                            handleBrush,
                            handlePen,
                            points,
                            index)
                    Case Else
                        graphics.FillEllipse(
                            handleBrush,
                            point.X - 5.0F,
                            point.Y - 5.0F,
                            10.0F,
                            10.0F)
                        graphics.DrawEllipse(
                            handlePen,
                            point.X - 5.0F,
                            point.Y - 5.0F,
                            10.0F,
                            10.0F)
                End Select
            Next
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws a small filled triangle at points(index), pointing away from the shape. At the first
    ''' point it points away from the next point, at the last point away from the previous point,
    ''' and at an interior point along the chord from the previous point to the next. With no usable
    ''' neighbour it points right.
    ''' </summary>
    Private Shared Sub DrawArrowHandle(
            graphics As Graphics,
            brush As Brush,
            pen As Pen,
            points As List(Of PointF),
            index As Integer)
        Dim direction As PointF = New PointF(1.0F, 0.0F)
        If index = 0 AndAlso points.Count > 1 Then
            direction = New PointF(
                points(index).X - points(index + 1).X,
                points(index).Y - points(index + 1).Y)
        ElseIf index = points.Count - 1 AndAlso index > 0 Then
            direction = New PointF(
                points(index).X - points(index - 1).X,
                points(index).Y - points(index - 1).Y)
        ElseIf index < points.Count - 1 Then
            direction = New PointF(
                points(index + 1).X - points(index - 1).X,
                points(index + 1).Y - points(index - 1).Y)
        ElseIf index > 0 Then
            direction = New PointF(
                points(index).X - points(index - 1).X,
                points(index).Y - points(index - 1).Y)
        End If
        Dim length As Single = CSng(Math.Sqrt(
            direction.X * direction.X +
            direction.Y * direction.Y))
        ' Coincident neighbours give a near-zero direction; replacing the length with 1 prevents a
        ' division by zero.
        If length < 0.1F Then length = 1.0F
        Dim unitX As Single = direction.X / length
        Dim unitY As Single = direction.Y / length
        ' Rotating the unit vector by 90° gives the sideways offset used for the base corners.
        Dim normalX As Single = -unitY
        Dim normalY As Single = unitX
        Dim point As PointF = points(index)
        ' The triangle reaches 7 pixels ahead of the point and 5 pixels behind it, with a base 8
        ' pixels wide, so the handle point lies inside the arrow.
        Dim tip As New PointF(
            point.X + unitX * 7.0F,
            point.Y + unitY * 7.0F)
        Dim baseCenter As New PointF(
            point.X - unitX * 5.0F,
            point.Y - unitY * 5.0F)
        Dim first As New PointF(
            baseCenter.X + normalX * 4.0F,
            baseCenter.Y + normalY * 4.0F)
        Dim second As New PointF(
            baseCenter.X - normalX * 4.0F,
            baseCenter.Y - normalY * 4.0F)
        graphics.FillPolygon(
            brush,
            New PointF() {tip, first, second})
        graphics.DrawPolygon(
            pen,
            New PointF() {tip, first, second})
    End Sub

    ''' <summary>
    ''' Adds end decorations at the start point, the end point or both. Each one is oriented outward
    ''' along the first or last leg of the shape. The neighbour is the nearest control point, or the
    ''' other endpoint when there are no control points.
    ''' </summary>
    Private Shared Sub DrawLineHeads(
            graphics As Graphics,
            pen As Pen,
            shape As GeometryShape)
        ' Either setting being None disables heads entirely, so DrawLineHead never sees the None
        ' style.
        If shape.HeadStyle = GeometryHeadStyle.None OrElse
           shape.HeadPlacement = GeometryHeadPlacement.None Then
            Return
        End If

        Dim startNeighbor As PointF =
            If(shape.ControlPoints.Count > 0,
               shape.ControlPoints(0),
               shape.EndPoint)
        Dim endNeighbor As PointF =
            If(shape.ControlPoints.Count > 0,
               shape.ControlPoints(shape.ControlPoints.Count - 1),
               shape.StartPoint)
        ' Subtracting the neighbour from the endpoint makes each direction point outward, past the
        ' end of the line.
        Dim startDirection As New PointF(
            shape.StartPoint.X - startNeighbor.X,
            shape.StartPoint.Y - startNeighbor.Y)
        Dim endDirection As New PointF(
            shape.EndPoint.X - endNeighbor.X,
            shape.EndPoint.Y - endNeighbor.Y)

        ' The heads are filled with the stroke colour, so they match the line they end.
        Using brush As New SolidBrush(shape.StrokeColor)
            If shape.HeadPlacement = GeometryHeadPlacement.Start OrElse
               shape.HeadPlacement = GeometryHeadPlacement.Both Then
                DrawLineHead(
                    graphics,
                    pen,
                    brush,
                    shape.StartPoint,
                    startDirection,
                    shape.HeadStyle)
            End If
            If shape.HeadPlacement = GeometryHeadPlacement.EndPoint OrElse
               shape.HeadPlacement = GeometryHeadPlacement.Both Then
                DrawLineHead(
                    graphics,
                    pen,
                    brush,
                    shape.EndPoint,
                    endDirection,
                    shape.HeadStyle)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Head size grows with the pen: headLength is 3 × pen width, never below 5. Example: pen width
    ''' 2 gives 6; an arrow then reaches 6 pixels beyond the point, with a base 3.9 pixels behind it
    ''' and 3.9 pixels to each side, while a circle head is 9 pixels across and a square 8.1.
    ''' </summary>
    Private Shared Sub DrawLineHead(
            graphics As Graphics,
            pen As Pen,
            brush As Brush,
            point As PointF,
            direction As PointF,
            style As GeometryHeadStyle)
        Dim length As Single = CSng(Math.Sqrt(
            direction.X * direction.X +
            direction.Y * direction.Y))
        ' A zero-length direction (endpoint on top of its neighbour) cannot be oriented, so no
        ' head is drawn.
        If length < 0.1F Then Return
        Dim unitX As Single = direction.X / length
        Dim unitY As Single = direction.Y / length
        Dim normalX As Single = -unitY
        Dim normalY As Single = unitX
        Dim headLength As Single = Math.Max(5.0F, pen.Width * 3.0F)

        ' A style not listed here draws nothing.
        Select Case style
            Case GeometryHeadStyle.Arrow
                Dim tip As New PointF(
                    point.X + unitX * headLength,
                    point.Y + unitY * headLength)
                Dim baseCenter As New PointF(
                    point.X - unitX * headLength * 0.65F,
                    point.Y - unitY * headLength * 0.65F)
                Dim first As New PointF(
                    baseCenter.X + normalX * headLength * 0.65F,
                    baseCenter.Y + normalY * headLength * 0.65F)
                Dim second As New PointF(
                    baseCenter.X - normalX * headLength * 0.65F,
                    baseCenter.Y - normalY * headLength * 0.65F)
                graphics.FillPolygon(
                    brush,
                    New PointF() {tip, first, second})
                graphics.DrawPolygon(
                    pen,
                    New PointF() {tip, first, second})
            Case GeometryHeadStyle.Circle
                Dim headSize As Single = headLength * 1.5F
                graphics.FillEllipse(
                    brush,
                    point.X - headSize / 2.0F,
                    point.Y - headSize / 2.0F,
                    headSize,
                    headSize)
            Case GeometryHeadStyle.Square
                Dim headSize As Single = headLength * 1.35F
                graphics.FillRectangle(
                    brush,
                    point.X - headSize / 2.0F,
                    point.Y - headSize / 2.0F,
                    headSize,
                    headSize)
        End Select
    End Sub

    ''' <summary>
    ''' Draws an angle at every interior vertex of the shape's point list. For a closed shape whose
    ''' last point repeats its first, it also draws the angle at that shared first vertex. Every
    ''' call appends its own hit target when a list is given.
    ''' </summary>
    Private Shared Sub DrawLineAngleAnnotations(
            graphics As Graphics,
            shape As GeometryShape,
            Optional angleHitTargets As List(Of AngleAnnotationHitTarget) = Nothing)
        Dim points As List(Of PointF) = GetLinePoints(shape)
        ' Fewer than three points form no angle.
        If points.Count < 3 Then Return
        Using anglePen As New Pen(
            Color.Red,
            Math.Max(1.5F, shape.StrokeWidth)) With {
                .StartCap = Drawing2D.LineCap.Round,
                .EndCap = Drawing2D.LineCap.Round,
                .LineJoin = Drawing2D.LineJoin.Round
            }
        Using angleBrush As New SolidBrush(Color.Red)
        Using angleFont As New Font(
            "Segoe UI", 9.0F, FontStyle.Bold)
            ' Vertex i uses its neighbours i-1 and i+1; the first and last points have only one
            ' neighbour each and are skipped here.
            For vertexIndex As Integer = 1 To points.Count - 2
                DrawLineAngleAnnotation(
                    graphics,
                    points(vertexIndex - 1),
                    points(vertexIndex),
                    points(vertexIndex + 1),
                    anglePen,
                    angleBrush,
                    angleFont,
                    shape,
                    vertexIndex,
                    Not IsAngleLabelHidden(shape, vertexIndex),
                    angleHitTargets)
            Next
            ' The closing vertex uses points(Count - 2) as its previous point, because the last
            ' point duplicates points(0). Example: closed A,B,C,A measures B and C in the loop,
            ' then A between C and B. At least four points are needed for that duplicate to leave
            ' three distinct points.
            If shape.IsClosed AndAlso
               points.Count >= 4 AndAlso
               ArePointsCoincident(
                   points(0), points(points.Count - 1)) Then
                DrawLineAngleAnnotation(
                    graphics,
                    points(points.Count - 2),
                    points(0),
                    points(1),
                    anglePen,
                    angleBrush,
                    angleFont,
                    shape,
                    0,
                    Not IsAngleLabelHidden(shape, 0),
                    angleHitTargets)
            End If
        End Using
        End Using
        End Using
    End Sub

    ''' <summary>
    ''' Produces the same arc, label and hit bounds as DrawCircleAngleAnnotation. The hit target is
    ''' identified by the polyline vertex index, and drawLabel False again records the hit target
    ''' without drawing.
    ''' </summary>
    Private Shared Sub DrawLineAngleAnnotation(
            graphics As Graphics,
            previousPoint As PointF,
            vertexPoint As PointF,
            nextPoint As PointF,
            anglePen As Pen,
            angleBrush As Brush,
            angleFont As Font,
            shape As GeometryShape,
            vertexIndex As Integer,
            drawLabel As Boolean,
            angleHitTargets As List(Of AngleAnnotationHitTarget))
        Dim incomingX As Double = previousPoint.X - vertexPoint.X
        Dim incomingY As Double = previousPoint.Y - vertexPoint.Y
        Dim outgoingX As Double = nextPoint.X - vertexPoint.X
        Dim outgoingY As Double = nextPoint.Y - vertexPoint.Y
        Dim incomingLength As Double = Math.Sqrt(
            incomingX * incomingX +
            incomingY * incomingY)
        Dim outgoingLength As Double = Math.Sqrt(
            outgoingX * outgoingX +
            outgoingY * outgoingY)
        ' An arm shorter than 0.1 pixel has no direction; returning here also skips the hit
        ' target.
        If incomingLength < 0.1 OrElse outgoingLength < 0.1 Then Return

        Dim cosine As Double =
            (incomingX * outgoingX +
             incomingY * outgoingY) /
            (incomingLength * outgoingLength)
        ' The clamp keeps Math.Acos within its domain, so floating rounding cannot produce a NaN
        ' label.
        cosine = Math.Max(-1.0, Math.Min(1.0, cosine))
        Dim angleDegrees As Double = Math.Acos(cosine) * 180.0 / Math.PI
        Dim startAngle As Double = Math.Atan2(
            incomingY,
            incomingX)
        Dim sweepAngle As Double = Math.Atan2(
            outgoingY,
            outgoingX) - startAngle
        ' Wrapping into the range -π..π makes the arc take the shorter way round, which matches
        ' the unsigned angle in the label.
        While sweepAngle > Math.PI
            sweepAngle -= 2.0 * Math.PI
        End While
        While sweepAngle < -Math.PI
            sweepAngle += 2.0 * Math.PI
        End While

        ' The arc radius is 28% of the shorter arm, bounded between 8 and 28 pixels, so short legs
        ' still get a visible arc and long legs do not get a huge one.
        Dim arcRadius As Single = CSng(Math.Min(
            28.0R,
            Math.Max(
                8.0R,
                Math.Min(incomingLength, outgoingLength) * 0.28R)))
        ' Uses about one segment per 10° of sweep, with at least 12; the array below has samples +
        ' 1 points, covering both ends of the arc.
        Dim samples As Integer = Math.Max(
            12,
            CInt(Math.Ceiling(Math.Abs(sweepAngle) * 18.0 / Math.PI)))
        Dim points(samples) As PointF
        For index As Integer = 0 To samples
            Dim amount As Double = index / CDbl(samples)
            Dim angle As Double = startAngle + sweepAngle * amount
            points(index) = New PointF(
                vertexPoint.X + arcRadius * CSng(Math.Cos(angle)),
                vertexPoint.Y + arcRadius * CSng(Math.Sin(angle)))
        Next
        If drawLabel Then
            graphics.DrawLines(anglePen, points)
        End If

        Dim minimumX As Single = points(0).X
        Dim maximumX As Single = points(0).X
        Dim minimumY As Single = points(0).Y
        Dim maximumY As Single = points(0).Y
        For Each point As PointF In points
            minimumX = Math.Min(minimumX, point.X)
            maximumX = Math.Max(maximumX, point.X)
            minimumY = Math.Min(minimumY, point.Y)
            maximumY = Math.Max(maximumY, point.Y)
        Next
        ' The padded sample extent serves as the clickable area of the arc.
        Dim arcBounds As RectangleF = RectangleF.FromLTRB(
            minimumX - 8.0F,
            minimumY - 8.0F,
            maximumX + 8.0F,
            maximumY + 8.0F)
        Dim labelText As String =
            angleDegrees.ToString(
                "0.#", CultureInfo.InvariantCulture) & "°"
        Dim labelSize As SizeF = graphics.MeasureString(labelText, angleFont)
        ' The label is centered on the arc's bisector, just outside the arc.
        Dim labelAngle As Double = startAngle + sweepAngle / 2.0
        Dim labelRadius As Single = arcRadius + AngleAnnotationTextGap
        Dim labelCenter As New PointF(
            vertexPoint.X + labelRadius * CSng(Math.Cos(labelAngle)),
            vertexPoint.Y + labelRadius * CSng(Math.Sin(labelAngle)))
        Dim labelX As Single = labelCenter.X - labelSize.Width / 2.0F
        Dim labelY As Single = labelCenter.Y - labelSize.Height / 2.0F
        If angleHitTargets IsNot Nothing Then
            angleHitTargets.Add(
                New AngleAnnotationHitTarget With {
                    .Shape = shape,
                    .VertexIndex = vertexIndex,
                    .LabelBounds = New RectangleF(
                        labelX - 4.0F,
                        labelY - 4.0F,
                        labelSize.Width + 8.0F,
                        labelSize.Height + 8.0F),
                    .ArcBounds = arcBounds
                })
        End If
        If drawLabel Then
            graphics.DrawString(
                labelText, angleFont, angleBrush,
                labelX, labelY
            )
        End If
    End Sub

    ''' <summary>
    ''' Turns any two opposite corners, in any drag direction, into a rectangle with non-negative
    ''' width and height.
    ''' </summary>
    Private Shared Function NormalizedRectangle(
            firstPoint As PointF,
            secondPoint As PointF) As RectangleF
        Return RectangleF.FromLTRB(
            Math.Min(firstPoint.X, secondPoint.X),
            Math.Min(firstPoint.Y, secondPoint.Y),
            Math.Max(firstPoint.X, secondPoint.X),
            Math.Max(firstPoint.Y, secondPoint.Y))
    End Function

    ''' <summary>
    ''' Builds a square whose side is the smaller of the two drag extents. It is anchored at
    ''' firstPoint and extends toward secondPoint. Example: first (10,10) and second (0,40) give dx
    ''' -10 and dy 30, so the side is 10 and the square is (0,10) with size 10×10.
    ''' </summary>
    Private Shared Function NormalizedSquareRectangle(
            firstPoint As PointF,
            secondPoint As PointF) As RectangleF
        Dim deltaX As Single = secondPoint.X - firstPoint.X
        Dim deltaY As Single = secondPoint.Y - firstPoint.Y
        Dim side As Single = Math.Min(
            Math.Abs(deltaX),
            Math.Abs(deltaY))
        Dim left As Single =
            If(deltaX >= 0.0F, firstPoint.X, firstPoint.X - side)
        Dim top As Single =
            If(deltaY >= 0.0F, firstPoint.Y, firstPoint.Y - side)
        Return New RectangleF(left, top, side, side)
    End Function

    ''' <summary>
    ''' The circle center is the middle of the square fitted by NormalizedSquareRectangle; in the
    ''' example there, the center is (5,15).
    ''' </summary>
    Private Shared Function GetCircleCenter(
            shape As GeometryShape) As PointF
        Dim rectangle As RectangleF =
            NormalizedSquareRectangle(
                shape.StartPoint,
                shape.EndPoint)
        Return New PointF(
            rectangle.Left + rectangle.Width / 2.0F,
            rectangle.Top + rectangle.Height / 2.0F)
    End Function

    ' The radius is carried by the square bounding rectangle.
    Private Shared Function GetCircleRadius(
            shape As GeometryShape) As Single
        Dim rectangle As RectangleF =
            NormalizedSquareRectangle(
                shape.StartPoint,
                shape.EndPoint)
        Return Math.Max(0.0F, rectangle.Width / 2.0F)
    End Function

    ' The radial handle is an explicit location in
    ' ControlPoints(0); it is re-projected onto the current radius.
    ' An unattached handle defaults to the 0-degree datum (the
    ' right horizontal axis).
    Private Shared Function GetCircleHandlePoint(
            shape As GeometryShape) As PointF
        Dim center As PointF = GetCircleCenter(shape)
        Dim radius As Single = GetCircleRadius(shape)
        If shape IsNot Nothing AndAlso
           shape.ControlPoints.Count > 0 Then
            Dim handlePoint As PointF = shape.ControlPoints(0)
            Dim deltaX As Single = handlePoint.X - center.X
            Dim deltaY As Single = handlePoint.Y - center.Y
            Dim length As Single = CSng(Math.Sqrt(
                deltaX * deltaX + deltaY * deltaY))
            If length > 0.1F AndAlso radius > 0.0F Then
                Return New PointF(
                    center.X + deltaX * radius / length,
                    center.Y + deltaY * radius / length)
            End If
        End If
        ' Default datum along the right horizontal axis.
        Return New PointF(center.X + radius, center.Y)
    End Function

    ''' <summary>
    ''' Writes the projected handle back into ControlPoints(0), adding the entry when it is missing,
    ''' so the stored handle lies on the current circle. Shapes that are not circles are left
    ''' untouched.
    ''' </summary>
    Private Shared Sub EnsureCircleHandlePoint(
            shape As GeometryShape)
        If shape Is Nothing OrElse
           shape.Tool <> GeometryTool.Circle Then
            Return
        End If
        Dim handlePoint As PointF = GetCircleHandlePoint(shape)
        If shape.ControlPoints.Count = 0 Then
            shape.ControlPoints.Add(handlePoint)
        Else
            shape.ControlPoints(0) = handlePoint
        End If
    End Sub

    ''' <summary>
    ''' Moves both corners to distance safeRadius from the unchanged center along each axis, which
    ''' also makes the corners an exact square. The sign of each original drag direction is kept, so
    ''' StartPoint stays on the same side of EndPoint. Example: start (0,0) and end (20,20) with
    ''' radius 5 become (5,5) and (15,15).
    ''' </summary>
    Private Shared Sub SetCircleRadius(
            shape As GeometryShape,
            radius As Single)
        If shape Is Nothing OrElse
           shape.Tool <> GeometryTool.Circle Then
            Return
        End If
        Dim center As PointF = GetCircleCenter(shape)
        Dim horizontalSign As Single =
            If(shape.EndPoint.X - shape.StartPoint.X < 0.0F,
               -1.0F, 1.0F)
        Dim verticalSign As Single =
            If(shape.EndPoint.Y - shape.StartPoint.Y < 0.0F,
               -1.0F, 1.0F)
        ' A requested radius below 1 pixel is raised to 1, so a resize can never collapse the
        ' circle.
        Dim safeRadius As Single = Math.Max(1.0F, radius)
        shape.StartPoint = New PointF(
            center.X - horizontalSign * safeRadius,
            center.Y - verticalSign * safeRadius)
        shape.EndPoint = New PointF(
            center.X + horizontalSign * safeRadius,
            center.Y + verticalSign * safeRadius)
    End Sub

    ' Drag the radial handle. Ctrl resizes the radius and rotates
    ' the handle; Alt resizes the radius only and keeps the angle;
    ' otherwise the handle rotates and the radius stays.
    Private Shared Sub UpdateCircleHandlePoint(
            shape As GeometryShape,
            location As PointF)
        ' Only circles respond to this drag.
        If shape Is Nothing OrElse
           shape.Tool <> GeometryTool.Circle Then
            Return
        End If
        Dim center As PointF = GetCircleCenter(shape)
        Dim radius As Single = GetCircleRadius(shape)
        ' A degenerate circle, or a pointer within 0.1 pixel of the center, gives no direction, so
        ' the drag changes nothing.
        If radius <= 0.0F Then Return
        Dim deltaX As Single = location.X - center.X
        Dim deltaY As Single = location.Y - center.Y
        Dim length As Single = CSng(Math.Sqrt(
            deltaX * deltaX + deltaY * deltaY))
        If length <= 0.1F Then Return

        ' The current angle is read from the projected handle, so Alt keeps the angle the user
        ' sees and not a stale stored point.
        Dim currentHandle As PointF = GetCircleHandlePoint(shape)
        Dim currentDeltaX As Single =
            currentHandle.X - center.X
        Dim currentDeltaY As Single =
            currentHandle.Y - center.Y
        Dim currentAngle As Double =
            If(CSng(Math.Sqrt(
                   currentDeltaX * currentDeltaX +
                   currentDeltaY * currentDeltaY)) > 0.1F,
               Math.Atan2(currentDeltaY, currentDeltaX),
               0.0R)
        Dim newRadius As Single = radius
        Dim newAngle As Double = currentAngle
        ' Control.ModifierKeys reads the keyboard state at the moment of the call. Control is
        ' tested first, so Ctrl+Alt acts like Ctrl. Example: with center (0,0), radius 10 and the
        ' handle at 0°, a pointer at (0,20) gives handle (0,10) with no modifier, (0,20) with
        ' Ctrl, and (20,0) with Alt.
        Dim modifiers As Keys = Control.ModifierKeys
        If (modifiers And Keys.Control) = Keys.Control Then
            newRadius = Math.Max(1.0F, length)
            newAngle = Math.Atan2(deltaY, deltaX)
        ElseIf (modifiers And Keys.Alt) = Keys.Alt Then
            newRadius = Math.Max(1.0F, length)
        Else
            newAngle = Math.Atan2(deltaY, deltaX)
        End If
        ' The corners are only rewritten for a real size change. The center is then read again
        ' from the new corners, so the handle is placed on the circle as now stored.
        If Math.Abs(newRadius - radius) > 0.01F Then
            SetCircleRadius(shape, newRadius)
            center = GetCircleCenter(shape)
        End If
        Dim newHandle As New PointF(
            center.X + newRadius * CSng(Math.Cos(newAngle)),
            center.Y + newRadius * CSng(Math.Sin(newAngle)))

        ' Only ControlPoints(0) carries the circle handle, so the first entry is replaced or
        ' created.
        If shape.ControlPoints.Count = 0 Then
            shape.ControlPoints.Add(newHandle)
        Else
            shape.ControlPoints(0) = newHandle
        End If
    End Sub

    ''' <summary>
    ''' Draws grid lines every spacing pixels from the top-left corner, up to and including the far
    ''' edges, and then always draws the axes. Example: a width of 100 with spacing 20 gives
    ''' vertical lines at x = 0, 20, 40, 60, 80 and 100.
    ''' </summary>
    Private Sub DrawBackground(
            graphics As Graphics,
            canvasSize As Size)
        If GridTypeCombo Is Nothing OrElse
           AxesModeCombo Is Nothing Then Return
        Dim spacing As Single = GetGridSpacing()
        ' A spacing of 0 (the first grid option) turns the grid off but leaves the axes.
        If spacing > 0.0F Then
            Using gridPen As New Pen(GetGridColor(),
                                     GetGridWidth())
                gridPen.DashStyle = Drawing2D.DashStyle.Solid
                Dim x As Single = 0.0F
                While x <= canvasSize.Width
                    graphics.DrawLine(
                        gridPen, x, 0.0F, x,
                        CSng(canvasSize.Height))
                    x += spacing
                End While
                Dim y As Single = 0.0F
                While y <= canvasSize.Height
                    graphics.DrawLine(
                        gridPen, 0.0F, y,
                        CSng(canvasSize.Width), y)
                    y += spacing
                End While
            End Using
        End If
        DrawAxes(graphics, canvasSize)
    End Sub

    ''' <summary>
    ''' Maps the grid option index to a spacing in pixels. No selection (-1) and any unknown index
    ''' both use the 20-pixel default, so callers never get a negative spacing.
    ''' </summary>
    Private Function GetGridSpacing() As Single
        Select Case GridTypeCombo.SelectedIndex
            Case 0 : Return 0.0F
            Case 1 : Return 4.0F
            Case 2 : Return 8.0F
            Case -1, 3 : Return 20.0F
            Case 4 : Return 38.0F
            Case 5 : Return 76.0F
            Case Else : Return 20.0F
        End Select
    End Function

    ''' <summary>
    ''' Index 0, no selection and any unknown index all fall back to the light grey grid colour.
    ''' </summary>
    Private Function GetGridColor() As Color
        Select Case GridColorCombo.SelectedIndex
            Case 1 : Return Color.FromArgb(150, 150, 150)
            Case 2 : Return Color.FromArgb(180, 210, 235)
            Case 3 : Return Color.Black
            Case 4 : Return Color.FromArgb(210, 80, 80)
            Case Else : Return Color.FromArgb(220, 220, 220)
        End Select
    End Function

End Class
