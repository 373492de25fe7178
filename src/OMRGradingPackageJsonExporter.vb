' Turns a template layout into one compact JSON package for grading: page size, registration
' marks, bubble grids with computed bubble centres, highlight shapes snapped to bubbles, per-row
' scores and essay score groups. BuildJson drives the steps. Essay groups are validated first, and
' any InvalidOperationException they raise turns the whole result into an empty string. Bubble
' coordinates are computed once and then shared by grid export, highlight snapping and
' question-bank score lookup. Scores taken from the question bank replace grid default scores
' under the same "gridId|row" key.
Imports System.Globalization
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public NotInheritable Class OMRGradingPackageJsonExporter
    ''' <summary>
    ''' Written as "schemaVersion" to describe this package's shape. It is separate from the
    ''' layout's own version, which is emitted as "sourceSchemaVersion".
    ''' </summary>
    Private Const MobilePackageSchemaVersion As Integer = 1
    ''' <summary>
    ''' Shapes whose trimmed id or name starts with one of these prefixes, ignoring case, are
    ''' treated as highlights by IsPinkCorrectionShape.
    ''' </summary>
    Private Const BubbleHighlightIdPrefix As String = "bubblehighlight_"
    Private Const BubbleHighlightNamePrefix As String = "BubbleHighlight_"

    ''' <summary>
    ''' All members are Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty string for a null layout or for an essay grid that fails validation.
    ''' Otherwise it returns a single-line JSON object.
    ''' </summary>
    Public Shared Function BuildJson(layout As OMRTemplateLayoutDefinition) As String
        If layout Is Nothing Then Return String.Empty

        Dim essayGroups As List(Of Object) = Nothing
        ' Runs before any other builder so that an unsupported essay grid stops the export early.
        ' Only InvalidOperationException is caught here.
        Try
            essayGroups = BuildEssayScoreGroups(layout)
        Catch ex As InvalidOperationException
            Return String.Empty
        End Try

        ' Computed once. The same list feeds the grid export, highlight snapping and bank score
        ' resolution, so all of them see identical bubble ids and centres.
        Dim allBubbles = BuildBubbleCoordinates(layout)

        Dim registrationMarks = BuildRegistrationMarks(layout)
        Dim bubbleGrids = BuildBubbleGrids(layout, allBubbles)
        Dim pinkCorrections = BuildPinkCorrections(layout, allBubbles)
        Dim rowScores = BuildGridRowScores(layout)
        ' Must run after BuildPinkCorrections, because it reads each correction's resolved
        ' "bubbleId" and bank fields.
        Dim bankScores = BuildQuestionBankRowScores(pinkCorrections, allBubbles)

        ' Both dictionaries use "gridId|row" keys, so a bank score overwrites the grid's default
        ' score for that row. Rows missing from bankScores keep their default.
        For Each kvp In bankScores
            rowScores(kvp.Key) = kvp.Value
        Next

        ' Collects each distinct snapped bubble id in correction order, ignoring case. Corrections
        ' that did not snap to a bubble carry an empty id and are skipped.
        Dim correctBubbleIds As New List(Of String)()
        Dim seenCorrect As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each correction In pinkCorrections
            Dim dictionaryItem = TryCast(correction, Dictionary(Of String, Object))
            If dictionaryItem Is Nothing Then Continue For
            Dim bubbleIdValue As Object = Nothing
            If dictionaryItem.TryGetValue("bubbleId", bubbleIdValue) Then
                Dim bubbleId = TryCast(bubbleIdValue, String)
                If Not String.IsNullOrWhiteSpace(bubbleId) AndAlso seenCorrect.Add(bubbleId) Then
                    correctBubbleIds.Add(bubbleId)
                End If
            End If
        Next

        Dim payload As New Dictionary(Of String, Object) From {
            {"success", True},
            {"available", True},
            {"schemaVersion", MobilePackageSchemaVersion},
            {"sourceSchemaVersion", layout.SchemaVersion}
        }
        ' The page is always reported as 210 × 297 mm, whatever the layout contains.
        payload.Add("page", New Dictionary(Of String, Object) From {
            {"widthMm", 210.0R},
            {"heightMm", 297.0R}
        })
        payload.Add("registrationMarks", registrationMarks)
        payload.Add("bubbleGrids", bubbleGrids)
        payload.Add("pinkCorrections", pinkCorrections)
        payload.Add("correctBubbleIds", correctBubbleIds)
        payload.Add("rowScores", rowScores)
        payload.Add("essayScoreGroups", essayGroups)

        Dim options As New JsonSerializerOptions With {.WriteIndented = False}
        Return JsonSerializer.Serialize(payload, options)
    End Function

    Private Shared Function BuildEssayScoreGroups(layout As OMRTemplateLayoutDefinition) As List(Of Object)
        Dim result As New List(Of Object)()
        If layout.BubbleGrids Is Nothing Then Return result
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each grid In layout.BubbleGrids
            If grid IsNot Nothing AndAlso String.Equals(grid.AutoGenerationQuestionType, "Essay", StringComparison.OrdinalIgnoreCase) Then
                ' Unlike the other builders, a hidden or fully transparent essay grid is not
                ' skipped; it throws and aborts the whole export. 2 to 21 columns give a maximum
                ' score of 1 to 20.
                If Not grid.IsVisible OrElse ClampOpacity(grid.Opacity) <= 0 OrElse grid.RowCount <> 1 OrElse grid.ColumnCount < 2 OrElse grid.ColumnCount > 21 OrElse String.IsNullOrWhiteSpace(grid.Id) Then Throw New InvalidOperationException("Unsupported essay score grid geometry.")
                Dim maxScore = grid.ColumnCount - 1
                ' The name carries the question and part identity. For example,
                ' "EssayScore_Q12_P2" on a 6-column grid yields questionId "12", partIndex 1 and
                ' maxScore 5.
                Dim groupMatch = Regex.Match(If(grid.Name, String.Empty), "^EssayScore_Q([0-9]+)_P([0-9]+)$", RegexOptions.IgnoreCase)
                If Not groupMatch.Success Then Throw New InvalidOperationException("Essay group is missing question/part identity.")
                Dim questionId = groupMatch.Groups(1).Value, partNumber = Integer.Parse(groupMatch.Groups(2).Value, CultureInfo.InvariantCulture)
                ' Uniqueness is checked on the string "questionId:part", so the same question and
                ' part may appear on only one grid.
                If partNumber < 1 OrElse Not seen.Add(questionId & ":" & partNumber) Then Throw New InvalidOperationException("Duplicate essay question part.")
                Dim scores As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                Dim labels As New HashSet(Of Integer)
                ' Physical column order need not match printed order. Each column's printed label
                ' is read, and the checks require the labels to form a permutation of 0..maxScore.
                For physicalColumn = 0 To maxScore
                    Dim score = ReadEssayPrintedScore(grid, physicalColumn)
                    If score < 0 OrElse score > maxScore OrElse Not labels.Add(score) Then Throw New InvalidOperationException("Essay bubbles must display each integer score 0..maxScore exactly once.")
                    ' Keys follow the "gridId:r0:cN" form that BuildBubbleCoordinates gives row-0
                    ' bubbles, which lets a reader map detected bubbles to scores.
                    scores.Add(grid.Id & ":r0:c" & physicalColumn.ToString(CultureInfo.InvariantCulture), score)
                Next
                If labels.Count <> maxScore + 1 Then Throw New InvalidOperationException("Incomplete essay score labels.")
                ' partIndex is zero-based, one less than the P number in the grid name.
                result.Add(New Dictionary(Of String, Object) From {{"questionId", questionId}, {"partIndex", partNumber - 1}, {"gridId", grid.Id}, {"row", 0}, {"maxScore", maxScore}, {"bubbleScores", scores}})
            End If
        Next
        Return result
    End Function

    Private Shared Function ReadEssayPrintedScore(grid As OMRBubbleGridLayoutItem, physicalColumn As Integer) As Integer
        ' At least one label flag must be on, because a score bubble without a printed number
        ' cannot be graded reliably by position alone.
        If Not grid.ShowLabels AndAlso Not grid.ShowColumnLabels Then Throw New InvalidOperationException("Essay score bubbles must have visible numeric labels.")
        Dim text = OMRPageSurface.GetEssayBubbleScoreLabel(grid, physicalColumn)
        If String.IsNullOrWhiteSpace(text) Then Throw New InvalidOperationException("Essay score sequence must contain one label per bubble.")
        Return ParseEssayScoreText(text)
    End Function

    ''' <summary>
    ''' Maps Arabic-Indic digits (U+0660–U+0669) and Extended Arabic-Indic digits (U+06F0–U+06F9) to
    ''' ASCII before parsing, so "١٢" becomes "12" and parses to 12.
    ''' </summary>
    Private Shared Function ParseEssayScoreText(labelText As String) As Integer
        Dim normalized As New StringBuilder(), text = If(labelText, String.Empty).Trim()
        For Each ch In text
            Select Case AscW(ch)
                Case 1632 To 1641
                    ' The offset from the block's zero gives the digit value. For example, code
                    ' point 1635 becomes '0' + 3, which is '3'.
                    normalized.Append(ChrW(AscW("0"c) + AscW(ch) - 1632))
                Case 1776 To 1785
                    normalized.Append(ChrW(AscW("0"c) + AscW(ch) - 1776))
                Case Else
                    normalized.Append(ch)
            End Select
        Next
        Dim score As Integer
        ' NumberStyles.None rejects signs, inner whitespace, decimal points and group separators,
        ' so "+3", "3.0" and "1,000" all throw.
        If Not Integer.TryParse(normalized.ToString(), NumberStyles.None, CultureInfo.InvariantCulture, score) Then Throw New InvalidOperationException("Essay score label is not a non-negative integer.")
        Return score
    End Function

    ''' <summary>
    ''' Exports visible, non-transparent marks. The size is floored at 0.1 mm and the centre is the
    ''' top-left corner plus half the size; for example, left 10 and size 6 give a centre X of 13.
    ''' Enum values are written by name.
    ''' </summary>
    Private Shared Function BuildRegistrationMarks(layout As OMRTemplateLayoutDefinition) As List(Of Object)
        Dim result As New List(Of Object)()
        If layout.RegistrationMarks Is Nothing Then Return result

        For Each item In layout.RegistrationMarks
            If item Is Nothing OrElse Not item.IsVisible OrElse ClampOpacity(item.Opacity) <= 0 Then Continue For
            Dim sizeMm = Math.Max(0.1R, item.SizeMm)
            result.Add(New Dictionary(Of String, Object) From {
                {"id", If(item.Id, String.Empty)},
                {"name", If(item.Name, String.Empty)},
                {"leftMm", item.LeftMm},
                {"topMm", item.TopMm},
                {"sizeMm", sizeMm},
                {"centerXmm", item.LeftMm + (sizeMm / 2.0R)},
                {"centerYmm", item.TopMm + (sizeMm / 2.0R)},
                {"markType", item.MarkType.ToString()},
                {"arucoDictionary", item.ArucoDictionary.ToString()},
                {"arucoMarkerId", item.ArucoMarkerId},
                {"shape", item.Shape.ToString()},
                {"role", item.Role.ToString()}
            })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Computes every bubble centre in millimetres. Rows are split into sections, and row numbers
    ''' keep counting across sections. Bubble ids take the form "gridId:rRow:cColumn".
    ''' </summary>
    Private Shared Function BuildBubbleCoordinates(layout As OMRTemplateLayoutDefinition) As List(Of MobileBubbleCoordinate)
        Dim result As New List(Of MobileBubbleCoordinate)()
        If layout.BubbleGrids Is Nothing Then Return result

        For Each grid In layout.BubbleGrids
            If grid Is Nothing OrElse Not grid.IsVisible OrElse ClampOpacity(grid.Opacity) <= 0 Then Continue For
            ' The column count is floored at 1. The number of rows comes only from the section row
            ' counts, not from RowCount.
            Dim columnCount = Math.Max(1, grid.ColumnCount)
            Dim diameterMm = Math.Max(0.1R, grid.BubbleDiameterMm)
            Dim radiusMm = diameterMm / 2.0R
            Dim sectionRowCounts = OMRPageSurface.GetBubbleGridSectionRowCounts(grid)
            Dim sectionMatrixWidthMm = OMRPageSurface.GetBubbleGridSectionMatrixWidthMillimeters(grid)
            Dim leftMarginMm = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(grid)
            Dim rightMarginMm = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(grid)
            Dim topMarginMm = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(grid)
            Dim bottomMarginMm = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(grid)
            Dim sectionGapMm = Math.Max(0R, grid.SectionGapMm)
            Dim globalRowOffset = 0
            Dim sectionTopOffsetMm As Double = 0
            For sectionIndex = 0 To sectionRowCounts.Count - 1
                Dim sectionRowCount = sectionRowCounts(sectionIndex)
                Dim sectionMatrixHeightMm = OMRPageSurface.GetBubbleGridSectionMatrixHeightMillimeters(grid, sectionRowCount)
                Dim sectionLeft = grid.LeftMm
                Dim sectionTop = grid.TopMm
                If grid.SectionDirection = OMRBubbleGridSectionDirection.Horizontal Then
                    ' With right-to-left direction, section 0 is placed in the right-most slot.
                    ' Each slot is one matrix width plus the left and right margins plus the gap.
                    Dim visualSectionIndex = If(grid.HorizontalDirection = OMRBubbleHorizontalDirection.RightToLeft, sectionRowCounts.Count - 1 - sectionIndex, sectionIndex)
                    sectionLeft += visualSectionIndex * (sectionMatrixWidthMm + leftMarginMm + rightMarginMm + sectionGapMm)
                Else
                    sectionTop += sectionTopOffsetMm
                End If

                For localRowIndex = 0 To sectionRowCount - 1
                    Dim rowIndex = globalRowOffset + localRowIndex
                    For columnIndex = 0 To columnCount - 1
                        Dim bubbleId = (If(grid.Id, String.Empty)) & ":r" & rowIndex.ToString() & ":c" & columnIndex.ToString()
                        Dim centerXmm As Double
                        Dim centerYmm As Double

                        ' Vertical orientation swaps the axes: rows advance along X using the
                        ' vertical spacing, and columns advance along Y using the horizontal
                        ' spacing.
                        If grid.AnswerOrientation = OMRBubbleAnswerOrientation.Vertical Then
                            centerXmm = sectionLeft + radiusMm + (localRowIndex * grid.VerticalCenterSpacingMm)
                            centerYmm = sectionTop + radiusMm + (columnIndex * grid.HorizontalCenterSpacingMm)
                        Else
                            ' For example, a grid at left 20 mm with a 5 mm diameter and 7 mm
                            ' horizontal spacing puts column 2's centre at 20 + 2.5 + 14 = 36.5
                            ' mm.
                            centerXmm = sectionLeft + radiusMm + (columnIndex * grid.HorizontalCenterSpacingMm)
                            centerYmm = sectionTop + radiusMm + (localRowIndex * grid.VerticalCenterSpacingMm)
                        End If

                        result.Add(New MobileBubbleCoordinate With {
                            .Id = bubbleId,
                            .GridId = If(grid.Id, String.Empty),
                            .GridName = If(grid.Name, String.Empty),
                            .Row = rowIndex,
                            .Column = columnIndex,
                            .CenterXmm = centerXmm,
                            .CenterYmm = centerYmm,
                            .DiameterMm = diameterMm
                        })
                    Next
                Next

                globalRowOffset += sectionRowCount
                ' Vertical sections stack downward, and margins and gap are added only between
                ' sections. For example, two 30 mm sections with 2 mm margins and a 4 mm gap place
                ' the second section 38 mm lower.
                If grid.SectionDirection = OMRBubbleGridSectionDirection.Vertical Then
                    sectionTopOffsetMm += sectionMatrixHeightMm
                    If sectionIndex < sectionRowCounts.Count - 1 Then
                        sectionTopOffsetMm += topMarginMm + bottomMarginMm + sectionGapMm
                    End If
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Bubbles are attached by case-insensitive grid id, so grids sharing an id receive the same
    ''' bubble list. Enums are written both as integers and as names.
    ''' </summary>
    Private Shared Function BuildBubbleGrids(layout As OMRTemplateLayoutDefinition, allBubbles As List(Of MobileBubbleCoordinate)) As List(Of Object)
        Dim result As New List(Of Object)()
        If layout.BubbleGrids Is Nothing Then Return result

        For Each grid In layout.BubbleGrids
            If grid Is Nothing OrElse Not grid.IsVisible OrElse ClampOpacity(grid.Opacity) <= 0 Then Continue For

            Dim bubbles As New List(Of Object)()
            For Each coordinate In allBubbles
                If String.Equals(coordinate.GridId, grid.Id, StringComparison.OrdinalIgnoreCase) Then
                    bubbles.Add(New Dictionary(Of String, Object) From {
                        {"id", coordinate.Id},
                        {"row", coordinate.Row},
                        {"column", coordinate.Column},
                        {"centerXmm", coordinate.CenterXmm},
                        {"centerYmm", coordinate.CenterYmm},
                        {"diameterMm", coordinate.DiameterMm}
                    })
                End If
            Next

            result.Add(New Dictionary(Of String, Object) From {
                {"id", If(grid.Id, String.Empty)},
                {"name", If(grid.Name, String.Empty)},
                {"leftMm", grid.LeftMm},
                {"topMm", grid.TopMm},
                {"rowCount", Math.Max(1, grid.RowCount)},
                {"columnCount", Math.Max(1, grid.ColumnCount)},
                {"bubbleDiameterMm", Math.Max(0.1R, grid.BubbleDiameterMm)},
                {"borderWidthMm", Math.Max(0.01R, grid.BorderWidthMm)},
                {"horizontalCenterSpacingMm", grid.HorizontalCenterSpacingMm},
                {"verticalCenterSpacingMm", grid.VerticalCenterSpacingMm},
                {"answerOrientation", CInt(grid.AnswerOrientation)},
                {"answerOrientationName", grid.AnswerOrientation.ToString()},
                {"flowDirection", CInt(grid.FlowDirection)},
                {"flowDirectionName", grid.FlowDirection.ToString()},
                {"horizontalDirection", CInt(grid.HorizontalDirection)},
                {"horizontalDirectionName", grid.HorizontalDirection.ToString()},
                {"verticalDirection", CInt(grid.VerticalDirection)},
                {"verticalDirectionName", grid.VerticalDirection.ToString()},
                {"numberingMode", CInt(grid.NumberingMode)},
                {"numberingModeName", grid.NumberingMode.ToString()},
                {"customSequence", If(grid.CustomSequence, String.Empty)},
                {"bubbles", bubbles}
            })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Snaps each visible highlight shape's rectangle centre to the nearest bubble in any grid. The
    ''' shape's bank question and part are kept for later score lookup.
    ''' </summary>
    Private Shared Function BuildPinkCorrections(layout As OMRTemplateLayoutDefinition, allBubbles As List(Of MobileBubbleCoordinate)) As List(Of Object)
        Dim result As New List(Of Object)()
        If layout.Shapes Is Nothing Then Return result

        For Each shape In layout.Shapes
            If shape Is Nothing OrElse Not shape.IsVisible OrElse ClampOpacity(shape.Opacity) <= 0 OrElse Not IsPinkCorrectionShape(shape) Then Continue For

            Dim centerXmm = shape.LeftMm + (shape.WidthMm / 2.0R)
            Dim centerYmm = shape.TopMm + (shape.HeightMm / 2.0R)
            Dim nearestBubble = FindNearestBubble(allBubbles, centerXmm, centerYmm)

            Dim bubbleId As String = String.Empty
            ' Stays -1 when there are no bubbles at all. A nearest bubble that lies too far away
            ' still reports its distance, but bubbleId stays empty.
            Dim bubbleDistanceMm As Double = -1
            If nearestBubble IsNot Nothing Then
                bubbleDistanceMm = DistanceMm(centerXmm, centerYmm, nearestBubble.CenterXmm, nearestBubble.CenterYmm)
                ' Tolerance is the larger of 1.5 mm and 0.65 times the biggest of the bubble
                ' diameter, shape width and shape height. For example, a 5 mm bubble with a 6 × 6
                ' shape gives 3.9 mm.
                Dim tolerance = Math.Max(1.5R, Math.Max(nearestBubble.DiameterMm, Math.Max(shape.WidthMm, shape.HeightMm)) * 0.65R)
                If bubbleDistanceMm <= tolerance Then
                    bubbleId = nearestBubble.Id
                End If
            End If

            result.Add(New Dictionary(Of String, Object) From {
                {"id", If(shape.Id, String.Empty)},
                {"name", If(shape.Name, String.Empty)},
                {"leftMm", shape.LeftMm},
                {"topMm", shape.TopMm},
                {"widthMm", shape.WidthMm},
                {"heightMm", shape.HeightMm},
                {"centerXmm", centerXmm},
                {"centerYmm", centerYmm},
                {"bubbleId", bubbleId},
                {"bubbleDistanceMm", bubbleDistanceMm},
                {"bankQuestionId", shape.AnswerMapBankQuestionId},
                {"bankPartNumber", shape.AnswerMapParagraphNumber}
            })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Gives every row of each visible, non-essay grid with an id the grid's per-question score.
    ''' Values outside 0 to 1000 fall back to 1, and a later grid with the same id overwrites an
    ''' earlier one.
    ''' </summary>
    Private Shared Function BuildGridRowScores(layout As OMRTemplateLayoutDefinition) As Dictionary(Of String, Double)
        Dim rowScores As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        If layout.BubbleGrids Is Nothing Then Return rowScores

        For Each grid In layout.BubbleGrids
            If grid Is Nothing OrElse Not grid.IsVisible OrElse ClampOpacity(grid.Opacity) <= 0 OrElse String.IsNullOrWhiteSpace(grid.Id) Then Continue For
            If String.Equals(grid.AutoGenerationQuestionType, "Essay", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim scorePerQuestion = grid.ScorePerQuestion
            If scorePerQuestion < 0D OrElse scorePerQuestion > 1000D Then scorePerQuestion = 1D

            Dim rowCount = Math.Max(1, grid.RowCount)
            For rowIndex = 0 To rowCount - 1
                Dim key = grid.Id & "|" & rowIndex.ToString(CultureInfo.InvariantCulture)
                rowScores(key) = CDbl(scorePerQuestion)
            Next
        Next

        Return rowScores
    End Function

    ''' <summary>
    ''' Resolves a bank score for each snapped correction and records it under that bubble's
    ''' "gridId|row". Rows whose corrections disagree are dropped, so they keep the grid default
    ''' after the merge in BuildJson.
    ''' </summary>
    Private Shared Function BuildQuestionBankRowScores(corrections As List(Of Object), allBubbles As List(Of MobileBubbleCoordinate)) As Dictionary(Of String, Double)
        Dim result As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        Dim bubbleById As New Dictionary(Of String, MobileBubbleCoordinate)(StringComparer.OrdinalIgnoreCase)
        For Each coordinate In allBubbles
            If coordinate IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(coordinate.Id) Then
                bubbleById(coordinate.Id) = coordinate
            End If
        Next

        ' Results are cached per question id, including Nothing for loads that failed, so each id
        ' is loaded at most once per export.
        Dim questionCache As New Dictionary(Of Integer, QuestionBankRepository.QuestionEditData)
        Dim conflictKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each correction In corrections
            Dim item = TryCast(correction, Dictionary(Of String, Object))
            If item Is Nothing Then Continue For

            Dim bubbleIdValue As Object = Nothing
            Dim bubbleId As String = String.Empty
            If item.TryGetValue("bubbleId", bubbleIdValue) Then
                bubbleId = TryCast(bubbleIdValue, String)
                If bubbleId Is Nothing Then bubbleId = String.Empty
            End If
            If bubbleId.Length = 0 Then Continue For

            Dim coordinate As MobileBubbleCoordinate = Nothing
            If Not bubbleById.TryGetValue(bubbleId, coordinate) Then Continue For

            Dim bankQuestionIdValue As Object = Nothing
            Dim bankPartValue As Object = Nothing
            If Not item.TryGetValue("bankQuestionId", bankQuestionIdValue) OrElse Not item.TryGetValue("bankPartNumber", bankPartValue) Then Continue For

            ' Convert accepts any boxed numeric value. Ids outside 1..Integer.MaxValue and
            ' non-positive part numbers are skipped.
            Dim bankQuestionId As Long = Convert.ToInt64(bankQuestionIdValue)
            Dim bankPartNumber As Integer = Convert.ToInt32(bankPartValue)
            If bankQuestionId <= 0 OrElse bankQuestionId > Integer.MaxValue OrElse bankPartNumber <= 0 Then Continue For
            Dim questionId As Integer = CInt(bankQuestionId)

            Dim questionData As QuestionBankRepository.QuestionEditData = Nothing
            If Not questionCache.TryGetValue(questionId, questionData) Then
                Try
                    questionData = QuestionBankRepository.LoadQuestion(questionId)
                Catch
                    questionData = Nothing
                End Try
                questionCache(questionId) = questionData
            End If
            If questionData Is Nothing Then Continue For

            Dim resolvedScore = questionData.DefaultScore
            ' A question with parts must contain the requested part number; otherwise the
            ' correction is skipped rather than falling back to DefaultScore. A part without its
            ' own score inherits DefaultScore.
            If questionData.Parts IsNot Nothing AndAlso questionData.Parts.Count > 0 Then
                Dim partData As QuestionBankRepository.QuestionPartData = Nothing
                For Each part In questionData.Parts
                    If part IsNot Nothing AndAlso part.PartNumber = bankPartNumber Then
                        partData = part
                        Exit For
                    End If
                Next
                If partData Is Nothing Then Continue For
                If partData.ScoreValue.HasValue Then resolvedScore = partData.ScoreValue.Value
            End If
            If resolvedScore < 0D Then Continue For

            Dim scoreValue As Double = Convert.ToDouble(resolvedScore)

            Dim rowKey = coordinate.GridId & "|" & coordinate.Row.ToString(CultureInfo.InvariantCulture)
            ' Once a row conflicts it stays excluded. For example, scores 2 then 3 on "g1|3"
            ' remove the key, and a later 2 is ignored.
            If conflictKeys.Contains(rowKey) Then Continue For
            Dim existingScore As Double
            If result.TryGetValue(rowKey, existingScore) AndAlso Math.Abs(existingScore - scoreValue) > 0.000001R Then
                result.Remove(rowKey)
                conflictKeys.Add(rowKey)
            Else
                result(rowKey) = scoreValue
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Linear scan on squared distance, which avoids a square root per bubble. Returns Nothing for
    ''' an empty list, and on ties keeps the earliest bubble.
    ''' </summary>
    Private Shared Function FindNearestBubble(bubbles As List(Of MobileBubbleCoordinate), centerXmm As Double, centerYmm As Double) As MobileBubbleCoordinate
        Dim best As MobileBubbleCoordinate = Nothing
        Dim bestDistanceSquared = Double.MaxValue

        For Each bubble In bubbles
            Dim dx = bubble.CenterXmm - centerXmm
            Dim dy = bubble.CenterYmm - centerYmm
            Dim distanceSquared = (dx * dx) + (dy * dy)
            If distanceSquared < bestDistanceSquared Then
                bestDistanceSquared = distanceSquared
                best = bubble
            End If
        Next

        Return best
    End Function

    Private Shared Function DistanceMm(firstX As Double, firstY As Double, secondX As Double, secondY As Double) As Double
        Dim dx = firstX - secondX
        Dim dy = firstY - secondY
        Return Math.Sqrt((dx * dx) + (dy * dy))
    End Function

    Private Shared Function IsPinkCorrectionShape(shape As OMRShapeLayoutItem) As Boolean
        If shape Is Nothing Then Return False
        Dim id = If(shape.Id, String.Empty).Trim()
        Dim name = If(shape.Name, String.Empty).Trim()

        Return id.StartsWith(BubbleHighlightIdPrefix, StringComparison.OrdinalIgnoreCase) _
            OrElse name.StartsWith(BubbleHighlightNamePrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Limits opacity to 0..100, so -5 becomes 0. Every caller treats 0 as invisible.
    ''' </summary>
    Private Shared Function ClampOpacity(value As Integer) As Integer
        Return Math.Max(0, Math.Min(100, value))
    End Function

    ''' <summary>
    ''' One computed bubble centre, shared among the builders. Id combines the grid id, global row
    ''' and column.
    ''' </summary>
    Private NotInheritable Class MobileBubbleCoordinate
        Public Property Id As String = String.Empty
        Public Property GridId As String = String.Empty
        Public Property GridName As String = String.Empty
        Public Property Row As Integer
        Public Property Column As Integer
        Public Property CenterXmm As Double
        Public Property CenterYmm As Double
        Public Property DiameterMm As Double
    End Class
End Class
