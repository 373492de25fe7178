' Emits SVG markup and computes millimetre geometry for an optical-mark page: polygon and arrow
' point strings, registration marks drawn from `_currentLayout`, and the size, margins and labels
' of bubble grids. Registration marks are copied, sorted by z-order and then Id, and each visible
' one is written as a styled group followed, when unlocked, by a nearly transparent hit rectangle.
' Bubble-grid sizing flows from the split into sections, to the matrix size of one section, to the
' visual margins (frame padding plus axis-label gap and width), and then to the total width or
' height. Bubble and axis labels are derived from a logical index, after the physical row and
' column are flipped according to the grid's direction settings.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.Net
Imports System.Text

Partial Public NotInheritable Class OMRPageSurface

    ''' <summary>
    ''' Returns an SVG-style "x,y x,y ..." point list for a regular polygon inscribed in the given
    ''' box, with the ellipse radii taken from half the width and height.
    ''' </summary>
    Private Shared Function BuildRegularPolygonPoints(leftMm As Double, topMm As Double, widthMm As Double, heightMm As Double, sideCount As Integer) As String
        ' Clamps the side count to 3..12, so 0 or a negative value gives a triangle and 20 gives a
        ' dodecagon.
        Dim safeSideCount As Integer = Math.Max(3, Math.Min(12, sideCount))
        Dim centerX As Double = leftMm + (widthMm / 2)
        Dim centerY As Double = topMm + (heightMm / 2)
        Dim radiusX As Double = widthMm / 2
        Dim radiusY As Double = heightMm / 2
        Dim builder As New StringBuilder()

        For index As Integer = 0 To safeSideCount - 1
            ' Starting at -π/2 puts the first vertex at top-centre, because SVG's y axis grows
            ' downward. For a 10×10 box at 0,0 with 4 sides, the vertices are (5,0), (10,5),
            ' (5,10) and (0,5), which forms a diamond.
            Dim angle As Double = (-Math.PI / 2) + ((Math.PI * 2 * index) / safeSideCount)
            Dim pointX As Double = centerX + (Math.Cos(angle) * radiusX)
            Dim pointY As Double = centerY + (Math.Sin(angle) * radiusY)
            ' Adds a space separator only between pairs, so the string has no leading or trailing
            ' space.
            If builder.Length > 0 Then
                builder.Append(" ")
            End If
            builder.Append(FormatNumber(pointX))
            builder.Append(",")
            builder.Append(FormatNumber(pointY))
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Returns seven points for a right-pointing arrow. The shaft covers the middle 40% of the
    ''' height (30% to 70%), and the head starts at 58% of the width. For a 10×10 box at 0,0 the
    ''' points are (0,3), (5.8,3), (5.8,0), (10,5), (5.8,10), (5.8,7) and (0,7).
    ''' </summary>
    Private Shared Function BuildRightArrowPoints(leftMm As Double, topMm As Double, widthMm As Double, heightMm As Double) As String
        Dim rightMm As Double = leftMm + widthMm
        Dim bottomMm As Double = topMm + heightMm
        Dim centerY As Double = topMm + (heightMm / 2)
        Dim shaftTopMm As Double = topMm + (heightMm * 0.3)
        Dim shaftBottomMm As Double = topMm + (heightMm * 0.7)
        Dim headStartX As Double = leftMm + (widthMm * 0.58)

        Return String.Join(" ",
                 {
                     FormatNumber(leftMm) & "," & FormatNumber(shaftTopMm),
                     FormatNumber(headStartX) & "," & FormatNumber(shaftTopMm),
                     FormatNumber(headStartX) & "," & FormatNumber(topMm),
                     FormatNumber(rightMm) & "," & FormatNumber(centerY),
                     FormatNumber(headStartX) & "," & FormatNumber(bottomMm),
                     FormatNumber(headStartX) & "," & FormatNumber(shaftBottomMm),
                     FormatNumber(leftMm) & "," & FormatNumber(shaftBottomMm)
                 })
    End Function

    ''' <summary>
    ''' Appends every visible registration mark of the current layout, in paint order. It does
    ''' nothing when there is no layout or the layout has no marks.
    ''' </summary>
    Private Sub AppendPersistentRegistrationMarksSvg(html As StringBuilder)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        If _currentLayout Is Nothing OrElse _currentLayout.RegistrationMarks Is Nothing OrElse _currentLayout.RegistrationMarks.Count = 0 Then
            Exit Sub
        End If

        ' Sorts a copy, so the layout's own list keeps its order.
        Dim sortedMarks = New List(Of OMRRegistrationMarkLayoutItem)(_currentLayout.RegistrationMarks)
        ' Null entries sort first, then lower ZIndex before higher, with case-insensitive Id as
        ' the tie-break. Because SVG paints later elements on top, higher ZIndex marks end up
        ' drawn over lower ones.
        sortedMarks.Sort(Function(leftItem, rightItem)
                             If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                 Return 0
                             End If

                             If leftItem Is Nothing Then
                                 Return -1
                             End If

                             If rightItem Is Nothing Then
                                 Return 1
                             End If

                             Dim zComparison As Integer = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                             If zComparison <> 0 Then
                                 Return zComparison
                             End If

                             Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
                         End Function)

        For Each registrationMark In sortedMarks
            ' Null and hidden marks are skipped here, so they take no part in drawing or
            ' hit-testing.
            If registrationMark Is Nothing OrElse Not registrationMark.IsVisible Then
                Continue For
            End If

            AppendPersistentRegistrationMarkSvg(html, registrationMark)
        Next
    End Sub

    ''' <summary>
    ''' Writes one mark as a `&lt;g&gt;` carrying its position and metadata as data attributes. An
    ''' ArUco mark is delegated to the marker writer, and any other mark is drawn as a circle, cross
    ''' or square. Unlocked marks then get a separate hit rectangle.
    ''' </summary>
    Private Sub AppendPersistentRegistrationMarkSvg(html As StringBuilder, registrationMark As OMRRegistrationMarkLayoutItem)
        If html Is Nothing Then
            Throw New ArgumentNullException(NameOf(html))
        End If

        If registrationMark Is Nothing Then
            Exit Sub
        End If

        ' The Id is HTML-encoded because it is placed inside attribute values, both here and in
        ' the hit rectangle's data-owner-id.
        Dim objectId As String = WebUtility.HtmlEncode(registrationMark.Id)
        Dim color As String = ColorToCss(registrationMark.ColorArgb)
        ' Size is floored at 1 mm. Stroke width is kept between 0.15 mm and the size, so a cross
        ' bar can never be wider than the mark itself.
        Dim sizeMm As Double = Math.Max(1.0, registrationMark.SizeMm)
        Dim strokeWidthMm As Double = Math.Max(0.15, Math.Min(sizeMm, registrationMark.StrokeWidthMm))
        ' Opacity is stored as a percentage. It is clamped to 0..100 and scaled to 0..1, so 75
        ' becomes 0.75 and 140 becomes 1.
        Dim opacity As Double = Math.Max(0.0, Math.Min(100.0, CDbl(registrationMark.Opacity))) / 100.0
        Dim leftMm As Double = registrationMark.LeftMm
        Dim topMm As Double = registrationMark.TopMm
        Dim centerXMm As Double = leftMm + (sizeMm / 2)
        Dim centerYMm As Double = topMm + (sizeMm / 2)

        ' The group sets pointer-events to none, so the drawn shape never takes the pointer.
        ' Interaction goes through the hit rectangle, which is written after the group closes and
        ' so is outside its opacity and pointer settings.
        html.AppendLine($"<g data-runtime-object=""registration-mark"" data-object-id=""{objectId}"" data-locked=""{If(registrationMark.IsLocked, "true", "false")}"" data-left=""{FormatNumber(leftMm)}"" data-top=""{FormatNumber(topMm)}"" data-render-left=""{FormatNumber(leftMm)}"" data-render-top=""{FormatNumber(topMm)}"" data-size=""{FormatNumber(sizeMm)}"" data-mark-shape=""{WebUtility.HtmlEncode(registrationMark.Shape.ToString())}"" data-mark-role=""{WebUtility.HtmlEncode(registrationMark.Role.ToString())}"" opacity=""{FormatNumber(opacity)}"" pointer-events=""none"">")

        ' ArUco marks close their group and return early, so Shape, colour and stroke width have
        ' no effect on how they are drawn.
        If registrationMark.MarkType = OMRRegistrationMarkType.ArUco Then
            OMRArucoMarkerSvg.AppendMarker(html, leftMm, topMm, sizeMm, registrationMark.ArucoMarkerId, registrationMark.ArucoDictionary)
            html.AppendLine("</g>")
            If Not registrationMark.IsLocked Then
                ' The hit rectangle has a fill and stroke opacity of 0.001 with pointer-events set
                ' to all, so it is practically invisible yet still receives pointer events. Its
                ' 8-unit non-scaling stroke widens the grab area by the same on-screen amount at
                ' any zoom. Locked marks get no hit rectangle.
                html.AppendLine($"<rect class=""screen-only"" data-runtime-hit=""registration-mark"" data-owner-id=""{objectId}"" x=""{FormatNumber(leftMm)}"" y=""{FormatNumber(topMm)}"" width=""{FormatNumber(sizeMm)}"" height=""{FormatNumber(sizeMm)}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""8"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>")
            End If
            Exit Sub
        End If

        ' Any shape other than SolidCircle or Cross, including values added later, falls through
        ' to a filled square.
        Select Case registrationMark.Shape
            Case OMRRegistrationMarkShape.SolidCircle
                html.AppendLine($"<circle data-mark-part=""circle"" cx=""{FormatNumber(centerXMm)}"" cy=""{FormatNumber(centerYMm)}"" r=""{FormatNumber(sizeMm / 2)}"" fill=""{color}""/>")
            Case OMRRegistrationMarkShape.Cross
                ' Each bar is strokeWidthMm thick in total, centred on the mark's centre. For a
                ' size of 10 and a stroke of 1 at 0,0, the horizontal bar spans y 4.5 to 5.5.
                Dim thickness As Double = strokeWidthMm / 2
                html.AppendLine($"<rect data-mark-part=""cross-h"" x=""{FormatNumber(leftMm)}"" y=""{FormatNumber(centerYMm - thickness)}"" width=""{FormatNumber(sizeMm)}"" height=""{FormatNumber(thickness * 2)}"" fill=""{color}""/>")
                html.AppendLine($"<rect data-mark-part=""cross-v"" x=""{FormatNumber(centerXMm - thickness)}"" y=""{FormatNumber(topMm)}"" width=""{FormatNumber(thickness * 2)}"" height=""{FormatNumber(sizeMm)}"" fill=""{color}""/>")
            Case Else
                html.AppendLine($"<rect data-mark-part=""square"" x=""{FormatNumber(leftMm)}"" y=""{FormatNumber(topMm)}"" width=""{FormatNumber(sizeMm)}"" height=""{FormatNumber(sizeMm)}"" fill=""{color}""/>")
        End Select

        html.AppendLine("</g>")
        ' The same hit rectangle as in the ArUco branch, covering the mark's square bounds.
        If Not registrationMark.IsLocked Then
            html.AppendLine($"<rect class=""screen-only"" data-runtime-hit=""registration-mark"" data-owner-id=""{objectId}"" x=""{FormatNumber(leftMm)}"" y=""{FormatNumber(topMm)}"" width=""{FormatNumber(sizeMm)}"" height=""{FormatNumber(sizeMm)}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" stroke-width=""8"" vector-effect=""non-scaling-stroke"" pointer-events=""all""/>")
        End If
    End Sub

    ''' <summary>
    ''' Splits the grid's rows into sections and returns each section's row count. The list always
    ''' has at least one entry, and a null grid yields a single section of 1.
    ''' </summary>
    Friend Shared Function GetBubbleGridSectionRowCounts(bubbleGrid As OMRBubbleGridLayoutItem) As List(Of Integer)
        Dim sectionRowCounts As New List(Of Integer)()
        If bubbleGrid Is Nothing Then
            sectionRowCounts.Add(1)
            Return sectionRowCounts
        End If

        ' Row count and split value are floored at 1, so zero or negative settings still produce
        ' one row and one section.
        Dim rowCount As Integer = Math.Max(1, bubbleGrid.RowCount)
        Dim splitValue As Integer = Math.Max(1, bubbleGrid.SplitValue)

        Select Case bubbleGrid.SplitMode
            ' Spreads the rows as evenly as possible, and the first remainder sections get one
            ' extra row. For example, 10 rows in 3 sections gives base 3 and remainder 1, which is
            ' [4, 3, 3].
            Case OMRBubbleGridSplitMode.BySectionCount
                ' The section count is capped at the row count, so no section is ever empty. For
                ' example, 3 rows in 5 sections gives [1, 1, 1].
                Dim sectionCount As Integer = Math.Max(1, Math.Min(rowCount, splitValue))
                Dim baseRowsPerSection As Integer = rowCount \ sectionCount
                Dim remainderRows As Integer = rowCount Mod sectionCount
                For sectionIndex As Integer = 0 To sectionCount - 1
                    Dim rowsInSection As Integer = baseRowsPerSection + If(sectionIndex < remainderRows, 1, 0)
                    If rowsInSection > 0 Then
                        sectionRowCounts.Add(rowsInSection)
                    End If
                Next
            ' Fills full sections and leaves the rest in the last one. For example, 10 rows at 4
            ' per section gives [4, 4, 2].
            Case OMRBubbleGridSplitMode.ByRowsPerSection
                Dim rowsPerSection As Integer = Math.Max(1, Math.Min(rowCount, splitValue))
                Dim remainingRows As Integer = rowCount
                Do While remainingRows > 0
                    Dim rowsInSection As Integer = Math.Min(rowsPerSection, remainingRows)
                    sectionRowCounts.Add(rowsInSection)
                    remainingRows -= rowsInSection
                Loop
            ' Any other split mode keeps all rows in one section.
            Case Else
                sectionRowCounts.Add(rowCount)
        End Select

        ' Keeps the at-least-one-entry rule even if a branch adds nothing.
        If sectionRowCounts.Count = 0 Then
            sectionRowCounts.Add(rowCount)
        End If

        Return sectionRowCounts
    End Function

    ''' <summary>
    ''' Width of one section's bubble matrix: one bubble diameter plus the centre spacing times the
    ''' number of gaps. With Horizontal answer orientation, rows run across, so the width is based
    ''' on the largest section's row count and the vertical spacing.
    ''' </summary>
    Friend Shared Function GetBubbleGridSectionMatrixWidthMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 1.0
        End If

        If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
            Dim maximumSectionRows As Integer = 1
            For Each sectionRowCount In GetBubbleGridSectionRowCounts(bubbleGrid)
                maximumSectionRows = Math.Max(maximumSectionRows, sectionRowCount)
            Next
            ' For example, a 5 mm diameter, 4 rows and 7 mm spacing gives 5 + 3×7 = 26 mm. The
            ' outer Max stops negative spacing from shrinking the matrix below one bubble.
            Return Math.Max(bubbleGrid.BubbleDiameterMm, bubbleGrid.BubbleDiameterMm + (maximumSectionRows - 1) * bubbleGrid.VerticalCenterSpacingMm)
        End If

        ' In Vertical orientation the width comes from the column count and the horizontal
        ' spacing, and section splits do not affect it.
        Return Math.Max(bubbleGrid.BubbleDiameterMm, bubbleGrid.BubbleDiameterMm + (Math.Max(1, bubbleGrid.ColumnCount) - 1) * bubbleGrid.HorizontalCenterSpacingMm)
    End Function

    ''' <summary>
    ''' Height of one section's matrix, using the opposite axis pairing to the width method.
    ''' Horizontal orientation uses columns and horizontal spacing, and otherwise the given section
    ''' row count and vertical spacing are used.
    ''' </summary>
    Friend Shared Function GetBubbleGridSectionMatrixHeightMillimeters(bubbleGrid As OMRBubbleGridLayoutItem, sectionRowCount As Integer) As Double
        If bubbleGrid Is Nothing Then
            Return 1.0
        End If

        If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
            Return Math.Max(bubbleGrid.BubbleDiameterMm, bubbleGrid.BubbleDiameterMm + (Math.Max(1, bubbleGrid.ColumnCount) - 1) * bubbleGrid.HorizontalCenterSpacingMm)
        End If

        Return Math.Max(bubbleGrid.BubbleDiameterMm, bubbleGrid.BubbleDiameterMm + (Math.Max(1, sectionRowCount) - 1) * bubbleGrid.VerticalCenterSpacingMm)
    End Function

    ''' <summary>
    ''' Space reserved on each side of a section for its frame. It is 0 when frames are hidden.
    ''' </summary>
    Private Shared Function GetBubbleGridSectionFramePaddingMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing OrElse Not bubbleGrid.ShowSectionFrames Then
            Return 0.0
        End If

        ' Twice the frame width plus 0.4, but at least 1 mm. For example, a 0.3 mm frame gives 1.0
        ' and a 0.5 mm frame gives 1.4.
        Return Math.Max(1.0, Math.Max(0.01, bubbleGrid.SectionFrameWidthMm) * 2 + 0.4)
    End Function

    ''' <summary>
    ''' Total grid width. Sections sit side by side only when there are two or more and the section
    ''' direction is not Vertical, and otherwise the width is that of a single matrix.
    ''' </summary>
    Friend Shared Function GetBubbleGridWidthMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 1.0
        End If

        Dim sectionRowCounts As List(Of Integer) = GetBubbleGridSectionRowCounts(bubbleGrid)
        Dim matrixWidthMm As Double = GetBubbleGridSectionMatrixWidthMillimeters(bubbleGrid)
        If sectionRowCounts.Count <= 1 OrElse bubbleGrid.SectionDirection = OMRBubbleGridSectionDirection.Vertical Then
            Return matrixWidthMm
        End If

        Dim leftMarginMm As Double = GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim rightMarginMm As Double = GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim sectionGapMm As Double = Math.Max(0.0, bubbleGrid.SectionGapMm)
        ' Each gap between neighbouring sections holds one section's right margin, the next one's
        ' left margin and the section gap, while the outer margins are not counted. For example, 3
        ' matrices of 26 mm with margins 2 and 1 and a gap of 3 give 78 + 2×6 = 90 mm.
        Return sectionRowCounts.Count * matrixWidthMm + (sectionRowCounts.Count - 1) * (leftMarginMm + rightMarginMm + sectionGapMm)
    End Function

    ''' <summary>
    ''' Total grid height, the counterpart of the width method. Side-by-side or single sections take
    ''' the tallest matrix, and vertically stacked sections are summed with margins and gaps between
    ''' them.
    ''' </summary>
    Friend Shared Function GetBubbleGridHeightMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 1.0
        End If

        Dim sectionRowCounts As List(Of Integer) = GetBubbleGridSectionRowCounts(bubbleGrid)
        ' Also used when the section direction is Horizontal, where only the tallest section
        ' matters. The result is floored at 1 mm.
        If bubbleGrid.SectionDirection = OMRBubbleGridSectionDirection.Horizontal OrElse sectionRowCounts.Count <= 1 Then
            Dim maximumHeightMm As Double = 1.0
            For Each sectionRowCount In sectionRowCounts
                maximumHeightMm = Math.Max(maximumHeightMm, GetBubbleGridSectionMatrixHeightMillimeters(bubbleGrid, sectionRowCount))
            Next
            Return maximumHeightMm
        End If

        Dim topMarginMm As Double = GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bottomMarginMm As Double = GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)
        Dim sectionGapMm As Double = Math.Max(0.0, bubbleGrid.SectionGapMm)
        Dim totalHeightMm As Double = 0.0
        ' Top and bottom margins plus the gap are added only before the second and later sections,
        ' so the outer margins are excluded just as in the width total.
        For sectionIndex As Integer = 0 To sectionRowCounts.Count - 1
            If sectionIndex > 0 Then
                totalHeightMm += topMarginMm + bottomMarginMm + sectionGapMm
            End If
            totalHeightMm += GetBubbleGridSectionMatrixHeightMillimeters(bubbleGrid, sectionRowCounts(sectionIndex))
        Next

        Return Math.Max(1.0, totalHeightMm)
    End Function

    ''' <summary>
    ''' Label font size in millimetres. A null grid gets 2.8 mm.
    ''' </summary>
    Private Shared Function GetBubbleGridLabelFontSizeMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 2.8
        End If

        ' When in-bubble labels are shown, the editable size is passed to the text-sizing helper
        ' together with every label the grid can show, its font, weight, border width and bubble
        ' diameter. The result becomes the size used for the axis-label margins below.
        Dim fontSizePt As Double = OMRBubbleTextSizing.ClampEditableFontSizePt(bubbleGrid.LabelFontSizePt)
        If bubbleGrid.ShowLabels Then
            fontSizePt = OMRBubbleTextSizing.GetSafeInsideFontSizePt(fontSizePt, GetBubbleGridInsideLabelCandidates(bubbleGrid), bubbleGrid.LabelFontFamily, bubbleGrid.LabelBold, bubbleGrid.BorderWidthMm, bubbleGrid.BubbleDiameterMm)
        End If

        ' Converts points to millimetres at 25.4 mm per 72 pt, so 8 pt is about 2.82 mm. The
        ' result is floored at 0.15 mm.
        Return Math.Max(0.15, fontSizePt * 25.4 / 72.0)
    End Function

    ''' <summary>
    ''' Lists the label strings a grid's bubbles can show, for font fitting. The list is never
    ''' empty, and "A" is the fallback.
    ''' </summary>
    Private Shared Function GetBubbleGridInsideLabelCandidates(bubbleGrid As OMRBubbleGridLayoutItem) As String()
        If bubbleGrid Is Nothing Then
            Return New String() {"A"}
        End If

        Dim candidates As New List(Of String)()

        Select Case bubbleGrid.NumberingType
            Case OMRBubbleNumberingType.NumericOneToN
                ' The highest offset depends on how numbering repeats: per column it restarts each
                ' row count, per row each column count, and otherwise it runs through every cell.
                Dim lastOffset As Integer
                Select Case bubbleGrid.NumberingMode
                    Case OMRBubbleNumberingMode.RepeatPerColumn
                        lastOffset = Math.Max(0, bubbleGrid.RowCount - 1)
                    Case OMRBubbleNumberingMode.RepeatPerRow
                        lastOffset = Math.Max(0, bubbleGrid.ColumnCount - 1)
                    Case Else
                        lastOffset = Math.Max(0, bubbleGrid.RowCount * bubbleGrid.ColumnCount - 1)
                End Select

                Dim firstNumber As Integer = bubbleGrid.StartNumber
                Dim lastNumber As Integer = bubbleGrid.StartNumber + lastOffset
                candidates.Add(firstNumber.ToString(CultureInfo.InvariantCulture))
                candidates.Add(lastNumber.ToString(CultureInfo.InvariantCulture))

                ' Besides the first and last numbers, a run of 8s as long as the widest magnitude
                ' is added as a probe for the widest digit string. For example, start 1 with 12
                ' cells gives "1", "12" and "88". Long avoids overflow when taking the absolute
                ' value of Integer.MinValue.
                Dim largestMagnitude As Long = Math.Max(Math.Abs(CLng(firstNumber)), Math.Abs(CLng(lastNumber)))
                Dim digitCount As Integer = Math.Max(1, largestMagnitude.ToString(CultureInfo.InvariantCulture).Length)
                Dim widestLabel As String = New String("8"c, digitCount)
                ' A leading minus is added when either end is negative, so the probe is as wide as
                ' the widest signed label.
                If Math.Min(firstNumber, lastNumber) < 0 Then
                    widestLabel = "-" & widestLabel
                End If
                candidates.Add(widestLabel)
            Case OMRBubbleNumberingType.UppercaseAtoZ
                For letterIndex As Integer = 0 To 25
                    candidates.Add(ChrW(65 + letterIndex).ToString())
                Next
            Case OMRBubbleNumberingType.LowercaseAtoZ
                For letterIndex As Integer = 0 To 25
                    candidates.Add(ChrW(97 + letterIndex).ToString())
                Next
            ' Ten consecutive code points starting at 1632, matching the range
            ' GetBubbleGridAxisLabel and GetBubbleGridLabel draw from.
            Case OMRBubbleNumberingType.ArabicIndicZeroToNine
                For digitIndex As Integer = 0 To 9
                    candidates.Add(ChrW(1632 + digitIndex).ToString())
                Next
            Case OMRBubbleNumberingType.Custom
                Dim customLabels As List(Of String) = GetBubbleGridCustomLabels(bubbleGrid.CustomSequence)
                candidates.AddRange(customLabels)
            Case Else
                For digit As Integer = 0 To 9
                    candidates.Add(digit.ToString(CultureInfo.InvariantCulture))
                Next
        End Select

        If candidates.Count = 0 Then
            candidates.Add("A")
        End If

        Return candidates.ToArray()
    End Function

    ''' <summary>
    ''' Gap between a matrix and its axis labels: twice the border width plus 0.8 mm, but at least
    ''' 1.5 mm.
    ''' </summary>
    Private Shared Function GetBubbleGridAxisLabelGapMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 1.5
        End If

        Return Math.Max(1.5, bubbleGrid.BorderWidthMm * 2 + 0.8)
    End Function

    ''' <summary>
    ''' Modulo whose result is always in 0..modulus-1, so -1 mod 26 gives 25 rather than -1. A
    ''' modulus of zero or less returns 0 instead of dividing by zero.
    ''' </summary>
    Private Shared Function PositiveModulo(value As Integer, modulus As Integer) As Integer
        If modulus <= 0 Then
            Return 0
        End If

        Dim remainder As Integer = value Mod modulus
        If remainder < 0 Then
            remainder += modulus
        End If

        Return remainder
    End Function

    ''' <summary>
    ''' Label for a row or column axis. Letters and custom labels treat startValue as 1-based, so
    ''' start 1 with index 0 gives "A", while start 0 gives PositiveModulo(-1, 26) = 25, which is
    ''' "Z". Digit types treat it as 0-based.
    ''' </summary>
    Private Shared Function GetBubbleGridAxisLabel(numberingType As OMRBubbleNumberingType, logicalIndex As Integer, startValue As Integer, customSequence As String) As String
        Select Case numberingType
            Case OMRBubbleNumberingType.NumericOneToN
                Return (startValue + logicalIndex).ToString(CultureInfo.InvariantCulture)
            Case OMRBubbleNumberingType.UppercaseAtoZ
                Return ChrW(65 + PositiveModulo(startValue - 1 + logicalIndex, 26)).ToString()
            Case OMRBubbleNumberingType.LowercaseAtoZ
                Return ChrW(97 + PositiveModulo(startValue - 1 + logicalIndex, 26)).ToString()
            Case OMRBubbleNumberingType.ArabicIndicZeroToNine
                ' Arabic-Indic and plain digits wrap every 10, so start 0 with index 12 gives the
                ' digit for 2.
                Return ChrW(1632 + PositiveModulo(startValue + logicalIndex, 10)).ToString()
            Case OMRBubbleNumberingType.Custom
                Dim customLabels As List(Of String) = GetBubbleGridCustomLabels(customSequence)
                ' GetBubbleGridCustomLabels never returns an empty list, so the modulus is at
                ' least 1.
                Dim labelIndex As Integer = PositiveModulo(startValue - 1 + logicalIndex, customLabels.Count)
                Return customLabels(labelIndex)
            Case Else
                Return PositiveModulo(startValue + logicalIndex, 10).ToString(CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Flips the physical row when the vertical direction is not TopToBottom, so in a 5-row grid
    ''' physical row 0 becomes logical row 4.
    ''' </summary>
    Private Shared Function GetBubbleGridRowAxisLabel(bubbleGrid As OMRBubbleGridLayoutItem, physicalRow As Integer) As String
        Dim logicalRow As Integer = If(bubbleGrid.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom, physicalRow, bubbleGrid.RowCount - 1 - physicalRow)
        Return GetBubbleGridAxisLabel(bubbleGrid.RowLabelNumberingType, logicalRow, bubbleGrid.RowLabelStartValue, bubbleGrid.RowLabelCustomSequence)
    End Function

    Private Shared Function GetBubbleGridColumnAxisLabel(bubbleGrid As OMRBubbleGridLayoutItem, physicalColumn As Integer) As String
        Dim logicalColumn As Integer = If(bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight, physicalColumn, bubbleGrid.ColumnCount - 1 - physicalColumn)
        Return GetBubbleGridAxisLabel(bubbleGrid.ColumnLabelNumberingType, logicalColumn, bubbleGrid.ColumnLabelStartValue, bubbleGrid.ColumnLabelCustomSequence)
    End Function

    ''' <summary>
    ''' Longest row-axis label in characters, at least 1 and 0 when row labels are hidden. It is
    ''' used to size the label column.
    ''' </summary>
    Private Shared Function GetBubbleGridMaximumRowLabelLength(bubbleGrid As OMRBubbleGridLayoutItem) As Integer
        If bubbleGrid Is Nothing OrElse Not bubbleGrid.ShowRowLabels Then
            Return 0
        End If

        Dim maximumLength As Integer = 1
        For physicalRow As Integer = 0 To bubbleGrid.RowCount - 1
            maximumLength = Math.Max(maximumLength, GetBubbleGridRowAxisLabel(bubbleGrid, physicalRow).Length)
        Next

        Return maximumLength
    End Function

    ''' <summary>
    ''' Column counterpart of the row-length method, also at least 1 when column labels are shown.
    ''' </summary>
    Private Shared Function GetBubbleGridMaximumColumnLabelLength(bubbleGrid As OMRBubbleGridLayoutItem) As Integer
        If bubbleGrid Is Nothing OrElse Not bubbleGrid.ShowColumnLabels Then
            Return 0
        End If

        Dim maximumLength As Integer = 1
        For physicalColumn As Integer = 0 To bubbleGrid.ColumnCount - 1
            maximumLength = Math.Max(maximumLength, GetBubbleGridColumnAxisLabel(bubbleGrid, physicalColumn).Length)
        Next

        Return maximumLength
    End Function

    ''' <summary>
    ''' Estimates a label's width as 0.72 of the font size per character, but never less than one
    ''' font size. For example, 3 characters at 2.8 mm give about 6.05 mm.
    ''' </summary>
    Private Shared Function GetBubbleGridAxisLabelWidthMillimeters(bubbleGrid As OMRBubbleGridLayoutItem, maximumCharacterCount As Integer) As Double
        Dim fontSizeMm As Double = GetBubbleGridLabelFontSizeMillimeters(bubbleGrid)
        Return Math.Max(fontSizeMm, fontSizeMm * 0.72 * Math.Max(1, maximumCharacterCount))
    End Function

    ''' <summary>
    ''' Left margin: frame padding plus, when a label column sits on the left, the label gap and
    ''' label width. In Horizontal orientation the column labels go on the left, and otherwise the
    ''' row labels do when their position is Left.
    ''' </summary>
    Friend Shared Function GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 0.0
        End If

        Dim marginMm As Double = GetBubbleGridSectionFramePaddingMillimeters(bubbleGrid)
        Dim labelGapMm As Double = GetBubbleGridAxisLabelGapMillimeters(bubbleGrid)
        If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
            If bubbleGrid.ShowColumnLabels Then
                marginMm += labelGapMm + GetBubbleGridAxisLabelWidthMillimeters(bubbleGrid, GetBubbleGridMaximumColumnLabelLength(bubbleGrid))
            End If
        ElseIf bubbleGrid.ShowRowLabels AndAlso bubbleGrid.RowLabelPosition = OMRBubbleRowLabelPosition.Left Then
            marginMm += labelGapMm + GetBubbleGridAxisLabelWidthMillimeters(bubbleGrid, GetBubbleGridMaximumRowLabelLength(bubbleGrid))
        End If

        Return marginMm
    End Function

    ''' <summary>
    ''' Right margin. Only row labels positioned Right in Vertical orientation add to it, and in
    ''' Horizontal orientation nothing but frame padding is used.
    ''' </summary>
    Friend Shared Function GetBubbleGridRightVisualMarginMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 0.0
        End If

        Dim marginMm As Double = GetBubbleGridSectionFramePaddingMillimeters(bubbleGrid)
        If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical AndAlso bubbleGrid.ShowRowLabels AndAlso bubbleGrid.RowLabelPosition = OMRBubbleRowLabelPosition.Right Then
            marginMm += GetBubbleGridAxisLabelGapMillimeters(bubbleGrid) + GetBubbleGridAxisLabelWidthMillimeters(bubbleGrid, GetBubbleGridMaximumRowLabelLength(bubbleGrid))
        End If

        Return marginMm
    End Function

    ''' <summary>
    ''' Top margin, adding the gap and one font size for a label row. In Horizontal orientation the
    ''' axes are swapped, so row labels set to Left appear above the matrix.
    ''' </summary>
    Friend Shared Function GetBubbleGridTopVisualMarginMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 0.0
        End If

        Dim paddingMm As Double = GetBubbleGridSectionFramePaddingMillimeters(bubbleGrid)
        If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
            If bubbleGrid.ShowRowLabels AndAlso bubbleGrid.RowLabelPosition = OMRBubbleRowLabelPosition.Left Then
                Return paddingMm + GetBubbleGridAxisLabelGapMillimeters(bubbleGrid) + GetBubbleGridLabelFontSizeMillimeters(bubbleGrid)
            End If
            Return paddingMm
        End If

        ' In Vertical orientation only column labels positioned at Top add height.
        If Not bubbleGrid.ShowColumnLabels OrElse bubbleGrid.ColumnLabelPosition <> OMRBubbleColumnLabelPosition.Top Then
            Return paddingMm
        End If

        Return paddingMm + GetBubbleGridAxisLabelGapMillimeters(bubbleGrid) + GetBubbleGridLabelFontSizeMillimeters(bubbleGrid)
    End Function

    ''' <summary>
    ''' Mirror of the top margin. Horizontal orientation uses row labels set to Right, and Vertical
    ''' uses column labels set to Bottom.
    ''' </summary>
    Friend Shared Function GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid As OMRBubbleGridLayoutItem) As Double
        If bubbleGrid Is Nothing Then
            Return 0.0
        End If

        Dim paddingMm As Double = GetBubbleGridSectionFramePaddingMillimeters(bubbleGrid)
        If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
            If bubbleGrid.ShowRowLabels AndAlso bubbleGrid.RowLabelPosition = OMRBubbleRowLabelPosition.Right Then
                Return paddingMm + GetBubbleGridAxisLabelGapMillimeters(bubbleGrid) + GetBubbleGridLabelFontSizeMillimeters(bubbleGrid)
            End If
            Return paddingMm
        End If

        If Not bubbleGrid.ShowColumnLabels OrElse bubbleGrid.ColumnLabelPosition <> OMRBubbleColumnLabelPosition.Bottom Then
            Return paddingMm
        End If

        Return paddingMm + GetBubbleGridAxisLabelGapMillimeters(bubbleGrid) + GetBubbleGridLabelFontSizeMillimeters(bubbleGrid)
    End Function

    ''' <summary>
    ''' Splits a custom label sequence on commas, semicolons or pipes, trimming each part and
    ''' dropping blank ones. For example, "A; B ,|C" gives A, B and C. The result is never empty,
    ''' and a null or blank sequence gives ["A"].
    ''' </summary>
    Private Shared Function GetBubbleGridCustomLabels(customSequence As String) As List(Of String)
        Dim labels As New List(Of String)()
        Dim parts As String() = If(customSequence, String.Empty).Split(New Char() {","c, ";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each part As String In parts
            Dim trimmedPart As String = part.Trim()
            If trimmedPart.Length > 0 Then
                labels.Add(trimmedPart)
            End If
        Next

        If labels.Count = 0 Then
            labels.Add("A")
        End If

        Return labels
    End Function

    ''' <summary>
    ''' Turns a physical cell into the label index after applying direction reversal.
    ''' RepeatPerColumn restarts at each logical row, RepeatPerRow at each logical column, and other
    ''' modes number the whole grid following FlowDirection.
    ''' </summary>
    Private Shared Function GetBubbleGridLogicalLabelIndex(bubbleGrid As OMRBubbleGridLayoutItem, physicalRow As Integer, physicalColumn As Integer) As Integer
        Dim logicalRow As Integer = If(bubbleGrid.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom, physicalRow, bubbleGrid.RowCount - 1 - physicalRow)
        Dim logicalColumn As Integer = If(bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight, physicalColumn, bubbleGrid.ColumnCount - 1 - physicalColumn)

        Select Case bubbleGrid.NumberingMode
            Case OMRBubbleNumberingMode.RepeatPerColumn
                Return Math.Max(0, logicalRow)
            Case OMRBubbleNumberingMode.RepeatPerRow
                Return Math.Max(0, logicalColumn)
            Case Else
                ' For example, in a 3×4 grid, cell (row 1, column 2) gets 1×4 + 2 = 6 when running
                ' across then down, and otherwise 2×3 + 1 = 7 when running down then across.
                If bubbleGrid.FlowDirection = OMRBubbleFlowDirection.AcrossThenDown Then
                    Return Math.Max(0, logicalRow * bubbleGrid.ColumnCount + logicalColumn)
                End If
                Return Math.Max(0, logicalColumn * bubbleGrid.RowCount + logicalRow)
        End Select
    End Function

    ''' <summary>
    ''' Label printed in a bubble. The grid must not be Nothing, because its members are read
    ''' directly. Unlike axis labels, StartNumber applies only to numeric labels, and letters always
    ''' begin at "A" for index 0.
    ''' </summary>
    Friend Shared Function GetBubbleGridLabel(bubbleGrid As OMRBubbleGridLayoutItem, physicalRow As Integer, physicalColumn As Integer) As String
        Dim labelIndex As Integer = GetBubbleGridLogicalLabelIndex(bubbleGrid, physicalRow, physicalColumn)

        Select Case bubbleGrid.NumberingType
            Case OMRBubbleNumberingType.NumericOneToN
                Return (bubbleGrid.StartNumber + labelIndex).ToString(CultureInfo.InvariantCulture)
            Case OMRBubbleNumberingType.UppercaseAtoZ
                ' The index is clamped to zero or more, so plain Mod stays in range. For example,
                ' index 27 gives "B".
                Return ChrW(65 + labelIndex Mod 26).ToString()
            Case OMRBubbleNumberingType.LowercaseAtoZ
                Return ChrW(97 + labelIndex Mod 26).ToString()
            Case OMRBubbleNumberingType.ArabicIndicZeroToNine
                Return ChrW(1632 + labelIndex Mod 10).ToString()
            Case OMRBubbleNumberingType.Custom
                Dim customLabels As List(Of String) = GetBubbleGridCustomLabels(bubbleGrid.CustomSequence)
                Return customLabels(labelIndex Mod customLabels.Count)
            Case Else
                Return (labelIndex Mod 10).ToString(CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Score label for an essay grid, taken from the custom sequence. It returns an empty string
    ''' unless the question type is Essay (ignoring case), the column is in range, and the sequence
    ''' has exactly one label per column.
    ''' </summary>
    Friend Shared Function GetEssayBubbleScoreLabel(bubbleGrid As OMRBubbleGridLayoutItem, physicalColumn As Integer) As String
        If bubbleGrid Is Nothing OrElse Not String.Equals(bubbleGrid.AutoGenerationQuestionType, "Essay", StringComparison.OrdinalIgnoreCase) OrElse physicalColumn < 0 OrElse physicalColumn >= bubbleGrid.ColumnCount Then
            Return String.Empty
        End If

        Dim scoreLabels As List(Of String) = GetBubbleGridCustomLabels(bubbleGrid.CustomSequence)
        If scoreLabels.Count <> bubbleGrid.ColumnCount Then
            Return String.Empty
        End If

        ' Reverses the column when the direction is not LeftToRight. For example, with "0,1,2,3,4"
        ' right-to-left, physical column 0 shows "4".
        Dim logicalColumn As Integer = If(bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight, physicalColumn, bubbleGrid.ColumnCount - 1 - physicalColumn)
        Return scoreLabels(logicalColumn)
    End Function

    ''' <summary>
    ''' Column heading shown to the user: the essay score label when there is one, and otherwise the
    ''' regular column axis label. The empty string is what signals the fallback.
    ''' </summary>
    Private Shared Function GetVisibleBubbleGridColumnLabel(bubbleGrid As OMRBubbleGridLayoutItem, physicalColumn As Integer) As String
        Dim essayScoreLabel As String = GetEssayBubbleScoreLabel(bubbleGrid, physicalColumn)
        If essayScoreLabel.Length > 0 Then
            Return essayScoreLabel
        End If

        Return GetBubbleGridColumnAxisLabel(bubbleGrid, physicalColumn)
    End Function
End Class
