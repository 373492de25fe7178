' Turns the shared _currentLayout into SVG markup appended to a caller's StringBuilder: concentric
' page-border rectangles, a screen-only writing-margin guide, user frames and user shapes, all in
' millimetre coordinates written with the invariant culture. Frame and shape collections are
' copied and sorted by ZIndex, then by Id ignoring case, so later entries paint on top and equal
' ZIndex values still give a fixed order. Shapes are drawn in three passes: ordinary shapes,
' bubble-correction markers and answer-map markers. Before a correction marker is drawn, its
' geometry is refreshed from its source bubble. Drawn elements use pointer-events none.
' Interaction goes to separate, nearly transparent screen-only hit elements that point back to
' their object through data-owner-id.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text

Partial Public NotInheritable Class OMRPageSurface
    ' Current template layout rendering helper.
    ' Culture helper.

    Private Function GetAnswerSheetPageBorderSettings() As QuestionPaperPageBorderSettings
        ' Build a QuestionPaperPageBorderSettings from page layout so preview and live runtime share the exact same rendering/export logic.
        Dim settings As New QuestionPaperPageBorderSettings()
        ' With no layout or no page entry, the defaults of a new settings object are returned, so
        ' callers never receive Nothing from this function.
        If _currentLayout Is Nothing OrElse _currentLayout.Page Is Nothing Then
            Return settings
        End If

        ' Values are copied exactly as stored; the SVG emitters below clamp negative distances,
        ' gaps and line widths themselves.
        Dim pageLayout As OMRPageLayoutItem = _currentLayout.Page
        settings.Style = pageLayout.PageBorderStyle
        settings.ColorArgb = pageLayout.PageBorderColorArgb
        settings.LineThicknessMm = pageLayout.PageBorderLineThicknessMm
        settings.BorderGapMm = pageLayout.PageBorderGapMm
        settings.DistanceFromPageEdgeMm = pageLayout.PageBorderDistanceFromPageEdgeMm
        settings.ContentPaddingMm = pageLayout.PageBorderContentPaddingMm
        settings.TopMarginMm = pageLayout.WritingMarginTopMm
        settings.RightMarginMm = pageLayout.WritingMarginRightMm
        settings.BottomMarginMm = pageLayout.WritingMarginBottomMm
        settings.LeftMarginMm = pageLayout.WritingMarginLeftMm
        Return settings
    End Function

    ' Appends answer sheet page border svg.
    Private Sub AppendAnswerSheetPageBorderSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' Nothing is emitted when the settings report the border as not visible or give no line
        ' widths.
        Dim borderSettings As QuestionPaperPageBorderSettings = GetAnswerSheetPageBorderSettings()
        If borderSettings Is Nothing OrElse Not borderSettings.IsVisible Then
            Return
        End If

        Dim lineWidths As IReadOnlyList(Of Double) = borderSettings.GetLineWidthsMm()
        If lineWidths Is Nothing OrElse lineWidths.Count = 0 Then
            Return
        End If

        ' Only Dotted and Dashed get a dash attribute; every other style leaves it empty, which
        ' gives solid strokes.
        Dim dashAttribute As String = String.Empty
        If borderSettings.Style = QuestionPaperPageBorderStyle.Dotted Then
            dashAttribute = BuildLineDashAttribute(OMRLineStyle.Dot)
        ElseIf borderSettings.Style = QuestionPaperPageBorderStyle.Dashed Then
            dashAttribute = BuildLineDashAttribute(OMRLineStyle.Dash)
        End If

        Dim strokeColor As String = ColorToCss(borderSettings.ColorArgb)
        ' A negative distance is treated as 0, so the outermost line never starts outside the
        ' page.
        Dim currentOffsetMm As Double = Math.Max(0.0R, borderSettings.DistanceFromPageEdgeMm)

        ' Lines are drawn outermost first. SVG centres a stroke on the rectangle edge, so half the
        ' line width is added to the inset to put the outer edge of the stroke exactly at
        ' currentOffsetMm. Example: widths {0.5, 0.3}, distance 5, gap 1. The first rect has inset
        ' 5.25 and the offset then becomes 5.5 + 1 = 6.5. The second has inset 6.5 + 0.15 = 6.65.
        For borderIndex As Integer = 0 To lineWidths.Count - 1
            ' A zero or negative width is raised to 0.05, so the line is still drawn and still
            ' pushes the next line inward.
            Dim lineWidthMm As Double = Math.Max(0.05R, lineWidths(borderIndex))
            Dim inset As Double = currentOffsetMm + lineWidthMm / 2.0R
            ' The 0.1 floor keeps width and height positive even when the insets exceed half the
            ' page.
            Dim width As Double = Math.Max(0.1R, A4WidthMillimeters - inset * 2.0R)
            Dim height As Double = Math.Max(0.1R, A4HeightMillimeters - inset * 2.0R)

            html.AppendLine(String.Format(InvariantCulture, "<rect data-answer-sheet-page-border=""true"" x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""none"" stroke=""{4}"" stroke-width=""{5}""{6} pointer-events=""none""/>", FormatNumber(inset), FormatNumber(inset), FormatNumber(width), FormatNumber(height), strokeColor, FormatNumber(lineWidthMm), dashAttribute))

            currentOffsetMm += lineWidthMm
            ' The gap is added only between lines, never after the innermost one.
            If borderIndex < lineWidths.Count - 1 Then
                currentOffsetMm += Math.Max(0.0R, borderSettings.BorderGapMm)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws one thin grey dashed rectangle around the writing area. It is tagged screen-only and
    ''' does not take pointer events.
    ''' </summary>
    Private Sub AppendAnswerSheetWritingMarginGuideSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' The inset list is read in the order top, right, bottom, left; a list with fewer than
        ' four entries means no guide is drawn.
        Dim sideInsets As IReadOnlyList(Of Double) = GetAnswerSheetPageBorderSettings().GetContentInsetSidesMm()
        If sideInsets Is Nothing OrElse sideInsets.Count < 4 Then
            Return
        End If

        Dim topMarginMm As Double = Math.Max(0.0R, sideInsets(0))
        Dim rightMarginMm As Double = Math.Max(0.0R, sideInsets(1))
        Dim bottomMarginMm As Double = Math.Max(0.0R, sideInsets(2))
        Dim leftMarginMm As Double = Math.Max(0.0R, sideInsets(3))
        ' Example: a left inset of 20 and a right inset of 15 give x = 20 and width = A4 width
        ' minus 35. The 0.1 floor keeps the rectangle valid when the margins overlap.
        Dim guideWidth As Double = Math.Max(0.1R, A4WidthMillimeters - leftMarginMm - rightMarginMm)
        Dim guideHeight As Double = Math.Max(0.1R, A4HeightMillimeters - topMarginMm - bottomMarginMm)

        html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-answer-sheet-writing-margin-guide=""true"" x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""none"" stroke=""#b8b8b8"" stroke-width=""0.22"" stroke-dasharray=""1.6 1.6"" pointer-events=""none""/>", FormatNumber(leftMarginMm), FormatNumber(topMarginMm), FormatNumber(guideWidth), FormatNumber(guideHeight)))
    End Sub

    ''' <summary>
    ''' Emits every visible frame in paint order, handing each one to AppendPersistentFrameSvg.
    ''' </summary>
    Private Sub AppendPersistentFramesSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        If _currentLayout Is Nothing OrElse _currentLayout.Frames Is Nothing OrElse _currentLayout.Frames.Count = 0 Then
            Return
        End If

        ' Sorting a copy leaves the layout's own list order untouched.
        Dim sortedFrames As New List(Of OMRFrameLayoutItem)(_currentLayout.Frames)
        sortedFrames.Sort(Function(leftItem, rightItem)
                              ' Null entries sort first and compare equal to each other, so they
                              ' never reach the ZIndex comparison; the loop below skips them. A
                              ' ZIndex tie falls back to an ordinal, case-insensitive Id compare.
                              If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                  Return 0
                              End If
                              If leftItem Is Nothing Then
                                  Return -1
                              End If
                              If rightItem Is Nothing Then
                                  Return 1
                              End If
                              Dim compareResult As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                              If compareResult <> 0 Then
                                  Return compareResult
                              End If
                              Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                          End Function)

        For Each frameItem In sortedFrames
            If frameItem Is Nothing OrElse Not frameItem.IsVisible Then
                Continue For
            End If

            ' frameItem is known to be non-null here; AppendPersistentFrameSvg does not check it
            ' itself.
            AppendPersistentFrameSvg(html, frameItem)
        Next
    End Sub

    ''' <summary>
    ''' Draws a frame as one or more stacked rectangles that step inward by a shared gap. For
    ''' unlocked frames it then adds an invisible, wide hit outline on the outer edge.
    ''' </summary>
    Private Sub AppendPersistentFrameSvg(html As StringBuilder, frameItem As OMRFrameLayoutItem)
        ' The Id is HTML-encoded once and reused in every attribute that names this frame or
        ' points back to it.
        Dim encodedId As String = System.Net.WebUtility.HtmlEncode(frameItem.Id)
        Dim strokeColor As String = ColorToCss(frameItem.BorderColorArgb)
        ' Opacity is stored as 0 to 100 and is clamped and scaled to 0 to 1: 150 becomes 1 and -10
        ' becomes 0.
        Dim opacity As Double = Math.Max(0.0R, Math.Min(100.0R, frameItem.Opacity)) / 100.0R
        Dim dashAttribute As String = BuildLineDashAttribute(frameItem.BorderStyle)
        ' The corner radius is capped at half the shorter side, so a 40×20 frame with radius 15
        ' uses 10.
        Dim cornerRadius As Double = Math.Max(0.0R, Math.Min(Math.Min(frameItem.WidthMm, frameItem.HeightMm) / 2.0R, frameItem.CornerRadiusMm))
        Dim borderWidthMultipliers As Double() = GetFrameBorderWidthMultipliers(frameItem.BorderType)
        Dim lineCount As Integer = Math.Max(1, borderWidthMultipliers.Length)
        ' centerLineInset is the largest inward step that still leaves 0.1 mm of the shorter side,
        ' and the gap is limited so the innermost line stops there. Example: a 40×20 Triple frame
        ' with gap 2 gives centerLineInset 9.95 and gap min(2, 4.975) = 2, so lines sit at insets
        ' 0, 2 and 4. A gap of 8 would be capped at 4.975.
        Dim centerLineInset As Double = Math.Max(0.0R, (Math.Min(frameItem.WidthMm, frameItem.HeightMm) - 0.1R) / 2.0R)
        Dim lineGap As Double = 0.0R
        Dim borderTypeName As String = frameItem.BorderType.ToString()

        If lineCount > 1 Then
            lineGap = Math.Max(0.0R, Math.Min(frameItem.DoubleBorderGapMm, centerLineInset / (lineCount - 1)))
        End If

        For lineIndex As Integer = 0 To lineCount - 1
            ' Each line's rectangle shrinks by twice its inset, and its radius drops by the inset
            ' so inner corners follow the outer ones. Radius 5 with gap 2 gives radii 5, 3 and 1.
            Dim lineInset As Double = lineGap * lineIndex
            Dim left As Double = frameItem.LeftMm + lineInset
            Dim top As Double = frameItem.TopMm + lineInset
            Dim width As Double = Math.Max(0.1R, frameItem.WidthMm - lineInset * 2.0R)
            Dim height As Double = Math.Max(0.1R, frameItem.HeightMm - lineInset * 2.0R)
            Dim lineCornerRadius As Double = Math.Max(0.0R, Math.Min(Math.Min(width, height) / 2.0R, cornerRadius - lineInset))
            ' Multipliers below 1 are raised to 1 and then scale BorderWidthMm, so 0.4 × 3 = 1.2.
            ' The 0.01 floor keeps a zero-width border drawable.
            Dim lineWidthMultiplier As Double = Math.Max(1.0R, borderWidthMultipliers(lineIndex))
            Dim borderWidth As Double = Math.Max(0.01R, frameItem.BorderWidthMm * lineWidthMultiplier)

            ' Only the outermost line carries data-runtime-object and the frame metadata (border
            ' type, gap, line count, lock state). Inner lines are tagged data-runtime-frame-inner
            ' with their index and owner id.
            If lineIndex = 0 Then
                html.AppendLine(String.Format(InvariantCulture, "<rect data-runtime-object=""frame"" data-object-id=""{0}"" data-locked=""{12}"" data-border-type=""{10}"" data-double-gap=""{11}"" data-frame-line-count=""{13}"" data-frame-width-multiplier=""{14}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" rx=""{5}"" ry=""{5}"" fill=""none"" stroke=""{6}"" stroke-width=""{7}"" stroke-opacity=""{8}""{9} pointer-events=""none""/>", encodedId, FormatNumber(left), FormatNumber(top), FormatNumber(width), FormatNumber(height), FormatNumber(lineCornerRadius), strokeColor, FormatNumber(borderWidth), FormatNumber(opacity), dashAttribute, System.Net.WebUtility.HtmlEncode(borderTypeName), FormatNumber(lineGap), If(frameItem.IsLocked, "true", "false"), lineCount.ToString(InvariantCulture), FormatNumber(lineWidthMultiplier)))
            Else
                html.AppendLine(String.Format(InvariantCulture, "<rect data-runtime-frame-inner=""true"" data-owner-id=""{0}"" data-frame-inset-multiplier=""{10}"" data-frame-width-multiplier=""{11}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" rx=""{5}"" ry=""{5}"" fill=""none"" stroke=""{6}"" stroke-width=""{7}"" stroke-opacity=""{8}""{9} pointer-events=""none""/>", encodedId, FormatNumber(left), FormatNumber(top), FormatNumber(width), FormatNumber(height), FormatNumber(lineCornerRadius), strokeColor, FormatNumber(borderWidth), FormatNumber(opacity), dashAttribute, lineIndex.ToString(InvariantCulture), FormatNumber(lineWidthMultiplier)))
            End If
        Next

        ' Locked frames get no hit element. The hit rect uses the outer box and the unreduced
        ' corner radius. pointer-events stroke makes only the outline respond, and
        ' non-scaling-stroke keeps the 12-unit band the same screen width at any zoom.
        If Not frameItem.IsLocked Then
            html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-runtime-hit=""frame"" data-owner-id=""{0}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" rx=""{5}"" ry=""{5}"" fill=""none"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""12"" vector-effect=""non-scaling-stroke"" pointer-events=""stroke""/>", encodedId, FormatNumber(frameItem.LeftMm), FormatNumber(frameItem.TopMm), FormatNumber(frameItem.WidthMm), FormatNumber(frameItem.HeightMm), FormatNumber(cornerRadius)))
        End If
    End Sub

    ' Translates the sheet designer frame border type into the stacked line weights used by print, export, and previews.
    Private Shared Function GetFrameBorderWidthMultipliers(borderType As OMRFrameBorderType) As Double()
        ' Return one width multiplier per stacked line so all runtime frame renderers can draw the same selectable single, double, and triple presets.
        Select Case borderType
            ' Entries run from outermost to innermost because index 0 is drawn at inset 0. For
            ' example, DoubleThinThick gives a thin outer line and an inner line three times as
            ' thick. Case Else covers single and unlisted types with one line.
            Case OMRFrameBorderType.Double
                Return {1.0R, 1.0R}
            Case OMRFrameBorderType.Triple
                Return {1.0R, 1.0R, 1.0R}
            Case OMRFrameBorderType.DoubleThinThick
                Return {1.0R, 3.0R}
            Case OMRFrameBorderType.DoubleThickThin
                Return {3.0R, 1.0R}
            Case OMRFrameBorderType.TripleThinThinThick
                Return {1.0R, 1.0R, 3.0R}
            Case OMRFrameBorderType.TripleThinThickThin
                Return {1.0R, 3.0R, 1.0R}
            Case OMRFrameBorderType.TripleThinThickThick
                Return {1.0R, 3.0R, 3.0R}
            Case OMRFrameBorderType.TripleThickThinThin
                Return {3.0R, 1.0R, 1.0R}
            Case OMRFrameBorderType.TripleThickThinThick
                Return {3.0R, 1.0R, 3.0R}
            Case OMRFrameBorderType.TripleThickThickThin
                Return {3.0R, 3.0R, 1.0R}
            Case Else
                Return {1.0R}
        End Select
    End Function

    ''' <summary>
    ''' Emits ordinary user shapes in paint order; answer-map markers and bubble-correction markers
    ''' are left to their own passes.
    ''' </summary>
    Private Sub AppendPersistentShapesSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        If _currentLayout Is Nothing OrElse _currentLayout.Shapes Is Nothing OrElse _currentLayout.Shapes.Count = 0 Then
            Return
        End If

        Dim sortedShapes As New List(Of OMRShapeLayoutItem)(_currentLayout.Shapes)
        sortedShapes.Sort(Function(leftItem, rightItem)
                              If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                  Return 0
                              End If
                              If leftItem Is Nothing Then
                                  Return -1
                              End If
                              If rightItem Is Nothing Then
                                  Return 1
                              End If
                              Dim compareResult As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                              If compareResult <> 0 Then
                                  Return compareResult
                              End If
                              Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                          End Function)

        For Each shapeItem In sortedShapes
            ' Any non-blank BubbleCorrectionSourceBubbleId marks the shape as a correction marker
            ' and excludes it here, even when the named bubble cannot be found.
            If shapeItem Is Nothing OrElse Not shapeItem.IsVisible OrElse shapeItem.IsAnswerMapMarker OrElse Not String.IsNullOrWhiteSpace(shapeItem.BubbleCorrectionSourceBubbleId) Then
                Continue For
            End If

            AppendPersistentShapeSvg(html, shapeItem, False)
        Next
    End Sub

    ''' <summary>
    ''' Copies the geometry of the bubble named by BubbleCorrectionSourceBubbleId onto the marker
    ''' shape in place, so the marker's stored position and size follow the bubble.
    ''' </summary>
    Private Sub SynchronizePersistentBubbleCorrectionMarkerGeometry(markerItem As OMRShapeLayoutItem)
        ' The source bubble remains the single truth. The marker is only a non-clickable projection of the same shape object.
        If markerItem Is Nothing OrElse String.IsNullOrWhiteSpace(markerItem.BubbleCorrectionSourceBubbleId) OrElse _currentLayout Is Nothing OrElse _currentLayout.BubbleGrids Is Nothing Then
            Return
        End If

        ' Grids are searched in layout order. The first grid that holds the bubble decides the
        ' result, and the method returns there whether or not the geometry was usable, so later
        ' grids are not consulted.
        For Each bubbleGridItem In _currentLayout.BubbleGrids
            If bubbleGridItem Is Nothing Then
                Continue For
            End If

            Dim sourceBubbleItem As OMRBubbleLayoutItem = FindBubbleObjectById(bubbleGridItem, markerItem.BubbleCorrectionSourceBubbleId)
            If sourceBubbleItem Is Nothing Then
                Continue For
            End If

            ' Abs turns a negative size positive. A NaN, infinite or zero size leaves the marker
            ' unchanged.
            Dim width As Double = Math.Abs(sourceBubbleItem.WidthMm)
            Dim height As Double = Math.Abs(sourceBubbleItem.HeightMm)
            If Double.IsNaN(width) OrElse Double.IsInfinity(width) OrElse width <= 0.0R OrElse
               Double.IsNaN(height) OrElse Double.IsInfinity(height) OrElse height <= 0.0R Then
                Return
            End If

            Dim left As Double = sourceBubbleItem.LeftMm
            Dim top As Double = sourceBubbleItem.TopMm
            ' A non-finite edge is rebuilt from the centre: CenterXMm 50 with width 4 gives left
            ' 48. Nothing is written to the marker until both edges are resolved, so a failed
            ' check never leaves it half-updated.
            If Double.IsNaN(left) OrElse Double.IsInfinity(left) Then
                If Double.IsNaN(sourceBubbleItem.CenterXMm) OrElse Double.IsInfinity(sourceBubbleItem.CenterXMm) Then
                    Return
                End If
                left = sourceBubbleItem.CenterXMm - width / 2.0R
            End If
            If Double.IsNaN(top) OrElse Double.IsInfinity(top) Then
                If Double.IsNaN(sourceBubbleItem.CenterYMm) OrElse Double.IsInfinity(sourceBubbleItem.CenterYMm) Then
                    Return
                End If
                top = sourceBubbleItem.CenterYMm - height / 2.0R
            End If

            markerItem.LeftMm = left
            markerItem.TopMm = top
            markerItem.WidthMm = width
            markerItem.HeightMm = height
            ' Half the shorter side makes the corners fully round; a 4×3 bubble gives radius 1.5.
            markerItem.CornerRadiusMm = Math.Min(width, height) / 2.0R
            Return
        Next
    End Sub

    ''' <summary>
    ''' Emits screen-only projections for every visible shape that has a source bubble id,
    ''' refreshing each marker's geometry just before it is drawn.
    ''' </summary>
    Private Sub AppendPersistentBubbleCorrectionMarkersSvg(html As StringBuilder)
        ' Correction markers are temporary visual projections of existing bubbles. They are emitted separately from user shapes so they can never become shape selection overlays.
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        ' The shape list is checked before the hierarchy rebuild, so an empty layout skips the
        ' rebuild entirely.
        If _currentLayout Is Nothing OrElse _currentLayout.Shapes Is Nothing OrElse _currentLayout.Shapes.Count = 0 Then
            Return
        End If

        ' Projection markers inherit their parent bubble grid at runtime. Rebuild the bubble hierarchy before exporting marker geometry.
        RebuildPersistentBubbleObjectHierarchy()

        Dim sortedShapes As New List(Of OMRShapeLayoutItem)(_currentLayout.Shapes)
        sortedShapes.Sort(Function(leftItem, rightItem)
                              If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                  Return 0
                              End If
                              If leftItem Is Nothing Then
                                  Return -1
                              End If
                              If rightItem Is Nothing Then
                                  Return 1
                              End If
                              Dim compareResult As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                              If compareResult <> 0 Then
                                  Return compareResult
                              End If
                              Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                          End Function)

        For Each markerItem In sortedShapes
            If markerItem Is Nothing OrElse Not markerItem.IsVisible OrElse String.IsNullOrWhiteSpace(markerItem.BubbleCorrectionSourceBubbleId) Then
                Continue For
            End If

            ' Refresh marker geometry immediately before every projection.
            SynchronizePersistentBubbleCorrectionMarkerGeometry(markerItem)
            ' Passing True draws only the visual ellipse, which has no hit element and uses the
            ' plain screen-only class, whatever the shape's own type.
            AppendPersistentShapeSvg(html, markerItem, True)
        Next
    End Sub

    ''' <summary>
    ''' Emits the visible answer-map markers in paint order; each one gets a hit ellipse followed by
    ''' its visual ellipse.
    ''' </summary>
    Private Sub AppendPersistentAnswerMapMarkersSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        If _currentLayout Is Nothing OrElse _currentLayout.Shapes Is Nothing OrElse _currentLayout.Shapes.Count = 0 Then
            Return
        End If

        Dim sortedShapes As New List(Of OMRShapeLayoutItem)(_currentLayout.Shapes)
        sortedShapes.Sort(Function(leftItem, rightItem)
                              If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                  Return 0
                              End If
                              If leftItem Is Nothing Then
                                  Return -1
                              End If
                              If rightItem Is Nothing Then
                                  Return 1
                              End If
                              Dim compareResult As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                              If compareResult <> 0 Then
                                  Return compareResult
                              End If
                              Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                          End Function)

        For Each shapeItem In sortedShapes
            If shapeItem Is Nothing OrElse Not shapeItem.IsVisible OrElse Not shapeItem.IsAnswerMapMarker Then
                Continue For
            End If

            AppendPersistentShapeSvg(html, shapeItem, False)
        Next
    End Sub

    ''' <summary>
    ''' Answer-map markers render as a hit ellipse followed by a visual ellipse. Screen-only
    ''' projections render only the visual ellipse. Every other shape renders by its ShapeType,
    ''' with a hit overlay only when unlocked.
    ''' </summary>
    Private Sub AppendPersistentShapeSvg(html As StringBuilder, shapeItem As OMRShapeLayoutItem, Optional renderAsScreenOnlyMarker As Boolean = False)
        ' The encoded Id is shared by the visual element and its hit element, which is how the hit
        ' element's data-owner-id matches data-object-id.
        Dim encodedId As String = System.Net.WebUtility.HtmlEncode(shapeItem.Id)

        ' The marker branch ignores ShapeType, BorderEnabled, FillEnabled and BorderStyle and
        ' always draws an ellipse inscribed in the box. Example: left 10, top 20, size 6×4 gives
        ' cx 13, cy 22, rx 3, ry 2. Sizes below 0.1 are raised to 0.1 before the centre is
        ' computed.
        If shapeItem.IsAnswerMapMarker OrElse renderAsScreenOnlyMarker Then
            Dim markerWidth As Double = Math.Max(0.1R, shapeItem.WidthMm)
            Dim markerHeight As Double = Math.Max(0.1R, shapeItem.HeightMm)
            Dim markerCenterX As Double = shapeItem.LeftMm + markerWidth / 2.0R
            Dim markerCenterY As Double = shapeItem.TopMm + markerHeight / 2.0R
            Dim markerRadiusX As Double = markerWidth / 2.0R
            Dim markerRadiusY As Double = markerHeight / 2.0R
            Dim markerFill As String = ColorToCss(shapeItem.FillColorArgb)
            Dim markerStroke As String = ColorToCss(shapeItem.BorderColorArgb)
            Dim markerOpacity As Double = Math.Max(0.0R, Math.Min(100.0R, shapeItem.Opacity)) / 100.0R
            Dim markerLocked As String = If(shapeItem.IsLocked, "true", "false")
            ' Answer-map classes and data flags are added only for real answer-map markers. A
            ' correction projection gets just screen-only, so lookups keyed on those classes or
            ' flags skip it.
            Dim markerHitClass As String = If(shapeItem.IsAnswerMapMarker, "screen-only omr-answer-map-hit", "screen-only")
            Dim markerHitData As String = If(shapeItem.IsAnswerMapMarker, " data-answer-map-hit=""true""", String.Empty)
            Dim markerVisualClass As String = If(shapeItem.IsAnswerMapMarker, "screen-only omr-answer-map-marker", "screen-only")
            Dim markerVisualData As String = If(shapeItem.IsAnswerMapMarker, " data-answer-map-marker=""true""", String.Empty)

            ' Only the transparent ellipse remains clickable. The second visual projection is non-hit-testable.
            If Not renderAsScreenOnlyMarker Then
                ' The hit ellipse is written before the visual one, so the visual paints over it.
                ' With pointer-events all, the whole interior is clickable, and this happens
                ' whether or not the marker is locked.
                html.AppendLine(String.Format(InvariantCulture, "<ellipse class=""{0}"" data-runtime-hit=""shape""{1} data-owner-id=""{2}"" cx=""{3}"" cy=""{4}"" rx=""{5}"" ry=""{6}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""12"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>", markerHitClass, markerHitData, encodedId, FormatNumber(markerCenterX), FormatNumber(markerCenterY), FormatNumber(markerRadiusX), FormatNumber(markerRadiusY)))
            End If
            ' One opacity value drives both fill and stroke opacity. data-shape-type is always
            ' Circle here, and the data-left, data-top, data-width and data-height attributes
            ' record the box after the 0.1 floor.
            html.AppendLine(String.Format(InvariantCulture, "<ellipse class=""{0}"" data-runtime-object=""shape""{1} data-object-id=""{2}"" data-locked=""{3}"" data-shape-type=""Circle"" data-left=""{4}"" data-top=""{5}"" data-width=""{6}"" data-height=""{7}"" cx=""{8}"" cy=""{9}"" rx=""{10}"" ry=""{11}"" fill=""{12}"" fill-opacity=""{13}"" stroke=""{14}"" stroke-width=""{15}"" stroke-opacity=""{13}"" pointer-events=""none""/>", markerVisualClass, markerVisualData, encodedId, markerLocked, FormatNumber(shapeItem.LeftMm), FormatNumber(shapeItem.TopMm), FormatNumber(markerWidth), FormatNumber(markerHeight), FormatNumber(markerCenterX), FormatNumber(markerCenterY), FormatNumber(markerRadiusX), FormatNumber(markerRadiusY), markerFill, FormatNumber(markerOpacity), markerStroke, FormatNumber(shapeItem.BorderWidthMm)))
            Return
        End If

        ' A disabled border gives stroke none and drops the dash attribute; a disabled fill gives
        ' fill none. Colours are converted either way.
        Dim borderStroke As String = ColorToCss(shapeItem.BorderColorArgb)
        Dim stroke As String = If(shapeItem.BorderEnabled, borderStroke, "none")
        Dim fill As String = ColorToCss(shapeItem.FillColorArgb)
        Dim opacity As Double = Math.Max(0.0R, Math.Min(100.0R, shapeItem.Opacity)) / 100.0R
        Dim strokeDashAttribute As String = If(shapeItem.BorderEnabled, BuildLineDashAttribute(shapeItem.BorderStyle), String.Empty)
        Dim backgroundFill As String = If(shapeItem.FillEnabled, fill, "none")
        Dim shapeWidth As Double = shapeItem.WidthMm
        Dim shapeHeight As Double = shapeItem.HeightMm
        ' Square and Circle use the shorter side for both dimensions, anchored at the stored
        ' top-left corner: 30×20 becomes 20×20 at the same left and top, not centred.
        If shapeItem.ShapeType = OMRShapeType.Square OrElse shapeItem.ShapeType = OMRShapeType.Circle Then
            shapeWidth = Math.Max(0.1R, Math.Min(shapeItem.WidthMm, shapeItem.HeightMm))
            shapeHeight = shapeWidth
        End If
        Dim dataShapeType As String = shapeItem.ShapeType.ToString()

        Select Case shapeItem.ShapeType
            Case OMRShapeType.Ellipse, OMRShapeType.Circle
                ' The ellipse is inscribed in the (possibly squared) box, so its centre sits half
                ' a width and half a height from the top-left corner.
                Dim centerX As Double = shapeItem.LeftMm + shapeWidth / 2.0R
                Dim centerY As Double = shapeItem.TopMm + shapeHeight / 2.0R
                Dim radiusX As Double = shapeWidth / 2.0R
                Dim radiusY As Double = shapeHeight / 2.0R
                html.AppendLine(String.Format(InvariantCulture, "<ellipse data-runtime-object=""shape"" data-object-id=""{0}"" data-locked=""{15}"" data-shape-type=""{10}"" data-left=""{1}"" data-top=""{2}"" data-width=""{3}"" data-height=""{4}"" cx=""{5}"" cy=""{6}"" rx=""{7}"" ry=""{8}"" fill=""{9}"" fill-opacity=""{11}"" stroke=""{12}"" stroke-width=""{13}"" stroke-opacity=""{11}""{14} pointer-events=""none""/>", encodedId, FormatNumber(shapeItem.LeftMm), FormatNumber(shapeItem.TopMm), FormatNumber(shapeWidth), FormatNumber(shapeHeight), FormatNumber(centerX), FormatNumber(centerY), FormatNumber(radiusX), FormatNumber(radiusY), backgroundFill, dataShapeType, FormatNumber(opacity), stroke, FormatNumber(shapeItem.BorderWidthMm), strokeDashAttribute, If(shapeItem.IsLocked, "true", "false")))
                If Not shapeItem.IsLocked Then
                    html.AppendLine(String.Format(InvariantCulture, "<ellipse class=""screen-only"" data-runtime-hit=""shape"" data-owner-id=""{0}"" cx=""{1}"" cy=""{2}"" rx=""{3}"" ry=""{4}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""12"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>", encodedId, FormatNumber(centerX), FormatNumber(centerY), FormatNumber(radiusX), FormatNumber(radiusY)))
                End If
            Case OMRShapeType.Polygon
                ' The side count is clamped to 3 through 12, so 2 gives a triangle and 20 gives
                ' twelve sides. The clamped count is what data-polygon-sides records.
                Dim generatedPolygonSideCount As Integer = Math.Max(3, Math.Min(12, shapeItem.PolygonSides))
                ' The points string is built once and reused for the hit polygon, so the visible
                ' outline and the clickable area match exactly.
                Dim generatedPolygonPoints As String = BuildRegularPolygonPoints(shapeItem.LeftMm, shapeItem.TopMm, shapeWidth, shapeHeight, generatedPolygonSideCount)
                html.AppendLine(String.Format(InvariantCulture, "<polygon data-runtime-object=""shape"" data-object-id=""{0}"" data-locked=""{10}"" data-shape-type=""{7}"" data-polygon-sides=""{8}"" data-left=""{1}"" data-top=""{2}"" data-width=""{3}"" data-height=""{4}"" points=""{5}"" fill=""{6}"" fill-opacity=""{9}"" stroke=""{11}"" stroke-width=""{12}"" stroke-opacity=""{9}""{13} pointer-events=""none""/>", encodedId, FormatNumber(shapeItem.LeftMm), FormatNumber(shapeItem.TopMm), FormatNumber(shapeWidth), FormatNumber(shapeHeight), generatedPolygonPoints, backgroundFill, dataShapeType, generatedPolygonSideCount.ToString(InvariantCulture), FormatNumber(opacity), If(shapeItem.IsLocked, "true", "false"), stroke, FormatNumber(shapeItem.BorderWidthMm), strokeDashAttribute))
                If Not shapeItem.IsLocked Then
                    html.AppendLine(String.Format(InvariantCulture, "<polygon class=""screen-only"" data-runtime-hit=""shape"" data-owner-id=""{0}"" data-shape-type=""{2}"" data-polygon-sides=""{3}"" points=""{1}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""12"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>", encodedId, generatedPolygonPoints, dataShapeType, generatedPolygonSideCount.ToString(InvariantCulture)))
                End If
            Case OMRShapeType.Arrow
                ' As with polygons, one generated points string serves both the visual arrow and
                ' its hit polygon.
                Dim generatedArrowPoints As String = BuildRightArrowPoints(shapeItem.LeftMm, shapeItem.TopMm, shapeWidth, shapeHeight)
                html.AppendLine(String.Format(InvariantCulture, "<polygon data-runtime-object=""shape"" data-object-id=""{0}"" data-locked=""{8}"" data-shape-type=""{6}"" data-left=""{1}"" data-top=""{2}"" data-width=""{3}"" data-height=""{4}"" points=""{5}"" fill=""{7}"" fill-opacity=""{9}"" stroke=""{10}"" stroke-width=""{11}"" stroke-opacity=""{9}""{12} pointer-events=""none""/>", encodedId, FormatNumber(shapeItem.LeftMm), FormatNumber(shapeItem.TopMm), FormatNumber(shapeWidth), FormatNumber(shapeHeight), generatedArrowPoints, dataShapeType, backgroundFill, If(shapeItem.IsLocked, "true", "false"), FormatNumber(opacity), stroke, FormatNumber(shapeItem.BorderWidthMm), strokeDashAttribute))
                If Not shapeItem.IsLocked Then
                    html.AppendLine(String.Format(InvariantCulture, "<polygon class=""screen-only"" data-runtime-hit=""shape"" data-owner-id=""{0}"" data-shape-type=""{2}"" points=""{1}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""12"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>", encodedId, generatedArrowPoints, dataShapeType))
                End If
            Case Else
                ' Only RoundedRectangle gets rounded corners. Rectangle, Square and any other type
                ' reach this branch with radius 0, and the radius is capped at half the shorter
                ' side.
                Dim cornerRadius As Double = 0.0R
                If shapeItem.ShapeType = OMRShapeType.RoundedRectangle Then
                    cornerRadius = Math.Max(0.0R, Math.Min(Math.Min(shapeWidth, shapeHeight) / 2.0R, shapeItem.CornerRadiusMm))
                End If
                html.AppendLine(String.Format(InvariantCulture, "<rect data-runtime-object=""shape"" data-object-id=""{0}"" data-locked=""{12}"" data-shape-type=""{9}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" rx=""{5}"" ry=""{5}"" fill=""{6}"" fill-opacity=""{10}"" stroke=""{7}"" stroke-width=""{8}"" stroke-opacity=""{10}""{11} pointer-events=""none""/>", encodedId, FormatNumber(shapeItem.LeftMm), FormatNumber(shapeItem.TopMm), FormatNumber(shapeWidth), FormatNumber(shapeHeight), FormatNumber(cornerRadius), backgroundFill, stroke, FormatNumber(shapeItem.BorderWidthMm), dataShapeType, FormatNumber(opacity), strokeDashAttribute, If(shapeItem.IsLocked, "true", "false")))
                ' The hit rect reuses the visual box and radius. Unlike the frame hit outline, it
                ' uses pointer-events all, so the interior is clickable as well as the edge.
                If Not shapeItem.IsLocked Then
                    html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-runtime-hit=""shape"" data-owner-id=""{0}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" rx=""{5}"" ry=""{5}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""12"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>", encodedId, FormatNumber(shapeItem.LeftMm), FormatNumber(shapeItem.TopMm), FormatNumber(shapeWidth), FormatNumber(shapeHeight), FormatNumber(cornerRadius)))
                End If
        End Select
    End Sub
End Class
