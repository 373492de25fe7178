' Writes SVG markup for a bubble grid and for the layout's text items into a shared StringBuilder,
' and splits text content into display lines. The bubble grid writer rebuilds the grid's objects
' first, then emits one outer group with an invisible hit rectangle, one group per section,
' optional section frames, label groups that wrap each row's bubbles, per-bubble hit rectangles
' and optional row and column axis labels. Text items are copied, sorted by ZIndex and Id, and
' each visible one is passed to AppendPersistentTextSvg. Display lines come from persisted line
' starts when the stored width still matches, otherwise from GDI+ measurement.
' GetTextLogicalHeightMillimeters derives a text height from that same line splitter.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public NotInheritable Class OMRPageSurface

#Region " HTML Output "

    ''' <summary>
    ''' Append Persistent Bubble Grid Svg
    ''' </summary>
    Private Sub AppendPersistentBubbleGridSvg(html As StringBuilder, bubbleGrid As OMRBubbleGridLayoutItem)
        ' Runs before every lookup below, so the FindBubbleQuestionLabel and FindBubbleObject
        ' calls inside the loops read the grid's objects after this rebuild.
        RebuildBubbleObjectHierarchy(bubbleGrid)

        Dim bubbleGridWidthMm = GetBubbleGridWidthMillimeters(bubbleGrid)
        Dim bubbleGridHeightMm = GetBubbleGridHeightMillimeters(bubbleGrid)
        ' Half the diameter is used for the circle radius, for the top-left offset of square
        ' bubbles and for placing axis labels on the first bubble center; for example, a 5 mm
        ' diameter gives 2.5 mm.
        Dim radiusMm = bubbleGrid.BubbleDiameterMm / 2.0R
        ' Opacity is clamped to 0..100 and scaled to 0..1, so 150 gives 1, -10 gives 0 and 40
        ' gives 0.4. It is set on the outer group, so it fades bubbles, frames and labels
        ' together.
        Dim fillOpacity = Math.Max(0.0R, Math.Min(100.0R, CDbl(bubbleGrid.Opacity))) / 100.0R
        Dim bubbleGridId = WebUtility.HtmlEncode(bubbleGrid.Id)
        ' A locked grid sets pointer-events to none on its hit rectangles, so they take no clicks.
        Dim bubbleGridPointerEvents = If(bubbleGrid.IsLocked, "none", "all")
        Dim bubbleLeftVisualMarginMm = GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim bubbleRightVisualMarginMm = GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim bubbleTopVisualMarginMm = GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bubbleBottomVisualMarginMm = GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)

        ' The outer group records the logical box and the four visual margins separately, so a
        ' reader of the markup can rebuild either the logical or the visual bounds. Format slot
        ' {10} (the locked flag) sits out of order in the template.
        html.AppendLine(String.Format(InvariantCulture, "<g data-runtime-object=""bubble-grid"" data-object-id=""{0}"" data-locked=""{10}"" data-left=""{1}"" data-top=""{2}"" data-width=""{3}"" data-height=""{4}"" data-visual-left-extra=""{5}"" data-visual-right-extra=""{6}"" data-visual-top-extra=""{7}"" data-visual-bottom-extra=""{8}"" opacity=""{9}"">", bubbleGridId, FormatNumber(bubbleGrid.LeftMm), FormatNumber(bubbleGrid.TopMm), FormatNumber(bubbleGridWidthMm), FormatNumber(bubbleGridHeightMm), FormatNumber(bubbleLeftVisualMarginMm), FormatNumber(bubbleRightVisualMarginMm), FormatNumber(bubbleTopVisualMarginMm), FormatNumber(bubbleBottomVisualMarginMm), FormatNumber(fillOpacity), If(bubbleGrid.IsLocked, "true", "false")))
        ' The hit rectangle grows by the visual margins. With left 10, left margin 2, width 40 and
        ' right margin 3, it gets x 8 and width 45. The 0.001 opacities keep it invisible but
        ' still hit-testable.
        html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-runtime-hit=""bubble-grid"" data-owner-id=""{0}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""#000000"" stroke-opacity=""0.001"" pointer-events=""{5}"" style=""cursor:pointer""/>", bubbleGridId, FormatNumber(bubbleGrid.LeftMm - bubbleLeftVisualMarginMm), FormatNumber(bubbleGrid.TopMm - bubbleTopVisualMarginMm), FormatNumber(bubbleGridWidthMm + bubbleLeftVisualMarginMm + bubbleRightVisualMarginMm), FormatNumber(bubbleGridHeightMm + bubbleTopVisualMarginMm + bubbleBottomVisualMarginMm), bubbleGridPointerEvents))

        Dim labelFontSize = GetBubbleGridLabelFontSizeMillimeters(bubbleGrid)
        Dim axisLabelGap = GetBubbleGridAxisLabelGapMillimeters(bubbleGrid)
        Dim labelFontWeightText = If(bubbleGrid.LabelBold, "700", "400")
        ' Holds one row count per section. Rows are numbered across the whole grid, and
        ' globalRowOffset turns a section-local row into an absolute row.
        Dim sectionRowCounts = GetBubbleGridSectionRowCounts(bubbleGrid)
        Dim sectionMatrixWidth = GetBubbleGridSectionMatrixWidthMillimeters(bubbleGrid)
        ' A negative section gap is treated as zero.
        Dim sectionGap = Math.Max(0.0R, CDbl(bubbleGrid.SectionGapMm))
        Dim sectionFramePadding = GetBubbleGridSectionFramePaddingMillimeters(bubbleGrid)
        ' Counts the rows of the sections already written; it becomes the absolute index of the
        ' first row in the current section.
        Dim globalRowOffset = 0
        ' Running vertical position of the next section, used only when sections stack vertically.
        Dim verticalSectionOffset = 0.0R

        ' The loop variable is the section index, not a row count.
        For sectionRowsCount = 0 To sectionRowCounts.Count - 1
            Dim sectionRows = sectionRowCounts(sectionRowsCount)
            Dim sectionMatrixHeightMm = GetBubbleGridSectionMatrixHeightMillimeters(bubbleGrid, sectionRows)
            Dim sectionLeft = bubbleGrid.LeftMm
            Dim sectionTop = bubbleGrid.TopMm
            Dim horizontalSectionIndex As Integer

            If bubbleGrid.SectionDirection = OMRBubbleGridSectionDirection.Horizontal Then
                ' With RightToLeft the slot is mirrored, so with 3 sections section 0 takes slot
                ' 2. Each slot steps by matrix width plus both horizontal margins plus the gap.
                ' Width 30, margins 2 and 3 and gap 5 give a 40 mm step, so slot 2 starts at left
                ' + 80.
                horizontalSectionIndex = If(bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.RightToLeft, sectionRowCounts.Count - 1 - sectionRowsCount, sectionRowsCount)
                sectionLeft += horizontalSectionIndex * (sectionMatrixWidth + bubbleLeftVisualMarginMm + bubbleRightVisualMarginMm + sectionGap)
            Else
                ' Uses the offset accumulated at the end of the previous iterations, so the first
                ' section stays at the grid top.
                sectionTop += verticalSectionOffset
            End If

            ' The section number is 1-based, while data-section-row-start is the 0-based absolute
            ' index of the section's first row.
            html.AppendLine(String.Format(InvariantCulture, "<g data-bubble-section=""{0}"" data-section-row-start=""{1}"" data-section-row-count=""{2}"">", sectionRowsCount + 1, globalRowOffset, sectionRows))

            If bubbleGrid.ShowSectionFrames Then
                ' The frame is padded by the same amount on every side around the section matrix,
                ' excluding the visual margins.
                html.AppendLine(String.Format(InvariantCulture, "<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{3}"" fill=""none"" stroke=""{4}"" stroke-width=""{5}"" pointer-events=""none""/>", FormatNumber(sectionLeft - sectionFramePadding), FormatNumber(sectionTop - sectionFramePadding), FormatNumber(sectionMatrixWidth + sectionFramePadding * 2.0R), FormatNumber(sectionMatrixHeightMm + sectionFramePadding * 2.0R), ColorToCss(bubbleGrid.SectionFrameColorArgb), FormatNumber(bubbleGrid.SectionFrameWidthMm)))
            End If

            ' When a row has a question label, its group is opened here and wraps every bubble of
            ' the row. It is closed after the column loop under the same condition, so both tests
            ' must stay in step or the markup nests wrongly.
            For rowIndex = 0 To sectionRows - 1
                Dim absoluteRowIndex = globalRowOffset + rowIndex
                Dim labelItem = FindBubbleQuestionLabel(bubbleGrid, absoluteRowIndex)

                If labelItem IsNot Nothing Then
                    html.AppendLine(String.Format(InvariantCulture, "<g data-bubble-label=""true"" data-label-id=""{0}"" data-label-name=""{1}"" data-parent-grid-id=""{2}"" data-question-order=""{3}"" data-question-type=""{4}"" data-paragraph-order=""{5}"" data-left=""{6}"" data-top=""{7}"" data-width=""{8}"" data-height=""{9}"" pointer-events=""none"">", WebUtility.HtmlEncode(labelItem.Id), WebUtility.HtmlEncode(labelItem.Name), bubbleGridId, labelItem.QuestionOrder.ToString(InvariantCulture), WebUtility.HtmlEncode(labelItem.QuestionType), labelItem.ParagraphOrder.ToString(InvariantCulture), FormatNumber(labelItem.LeftMm), FormatNumber(labelItem.TopMm), FormatNumber(labelItem.WidthMm), FormatNumber(labelItem.HeightMm)))
                End If

                ' A cell with no bubble object is skipped, and it gets no hit rectangle either.
                For targetColumn = 0 To bubbleGrid.ColumnCount - 1
                    Dim bubbleItem = FindBubbleObject(bubbleGrid, absoluteRowIndex, targetColumn)

                    If bubbleItem IsNot Nothing Then
                        Dim bubbleCenterX = bubbleItem.CenterXMm
                        Dim bubbleCenterY = bubbleItem.CenterYMm

                        ' The bubble group copies the grid's lock flag and carries the bubble's
                        ' own bounds, center and ordering data as attributes.
                        html.AppendLine(String.Format(InvariantCulture, "<g data-runtime-object=""bubble"" data-object-id=""{0}"" data-object-name=""{1}"" data-parent-id=""{2}"" data-parent-grid-id=""{3}"" data-question-order=""{4}"" data-question-type=""{5}"" data-paragraph-order=""{6}"" data-bubble-order-index=""{7}"" data-bubble-order=""{8}"" data-left=""{9}"" data-top=""{10}"" data-width=""{11}"" data-height=""{12}"" data-center-x=""{13}"" data-center-y=""{14}"" data-locked=""{15}"" data-location-tag=""{16}"" pointer-events=""none"">", WebUtility.HtmlEncode(bubbleItem.Id), WebUtility.HtmlEncode(bubbleItem.Name), WebUtility.HtmlEncode(bubbleItem.ParentLabelId), bubbleGridId, bubbleItem.QuestionOrder.ToString(InvariantCulture), WebUtility.HtmlEncode(bubbleItem.QuestionType), bubbleItem.ParagraphOrder.ToString(InvariantCulture), bubbleItem.BubbleOrderIndex.ToString(InvariantCulture), WebUtility.HtmlEncode(bubbleItem.BubbleOrder), FormatNumber(bubbleItem.LeftMm), FormatNumber(bubbleItem.TopMm), FormatNumber(bubbleItem.WidthMm), FormatNumber(bubbleItem.HeightMm), FormatNumber(bubbleItem.CenterXMm), FormatNumber(bubbleItem.CenterYMm), If(bubbleGrid.IsLocked, "true", "false"), WebUtility.HtmlEncode(bubbleItem.LocationTag)))
                        ' A square is drawn from center minus radius with side equal to the
                        ' diameter. Center (12, 20) with a 5 mm diameter gives a rect at (9.5,
                        ' 17.5) sized 5. Every other shape value draws a circle.
                        If bubbleGrid.BubbleShape = OMRBubbleShape.Square Then
                            html.AppendLine(String.Format(InvariantCulture, "<rect x=""{0}"" y=""{1}"" width=""{2}"" height=""{2}"" fill=""{3}"" stroke=""{4}"" stroke-width=""{5}"" shape-rendering=""geometricPrecision"" pointer-events=""none""/>", FormatNumber(bubbleCenterX - radiusMm), FormatNumber(bubbleCenterY - radiusMm), FormatNumber(bubbleGrid.BubbleDiameterMm), ColorToCss(bubbleGrid.FillColorArgb), ColorToCss(bubbleGrid.BorderColorArgb), FormatNumber(bubbleGrid.BorderWidthMm)))
                        Else
                            html.AppendLine(String.Format(InvariantCulture, "<circle cx=""{0}"" cy=""{1}"" r=""{2}"" fill=""{3}"" stroke=""{4}"" stroke-width=""{5}"" shape-rendering=""geometricPrecision"" pointer-events=""none""/>", FormatNumber(bubbleCenterX), FormatNumber(bubbleCenterY), FormatNumber(radiusMm), ColorToCss(bubbleGrid.FillColorArgb), ColorToCss(bubbleGrid.BorderColorArgb), FormatNumber(bubbleGrid.BorderWidthMm)))
                        End If

                        ' Prints the bubble's BubbleOrder text centered inside the bubble itself.
                        If bubbleGrid.ShowLabels Then
                            Dim columnLabelText = WebUtility.HtmlEncode(bubbleItem.BubbleOrder)
                            html.AppendLine(String.Format(InvariantCulture, "<text x=""{0}"" y=""{1}"" fill=""{2}"" font-family=""{3}"" font-size=""{4}"" font-weight=""{5}"" text-anchor=""middle"" dominant-baseline=""central"" pointer-events=""none"">{6}</text>", FormatNumber(bubbleCenterX), FormatNumber(bubbleCenterY), ColorToCss(bubbleGrid.LabelColorArgb), WebUtility.HtmlEncode(bubbleGrid.LabelFontFamily), FormatNumber(labelFontSize), labelFontWeightText, columnLabelText))
                        End If

                        html.AppendLine("</g>")

                        ' The per-bubble hit rectangle is written after the bubble group closes,
                        ' so it is a sibling that follows the grid hit rectangle in document order
                        ' and is painted above it. It uses the bubble's box rather than its drawn
                        ' shape.
                        html.AppendLine(String.Format(InvariantCulture, "<rect class=""screen-only"" data-bubble-hit=""true"" data-owner-id=""{0}"" x=""{1}"" y=""{2}"" width=""{3}"" height=""{4}"" fill=""#000000"" fill-opacity=""0.001"" stroke=""none"" pointer-events=""{5}"" style=""cursor:pointer""/>", WebUtility.HtmlEncode(bubbleItem.Id), FormatNumber(bubbleItem.LeftMm), FormatNumber(bubbleItem.TopMm), FormatNumber(bubbleItem.WidthMm), FormatNumber(bubbleItem.HeightMm), If(bubbleGrid.IsLocked, "none", "all")))
                    End If
                Next

                If labelItem IsNot Nothing Then
                    html.AppendLine("</g>")
                End If
            Next

            ' Row axis label placement depends on AnswerOrientation. Row labels are placed below
            ' or to the right when RowLabelPosition is Right, and above or to the left for any
            ' other value.
            If bubbleGrid.ShowRowLabels Then
                For rowIndex = 0 To sectionRows - 1
                    Dim absoluteRowIndex = globalRowOffset + rowIndex
                    Dim axisLabelText = WebUtility.HtmlEncode(GetBubbleGridRowAxisLabel(bubbleGrid, absoluteRowIndex))

                    If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
                        ' In this orientation each row steps along x by VerticalCenterSpacingMm
                        ' from the first bubble center. With section left 10, radius 2.5, spacing
                        ' 6 and row 2, x is 24.5.
                        Dim rowLabelX = sectionLeft + radiusMm + rowIndex * bubbleGrid.VerticalCenterSpacingMm
                        ' The label sits below the matrix, past the frame padding and gap, plus
                        ' half the font size because the text is vertically centered. Top 20,
                        ' height 30, padding 1, gap 2 and font 3 give 54.5.
                        Dim rowLabelY = sectionTop + sectionMatrixHeightMm + sectionFramePadding + axisLabelGap + labelFontSize * 0.5R

                        If bubbleGrid.RowLabelPosition <> OMRBubbleRowLabelPosition.Right Then
                            rowLabelY = sectionTop - sectionFramePadding - axisLabelGap - labelFontSize * 0.5R
                        End If

                        html.AppendLine(String.Format(InvariantCulture, "<text data-runtime-axis-label=""row"" x=""{0}"" y=""{1}"" fill=""{2}"" font-family=""{3}"" font-size=""{4}"" font-weight=""{5}"" text-anchor=""middle"" dominant-baseline=""central"" pointer-events=""none"">{6}</text>", FormatNumber(rowLabelX), FormatNumber(rowLabelY), ColorToCss(bubbleGrid.RowLabelColorArgb), WebUtility.HtmlEncode(bubbleGrid.LabelFontFamily), FormatNumber(labelFontSize), labelFontWeightText, axisLabelText))
                    Else
                        ' Right-positioned labels start just past the matrix and are
                        ' start-anchored. Otherwise they end just before it and are end-anchored,
                        ' so the text grows away from the bubbles.
                        Dim columnLabelX = sectionLeft + sectionMatrixWidth + sectionFramePadding + axisLabelGap
                        Dim columnLabelAnchor = "start"
                        Dim rowLabelY = sectionTop + radiusMm + rowIndex * bubbleGrid.VerticalCenterSpacingMm

                        If bubbleGrid.RowLabelPosition <> OMRBubbleRowLabelPosition.Right Then
                            columnLabelX = sectionLeft - sectionFramePadding - axisLabelGap
                            columnLabelAnchor = "end"
                        End If

                        html.AppendLine(String.Format(InvariantCulture, "<text data-runtime-axis-label=""row"" x=""{0}"" y=""{1}"" fill=""{2}"" font-family=""{3}"" font-size=""{4}"" font-weight=""{5}"" text-anchor=""{6}"" dominant-baseline=""central"" pointer-events=""none"">{7}</text>", FormatNumber(columnLabelX), FormatNumber(rowLabelY), ColorToCss(bubbleGrid.RowLabelColorArgb), WebUtility.HtmlEncode(bubbleGrid.LabelFontFamily), FormatNumber(labelFontSize), labelFontWeightText, columnLabelAnchor, axisLabelText))
                    End If
                Next
            End If

            ' In horizontal orientation, column labels always sit left of the section,
            ' end-anchored, and step down by HorizontalCenterSpacingMm. ColumnLabelPosition is not
            ' read in that branch.
            If bubbleGrid.ShowColumnLabels Then
                If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Horizontal Then
                    Dim rowAxisLabelX = sectionLeft - sectionFramePadding - axisLabelGap

                    For targetColumn = 0 To bubbleGrid.ColumnCount - 1
                        Dim rowAxisLabelY = sectionTop + radiusMm + targetColumn * bubbleGrid.HorizontalCenterSpacingMm
                        Dim rowAxisLabelText = WebUtility.HtmlEncode(GetVisibleBubbleGridColumnLabel(bubbleGrid, targetColumn))
                        html.AppendLine(String.Format(InvariantCulture, "<text data-runtime-axis-label=""column"" x=""{0}"" y=""{1}"" fill=""{2}"" font-family=""{3}"" font-size=""{4}"" font-weight=""{5}"" text-anchor=""end"" dominant-baseline=""central"" pointer-events=""none"">{6}</text>", FormatNumber(rowAxisLabelX), FormatNumber(rowAxisLabelY), ColorToCss(bubbleGrid.ColumnLabelColorArgb), WebUtility.HtmlEncode(bubbleGrid.LabelFontFamily), FormatNumber(labelFontSize), labelFontWeightText, rowAxisLabelText))
                    Next
                Else
                    ' In vertical orientation, labels go below the matrix only for Bottom and
                    ' above it for any other position, offset by half the font size as for row
                    ' labels.
                    Dim columnLabelY = sectionTop + sectionMatrixHeightMm + sectionFramePadding + axisLabelGap + labelFontSize * 0.5R

                    If bubbleGrid.ColumnLabelPosition <> OMRBubbleColumnLabelPosition.Bottom Then
                        columnLabelY = sectionTop - sectionFramePadding - axisLabelGap - labelFontSize * 0.5R
                    End If

                    For targetColumn = 0 To bubbleGrid.ColumnCount - 1
                        Dim columnLabelX = sectionLeft + radiusMm + targetColumn * bubbleGrid.HorizontalCenterSpacingMm
                        Dim columnLabelText = WebUtility.HtmlEncode(GetVisibleBubbleGridColumnLabel(bubbleGrid, targetColumn))
                        html.AppendLine(String.Format(InvariantCulture, "<text data-runtime-axis-label=""column"" x=""{0}"" y=""{1}"" fill=""{2}"" font-family=""{3}"" font-size=""{4}"" font-weight=""{5}"" text-anchor=""middle"" dominant-baseline=""central"" pointer-events=""none"">{6}</text>", FormatNumber(columnLabelX), FormatNumber(columnLabelY), ColorToCss(bubbleGrid.ColumnLabelColorArgb), WebUtility.HtmlEncode(bubbleGrid.LabelFontFamily), FormatNumber(labelFontSize), labelFontWeightText, columnLabelText))
                    Next
                End If
            End If

            html.AppendLine("</g>")
            ' Advances the absolute row numbering for the next section.
            globalRowOffset += sectionRows

            If bubbleGrid.SectionDirection = OMRBubbleGridSectionDirection.Vertical Then
                ' The section height is always added, but margins and gap are added only between
                ' sections, not after the last one. Heights of 30 with margins 1 and 1 and gap 4
                ' put the second section 36 mm below the first.
                verticalSectionOffset += sectionMatrixHeightMm
                If sectionRowsCount < sectionRowCounts.Count - 1 Then verticalSectionOffset += bubbleTopVisualMarginMm + bubbleBottomVisualMarginMm + sectionGap
            End If
        Next

        ' Closes the outer grid group opened before the hit rectangle.
        html.AppendLine("</g>")
    End Sub

    Private Sub AppendPersistentTextsSvg(html As StringBuilder)
        If html Is Nothing Then Throw New ArgumentNullException(NameOf(html))
        ' A missing layout, a missing list or an empty list writes nothing.
        If _currentLayout Is Nothing OrElse _currentLayout.Texts Is Nothing OrElse _currentLayout.Texts.Count = 0 Then Return

        ' Sorts a copy, so the layout's own list keeps its order.
        Dim texts As New List(Of OMRTextLayoutItem)(_currentLayout.Texts)
        ' Null entries sort first, then items by ascending ZIndex, so items written later (higher
        ' ZIndex) are painted on top. A case-insensitive Id tie-break keeps the order fixed when
        ' ZIndex values are equal.
        texts.Sort(
            Function(leftItem, rightItem)
                If leftItem Is Nothing AndAlso rightItem Is Nothing Then Return 0
                If leftItem Is Nothing Then Return -1
                If rightItem Is Nothing Then Return 1

                Dim byZ = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                If byZ <> 0 Then Return byZ

                Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Id, rightItem.Id)
            End Function)

        For Each item In texts
            ' Null and hidden items are skipped only after sorting, so they never affect the order
            ' of the others.
            If item Is Nothing OrElse Not item.IsVisible Then Continue For
            AppendPersistentTextSvg(html, item)
        Next
    End Sub
    ''' <summary>
    ''' Splits into text elements rather than chars, so surrogate pairs and combining sequences are
    ''' never cut apart. Null gives an empty list.
    ''' </summary>
    Private Shared Function GetUnicodeTextElements(content As String) As List(Of String)
        Dim items As New List(Of String)

        Dim enumerator As TextElementEnumerator = StringInfo.GetTextElementEnumerator(If(content, String.Empty))
        While enumerator.MoveNext()
            items.Add(enumerator.GetTextElement())
        End While

        Return items
    End Function

    ''' <summary>
    ''' CRLF and CR are first turned into LF, so a CRLF counts as one break and is not counted as
    ''' content; "ab" CRLF "c" gives 3.
    ''' </summary>
    Private Shared Function GetUnicodeTextElementCountWithoutLineBreaks(content As String) As Integer
        Dim normalized = If(content, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim count = 0

        For Each line In normalized.Split(CChar(vbLf))
            count += GetUnicodeTextElements(line).Count
        Next

        Return count
    End Function

    ''' <summary>
    ''' Maps a character position to an ARGB color. Positions of zero or below are dropped, and a
    ''' later override for the same position replaces an earlier one. Data-field texts always get an
    ''' empty map.
    ''' </summary>
    Private Shared Function BuildCharacterColorLookup(textItem As OMRTextLayoutItem) As Dictionary(Of Integer, Integer)
        Dim colorLookup As New Dictionary(Of Integer, Integer)

        If textItem Is Nothing OrElse textItem.ContentSource = OMRTextContentSource.DataField OrElse textItem.CharacterColorOverrides Is Nothing Then Return colorLookup

        For Each colorOverride In textItem.CharacterColorOverrides
            If colorOverride Is Nothing Then Continue For
            If colorOverride.Position <= 0 Then Continue For
            colorLookup(colorOverride.Position) = colorOverride.ColorArgb
        Next

        Return colorLookup
    End Function
    ''' <summary>
    ''' Resolve runtime text lines with the same wrapping rules as the design surface.
    ''' </summary>
    ''' <param name="item">Text layout item.</param>
    ''' <param name="content">Resolved text content.</param>
    ''' <returns>Runtime text lines.</returns>
    Private Shared Function GetPersistentTextDisplayLines(item As OMRTextLayoutItem, content As String) As String()
        ' Normalizes all line endings to LF before splitting, so these hard breaks are the
        ' starting lines for every path below.
        Dim plainLines = (If(content, String.Empty)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(CChar(vbLf))

        ' Only text blocks are wrapped; other items keep just their hard line breaks.
        If item Is Nothing OrElse Not item.IsTextBlock Then
            Return plainLines
        End If

        ' Persisted line starts are reused only when there are at least two of them and the stored
        ' visual width is within 0.15 mm of the current width. Otherwise the text is measured
        ' again.
        If item.TextBlockVisualLineStarts IsNot Nothing AndAlso
           item.TextBlockVisualLineStarts.Count > 1 AndAlso
           Math.Abs(item.TextBlockVisualWidthMm - item.WidthMm) < 0.15R Then
            ' Out-of-range starts are dropped, duplicates removed and the rest sorted. If the
            ' result does not begin at 0, control falls through to measurement.
            Dim persistedLineStarts = item.TextBlockVisualLineStarts.
                Where(Function(value) value >= 0 AndAlso value <= content.Length).
                Distinct().
                OrderBy(Function(value) value).
                ToList()

            If persistedLineStarts.Count > 0 AndAlso persistedLineStarts(0) = 0 Then
                Dim runtimeLines As New List(Of String)

                For persistedIndex = 0 To persistedLineStarts.Count - 1
                    Dim lineStart = persistedLineStarts(persistedIndex)
                    ' Each line runs to the next start or to the end of the content, and one
                    ' trailing LF is removed. Content "ab", LF, "cd" with starts {0, 3} gives "ab"
                    ' and "cd".
                    Dim lineEnd = If(persistedIndex + 1 < persistedLineStarts.Count, persistedLineStarts(persistedIndex + 1), content.Length)
                    Dim lineText = content.Substring(lineStart, Math.Max(0, lineEnd - lineStart))
                    If lineText.EndsWith(vbLf, StringComparison.Ordinal) Then
                        lineText = lineText.Substring(0, lineText.Length - 1)
                    End If
                    runtimeLines.Add(lineText)
                Next

                Return runtimeLines.ToArray()
            End If
        End If

        ' The span path measures with a regular font, ignoring bold and italic, and uses a 0.9
        ' width factor.
        If item.TextBlockSpans IsNot Nothing AndAlso item.TextBlockSpans.Count > 0 Then
            Dim wrappedSpanLines As New List(Of String)

            Try
                Using measureBitmap As New Bitmap(1, 1)
                    Using measureGraphics = Graphics.FromImage(measureBitmap)
                        ' The font size is clamped to 4..144 pt, and a blank family falls back to
                        ' Segoe UI.
                        Using measureFont As New Font(If(String.IsNullOrWhiteSpace(item.FontFamily), "Segoe UI", item.FontFamily), CSng(Math.Max(4.0R, Math.Min(144.0R, item.FontSizePt))), FontStyle.Regular, GraphicsUnit.Point)
                            ' Converts millimeters to device pixels with a minimum of 8 mm. At 96
                            ' DPI, 50 mm is about 189 px, and the 0.9 factor leaves about 170 px.
                            Dim availableWidth = CSng(Math.Max(8.0R, item.WidthMm) * measureGraphics.DpiX / 25.4R * 0.9R)

                            For Each logicalLine In plainLines
                                If logicalLine.Length = 0 Then
                                    wrappedSpanLines.Add(String.Empty)
                                    Continue For
                                End If

                                Dim currentLine = String.Empty

                                ' Alternates whitespace runs and non-whitespace runs, so joining
                                ' the tokens rebuilds the line exactly and original spacing is
                                ' kept.
                                For Each tokenMatch As Match In Regex.Matches(logicalLine, "\s+|\S+")
                                    Dim token = tokenMatch.Value
                                    Dim candidate = currentLine + token

                                    If measureGraphics.MeasureString(candidate, measureFont).Width <= availableWidth Then
                                        currentLine = candidate
                                        Continue For
                                    End If

                                    ' A token that does not fit first flushes the current line,
                                    ' then is broken per text element wherever the next element
                                    ' would overflow.
                                    If currentLine.Length > 0 Then
                                        wrappedSpanLines.Add(currentLine)
                                        currentLine = String.Empty
                                    End If

                                    For Each currentChar In GetUnicodeTextElements(token)
                                        If currentLine.Length > 0 AndAlso measureGraphics.MeasureString(currentLine + currentChar, measureFont).Width > availableWidth Then
                                            wrappedSpanLines.Add(currentLine)
                                            currentLine = String.Empty
                                        End If

                                        currentLine += currentChar
                                    Next
                                Next

                                ' The remainder is always added, so a logical line yields at least
                                ' one output line.
                                wrappedSpanLines.Add(currentLine)
                            Next
                        End Using
                    End Using
                End Using

                Return wrappedSpanLines.ToArray()
            Catch ex As Exception
                Return plainLines
            End Try
        End If

        ' The plain path measures with the item's bold and italic style and uses a 0.93 width
        ' factor.
        Dim wrappedLines As New List(Of String)

        Try
            Using measureBitmap As New Bitmap(1, 1)
                Using measureGraphics = Graphics.FromImage(measureBitmap)
                    Dim textFontStyle As FontStyle = FontStyle.Regular
                    If item.IsBold Then textFontStyle = textFontStyle Or FontStyle.Bold
                    If item.IsItalic Then textFontStyle = textFontStyle Or FontStyle.Italic

                    Using measureFont As New Font(If(String.IsNullOrWhiteSpace(item.FontFamily), "Segoe UI", item.FontFamily), CSng(Math.Max(4.0R, Math.Min(144.0R, item.FontSizePt))), textFontStyle, GraphicsUnit.Point)
                        Dim availableWidth = CSng(Math.Max(8.0R, item.WidthMm) * measureGraphics.DpiX / 25.4R * 0.93R)

                        For Each logicalLine In plainLines
                            If logicalLine.Length = 0 Then
                                wrappedLines.Add(String.Empty)
                                Continue For
                            End If

                            Dim currentLine = String.Empty
                            ' Trimming and splitting on whitespace runs means words are rejoined
                            ' with single spaces, so leading, trailing and repeated spaces are
                            ' lost. An all-space line yields one empty word, which is skipped, so
                            ' it becomes an empty line.
                            Dim words = Regex.Split(logicalLine.Trim(), "\s+")

                            For Each wordText In words
                                If wordText.Length = 0 Then Continue For
                                ' For current "the" and word "cat", the candidate is "the cat". It
                                ' is kept only if its measured width fits.
                                Dim candidate = If(currentLine.Length = 0, wordText, currentLine & " " & wordText)
                                Dim candidateWidth = measureGraphics.MeasureString(candidate, measureFont).Width

                                If candidateWidth <= availableWidth Then
                                    currentLine = candidate
                                    Continue For
                                End If

                                If currentLine.Length > 0 Then
                                    wrappedLines.Add(currentLine)
                                    currentLine = String.Empty
                                End If

                                For Each currentChar In GetUnicodeTextElements(wordText)
                                    If currentLine.Length > 0 AndAlso measureGraphics.MeasureString(currentLine & currentChar, measureFont).Width > availableWidth Then
                                        wrappedLines.Add(currentLine)
                                        currentLine = String.Empty
                                    End If

                                    currentLine &= currentChar
                                Next
                            Next

                            wrappedLines.Add(currentLine)
                        Next
                    End Using
                End Using
            End Using

            Return wrappedLines.ToArray()
        Catch ex As Exception
            Return plainLines
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Resolves the design-time text first and measures that.
    ''' </summary>
    Friend Shared Function GetTextLogicalHeightMillimeters(textItem As OMRTextLayoutItem) As Double
        Return GetTextLogicalHeightMillimeters(textItem, OMRDataBindingResolver.ResolveDesignTimeText(textItem))
    End Function

    Friend Shared Function GetTextLogicalHeightMillimeters(textItem As OMRTextLayoutItem, displayContent As String) As Double
        ' A null item reports 1 mm.
        If textItem Is Nothing Then Return 1.0R

        ' Converts points to millimeters with a 0.5 mm floor, then applies 1.28 line spacing. 10
        ' pt is about 3.53 mm, giving about 4.52 mm per line, so three display lines give about
        ' 13.55 mm.
        Dim singleLineHeightMm = Math.Max(0.5R, textItem.FontSizePt * 25.4R / 72.0R) * 1.28R
        Dim normalizedContent = (If(displayContent, String.Empty)).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        Dim displayLineCount = Math.Max(1, GetPersistentTextDisplayLines(textItem, normalizedContent).Length)

        Return Math.Max(singleLineHeightMm, singleLineHeightMm * displayLineCount)
    End Function


End Class
