' Builds the designer form's Layers list as a hierarchy. A Page row comes first, then folder rows
' showing member counts, then object rows nested under their folder, with unassigned objects at
' the end. A rebuild keeps the object rows already in the list view, keyed by their object-ID tag.
' It clears the list, re-adds those rows in folder order, restores the selection, and shows page,
' folder or Empty Object properties in the property grid. Selecting a hierarchy row drives the
' same property display and sets the active insertion folder. Folder commands change the layout
' and commit through the page designer, and property adapters queue one deferred commit through
' BeginInvoke.
Imports System.ComponentModel
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports SkiaSharp
Imports System.Drawing.Drawing2D

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

#Region "Module Variables: 'Hierarchy'"

    ''' <summary>
    ''' Stable key for finding the Answer Map folder whatever its display name is; the ensure step
    ''' writes it onto whichever folder it finds or creates.
    ''' </summary>
    Private Const OMRHIER_AnswerMapFolderSemanticKey As String = "system.answer-map"

    ''' <summary>
    ''' While False, the hierarchy rebuild returns at once without touching the list.
    ''' </summary>
    Private OMRHIER_Installed As Boolean
    ' Tracks the selected synthetic page/folder tag.
    Private OMRHIER_SelectedHierarchyTag As String = String.Empty
    ' Stores folder IDs collapsed in the hierarchy tab.
    Private ReadOnly OMRHIER_CollapsedFolderIds As New HashSet(Of String)
    ' Supports the leading badge for children of Empty Objects.
    Private OMRHIER_ImageChildBadge As Image
    ' Maps object IDs to parent Empty Object names.
    Private ReadOnly OMRHIER_EmptyParentNameByObjectId As New Dictionary(Of String, String)
    ' Bypasses the base property grid while the hierarchy owns its own adapters.
    Private OMRHIER_SuppressNextBasePropertyGridChange As Boolean
    ' Tracks whether a single deferred commit is already queued.
    Private OMRHIER_PropertyCommitPending As Boolean
    ' Stores the description for the next queued hierarchy commit.
    Private OMRHIER_PendingPropertyCommitDescription As String

#End Region ' Module Variables: 'Hierarchy'

#Region "Module Variables: 'List'"

    ''' <summary>
    ''' Text written into subitems 0 and 1 of folder rows to carry visibility and lock state.
    ''' </summary>
    Private Const OMRLIST_StateVisible As String = "visible"
    Private Const OMRLIST_StateHidden As String = "hidden"
    Private Const OMRLIST_StateUnlocked As String = "unlocked"
    Private Const OMRLIST_StateLocked As String = "locked"
    ''' <summary>
    ''' Object type key given to the Answer Map folder.
    ''' </summary>
    Private Const OMRLIST_TypeShape As String = "shape"
    ''' <summary>
    ''' True while the rebuild clears, re-adds and selects rows, so the SelectedIndexChanged handler
    ''' ignores the events those steps raise.
    ''' </summary>
    Private OMRLIST_IsSynchronizingSelection As Boolean
    ''' <summary>
    ''' Cleared when a hierarchy row is selected, because a folder or page selection replaces any
    ''' object multi-selection.
    ''' </summary>
    Private ReadOnly OMRLIST_MultiSelectionSecondaryObjectIds As New HashSet(Of String)
    ''' <summary>
    ''' Anchor and cursor are set to -1 on that reset, meaning no position.
    ''' </summary>
    Private OMRLIST_MultiSelectionAnchorIndex As Integer
    Private OMRLIST_MultiSelectionCursorIndex As Integer

#End Region ' Module Variables: 'List'

#Region "Methods: 'Hierarchy'"

    ' Rebuilds the hierarchy rows and keeps the selected object visible.
    Private Sub OMRHIER_ApplyHierarchyRows()
        ' Needs the hierarchy installed, a live list view and a page surface; otherwise the
        ' existing rows are left as they are.
        If Not OMRHIER_Installed OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse
           OMRLIST_ListViewDesignerObjects.IsDisposed OrElse Me.UserControlomrPageDesigner1 Is Nothing OrElse
           Me.UserControlomrPageDesigner1.PageSurface Is Nothing Then
            Return
        End If

        Dim layoutDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layoutDefinition Is Nothing Then
            Return
        End If

        ' The hierarchy and the Answer Map assignments are settled before assignments are read
        ' below, so markers just moved into the Answer Map folder are listed under it in this same
        ' pass.
        OMRDesignHierarchy.EnsureLayoutHierarchy(layoutDefinition)
        Dim generalFolder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.GetOrCreateGeneralFolder(layoutDefinition)
        OMRHIER_EnsureAnswerMapMarkerFolderAssignments(layoutDefinition)
        ' Collects the current object rows, meaning rows whose tag is a non-empty string that is
        ' not a hierarchy tag, matched case-insensitively. These same ListViewItem instances are
        ' re-added after Clear, so their other subitems carry over between rebuilds.
        Dim objectRowsById As New Dictionary(Of String, ListViewItem)(StringComparer.OrdinalIgnoreCase)
        For Each row As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            Dim tagText As String = TryCast(row.Tag, String)
            tagText = If(tagText, String.Empty).Trim()
            If tagText.Length = 0 OrElse OMRHIER_IsHierarchyTag(tagText) Then
                Continue For
            End If

            objectRowsById(tagText) = row
        Next

        ' Object ID to group ID. A null GroupId becomes empty, so such an object is handled the
        ' same as one with no assignment and ends up in the ungrouped tail.
        Dim objectParentById As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If layoutDefinition.ObjectGroupAssignments IsNot Nothing Then
            For Each groupAssignment As OMRObjectGroupAssignment In layoutDefinition.ObjectGroupAssignments
                If groupAssignment Is Nothing OrElse String.IsNullOrWhiteSpace(groupAssignment.ObjectId) Then
                    Continue For
                End If

                objectParentById(groupAssignment.ObjectId) = If(groupAssignment.GroupId, String.Empty)
            Next
        End If

        ' Must run before rows are prepared, because PrepareChildRow reads this map to build the
        ' Empty Object tooltip.
        OMRHIER_RebuildEmptyParentNameMap(layoutDefinition)

        ' Expands the direct parent folder of the object selected on the surface, so that object's
        ' row exists and can be selected; higher ancestors are not touched.
        Dim selectedSurfaceObjectId As String = If(Me.UserControlomrPageDesigner1.SelectedRuntimeDesignerObjectId, String.Empty).Trim()
        If selectedSurfaceObjectId.Length > 0 Then
            Dim selectedParentGroupId As String = OMRDesignHierarchy.GetObjectParentGroupId(layoutDefinition, selectedSurfaceObjectId)
            If selectedParentGroupId.Length > 0 Then
                OMRHIER_CollapsedFolderIds.Remove(selectedParentGroupId)
            End If
        End If

        ' With no surface selection and no remembered hierarchy tag, the Page row becomes the
        ' target.
        Dim targetTag As String = OMRHIER_SelectedHierarchyTag
        If selectedSurfaceObjectId.Length = 0 AndAlso targetTag.Length = 0 Then
            targetTag = OMRHIER_CreatePageTag(layoutDefinition.Page.Id)
        End If

        ' The Finally block always ends the update and resets the flag, even if building a row
        ' throws, so later user selections are not silently ignored.
        OMRLIST_IsSynchronizingSelection = True
        Try
            OMRLIST_ListViewDesignerObjects.BeginUpdate()
            OMRLIST_ListViewDesignerObjects.Items.Clear()
            ' The Page row is always the first row.
            OMRLIST_ListViewDesignerObjects.Items.Add(OMRHIER_CreateHierarchyRow(OMRHIER_CreatePageTag(layoutDefinition.Page.Id), layoutDefinition.Page.Name, "Page"))

            ' General is placed at index 0, and every other group is added unless its ID matches
            ' General's case-insensitively, so General is never listed twice.
            Dim foldersToRender As New List(Of OMRDesignGroupLayoutItem)()
            If generalFolder IsNot Nothing Then
                foldersToRender.Add(generalFolder)
            End If

            If layoutDefinition.ObjectGroups IsNot Nothing Then
                For Each groupDefinition As OMRDesignGroupLayoutItem In layoutDefinition.ObjectGroups
                    If groupDefinition Is Nothing Then
                        Continue For
                    End If

                    If generalFolder Is Nothing OrElse Not String.Equals(groupDefinition.Id, generalFolder.Id, StringComparison.OrdinalIgnoreCase) Then
                        foldersToRender.Add(groupDefinition)
                    End If
                Next
            End If

            ' Only the entries after index 0 are sorted, so General stays on top. For example,
            ' extra folders (2,"Zeta"), (1,"Beta") and (1,"alpha") come out alpha, Beta, Zeta.
            If foldersToRender.Count > 1 Then
                Dim additionalFolders As List(Of OMRDesignGroupLayoutItem) = foldersToRender.GetRange(1, foldersToRender.Count - 1)
                additionalFolders.Sort(AddressOf OMRHIER_CompareFolders)
                foldersToRender.RemoveRange(1, foldersToRender.Count - 1)
                foldersToRender.AddRange(additionalFolders)
            End If

            Dim parentedObjectIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each folderDefinition As OMRDesignGroupLayoutItem In foldersToRender
                If folderDefinition Is Nothing Then
                    Continue For
                End If

                ' The count shown in the row label. General gets one extra when the page has a
                ' border, because the frame row is listed inside it; 3 members plus a border shows
                ' "General (4)".
                Dim childCount As Integer = OMRDesignHierarchy.GetGroupMemberCount(layoutDefinition, folderDefinition.Id)
                If folderDefinition.IsGeneralFolder AndAlso layoutDefinition.Page IsNot Nothing AndAlso
                   layoutDefinition.Page.PageBorderStyle <> QuestionPaperPageBorderStyle.None Then
                    childCount += 1
                End If

                Dim hierarchyFolderName As String = folderDefinition.Name & " (" & childCount.ToString() & ")"
                Dim folderRow As ListViewItem = OMRHIER_CreateHierarchyRow(OMRHIER_CreateFolderTag(folderDefinition.Id), hierarchyFolderName, "Folder")
                ' Subitem 0 holds the visibility text and subitem 1 the lock text for the folder.
                folderRow.SubItems(0).Text = If(folderDefinition.IsVisible, OMRLIST_StateVisible, OMRLIST_StateHidden)
                folderRow.SubItems(1).Text = If(folderDefinition.IsLocked, OMRLIST_StateLocked, OMRLIST_StateUnlocked)
                OMRLIST_ListViewDesignerObjects.Items.Add(folderRow)
                ' For a collapsed folder, its children get no rows but are still recorded as
                ' parented, so they do not fall through to the ungrouped tail; the border row is
                ' skipped as well.
                If OMRHIER_CollapsedFolderIds.Contains(folderDefinition.Id) Then
                    For Each objectEntry As KeyValuePair(Of String, ListViewItem) In objectRowsById
                        Dim objectParentGroupId As String = String.Empty
                        If objectParentById.ContainsKey(objectEntry.Key) Then
                            objectParentGroupId = objectParentById(objectEntry.Key)
                        End If

                        If String.Equals(objectParentGroupId, folderDefinition.Id, StringComparison.OrdinalIgnoreCase) Then
                            parentedObjectIds.Add(objectEntry.Key)
                        End If
                    Next
                    Continue For
                End If

                ' The page border pseudo-row appears only under General, and only while the border
                ' style is not None.
                If folderDefinition.IsGeneralFolder AndAlso layoutDefinition.Page IsNot Nothing AndAlso
                   layoutDefinition.Page.PageBorderStyle <> QuestionPaperPageBorderStyle.None Then
                    Dim pageBorderRow As ListViewItem = OMRHIER_CreateHierarchyRow(OMRHIER_CreatePageBorderTag(layoutDefinition.Page.Id), "Frame (Page Border)", "Frame")
                    pageBorderRow.ToolTipText = "Page border in General: double-click to edit. One frame per page."
                    OMRLIST_ListViewDesignerObjects.Items.Add(pageBorderRow)
                End If

                ' Every folder scans all object rows. An object is listed under the folder whose
                ' ID equals its assigned group ID, and indented deeper.
                For Each objectEntry As KeyValuePair(Of String, ListViewItem) In objectRowsById
                    Dim objectParentGroupId As String = String.Empty
                    If objectParentById.ContainsKey(objectEntry.Key) Then
                        objectParentGroupId = objectParentById(objectEntry.Key)
                    End If

                    If String.Equals(objectParentGroupId, folderDefinition.Id, StringComparison.OrdinalIgnoreCase) Then
                        OMRHIER_PrepareChildRow(objectEntry.Value, True)
                        OMRLIST_ListViewDesignerObjects.Items.Add(objectEntry.Value)
                        parentedObjectIds.Add(objectEntry.Key)
                    End If
                Next
            Next

            ' The leftovers are objects with no assignment or with a group that was not rendered.
            ' They go at the end with the shallow indent.
            For Each objectEntry As KeyValuePair(Of String, ListViewItem) In objectRowsById
                If parentedObjectIds.Contains(objectEntry.Key) Then
                    Continue For
                End If

                OMRHIER_PrepareChildRow(objectEntry.Value, False)
                OMRLIST_ListViewDesignerObjects.Items.Add(objectEntry.Value)
            Next

            ' Runs after all rows are in place so Empty Object handling sees the final row order.
            OMREMPTY_PostProcessHierarchyRows(layoutDefinition)

            ' A surface object selection takes priority over the remembered hierarchy tag.
            Dim rowToSelect As String = targetTag
            If selectedSurfaceObjectId.Length > 0 Then
                rowToSelect = selectedSurfaceObjectId
            End If

            OMRHIER_SelectRowDuringRebuild(rowToSelect)
        Finally
            OMRLIST_ListViewDesignerObjects.EndUpdate()
            OMRLIST_IsSynchronizingSelection = False
        End Try

        ' Properties are shown after synchronization ends. A surface selection forgets the
        ' hierarchy tag and hands off to the layer selection routine instead.
        If selectedSurfaceObjectId.Length > 0 Then
            OMRHIER_SelectedHierarchyTag = String.Empty
            OMRLIST_SelectLayerById(selectedSurfaceObjectId, False)
        ElseIf OMRHIER_IsPageTag(targetTag) OrElse
            (OMRHIER_IsPageBorderTag(targetTag) AndAlso layoutDefinition.Page.PageBorderStyle <> QuestionPaperPageBorderStyle.None) Then
            OMRHIER_SelectedHierarchyTag = targetTag
            OMRHIER_ShowPageProperties(layoutDefinition.Page)
        ElseIf OMRHIER_IsFolderTag(targetTag) Then
            OMRHIER_SelectedHierarchyTag = targetTag
            ' A folder ID that no longer resolves gives Nothing, and ShowFolderProperties then
            ' shows the no-selection panel.
            Dim selectedFolderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layoutDefinition, OMRHIER_GetFolderIdFromTag(targetTag))
            If selectedFolderItem IsNot Nothing AndAlso selectedFolderItem.IsEmptyObject Then
                OMREMPTY_ShowEmptyProperties(selectedFolderItem)
            Else
                OMRHIER_ShowFolderProperties(selectedFolderItem)
            End If
        Else
            ' Fallback for any other tag, such as a border tag whose border was removed: the Page
            ' row is selected explicitly, because the rebuild tried to select the stale tag.
            OMRHIER_SelectedHierarchyTag = OMRHIER_CreatePageTag(layoutDefinition.Page.Id)
            OMRHIER_SelectHierarchyRow(OMRHIER_SelectedHierarchyTag)
            OMRHIER_ShowPageProperties(layoutDefinition.Page)
        End If

        OMRLIST_UpdateListColumnWidths()
        OMRLIST_ListViewDesignerObjects.Invalidate()
    End Sub

    ' Creates the system Answer Map folder if marker objects need it and restores marker membership.
    Private Sub OMRHIER_EnsureAnswerMapMarkerFolderAssignments(layout As OMRTemplateLayoutDefinition)
        ' If no shape is an Answer Map marker, nothing changes and no folder is created.
        Dim hasMarkers As Boolean = False
        If layout IsNot Nothing AndAlso layout.Shapes IsNot Nothing Then
            hasMarkers = layout.Shapes.Any(Function(item As OMRShapeLayoutItem) item IsNot Nothing AndAlso item.IsAnswerMapMarker)
        End If
        If Not hasMarkers Then
            Return
        End If

        ' Lookup order is the semantic key first, then a non-Empty group whose trimmed name is
        ' "Answer Map" in any case, then a new folder.
        Dim folder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupBySemanticKey(layout, OMRHIER_AnswerMapFolderSemanticKey)
        If folder Is Nothing AndAlso layout.ObjectGroups IsNot Nothing Then
            folder = layout.ObjectGroups.FirstOrDefault(Function(item As OMRDesignGroupLayoutItem) item IsNot Nothing AndAlso
                                                                                                    Not item.IsEmptyObject AndAlso
                                                                                                    String.Equals(If(item.Name, String.Empty).Trim(), "Answer Map", StringComparison.OrdinalIgnoreCase))
        End If
        If folder Is Nothing Then
            folder = OMRDesignHierarchy.CreateFolder(layout, "Answer Map", OMRLIST_ColorAnswerMapFolderFill.ToArgb(), OMRLIST_TypeShape)
        End If
        If folder Is Nothing Then
            Return
        End If

        ' These identity fields are rewritten on every call, so a renamed or recolored Answer Map
        ' folder is restored, and a folder found by name gets the key for next time.
        folder.Name = "Answer Map"
        folder.SemanticKey = OMRHIER_AnswerMapFolderSemanticKey
        folder.ObjectTypeKey = OMRLIST_TypeShape
        folder.IsEmptyObject = False
        folder.ColorArgb = OMRLIST_ColorAnswerMapFolderFill.ToArgb()

        ' Moves each marker with a non-blank ID into the folder, taking it out of any other
        ' folder; markers already there are skipped.
        For Each markerItem As OMRShapeLayoutItem In layout.Shapes
            If markerItem Is Nothing OrElse Not markerItem.IsAnswerMapMarker OrElse String.IsNullOrWhiteSpace(markerItem.Id) Then
                Continue For
            End If
            If String.Equals(OMRDesignHierarchy.GetObjectParentGroupId(layout, markerItem.Id), folder.Id, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            OMRDesignHierarchy.SetObjectParentGroup(layout, markerItem.Id, folder.Id)
        Next
    End Sub

    ''' <summary>
    ''' Null folders sort last, then ascending SortOrder, then Name by case-insensitive ordinal
    ''' comparison.
    ''' </summary>
    Private Shared Function OMRHIER_CompareFolders(leftFolder As OMRDesignGroupLayoutItem, rightFolder As OMRDesignGroupLayoutItem) As Integer
        If leftFolder Is Nothing AndAlso rightFolder Is Nothing Then
            Return 0
        End If
        If leftFolder Is Nothing Then
            Return 1
        End If
        If rightFolder Is Nothing Then
            Return -1
        End If

        Dim sortOrderCompare As Integer = leftFolder.SortOrder.CompareTo(rightFolder.SortOrder)
        If sortOrderCompare <> 0 Then
            Return sortOrderCompare
        End If

        Return StringComparer.OrdinalIgnoreCase.Compare(leftFolder.Name, rightFolder.Name)
    End Function

    ''' <summary>
    ''' Row layout: subitem 0 (the item text) and subitem 1 start empty and later hold state text,
    ''' subitem 2 is the name and subitem 3 the type. The tag marks the row as a page, folder or
    ''' border row.
    ''' </summary>
    Private Function OMRHIER_CreateHierarchyRow(tagValue As String, displayName As String, typeName As String) As ListViewItem
        Dim row As New ListViewItem(String.Empty) With {
            .Tag = tagValue,
            .ToolTipText = displayName
        }
        row.SubItems.Add(String.Empty)
        row.SubItems.Add(displayName)
        row.SubItems.Add(typeName)
        Return row
    End Function

    ''' <summary>
    ''' Needs at least three subitems, since the name lives at index 2. Starting from the layout's
    ''' name, or the trimmed old text, keeps indentation from building up when reused rows pass
    ''' through this again.
    ''' </summary>
    Private Sub OMRHIER_PrepareChildRow(item As ListViewItem, insideFolder As Boolean)
        If item Is Nothing OrElse item.SubItems.Count <= 2 Then
            Return
        End If

        Dim objectId As String = If(TryCast(item.Tag, String), String.Empty).Trim()
        Dim persistentName As String = OMRHIER_GetPersistentObjectName(objectId, item.SubItems(2).Text.Trim())
        item.SubItems(2).Text = OMRHIER_GetLayerDisplayName(objectId, persistentName, insideFolder)
        Dim parentName As String = String.Empty
        ' The tooltip is replaced only for children of an Empty Object; other rows keep their
        ' existing tooltip.
        If OMRHIER_TryGetEmptyParentName(objectId, parentName) Then
            item.ToolTipText = persistentName & "  |  Child of Empty Object: " & parentName
        End If

    End Sub

    ''' <summary>
    ''' Indents with 12 spaces inside a folder and 4 outside; "Q1" inside a folder becomes "
    ''' Q1". A null name yields just the indent.
    ''' </summary>
    Private Function OMRHIER_GetLayerDisplayName(objectId As String, persistentName As String, insideFolder As Boolean) As String
        Dim cleanName As String = If(persistentName, String.Empty).Trim()
        Return If(insideFolder, "            ", "    ") & cleanName
    End Function

    ' Rebuilds the direct child-object to Empty Object name map for the current layout.
    Private Sub OMRHIER_RebuildEmptyParentNameMap(ByVal layout As OMRTemplateLayoutDefinition)
        ' Maps only objects assigned directly to a group flagged IsEmptyObject. The dictionary
        ' uses the default case-sensitive comparer, so lookups must match the ID's case.
        OMRHIER_EmptyParentNameByObjectId.Clear()
        If layout Is Nothing OrElse layout.ObjectGroupAssignments Is Nothing Then
            Return
        End If

        For Each objectAssignment As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
            If objectAssignment Is Nothing OrElse String.IsNullOrWhiteSpace(objectAssignment.ObjectId) OrElse String.IsNullOrWhiteSpace(objectAssignment.GroupId) Then
                Continue For
            End If

            Dim parentGroup As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, objectAssignment.GroupId)
            If parentGroup IsNot Nothing AndAlso parentGroup.IsEmptyObject Then
                OMRHIER_EmptyParentNameByObjectId(objectAssignment.ObjectId) = If(parentGroup.Name, String.Empty).Trim()
            End If
        Next
    End Sub

    ''' <summary>
    ''' A blank ID returns False with an empty name. On a miss, TryGetValue sets parentName to
    ''' Nothing, not an empty string.
    ''' </summary>
    Private Function OMRHIER_TryGetEmptyParentName(ByVal objectId As String, ByRef parentName As String) As Boolean
        parentName = String.Empty

        Dim cleanObjectId As String = If(objectId, String.Empty).Trim()
        If cleanObjectId.Length = 0 Then
            Return False
        End If

        Return OMRHIER_EmptyParentNameByObjectId.TryGetValue(cleanObjectId, parentName)

    End Function

    ''' <summary>
    ''' Returns the shared badge field itself for children of an Empty Object and Nothing otherwise,
    ''' so callers must not dispose it; the field itself may also be Nothing.
    ''' </summary>
    Private Function OMRHIER_GetEmptyChildBadgeImage(ByVal objectId As String) As Image
        Dim parentName As String = String.Empty
        If Not OMRHIER_TryGetEmptyParentName(objectId, parentName) Then
            Return Nothing
        End If

        Return OMRHIER_ImageChildBadge
    End Function

    ''' <summary>
    ''' Probes the item kinds in a fixed order and returns the first match's Name, which may be
    ''' Nothing. The fallback is used only when no kind matches the ID.
    ''' </summary>
    Private Function OMRHIER_GetPersistentObjectName(objectId As String, fallbackName As String) As String
        Dim lineItem As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If lineItem IsNot Nothing Then
            Return lineItem.Name
        End If

        Dim frameItem As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If frameItem IsNot Nothing Then
            Return frameItem.Name
        End If

        Dim shapeItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If shapeItem IsNot Nothing Then
            Return shapeItem.Name
        End If

        Dim tableItem As OMRTableLayoutItem = OMRLIST_FindTableById(objectId)
        If tableItem IsNot Nothing Then
            Return tableItem.Name
        End If

        Dim bubbleGridItem As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If bubbleGridItem IsNot Nothing Then
            Return bubbleGridItem.Name
        End If

        Dim textItem As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If textItem IsNot Nothing Then
            Return textItem.Name
        End If

        Dim imageItem As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If imageItem IsNot Nothing Then
            Return imageItem.Name
        End If

        Dim machineCodeItem As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If machineCodeItem IsNot Nothing Then
            Return machineCodeItem.Name
        End If

        Dim registrationMarkItem As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If registrationMarkItem IsNot Nothing Then
            Return registrationMarkItem.Name
        End If

        Return fallbackName
    End Function

    ''' <summary>
    ''' Ignored during a rebuild; only the first selected row counts. Selecting an object row just
    ''' forgets the hierarchy tag here.
    ''' </summary>
    Private Sub OMRHIER_ListView_SelectedIndexChanged(sender As Object, e As EventArgs)
        If OMRLIST_IsSynchronizingSelection OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse
           OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 OrElse Me.UserControlomrPageDesigner1 Is Nothing OrElse
           Me.UserControlomrPageDesigner1.PageSurface Is Nothing Then
            Return
        End If

        Dim selectedTag As String = If(TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String), String.Empty).Trim()
        If Not OMRHIER_IsHierarchyTag(selectedTag) Then
            OMRHIER_SelectedHierarchyTag = String.Empty
            Return
        End If

        Dim layoutDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layoutDefinition Is Nothing Then
            Return
        End If

        ' Selecting a page, border or folder row replaces any object multi-selection, so all
        ' multi-selection state is reset.
        OMRLIST_MultiSelectionPrimaryObjectId = String.Empty
        OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
        OMRLIST_MultiSelectionAnchorIndex = -1
        OMRLIST_MultiSelectionCursorIndex = -1
        OMRHIER_SelectedHierarchyTag = selectedTag

        ' The surface selection is cleared; otherwise the next rebuild would prefer the surface
        ' object over this hierarchy tag.
        Me.UserControlomrPageDesigner1.ClearRuntimeDesignerObjectSelection()
        ' Page and border rows clear the active insertion folder. Folder rows set it to the folder
        ' ID even if the folder no longer resolves.
        If OMRHIER_IsPageTag(selectedTag) OrElse OMRHIER_IsPageBorderTag(selectedTag) Then
            OMRHIER_ClearActiveInsertionFolder(layoutDefinition)
            OMRHIER_ShowPageProperties(layoutDefinition.Page)
        Else
            Dim folderId As String = OMRHIER_GetFolderIdFromTag(selectedTag)
            Dim selectedFolderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layoutDefinition, folderId)
            If selectedFolderItem IsNot Nothing AndAlso selectedFolderItem.IsEmptyObject Then
                OMRHIER_SetActiveInsertionFolder(layoutDefinition, folderId)
                OMREMPTY_ShowEmptyProperties(selectedFolderItem)
            Else
                OMRHIER_SetActiveInsertionFolder(layoutDefinition, folderId)
                OMRHIER_ShowFolderProperties(selectedFolderItem)
            End If
        End If

        OMRLIST_ListViewDesignerObjects.Invalidate()
    End Sub

    Private Sub OMRHIER_ShowPageProperties(pageItem As OMRPageLayoutItem)
        If pageItem Is Nothing OrElse OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing OrElse
           Me.UserControlomrPageDesigner1 Is Nothing OrElse Me.UserControlomrPageDesigner1.PageSurface Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        ' The adapter wraps the page item and the page surface; when anything needed is missing,
        ' the no-selection panel is shown instead.
        OMRLIST_PropertyGrid.SelectedObject = New OMRHIER_PagePropertyAdapter(Me, pageItem, Me.UserControlomrPageDesigner1.PageSurface)
        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()

    End Sub

    Private Sub OMRHIER_ShowFolderProperties(folderItem As OMRDesignGroupLayoutItem)
        If folderItem Is Nothing OrElse OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        ' The folder adapter also gets the current layout so its edits apply to that layout.
        OMRLIST_PropertyGrid.SelectedObject = New OMRHIER_FolderPropertyAdapter(Me, folderItem, OMRHIER_GetCurrentLayout())
        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()

    End Sub

    ''' <summary>
    ''' Coalesces edits: repeated calls before dispatch post only one BeginInvoke, and the last
    ''' description wins. The base grid suppression flag is set on every call, even when nothing is
    ''' posted.
    ''' </summary>
    Private Sub OMRHIER_QueueHierarchyPropertyCommit(historyDescription As String)
        OMRHIER_SuppressNextBasePropertyGridChange = True
        OMRHIER_PendingPropertyCommitDescription = If(historyDescription, String.Empty).Trim()
        ' If the form is disposed or has no handle yet, nothing is posted and pending stays False;
        ' the stored description waits for a later call.
        If OMRHIER_PropertyCommitPending OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Return
        End If

        OMRHIER_PropertyCommitPending = True
        Try
            Me.BeginInvoke(New MethodInvoker(AddressOf OMRHIER_CommitPendingPropertyChange))
        Catch ex As InvalidOperationException
            ' Reset so a later call can try to post again after BeginInvoke failed.
            OMRHIER_PropertyCommitPending = False
        End Try
    End Sub

    Private Sub OMRHIER_CommitPendingPropertyChange()
        ' Cleared first, so an edit made during this commit can queue another one.
        OMRHIER_PropertyCommitPending = False
        If Me.IsDisposed OrElse Me.UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        Dim layerCommandDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layerCommandDefinition IsNot Nothing Then
            ' Schema version is raised to at least 28 and never lowered.
            layerCommandDefinition.SchemaVersion = Math.Max(layerCommandDefinition.SchemaVersion, 28)
        End If
        Dim commitDescription As String = OMRHIER_PendingPropertyCommitDescription
        ' The queued description is already trimmed and non-null; an empty one gets a generic
        ' history label.
        If commitDescription.Length = 0 Then
            commitDescription = "Change Layers hierarchy property"
        End If

        Me.UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(commitDescription)

        ' Refreshes the grid so the adapters show the committed values.
        If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then
            OMRLIST_PropertyGrid.Refresh()
        End If

    End Sub

    Private Sub OMRHIER_CreateFolderCommand()
        Dim layerCommandDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layerCommandDefinition Is Nothing Then
            Return
        End If

        OMRDesignHierarchy.EnsureLayoutHierarchy(layerCommandDefinition)

        ' The dialog is offered the type options and a preselected type key worked out from the
        ' current layout.
        Dim defaultTypeKey As String = OMRHIER_GetInitialNewFolderObjectTypeKey(layerCommandDefinition)
        Dim typeOptions As List(Of OMRLayersFolderTypeOption) = OMRHIER_CreateNewFolderTypeOptions(layerCommandDefinition)
        Using dialog As New FormLayersNewFolderDialog(typeOptions, defaultTypeKey)
            If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
                Return
            End If

            Dim folderName As String = dialog.FolderName
            Dim objectTypeKey As String = dialog.SelectedObjectTypeKey
            ' A cancelled dialog, a blank name or a blank type creates nothing.
            If folderName.Length = 0 OrElse objectTypeKey.Length = 0 Then
                Return
            End If

            ' The new folder is created with color value 0 and the chosen type key.
            Dim folderItemDefinition As OMRDesignGroupLayoutItem = OMRDesignHierarchy.CreateFolder(layerCommandDefinition, folderName, 0, objectTypeKey)
            ' Records the new folder as the target row and the active insertion folder before
            ' committing.
            OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderItemDefinition.Id)
            OMRHIER_SetActiveInsertionFolder(layerCommandDefinition, folderItemDefinition.Id)
            Me.UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Create typed Layers folder")
        End Using
    End Sub

    Private Sub OMRHIER_ToggleDefaultFolderCommand(folderId As String)
        Dim layerCommandDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layerCommandDefinition Is Nothing OrElse String.IsNullOrWhiteSpace(folderId) Then
            Return
        End If

        Dim folderItemDefinition As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layerCommandDefinition, folderId)
        ' Only folders whose normalized type key is non-empty can be made default; untyped folders
        ' are ignored.
        If folderItemDefinition Is Nothing OrElse OMRDesignHierarchy.NormalizeFolderObjectTypeKey(folderItemDefinition.ObjectTypeKey).Length = 0 Then
            Return
        End If

        ' Flips the current state; if SetDefaultFolder reports failure, nothing is committed and
        ' the selection is unchanged.
        Dim shouldBeDefault As Boolean = Not folderItemDefinition.IsDefaultFolder
        If Not OMRDesignHierarchy.SetDefaultFolder(layerCommandDefinition, folderItemDefinition.Id, shouldBeDefault) Then
            Return
        End If

        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderItemDefinition.Id)
        Me.UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(If(shouldBeDefault, "Set default Layers folder", "Remove default Layers folder"))
        If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then
            OMRLIST_PropertyGrid.Refresh()
        End If
        OMRLIST_ListViewDesignerObjects.Invalidate()
    End Sub

    Private Sub OMRHIER_RenameFolderCommand(folderId As String)
        Dim layerCommandDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layerCommandDefinition Is Nothing Then
            Return
        End If

        Dim folderItemDefinition As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layerCommandDefinition, folderId)
        If folderItemDefinition Is Nothing Then
            Return
        End If

        ' InputBox returns an empty string on Cancel, so cancelling, like a blank entry, changes
        ' nothing.
        Dim folderName As String = InputBox("Enter a new folder name:", "Rename Folder", folderItemDefinition.Name).Trim()
        ' The comparison is case-sensitive, so a change in case alone still counts as a rename.
        If folderName.Length = 0 OrElse String.Equals(folderName, folderItemDefinition.Name, StringComparison.Ordinal) Then
            Return
        End If

        folderItemDefinition.Name = folderName
        layerCommandDefinition.SchemaVersion = Math.Max(layerCommandDefinition.SchemaVersion, 28)
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderItemDefinition.Id)
        Me.UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Rename Layers folder")

    End Sub

    Private Sub OMRHIER_ChangeFolderColorCommand(folderId As String)
        Dim layerCommandDefinition As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layerCommandDefinition Is Nothing Then
            Return
        End If

        Dim folderItemDefinition As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layerCommandDefinition, folderId)
        If folderItemDefinition Is Nothing Then
            Return
        End If

        Using dialog As New ColorDialog()
            ' The dialog opens on the folder's current color as OMRHIER_GetSafeFolderColor returns
            ' it.
            dialog.Color = OMRHIER_GetSafeFolderColor(folderItemDefinition)
            dialog.FullOpen = True
            dialog.AnyColor = True

            If dialog.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then
                Return
            End If

            ' Picking the same ARGB value again returns without a commit, so no history entry is
            ' recorded.
            If folderItemDefinition.ColorArgb = dialog.Color.ToArgb() Then
                Return
            End If

            folderItemDefinition.ColorArgb = dialog.Color.ToArgb()
        End Using

        ' Schema version is raised to at least 28 and never lowered, and the folder row is kept as
        ' the selection target.
        layerCommandDefinition.SchemaVersion = Math.Max(layerCommandDefinition.SchemaVersion, 28)
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderItemDefinition.Id)
        Me.UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Change Layers folder color")

    End Sub

#End Region ' Methods: 'Hierarchy'

End Class
