' Turns selected answer bubbles into persistent pink circle shapes in the page layout, and keeps
' the designer's current tool and object selection. Pink corrections come from three entry points:
' the stored geometry of one selected bubble, a batch of bubble ids, or a JSON selection message
' from the page. The message path tries the id batch first and otherwise builds circles from raw
' centre points. Each path edits _pageSurface.CurrentLayout.Shapes directly, then calls
' CommitLayoutChangeAndRefreshPageInPlace and raises RuntimeDesignerObjectSelected; the batch path
' holds that commit back until its loop ends. Selection state is a primary id plus a set of ids,
' and the set only counts while the primary equals _selectedRuntimeDesignerObjectId.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Returns False and changes nothing when there is no layout, when the stored runtime bubble
    ''' geometry is not flagged valid, when any coordinate is NaN or infinite, or when width or
    ''' height is not positive. Otherwise it updates or creates one correction for the selected
    ''' bubble, commits, raises the selection event and returns True.
    ''' </summary>
    Public Function CreatePersistentPinkCorrectionFromSelectedBubbleGeometry() As Boolean
        Dim result As Boolean
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing OrElse Not _selectedRuntimeBubbleGeometryValid Then
            result = False
        Else
            Dim leftMm As Double = _selectedRuntimeBubbleLeftMm
            Dim topMm As Double = _selectedRuntimeBubbleTopMm
            Dim widthMm As Double = _selectedRuntimeBubbleWidthMm
            Dim heightMm As Double = _selectedRuntimeBubbleHeightMm
            If Double.IsNaN(leftMm) OrElse Double.IsInfinity(leftMm) OrElse Double.IsNaN(topMm) OrElse Double.IsInfinity(topMm) OrElse Double.IsNaN(widthMm) OrElse Double.IsInfinity(widthMm) OrElse Double.IsNaN(heightMm) OrElse Double.IsInfinity(heightMm) OrElse widthMm <= 0 OrElse heightMm <= 0 Then
                result = False
            Else
                ' Fits a circle inside the bubble box, centred on the longer axis: width 5 and
                ' height 4 give diameter 4, left plus 0.5 and top plus 0.
                Dim diameterMm As Double = Math.Min(widthMm, heightMm)
                Dim correctionLeftMm As Double = leftMm + (widthMm - diameterMm) / 2
                Dim correctionTopMm As Double = topMm + (heightMm - diameterMm) / 2
                Dim currentLayout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
                ' Creates the list on demand so the scan and the Add below never meet Nothing.
                If currentLayout.Shapes Is Nothing Then
                    currentLayout.Shapes = New List(Of OMRShapeLayoutItem)()
                End If
                ' Looks up the layout bubble by object id first, then by grid id and index when
                ' the id is unknown. The bubble can still be Nothing; then the parent label,
                ' question order and name fallbacks below are all skipped.
                Dim bubble As OMRBubbleLayoutItem = FindPersistentBubbleObjectById(currentLayout, _selectedRuntimeBubbleObjectId)
                If bubble Is Nothing AndAlso Not String.IsNullOrWhiteSpace(_selectedRuntimeBubbleGridId) AndAlso _selectedRuntimeBubbleIndex >= 0 Then
                    bubble = FindPersistentBubbleObjectByGridIndex(currentLayout, _selectedRuntimeBubbleGridId, _selectedRuntimeBubbleIndex)
                End If
                ' An empty parent label switches off the shared-label test in the loop.
                Dim parentLabelId As String = If(bubble Is Nothing, String.Empty, If(bubble.ParentLabelId, String.Empty).Trim())
                Dim existingCorrection As OMRShapeLayoutItem = Nothing
                Dim duplicateCorrections As New List(Of OMRShapeLayoutItem)()
                Dim sameQuestion As Boolean
                ' Sorts the correction shapes. Shapes already tied to this bubble id keep the
                ' first as existingCorrection and mark the rest as duplicates. Corrections for
                ' other bubbles are marked when one of three tests places them in the same
                ' question, so picking another answer replaces that question's earlier pink mark.
                For Each shape As OMRShapeLayoutItem In currentLayout.Shapes
                    If shape IsNot Nothing AndAlso String.Equals(shape.BubbleCorrectionSourceBubbleId, _selectedRuntimeBubbleObjectId, StringComparison.OrdinalIgnoreCase) Then
                        If existingCorrection Is Nothing Then
                            existingCorrection = shape
                        Else
                            duplicateCorrections.Add(shape)
                        End If
                    ElseIf shape IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(shape.BubbleCorrectionSourceBubbleId) Then
                        Dim sourceBubble As OMRBubbleLayoutItem = FindPersistentBubbleObjectById(currentLayout, shape.BubbleCorrectionSourceBubbleId)
                        ' First test: the helper compares the other correction's source id against
                        ' the selected grid id, bubble index and grid object.
                        If IsSameSyntheticBubbleGridQuestion(shape.BubbleCorrectionSourceBubbleId, _selectedRuntimeBubbleGridId, _selectedRuntimeBubbleIndex, FindPersistentBubbleGridById(currentLayout, _selectedRuntimeBubbleGridId)) Then
                            duplicateCorrections.Add(shape)
                        Else
                            sameQuestion = False
                            ' Second test: both bubbles have matching question and paragraph
                            ' orders greater than zero, and the source bubble belongs to the
                            ' selected grid. Orders of zero or below never match.
                            If bubble IsNot Nothing AndAlso sourceBubble IsNot Nothing AndAlso bubble.QuestionOrder > 0 AndAlso bubble.ParagraphOrder > 0 AndAlso bubble.QuestionOrder = sourceBubble.QuestionOrder AndAlso bubble.ParagraphOrder = sourceBubble.ParagraphOrder Then
                                sameQuestion = String.Equals(FindPersistentBubbleGridIdByBubbleId(currentLayout, sourceBubble.Id), _selectedRuntimeBubbleGridId, StringComparison.OrdinalIgnoreCase)
                            End If
                            If sameQuestion Then
                                duplicateCorrections.Add(shape)
                            ElseIf parentLabelId.Length > 0 AndAlso sourceBubble IsNot Nothing AndAlso String.Equals(sourceBubble.ParentLabelId, parentLabelId, StringComparison.OrdinalIgnoreCase) Then
                                duplicateCorrections.Add(shape)
                            End If
                        End If
                    End If
                Next
                ' Removal waits until after the scan, because removing from Shapes while For Each
                ' walks it would throw.
                For Each duplicate As OMRShapeLayoutItem In duplicateCorrections
                    currentLayout.Shapes.Remove(duplicate)
                Next
                ' Reuses the existing correction, so its id, name and z-index stay as they were.
                ' Its geometry and styling are rewritten to the same fixed pink circle values that
                ' new corrections get.
                If existingCorrection IsNot Nothing Then
                    existingCorrection.LeftMm = correctionLeftMm
                    existingCorrection.TopMm = correctionTopMm
                    existingCorrection.WidthMm = diameterMm
                    existingCorrection.HeightMm = diameterMm
                    existingCorrection.ShapeType = OMRShapeType.Circle
                    existingCorrection.BorderColorArgb = Color.FromArgb(176, 79, 194).ToArgb()
                    existingCorrection.BorderWidthMm = 0.18
                    existingCorrection.BorderStyle = OMRLineStyle.Solid
                    existingCorrection.FillEnabled = True
                    existingCorrection.FillColorArgb = Color.FromArgb(226, 139, 239).ToArgb()
                    existingCorrection.CornerRadiusMm = diameterMm / 2
                    existingCorrection.Opacity = 100
                    existingCorrection.IsVisible = True
                    existingCorrection.IsLocked = False
                    ' Backfills the stored bubble name from the layout bubble. A blank name never
                    ' overwrites the name already on the correction.
                    If String.IsNullOrWhiteSpace(_selectedRuntimeBubbleName) AndAlso bubble IsNot Nothing Then
                        _selectedRuntimeBubbleName = If(bubble.Name, String.Empty)
                    End If
                    If Not String.IsNullOrWhiteSpace(_selectedRuntimeBubbleName) Then
                        existingCorrection.BubbleCorrectionSourceBubbleName = _selectedRuntimeBubbleName
                    End If
                    ' Sets the selection before the commit and the event, so both see the
                    ' correction's id.
                    _selectedRuntimeDesignerObjectId = existingCorrection.Id
                    CommitLayoutChangeAndRefreshPageInPlace("Fill selected answer bubble pink")
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(existingCorrection.Id, "Pink Correction"))
                    result = True
                Else
                    Dim bubbleName As String = _selectedRuntimeBubbleName
                    If String.IsNullOrWhiteSpace(bubbleName) AndAlso bubble IsNot Nothing Then
                        bubbleName = If(bubble.Name, String.Empty)
                    End If
                    ' A new correction gets an id made of the highlight prefix plus a 32-hex-digit
                    ' GUID, the next numbered name, and the z-index from
                    ' GetNextPersistentObjectZIndex. It records the source bubble id and name so
                    ' later calls can find and replace it.
                    Dim newCorrection As New OMRShapeLayoutItem With {
                        .Id = BubbleHighlightIdPrefix & Guid.NewGuid().ToString("N"),
                        .Name = CreateNextPersistentPinkCorrectionName(currentLayout),
                        .ShapeType = OMRShapeType.Circle,
                        .LeftMm = correctionLeftMm,
                        .TopMm = correctionTopMm,
                        .WidthMm = diameterMm,
                        .HeightMm = diameterMm,
                        .BorderColorArgb = Color.FromArgb(176, 79, 194).ToArgb(),
                        .BorderWidthMm = 0.18,
                        .BorderStyle = OMRLineStyle.Solid,
                        .FillEnabled = True,
                        .FillColorArgb = Color.FromArgb(226, 139, 239).ToArgb(),
                        .CornerRadiusMm = diameterMm / 2,
                        .Opacity = 100,
                        .IsVisible = True,
                        .IsLocked = False,
                        .ZIndex = GetNextPersistentObjectZIndex(currentLayout),
                        .BubbleCorrectionSourceBubbleId = _selectedRuntimeBubbleObjectId,
                        .BubbleCorrectionSourceBubbleName = bubbleName
                    }
                    currentLayout.Shapes.Add(newCorrection)
                    _selectedRuntimeDesignerObjectId = newCorrection.Id
                    CommitLayoutChangeAndRefreshPageInPlace("Fill selected answer bubble pink")
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(newCorrection.Id, "Pink Correction"))
                    result = True
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Creates corrections for a list of bubble ids and returns how many calls succeeded. Ids are
    ''' trimmed, blanks are dropped and duplicates removed without regard to case, so " A1", "a1"
    ''' and "" lead to one call for "A1". Nothing, or no usable ids, returns 0.
    ''' </summary>
    Public Function CreatePersistentPinkCorrectionsFromBubbleIds(bubbleIds As IEnumerable(Of String), Optional selectionGeometryByBubbleId As IReadOnlyDictionary(Of String, Double()) = Nothing) As Integer
        Dim result As Integer
        If bubbleIds Is Nothing Then
            result = 0
        Else
            Dim uniqueIds As New List(Of String)()
            Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each bubbleId As String In bubbleIds
                Dim trimmedId As String = If(bubbleId, String.Empty).Trim()
                If trimmedId.Length > 0 AndAlso seenIds.Add(trimmedId) Then
                    uniqueIds.Add(trimmedId)
                End If
            Next
            If uniqueIds.Count = 0 Then
                result = 0
            Else
                Dim createdCount As Integer = 0
                ' Saves the current deferral flag and sets it, so a nested batch keeps an outer
                ' batch's deferral and only the outermost batch commits.
                Dim previousDefer As Boolean = _deferPersistentPinkCorrectionRefresh
                _deferPersistentPinkCorrectionRefresh = True
                Try
                    For Each bubbleId As String In uniqueIds
                        ' When the caller gave selection geometry for an id, ordered left, top,
                        ' width, height, the persistent grid is aligned to it before the
                        ' correction is made. Missing entries and arrays shorter than four are
                        ' ignored.
                        If selectionGeometryByBubbleId IsNot Nothing Then
                            Dim geometry As Double() = Nothing
                            If selectionGeometryByBubbleId.TryGetValue(bubbleId, geometry) AndAlso geometry IsNot Nothing AndAlso geometry.Length >= 4 Then
                                AlignPersistentBubbleGridWithSelectionGeometry(bubbleId, String.Empty, geometry(0), geometry(1), geometry(2), geometry(3))
                            End If
                        End If
                        If CreatePersistentPinkCorrectionFromBubbleId(bubbleId) Then
                            createdCount += 1
                        End If
                    Next
                Finally
                    ' Runs even if a creation call throws. The flag is restored, and only a call
                    ' that started undeferred commits once, if a refresh was marked pending during
                    ' the loop.
                    _deferPersistentPinkCorrectionRefresh = previousDefer
                    If Not previousDefer AndAlso _pendingPersistentPinkCorrectionRefresh Then
                        _pendingPersistentPinkCorrectionRefresh = False
                        CommitLayoutChangeAndRefreshPageInPlace("Fill answer bubble corrections")
                        ' The selection event is raised only when some object is selected after
                        ' the batch.
                        If Not String.IsNullOrWhiteSpace(_selectedRuntimeDesignerObjectId) Then
                            RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(_selectedRuntimeDesignerObjectId, "Pink Correction"))
                        End If
                    End If
                End Try
                result = createdCount
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Handles a JSON selection message from the page and ignores blank text or a missing layout.
    ''' The id path is used when every object item names a bubble and at least one correction
    ''' results. Otherwise each item with a centre point becomes a free pink circle. JsonException
    ''' and ArgumentException end the call silently.
    ''' </summary>
    Public Sub CreatePersistentPinkCorrectionsFromSelectionMessage(jsonMessage As String)
        If Not String.IsNullOrWhiteSpace(jsonMessage) AndAlso _pageSurface IsNot Nothing AndAlso _pageSurface.CurrentLayout IsNot Nothing Then
            Try
                Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                    Dim root As JsonElement = document.RootElement
                    ' The message type must match exactly, case included; any other message is
                    ' ignored.
                    If Not String.Equals(ReadJsonString(root, "type"), "omrApplyPinkSelection", StringComparison.Ordinal) Then
                        Return
                    End If
                    Dim items As JsonElement
                    If Not root.TryGetProperty("items", items) OrElse items.ValueKind <> JsonValueKind.Array Then
                        Return
                    End If
                    Dim bubbleIds As New List(Of String)()
                    Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim geometryByBubbleId As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase)
                    Dim hasItemWithoutBubbleId As Boolean = False
                    ' First pass: collects distinct bubble ids in order, ignoring case, plus
                    ' optional box geometry per id for grid alignment. Items that are not objects
                    ' are skipped.
                    For Each item As JsonElement In items.EnumerateArray()
                        If item.ValueKind = JsonValueKind.Object Then
                            Dim bubbleId As String = ReadJsonString(item, "bubbleId")
                            ' One object item without a bubble id sends the whole message to the
                            ' centre-point path.
                            If bubbleId.Length = 0 Then
                                hasItemWithoutBubbleId = True
                            ElseIf seenIds.Add(bubbleId) Then
                                bubbleIds.Add(bubbleId)
                            End If
                            If bubbleId.Length > 0 Then
                                Dim bubbleLeft As Double = 0
                                Dim bubbleTop As Double = 0
                                Dim bubbleWidth As Double = 0
                                Dim bubbleHeight As Double = 0
                                Dim hasGeometry As Boolean = TryReadJsonDouble(item, "bubbleLeft", bubbleLeft) AndAlso TryReadJsonDouble(item, "bubbleTop", bubbleTop) AndAlso TryReadJsonDouble(item, "bubbleWidth", bubbleWidth) AndAlso TryReadJsonDouble(item, "bubbleHeight", bubbleHeight)
                                If hasGeometry Then
                                    ' Only sizes are made absolute, so width -3 counts as 3 while
                                    ' left and top stay as sent. Geometry is kept only if both
                                    ' sizes end up positive.
                                    bubbleWidth = Math.Abs(bubbleWidth)
                                    bubbleHeight = Math.Abs(bubbleHeight)
                                End If
                                If hasGeometry AndAlso bubbleWidth > 0 AndAlso bubbleHeight > 0 Then
                                    geometryByBubbleId(bubbleId) = New Double() {bubbleLeft, bubbleTop, bubbleWidth, bubbleHeight}
                                End If
                            End If
                        End If
                    Next
                    ' The id path wins only if it creates at least one correction; a result of 0
                    ' falls through, so the same items are tried again as centre points.
                    If bubbleIds.Count > 0 AndAlso Not hasItemWithoutBubbleId AndAlso CreatePersistentPinkCorrectionsFromBubbleIds(bubbleIds, geometryByBubbleId) > 0 Then
                        Return
                    End If
                    ' Fallback path: builds shapes straight from the message without looking up
                    ' bubbles or removing earlier corrections.
                    Dim currentLayout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
                    If currentLayout.Shapes Is Nothing Then
                        currentLayout.Shapes = New List(Of OMRShapeLayoutItem)()
                    End If
                    ' Starts from GetNextPersistentShapeZIndex and adds one per shape, so each
                    ' shape in the batch gets its own z-index.
                    Dim nextZIndex As Integer = GetNextPersistentShapeZIndex(currentLayout)
                    Dim lastCorrection As OMRShapeLayoutItem = Nothing
                    Dim createdCount As Integer = 0
                    For Each item As JsonElement In items.EnumerateArray()
                        If item.ValueKind = JsonValueKind.Object Then
                            Dim centerX As Double = 0
                            Dim centerY As Double = 0
                            Dim markerDiameter As Double = 0
                            ' Items without both centerX and centerY are skipped. markerDiameter
                            ' is optional and stays 0 when missing.
                            If TryReadJsonDouble(item, "centerX", centerX) AndAlso TryReadJsonDouble(item, "centerY", centerY) Then
                                TryReadJsonDouble(item, "markerDiameter", markerDiameter)
                                Dim bubbleLeft As Double = 0
                                Dim bubbleTop As Double = 0
                                Dim bubbleWidth As Double = 0
                                Dim bubbleHeight As Double = 0
                                Dim hasGeometry As Boolean = TryReadJsonDouble(item, "bubbleLeft", bubbleLeft) AndAlso TryReadJsonDouble(item, "bubbleTop", bubbleTop) AndAlso TryReadJsonDouble(item, "bubbleWidth", bubbleWidth) AndAlso TryReadJsonDouble(item, "bubbleHeight", bubbleHeight)
                                bubbleWidth = Math.Abs(bubbleWidth)
                                bubbleHeight = Math.Abs(bubbleHeight)
                                ' Without a usable box, a circle is centred on the point. For
                                ' example, markerDiameter 0 at centre (10, 20) gives diameter 1.2,
                                ' left 9.4 and top 19.4, while markerDiameter 3 gives diameter 3.
                                If Not (hasGeometry AndAlso bubbleWidth > 0 AndAlso bubbleHeight > 0) Then
                                    Dim diameter As Double = Math.Max(1.2, markerDiameter)
                                    ' Math.Max returns NaN when either argument is NaN, and
                                    ' infinity passes through it, so both fall back to 1.2 here.
                                    If Double.IsNaN(diameter) OrElse Double.IsInfinity(diameter) Then
                                        diameter = 1.2
                                    End If
                                    bubbleWidth = diameter
                                    bubbleHeight = diameter
                                    bubbleLeft = centerX - diameter / 2
                                    bubbleTop = centerY - diameter / 2
                                End If
                                ' The name is computed per item against Shapes, which already
                                ' holds the earlier items, so names go up within the batch. The
                                ' corner radius is half the shorter side. Missing bubbleId or
                                ' bubbleName values are copied as ReadJsonString returns them.
                                Dim correction As New OMRShapeLayoutItem With {
                                    .Id = BubbleHighlightIdPrefix & Guid.NewGuid().ToString("N"),
                                    .Name = CreateNextPersistentPinkCorrectionName(currentLayout),
                                    .ShapeType = OMRShapeType.Circle,
                                    .LeftMm = bubbleLeft,
                                    .TopMm = bubbleTop,
                                    .WidthMm = bubbleWidth,
                                    .HeightMm = bubbleHeight,
                                    .BorderColorArgb = Color.FromArgb(176, 79, 194).ToArgb(),
                                    .BorderWidthMm = 0.18,
                                    .BorderStyle = OMRLineStyle.Solid,
                                    .FillEnabled = True,
                                    .FillColorArgb = Color.FromArgb(226, 139, 239).ToArgb(),
                                    .CornerRadiusMm = Math.Min(bubbleWidth, bubbleHeight) / 2,
                                    .Opacity = 100,
                                    .IsVisible = True,
                                    .IsLocked = False,
                                    .ZIndex = nextZIndex,
                                    .BubbleCorrectionSourceBubbleId = ReadJsonString(item, "bubbleId"),
                                    .BubbleCorrectionSourceBubbleName = ReadJsonString(item, "bubbleName")
                                }
                                currentLayout.Shapes.Add(correction)
                                lastCorrection = correction
                                createdCount += 1
                                nextZIndex += 1
                            End If
                        End If
                    Next
                    ' When no item had a centre point, nothing is committed or selected.
                    If createdCount <= 0 OrElse lastCorrection Is Nothing Then
                        Return
                    End If
                    _selectedRuntimeDesignerObjectId = lastCorrection.Id
                    ' One commit covers the whole batch and its label is singular or plural. The
                    ' last shape becomes the selection and is reported with the kind "Shape".
                    CommitLayoutChangeAndRefreshPageInPlace(If(createdCount = 1, "Fill selected bubble pink", "Fill selected bubbles pink"))
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(lastCorrection.Id, "Shape"))
                End Using
            Catch ex As JsonException
            Catch ex As ArgumentException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the highlight name prefix followed by one more than the highest number found after
    ''' that prefix in existing shape names. For example, names ending 007 and 012 give 013, and no
    ''' such names give 001.
    ''' </summary>
    Private Shared Function CreateNextPersistentPinkCorrectionName(layout As OMRTemplateLayoutDefinition) As String
        Dim highestNumber As Integer = 0
        If layout IsNot Nothing AndAlso layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                Dim number As Integer
                ' The prefix match ignores case. Names whose remainder is not an integer, such as
                ' the prefix followed by letters, do not count.
                If shape IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(shape.Name) AndAlso shape.Name.StartsWith(BubbleHighlightNamePrefix, StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(shape.Name.Substring(BubbleHighlightNamePrefix.Length).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, number) Then
                    highestNumber = Math.Max(highestNumber, number)
                End If
            Next
        End If
        ' The "000" format pads to at least three digits; 1000 or more prints in full.
        Return BubbleHighlightNamePrefix & (highestNumber + 1).ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Ends a one-shot creation tool. It returns to Select, drops every pending smart-field, grid,
    ''' table and image payload, pushes the tool to the document, then raises the completed event.
    ''' </summary>
    Private Sub CompleteRuntimeDesignerCreationTool()
        _runtimeDesignerToolName = "Select"
        _pendingSmartFieldAnswerSheetText = String.Empty
        _pendingBubbleGridPreset = Nothing
        _pendingTableTemplate = Nothing
        _pendingImageDataBase64 = String.Empty
        _pendingImageFileName = String.Empty
        _pendingImagePixelWidth = 0
        _pendingImagePixelHeight = 0
        _lastImageToolPreparedUtc = DateTime.MinValue
        ApplyRuntimeDesignerToolToDocument()
        RaiseEvent RuntimeDesignerCreationToolCompleted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Normalises the tool name, handles the tools that act at once, and clears pending payloads
    ''' that belong to other tools. Blank input means Select.
    ''' </summary>
    Public Sub SetRuntimeDesignerTool(toolName As String)
        Dim normalizedTool As String = If(String.IsNullOrWhiteSpace(toolName), "Select", toolName.Trim())
        ' Only the Text tool keeps pending smart-field text; choosing any other tool drops it.
        If Not String.Equals(normalizedTool, "Text", StringComparison.OrdinalIgnoreCase) Then
            _pendingSmartFieldAnswerSheetText = String.Empty
        End If
        ' Maps the alias names Bubbles, Mark and QRCode onto the names used further down.
        If String.Equals(normalizedTool, "Bubbles", StringComparison.OrdinalIgnoreCase) Then
            normalizedTool = "BubbleGroup"
        End If
        If String.Equals(normalizedTool, "Mark", StringComparison.OrdinalIgnoreCase) Then
            normalizedTool = "RegistrationMark"
        End If
        If String.Equals(normalizedTool, "QRCode", StringComparison.OrdinalIgnoreCase) Then
            normalizedTool = "MachineCode"
        End If
        ' An image prepared less than 500 ms ago is reused, so a repeated call does not prompt
        ' again. Otherwise a new image is prepared, and if that fails the tool ends straight back
        ' in Select.
        If String.Equals(normalizedTool, "Image", StringComparison.OrdinalIgnoreCase) Then
            Dim nowUtc As DateTime = DateTime.UtcNow
            If Not (Not String.IsNullOrWhiteSpace(_pendingImageDataBase64) AndAlso (nowUtc - _lastImageToolPreparedUtc).TotalMilliseconds < 500) Then
                If Not PreparePendingImageForInsertion() Then
                    CompleteRuntimeDesignerCreationTool()
                    Return
                End If
                _lastImageToolPreparedUtc = DateTime.UtcNow
            End If
        End If
        ' Registration marks and frames insert at once and then end the tool. A repeat within 300
        ' ms of the last insert still ends the tool but adds nothing, so a double trigger inserts
        ' one set.
        If String.Equals(normalizedTool, "RegistrationMark", StringComparison.OrdinalIgnoreCase) Then
            Dim nowUtc As DateTime = DateTime.UtcNow
            If (nowUtc - _lastStandardRegistrationMarksInsertUtc).TotalMilliseconds >= 300 Then
                _lastStandardRegistrationMarksInsertUtc = nowUtc
                AddStandardRegistrationMarks()
            End If
            CompleteRuntimeDesignerCreationTool()
            Return
        End If
        If String.Equals(normalizedTool, "Frame", StringComparison.OrdinalIgnoreCase) Then
            Dim nowUtc As DateTime = DateTime.UtcNow
            If (nowUtc - _lastFrameInsertUtc).TotalMilliseconds >= 300 Then
                _lastFrameInsertUtc = nowUtc
                CreateDefaultPersistentFrame()
            End If
            CompleteRuntimeDesignerCreationTool()
            Return
        End If
        ' Clears the payloads of tools other than the one chosen. The image timestamp is reset to
        ' MinValue so the next Image choice always prepares afresh.
        If Not String.Equals(normalizedTool, "BubbleGroup", StringComparison.OrdinalIgnoreCase) Then
            _pendingBubbleGridPreset = Nothing
        End If
        If Not String.Equals(normalizedTool, "Table", StringComparison.OrdinalIgnoreCase) Then
            _pendingTableTemplate = Nothing
        End If
        If Not String.Equals(normalizedTool, "Image", StringComparison.OrdinalIgnoreCase) Then
            _pendingImageDataBase64 = String.Empty
            _pendingImageFileName = String.Empty
            _pendingImagePixelWidth = 0
            _pendingImagePixelHeight = 0
            _lastImageToolPreparedUtc = DateTime.MinValue
        End If
        ' Names with no special case, such as Line, pass through trimmed but otherwise unchanged.
        _runtimeDesignerToolName = normalizedTool
        ApplyRuntimeDesignerToolToDocument()
    End Sub

    <Browsable(False)>
    Public ReadOnly Property RuntimeLineCreationToolActive As Boolean
        Get
            ' True only while the stored tool name is Line, ignoring case.
            Return String.Equals(_runtimeDesignerToolName, "Line", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Makes a single selection: the primary and the selected id are the same trimmed id, and the
    ''' set holds just that id, or nothing when it is empty.
    ''' </summary>
    Public Sub SelectRuntimeDesignerObject(objectId As String)
        _selectedRuntimeDesignerObjectId = If(objectId, String.Empty).Trim()
        _runtimeDesignerMultiSelectionPrimaryObjectId = _selectedRuntimeDesignerObjectId
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        If _selectedRuntimeDesignerObjectId.Length > 0 Then
            _runtimeDesignerMultiSelectedObjectIds.Add(_selectedRuntimeDesignerObjectId)
        End If
        ' Clears the page script's stored overlap click and pointer-down values before the new
        ' selection is applied to the document.
        ExecuteScriptSafely("window.__omrRuntimeDesignerOverlapLastClick=null;window.__omrRuntimeDesignerOverlapPointerDown=null;")
        ApplyRuntimeDesignerSelectionToDocument()
    End Sub

    ''' <summary>
    ''' Makes a multi-selection from trimmed, non-blank ids. The primary is always added to the set,
    ''' and a blank primary empties the whole set, so there is never a set without a primary.
    ''' </summary>
    Public Sub SelectRuntimeDesignerObjects(primaryObjectId As String, selectedObjectIds As IEnumerable(Of String))
        Dim primaryId As String = If(primaryObjectId, String.Empty).Trim()
        _selectedRuntimeDesignerObjectId = primaryId
        _runtimeDesignerMultiSelectionPrimaryObjectId = primaryId
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        If selectedObjectIds IsNot Nothing Then
            For Each selectedId As String In selectedObjectIds
                Dim trimmedId As String = If(selectedId, String.Empty).Trim()
                If trimmedId.Length > 0 Then
                    _runtimeDesignerMultiSelectedObjectIds.Add(trimmedId)
                End If
            Next
        End If
        If primaryId.Length > 0 Then
            _runtimeDesignerMultiSelectedObjectIds.Add(primaryId)
        Else
            _runtimeDesignerMultiSelectedObjectIds.Clear()
        End If
        ExecuteScriptSafely("window.__omrRuntimeDesignerOverlapLastClick=null;window.__omrRuntimeDesignerOverlapPointerDown=null;")
        ApplyRuntimeDesignerSelectionToDocument()
    End Sub

    ''' <summary>
    ''' Sets the same single-selection fields as SelectRuntimeDesignerObject, but runs no script and
    ''' does not apply the selection to the document.
    ''' </summary>
    Public Sub AdoptRuntimeDesignerSingleSelectionState(objectId As String)
        _selectedRuntimeDesignerObjectId = If(objectId, String.Empty).Trim()
        _runtimeDesignerMultiSelectionPrimaryObjectId = _selectedRuntimeDesignerObjectId
        _runtimeDesignerMultiSelectedObjectIds.Clear()
        If _selectedRuntimeDesignerObjectId.Length > 0 Then
            _runtimeDesignerMultiSelectedObjectIds.Add(_selectedRuntimeDesignerObjectId)
        End If
    End Sub

    ''' <summary>
    ''' A blank id is never selected. When the primary differs from the selected id, the set is
    ''' stale and only the selected id counts; otherwise membership in the set decides.
    ''' </summary>
    Private Function IsRuntimeDesignerObjectInCurrentSelection(objectId As String) As Boolean
        Dim result As Boolean
        Dim trimmedId As String = If(objectId, String.Empty).Trim()
        If trimmedId.Length = 0 Then
            result = False
        ElseIf Not String.Equals(_runtimeDesignerMultiSelectionPrimaryObjectId, _selectedRuntimeDesignerObjectId, StringComparison.OrdinalIgnoreCase) Then
            result = String.Equals(trimmedId, _selectedRuntimeDesignerObjectId, StringComparison.OrdinalIgnoreCase)
        Else
            result = _runtimeDesignerMultiSelectedObjectIds.Contains(trimmedId)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns the primary id first, then the other set members, skipping blanks and the primary
    ''' itself. An empty list means nothing is selected.
    ''' </summary>
    Private Function GetRuntimeDesignerSelectionIdsForDocument() As List(Of String)
        Dim selectionIds As New List(Of String)()
        Dim primaryId As String = If(_selectedRuntimeDesignerObjectId, String.Empty).Trim()
        If primaryId.Length = 0 Then
            Return selectionIds
        End If
        selectionIds.Add(primaryId)
        ' A stale set, whose primary no longer matches the selection, is reset to just the current
        ' id, so the document gets a single selection.
        If Not String.Equals(_runtimeDesignerMultiSelectionPrimaryObjectId, primaryId, StringComparison.OrdinalIgnoreCase) Then
            _runtimeDesignerMultiSelectionPrimaryObjectId = primaryId
            _runtimeDesignerMultiSelectedObjectIds.Clear()
            _runtimeDesignerMultiSelectedObjectIds.Add(primaryId)
            Return selectionIds
        End If
        For Each selectedId As String In _runtimeDesignerMultiSelectedObjectIds
            If Not String.IsNullOrWhiteSpace(selectedId) AndAlso Not String.Equals(selectedId, primaryId, StringComparison.OrdinalIgnoreCase) Then
                selectionIds.Add(selectedId)
            End If
        Next
        Return selectionIds
    End Function

    ''' <summary>
    ''' Previews one numeric frame property in the page without changing the layout. A blank id or
    ''' property name does nothing. Strings are escaped for the script literal, and the number is
    ''' written with invariant culture, so 1.5 never becomes "1,5" and adds an extra script
    ''' argument.
    ''' </summary>
    Public Sub PreviewRuntimeDesignerFrameNumericProperty(objectId As String, propertyName As String, propertyValue As Double)
        Dim trimmedId As String = If(objectId, String.Empty).Trim()
        Dim trimmedProperty As String = If(propertyName, String.Empty).Trim()
        If trimmedId.Length <> 0 AndAlso trimmedProperty.Length <> 0 Then
            InstallRuntimeDesignerMouseBridgeScript()
            ExecuteScriptSafely("if(window.previewOmrRuntimeDesignerFrameNumericProperty){window.previewOmrRuntimeDesignerFrameNumericProperty('" & EscapeJavaScriptString(trimmedId) & "','" & EscapeJavaScriptString(trimmedProperty) & "'," & propertyValue.ToString(CultureInfo.InvariantCulture) & ");}")
        End If
    End Sub

    ''' <summary>
    ''' Previews shape geometry, corner radius, border width and opacity in the page in the order
    ''' the script function takes them. Nothing is saved, and a blank id does nothing.
    ''' </summary>
    Public Sub PreviewRuntimeDesignerShapeNumericProperties(objectId As String, leftMm As Double, topMm As Double, widthMm As Double, heightMm As Double, cornerRadiusMm As Double, borderWidthMm As Double, opacityPercent As Integer)
        Dim trimmedId As String = If(objectId, String.Empty).Trim()
        If trimmedId.Length <> 0 Then
            InstallRuntimeDesignerMouseBridgeScript()
            ExecuteScriptSafely("if(window.previewOmrRuntimeDesignerShapeNumericProperties){window.previewOmrRuntimeDesignerShapeNumericProperties('" & EscapeJavaScriptString(trimmedId) & "'," & leftMm.ToString(CultureInfo.InvariantCulture) & " ," & topMm.ToString(CultureInfo.InvariantCulture) & " ," & widthMm.ToString(CultureInfo.InvariantCulture) & " ," & heightMm.ToString(CultureInfo.InvariantCulture) & " ," & cornerRadiusMm.ToString(CultureInfo.InvariantCulture) & " ," & borderWidthMm.ToString(CultureInfo.InvariantCulture) & " ," & opacityPercent.ToString(CultureInfo.InvariantCulture) & ");}")
        End If
    End Sub

    ''' <summary>
    ''' Previews text position, width, font size, opacity, gradient angle and rotation in the page,
    ''' with invariant-culture numbers. Nothing is saved, and a blank id does nothing.
    ''' </summary>
    Public Sub PreviewRuntimeDesignerTextNumericProperties(objectId As String, leftMm As Double, topMm As Double, widthMm As Double, fontSizePt As Double, opacityPercent As Integer, gradientAngleDegrees As Double, rotationDegrees As Double)
        Dim trimmedId As String = If(objectId, String.Empty).Trim()
        If trimmedId.Length <> 0 Then
            InstallRuntimeDesignerMouseBridgeScript()
            ExecuteScriptSafely("if(window.previewOmrRuntimeDesignerTextNumericProperties){window.previewOmrRuntimeDesignerTextNumericProperties('" & EscapeJavaScriptString(trimmedId) & "'," & leftMm.ToString(CultureInfo.InvariantCulture) & "," & topMm.ToString(CultureInfo.InvariantCulture) & "," & widthMm.ToString(CultureInfo.InvariantCulture) & "," & fontSizePt.ToString(CultureInfo.InvariantCulture) & "," & opacityPercent.ToString(CultureInfo.InvariantCulture) & "," & gradientAngleDegrees.ToString(CultureInfo.InvariantCulture) & "," & rotationDegrees.ToString(CultureInfo.InvariantCulture) & ");}")
        End If
    End Sub

End Class
