' Partial form code behind the designer's Layers list that manages folders: deleting and renaming,
' collapsing, suggesting names and type filters, and cascading folder hide and lock states onto
' member objects. Hiding or locking a folder records each member's prior state in the folder's
' restore lists before forcing it, and showing or unlocking replays those records, so a member's
' own setting survives a round trip. Drag and drop in the list moves object ids between folders
' and the Page, first undoing the old folder's overrides and then applying the new folder's. Most
' mutating commands set the selected hierarchy tag and end with one
' CommitExternalDesignerObjectStateChange call carrying an undo label.
Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Private clipboard format name, so only drags started by this list's ItemDrag carry a payload
    ''' that DragEnter, DragOver and DragDrop accept; the payload is a String array of object ids.
    ''' </summary>
    Private Const OMRHIER_DragDataFormat As String = "OMRSheetDesigner.LayerObjectIds"
    ''' <summary>
    ''' Id of the folder used as the insertion target; cleared through
    ''' OMRHIER_ClearActiveInsertionFolder when that folder is deleted.
    ''' </summary>
    Private OMRHIER_ActiveInsertionFolderId As String
    ''' <summary>
    ''' Trimmed tag of the row highlighted during a drag, or empty for none; changed only through
    ''' OMRHIER_SetDragHoverTargetTag so repaints happen only on real changes.
    ''' </summary>
    Private OMRHIER_DragHoverTargetTag As String
    ''' <summary>
    ''' True while folder code is pushing hide or lock states onto members; every writer lowers it
    ''' again in a Finally block, so it is cleared even if a toggle throws.
    ''' </summary>
    Private OMRHIER_IsApplyingFolderState As Boolean

    ''' <summary>
    ''' Folder type keys, matched against OMRDesignHierarchy.NormalizeFolderObjectTypeKey output in
    ''' OMRHIER_GetFolderObjectTypeDisplayName.
    ''' </summary>
    Private Const OMRLIST_TypeLine As String = "line"
    Private Const OMRLIST_TypeFrame As String = "frame"
    Private Const OMRLIST_TypeText As String = "text"
    Private Const OMRLIST_TypeBubbleGrid As String = "bubble-grid"
    Private Const OMRLIST_TypeImage As String = "image"
    Private Const OMRLIST_TypeRegistrationMark As String = "registration-mark"

    ''' <summary>
    ''' Icons for each object kind; folder type options receive images passed through
    ''' OMRHIER_CloneImage rather than these fields directly.
    ''' </summary>
    Private OMRLIST_ImageLine As Image
    Private OMRLIST_ImageFrame As Image
    Private OMRLIST_ImageShape As Image
    Private OMRLIST_ImageText As Image
    Private OMRLIST_ImageBubbleGrid As Image
    Private OMRLIST_ImageImageObject As Image
    Private OMRLIST_ImageBarcode As Image
    Private OMRLIST_ImageRegistrationMark As Image

    ''' <summary>
    ''' Deletes a folder but keeps its objects, which are re-parented under the Page after
    ''' confirmation. Members' recorded states are restored before deletion, because the folder's
    ''' restore lists are lost once it is gone.
    ''' </summary>
    Private Sub OMRHIER_DeleteFolderCommand(folderId As String)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, folderId)
        If folderItem Is Nothing Then Return

        Dim memberCount As Integer = OMRDesignHierarchy.GetGroupMemberCount(layout, folderItem.Id)
        Dim message As String = OMRMessageBoxText.F("M153", "Delete folder '{0}'?\n\nIts {1} object(s) will NOT be deleted.\nThey will be moved directly under Page.", New Object() {folderItem.Name, memberCount.ToString()})
        ' The default button is No (Button2), so pressing Enter cancels the deletion.
        If MessageBox.Show(Me, message, OMRMessageBoxText.T("M029", "Delete Folder"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim memberIds As List(Of String) = OMRDesignHierarchy.GetGroupMemberObjectIds(layout, folderItem.Id)
        For Each objectId As String In memberIds
            ' Undo this folder's hide and lock overrides on each member while the folder and its
            ' restore lists still exist.
            OMRHIER_RestoreSourceFolderOverrides(folderItem, objectId)
        Next

        ' If the hierarchy refuses the delete, the members are still inside the folder, so the
        ' overrides are pushed back on, re-recording their now-restored states.
        If Not OMRDesignHierarchy.DeleteFolderMoveChildrenToPage(layout, folderItem.Id) Then
            For Each objectId As String In memberIds
                OMRHIER_ApplyTargetFolderOverrides(folderItem, objectId, True)
            Next
        Else
            ' On success, drop the stale id from the collapsed set and from the active insertion
            ' target, then select the Page row, which now holds the members.
            OMRHIER_CollapsedFolderIds.Remove(folderItem.Id)
            If String.Equals(OMRHIER_ActiveInsertionFolderId, folderItem.Id, StringComparison.OrdinalIgnoreCase) Then
                OMRHIER_ClearActiveInsertionFolder(layout)
            End If
            OMRHIER_SelectedHierarchyTag = OMRHIER_CreatePageTag(layout.Page.Id)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Delete Layers folder")
        End If
    End Sub

    ''' <summary>
    ''' Renames the page through an input box; nothing is committed when the result is blank or
    ''' identical.
    ''' </summary>
    Private Sub OMRHIER_RenamePageCommand()
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing OrElse layout.Page Is Nothing Then Return

        ' InputBox returns an empty string on Cancel, so Cancel and blank input both stop at the
        ' length check below.
        Dim newName As String = InputBox("Enter a new Page name:", "Rename Page", layout.Page.Name).Trim()
        ' Ordinal comparison, so a case-only change such as "page" to "Page" still counts as a
        ' rename.
        If newName.Length = 0 OrElse String.Equals(newName, layout.Page.Name, StringComparison.Ordinal) Then Return

        layout.Page.Name = newName
        ' Math.Max raises the schema version to at least 28 but never lowers a higher one; the
        ' folder state setters below do the same.
        layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreatePageTag(layout.Page.Id)
        UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Rename Page")
    End Sub

    ''' <summary>
    ''' Flips a folder between collapsed and expanded and rebuilds the list; no designer state
    ''' change is committed, so this does not create an undo step.
    ''' </summary>
    Private Sub OMRHIER_ToggleFolderCollapsed(folderId As String)
        If String.IsNullOrWhiteSpace(folderId) Then Return

        If OMRHIER_CollapsedFolderIds.Contains(folderId) Then
            OMRHIER_CollapsedFolderIds.Remove(folderId)
        Else
            OMRHIER_CollapsedFolderIds.Add(folderId)
        End If
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderId)
        OMRLIST_RefreshLayers()
    End Sub

    ''' <summary>
    ''' Builds the eight type choices for a new folder. Each choice carries a display label, a type
    ''' key, an icon, and a default name made unique against existing folder names. For example, if
    ''' "Text Folder" already exists, the Text option suggests "Text Folder 2". Each suggestion is
    ''' computed on its own against the layout, so the options do not affect each other.
    ''' </summary>
    Private Function OMRHIER_CreateNewFolderTypeOptions(layout As OMRTemplateLayoutDefinition) As List(Of OMRLayersFolderTypeOption)
        Return New List(Of OMRLayersFolderTypeOption) From {
            New OMRLayersFolderTypeOption("Line", OMRLIST_TypeLine, OMRHIER_GetSuggestedTypedFolderName(layout, "Line Folder"), OMRHIER_CloneImage(OMRLIST_ImageLine)),
            New OMRLayersFolderTypeOption("Bubble Grid", OMRLIST_TypeBubbleGrid, OMRHIER_GetSuggestedTypedFolderName(layout, "Bubble Folder"), OMRHIER_CloneImage(OMRLIST_ImageBubbleGrid)),
            New OMRLayersFolderTypeOption("Shape", OMRLIST_TypeShape, OMRHIER_GetSuggestedTypedFolderName(layout, "Shape Folder"), OMRHIER_CloneImage(OMRLIST_ImageShape)),
            New OMRLayersFolderTypeOption("Frame", OMRLIST_TypeFrame, OMRHIER_GetSuggestedTypedFolderName(layout, "Frame Folder"), OMRHIER_CloneImage(OMRLIST_ImageFrame)),
            New OMRLayersFolderTypeOption("Text", OMRLIST_TypeText, OMRHIER_GetSuggestedTypedFolderName(layout, "Text Folder"), OMRHIER_CloneImage(OMRLIST_ImageText)),
            New OMRLayersFolderTypeOption("Image", OMRLIST_TypeImage, OMRHIER_GetSuggestedTypedFolderName(layout, "Image Folder"), OMRHIER_CloneImage(OMRLIST_ImageImageObject)),
            New OMRLayersFolderTypeOption("Machine Code", "machine-code", OMRHIER_GetSuggestedTypedFolderName(layout, "Code Folder"), OMRHIER_CloneImage(OMRLIST_ImageBarcode)),
            New OMRLayersFolderTypeOption("Registration Mark", OMRLIST_TypeRegistrationMark, OMRHIER_GetSuggestedTypedFolderName(layout, "Mark Folder"), OMRHIER_CloneImage(OMRLIST_ImageRegistrationMark))
        }
    End Function

    ''' <summary>
    ''' Picks the type key to preselect for a new folder from the current selection. The designer's
    ''' selected object wins; otherwise the first selected list row is used, but only if it is an
    ''' object row rather than a Page or folder row. If neither applies, an empty id is passed to
    ''' GetObjectTypeKey.
    ''' </summary>
    Private Function OMRHIER_GetInitialNewFolderObjectTypeKey(layout As OMRTemplateLayoutDefinition) As String
        If layout Is Nothing Then Return String.Empty

        Dim selectedObjectId As String = String.Empty
        If UserControlomrPageDesigner1 IsNot Nothing Then
            selectedObjectId = If(UserControlomrPageDesigner1.SelectedRuntimeDesignerObjectId, String.Empty).Trim()
        End If

        If selectedObjectId.Length = 0 AndAlso OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso OMRLIST_ListViewDesignerObjects.SelectedItems.Count > 0 Then
            Dim itemTag As String = If(TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String), String.Empty).Trim()
            If Not OMRHIER_IsHierarchyTag(itemTag) Then
                selectedObjectId = itemTag
            End If
        End If

        Return OMRDesignHierarchy.GetObjectTypeKey(layout, selectedObjectId)
    End Function

    ''' <summary>
    ''' Returns baseName, or "Folder" when it is blank, unchanged if no folder uses it. Otherwise it
    ''' appends the first free number starting at 2. Names are trimmed and compared
    ''' case-insensitively, so with "Line Folder" and "line folder 2" present the result is "Line
    ''' Folder 3".
    ''' </summary>
    Private Function OMRHIER_GetSuggestedTypedFolderName(layout As OMRTemplateLayoutDefinition, baseName As String) As String
        Dim baseText As String = If(baseName, String.Empty).Trim()
        If baseText.Length = 0 Then
            baseText = "Folder"
        End If

        Dim existingNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If layout IsNot Nothing AndAlso layout.ObjectGroups IsNot Nothing Then
            For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If groupItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(groupItem.Name) Then
                    existingNames.Add(groupItem.Name.Trim())
                End If
            Next
        End If

        ' The unnumbered base is tried first, so a first folder of a type gets no suffix.
        If Not existingNames.Contains(baseText) Then Return baseText

        Dim suffix As Integer = 2
        Do
            Dim candidate As String = baseText & " " & suffix.ToString()
            If Not existingNames.Contains(candidate) Then Return candidate
            suffix += 1
        Loop
    End Function

    ''' <summary>
    ''' Maps a folder type key to the label used in the new-folder options, normalizing the key
    ''' first. Any unrecognized or empty key becomes "Any", which is how untyped folders are shown.
    ''' </summary>
    Private Function OMRHIER_GetFolderObjectTypeDisplayName(objectTypeKey As String) As String
        Dim normalizedKey As String = OMRDesignHierarchy.NormalizeFolderObjectTypeKey(objectTypeKey)
        Select Case normalizedKey
            Case OMRLIST_TypeLine
                Return "Line"
            Case OMRLIST_TypeBubbleGrid
                Return "Bubble Grid"
            Case OMRLIST_TypeShape
                Return "Shape"
            Case OMRLIST_TypeFrame
                Return "Frame"
            Case OMRLIST_TypeText
                Return "Text"
            Case OMRLIST_TypeImage
                Return "Image"
            Case "machine-code"
                Return "Machine Code"
            Case OMRLIST_TypeRegistrationMark
                Return "Registration Mark"
            Case Else
                Return "Any"
        End Select
    End Function

    ''' <summary>
    ''' Returns the first "Folder N" with N counting from 1 that no existing folder uses, ignoring
    ''' case. The post-test loop always tries "Folder 1" first; with "Folder 1" and "Folder 2"
    ''' taken, it returns "Folder 3".
    ''' </summary>
    Private Function OMRHIER_GetNextFolderName(layout As OMRTemplateLayoutDefinition) As String
        Dim existingNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If layout IsNot Nothing AndAlso layout.ObjectGroups IsNot Nothing Then
            For Each groupItem As OMRDesignGroupLayoutItem In layout.ObjectGroups
                If groupItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(groupItem.Name) Then
                    existingNames.Add(groupItem.Name.Trim())
                End If
            Next
        End If

        Dim index As Integer = 1
        Dim candidate As String
        Do
            candidate = "Folder " & index.ToString()
            index += 1
        Loop While existingNames.Contains(candidate)
        Return candidate
    End Function

    ''' <summary>
    ''' True when the object's parent folder is hidden. If the parent is an empty-object folder, the
    ''' folder one level above it is checked too. Deeper ancestors are not examined. An object with
    ''' no folder returns False.
    ''' </summary>
    Private Function OMRHIER_IsObjectVisibilityControlledByFolder(objectId As String) As Boolean
        Dim parentFolder As OMRDesignGroupLayoutItem = OMRHIER_GetParentFolderForObject(objectId)
        If parentFolder Is Nothing Then Return False
        If Not parentFolder.IsVisible Then Return True
        If parentFolder.IsEmptyObject Then
            Dim outerFolder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), parentFolder.ParentFolderId)
            Return outerFolder IsNot Nothing AndAlso Not outerFolder.IsVisible
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lock counterpart of the visibility check above, with the same one-level look through an
    ''' empty-object parent.
    ''' </summary>
    Private Function OMRHIER_IsObjectLockControlledByFolder(objectId As String) As Boolean
        Dim parentFolder As OMRDesignGroupLayoutItem = OMRHIER_GetParentFolderForObject(objectId)
        If parentFolder Is Nothing Then Return False
        If parentFolder.IsLocked Then Return True
        If parentFolder.IsEmptyObject Then
            Dim outerFolder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), parentFolder.ParentFolderId)
            Return outerFolder IsNot Nothing AndAlso outerFolder.IsLocked
        End If
        Return False
    End Function

    ''' <summary>
    ''' Resolves the folder directly containing an object; an empty parent group id means the object
    ''' sits under the Page, and the result is Nothing.
    ''' </summary>
    Private Function OMRHIER_GetParentFolderForObject(objectId As String) As OMRDesignGroupLayoutItem
        If String.IsNullOrWhiteSpace(objectId) Then Return Nothing

        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return Nothing

        Dim parentGroupId As String = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId)
        If parentGroupId.Length = 0 Then Return Nothing

        Return OMRDesignHierarchy.FindGroupById(layout, parentGroupId)
    End Function

    ''' <summary>
    ''' Re-forces a folder-imposed state after a property change on one member: hidden for
    ''' "IsVisible" or locked for "IsLocked" (case-insensitive). The outer folder counts only when
    ''' the parent is an empty-object folder. Returns True only when the folder governs that
    ''' property, so the caller knows the change was overridden. Other property names return False.
    ''' </summary>
    Private Function OMRHIER_ReassertControlledChildProperty(objectId As String, propertyName As String) As Boolean
        If String.IsNullOrWhiteSpace(objectId) OrElse String.IsNullOrWhiteSpace(propertyName) Then Return False

        Dim parentFolder As OMRDesignGroupLayoutItem = OMRHIER_GetParentFolderForObject(objectId)
        If parentFolder Is Nothing Then Return False

        OMRHIER_IsApplyingFolderState = True
        Try
            Dim outerFolder As OMRDesignGroupLayoutItem = Nothing
            If parentFolder.IsEmptyObject Then
                outerFolder = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), parentFolder.ParentFolderId)
            End If

            If String.Equals(propertyName, "IsVisible", StringComparison.OrdinalIgnoreCase) Then
                If Not parentFolder.IsVisible OrElse (outerFolder IsNot Nothing AndAlso Not outerFolder.IsVisible) Then
                    OMRHIER_SetObjectVisibilityState(objectId, False)
                    Return True
                End If
            End If

            If String.Equals(propertyName, "IsLocked", StringComparison.OrdinalIgnoreCase) Then
                If parentFolder.IsLocked OrElse (outerFolder IsNot Nothing AndAlso outerFolder.IsLocked) Then
                    OMRHIER_SetObjectLockState(objectId, True)
                    Return True
                End If
            End If
        Finally
            OMRHIER_IsApplyingFolderState = False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Only a toggle is available, so it is invoked only when the current visibility differs from
    ''' the target. Returns False when nothing needed changing, otherwise the toggle's result.
    ''' </summary>
    Private Function OMRHIER_SetObjectVisibilityState(objectId As String, targetVisible As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(objectId) OrElse OMRLIST_GetObjectVisibility(objectId) = targetVisible Then Return False
        Return OMRLIST_ToggleObjectVisibility(objectId)
    End Function

    ''' <summary>
    ''' Same compare-then-toggle pattern as visibility, for the lock state.
    ''' </summary>
    Private Function OMRHIER_SetObjectLockState(objectId As String, targetLocked As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(objectId) OrElse OMRLIST_GetObjectLockState(objectId) = targetLocked Then Return False
        Return OMRLIST_ToggleObjectLock(objectId)
    End Function

    ''' <summary>
    ''' Hides or shows a folder and cascades to its members. Hiding marks the folder hidden, records
    ''' each member's current visibility, then hides it. Showing restores each member from its
    ''' record, treating a missing record as visible, then marks the folder visible and clears the
    ''' records. Example: A visible and B hidden are recorded as A=True and B=False; after a hide
    ''' and show, A is visible and B is still hidden. Returns False and changes nothing when the
    ''' folder is already in the target state.
    ''' </summary>
    Private Function OMRHIER_ApplyFolderVisibilityState(folderItem As OMRDesignGroupLayoutItem, targetVisible As Boolean) As Boolean
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing OrElse folderItem Is Nothing OrElse folderItem.IsVisible = targetVisible Then Return False

        Dim memberIds As List(Of String) = OMRDesignHierarchy.GetGroupMemberObjectIds(layout, folderItem.Id)
        OMRHIER_IsApplyingFolderState = True
        Try
            If Not targetVisible Then
                folderItem.IsVisible = False
                ' Records from any earlier hide are discarded so that only states captured now are
                ' replayed.
                folderItem.VisibilityRestoreStates.Clear()
                For Each objectId As String In memberIds
                    Dim wasVisible As Boolean = OMRLIST_GetObjectVisibility(objectId)
                    OMRDesignHierarchy.SetFolderRestoreState(folderItem.VisibilityRestoreStates, objectId, wasVisible)
                    OMRHIER_SetObjectVisibilityState(objectId, False)
                Next
            Else
                For Each objectId As String In memberIds
                    Dim restoreVisible As Boolean = True
                    OMRDesignHierarchy.TryGetFolderRestoreState(folderItem.VisibilityRestoreStates, objectId, restoreVisible)
                    OMRHIER_SetObjectVisibilityState(objectId, restoreVisible)
                Next
                folderItem.IsVisible = True
                ' Records are cleared after the replay loop has read them; clearing earlier would
                ' restore every member as visible.
                folderItem.VisibilityRestoreStates.Clear()
            End If
        Finally
            OMRHIER_IsApplyingFolderState = False
        End Try

        layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        Return True
    End Function

    ''' <summary>
    ''' Lock counterpart of the visibility cascade. Locking records each member's lock state before
    ''' forcing it on; unlocking replays the records, with a missing record meaning unlocked.
    ''' </summary>
    Private Function OMRHIER_ApplyFolderLockState(folderItem As OMRDesignGroupLayoutItem, targetLocked As Boolean) As Boolean
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing OrElse folderItem Is Nothing OrElse folderItem.IsLocked = targetLocked Then Return False

        Dim memberIds As List(Of String) = OMRDesignHierarchy.GetGroupMemberObjectIds(layout, folderItem.Id)
        OMRHIER_IsApplyingFolderState = True
        Try
            If targetLocked Then
                folderItem.IsLocked = True
                folderItem.LockRestoreStates.Clear()
                For Each objectId As String In memberIds
                    Dim wasLocked As Boolean = OMRLIST_GetObjectLockState(objectId)
                    OMRDesignHierarchy.SetFolderRestoreState(folderItem.LockRestoreStates, objectId, wasLocked)
                    OMRHIER_SetObjectLockState(objectId, True)
                Next
            Else
                For Each objectId As String In memberIds
                    Dim restoreLocked As Boolean = False
                    OMRDesignHierarchy.TryGetFolderRestoreState(folderItem.LockRestoreStates, objectId, restoreLocked)
                    OMRHIER_SetObjectLockState(objectId, restoreLocked)
                Next
                folderItem.IsLocked = False
                folderItem.LockRestoreStates.Clear()
            End If
        Finally
            OMRHIER_IsApplyingFolderState = False
        End Try

        layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        Return True
    End Function

    ''' <summary>
    ''' Flips a folder's visibility and commits an undo step labelled by the resulting state, only
    ''' if the cascade reported a change.
    ''' </summary>
    Private Sub OMRHIER_ToggleFolderVisibility(folderId As String)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, folderId)
        If folderItem IsNot Nothing AndAlso OMRHIER_ApplyFolderVisibilityState(folderItem, Not folderItem.IsVisible) Then
            OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderItem.Id)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(If(folderItem.IsVisible, "Show Layers folder", "Hide Layers folder"))
        End If
    End Sub

    ''' <summary>
    ''' Flips a folder's lock and commits an undo step labelled by the resulting state, only if the
    ''' cascade reported a change.
    ''' </summary>
    Private Sub OMRHIER_ToggleFolderLock(folderId As String)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, folderId)
        If folderItem IsNot Nothing AndAlso OMRHIER_ApplyFolderLockState(folderItem, Not folderItem.IsLocked) Then
            OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(folderItem.Id)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(If(folderItem.IsLocked, "Lock Layers folder", "Unlock Layers folder"))
        End If
    End Sub

    ''' <summary>
    ''' Undoes a folder's overrides on one object as it leaves the folder. The recorded visibility
    ''' is replayed only when the folder is hidden, and the recorded lock only when it is locked.
    ''' Missing records default to visible and unlocked. The records themselves are left in place;
    ''' callers remove them after a successful move. A Nothing folder, meaning the Page, does
    ''' nothing.
    ''' </summary>
    Private Sub OMRHIER_RestoreSourceFolderOverrides(folderItem As OMRDesignGroupLayoutItem, objectId As String)
        If folderItem Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return

        OMRHIER_IsApplyingFolderState = True
        Try
            If Not folderItem.IsVisible Then
                Dim restoreVisible As Boolean = True
                OMRDesignHierarchy.TryGetFolderRestoreState(folderItem.VisibilityRestoreStates, objectId, restoreVisible)
                OMRHIER_SetObjectVisibilityState(objectId, restoreVisible)
            End If
            If folderItem.IsLocked Then
                Dim restoreLocked As Boolean = False
                OMRDesignHierarchy.TryGetFolderRestoreState(folderItem.LockRestoreStates, objectId, restoreLocked)
                OMRHIER_SetObjectLockState(objectId, restoreLocked)
            End If
        Finally
            OMRHIER_IsApplyingFolderState = False
        End Try
    End Sub

    ''' <summary>
    ''' Imposes a folder's overrides on an object entering it, recording the object's current state
    ''' first so a later show or unlock can restore it. With applyFolderLock set to False, the lock
    ''' state is recorded but the object is not locked. A Nothing folder, meaning the Page, does
    ''' nothing.
    ''' </summary>
    Private Sub OMRHIER_ApplyTargetFolderOverrides(folderItem As OMRDesignGroupLayoutItem, objectId As String, Optional applyFolderLock As Boolean = True)
        If folderItem Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return

        OMRHIER_IsApplyingFolderState = True
        Try
            If Not folderItem.IsVisible Then
                OMRDesignHierarchy.SetFolderRestoreState(folderItem.VisibilityRestoreStates, objectId, OMRLIST_GetObjectVisibility(objectId))
                OMRHIER_SetObjectVisibilityState(objectId, False)
            End If
            If folderItem.IsLocked Then
                OMRDesignHierarchy.SetFolderRestoreState(folderItem.LockRestoreStates, objectId, OMRLIST_GetObjectLockState(objectId))
                If applyFolderLock Then
                    OMRHIER_SetObjectLockState(objectId, True)
                End If
            End If
        Finally
            OMRHIER_IsApplyingFolderState = False
        End Try
    End Sub

    ''' <summary>
    ''' Starts a move drag from an object row; Page and folder rows cannot be dragged. If the row is
    ''' part of the logical selection, the whole action selection is dragged; otherwise only that
    ''' object is dragged.
    ''' </summary>
    Private Sub OMRHIER_ListView_ItemDrag(sender As Object, e As ItemDragEventArgs)
        If OMRLIST_ListViewDesignerObjects Is Nothing Then Return

        Dim draggedItem As ListViewItem = TryCast(e.Item, ListViewItem)
        If draggedItem Is Nothing Then Return

        Dim itemTag As String = If(TryCast(draggedItem.Tag, String), String.Empty).Trim()
        If itemTag.Length = 0 OrElse OMRHIER_IsHierarchyTag(itemTag) Then Return

        Dim objectIds As List(Of String)
        If OMRLIST_IsObjectIdInLogicalSelection(itemTag) Then
            objectIds = OMRLIST_GetActionSelectionObjectIds(itemTag)
        Else
            objectIds = New List(Of String) From {itemTag}
        End If

        If objectIds.Count <> 0 Then
            Dim dragData As New DataObject()
            dragData.SetData(OMRHIER_DragDataFormat, objectIds.ToArray())
            OMRLIST_ListViewDesignerObjects.DoDragDrop(dragData, DragDropEffects.Move)
        End If
    End Sub

    ''' <summary>
    ''' Accepts only data in this list's private format; anything else shows the no-drop cursor.
    ''' </summary>
    Private Sub OMRHIER_ListView_DragEnter(sender As Object, e As DragEventArgs)
        If e Is Nothing OrElse Not e.Data.GetDataPresent(OMRHIER_DragDataFormat) Then
            If e IsNot Nothing Then
                e.Effect = DragDropEffects.None
            End If
        Else
            e.Effect = DragDropEffects.Move
        End If
    End Sub

    ''' <summary>
    ''' Decides per hovered row whether a drop is allowed and highlights that row. The event gives
    ''' screen coordinates, so they are converted to list client coordinates before hit-testing. The
    ''' Page row always accepts. A folder row accepts only when every dragged object passes the
    ''' folder's type check. Any other row, or empty space, rejects the drop.
    ''' </summary>
    Private Sub OMRHIER_ListView_DragOver(sender As Object, e As DragEventArgs)
        If e Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse Not e.Data.GetDataPresent(OMRHIER_DragDataFormat) Then
            OMRHIER_SetDragHoverTargetTag(String.Empty)
            If e IsNot Nothing Then
                e.Effect = DragDropEffects.None
            End If
            Return
        End If

        Dim clientPoint As Point = OMRLIST_ListViewDesignerObjects.PointToClient(New Point(e.X, e.Y))
        Dim targetItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(clientPoint.X, clientPoint.Y)
        If targetItem Is Nothing Then
            OMRHIER_SetDragHoverTargetTag(String.Empty)
            e.Effect = DragDropEffects.None
            Return
        End If

        Dim targetTag As String = If(TryCast(targetItem.Tag, String), String.Empty).Trim()
        If OMRHIER_IsPageTag(targetTag) Then
            OMRHIER_SetDragHoverTargetTag(targetTag)
            e.Effect = DragDropEffects.Move
            Return
        End If

        If OMRHIER_IsFolderTag(targetTag) Then
            Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
            Dim draggedIds As String() = TryCast(e.Data.GetData(OMRHIER_DragDataFormat), String())
            Dim folderItem As OMRDesignGroupLayoutItem = Nothing
            If layout IsNot Nothing Then
                folderItem = OMRDesignHierarchy.FindGroupById(layout, OMRHIER_GetFolderIdFromTag(targetTag))
            End If
            If OMRHIER_CanDropObjectsIntoTypedFolder(layout, folderItem, draggedIds) Then
                OMRHIER_SetDragHoverTargetTag(targetTag)
                e.Effect = DragDropEffects.Move
                Return
            End If
            OMRHIER_SetDragHoverTargetTag(String.Empty)
            e.Effect = DragDropEffects.None
            Return
        End If

        OMRHIER_SetDragHoverTargetTag(String.Empty)
        e.Effect = DragDropEffects.None
    End Sub

    ''' <summary>
    ''' False when any input is missing, when any id is blank, or when the hierarchy rejects any
    ''' single object. One incompatible object therefore blocks the whole multi-object drop.
    ''' </summary>
    Private Function OMRHIER_CanDropObjectsIntoTypedFolder(layout As OMRTemplateLayoutDefinition, folderItem As OMRDesignGroupLayoutItem, objectIds As String()) As Boolean
        If layout Is Nothing OrElse folderItem Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Length = 0 Then Return False

        For Each objectId As String In objectIds
            If String.IsNullOrWhiteSpace(objectId) OrElse Not OMRDesignHierarchy.CanFolderAcceptObject(layout, folderItem, objectId) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Clears the highlight when the drag leaves the list without dropping.
    ''' </summary>
    Private Sub OMRHIER_ListView_DragLeave(sender As Object, e As EventArgs)
        OMRHIER_SetDragHoverTargetTag(String.Empty)
    End Sub

    ''' <summary>
    ''' Null is treated as empty. The list is repainted only when the tag actually changes, ignoring
    ''' case, so repeated DragOver events on the same row do not trigger constant invalidation.
    ''' </summary>
    Private Sub OMRHIER_SetDragHoverTargetTag(tagValue As String)
        Dim normalizedTag As String = If(tagValue, String.Empty).Trim()
        If String.Equals(OMRHIER_DragHoverTargetTag, normalizedTag, StringComparison.OrdinalIgnoreCase) Then Return

        OMRHIER_DragHoverTargetTag = normalizedTag
        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
            OMRLIST_ListViewDesignerObjects.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Moves the dragged objects under the Page or folder row at the drop point. The highlight is
    ''' cleared first so it is removed even when the drop is rejected.
    ''' </summary>
    Private Sub OMRHIER_ListView_DragDrop(sender As Object, e As DragEventArgs)
        OMRHIER_SetDragHoverTargetTag(String.Empty)
        If e Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing OrElse Not e.Data.GetDataPresent(OMRHIER_DragDataFormat) Then Return

        Dim clientPoint As Point = OMRLIST_ListViewDesignerObjects.PointToClient(New Point(e.X, e.Y))
        Dim targetItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(clientPoint.X, clientPoint.Y)
        If targetItem Is Nothing Then Return

        Dim targetTag As String = If(TryCast(targetItem.Tag, String), String.Empty).Trim()
        If Not OMRHIER_IsPageTag(targetTag) AndAlso Not OMRHIER_IsFolderTag(targetTag) Then Return

        Dim draggedIds As String() = TryCast(e.Data.GetData(OMRHIER_DragDataFormat), String())
        If draggedIds Is Nothing OrElse draggedIds.Length = 0 Then Return

        ' An empty target id means the Page; a folder tag whose folder no longer exists aborts the
        ' whole drop.
        Dim targetFolderId As String = String.Empty
        If OMRHIER_IsFolderTag(targetTag) Then
            targetFolderId = OMRHIER_GetFolderIdFromTag(targetTag)
        End If

        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        Dim targetFolder As OMRDesignGroupLayoutItem = Nothing
        If targetFolderId.Length > 0 Then
            targetFolder = OMRDesignHierarchy.FindGroupById(layout, targetFolderId)
            If targetFolder Is Nothing Then Return
        End If

        Dim changed As Boolean = False
        For Each objectId As String In draggedIds
            If Not String.IsNullOrWhiteSpace(objectId) Then
                Dim sourceFolderId As String = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId)
                ' Objects already in the target are skipped; the comparison ignores case, matching
                ' how folder ids are compared elsewhere in this code.
                If Not String.Equals(sourceFolderId, targetFolderId, StringComparison.OrdinalIgnoreCase) Then
                    Dim sourceFolder As OMRDesignGroupLayoutItem = Nothing
                    If sourceFolderId.Length > 0 Then
                        sourceFolder = OMRDesignHierarchy.FindGroupById(layout, sourceFolderId)
                    End If
                    ' The source folder's overrides are undone before re-parenting so the object
                    ' keeps its own visibility and lock. With no source folder, this call does
                    ' nothing.
                    OMRHIER_RestoreSourceFolderOverrides(sourceFolder, objectId)
                    ' On success, the object's records in the source folder are dropped and the
                    ' target folder's overrides are applied. If the hierarchy refuses the move,
                    ' the source folder's overrides are re-applied, putting the object back into
                    ' the hidden or locked state it had there.
                    If OMRDesignHierarchy.SetObjectParentGroup(layout, objectId, targetFolderId) Then
                        If sourceFolder IsNot Nothing Then
                            OMRDesignHierarchy.RemoveFolderRestoreState(sourceFolder.VisibilityRestoreStates, objectId)
                            OMRDesignHierarchy.RemoveFolderRestoreState(sourceFolder.LockRestoreStates, objectId)
                        End If
                        OMRHIER_ApplyTargetFolderOverrides(targetFolder, objectId, True)
                        changed = True
                    Else
                        OMRHIER_ApplyTargetFolderOverrides(sourceFolder, objectId, True)
                    End If
                End If
            End If
        Next

        ' A single undo step covers every object moved by this drop; nothing is committed when no
        ' object actually changed parent.
        If changed Then
            OMRHIER_SelectedHierarchyTag = String.Empty
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(If(targetFolderId.Length = 0, "Move Layers object to Page", "Move Layers object to folder"))
        End If
    End Sub

End Class
