' Handles mouse gestures on the geometry drawing canvas, along with the helpers they use. A
' left-button press does one of these: toggles an angle label, edits text, adds a control point,
' grabs a handle or a whole shape for dragging, places text, or starts a new shape. Moves update
' the dragged geometry or the live preview, and release commits the gesture. Holding Alt snaps
' line endpoints to nearby line endpoints; a snap made anywhere in a gesture is remembered, so
' release snaps again and merges lines. Rendering helpers centre a zoomed drawing area in the
' canvas, clip to it, and layer the background, shapes, preview, frame and selection handles.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D

Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    ''' <summary>
    ''' Shapes holds the committed drawing in paint order. RedoShapes is emptied whenever a new
    ''' shape is committed.
    ''' </summary>
    Private ReadOnly Shapes, RedoShapes As List(Of GeometryShape)
    ''' <summary>
    ''' At most one of these flags is set during a gesture. MouseDown sets one, MouseMove branches
    ''' on them in this order, and MouseUp clears them.
    ''' </summary>
    Private IsDrawing, IsMovingShape, IsMovingControlPoint As Boolean
    ''' <summary>
    ''' MoveAnchorValue is the last cursor position used for incremental drags. StartPointValue and
    ''' PreviewPointValue are the two ends of the shape being drawn.
    ''' </summary>
    Private MoveAnchorValue, StartPointValue, PreviewPointValue As PointF
    ''' <summary>
    ''' Reset on every press. Once any snap succeeds in the gesture, MouseUp snaps and merges even
    ''' if Alt has been released.
    ''' </summary>
    Private SnapUsedDuringGestureValue As Boolean
    ''' <summary>
    ''' Largest distance, in canvas coordinates, at which a point still snaps to a line endpoint. A
    ''' tie at the same distance goes to the later candidate, because the comparison uses &lt;=.
    ''' </summary>
    Private Const GeometrySnapDistance As Double = 56.0
    Private BackgroundImageValue As Image
    Private IsFrameEnabledValue As Boolean

    ''' <summary>
    ''' Decides what a left press means, in priority order: angle-label toggle, double-click edit or
    ''' control-point insert, dragging a handle of the selected shape, selecting and dragging any
    ''' hit shape, placing text, and finally starting a new shape.
    ''' </summary>
    Private Sub DrawingCanvas_MouseDown(sender As Object, e As MouseEventArgs)

        ' Presses outside the zoomed drawing area are ignored, so shapes can only be started or
        ' grabbed inside it.
        If e.Button <> MouseButtons.Left OrElse Not IsInsideDrawingArea(e.Location) Then Return
        DrawingCanvas.Focus()
        UpdateLineToolImage()
        SnapUsedDuringGestureValue = False

        If TryToggleAngleLabelAt(e.Location) Then Return

        ' A double-click on a text shape opens it for editing. On anything else, including empty
        ' space, it tries to insert a control point.
        If e.Clicks >= 2 Then
            Dim doubleClickedShape As GeometryShape = FindShapeAt(e.Location)
            If doubleClickedShape IsNot Nothing AndAlso doubleClickedShape.Tool = GeometryTool.Text Then
                EditTextShape(doubleClickedShape)
                Return
            End If
            AddControlPointAt(e.Location)
            Return
        End If

        Dim shape As GeometryShape = FindShapeAt(e.Location)
        Dim controlPointIndex As Integer = -1
        ' Control points are hit-tested only when the press lands on the shape that is already
        ' selected, so the first click on a shape selects it rather than grabbing a point.
        If SelectedShapeValue IsNot Nothing AndAlso shape Is SelectedShapeValue Then
            controlPointIndex = FindControlPointAt(e.Location)
        End If
        If SelectedShapeValue IsNot Nothing AndAlso controlPointIndex <> -1 Then
            SelectedControlPointIndex = controlPointIndex
            IsMovingControlPoint = True
            MoveAnchorValue = e.Location
            DrawingCanvas.Capture = True
            Return
        End If

        If shape IsNot Nothing Then
            SelectedShapeValue = shape
            If shape.Tool = GeometryTool.Circle Then
                controlPointIndex = FindControlPointAt(e.Location)
            End If
            ' Index convention used throughout: -1 means no handle, -2 the start point, -3 the end
            ' point, -4 the circle handle, and 0 or more an entry in ControlPoints. A circle
            ' grabbed at its -4 handle keeps that index; otherwise the endpoint hit test decides
            ' between dragging a point and moving the whole shape.
            Dim endpointIndex As Integer = If(shape.Tool = GeometryTool.Circle AndAlso controlPointIndex = -4, -4, FindEndpointAt(shape, e.Location))
            SelectedControlPointIndex = endpointIndex
            IsMovingControlPoint = endpointIndex <> -1
            IsMovingShape = endpointIndex = -1
            MoveAnchorValue = e.Location
            If shape.Tool = GeometryTool.Line OrElse shape.Tool = GeometryTool.Circle Then
                CurrentColorValue = shape.StrokeColor
                ColorButton.BackColor = shape.StrokeColor
                ' Picks a readable caption colour: a stroke with brightness below 0.5 gets white
                ' text, otherwise black.
                ColorButton.ForeColor = If(shape.StrokeColor.GetBrightness() < 0.5F, Color.White, Color.Black)
                ' Clamps the stored width into the control's range before assigning it. Setting
                ' NumericUpDown.Value outside Minimum and Maximum throws.
                StrokeWidthControl.Value = CDec(Math.Max(StrokeWidthControl.Minimum, Math.Min(StrokeWidthControl.Maximum, shape.StrokeWidth)))
                LineStyleCombo.SelectedIndex = CInt(shape.LineStyle)
            End If
            If shape.Tool = GeometryTool.Line Then
                LineCurveCombo.SelectedIndex = CInt(shape.CurveStyle)
                HandleStyleCombo.SelectedIndex = CInt(shape.HandleStyle)
                HeadStyleCombo.SelectedIndex = CInt(shape.HeadStyle)
                HeadPlacementCombo.SelectedIndex = CInt(shape.HeadPlacement)
                AngleAnnotationCheckBox.Checked = shape.ShowAngleAnnotation
            ElseIf shape.Tool = GeometryTool.Circle Then
                HandleStyleCombo.SelectedIndex = CInt(shape.HandleStyle)
                CircleHorizontalAxisCheckBox.Checked = shape.ShowCircleHorizontalAxis
                CircleVerticalAxisCheckBox.Checked = shape.ShowCircleVerticalAxis
                AngleAnnotationCheckBox.Checked = shape.ShowCircleAngleAnnotation
            End If
            ShowFloatingLineToolbox()
            DrawingCanvas.Invalidate()
            DrawingCanvas.Capture = True
            Return
        End If

        If CurrentToolValue = GeometryTool.Text Then
            AddTextShapeAt(e.Location)
            Return
        End If

        ' Nothing was hit and the tool is not Text, so selection is cleared and a new shape begins
        ' at the cursor.
        SelectedShapeValue = Nothing
        SelectedControlPointIndex = -1
        HideFloatingLineToolbox()
        IsDrawing = True
        StartPointValue = CType(e.Location, PointF)
        Dim startSnapPoint As PointF
        ' With Alt held, the start of a new line jumps to the nearest existing line endpoint. No
        ' shape is excluded, because the new line is not yet in Shapes.
        If CurrentToolValue = GeometryTool.Line AndAlso IsGeometrySnapModifierDown() AndAlso TrySnapToNearestLineEndpoint(StartPointValue, Nothing, startSnapPoint) Then
            StartPointValue = startSnapPoint
            SnapUsedDuringGestureValue = True
        End If
        ' The preview end starts at the press point, constrained by Ctrl or Shift, and can then
        ' snap as well.
        PreviewPointValue = ConstrainLineEndpoint(e.Location)
        Dim previewSnapPoint As PointF
        If CurrentToolValue = GeometryTool.Line AndAlso IsGeometrySnapModifierDown() AndAlso TrySnapToNearestLineEndpoint(PreviewPointValue, Nothing, previewSnapPoint) Then
            PreviewPointValue = previewSnapPoint
            SnapUsedDuringGestureValue = True
        End If
        ' Capture keeps move and up events flowing to the canvas even if the cursor leaves it
        ' mid-gesture.
        DrawingCanvas.Capture = True
        DrawingCanvas.Invalidate()

    End Sub

    ''' <summary>
    ''' Updates whichever gesture is active. Dragging a handle takes precedence over moving a shape,
    ''' which takes precedence over drawing a preview.
    ''' </summary>
    Private Sub DrawingCanvas_MouseMove(sender As Object, e As MouseEventArgs)

        If IsMovingControlPoint AndAlso SelectedShapeValue IsNot Nothing Then
            Dim location As PointF = CType(e.Location, PointF)
            ' For index -4 only the circle handle updates; none of the index branches below match
            ' -4.
            If SelectedShapeValue.Tool = GeometryTool.Circle AndAlso SelectedControlPointIndex = -4 Then
                UpdateCircleHandlePoint(SelectedShapeValue, location)
            ElseIf SelectedShapeValue.Tool = GeometryTool.Line AndAlso (SelectedControlPointIndex = -2 OrElse SelectedControlPointIndex = -3) Then
                If IsGeometrySnapModifierDown() Then
                    Dim snapPoint As PointF
                    ' The dragged endpoint is passed as 0 for start or 1 for end, so it can snap
                    ' onto the same line's opposite endpoint but never onto itself.
                    If TrySnapToNearestLineEndpoint(location, SelectedShapeValue, snapPoint, If(SelectedControlPointIndex = -2, 0, 1)) Then
                        location = snapPoint
                        SnapUsedDuringGestureValue = True
                    End If
                End If
            End If
            If SelectedControlPointIndex = -2 Then
                SelectedShapeValue.StartPoint = location
            ElseIf SelectedControlPointIndex = -3 Then
                SelectedShapeValue.EndPoint = location
            ElseIf SelectedControlPointIndex >= 0 AndAlso SelectedControlPointIndex < SelectedShapeValue.ControlPoints.Count Then
                SelectedShapeValue.ControlPoints(SelectedControlPointIndex) = location
            End If
            If SelectedShapeValue.Tool = GeometryTool.Line AndAlso (SelectedControlPointIndex = -2 OrElse SelectedControlPointIndex = -3) Then
                ' Pulling the endpoints apart opens a closed line straight away. Closing again is
                ' only decided on release.
                If Not ArePointsCoincident(SelectedShapeValue.StartPoint, SelectedShapeValue.EndPoint) Then
                    SelectedShapeValue.IsClosed = False
                End If
            End If
            UpdateFloatingLineToolboxLocation()
            DrawingCanvas.Invalidate()
            Return
        End If

        ' Moves the start point, end point and every control point by the change since the last
        ' move event, then re-bases the anchor on the cursor.
        If IsMovingShape AndAlso SelectedShapeValue IsNot Nothing Then
            Dim deltaX As Single = e.X - MoveAnchorValue.X
            Dim deltaY As Single = e.Y - MoveAnchorValue.Y
            SelectedShapeValue.StartPoint = New PointF(SelectedShapeValue.StartPoint.X + deltaX, SelectedShapeValue.StartPoint.Y + deltaY)
            SelectedShapeValue.EndPoint = New PointF(SelectedShapeValue.EndPoint.X + deltaX, SelectedShapeValue.EndPoint.Y + deltaY)
            For i As Integer = 0 To SelectedShapeValue.ControlPoints.Count - 1
                Dim point As PointF = SelectedShapeValue.ControlPoints(i)
                SelectedShapeValue.ControlPoints(i) = New PointF(point.X + deltaX, point.Y + deltaY)
            Next
            MoveAnchorValue = e.Location
            ' With Alt held, the whole line is shifted so its start point lands on a nearby
            ' endpoint. Only if the start finds no target is the end point tried. For example, a
            ' start at (100,100) with a target at (120,90) shifts the line by (20,-10).
            If SelectedShapeValue.Tool = GeometryTool.Line AndAlso IsGeometrySnapModifierDown() Then
                Dim snapPoint As PointF
                If TrySnapToNearestLineEndpoint(SelectedShapeValue.StartPoint, SelectedShapeValue, snapPoint) Then
                    TranslateLineShape(SelectedShapeValue, snapPoint.X - SelectedShapeValue.StartPoint.X, snapPoint.Y - SelectedShapeValue.StartPoint.Y)
                    SnapUsedDuringGestureValue = True
                ElseIf TrySnapToNearestLineEndpoint(SelectedShapeValue.EndPoint, SelectedShapeValue, snapPoint) Then
                    TranslateLineShape(SelectedShapeValue, snapPoint.X - SelectedShapeValue.EndPoint.X, snapPoint.Y - SelectedShapeValue.EndPoint.Y)
                    SnapUsedDuringGestureValue = True
                End If
            End If
            UpdateFloatingLineToolboxLocation()
            DrawingCanvas.Invalidate()
            Return
        End If

        ' Start and preview are snapped again on every move, so pressing Alt partway through a
        ' gesture still attaches the new line.
        If IsDrawing Then
            Dim currentSnapPoint As PointF
            If CurrentToolValue = GeometryTool.Line AndAlso IsGeometrySnapModifierDown() AndAlso TrySnapToNearestLineEndpoint(StartPointValue, Nothing, currentSnapPoint) Then
                StartPointValue = currentSnapPoint
                SnapUsedDuringGestureValue = True
            End If
            PreviewPointValue = ConstrainLineEndpoint(e.Location)
            If CurrentToolValue = GeometryTool.Line AndAlso IsGeometrySnapModifierDown() AndAlso TrySnapToNearestLineEndpoint(PreviewPointValue, Nothing, currentSnapPoint) Then
                PreviewPointValue = currentSnapPoint
                SnapUsedDuringGestureValue = True
            End If
            DrawingCanvas.Invalidate()
        End If

    End Sub

    ''' <summary>
    ''' Commits the gesture. A drag finishes with a final snap and merge. A draw becomes a new shape
    ''' only if it is long enough.
    ''' </summary>
    Private Sub DrawingCanvas_MouseUp(sender As Object, e As MouseEventArgs)

        If e.Button <> MouseButtons.Left Then Return

        If IsMovingControlPoint OrElse IsMovingShape Then
            ' Applies only to lines, and only when Alt is held now or a snap already happened
            ' earlier in the drag.
            If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Line AndAlso (SnapUsedDuringGestureValue OrElse IsGeometrySnapModifierDown()) Then
                If IsMovingControlPoint AndAlso (SelectedControlPointIndex = -2 OrElse SelectedControlPointIndex = -3) AndAlso IsGeometrySnapModifierDown() Then
                    Dim endpointPoint As PointF = If(SelectedControlPointIndex = -2, SelectedShapeValue.StartPoint, SelectedShapeValue.EndPoint)
                    Dim snapPoint As PointF
                    If TrySnapToNearestLineEndpoint(endpointPoint, SelectedShapeValue, snapPoint, If(SelectedControlPointIndex = -2, 0, 1)) Then
                        If SelectedControlPointIndex = -2 Then
                            SelectedShapeValue.StartPoint = snapPoint
                        Else
                            SelectedShapeValue.EndPoint = snapPoint
                        End If
                        SnapUsedDuringGestureValue = True
                    End If
                End If
                ' Called after the final endpoint snap, so merging sees the endpoint at its
                ' snapped position.
                MergeLineWithNearestEndpoint(SelectedShapeValue)
                If IsMovingControlPoint AndAlso (SelectedControlPointIndex = -2 OrElse SelectedControlPointIndex = -3) Then
                    ' A line counts as closed only when its two ends end up within 0.1 of each
                    ' other after snapping and merging.
                    SelectedShapeValue.IsClosed = ArePointsCoincident(SelectedShapeValue.StartPoint, SelectedShapeValue.EndPoint)
                End If
            End If
            IsMovingControlPoint = False
            IsMovingShape = False
            DrawingCanvas.Capture = False
            DrawingCanvas.Invalidate()
            ' Undo and redo buttons are refreshed after a drag, but RedoShapes is cleared only
            ' when a new shape is committed.
            UpdateUndoRedoButtons()
            Return
        End If

        If Not IsDrawing Then Return
        IsDrawing = False
        DrawingCanvas.Capture = False
        ' Release is handled with the cursor's own position, with Ctrl or Shift constraints
        ' applied again, rather than the last preview from MouseMove.
        PreviewPointValue = ConstrainLineEndpoint(e.Location)
        ' Snapping is attempted if Alt is held or a snap happened earlier. A gesture that snapped
        ' while Alt was down therefore still snaps both ends after Alt is released.
        If CurrentToolValue = GeometryTool.Line AndAlso (IsGeometrySnapModifierDown() OrElse SnapUsedDuringGestureValue) Then
            Dim endSnapPoint As PointF
            If TrySnapToNearestLineEndpoint(PreviewPointValue, Nothing, endSnapPoint) Then
                PreviewPointValue = endSnapPoint
                SnapUsedDuringGestureValue = True
            End If
            If IsGeometrySnapModifierDown() OrElse SnapUsedDuringGestureValue Then
                Dim startSnapPoint As PointF
                If TrySnapToNearestLineEndpoint(StartPointValue, Nothing, startSnapPoint) Then
                    StartPointValue = startSnapPoint
                    SnapUsedDuringGestureValue = True
                End If
            End If
        End If
        UpdateLineToolImage()
        Dim deltaX As Single = PreviewPointValue.X - StartPointValue.X
        Dim deltaY As Single = PreviewPointValue.Y - StartPointValue.Y
        ' Gestures shorter than 3 units add nothing. For example, a press at (10,10) and release
        ' at (12,12) is about 2.83 long, so the click only clears the selection.
        If Math.Sqrt(deltaX * deltaX + deltaY * deltaY) >= 3.0 Then
            Dim headStyle As GeometryHeadStyle = GetSelectedHeadStyle()
            Dim headPlacement As GeometryHeadPlacement = GetSelectedHeadPlacement()
            ' When this condition holds, the head choices in the toolbox are replaced with arrow
            ' heads at both ends.
            If ShouldUseArrowHandleAsPrintableHeads() Then
                headStyle = GeometryHeadStyle.Arrow
                headPlacement = GeometryHeadPlacement.Both
            End If
            Dim shape As New GeometryShape With {
                .Tool = CurrentToolValue,
                .StartPoint = StartPointValue,
                .EndPoint = PreviewPointValue,
                .StrokeColor = CurrentColorValue,
                .StrokeWidth = CSng(StrokeWidthControl.Value),
                .LineStyle = CurrentLineStyleValue,
                .CurveStyle = GetSelectedCurveStyle(),
                .HandleStyle = GetSelectedHandleStyle(),
                .HeadStyle = headStyle,
                .HeadPlacement = headPlacement,
                .ShowAngleAnnotation = AngleAnnotationCheckBox.Checked
            }
            ' Circles also record axis and angle-label choices and get their handle point set
            ' before they are stored.
            If shape.Tool = GeometryTool.Circle Then
                shape.ShowCircleHorizontalAxis = CircleHorizontalAxisCheckBox.Checked
                shape.ShowCircleVerticalAxis = CircleVerticalAxisCheckBox.Checked
                shape.ShowCircleAngleAnnotation = AngleAnnotationCheckBox.Checked
                EnsureCircleHandlePoint(shape)
            End If
            Shapes.Add(shape)
            SelectedShapeValue = shape
            ' Merging runs only for snapped gestures, after the shape is already in Shapes.
            If SnapUsedDuringGestureValue Then
                MergeLineWithNearestEndpoint(shape)
            End If
            ShowFloatingLineToolbox()
            RedoShapes.Clear()
        End If
        DrawingCanvas.Invalidate()
        UpdateUndoRedoButtons()

    End Sub

    ''' <summary>
    ''' Ctrl keeps the start's Y to give a horizontal line. Shift keeps the start's X to give a
    ''' vertical one. Ctrl wins when both are held, and other tools are never constrained.
    ''' </summary>
    Private Function ConstrainLineEndpoint(location As Point) As PointF
        If CurrentToolValue <> GeometryTool.Line Then Return CType(location, PointF)
        If (ModifierKeys And Keys.Control) = Keys.Control Then Return New PointF(CSng(location.X), StartPointValue.Y)
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then Return New PointF(StartPointValue.X, CSng(location.Y))
        Return CType(location, PointF)
    End Function

    ''' <summary>
    ''' Alt is the snapping modifier. It is read from the live keyboard state, not from the mouse
    ''' event.
    ''' </summary>
    Private Shared Function IsGeometrySnapModifierDown() As Boolean
        Return (Control.ModifierKeys And Keys.Alt) = Keys.Alt
    End Function

    ''' <summary>
    ''' Scans every line shape's start and end points for the nearest one within
    ''' GeometrySnapDistance. On a miss it returns False and hands back the input point unchanged.
    ''' Non-line shapes are never snap targets.
    ''' </summary>
    Private Function TrySnapToNearestLineEndpoint(point As PointF, excludedShape As GeometryShape, ByRef snappedPoint As PointF, Optional movingEndpointIndex As Integer = -1) As Boolean
        Dim closestShape As GeometryShape = Nothing
        Dim closestEndpointIndex As Integer = -1
        Dim closestDistance As Double = GeometrySnapDistance

        For Each shape As GeometryShape In Shapes
            If shape.Tool <> GeometryTool.Line Then Continue For
            ' For the excluded shape, only the endpoint opposite movingEndpointIndex is
            ' considered. With the default of -1, the excluded shape offers no target at all.
            If shape Is excludedShape Then
                ' Allow snapping to the shape's own opposite endpoint while dragging one endpoint.
                Dim distanceToOppositeEndpoint As Double
                If movingEndpointIndex = 0 Then
                    distanceToOppositeEndpoint = DistanceBetweenPointFs(shape.EndPoint, point)
                    If distanceToOppositeEndpoint <= closestDistance Then
                        closestDistance = distanceToOppositeEndpoint
                        closestShape = shape
                        closestEndpointIndex = 1
                    End If
                ElseIf movingEndpointIndex = 1 Then
                    distanceToOppositeEndpoint = DistanceBetweenPointFs(shape.StartPoint, point)
                    If distanceToOppositeEndpoint <= closestDistance Then
                        closestDistance = distanceToOppositeEndpoint
                        closestShape = shape
                        closestEndpointIndex = 0
                    End If
                End If
                Continue For
            End If
            Dim startDistance As Double = DistanceBetweenPointFs(shape.StartPoint, point)
            If startDistance <= closestDistance Then
                closestDistance = startDistance
                closestShape = shape
                closestEndpointIndex = 0
            End If
            Dim endDistance As Double = DistanceBetweenPointFs(shape.EndPoint, point)
            If endDistance <= closestDistance Then
                closestDistance = endDistance
                closestShape = shape
                closestEndpointIndex = 1
            End If
        Next

        If closestShape Is Nothing Then
            snappedPoint = point
            Return False
        End If
        ' Index 0 means the start point and 1 means the end point of the winning shape.
        snappedPoint = If(closestEndpointIndex = 0, closestShape.StartPoint, closestShape.EndPoint)
        Return True
    End Function

    ''' <summary>
    ''' The 0.1 tolerance absorbs floating-point drift after snapping, so a line whose ends were
    ''' snapped together counts as closed.
    ''' </summary>
    Private Shared Function ArePointsCoincident(firstPoint As PointF, secondPoint As PointF) As Boolean
        Return DistanceBetweenPointFs(firstPoint, secondPoint) <= 0.1
    End Function

    ''' <summary>
    ''' Shifts every point of the shape by the same offset, keeping its shape and any curve control
    ''' points intact.
    ''' </summary>
    Private Shared Sub TranslateLineShape(shape As GeometryShape, deltaX As Single, deltaY As Single)
        shape.StartPoint = New PointF(shape.StartPoint.X + deltaX, shape.StartPoint.Y + deltaY)
        shape.EndPoint = New PointF(shape.EndPoint.X + deltaX, shape.EndPoint.Y + deltaY)
        For i As Integer = 0 To shape.ControlPoints.Count - 1
            Dim point As PointF = shape.ControlPoints(i)
            shape.ControlPoints(i) = New PointF(point.X + deltaX, point.Y + deltaY)
        Next
    End Sub

    ''' <summary>
    ''' The zoom percentage becomes a scale factor. For example, 150 gives 1.5.
    ''' </summary>
    Private Function GetCanvasZoomFactor() As Single
        Return CSng(CanvasZoomPercentValue / 100.0)
    End Function

    ''' <summary>
    ''' Scales the canvas client size by the zoom and never lets either side drop below 1 pixel.
    ''' </summary>
    Private Function GetDrawingAreaSize() As Size
        Dim zoomFactor As Single = GetCanvasZoomFactor()
        Return New Size(
            Math.Max(1, CInt(DrawingCanvas.ClientSize.Width * zoomFactor)),
            Math.Max(1, CInt(DrawingCanvas.ClientSize.Height * zoomFactor)))
    End Function

    ''' <summary>
    ''' Centres the scaled area in the canvas. For example, an 800x600 client at 50% gives 400x300
    ''' at (200,150); at 200% it gives 1600x1200 at (-400,-300), overhanging every edge.
    ''' </summary>
    Private Function GetDrawingAreaBounds() As Rectangle
        Dim areaSize As Size = GetDrawingAreaSize()
        Return New Rectangle(
            (DrawingCanvas.ClientSize.Width - areaSize.Width) \ 2,
            (DrawingCanvas.ClientSize.Height - areaSize.Height) \ 2,
            areaSize.Width,
            areaSize.Height)
    End Function

    Private Function IsInsideDrawingArea(location As Point) As Boolean
        Return GetDrawingAreaBounds().Contains(location)
    End Function

    ''' <summary>
    ''' Paints a white page, then the background and optional image in area-local coordinates
    ''' (origin at the area's top-left), and finally a grey border in canvas coordinates.
    ''' </summary>
    Private Sub DrawDrawingAreaBackground(graphics As Graphics, areaBounds As Rectangle, areaSize As Size)
        Using brush As New SolidBrush(Color.White)
            graphics.FillRectangle(brush, areaBounds)
        End Using
        Dim state As GraphicsState = graphics.Save()
        graphics.SetClip(areaBounds, CombineMode.Intersect)
        graphics.TranslateTransform(areaBounds.X, areaBounds.Y)
        DrawBackground(graphics, areaSize)
        If BackgroundImageValue IsNot Nothing Then
            graphics.DrawImage(BackgroundImageValue, New Rectangle(0, 0, Math.Max(1, areaSize.Width), Math.Max(1, areaSize.Height)))
        End If
        ' Restoring the state before the border removes the clip and translation, so the border is
        ' drawn at areaBounds in canvas coordinates.
        graphics.Restore(state)
        Using borderPen As New Pen(Color.FromArgb(185, 188, 192), 1.0F)
            ' Width and height are reduced by 1 so the right and bottom border pixels fall inside
            ' the area rather than just past it.
            graphics.DrawRectangle(borderPen, areaBounds.X, areaBounds.Y, Math.Max(0, areaBounds.Width - 1), Math.Max(0, areaBounds.Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' Draws an optional black frame whose width follows GetAxesWidth, clamped to between 1 and 3.
    ''' </summary>
    Private Sub DrawCompleteDrawingFrame(graphics As Graphics, bounds As Rectangle)
        If Not IsFrameEnabledValue Then Return
        Dim strokeWidth As Single = Math.Max(1.0F, Math.Min(3.0F, GetAxesWidth()))
        Using framePen As New Pen(Color.Black, strokeWidth)
            ' Insets the rectangle by half the pen width so the whole stroke stays inside the
            ' clipped bounds. For example, a width of 3 on a 400x300 area gives a rectangle at
            ' offset 1.5 with size 397x297.
            Dim frameBounds As New RectangleF(
                bounds.X + strokeWidth / 2.0F,
                bounds.Y + strokeWidth / 2.0F,
                Math.Max(1.0F, bounds.Width - strokeWidth),
                Math.Max(1.0F, bounds.Height - strokeWidth))
            graphics.DrawRectangle(framePen, frameBounds.X, frameBounds.Y, frameBounds.Width, frameBounds.Height)
        End Using
    End Sub

    ''' <summary>
    ''' Layer order within the clip: committed shapes, the live preview while drawing, the frame,
    ''' then selection handles, so the handles stay visible above the frame.
    ''' </summary>
    Private Sub DrawGeometryInsideDrawingArea(graphics As Graphics, areaBounds As Rectangle)
        Dim state As GraphicsState = graphics.Save()
        graphics.SetClip(areaBounds, CombineMode.Intersect)
        For Each shape As GeometryShape In Shapes
            ' Each draw pass passes AngleLabelHitTargets to DrawGeometryShape, for angle-label hit
            ' testing.
            DrawGeometryShape(graphics, shape, AngleLabelHitTargets)
        Next
        If IsDrawing Then
            ' The preview uses only the basic stroke settings. Curve, handle and head choices are
            ' applied only when MouseUp builds the committed shape.
            Dim preview As New GeometryShape With {
                .Tool = CurrentToolValue,
                .StartPoint = StartPointValue,
                .EndPoint = PreviewPointValue,
                .StrokeColor = CurrentColorValue,
                .StrokeWidth = CSng(StrokeWidthControl.Value),
                .LineStyle = CurrentLineStyleValue
            }
            If CurrentToolValue = GeometryTool.Circle Then
                preview.ShowCircleHorizontalAxis = CircleHorizontalAxisCheckBox.Checked
                preview.ShowCircleVerticalAxis = CircleVerticalAxisCheckBox.Checked
                preview.ShowCircleAngleAnnotation = AngleAnnotationCheckBox.Checked
                EnsureCircleHandlePoint(preview)
            End If
            DrawGeometryShape(graphics, preview, AngleLabelHitTargets)
        End If
        DrawCompleteDrawingFrame(graphics, areaBounds)
        If SelectedShapeValue IsNot Nothing Then
            If SelectedShapeValue.Tool = GeometryTool.Line Then
                DrawLineHandles(graphics, SelectedShapeValue)
            ElseIf SelectedShapeValue.Tool = GeometryTool.Circle Then
                DrawCircleHandle(graphics, SelectedShapeValue)
            ElseIf SelectedShapeValue.Tool = GeometryTool.Text Then
                DrawTextHandle(graphics, SelectedShapeValue)
            End If
        End If
        graphics.Restore(state)
    End Sub

    ''' <summary>
    ''' Returns the polyline in order: start point, each control point, then end point. A line with
    ''' n control points yields n + 2 points.
    ''' </summary>
    Private Shared Function GetLinePoints(shape As GeometryShape) As List(Of PointF)
        Dim points As New List(Of PointF) From {shape.StartPoint}
        points.AddRange(shape.ControlPoints)
        points.Add(shape.EndPoint)
        Return points
    End Function

    ''' <summary>
    ''' Resizes HiddenAngleLabels to exactly one flag per control point. New entries are False
    ''' (shown), and extra ones are cut from the end.
    ''' </summary>
    Private Shared Sub EnsureAngleVisibilityState(shape As GeometryShape)
        If shape Is Nothing Then Return
        While shape.HiddenAngleLabels.Count < shape.ControlPoints.Count
            shape.HiddenAngleLabels.Add(False)
        End While
        If shape.HiddenAngleLabels.Count > shape.ControlPoints.Count Then
            shape.HiddenAngleLabels.RemoveRange(shape.ControlPoints.Count, shape.HiddenAngleLabels.Count - shape.ControlPoints.Count)
        End If
    End Sub

    ''' <summary>
    ''' Circles always carry exactly two angle-label flags, indexed 0 and 1.
    ''' </summary>
    Private Shared Sub EnsureCircleAngleVisibilityState(shape As GeometryShape)
        If shape Is Nothing Then Return
        While shape.HiddenCircleAngleLabels.Count < 2
            shape.HiddenCircleAngleLabels.Add(False)
        End While
        If shape.HiddenCircleAngleLabels.Count > 2 Then
            shape.HiddenCircleAngleLabels.RemoveRange(2, shape.HiddenCircleAngleLabels.Count - 2)
        End If
    End Sub

    ''' <summary>
    ''' Out-of-range indices and a null shape read as not hidden.
    ''' </summary>
    Private Shared Function IsCircleAngleLabelHidden(shape As GeometryShape, angleIndex As Integer) As Boolean
        If shape Is Nothing OrElse angleIndex < 0 OrElse angleIndex > 1 Then Return False
        EnsureCircleAngleVisibilityState(shape)
        Return shape.HiddenCircleAngleLabels(angleIndex)
    End Function

    Private Shared Sub SetCircleAngleLabelHidden(shape As GeometryShape, angleIndex As Integer, hidden As Boolean)
        If shape Is Nothing OrElse angleIndex < 0 OrElse angleIndex > 1 Then Return
        EnsureCircleAngleVisibilityState(shape)
        shape.HiddenCircleAngleLabels(angleIndex) = hidden
    End Sub

    ''' <summary>
    ''' pointIndex follows GetLinePoints. 0 is the start, whose label can only be hidden on a closed
    ''' line. Index i of 1 or more maps to control point i-1. The end point index falls outside the
    ''' list and reads as not hidden.
    ''' </summary>
    Private Shared Function IsAngleLabelHidden(shape As GeometryShape, pointIndex As Integer) As Boolean
        If shape Is Nothing Then Return False
        If pointIndex = 0 Then Return shape.IsClosed AndAlso shape.HiddenClosedStartAngle
        Dim controlIndex As Integer = pointIndex - 1
        EnsureAngleVisibilityState(shape)
        If controlIndex < 0 OrElse controlIndex >= shape.HiddenAngleLabels.Count Then Return False
        Return shape.HiddenAngleLabels(controlIndex)
    End Function

    ''' <summary>
    ''' Index 0 writes the closed-start flag even if the line is open. Indices past the control
    ''' points are ignored.
    ''' </summary>
    Private Shared Sub SetAngleLabelHidden(shape As GeometryShape, pointIndex As Integer, hidden As Boolean)
        If shape Is Nothing Then Return
        If pointIndex = 0 Then
            shape.HiddenClosedStartAngle = hidden
            Return
        End If
        EnsureAngleVisibilityState(shape)
        Dim controlIndex As Integer = pointIndex - 1
        If controlIndex >= 0 AndAlso controlIndex < shape.HiddenAngleLabels.Count Then
            shape.HiddenAngleLabels(controlIndex) = hidden
        End If
    End Sub

    ''' <summary>
    ''' Returns one flag per entry of GetLinePoints. The first and last entries both mirror
    ''' HiddenClosedStartAngle on a closed line, because those two points coincide.
    ''' </summary>
    Private Shared Function GetLineAngleHiddenFlags(shape As GeometryShape) As List(Of Boolean)
        EnsureAngleVisibilityState(shape)
        Dim flags As New List(Of Boolean) From {If(shape.IsClosed, shape.HiddenClosedStartAngle, False)}
        For i As Integer = 0 To shape.ControlPoints.Count - 1
            flags.Add(shape.HiddenAngleLabels(i))
        Next
        flags.Add(If(shape.IsClosed, shape.HiddenClosedStartAngle, False))
        Return flags
    End Function

    ''' <summary>
    ''' Rebuilds a line from a merged point list and a flag list aligned index for index. The first
    ''' and last points become the endpoints and the interior ones become control points. Needs at
    ''' least one point. For example, 4 points give 2 control points that take flags 1 and 2.
    ''' </summary>
    Private Shared Sub ApplyMergedLinePoints(shape As GeometryShape, mergedPoints As List(Of PointF), mergedHiddenFlags As List(Of Boolean))
        shape.StartPoint = mergedPoints(0)
        shape.EndPoint = mergedPoints(mergedPoints.Count - 1)
        shape.ControlPoints.Clear()
        shape.HiddenAngleLabels.Clear()
        For i As Integer = 1 To mergedPoints.Count - 2
            shape.ControlPoints.Add(mergedPoints(i))
            ' Missing flags default to shown, so a flag list shorter than the point list is
            ' tolerated.
            shape.HiddenAngleLabels.Add(If(i < mergedHiddenFlags.Count, mergedHiddenFlags(i), False))
        Next
        ' Resets the smooth control point index to -1, since control-point indices change after
        ' merging.
        shape.SmoothControlPointIndex = -1
        If shape.IsClosed AndAlso mergedHiddenFlags.Count > 0 Then
            shape.HiddenClosedStartAngle = mergedHiddenFlags(0)
        Else
            shape.HiddenClosedStartAngle = False
        End If
    End Sub

    ''' <summary>
    ''' endpointIndex 0 checks the start. Any other value is treated as the end point.
    ''' </summary>
    Private Shared Function HasLineHeadAtEndpoint(shape As GeometryShape, endpointIndex As Integer) As Boolean
        If shape.HeadStyle = GeometryHeadStyle.None Then Return False
        If endpointIndex = 0 Then Return shape.HeadPlacement = GeometryHeadPlacement.Start OrElse shape.HeadPlacement = GeometryHeadPlacement.Both
        Return shape.HeadPlacement = GeometryHeadPlacement.EndPoint OrElse shape.HeadPlacement = GeometryHeadPlacement.Both
    End Function

End Class
