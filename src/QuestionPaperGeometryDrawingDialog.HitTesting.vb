' Joins line shapes when their endpoints snap together, and handles delete and modifier keys on
' the geometry canvas. It also places a floating toolbox beside the selection and finds which
' shape, endpoint, control point or segment lies under the mouse. MergeLineWithNearestEndpoint
' first tries TryMergeLineAtBothEndpoints, which closes a loop. Otherwise it joins one end of the
' line to the nearest open line. Both paths take a target out of Shapes, select the merged line,
' sync the property combos and clear RedoShapes. Hit tests share fixed pixel tolerances of 8 or
' 10. FindControlPointAt codes its result as −1 none, −2 start, −3 end, −4 circle handle, or a
' control point index.
Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    ''' <summary>
    ''' Every method that touches this panel returns early while it is Nothing, so the dialog keeps
    ''' working without the toolbox.
    ''' </summary>
    Private ReadOnly FloatingLineToolbox As FlowLayoutPanel

    ''' <summary>
    ''' Succeeds only when both ends of the line lie within GeometrySnapDistance of both ends of one
    ''' open line. The pair can match straight across (forward) or crossed (reverse).
    ''' </summary>
    Private Function TryMergeLineAtBothEndpoints(activeLine As GeometryShape) As Boolean
        If activeLine Is Nothing OrElse activeLine.Tool <> GeometryTool.Line Then
            Return False
        End If
        Dim bestTarget As GeometryShape = Nothing
        Dim bestMatch As Integer = -1
        ' The score is the summed gap at both joints. The pairing with the smallest score wins.
        ' For example, gaps of 3 and 4 give 7, which beats a candidate scoring 9.
        Dim bestScore As Double = Double.MaxValue
        For Each candidate In Shapes
            ' Closed lines are skipped, so a loop this method has already made is never merged
            ' again.
            If candidate Is activeLine OrElse candidate.Tool <> GeometryTool.Line OrElse candidate.IsClosed Then
                Continue For
            End If
            Dim forwardScore = DistanceBetweenPointFs(activeLine.StartPoint, candidate.StartPoint) + DistanceBetweenPointFs(activeLine.EndPoint, candidate.EndPoint)
            Dim reverseScore = DistanceBetweenPointFs(activeLine.StartPoint, candidate.EndPoint) + DistanceBetweenPointFs(activeLine.EndPoint, candidate.StartPoint)
            If DistanceBetweenPointFs(activeLine.StartPoint, candidate.StartPoint) <= GeometrySnapDistance AndAlso DistanceBetweenPointFs(activeLine.EndPoint, candidate.EndPoint) <= GeometrySnapDistance AndAlso forwardScore < bestScore Then
                bestTarget = candidate
                bestMatch = 0
                bestScore = forwardScore
            End If
            ' The reverse test runs after the forward one with a strict "<". If the same candidate
            ' scores equally both ways, the forward pairing is kept.
            If DistanceBetweenPointFs(activeLine.StartPoint, candidate.EndPoint) <= GeometrySnapDistance AndAlso DistanceBetweenPointFs(activeLine.EndPoint, candidate.StartPoint) <= GeometrySnapDistance AndAlso reverseScore < bestScore Then
                bestTarget = candidate
                bestMatch = 1
                bestScore = reverseScore
            End If
        Next
        If bestTarget Is Nothing Then
            Return False
        End If
        ' Both ends of the active line are snapped exactly onto the target's ends, so the two
        ' point lists meet at matching coordinates.
        If bestMatch = 0 Then
            activeLine.StartPoint = bestTarget.StartPoint
            activeLine.EndPoint = bestTarget.EndPoint
        Else
            activeLine.StartPoint = bestTarget.EndPoint
            activeLine.EndPoint = bestTarget.StartPoint
        End If
        Dim activePoints = GetLinePoints(activeLine)
        Dim activeFlags = GetLineAngleHiddenFlags(activeLine)
        Dim targetPoints = GetLinePoints(bestTarget)
        Dim targetFlags = GetLineAngleHiddenFlags(bestTarget)
        ' Forward match: active S→E followed by the target reversed E→S gives S…E…S, one loop that
        ' returns to its start. A reverse match is already oriented as cE…cS then cS…cE, so no
        ' flip is needed.
        If bestMatch = 0 Then
            targetPoints.Reverse()
            targetFlags.Reverse()
        End If
        Dim mergedPoints As New List(Of PointF)(activePoints)
        Dim mergedFlags As New List(Of Boolean)(activeFlags)
        ' Index 0 of the target list is skipped; with the orientation set above, it is the joint
        ' the active line already ends on.
        For index = 1 To targetPoints.Count - 1
            mergedPoints.Add(targetPoints(index))
            mergedFlags.Add(targetFlags(index))
        Next
        activeLine.CurveStyle = GeometryCurveStyle.Sharp
        activeLine.ShowAngleAnnotation = activeLine.ShowAngleAnnotation OrElse bestTarget.ShowAngleAnnotation
        ' Both joints were snapped, so the result is closed outright without a coincidence test.
        activeLine.IsClosed = True
        ApplyMergedLinePoints(activeLine, mergedPoints, mergedFlags)
        Dim mergedHeadStyle = activeLine.HeadStyle
        If mergedHeadStyle = GeometryHeadStyle.None Then
            mergedHeadStyle = bestTarget.HeadStyle
        End If
        activeLine.HeadStyle = mergedHeadStyle
        ' A closed loop has no free end, so head placement is cleared while the head style is
        ' still inherited.
        activeLine.HeadPlacement = GeometryHeadPlacement.None
        Shapes.Remove(bestTarget)
        SelectedShapeValue = activeLine
        SelectedControlPointIndex = -1
        ' The combo indices mirror the enum values, so each property is written straight into
        ' SelectedIndex.
        LineCurveCombo.SelectedIndex = activeLine.CurveStyle
        HeadStyleCombo.SelectedIndex = activeLine.HeadStyle
        HeadPlacementCombo.SelectedIndex = activeLine.HeadPlacement
        AngleAnnotationCheckBox.Checked = activeLine.ShowAngleAnnotation
        RedoShapes.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Falls back to a one-joint merge when no both-ends match exists. It picks the single closest
    ''' pair of endpoints, one from this line and one from any other open line.
    ''' </summary>
    Private Sub MergeLineWithNearestEndpoint(activeLine As GeometryShape)
        If activeLine Is Nothing OrElse activeLine.Tool <> GeometryTool.Line Then
            Return
        End If
        If TryMergeLineAtBothEndpoints(activeLine) Then
            Return
        End If
        Dim bestTarget As GeometryShape = Nothing
        Dim bestSourceEndpointIndex As Integer = -1
        Dim bestTargetEndpointIndex As Integer = -1
        ' The search starts at the snap distance and each hit lowers the limit. Because the test
        ' uses "<=", a later pair at an equal distance replaces an earlier one.
        Dim bestDistance As Double = GeometrySnapDistance
        For currentEndpointIndex As Integer = 0 To 1
            Dim currentPoint = If(currentEndpointIndex = 0, activeLine.StartPoint, activeLine.EndPoint)
            For Each candidate In Shapes
                If candidate Is activeLine OrElse candidate.Tool <> GeometryTool.Line OrElse candidate.IsClosed Then
                    Continue For
                End If
                For candidateEndpointIndex As Integer = 0 To 1
                    Dim candidatePoint = If(candidateEndpointIndex = 0, candidate.StartPoint, candidate.EndPoint)
                    Dim distance = DistanceBetweenPointFs(currentPoint, candidatePoint)
                    ' Written as Not (a <= b) so that a NaN distance is also skipped.
                    If Not (distance <= bestDistance) Then
                        Continue For
                    End If
                    bestDistance = distance
                    bestTarget = candidate
                    bestSourceEndpointIndex = currentEndpointIndex
                    bestTargetEndpointIndex = candidateEndpointIndex
                Next
            Next
        Next
        If bestTarget Is Nothing Then
            Return
        End If
        ' Only the joined end of the active line moves onto the target's endpoint; its other end
        ' stays where it is.
        Dim targetPoint = If(bestTargetEndpointIndex = 0, bestTarget.StartPoint, bestTarget.EndPoint)
        If bestSourceEndpointIndex = 0 Then
            activeLine.StartPoint = targetPoint
        Else
            activeLine.EndPoint = targetPoint
        End If
        Dim activePoints = GetLinePoints(activeLine)
        Dim activeFlags = GetLineAngleHiddenFlags(activeLine)
        ' Orients both lists so the joint sits at the end of the active list and the start of the
        ' target list. Example: active start joined to target end gives active reversed (E…S),
        ' then target reversed (E…S), with the target's first entry dropped.
        If bestSourceEndpointIndex = 0 Then
            activePoints.Reverse()
            activeFlags.Reverse()
        End If
        Dim targetPoints = GetLinePoints(bestTarget)
        Dim targetFlags = GetLineAngleHiddenFlags(bestTarget)
        If bestTargetEndpointIndex = 1 Then
            targetPoints.Reverse()
            targetFlags.Reverse()
        End If
        Dim mergedPoints As New List(Of PointF)(activePoints)
        Dim mergedFlags As New List(Of Boolean)(activeFlags)
        For index = 1 To targetPoints.Count - 1
            mergedPoints.Add(targetPoints(index))
            mergedFlags.Add(targetFlags(index))
        Next
        activeLine.CurveStyle = GeometryCurveStyle.Sharp
        activeLine.ShowAngleAnnotation = activeLine.ShowAngleAnnotation OrElse bestTarget.ShowAngleAnnotation
        ' Joining at one end can still close a shape, for example when the free ends already
        ' touch. The closed flag therefore comes from comparing the first and last merged points.
        activeLine.IsClosed = ArePointsCoincident(mergedPoints(0), mergedPoints(mergedPoints.Count - 1))
        ApplyMergedLinePoints(activeLine, mergedPoints, mergedFlags)
        ' The merge ends are the free ends: the opposite index of the joined endpoint on each
        ' line. They become the start and end of the merged polyline.
        Dim activeMergeEnd = If(bestSourceEndpointIndex = 0, 1, 0)
        Dim targetMergeEnd = If(bestTargetEndpointIndex = 0, 1, 0)
        Dim mergedHeadStyle = activeLine.HeadStyle
        If mergedHeadStyle = GeometryHeadStyle.None Then
            mergedHeadStyle = bestTarget.HeadStyle
        End If
        activeLine.HeadStyle = mergedHeadStyle
        ' The active free end maps to the merged Start and the target free end to EndPoint, so
        ' existing heads survive in their new positions.
        Dim activeHasHead = HasLineHeadAtEndpoint(activeLine, activeMergeEnd)
        Dim targetHasHead = HasLineHeadAtEndpoint(bestTarget, targetMergeEnd)
        If activeHasHead AndAlso targetHasHead Then
            activeLine.HeadPlacement = GeometryHeadPlacement.Both
        ElseIf activeHasHead Then
            activeLine.HeadPlacement = GeometryHeadPlacement.Start
        ElseIf targetHasHead Then
            activeLine.HeadPlacement = GeometryHeadPlacement.EndPoint
        Else
            activeLine.HeadPlacement = GeometryHeadPlacement.None
        End If
        Shapes.Remove(bestTarget)
        SelectedShapeValue = activeLine
        SelectedControlPointIndex = -1
        LineCurveCombo.SelectedIndex = activeLine.CurveStyle
        HeadStyleCombo.SelectedIndex = activeLine.HeadStyle
        HeadPlacementCombo.SelectedIndex = activeLine.HeadPlacement
        AngleAnnotationCheckBox.Checked = activeLine.ShowAngleAnnotation
        RedoShapes.Clear()
    End Sub

    ''' <summary>
    ''' Returns False without changing the selection when nothing is selected or the shape is no
    ''' longer in Shapes. The caller uses the result to decide whether the key was consumed.
    ''' </summary>
    Private Function DeleteSelectedShape() As Boolean
        If SelectedShapeValue Is Nothing Then
            Return False
        End If
        If Not Shapes.Remove(SelectedShapeValue) Then
            Return False
        End If
        SelectedShapeValue = Nothing
        SelectedControlPointIndex = -1
        ' Drag flags and mouse capture are reset so a mouse move in progress cannot keep editing
        ' the removed shape.
        IsMovingControlPoint = False
        IsMovingShape = False
        DrawingCanvas.Capture = False
        HideFloatingLineToolbox()
        RedoShapes.Clear()
        DrawingCanvas.Invalidate()
        UpdateUndoRedoButtons()
        Return True
    End Function

    Private Sub GeometryDialog_KeyDown(sender As Object, e As KeyEventArgs)
        ' The key is marked handled only when a shape was actually deleted. Otherwise Delete
        ' passes through to other controls normally.
        If e.KeyCode = Keys.Delete AndAlso DeleteSelectedShape() Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the line tool icon on both press and release of Ctrl or Shift, so the icon tracks
    ''' the current modifier state.
    ''' </summary>
    Private Sub DrawingCanvas_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.ShiftKey Then
            UpdateLineToolImage()
        End If
    End Sub

    Private Sub DrawingCanvas_KeyUp(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.ShiftKey Then
            UpdateLineToolImage()
        End If
    End Sub

    ''' <summary>
    ''' Reads the live ModifierKeys rather than the event, so the icon is correct even when both
    ''' keys are involved. Ctrl takes precedence over Shift.
    ''' </summary>
    Private Sub UpdateLineToolImage()
        If LineToolButton IsNot Nothing Then
            If (ModifierKeys And Keys.Control) = Keys.Control Then
                LineToolButton.Image = HorizontalIconDisplay
            ElseIf (ModifierKeys And Keys.Shift) = Keys.Shift Then
                LineToolButton.Image = VerticalIconDisplay
            Else
                LineToolButton.Image = LineIconDisplay
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every optional control first and re-adds only the relevant ones. That keeps the flow
    ''' order fixed and avoids duplicates across repeated calls. Circles get handle style, axis
    ''' toggles and angle labels. Every other tool gets curve, handle, head and angle controls.
    ''' </summary>
    Private Sub ConfigureFloatingLineToolboxForSelectedShape()
        If FloatingLineToolbox Is Nothing Then
            Return
        End If

        FloatingLineToolbox.Controls.Remove(LineCurveCombo)
        FloatingLineToolbox.Controls.Remove(HandleStyleCombo)
        FloatingLineToolbox.Controls.Remove(HeadStyleCombo)
        FloatingLineToolbox.Controls.Remove(HeadPlacementCombo)
        FloatingLineToolbox.Controls.Remove(AngleAnnotationCheckBox)
        FloatingLineToolbox.Controls.Remove(CircleHorizontalAxisCheckBox)
        FloatingLineToolbox.Controls.Remove(CircleVerticalAxisCheckBox)
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Circle Then
            FloatingLineToolbox.Controls.Add(HandleStyleCombo)
            FloatingLineToolbox.Controls.Add(CircleHorizontalAxisCheckBox)
            FloatingLineToolbox.Controls.Add(CircleVerticalAxisCheckBox)
            FloatingLineToolbox.Controls.Add(AngleAnnotationCheckBox)
        Else
            FloatingLineToolbox.Controls.Add(LineCurveCombo)
            FloatingLineToolbox.Controls.Add(HandleStyleCombo)
            FloatingLineToolbox.Controls.Add(HeadStyleCombo)
            FloatingLineToolbox.Controls.Add(HeadPlacementCombo)
            FloatingLineToolbox.Controls.Add(AngleAnnotationCheckBox)
        End If
        ' Height is reset after rebuilding so the panel stays a single row whatever the set of
        ' controls.
        FloatingLineToolbox.Height = 42
    End Sub

    Private Sub ShowFloatingLineToolbox()
        If FloatingLineToolbox Is Nothing Then
            Return
        End If
        ' Text shapes never show the toolbox; it is hidden explicitly in case another shape left
        ' it visible.
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Text Then
            FloatingLineToolbox.Visible = False
            Return
        End If
        ' Controls are configured before the panel is shown and placed, so placement uses the
        ' final width.
        ConfigureFloatingLineToolboxForSelectedShape()
        FloatingLineToolbox.Visible = True
        UpdateFloatingLineToolboxLocation()
        FloatingLineToolbox.BringToFront()
    End Sub

    Private Sub HideFloatingLineToolbox()
        If FloatingLineToolbox Is Nothing Then
            Return
        End If
        FloatingLineToolbox.Visible = False
    End Sub

    ''' <summary>
    ''' Tries four positions in order: above, right of, below and left of the selection's bounds. It
    ''' takes the first that fits fully inside the canvas with a 6-pixel margin. Example: toolbox
    ''' 300×42 on an 800×600 canvas gives maxX 494 and maxY 552. A shape with top 30 puts "above" at
    ''' y −30, which is rejected, so "right" is tried next.
    ''' </summary>
    Private Sub UpdateFloatingLineToolboxLocation()
        If FloatingLineToolbox Is Nothing OrElse SelectedShapeValue Is Nothing Then
            Return
        End If
        Dim shapeBounds = GetShapeBoundsForToolbox(SelectedShapeValue)
        Dim gap As Integer = 18
        Dim margin As Integer = 6
        Dim canvasWidth = DrawingCanvas.ClientSize.Width
        Dim canvasHeight = DrawingCanvas.ClientSize.Height
        ' Math.Max keeps the allowed range non-empty when the canvas is smaller than the toolbox.
        ' The range then collapses to the margin.
        Dim maxX = Math.Max(margin, canvasWidth - FloatingLineToolbox.Width - margin)
        Dim maxY = Math.Max(margin, canvasHeight - FloatingLineToolbox.Height - margin)
        Dim candidates(3) As Point
        candidates(0) = New Point(CInt(shapeBounds.Left), CInt(shapeBounds.Top - FloatingLineToolbox.Height - gap))
        candidates(1) = New Point(CInt(shapeBounds.Right + gap), CInt(shapeBounds.Top))
        candidates(2) = New Point(CInt(shapeBounds.Left), CInt(shapeBounds.Bottom + gap))
        candidates(3) = New Point(CInt(shapeBounds.Left - FloatingLineToolbox.Width - gap), CInt(shapeBounds.Top))
        Dim chosen As Point
        Dim found As Boolean = False
        For Each candidate In candidates
            If candidate.X >= margin AndAlso candidate.Y >= margin AndAlso candidate.X <= maxX AndAlso candidate.Y <= maxY Then
                chosen = candidate
                found = True
                Exit For
            End If
        Next
        ' When no side fits, the "above" position is clamped into the canvas, so the panel may
        ' overlap the shape.
        If Not found Then
            Dim fallbackX = CInt(shapeBounds.Left)
            Dim fallbackY = CInt(shapeBounds.Top - FloatingLineToolbox.Height - gap)
            chosen = New Point(Math.Max(margin, Math.Min(maxX, fallbackX)), Math.Max(margin, Math.Min(maxY, fallbackY)))
        End If
        ' Location is assigned only when it changes, which avoids needless relayouts during
        ' repeated mouse updates.
        If FloatingLineToolbox.Location <> chosen Then
            FloatingLineToolbox.Location = chosen
        End If
    End Sub

    ''' <summary>
    ''' Lines and the remaining box-style tools use the union of start, end and all control points,
    ''' so bent lines are fully covered. Circle and square use the square normalisation from their
    ''' two corner points.
    ''' </summary>
    Private Shared Function GetShapeBoundsForToolbox(shape As GeometryShape) As RectangleF
        If shape Is Nothing Then
            Return RectangleF.Empty
        End If
        If shape.Tool = GeometryTool.Text Then
            Return GetTextBounds(shape)
        End If
        If shape.Tool = GeometryTool.Circle OrElse shape.Tool = GeometryTool.Square Then
            Return NormalizedSquareRectangle(shape.StartPoint, shape.EndPoint)
        End If
        Dim left = Math.Min(shape.StartPoint.X, shape.EndPoint.X)
        Dim top = Math.Min(shape.StartPoint.Y, shape.EndPoint.Y)
        Dim right = Math.Max(shape.StartPoint.X, shape.EndPoint.X)
        Dim bottom = Math.Max(shape.StartPoint.Y, shape.EndPoint.Y)
        For Each point In shape.ControlPoints
            left = Math.Min(left, point.X)
            top = Math.Min(top, point.Y)
            right = Math.Max(right, point.X)
            bottom = Math.Max(bottom, point.Y)
        Next
        Return RectangleF.FromLTRB(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' A cancelled or empty input adds nothing. The new shape takes the current colour, stroke
    ''' width and line style from the dialog.
    ''' </summary>
    Private Sub AddTextShapeAt(location As Point)
        Dim textContent = InputBox(GeometryText("EnterTextPrompt", "Enter text:"), GeometryText("AddTextTitle", "Add text"), GeometryText("DefaultText", "Text"))
        If String.IsNullOrEmpty(textContent) Then
            Return
        End If
        ' EndPoint is offset by one pixel so the shape never has zero extent from its two corner
        ' points.
        Dim shape As New GeometryShape() With {
            .Tool = GeometryTool.Text,
            .StartPoint = New PointF(location.X, location.Y),
            .EndPoint = New PointF(location.X + 1.0F, location.Y + 1.0F),
            .StrokeColor = CurrentColorValue,
            .StrokeWidth = CSng(StrokeWidthControl.Value),
            .LineStyle = CurrentLineStyleValue,
            .TextContent = textContent,
            .TextFontSize = 18
        }
        Shapes.Add(shape)
        SelectedShapeValue = shape
        SelectedControlPointIndex = -1
        IsMovingControlPoint = False
        IsMovingShape = False
        RedoShapes.Clear()
        ' Text shapes do not use the floating toolbox, so it is hidden rather than shown for the
        ' new selection.
        HideFloatingLineToolbox()
        DrawingCanvas.Invalidate()
        UpdateUndoRedoButtons()
    End Sub

    Private Sub EditTextShape(shape As GeometryShape)
        If shape Is Nothing OrElse shape.Tool <> GeometryTool.Text Then
            Return
        End If
        Dim textContent = InputBox(GeometryText("EditTextPrompt", "Edit text:"), GeometryText("EditTextTitle", "Edit text"), shape.TextContent)
        ' An empty reply, including Cancel, leaves the old text unchanged rather than blanking it.
        If String.IsNullOrEmpty(textContent) Then
            Return
        End If
        shape.TextContent = textContent
        DrawingCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Inserts a bend into the line under the mouse, at the control point index that matches the
    ''' nearest segment.
    ''' </summary>
    Private Sub AddControlPointAt(location As Point)
        Dim shape = FindShapeAt(location)
        If shape Is Nothing OrElse shape.Tool <> GeometryTool.Line Then
            Return
        End If
        Dim insertIndex = FindNearestLineSegment(shape, location)
        ' The clamp keeps the insert within 0..Count of ControlPoints.
        Dim safeInsertIndex = Math.Max(0, Math.Min(insertIndex, shape.ControlPoints.Count))
        ' Called before inserting into HiddenAngleLabels so that list stays the same length as
        ' ControlPoints and indices keep matching.
        EnsureAngleVisibilityState(shape)
        shape.ControlPoints.Insert(safeInsertIndex, location)
        shape.HiddenAngleLabels.Insert(safeInsertIndex, False)
        shape.SmoothControlPointIndex = safeInsertIndex
        ' With nothing chosen in the curve combo, the line becomes Smooth. Otherwise it takes the
        ' combo's current style.
        shape.CurveStyle = If(LineCurveCombo.SelectedIndex < 0, GeometryCurveStyle.Smooth, GetSelectedCurveStyle())
        SelectedShapeValue = shape
        SelectedControlPointIndex = Math.Max(0, Math.Min(insertIndex, shape.ControlPoints.Count - 1))
        LineCurveCombo.SelectedIndex = shape.CurveStyle
        ShowFloatingLineToolbox()
        DrawingCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Start is tested before the control points and end after them, so when handles overlap the
    ''' start wins and the end loses. Line handles use an 8-pixel radius; the circle handle uses 10.
    ''' </summary>
    Private Function FindControlPointAt(location As Point) As Integer
        If SelectedShapeValue Is Nothing Then
            Return -1
        End If
        If SelectedShapeValue.Tool = GeometryTool.Circle Then
            If Distance(GetCircleHandlePoint(SelectedShapeValue), location) <= 10 Then
                Return -4
            End If
            Return -1
        End If
        If SelectedShapeValue.Tool <> GeometryTool.Line Then
            Return -1
        End If
        If Distance(SelectedShapeValue.StartPoint, location) <= 8 Then
            Return -2
        End If
        For index As Integer = 0 To SelectedShapeValue.ControlPoints.Count - 1
            If Distance(SelectedShapeValue.ControlPoints(index), location) <= 8 Then
                Return index
            End If
        Next
        If Distance(SelectedShapeValue.EndPoint, location) <= 8 Then
            Return -3
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Uses the same −2/−3 codes as FindControlPointAt but a 10-pixel radius, and ignores control
    ''' points.
    ''' </summary>
    Private Shared Function FindEndpointAt(shape As GeometryShape, location As Point) As Integer
        If shape Is Nothing OrElse shape.Tool <> GeometryTool.Line Then
            Return -1
        End If
        If Distance(shape.StartPoint, location) <= 10 Then
            Return -2
        End If
        If Distance(shape.EndPoint, location) <= 10 Then
            Return -3
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Scans from the end of Shapes backwards, so the shape added or moved last takes priority when
    ''' several overlap. Lines hit only within 8 pixels of their polyline; other shapes use area or
    ''' outline tests.
    ''' </summary>
    Private Function FindShapeAt(location As Point) As GeometryShape
        For index As Integer = Shapes.Count - 1 To 0 Step -1
            Dim shape As GeometryShape = Shapes(index)
            If shape.Tool = GeometryTool.Line Then
                If DistanceToLine(shape, location) <= 8 Then
                    Return shape
                End If
            ElseIf IsPointInsideOrNearShape(shape, location) Then
                Return shape
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function IsPointInsideOrNearShape(shape As GeometryShape, location As Point) As Boolean
        If shape Is Nothing Then
            Return False
        End If
        ' Text is handled before the degenerate-size check because its bounds come from the text,
        ' not its one-pixel corner pair.
        If shape.Tool = GeometryTool.Text Then
            Dim textBounds = GetTextBounds(shape)
            textBounds.Inflate(8, 8)
            Return textBounds.Contains(New PointF(location.X, location.Y))
        End If

        Dim bounds = NormalizedRectangle(shape.StartPoint, shape.EndPoint)
        ' Shapes under one pixel wide or tall are never hit, even for tools that use the square
        ' bounds below.
        If bounds.Width < 1 OrElse bounds.Height < 1 Then
            Return False
        End If

        Dim point As New PointF(location.X, location.Y)
        Dim tolerance As Single = 8.0F

        Select Case shape.Tool
            Case GeometryTool.RectangleShape
                Return bounds.Contains(point) OrElse DistanceToPolyline({New PointF(bounds.Left, bounds.Top), New PointF(bounds.Right, bounds.Top), New PointF(bounds.Right, bounds.Bottom), New PointF(bounds.Left, bounds.Bottom), New PointF(bounds.Left, bounds.Top)}, location) <= tolerance
            Case GeometryTool.Circle, GeometryTool.Square
                Dim squareBounds = NormalizedSquareRectangle(shape.StartPoint, shape.EndPoint)
                If shape.Tool = GeometryTool.Square Then
                    Return squareBounds.Contains(point) OrElse DistanceToPolyline({New PointF(squareBounds.Left, squareBounds.Top), New PointF(squareBounds.Right, squareBounds.Top), New PointF(squareBounds.Right, squareBounds.Bottom), New PointF(squareBounds.Left, squareBounds.Bottom), New PointF(squareBounds.Left, squareBounds.Top)}, location) <= tolerance
                Else
                    Dim ellipseCenterX = squareBounds.Left + squareBounds.Width / 2.0F
                    Dim ellipseCenterY = squareBounds.Top + squareBounds.Height / 2.0F
                    Dim ellipseRadiusX = Math.Max(0.5F, squareBounds.Width / 2.0F)
                    Dim ellipseRadiusY = Math.Max(0.5F, squareBounds.Height / 2.0F)
                    Dim normalizedX = (point.X - ellipseCenterX) / ellipseRadiusX
                    Dim normalizedY = (point.Y - ellipseCenterY) / ellipseRadiusY
                    ' The ellipse equation gives 1 on the outline. The tolerance is added in
                    ' normalised units. Example: radius 50 gives a limit of 1 + 8/50 = 1.16, so
                    ' points up to 58 pixels from the centre hit.
                    Return Math.Sqrt(Math.Pow(normalizedX, 2) + Math.Pow(normalizedY, 2)) <= 1.0R + tolerance / Math.Max(1.0F, ellipseRadiusX)
                End If
            Case GeometryTool.Ellipse
                Dim ellipseCenterX = bounds.Left + bounds.Width / 2.0F
                Dim ellipseCenterY = bounds.Top + bounds.Height / 2.0F
                Dim ellipseRadiusX = Math.Max(0.5F, bounds.Width / 2.0F)
                Dim ellipseRadiusY = Math.Max(0.5F, bounds.Height / 2.0F)
                Dim normalizedX = (point.X - ellipseCenterX) / ellipseRadiusX
                Dim normalizedY = (point.Y - ellipseCenterY) / ellipseRadiusY
                ' Dividing by the smaller radius keeps at least 8 pixels of slack along the narrow
                ' axis.
                Return Math.Sqrt(Math.Pow(normalizedX, 2) + Math.Pow(normalizedY, 2)) <= 1.0R + tolerance / Math.Max(1.0F, Math.Min(ellipseRadiusX, ellipseRadiusY))
            Case GeometryTool.Triangle
                ' The last vertex repeats the first so DistanceToPolyline also measures the
                ' closing edge; PointInPolygon ignores that zero-length edge.
                Dim triangle() As PointF = {
                    New PointF(bounds.Left + bounds.Width / 2.0F, bounds.Top),
                    New PointF(bounds.Right, bounds.Bottom),
                    New PointF(bounds.Left, bounds.Bottom),
                    New PointF(bounds.Left + bounds.Width / 2.0F, bounds.Top)
                }
                Return PointInPolygon(point, triangle) OrElse DistanceToPolyline(triangle, location) <= tolerance
            Case GeometryTool.Diamond
                Dim diamond() As PointF = {
                    New PointF(bounds.Left + bounds.Width / 2.0F, bounds.Top),
                    New PointF(bounds.Right, bounds.Top + bounds.Height / 2.0F),
                    New PointF(bounds.Left + bounds.Width / 2.0F, bounds.Bottom),
                    New PointF(bounds.Left, bounds.Top + bounds.Height / 2.0F),
                    New PointF(bounds.Left + bounds.Width / 2.0F, bounds.Top)
                }
                Return PointInPolygon(point, diamond) OrElse DistanceToPolyline(diamond, location) <= tolerance
            Case Else
                Return bounds.Contains(point)
        End Select
    End Function

    ''' <summary>
    ''' Even-odd ray casting: each edge crossing the horizontal line through the point, to its
    ''' right, flips the result. The straddle test ensures the two Y values differ, so the division
    ''' is never by zero.
    ''' </summary>
    Private Shared Function PointInPolygon(point As PointF, polygon() As PointF) As Boolean
        If polygon Is Nothing OrElse polygon.Length < 3 Then
            Return False
        End If
        Dim inside As Boolean = False
        Dim previousIndex As Integer = polygon.Length - 1
        For index As Integer = 0 To polygon.Length - 1
            Dim current = polygon(index)
            Dim previous = polygon(previousIndex)
            If (current.Y > point.Y) <> (previous.Y > point.Y) Then
                Dim intersectionX = (previous.X - current.X) * (point.Y - current.Y) / (previous.Y - current.Y) + current.X
                If point.X < intersectionX Then
                    inside = Not inside
                End If
            End If
            previousIndex = index
        Next
        Return inside
    End Function

    ''' <summary>
    ''' With fewer than two points it returns Double.MaxValue, which fails any tolerance test.
    ''' </summary>
    Private Shared Function DistanceToPolyline(points() As PointF, location As Point) As Double
        If points Is Nothing OrElse points.Length < 2 Then
            Return Double.MaxValue
        End If
        Dim result = Double.MaxValue
        For index As Integer = 0 To points.Length - 2
            result = Math.Min(result, DistanceToSegment(points(index), points(index + 1), location))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Segment k joins points k and k+1 of start, control points, end. Inserting a control point at
    ''' index k therefore lands between them. Example: with two control points, segment 2 (last
    ''' control point → end) inserts at 2, an append. A strict "&lt;" keeps the earlier segment on
    ''' ties.
    ''' </summary>
    Private Function FindNearestLineSegment(shape As GeometryShape, location As Point) As Integer
        Dim points As New List(Of PointF) From {shape.StartPoint}
        points.AddRange(shape.ControlPoints)
        points.Add(shape.EndPoint)
        Dim bestIndex = 0
        Dim bestDistance = Double.MaxValue
        For index As Integer = 0 To points.Count - 2
            Dim currentDistance = DistanceToSegment(points(index), points(index + 1), location)
            If currentDistance < bestDistance Then
                bestDistance = currentDistance
                bestIndex = index
            End If
        Next
        Return bestIndex
    End Function

    ''' <summary>
    ''' Same polyline as FindNearestLineSegment but returns the minimum distance instead of the
    ''' segment index. A line with no control points is measured as one straight segment.
    ''' </summary>
    Private Shared Function DistanceToLine(shape As GeometryShape, location As Point) As Double
        Dim points As New List(Of PointF) From {shape.StartPoint}
        points.AddRange(shape.ControlPoints)
        points.Add(shape.EndPoint)
        Dim result = Double.MaxValue
        For index As Integer = 0 To points.Count - 2
            result = Math.Min(result, DistanceToSegment(points(index), points(index + 1), location))
        Next
        Return result
    End Function

End Class
