' Routes JSON messages from the runtime page designer to the persistent page layout and turns them
' into selection events, new items, or clamped position changes. Each message kind has an Is...
' test that looks for a quoted marker in the raw text and a Handle... routine that parses the JSON
' and branches on "eventName". Selection state lives in the shared _selected... fields, which
' later handlers and the bubble lookups read. Changes are written straight into
' _pageSurface.CurrentLayout, then recorded in undo history and announced. The Find...,
' Create...Name and Get...ZIndex helpers supply lookups, names and stacking order.
Imports System.Text.Json

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Scans the grids in list order and returns the id of the first grid that holds the bubble. It
    ''' returns an empty string, never Nothing, for a missing layout, a missing grid list, a blank
    ''' id, no match, or a matching grid whose Id is Nothing.
    ''' </summary>
    Private Shared Function FindPersistentBubbleGridIdByBubbleId(layout As OMRTemplateLayoutDefinition, bubbleId As String) As String
        If layout Is Nothing OrElse layout.BubbleGrids Is Nothing OrElse String.IsNullOrWhiteSpace(bubbleId) Then Return String.Empty

        For Each grid As OMRBubbleGridLayoutItem In layout.BubbleGrids
            If grid Is Nothing Then Continue For
            If OMRPageSurface.FindBubbleObjectById(grid, bubbleId) IsNot Nothing Then Return If(grid.Id, String.Empty)
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Two synthetic bubble indices share a question when integer division by ColumnCount gives the
    ''' same row. For example, with 4 columns, source "G1|index|6" gives row 6\4=1; a selected index
    ''' of 5 gives 1, so True; 3 gives 0, so False. A zero or negative column count returns False
    ''' before any division happens.
    ''' </summary>
    Private Shared Function IsSameSyntheticBubbleGridQuestion(sourceBubbleId As String, selectedGridId As String, selectedBubbleIndex As Integer, selectedGrid As OMRBubbleGridLayoutItem) As Boolean
        If selectedGrid Is Nothing OrElse String.IsNullOrWhiteSpace(sourceBubbleId) OrElse String.IsNullOrWhiteSpace(selectedGridId) OrElse selectedBubbleIndex < 0 OrElse selectedGrid.ColumnCount <= 0 Then
            Return False
        End If

        Dim sourceBubbleIndex As Integer = -1
        If Not TryGetSyntheticBubbleGridIndex(sourceBubbleId, selectedGridId, sourceBubbleIndex) Then Return False
        Return (sourceBubbleIndex \ selectedGrid.ColumnCount) = (selectedBubbleIndex \ selectedGrid.ColumnCount)
    End Function

    ''' <summary>
    ''' A synthetic id has the form "&lt;trimmed gridId&gt;|index|&lt;n&gt;". The prefix is matched
    ''' case-insensitively. Callers must rely only on the return value: Integer.TryParse overwrites
    ''' bubbleIndex with 0 when parsing fails, and a parsed negative is left in place even though
    ''' False is returned.
    ''' </summary>
    Private Shared Function TryGetSyntheticBubbleGridIndex(sourceBubbleId As String, gridId As String, ByRef bubbleIndex As Integer) As Boolean
        bubbleIndex = -1
        If String.IsNullOrWhiteSpace(sourceBubbleId) OrElse String.IsNullOrWhiteSpace(gridId) Then Return False

        Dim prefix As String = gridId.Trim & "|index|"
        If Not sourceBubbleId.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return False
        ' NumberStyles.Integer allows surrounding whitespace and a leading sign. The invariant
        ' culture keeps parsing the same on every machine locale.
        Return Integer.TryParse(sourceBubbleId.Substring(prefix.Length), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, bubbleIndex) AndAlso bubbleIndex >= 0
    End Function

    ''' <summary>
    ''' Only grids with exactly two columns are searched, so a bubble in a grid of any other width
    ''' gives Nothing even if its id matches. The first hit in list order wins.
    ''' </summary>
    Private Shared Function FindPersistentTrueFalseBubbleObjectById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRBubbleLayoutItem
        If layout Is Nothing OrElse layout.BubbleGrids Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing
        For Each grid As OMRBubbleGridLayoutItem In layout.BubbleGrids
            If grid Is Nothing OrElse grid.ColumnCount <> 2 Then Continue For
            Dim bubble As OMRBubbleLayoutItem = OMRPageSurface.FindBubbleObjectById(grid, objectId)
            If bubble IsNot Nothing Then Return bubble
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches on "eventName". "create" is handled before the objectId check because a create
    ''' message needs only coordinates. The other events need a non-blank objectId and a loaded
    ''' layout. Malformed JSON is swallowed by the JsonException catch, so the message is dropped
    ''' without any change.
    ''' </summary>
    Private Sub HandleRuntimeDesignerBubbleGridMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root As JsonElement = document.RootElement
                Dim eventName As String = ReadJsonString(root, "eventName")

                If String.Equals(eventName, "create", StringComparison.OrdinalIgnoreCase) Then
                    Dim createdX As Double = ReadJsonDouble(root, "x")
                    Dim createdY As Double = ReadJsonDouble(root, "y")
                    ' A pending grid preset is placed if one exists, and the creation tool is then
                    ' finished. Otherwise a default grid is created at the same point.
                    If TryCreatePendingBubbleGridPresetAt(createdX, createdY) Then
                        CompleteRuntimeDesignerCreationTool()
                    Else
                        CreateDefaultPersistentBubbleGrid(createdX, createdY)
                    End If
                    Return
                End If

                Dim objectId As String = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then Return
                If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

                If String.Equals(eventName, "select", StringComparison.OrdinalIgnoreCase) Then
                    Dim selectedLeft As Double = 0.0R
                    Dim selectedTop As Double = 0.0R
                    Dim selectedWidth As Double = 0.0R
                    Dim selectedHeight As Double = 0.0R
                    ' AndAlso short-circuits, so once one of the four fields is missing or not
                    ' numeric, the later ones are not read and geometry counts as invalid.
                    Dim hasSelectedGeometry As Boolean = _
                            TryReadJsonDouble(root, "left", selectedLeft) AndAlso _
                            TryReadJsonDouble(root, "top", selectedTop) AndAlso _
                            TryReadJsonDouble(root, "width", selectedWidth) AndAlso _
                            TryReadJsonDouble(root, "height", selectedHeight)

                    ' The sign is discarded, so a negative width or height counts as its size.
                    ' Only a zero or missing size makes the geometry invalid.
                    selectedWidth = Math.Abs(selectedWidth)
                    selectedHeight = Math.Abs(selectedHeight)
                    _selectedRuntimeBubbleGeometryValid = hasSelectedGeometry AndAlso selectedWidth > 0.0R AndAlso selectedHeight > 0.0R
                    If _selectedRuntimeBubbleGeometryValid Then
                        _selectedRuntimeBubbleLeftMm = selectedLeft
                        _selectedRuntimeBubbleTopMm = selectedTop
                        _selectedRuntimeBubbleWidthMm = selectedWidth
                        _selectedRuntimeBubbleHeightMm = selectedHeight
                    Else
                        _selectedRuntimeBubbleLeftMm = 0.0R
                        _selectedRuntimeBubbleTopMm = 0.0R
                        _selectedRuntimeBubbleWidthMm = 0.0R
                        _selectedRuntimeBubbleHeightMm = 0.0R
                    End If
                    ' Valid geometry marks this as a runtime bubble selection. Its grid id, index
                    ' and name are stored and the event is raised without looking up the
                    ' persistent layout, so the handler returns here.
                    If _selectedRuntimeBubbleGeometryValid Then
                        _selectedRuntimeBubbleObjectId = objectId.Trim
                        _selectedRuntimeBubbleGridId = ReadJsonString(root, "gridId").Trim
                        Dim selectedBubbleIndex As Double = -1.0R
                        ' The index arrives as a JSON number and is truncated, so 2.9 becomes 2. A
                        ' missing or negative value stores -1.
                        If TryReadJsonDouble(root, "bubbleIndex", selectedBubbleIndex) AndAlso selectedBubbleIndex >= 0.0R Then
                            _selectedRuntimeBubbleIndex = CInt(Math.Truncate(selectedBubbleIndex))
                        Else
                            _selectedRuntimeBubbleIndex = -1
                        End If
                        _selectedRuntimeBubbleName = ReadJsonString(root, "bubbleName").Trim
                        _selectedRuntimeDesignerObjectId = objectId.Trim
                        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId.Trim, "Bubble"))
                        Return
                    End If

                    ' Invalid geometry clears every runtime-bubble field so no stale bubble stays
                    ' selected. Control then falls through to the persistent bubble and grid
                    ' checks below.
                    _selectedRuntimeBubbleObjectId = String.Empty
                    _selectedRuntimeBubbleGeometryValid = False
                    _selectedRuntimeBubbleLeftMm = 0.0R
                    _selectedRuntimeBubbleTopMm = 0.0R
                    _selectedRuntimeBubbleWidthMm = 0.0R
                    _selectedRuntimeBubbleHeightMm = 0.0R
                    _selectedRuntimeBubbleGridId = String.Empty
                    _selectedRuntimeBubbleIndex = -1
                    _selectedRuntimeBubbleName = String.Empty
                End If

                'Check if this is a Bubble
                Dim bubble As OMRBubbleLayoutItem = FindPersistentBubbleObjectById(_pageSurface.CurrentLayout, objectId)

                ' For a persistent bubble, only "select" changes the selection. Every other event
                ' for a bubble id ends here without touching the layout.
                If bubble IsNot Nothing Then
                    If String.Equals(eventName, "select", StringComparison.OrdinalIgnoreCase) Then
                        _selectedRuntimeDesignerObjectId = bubble.Id
                        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(bubble.Id, "Bubble"))
                    End If
                    Return
                End If

                'Standard Bubble Grid handling
                If String.Equals(eventName, "edit-request", StringComparison.OrdinalIgnoreCase) Then
                    ' Locked or unknown grids ignore the edit request. Listeners get the selection
                    ' event first, then the edit request carrying a preset snapshot of the grid.
                    If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return
                    Dim selectedGrid As OMRBubbleGridLayoutItem = FindPersistentBubbleGridById(_pageSurface.CurrentLayout, objectId)
                    If selectedGrid Is Nothing OrElse selectedGrid.IsLocked Then Return
                    _selectedRuntimeDesignerObjectId = objectId
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Bubble Grid"))
                    RaiseEvent RuntimeDesignerBubbleGridEditRequested(Me, New OMRDesignerBubbleGridEditRequestedEventArgs(objectId, CreateBubbleGridPresetSnapshot(selectedGrid)))
                    Return
                End If

                ' "resize-end" returns early so it does not fall through to the generic selection
                ' at the end.
                If String.Equals(eventName, "resize-end", StringComparison.OrdinalIgnoreCase) Then Return

                If String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase) Then
                    Dim grid As OMRBubbleGridLayoutItem = FindPersistentBubbleGridById(_pageSurface.CurrentLayout, objectId)
                    If grid Is Nothing Then Return
                    Dim left As Double = ReadJsonDouble(root, "left")
                    Dim top As Double = ReadJsonDouble(root, "top")
                    Dim gridWidth As Double = OMRPageSurface.GetBubbleGridWidthMillimeters(grid)
                    Dim gridHeight As Double = OMRPageSurface.GetBubbleGridHeightMillimeters(grid)
                    Dim leftMargin As Double = OMRPageSurface.GetBubbleGridLeftVisualMarginMillimeters(grid)
                    Dim rightMargin As Double = OMRPageSurface.GetBubbleGridRightVisualMarginMillimeters(grid)
                    Dim topMargin As Double = OMRPageSurface.GetBubbleGridTopVisualMarginMillimeters(grid)
                    Dim bottomMargin As Double = OMRPageSurface.GetBubbleGridBottomVisualMarginMillimeters(grid)
                    ' Each axis is clamped so the grid plus its visual margins stays on the 210 x
                    ' 297 mm page. Example: width 60, margins 2 and 2, left 160 gives Min(148,
                    ' 160) = 148, then Max(2, 148) = 148. If the grid is too wide for the page,
                    ' the outer Max wins and the left margin is used.
                    grid.LeftMm = Math.Max(leftMargin, Math.Min(210.0R - gridWidth - rightMargin, left))
                    grid.TopMm = Math.Max(topMargin, Math.Min(297.0R - gridHeight - bottomMargin, top))
                    _selectedRuntimeDesignerObjectId = objectId
                    ' The object hierarchy is rebuilt after the position change, then correction
                    ' markers are synced to the grid. History is recorded next, and only then are
                    ' listeners notified and the page redrawn in place.
                    _pageSurface.RebuildPersistentBubbleObjectHierarchy()
                    SynchronizeBubbleCorrectionMarkersWithGrid(grid)
                    RecordUndoRedoHistory("Move bubble grid")
                    _pageSurface.NotifyLayoutChangedWithoutReload()
                    RefreshCurrentSvgPageInPlace()
                    Return
                End If

                ' Any other event name ends here and selects the id as a bubble grid. This
                ' includes a "select" whose geometry was invalid and that matched no persistent
                ' bubble.
                _selectedRuntimeDesignerObjectId = objectId
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Bubble Grid"))
            End Using
        Catch ex As JsonException
        End Try
    End Sub

    ''' <summary>
    ''' Adds a frame only when the page has none, showing an information box otherwise. The default
    ''' frame leaves 5 mm around the page: left 5 and width 200 end at 205, and top 5 and height 287
    ''' end at 292 of 297.
    ''' </summary>
    Private Sub CreateDefaultPersistentFrame()
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        If OMRPAGE_HasFrameOrBorder(layout) Then
            MessageBox.Show(
                OMRMessageBoxText.T("M138", "Only one frame is allowed per page. Select and edit the existing frame."),
                OMRMessageBoxText.T("M124", "One frame per page"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return
        End If
        ' The frame list is created on first use, so a layout loaded without frames can still take
        ' one.
        If layout.Frames Is Nothing Then layout.Frames = New List(Of OMRFrameLayoutItem)()

        Dim frameTopMm As Double = 5.0R
        Dim frameHeightMm As Double = 287.0R
        ' A half-page region gives a 138.5 mm frame. The upper one spans 5 to 143.5, and the lower
        ' one spans 153.5 to 292, leaving a 10 mm gap between them. Any other region keeps the
        ' full-page values.
        Select Case _pageSurface.ActivePageRegion
            Case OMRActivePageRegion.UpperHalf
                frameTopMm = 5.0R
                frameHeightMm = 138.5R

            Case OMRActivePageRegion.LowerHalf
                frameTopMm = 153.5R
                frameHeightMm = 138.5R
        End Select

        ' The "N" format gives 32 hex digits with no hyphens, and ids are compared with these
        ' values elsewhere in the designer.
        Dim frame As New OMRFrameLayoutItem() With {
            .Id = Guid.NewGuid().ToString("N"),
            .Name = CreateNextPersistentFrameName(layout),
            .LeftMm = 5.0R,
            .TopMm = frameTopMm,
            .WidthMm = 200.0R,
            .HeightMm = frameHeightMm,
            .BorderColorArgb = Color.Black.ToArgb(),
            .BorderWidthMm = 0.35R,
            .BorderStyle = OMRLineStyle.Solid,
            .BorderType = OMRFrameBorderType.Single,
            .DoubleBorderGapMm = 1.5R,
            .CornerRadiusMm = 0.0R,
            .Opacity = 100,
            .IsVisible = True,
            .IsLocked = False,
            .ZIndex = GetNextPersistentFrameZIndex(layout)
        }

        ' The frame is added and selected before the commit. The selection event is raised
        ' afterwards, so listeners see the committed layout.
        layout.Frames.Add(frame)
        _selectedRuntimeDesignerObjectId = frame.Id

        CommitLayoutChangeAndRefreshPageInPlace("Add frame")
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(frame.Id, "Frame"))
    End Sub

    ''' <summary>
    ''' The number comes from the current count, not from existing names. With two frames the result
    ''' is "Frame_003". "000" is only a minimum width, so the 1000th frame gets "Frame_1000".
    ''' </summary>
    Private Shared Function CreateNextPersistentFrameName(layout As OMRTemplateLayoutDefinition) As String
        Dim index As Integer = 1
        If layout IsNot Nothing AndAlso layout.Frames IsNot Nothing Then index = layout.Frames.Count + 1
        Return "Frame_" & index.ToString("000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Places a new frame one above the highest frame or line. Shapes and texts are not considered,
    ''' and an empty layout gives 0.
    ''' </summary>
    Private Shared Function GetNextPersistentFrameZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        Dim maxZIndex As Integer = -1

        If layout IsNot Nothing Then
            If layout.Frames IsNot Nothing Then
                For Each frame As OMRFrameLayoutItem In layout.Frames
                    If frame Is Nothing Then Continue For
                    maxZIndex = Math.Max(maxZIndex, frame.ZIndex)
                Next
            End If

            If layout.Lines IsNot Nothing Then
                For Each line As OMRLineLayoutItem In layout.Lines
                    If line Is Nothing Then Continue For
                    maxZIndex = Math.Max(maxZIndex, line.ZIndex)
                Next
            End If
        End If

        Return maxZIndex + 1
    End Function

    ''' <summary>
    ''' A plain substring test for the quoted marker, with no parsing, so it is cheap enough to run
    ''' on every incoming message before choosing a handler.
    ''' </summary>
    Private Function IsRuntimeDesignerFrameMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerFrame""")
    End Function

    ''' <summary>
    ''' Any message with a non-blank objectId selects that frame. "eventName" is not read, so moves
    ''' or other frame events change nothing here.
    ''' </summary>
    Private Sub HandleRuntimeDesignerFrameMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root As JsonElement = document.RootElement
                Dim objectId As String = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then Return
                _selectedRuntimeDesignerObjectId = objectId
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Frame"))
            End Using
        Catch jsonEx As JsonException
        End Try
    End Sub

    Private Function IsRuntimeDesignerTextMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerText""")
    End Function

    ''' <summary>
    ''' "select" only updates the selection, and "create" adds a text item. "move-end" and
    ''' "geometry-end" clamp and store the new geometry, and every other event is ignored. JSON and
    ''' argument errors are swallowed, leaving the layout as it was.
    ''' </summary>
    Private Sub HandleRuntimeDesignerTextMessage(jsonMessage As String)
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root As JsonElement = document.RootElement
                Dim eventName As String = ReadJsonString(root, "eventName")
                Dim objectId As String = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then Return

                If String.Equals(eventName, "select", StringComparison.OrdinalIgnoreCase) Then
                    _selectedRuntimeDesignerObjectId = objectId
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Text"))
                    Return
                End If

                Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
                ' The text list is created on first use so that the create and move branches can
                ' rely on it.
                If layout.Texts Is Nothing Then layout.Texts = New List(Of OMRTextLayoutItem)()

                If String.Equals(eventName, "create", StringComparison.OrdinalIgnoreCase) Then
                    Dim createdLeftMm As Double = ReadJsonDouble(root, "left")
                    Dim createdTopMm As Double = ReadJsonDouble(root, "top")
                    ' The width is at least 10 mm and capped at the page's right edge, but the cap
                    ' itself never drops below 10. For example, left 205 with width 30 gives
                    ' Max(10, 5) = 10, so the width becomes 10.
                    Dim createdWidthMm As Double = Math.Max(10.0R, ReadJsonDouble(root, "width"))
                    Dim maxWidthForPage As Double = Math.Max(10.0R, (210.0R - 0.0R) - createdLeftMm)
                    createdWidthMm = Math.Min(createdWidthMm, maxWidthForPage)

                    ' An id that already exists is reused untouched, yet it is still committed,
                    ' selected and the tool completed. A repeated create message therefore adds no
                    ' duplicate item.
                    Dim textItem As OMRTextLayoutItem = FindPersistentTextById(layout, objectId)
                    If textItem Is Nothing Then
                        textItem = New OMRTextLayoutItem() With {
                            .Id = objectId,
                            .Name = CreateNextPersistentTextName(layout)
                        }
                        ' Pending smart-field text is used once. It is cleared further down only
                        ' when a new item is actually added.
                        textItem.Text = If(String.IsNullOrWhiteSpace(_pendingSmartFieldAnswerSheetText), "Text", _pendingSmartFieldAnswerSheetText)

                        ' Left and top are floored at 0, while the width cap above used the
                        ' unfloored left.
                        textItem.LeftMm = Math.Max(0.0R, createdLeftMm)
                        textItem.TopMm = Math.Max(0.0R, createdTopMm)
                        textItem.WidthMm = createdWidthMm

                        textItem.FontFamily = "Segoe UI"
                        textItem.FontSizePt = 12.0R
                        textItem.IsBold = False
                        textItem.IsItalic = False
                        textItem.IsUnderline = False

                        textItem.TextColorArgb = Color.Black.ToArgb()
                        textItem.FillType = OMRTextFillType.Solid
                        textItem.GradientColor1Argb = Color.Black.ToArgb()
                        textItem.GradientColor2Argb = Color.FromArgb(255, 35, 74, 117).ToArgb()
                        textItem.GradientColor3Argb = Color.FromArgb(255, 67, 105, 171).ToArgb()
                        textItem.GradientColor4Argb = Color.RoyalBlue.ToArgb()
                        textItem.GradientStartColorArgb = Color.Black.ToArgb()
                        textItem.GradientEndColorArgb = Color.RoyalBlue.ToArgb()

                        textItem.GradientAngleDegrees = 0.0R
                        textItem.RotationDegrees = 0.0R
                        textItem.TextDirection = OMRTextDirection.Automatic
                        textItem.TextAlignment = OMRTextAlignment.Start
                        textItem.Opacity = 100
                        textItem.IsVisible = True
                        textItem.IsLocked = False
                        ' New text is stacked above every frame, shape, line and existing text.
                        textItem.ZIndex = GetNextPersistentTextZIndex(layout)

                        layout.Texts.Add(textItem)
                        _pendingSmartFieldAnswerSheetText = String.Empty
                    End If

                    _selectedRuntimeDesignerObjectId = objectId
                    CommitLayoutChangeAndRefreshPageInPlace("Add text")
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Text"))
                    CompleteRuntimeDesignerCreationTool()
                    Return
                End If

                ' Only these two events change geometry, and all other non-select events end here.
                If Not String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase) _
                AndAlso Not String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                Dim item As OMRTextLayoutItem = FindPersistentTextById(layout, objectId)
                If item Is Nothing Then Return

                Dim left As Double = ReadJsonDouble(root, "left")
                Dim top As Double = ReadJsonDouble(root, "top")
                ' Only "geometry-end" carries a new width, limited to 5 to 210 mm. It is applied
                ' before the position bounds below, which then use the new width.
                If String.Equals(eventName, "geometry-end", StringComparison.OrdinalIgnoreCase) Then
                    Dim newWidthMm As Double = Math.Max(5.0R, ReadJsonDouble(root, "width"))
                    item.WidthMm = Math.Min(newWidthMm, 210.0R)
                End If

                ' Ordinary text may hang off the page as long as a 3 mm sliver stays visible.
                ' Example: with width 50, minimumInsideX = Min(0, 3 - 50) = -47 and maximumInsideX
                ' = 207. A left of 220 becomes 207 and a left of -60 becomes -47. The same logic
                ' applies vertically with the rendered height.
                Dim pageMargin As Double = 0.0R
                Dim minimumVisibleSliverMm As Double = 3.0R
                Dim renderedHeightMm As Double = OMRPageSurface.GetTextLogicalHeightMillimeters(item)
                Dim minimumInsideX As Double = Math.Min(pageMargin, minimumVisibleSliverMm - item.WidthMm)
                Dim maximumInsideX As Double = (210.0R - pageMargin) - minimumVisibleSliverMm
                Dim minimumInsideY As Double = Math.Min(pageMargin, minimumVisibleSliverMm - renderedHeightMm)
                Dim maximumInsideY As Double = (297.0R - pageMargin) - minimumVisibleSliverMm

                ' Text blocks must stay fully inside a 2 mm margin. When a block is wider or
                ' taller than the page allows, the Max in each bound pins it at 2.
                If item.IsTextBlock Then
                    Dim blockMargin As Double = 2.0R
                    Dim blockMaximumLeft As Double = Math.Max(blockMargin, 210.0R - item.WidthMm - blockMargin)
                    Dim blockMaximumTop As Double = Math.Max(blockMargin, 297.0R - renderedHeightMm - blockMargin)
                    item.LeftMm = Math.Max(blockMargin, Math.Min(blockMaximumLeft, left))
                    item.TopMm = Math.Max(blockMargin, Math.Min(blockMaximumTop, top))
                Else
                    item.LeftMm = Math.Max(minimumInsideX, Math.Min(maximumInsideX, left))
                    item.TopMm = Math.Max(minimumInsideY, Math.Min(maximumInsideY, top))
                End If
                _selectedRuntimeDesignerObjectId = objectId
                ' Unlike the grid move, only history and a no-reload notification follow, and the
                ' page is not redrawn here.
                RecordUndoRedoHistory("Move or resize text")
                _pageSurface.NotifyLayoutChangedWithoutReload()
            End Using

        Catch jsonEx As JsonException
        Catch argEx As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Ids match case-insensitively and the first match wins. Null entries are skipped, and blank
    ''' ids or missing lists give Nothing.
    ''' </summary>
    Private Shared Function FindPersistentTextById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRTextLayoutItem
        If layout Is Nothing OrElse layout.Texts Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing
        For Each item As OMRTextLayoutItem In layout.Texts
            If item Is Nothing Then Continue For
            If String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Numbered from the current count with a zero-padded minimum of three digits, so the first
    ''' text is "Text_001".
    ''' </summary>
    Private Shared Function CreateNextPersistentTextName(layout As OMRTemplateLayoutDefinition) As String
        Dim index As Integer = 1
        If layout IsNot Nothing AndAlso layout.Texts IsNot Nothing Then index = layout.Texts.Count + 1
        Return "Text_" & index.ToString("000", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Takes the highest ZIndex across frames, shapes, lines and texts and adds one. It gives 0
    ''' when the layout is missing or every list is empty.
    ''' </summary>
    Private Shared Function GetNextPersistentTextZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        If layout Is Nothing Then Return 0

        Dim maxZIndex As Integer = -1

        If layout.Frames IsNot Nothing Then
            For Each frame As OMRFrameLayoutItem In layout.Frames
                If frame Is Nothing Then Continue For
                maxZIndex = Math.Max(maxZIndex, frame.ZIndex)
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                If shape Is Nothing Then Continue For
                maxZIndex = Math.Max(maxZIndex, shape.ZIndex)
            Next
        End If

        If layout.Lines IsNot Nothing Then
            For Each line As OMRLineLayoutItem In layout.Lines
                If line Is Nothing Then Continue For
                maxZIndex = Math.Max(maxZIndex, line.ZIndex)
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each text As OMRTextLayoutItem In layout.Texts
                If text Is Nothing Then Continue For
                maxZIndex = Math.Max(maxZIndex, text.ZIndex)
            Next
        End If

        Return maxZIndex + 1
    End Function

    Private Function IsRuntimeDesignerMoveAxisMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerMoveAxis""")
    End Function

    ''' <summary>
    ''' The "axis" value is forwarded as read, with no check against known axis names. Malformed
    ''' JSON raises no event.
    ''' </summary>
    Private Sub HandleRuntimeDesignerMoveAxisMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim axis As String = ReadJsonString(document.RootElement, "axis")
                RaiseEvent RuntimeMoveAxisChanged(Me, New OMRRuntimeMoveAxisChangedEventArgs(axis))
            End Using
        Catch jsonEx As JsonException
        End Try
    End Sub

    Private Function IsRuntimeDesignerResizeAxisMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerResizeAxis""")
    End Function

    ''' <summary>
    ''' Mirrors the move-axis handler: the "axis" value is forwarded unvalidated, and malformed JSON
    ''' raises nothing.
    ''' </summary>
    Private Sub HandleRuntimeDesignerResizeAxisMessage(jsonMessage As String)
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim axis As String = ReadJsonString(document.RootElement, "axis")
                RaiseEvent RuntimeResizeAxisChanged(Me, New OMRRuntimeResizeAxisChangedEventArgs(axis))
            End Using
        Catch jsonEx As JsonException
        End Try
    End Sub

    ''' <summary>
    ''' Detects only the probe marker in the raw text. Parsing and handling of such messages are
    ''' done elsewhere.
    ''' </summary>
    Private Function IsRuntimeDesignerPinkProbeMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerPinkProbe""")
    End Function
End Class
