' Turns stored layout items into drawable data: it estimates an auto-fit font size for table
' cells, maps a visual table cell to its entry in the table's flat text list, and regenerates a
' bubble grid's question labels and bubbles from the grid's geometry. The shared lookup helpers
' search the lists filled by that regeneration, so they only find objects after
' RebuildBubbleObjectHierarchy has run for the grid. Each label records the ids of its bubbles,
' and FindBubbleQuestionLabel resolves those ids back through the grid's bubble list. The instance
' method emits SVG for the visible bubble grids of the current layout, in stacking order.
Imports System.Text

Partial Public NotInheritable Class OMRPageSurface

    ''' <summary>
    ''' Returns the smaller of the requested size and limits derived from a rough text box: each
    ''' text element is taken as 0.62 font sizes wide, and each line after the first adds 1.2 font
    ''' sizes of height. Example: a 20×10 mm cell with 1 mm padding leaves 18×8 mm; a 3-line text
    ''' whose longest line has 10 elements gives 18/6.2≈2.90 for width and 8/3.4≈2.35 for height, so
    ''' a requested 4 mm becomes 2.35 mm.
    ''' </summary>
    Private Shared Function GetPersistentTableCellFontSizeMillimeters(tableItem As OMRTableLayoutItem,
                                                                     normalizedText As String,
                                                                     cellWidthMm As Double,
                                                                     cellHeightMm As Double,
                                                                     requestedFontSizeMm As Double,
                                                                     cellPaddingMm As Double) As Double
        ' The 0.5 mm floor keeps a zero or negative request from producing an unusable size, even
        ' when auto-fit is off.
        Dim maximumFontSizeMm = Math.Max(0.5, requestedFontSizeMm)

        ' Without a table item or with auto-fit disabled, no text measuring happens and the
        ' clamped request is returned unchanged.
        If tableItem Is Nothing OrElse Not tableItem.AutoFitText Then
            Return maximumFontSizeMm
        End If

        ' Negative padding counts as zero, and padding is removed from both sides. The 0.5 mm
        ' floor keeps the later divisions from using zero or negative space.
        Dim availableWidthMm = Math.Max(0.5, cellWidthMm - Math.Max(0.0, cellPaddingMm) * 2.0)
        Dim availableHeightMm = Math.Max(0.5, cellHeightMm - Math.Max(0.0, cellPaddingMm) * 2.0)
        ' Only LF splits lines, so any CR left in the text stays inside a line and counts toward
        ' its length. Null text becomes a single empty line.
        Dim lines = (If(normalizedText, String.Empty)).Split(New String() {vbLf}, StringSplitOptions.None)
        Dim lineCount = Math.Max(1, lines.Length)
        Dim maximumLineLength = 1

        For Each line In lines
            ' Counting text elements makes a combining sequence or surrogate pair count as one
            ' character. An empty line still counts as 1, so the width divisor is never zero.
            Dim lineLength = Math.Max(1, New Globalization.StringInfo(If(line, String.Empty)).LengthInTextElements)
            maximumLineLength = Math.Max(maximumLineLength, lineLength)
        Next

        Dim widthLimitedFontSizeMm = availableWidthMm / (maximumLineLength * 0.62)
        Dim requiredLineHeightMultiplier = 1.0 + (lineCount - 1) * 1.2
        Dim heightLimitedFontSizeMm = availableHeightMm / requiredLineHeightMultiplier

        ' The result never exceeds the requested size, and never drops below 0.5 mm even when the
        ' text cannot fit.
        Return Math.Max(0.5, Math.Min(maximumFontSizeMm, Math.Min(widthLimitedFontSizeMm, heightLimitedFontSizeMm)))
    End Function

    ''' <summary>
    ''' Converts a visual row and column into an index in the flat CellTexts list. Example with 3
    ''' rows and 4 columns, right-to-left, row 1, column 0: the display column is 3, so
    ''' down-then-across gives 3*3+1=10 and across-then-down gives 1*4+3=7.
    ''' </summary>
    Private Shared Function GetPersistentTableCellText(tableItem As OMRTableLayoutItem,
                                                      rowIndex As Integer,
                                                      columnIndex As Integer) As String
        If tableItem Is Nothing OrElse tableItem.CellTexts Is Nothing Then
            Return String.Empty
        End If

        ' Counts below 1 are treated as 1 so the index arithmetic stays non-negative for valid
        ' indexes.
        Dim rowCount = Math.Max(1, tableItem.RowCount)
        Dim columnCount = Math.Max(1, tableItem.ColumnCount)
        Dim displayColumn = If(tableItem.HorizontalOrder = OMRTableHorizontalOrder.RightToLeft,
                               columnCount - 1 - columnIndex,
                               columnIndex)
        Dim cellIndex = If(tableItem.FillDirection = OMRTableFillDirection.DownThenAcross,
                           displayColumn * rowCount + rowIndex,
                           rowIndex * columnCount + displayColumn)

        ' An index outside the list yields an empty string, so a CellTexts list shorter than the
        ' grid renders blank cells instead of failing.
        If cellIndex < 0 OrElse cellIndex >= tableItem.CellTexts.Count Then
            Return String.Empty
        End If

        Return If(tableItem.CellTexts(cellIndex), String.Empty)
    End Function

    ''' <summary>
    ''' Discards and regenerates every question label and bubble from the grid's current settings.
    ''' Existing lists are cleared in place rather than replaced, so other references to them see
    ''' the rebuilt contents.
    ''' </summary>
    Friend Shared Sub RebuildBubbleObjectHierarchy(bubbleGrid As OMRBubbleGridLayoutItem)
        If bubbleGrid Is Nothing Then
            Return
        End If

        If bubbleGrid.BubbleQuestionLabels Is Nothing Then
            bubbleGrid.BubbleQuestionLabels = New List(Of OMRBubbleQuestionLabelLayoutItem)()
        Else
            bubbleGrid.BubbleQuestionLabels.Clear()
        End If

        If bubbleGrid.BubbleItems Is Nothing Then
            bubbleGrid.BubbleItems = New List(Of OMRBubbleLayoutItem)()
        Else
            bubbleGrid.BubbleItems.Clear()
        End If

        ' Sections take consecutive runs of physical rows. The per-section row counts drive both
        ' the outer loop and the running paragraphStartRow.
        Dim sectionRowCounts = GetBubbleGridSectionRowCounts(bubbleGrid)
        Dim sectionMatrixWidthMm = GetBubbleGridSectionMatrixWidthMillimeters(bubbleGrid)
        Dim leftVisualMarginMm = GetBubbleGridLeftVisualMarginMillimeters(bubbleGrid)
        Dim rightVisualMarginMm = GetBubbleGridRightVisualMarginMillimeters(bubbleGrid)
        Dim topVisualMarginMm = GetBubbleGridTopVisualMarginMillimeters(bubbleGrid)
        Dim bottomVisualMarginMm = GetBubbleGridBottomVisualMarginMillimeters(bubbleGrid)
        Dim bubbleRadiusMm = bubbleGrid.BubbleDiameterMm / 2.0
        Dim sectionGapMm = Math.Max(0.0, bubbleGrid.SectionGapMm)
        Dim paragraphStartRow = 0
        Dim verticalSectionOffsetMm = 0.0

        For sectionIndex = 0 To sectionRowCounts.Count - 1
            Dim sectionRowCount = sectionRowCounts(sectionIndex)
            Dim sectionMatrixHeightMm = GetBubbleGridSectionMatrixHeightMillimeters(bubbleGrid, sectionRowCount)
            Dim matrixLeftMm = bubbleGrid.LeftMm
            Dim matrixTopMm = bubbleGrid.TopMm

            ' Horizontal sections sit side by side with a stride of matrix width plus both side
            ' margins plus the gap. Example: width 30, margins 2 and 2, gap 5 gives 39 mm; with
            ' three sections right-to-left, section 0 is placed 78 mm from LeftMm.
            If bubbleGrid.SectionDirection = OMRBubbleGridSectionDirection.Horizontal Then
                Dim displaySectionIndex = If(bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.RightToLeft,
                                             sectionRowCounts.Count - 1 - sectionIndex,
                                             sectionIndex)
                matrixLeftMm += displaySectionIndex * (sectionMatrixWidthMm + leftVisualMarginMm + rightVisualMarginMm + sectionGapMm)
            Else
                ' Vertical sections stack downward using the offset accumulated at the end of each
                ' earlier section.
                matrixTopMm += verticalSectionOffsetMm
            End If

            For sectionRowOffset = 0 To sectionRowCount - 1
                Dim physicalRow = paragraphStartRow + sectionRowOffset
                ' Bottom-to-top grids number from the last row. With RowCount 10, physical row 0
                ' gets vertical index 9 and so order 10.
                Dim verticalIndex = If(bubbleGrid.VerticalDirection = OMRBubbleVerticalDirection.TopToBottom,
                                       physicalRow,
                                       bubbleGrid.RowCount - 1 - physicalRow)
                Dim questionType = String.Empty
                If bubbleGrid.AutoGenerated AndAlso Not String.IsNullOrWhiteSpace(bubbleGrid.AutoGenerationQuestionType) Then
                    Select Case bubbleGrid.AutoGenerationQuestionType.Trim().ToLowerInvariant()
                        Case "truefalse", "true/false", "true-false"
                            questionType = "TrueFalse"
                        Case "multiplechoice", "multiple-choice", "multipleresponse"
                            questionType = "MultipleChoice"
                        Case "matching"
                            questionType = "Matching"
                        Case "fillblank", "fill-blank"
                            questionType = "FillBlank"
                        Case "wordbank", "word-bank"
                            questionType = "WordBank"
                    End Select
                End If

                ' A two-column grid without a recognised type is treated as true/false; any other
                ' column count is treated as multiple choice.
                If questionType.Length = 0 Then
                    questionType = If(bubbleGrid.ColumnCount = 2, "TrueFalse", "MultipleChoice")
                End If

                Dim questionOrder As Integer
                Dim paragraphOrder As Integer
                ' For true/false, every row is a paragraph of question 1. For other types, each
                ' row is its own question with paragraph 1.
                If questionType = "TrueFalse" Then
                    questionOrder = 1
                    paragraphOrder = Math.Max(1, verticalIndex + 1)
                Else
                    questionOrder = Math.Max(1, verticalIndex + 1)
                    paragraphOrder = 1
                End If

                ' Orders are zero-padded to three digits, e.g. "<grid id>_label_Q003_P001". Values
                ' above 999 simply produce longer text.
                Dim questionLabelId = bubbleGrid.Id & "_label_Q" & questionOrder.ToString("000", InvariantCulture) & "_P" & paragraphOrder.ToString("000", InvariantCulture)
                Dim labelLeftMm As Double
                Dim labelTopMm As Double
                Dim labelWidthMm As Double
                Dim labelHeightMm As Double

                ' Vertical orientation swaps the axes: rows advance along X by
                ' VerticalCenterSpacingMm, and choices run down Y by HorizontalCenterSpacingMm.
                ' The label box therefore spans one bubble column.
                If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                    labelLeftMm = matrixLeftMm + sectionRowOffset * bubbleGrid.VerticalCenterSpacingMm
                    labelTopMm = matrixTopMm
                    labelWidthMm = bubbleGrid.BubbleDiameterMm
                    ' The span covers the first bubble plus one spacing per additional choice.
                    ' Example: 5 choices, 5 mm diameter and 7 mm spacing give 5+4*7=33 mm.
                    labelHeightMm = bubbleGrid.BubbleDiameterMm + Math.Max(0, bubbleGrid.ColumnCount - 1) * bubbleGrid.HorizontalCenterSpacingMm
                Else
                    labelLeftMm = matrixLeftMm
                    labelTopMm = matrixTopMm + sectionRowOffset * bubbleGrid.VerticalCenterSpacingMm
                    labelWidthMm = bubbleGrid.BubbleDiameterMm + Math.Max(0, bubbleGrid.ColumnCount - 1) * bubbleGrid.HorizontalCenterSpacingMm
                    labelHeightMm = bubbleGrid.BubbleDiameterMm
                End If

                Dim questionLabel = New OMRBubbleQuestionLabelLayoutItem() With {
                    .Id = questionLabelId,
                    .Name = "Q" & questionOrder.ToString("000", InvariantCulture) & "-P" & paragraphOrder.ToString("000", InvariantCulture),
                    .ParentGridId = bubbleGrid.Id,
                    .QuestionOrder = questionOrder,
                    .QuestionType = questionType,
                    .ParagraphOrder = paragraphOrder,
                    .LeftMm = labelLeftMm,
                    .TopMm = labelTopMm,
                    .WidthMm = labelWidthMm,
                    .HeightMm = labelHeightMm
                }

                For columnIndex = 0 To bubbleGrid.ColumnCount - 1
                    Dim centerXMm As Double
                    Dim centerYMm As Double
                    If bubbleGrid.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                        ' Centers are offset by the radius so that the matrix origin is the
                        ' top-left edge of the first bubble, not its center.
                        centerXMm = matrixLeftMm + bubbleRadiusMm + sectionRowOffset * bubbleGrid.VerticalCenterSpacingMm
                        centerYMm = matrixTopMm + bubbleRadiusMm + columnIndex * bubbleGrid.HorizontalCenterSpacingMm
                    Else
                        centerXMm = matrixLeftMm + bubbleRadiusMm + columnIndex * bubbleGrid.HorizontalCenterSpacingMm
                        centerYMm = matrixTopMm + bubbleRadiusMm + sectionRowOffset * bubbleGrid.VerticalCenterSpacingMm
                    End If

                    ' For right-to-left grids the first visual choice is the last physical column,
                    ' so B01 always names the choice read first.
                    Dim displayColumnIndex = If(bubbleGrid.HorizontalDirection = OMRBubbleHorizontalDirection.LeftToRight,
                                                columnIndex,
                                                bubbleGrid.ColumnCount - 1 - columnIndex)
                    Dim bubbleOrderIndex = Math.Max(1, displayColumnIndex + 1)
                    ' The default label is keyed by physical position. The essay score label and
                    ' the true/false letters below override it in that order.
                    Dim bubbleOrder = GetBubbleGridLabel(bubbleGrid, physicalRow, columnIndex)
                    If String.Equals(bubbleGrid.AutoGenerationQuestionType, "Essay", StringComparison.OrdinalIgnoreCase) Then
                        Dim essayScoreLabel = GetEssayBubbleScoreLabel(bubbleGrid, columnIndex)
                        If essayScoreLabel.Length > 0 Then
                            bubbleOrder = essayScoreLabel
                        End If
                    End If

                    ' True/false labels depend only on display position: display column 0 is "T"
                    ' and every other column is "F", whatever was computed above.
                    If questionType = "TrueFalse" Then
                        bubbleOrder = If(displayColumnIndex = 0, "T", "F")
                    End If

                    ' Invariant culture keeps a period as the decimal separator in the tag,
                    ' whatever the machine's locale.
                    Dim locationTag = String.Format(InvariantCulture,
                                                    "left={0}; top={1}; width={2}; height={3}",
                                                    centerXMm - bubbleRadiusMm,
                                                    centerYMm - bubbleRadiusMm,
                                                    bubbleGrid.BubbleDiameterMm,
                                                    bubbleGrid.BubbleDiameterMm)
                    Dim bubbleName = "Q" & questionOrder.ToString("000", InvariantCulture) & "-P" & paragraphOrder.ToString("000", InvariantCulture) & "-B" & bubbleOrderIndex.ToString("00", InvariantCulture)
                    ' The id repeats the name's numbering, e.g. "<grid id>_bubble_001_001_02". Two
                    ' rows that map to the same question and paragraph orders would therefore
                    ' produce the same id.
                    Dim bubbleItem = New OMRBubbleLayoutItem() With {
                        .Id = bubbleGrid.Id & "_bubble_" & questionOrder.ToString("000", InvariantCulture) & "_" & paragraphOrder.ToString("000", InvariantCulture) & "_" & bubbleOrderIndex.ToString("00", InvariantCulture),
                        .Name = bubbleName,
                        .ParentLabelId = questionLabel.Id,
                        .QuestionOrder = questionOrder,
                        .QuestionType = questionType,
                        .ParagraphOrder = paragraphOrder,
                        .BubbleOrderIndex = bubbleOrderIndex,
                        .BubbleOrder = If(bubbleOrder, String.Empty),
                        .PhysicalRow = physicalRow,
                        .PhysicalColumn = columnIndex,
                        .LeftMm = centerXMm - bubbleRadiusMm,
                        .TopMm = centerYMm - bubbleRadiusMm,
                        .WidthMm = bubbleGrid.BubbleDiameterMm,
                        .HeightMm = bubbleGrid.BubbleDiameterMm,
                        .CenterXMm = centerXMm,
                        .CenterYMm = centerYMm,
                        .LocationTag = locationTag,
                        .IsVisible = bubbleGrid.IsVisible,
                        .IsLocked = bubbleGrid.IsLocked
                    }

                    ' Adding the id to the label is the only link from label to bubble, and
                    ' FindBubbleQuestionLabel relies on it.
                    bubbleGrid.BubbleItems.Add(bubbleItem)
                    questionLabel.BubbleIds.Add(bubbleItem.Id)
                Next

                ' The label is added after its bubbles, so the label list stays in the same row
                ' order as the bubble list.
                bubbleGrid.BubbleQuestionLabels.Add(questionLabel)
            Next

            ' The next section continues numbering from the first physical row after this one.
            paragraphStartRow += sectionRowCount

            If bubbleGrid.SectionDirection = OMRBubbleGridSectionDirection.Vertical Then
                verticalSectionOffsetMm += sectionMatrixHeightMm
                ' Margins and gap are added only between sections, so the total offset carries no
                ' trailing spacing after the last section.
                If sectionIndex < sectionRowCounts.Count - 1 Then
                    verticalSectionOffsetMm += topVisualMarginMm + bottomVisualMarginMm + sectionGapMm
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first label that owns a bubble in the given physical row. Each owned id is
    ''' resolved with a linear search of BubbleItems, so the cost grows with labels × ids × bubbles.
    ''' Returns Nothing before a rebuild or when no bubble matches.
    ''' </summary>
    Friend Shared Function FindBubbleQuestionLabel(bubbleGrid As OMRBubbleGridLayoutItem, physicalRow As Integer) As OMRBubbleQuestionLabelLayoutItem
        If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleQuestionLabels Is Nothing Then
            Return Nothing
        End If

        For Each questionLabel In bubbleGrid.BubbleQuestionLabels
            If questionLabel Is Nothing OrElse questionLabel.BubbleIds Is Nothing OrElse questionLabel.BubbleIds.Count = 0 Then
                Continue For
            End If

            For Each bubbleId In questionLabel.BubbleIds
                Dim bubbleItem = FindBubbleObjectById(bubbleGrid, bubbleId)
                If bubbleItem IsNot Nothing AndAlso bubbleItem.PhysicalRow = physicalRow Then
                    Return questionLabel
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Linear scan that returns the first bubble at the given physical position, or Nothing.
    ''' </summary>
    Friend Shared Function FindBubbleObject(bubbleGrid As OMRBubbleGridLayoutItem, physicalRow As Integer, physicalColumn As Integer) As OMRBubbleLayoutItem
        If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing Then
            Return Nothing
        End If

        For Each item In bubbleGrid.BubbleItems
            If item IsNot Nothing AndAlso item.PhysicalRow = physicalRow AndAlso item.PhysicalColumn = physicalColumn Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Ids are compared case-insensitively. A blank id returns Nothing without scanning.
    ''' </summary>
    Friend Shared Function FindBubbleObjectById(bubbleGrid As OMRBubbleGridLayoutItem, objectId As String) As OMRBubbleLayoutItem
        If bubbleGrid Is Nothing OrElse bubbleGrid.BubbleItems Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In bubbleGrid.BubbleItems
            If item IsNot Nothing AndAlso String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Private Sub AppendPersistentBubbleGridsSvg(html As StringBuilder)
        If html Is Nothing OrElse _currentLayout Is Nothing OrElse _currentLayout.BubbleGrids Is Nothing Then
            Return
        End If

        ' Sorting a copy leaves the layout's own list order untouched.
        Dim bubbleGrids = New List(Of OMRBubbleGridLayoutItem)(_currentLayout.BubbleGrids)
        ' Null grids sort last. Lower ZIndex is appended first, so later grids paint over earlier
        ' ones in SVG document order. Equal ZIndex values are ordered by name, ignoring case.
        bubbleGrids.Sort(Function(leftItem, rightItem)
                             If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                                 Return 0
                             End If

                             If leftItem Is Nothing Then
                                 Return 1
                             End If

                             If rightItem Is Nothing Then
                                 Return -1
                             End If

                             Dim zComparison = leftItem.ZIndex.CompareTo(rightItem.ZIndex)
                             If zComparison <> 0 Then
                                 Return zComparison
                             End If

                             Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                         End Function)

        For Each bubbleGrid In bubbleGrids
            ' Hidden grids produce no SVG at all, not merely hidden elements.
            If bubbleGrid Is Nothing OrElse Not bubbleGrid.IsVisible Then
                Continue For
            End If

            AppendPersistentBubbleGridSvg(html, bubbleGrid)
        Next
    End Sub

End Class
