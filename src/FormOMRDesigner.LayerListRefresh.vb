' Rebuilds the form's flat layer list from the page surface's current layout and keeps the list
' selection, the properties panel and the page selection in step. The refresh clears the ListView
' and adds one row per layout object, group by group. Within each group, rows are sorted by
' descending ZIndex and then by name, and each row stores the object Id in its Tag. Selection then
' goes back through OMRLIST_SelectLayerById, which matches a Tag, resets the multi-selection state
' to that one row and opens the matching properties view, optionally selecting the object on the
' page as well. The Find helpers turn an Id into a layout object by scanning the current layout's
' collections case-insensitively, and OMRLIST_IsSynchronizingSelection is raised whenever code
' changes the list's selection.
Imports System.Drawing.Drawing2D
Imports System.IO.Compression
Imports SkiaSharp
Partial Public Class FormOMRDesigner
    Inherits Form






    ''' <summary>
    ''' Type-column text for machine code rows; their tooltip says "Barcode" while the type column
    ''' shows this lowercase value.
    ''' </summary>
    Private Const OMRLIST_TypeBarcode As String = "barcode"

    ''' <summary>
    ''' Captures the current selection, rebuilds every row, then reselects by Id. Nothing changes if
    ''' the list, the page designer or its surface is missing.
    ''' </summary>
    Private Sub OMRLIST_RefreshFlatLayersCore()
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing Then
            Return
        End If

        ' The page designer's selection takes priority; the list's own selected row is only used
        ' when the page reports a blank Id.
        Dim selectedObjectId As String = UserControlomrPageDesigner1.SelectedRuntimeDesignerObjectId

        If String.IsNullOrWhiteSpace(selectedObjectId) Then
            selectedObjectId = OMRLIST_GetSelectedListObjectId()
        End If

        ' Hierarchy tags never appear as rows in this flat list, so they are dropped here. With
        ' the hierarchy installed, an empty Id leaves the existing multi-selection state untouched
        ' at the end of the refresh.
        If OMRHIER_Installed Then
            If OMRHIER_IsHierarchyTag(selectedObjectId) Then

                selectedObjectId = String.Empty

            End If

        End If

        ' The multi-selection is saved before rebuilding because OMRLIST_SelectLayerById
        ' overwrites the primary Id and clears the shared secondary list. Copying the secondaries
        ' into a new List keeps them alive after that Clear.
        Dim preservedPrimaryObjectId As String = OMRLIST_MultiSelectionPrimaryObjectId
        Dim preservedSecondaryObjectIds As New List(Of String)(OMRLIST_MultiSelectionSecondaryObjectIds)
        Dim currentLayout As OMRTemplateLayoutDefinition = UserControlomrPageDesigner1.PageSurface.CurrentLayout

        ' Raised for the whole rebuild, since clearing and re-adding rows changes the list's
        ' selection from code rather than from the user.
        OMRLIST_IsSynchronizingSelection = True
        Try
            ' BeginUpdate suspends repainting while rows are replaced; the matching EndUpdate sits
            ' in the Finally block so painting always resumes.
            OMRLIST_ListViewDesignerObjects.BeginUpdate()
            OMRLIST_ListViewDesignerObjects.Items.Clear()

            If currentLayout IsNot Nothing AndAlso currentLayout.Frames IsNot Nothing Then
                ' Sorting a copy leaves the layout's own collection order untouched. The comparer
                ' puts Nothing entries last, then higher ZIndex first, then names ignoring case.
                ' Example: ZIndex 5 "b", 2 "c" and 5 "A" sort to "A", "b", "c"; for left 5 and
                ' right 2, 2.CompareTo(5) is negative, so left comes first.
                Dim sortedFrames As New List(Of OMRFrameLayoutItem)(currentLayout.Frames)
                sortedFrames.Sort(
                Function(leftItem As OMRFrameLayoutItem, rightItem As OMRFrameLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                ' Nothing entries were sorted to the end and are skipped here rather than becoming
                ' rows.
                For Each frameLayoutItem As OMRFrameLayoutItem In sortedFrames
                    If frameLayoutItem Is Nothing Then
                        Continue For
                    End If

                    ' Row layout: the main text is the visibility state, followed by subitems for
                    ' lock state, name and type label. The Tag holds the Id, which is the only
                    ' thing selection matching looks at.
                    Dim layerItem As New ListViewItem(If(frameLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = frameLayoutItem.Id,
                        .ToolTipText = frameLayoutItem.Name & " (Frame)"
                    }

                    layerItem.SubItems.Add(If(frameLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(frameLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeFrame)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Groups are appended in a fixed order, so every shape row follows every frame row
            ' whatever their ZIndex values are; ZIndex only orders rows within a group.
            If currentLayout IsNot Nothing AndAlso currentLayout.Shapes IsNot Nothing Then
                Dim sortedShapes As New List(Of OMRShapeLayoutItem)(currentLayout.Shapes)
                sortedShapes.Sort(
                Function(leftItem As OMRShapeLayoutItem, rightItem As OMRShapeLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each shapeLayoutItem As OMRShapeLayoutItem In sortedShapes
                    If shapeLayoutItem Is Nothing Then
                        Continue For
                    End If

                    ' Shapes that OMRDesignHierarchy.IsPinkCorrectionShape accepts get "Pink
                    ' Correction" in the tooltip and OMRLIST_TypePinkCorrection in the type
                    ' column. All other shapes use the display name of their ShapeType and
                    ' OMRLIST_TypeShape.
                    Dim layerItem As New ListViewItem(If(shapeLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = shapeLayoutItem.Id,
                        .ToolTipText = shapeLayoutItem.Name & " (" & If(OMRDesignHierarchy.IsPinkCorrectionShape(shapeLayoutItem), "Pink Correction", OMRLIST_GetShapeTypeDisplayName(shapeLayoutItem.ShapeType)) & ")"
                    }

                    layerItem.SubItems.Add(If(shapeLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(shapeLayoutItem.Name)
                    layerItem.SubItems.Add(If(OMRDesignHierarchy.IsPinkCorrectionShape(shapeLayoutItem), OMRLIST_TypePinkCorrection, OMRLIST_TypeShape))

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Each grid gets one row, but the bubbles inside a grid get none. This is why the
            ' reselection step below falls back to a bubble lookup.
            If currentLayout IsNot Nothing AndAlso currentLayout.BubbleGrids IsNot Nothing Then
                Dim sortedBubbleGrids As New List(Of OMRBubbleGridLayoutItem)(currentLayout.BubbleGrids)
                sortedBubbleGrids.Sort(
                Function(leftItem As OMRBubbleGridLayoutItem, rightItem As OMRBubbleGridLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each bubbleGridLayoutItem As OMRBubbleGridLayoutItem In sortedBubbleGrids
                    If bubbleGridLayoutItem Is Nothing Then
                        Continue For
                    End If

                    Dim layerItem As New ListViewItem(If(bubbleGridLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = bubbleGridLayoutItem.Id,
                        .ToolTipText = bubbleGridLayoutItem.Name & " (Bubble Grid)"
                    }

                    layerItem.SubItems.Add(If(bubbleGridLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(bubbleGridLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeBubbleGrid)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Registration marks use the same null-last, descending-ZIndex, then-name ordering as
            ' the other groups.
            If currentLayout IsNot Nothing AndAlso currentLayout.RegistrationMarks IsNot Nothing Then
                Dim sortedRegistrationMarks As New List(Of OMRRegistrationMarkLayoutItem)(currentLayout.RegistrationMarks)
                sortedRegistrationMarks.Sort(
                Function(leftItem As OMRRegistrationMarkLayoutItem, rightItem As OMRRegistrationMarkLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each registrationMarkLayoutItem As OMRRegistrationMarkLayoutItem In sortedRegistrationMarks
                    If registrationMarkLayoutItem Is Nothing Then
                        Continue For
                    End If

                    Dim layerItem As New ListViewItem(If(registrationMarkLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = registrationMarkLayoutItem.Id,
                        .ToolTipText = registrationMarkLayoutItem.Name & " (Registration Mark)"
                    }

                    layerItem.SubItems.Add(If(registrationMarkLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(registrationMarkLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeRegistrationMark)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Image rows follow the registration mark rows and use the same row layout.
            If currentLayout IsNot Nothing AndAlso currentLayout.Images IsNot Nothing Then
                Dim sortedImages As New List(Of OMRImageLayoutItem)(currentLayout.Images)
                sortedImages.Sort(
                Function(leftItem As OMRImageLayoutItem, rightItem As OMRImageLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each imageLayoutItem As OMRImageLayoutItem In sortedImages
                    If imageLayoutItem Is Nothing Then
                        Continue For
                    End If

                    Dim layerItem As New ListViewItem(If(imageLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = imageLayoutItem.Id,
                        .ToolTipText = imageLayoutItem.Name & " (Image)"
                    }

                    layerItem.SubItems.Add(If(imageLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(imageLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeImage)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Machine code objects are shown as barcodes in both the tooltip and the type column.
            If currentLayout IsNot Nothing AndAlso currentLayout.MachineCodes IsNot Nothing Then
                Dim sortedMachineCodes As New List(Of OMRMachineCodeLayoutItem)(currentLayout.MachineCodes)
                sortedMachineCodes.Sort(
                Function(leftItem As OMRMachineCodeLayoutItem, rightItem As OMRMachineCodeLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each machineCodeLayoutItem As OMRMachineCodeLayoutItem In sortedMachineCodes
                    If machineCodeLayoutItem Is Nothing Then
                        Continue For
                    End If

                    Dim layerItem As New ListViewItem(If(machineCodeLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = machineCodeLayoutItem.Id,
                        .ToolTipText = machineCodeLayoutItem.Name & " (Barcode)"
                    }

                    layerItem.SubItems.Add(If(machineCodeLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(machineCodeLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeBarcode)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Text rows come after barcode rows and before line rows.
            If currentLayout IsNot Nothing AndAlso currentLayout.Texts IsNot Nothing Then
                Dim sortedTexts As New List(Of OMRTextLayoutItem)(currentLayout.Texts)
                sortedTexts.Sort(
                Function(leftItem As OMRTextLayoutItem, rightItem As OMRTextLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each textLayoutItem As OMRTextLayoutItem In sortedTexts
                    If textLayoutItem Is Nothing Then
                        Continue For
                    End If

                    Dim layerItem As New ListViewItem(If(textLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = textLayoutItem.Id,
                        .ToolTipText = textLayoutItem.Name & " (Text)"
                    }

                    layerItem.SubItems.Add(If(textLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(textLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeText)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

            ' Lines are the last group appended, so they always sit at the bottom of the list.
            If currentLayout IsNot Nothing AndAlso currentLayout.Lines IsNot Nothing Then
                Dim sortedLines As New List(Of OMRLineLayoutItem)(currentLayout.Lines)
                sortedLines.Sort(
                Function(leftItem As OMRLineLayoutItem, rightItem As OMRLineLayoutItem) As Integer
                    If leftItem Is Nothing AndAlso rightItem Is Nothing Then
                        Return 0
                    End If

                    If leftItem Is Nothing Then
                        Return 1
                    End If

                    If rightItem Is Nothing Then
                        Return -1
                    End If

                    Dim zIndexComparison As Integer = rightItem.ZIndex.CompareTo(leftItem.ZIndex)

                    If zIndexComparison <> 0 Then
                        Return zIndexComparison
                    End If

                    Return StringComparer.OrdinalIgnoreCase.Compare(leftItem.Name, rightItem.Name)
                End Function)

                For Each lineLayoutItem As OMRLineLayoutItem In sortedLines
                    If lineLayoutItem Is Nothing Then
                        Continue For
                    End If

                    Dim layerItem As New ListViewItem(If(lineLayoutItem.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)) With {
                        .Tag = lineLayoutItem.Id,
                        .ToolTipText = lineLayoutItem.Name & " (Line)"
                    }

                    layerItem.SubItems.Add(If(lineLayoutItem.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked))
                    layerItem.SubItems.Add(lineLayoutItem.Name)
                    layerItem.SubItems.Add(OMRLIST_TypeLine)

                    OMRLIST_ListViewDesignerObjects.Items.Add(layerItem)
                Next
            End If

        Finally
            ' Running in Finally means the list repaints and the flag drops even if reading an
            ' item's properties throws partway through the rebuild.
            OMRLIST_ListViewDesignerObjects.EndUpdate()
            OMRLIST_IsSynchronizingSelection = False
        End Try

        'Auto selection
        If Not String.IsNullOrWhiteSpace(selectedObjectId) Then
            ' The page is not asked to reselect, because the Id came from the page or from the
            ' list itself. If no row matches, the Id may belong to a bubble inside a grid;
            ' otherwise the object is gone, so the page selection and the properties panel are
            ' both cleared.
            If Not OMRLIST_SelectLayerById(selectedObjectId, False) Then
                Dim bubbleObject As OMRBubbleLayoutItem =
                OMRLIST_FindBubbleObjectById(selectedObjectId)

                If bubbleObject IsNot Nothing Then
                    OMRLIST_ShowBubbleProperties(bubbleObject)
                Else
                    UserControlomrPageDesigner1.ClearRuntimeDesignerObjectSelection()
                    OMRLIST_ShowNoSelection()
                End If
            Else
                ' Secondaries are restored only when the reselected object was also the primary
                ' before the refresh, compared without case. OMRLIST_SelectLayerById has just
                ' cleared them, so without this step a refresh would collapse a multi-selection to
                ' a single object.
                If String.Equals(preservedPrimaryObjectId, selectedObjectId,
                             StringComparison.OrdinalIgnoreCase) Then

                    OMRLIST_RestoreSecondarySelectionIds(preservedSecondaryObjectIds)

                    ' The page is only told about the multi-selection when at least one secondary
                    ' Id survived the restore.
                    If OMRLIST_MultiSelectionSecondaryObjectIds.Count > 0 Then
                        OMRLIST_SynchronizeLogicalMultiSelectionToPage()
                    End If
                End If
            End If
        ElseIf Not OMRHIER_Installed Then
            ' With nothing selected and no hierarchy installed, all multi-selection state is
            ' reset, and the anchor and cursor indexes use -1 to mean no row.
            OMRLIST_MultiSelectionPrimaryObjectId = String.Empty
            OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
            OMRLIST_MultiSelectionAnchorIndex = -1
            OMRLIST_MultiSelectionCursorIndex = -1
            OMRLIST_ShowNoSelection()
        End If

        ' Column widths and bulk-action buttons are recalculated after the rows have been
        ' replaced, because both depend on the new contents.
        OMRLIST_UpdateListColumnWidths()
        OMRLIST_UpdateBulkActionButtonsVisual()
    End Sub

    ''' <summary>
    ''' Returns the Id of the first selected row only, even when several rows are selected; returns
    ''' an empty string when the list is missing or nothing is selected.
    ''' </summary>
    Private Function OMRLIST_GetSelectedListObjectId() As String
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 Then
            Return String.Empty
        End If

        ' Concatenating String.Empty turns Nothing, which comes from a missing or non-string Tag,
        ' into an empty string under Visual Basic's & rules, so callers never receive Nothing.
        Return TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String) & String.Empty
    End Function

    ''' <summary>
    ''' Selects the row whose Tag equals objectId (ignoring case), makes it the sole multi-selection
    ''' entry and shows its properties. Returns True when a row matched and False when none did,
    ''' even if the object exists in the layout.
    ''' </summary>
    Private Function OMRLIST_SelectLayerById(
    objectId As String,
    synchronizePage As Boolean) As Boolean

        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return False
        End If

        ' Linear search over the rows; the first row whose string Tag matches wins.
        For Each entry As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            If String.Equals(
            TryCast(entry.Tag, String),
            objectId,
            StringComparison.OrdinalIgnoreCase) Then

                ' Raised while the selection is changed here, and lowered in Finally so it cannot
                ' stay set if a row operation throws.
                OMRLIST_IsSynchronizingSelection = True

                Try
                    ' Every row is deselected first, so only the matched row stays selected
                    ' regardless of the list's previous state.
                    For Each selectedListViewItem As ListViewItem In
                    OMRLIST_ListViewDesignerObjects.Items

                        selectedListViewItem.Selected = False
                    Next

                    entry.Selected = True
                    entry.Focused = True
                    entry.EnsureVisible()
                Finally
                    OMRLIST_IsSynchronizingSelection = False
                End Try

                ' The primary Id is stored trimmed, secondaries are dropped, and the anchor and
                ' cursor indexes both point at the matched row, so this row becomes the new
                ' single-selection baseline.
                OMRLIST_MultiSelectionPrimaryObjectId =
                objectId.Trim()

                OMRLIST_MultiSelectionSecondaryObjectIds.Clear()

                OMRLIST_MultiSelectionAnchorIndex =
                entry.Index

                OMRLIST_MultiSelectionCursorIndex =
                entry.Index

                ' All eight lookups run every time. The first non-Nothing result, checked in the
                ' order line, frame, shape, bubble grid, text, image, machine code, registration
                ' mark, picks the properties view, which is not the order rows appear in. An Id
                ' found in no collection shows no selection.
                Dim lineItem As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
                Dim frameItem As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
                Dim shapeItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
                Dim bubbleGridItem As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
                Dim textItem As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
                Dim imageItem As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
                Dim machineCodeItem As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
                Dim registrationMarkItem As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)

                If lineItem IsNot Nothing Then
                    OMRLIST_ShowLineProperties(lineItem)
                ElseIf frameItem IsNot Nothing Then
                    OMRLIST_ShowFrameProperties(frameItem)
                ElseIf shapeItem IsNot Nothing Then
                    OMRLIST_ShowShapeProperties(shapeItem)
                ElseIf bubbleGridItem IsNot Nothing Then
                    OMRLIST_ShowBubbleGridProperties(bubbleGridItem)
                ElseIf textItem IsNot Nothing Then
                    OMRLIST_ShowTextProperties(textItem)
                ElseIf imageItem IsNot Nothing Then
                    OMRLIST_ShowImageProperties(imageItem)
                ElseIf machineCodeItem IsNot Nothing Then
                    OMRLIST_ShowBarcodeProperties(machineCodeItem)
                ElseIf registrationMarkItem IsNot Nothing Then
                    OMRLIST_ShowRegistrationMarkProperties(registrationMarkItem)
                Else
                    OMRLIST_ShowNoSelection()
                End If

                ' Page selection is only pushed when the caller asks for it; the refresh passes
                ' False.
                If synchronizePage AndAlso
               UserControlomrPageDesigner1 IsNot Nothing Then

                    UserControlomrPageDesigner1.SelectRuntimeDesignerObject(objectId)
                End If

                ' Forces a repaint so the row's new selected and focused state is drawn straight
                ' away.
                OMRLIST_ListViewDesignerObjects.Invalidate()
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the first line whose Id equals objectId ignoring case, or Nothing when the designer
    ''' chain, the Lines collection or the Id is missing or blank. The other Find helpers follow the
    ''' same pattern for their collections.
    ''' </summary>
    Private Function OMRLIST_FindLineById(objectId As String) As OMRLineLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.Lines Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return Nothing
        End If

        For Each lineItem As OMRLineLayoutItem In
        UserControlomrPageDesigner1.PageSurface.CurrentLayout.Lines

            If lineItem IsNot Nothing AndAlso
           String.Equals(lineItem.Id, objectId, StringComparison.OrdinalIgnoreCase) Then

                Return lineItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Frame lookup by Id, using the same null guards and case-insensitive first-match scan as the
    ''' line lookup.
    ''' </summary>
    Private Function OMRLIST_FindFrameById(objectId As String) As OMRFrameLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.Frames Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return Nothing
        End If

        For Each frameLayoutItem As OMRFrameLayoutItem In
        UserControlomrPageDesigner1.PageSurface.CurrentLayout.Frames

            If frameLayoutItem IsNot Nothing AndAlso
           String.Equals(frameLayoutItem.Id, objectId, StringComparison.OrdinalIgnoreCase) Then

                Return frameLayoutItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Shape lookup by Id; pink correction shapes are found here too, since they live in the Shapes
    ''' collection.
    ''' </summary>
    Private Function OMRLIST_FindShapeById(objectId As String) As OMRShapeLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.Shapes Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return Nothing
        End If

        For Each shapeLayoutItem As OMRShapeLayoutItem In
        UserControlomrPageDesigner1.PageSurface.CurrentLayout.Shapes

            If shapeLayoutItem IsNot Nothing AndAlso
           String.Equals(shapeLayoutItem.Id, objectId, StringComparison.OrdinalIgnoreCase) Then

                Return shapeLayoutItem
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Matches bubble grids by their own Id only; bubbles inside a grid are found by
    ''' OMRLIST_FindBubbleObjectById.
    ''' </summary>
    Private Function OMRLIST_FindBubbleGridById(objectId As String) As OMRBubbleGridLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.BubbleGrids Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return Nothing
        End If

        For Each bubbleGridLayoutItem As OMRBubbleGridLayoutItem In
        UserControlomrPageDesigner1.PageSurface.CurrentLayout.BubbleGrids

            If bubbleGridLayoutItem IsNot Nothing AndAlso
           String.Equals(bubbleGridLayoutItem.Id, objectId, StringComparison.OrdinalIgnoreCase) Then

                Return bubbleGridLayoutItem
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Bubbles live inside bubble grids, so each grid is searched in layout order through
    ''' OMRPageSurface.FindBubbleObjectById, and the first hit is returned. Nothing is returned when
    ''' no grid contains the Id or when there are no grids.
    ''' </summary>
    Private Function OMRLIST_FindBubbleObjectById(objectId As String) As OMRBubbleLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.BubbleGrids Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return Nothing
        End If

        Dim bubbleObject As OMRBubbleLayoutItem

        For Each bubbleGridLayoutItem As OMRBubbleGridLayoutItem In
        UserControlomrPageDesigner1.PageSurface.CurrentLayout.BubbleGrids

            bubbleObject = OMRPageSurface.FindBubbleObjectById(
            bubbleGridLayoutItem,
            objectId
        )

            If bubbleObject IsNot Nothing Then
                Return bubbleObject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Text lookup by Id; it returns the first match ignoring case, or Nothing when the Texts
    ''' collection or the Id is missing.
    ''' </summary>
    Private Function OMRLIST_FindTextById(objectId As String) As OMRTextLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.Texts Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then

            Return Nothing
        End If

        For Each textLayoutItem As OMRTextLayoutItem In
        UserControlomrPageDesigner1.PageSurface.CurrentLayout.Texts

            If textLayoutItem IsNot Nothing AndAlso
           String.Equals(textLayoutItem.Id, objectId, StringComparison.OrdinalIgnoreCase) Then

                Return textLayoutItem
            End If
        Next

        Return Nothing
    End Function

End Class
