' Builds and handles a "Parent" submenu on the object context menu. The submenu moves the selected
' designer objects between the page root, the default folder for their type, and empty objects,
' which are groups flagged IsEmptyObject that sit inside an owning folder. The Opening handler
' first removes the previous submenu. It then reads the selection's current parentage to set check
' marks and enabled states, and tags each empty-object entry with its id for the click handlers.
' Each click handler reads the selection again, reparents through OMRDesignHierarchy, swaps folder
' overrides, raises the layout schema version to at least 28, and commits one named change through
' the page designer. Other members delete an empty object, show it in the property grid, and move
' it together with its members.
Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Image for the default-folder menu entry; each menu build passes it through
    ''' OMRHIER_CloneImage rather than assigning it directly.
    ''' </summary>
    Private OMRHIER_ImageDefaultFolder As Image

    ''' <summary>
    ''' Deletes an empty object and moves the hierarchy selection to where it lived. Ids that are
    ''' blank, unknown or not empty objects are ignored without error.
    ''' </summary>
    Private Sub OMREMPTY_DeleteEmptyById(emptyId As String)
        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(emptyId) Then Return
        Dim empty = OMRDesignHierarchy.FindGroupById(layout, emptyId)
        If empty Is Nothing OrElse Not empty.IsEmptyObject Then Return
        ' Read the owning folder before deleting, because the empty object is gone afterwards. An
        ' empty or whitespace id means it sat directly on the page.
        Dim parentById = (If(empty.ParentFolderId, String.Empty)).Trim()
        If OMRDesignHierarchy.DeleteEmptyObject(layout, empty.Id) Then
            If parentById.Length > 0 Then
                OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(parentById)
            Else
                OMRHIER_SelectedHierarchyTag = OMRHIER_CreatePageTag(layout.Page.Id)
            End If
            ' Nothing is committed when DeleteEmptyObject reports failure, so a failed delete
            ' leaves no undo entry and keeps the old selection.
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Delete Empty Object")
        End If
    End Sub

    ''' <summary>
    ''' Resolves the empty object whose id a menu item carries in its Tag. Returns Nothing for a
    ''' non-menu sender, a blank or non-string Tag, or an id that no longer names an empty object.
    ''' </summary>
    Private Function OMREMPTY_GetEmptyFromMenuItem(sender As Object) As OMRDesignGroupLayoutItem
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing Then Return Nothing
        Dim emptyId = (If(TryCast(item.Tag, String), String.Empty)).Trim()
        If emptyId.Length = 0 Then Return Nothing
        Dim empty = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), emptyId)
        If empty Is Nothing OrElse Not empty.IsEmptyObject Then Return Nothing
        Return empty
    End Function

    ''' <summary>
    ''' Rebuilds the Parent submenu on every opening so its checks and enabled states match the
    ''' current selection and layout.
    ''' </summary>
    Private Sub OMREMPTY_ObjectContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Dim menu = TryCast(sender, ContextMenuStrip)
        If menu Is Nothing Then Return
        ' Remove the submenu first, even if later guards return early, so a submenu left from an
        ' earlier opening is never shown for a different or empty selection.
        OMREMPTY_RemoveDynamicParentContextItems(menu)

        Dim actionObjectId = (If(OMRLIST_ObjectContextMenuObjectId, String.Empty)).Trim()
        Dim selectedObjectIds = OMRLIST_GetActionSelectionObjectIds(actionObjectId)
        If selectedObjectIds.Count = 0 Then Return

        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        ' Images must be loaded before the menu items below clone them. Each item gets its own
        ' clone because removal disposes item images.
        OMREMPTY_LoadImages()

        Dim commonParentId = String.Empty
        ' hasCommonParent is True only when every selected object has the same parent id. A common
        ' empty id means all of them sit at the page root.
        Dim hasCommonParent = OMREMPTY_TryGetCommonActualParentId(layout, selectedObjectIds, commonParentId)

        Dim parentMenu As New ToolStripMenuItem(OMRLanguageBridge.T("ObjectContextMenu.Parent", "Parent"))
        parentMenu.Name = "OMREmptyParentMenu"
        parentMenu.Image = If(OMREMPTY_ImageParent Is Nothing, Nothing, CType(OMREMPTY_ImageParent.Clone(), Image))
        parentMenu.ImageScaling = ToolStripItemImageScaling.SizeToFit
        parentMenu.ToolTipText = OMRLanguageBridge.T("ObjectContextMenu.ParentTip", "Choose Page, Default Type Folder, or an Empty Object parent without changing page coordinates.")

        Dim noParentMenu As New ToolStripMenuItem(OMRLanguageBridge.T("ObjectContextMenu.NoParent", "No Parent (Page)"))
        noParentMenu.Name = "OMREmptyNoParent"
        ' Checked only when all selected objects are already page children. For example, if one
        ' object sits in a folder and one at root, the ids differ, hasCommonParent is False, and
        ' nothing is checked.
        noParentMenu.Checked = hasCommonParent AndAlso commonParentId.Length = 0
        noParentMenu.CheckOnClick = False
        ' Enabled while at least one selected object has a group parent, since otherwise
        ' unparenting would change nothing.
        noParentMenu.Enabled = OMREMPTY_SelectionHasAnyGroupParent(layout, selectedObjectIds)
        noParentMenu.Image = If(OMREMPTY_ImageUnparent Is Nothing, Nothing, CType(OMREMPTY_ImageUnparent.Clone(), Image))
        noParentMenu.ImageScaling = ToolStripItemImageScaling.SizeToFit
        noParentMenu.ToolTipText = OMRLanguageBridge.T("ObjectContextMenu.NoParentTip", "Make the selected object a direct Page child (free object). Geometry is unchanged.")
        AddHandler noParentMenu.Click, AddressOf OMREMPTY_UnparentSelection_Click
        parentMenu.DropDownItems.Add(noParentMenu)

        Dim defaultFolderCaption = String.Empty
        Dim defaultFolderChecked = False
        ' The default-folder entry is added only when every selected object resolves to a usable
        ' default folder. Otherwise the try method returns False and the entry is omitted.
        If OMREMPTY_TryGetDefaultFolderMenuState(layout, selectedObjectIds, defaultFolderCaption, defaultFolderChecked) Then
            Dim defaultFolderMenu As New ToolStripMenuItem(defaultFolderCaption)
            defaultFolderMenu.Name = "OMREmptyDefaultTypeParent"
            defaultFolderMenu.Checked = defaultFolderChecked
            defaultFolderMenu.CheckOnClick = False
            defaultFolderMenu.Image = OMRHIER_CloneImage(OMRHIER_ImageDefaultFolder)
            defaultFolderMenu.ImageScaling = ToolStripItemImageScaling.SizeToFit
            defaultFolderMenu.ToolTipText = OMRLanguageBridge.T("ObjectContextMenu.DefaultFolderTip", "Return each selected object to the persistent Default Folder for its own object type. Geometry is unchanged.")
            AddHandler defaultFolderMenu.Click, AddressOf OMREMPTY_ParentSelectionToDefaultFolder_Click
            parentMenu.DropDownItems.Add(defaultFolderMenu)
        End If
        ' The separator divides the page and default-folder choices from the list of empty-object
        ' targets.
        parentMenu.DropDownItems.Add(New ToolStripSeparator())

        ' Empty objects come back sorted by OMREMPTY_CompareHierarchyNodes, so the submenu order
        ' follows that comparison, not the raw layout order.
        Dim emptyObjects = OMREMPTY_GetAllEmptyObjects(layout)
        If emptyObjects.Count = 0 Then
            Dim emptyPlaceholder As New ToolStripMenuItem(OMRLanguageBridge.T("ObjectContextMenu.NoEmptyObjects", "No Empty Objects"))
            emptyPlaceholder.Enabled = False
            parentMenu.DropDownItems.Add(emptyPlaceholder)
        Else
            For Each emptyItem In emptyObjects
                ' A target stays visible but disabled when its owning folder rejects any selected
                ' object type; the denied tooltip explains why.
                Dim canParent = OMREMPTY_CanParentSelectionToEmpty(layout, selectedObjectIds, emptyItem)
                Dim targetMenu As New ToolStripMenuItem(OMREMPTY_GetEmptyObjectMenuCaption(layout, emptyItem))
                targetMenu.Name = "OMREmptyParentTarget_" & emptyItem.Id
                ' The click handler reads this Tag to find the target, so the Tag must hold the
                ' empty object's id and nothing else.
                targetMenu.Tag = emptyItem.Id
                ' Ids compare without regard to case here, as they do everywhere in this file's id
                ' checks.
                targetMenu.Checked = hasCommonParent AndAlso String.Equals(commonParentId, emptyItem.Id, StringComparison.OrdinalIgnoreCase)
                targetMenu.CheckOnClick = False
                targetMenu.Enabled = canParent
                targetMenu.Image = If(OMREMPTY_ImageEmpty Is Nothing, Nothing, CType(OMREMPTY_ImageEmpty.Clone(), Image))
                targetMenu.ImageScaling = ToolStripItemImageScaling.SizeToFit
                targetMenu.ToolTipText = If(canParent, OMRLanguageBridge.T("ObjectContextMenu.ParentTargetTip", "Set this Empty Object as parent. Page coordinates and size remain unchanged."), OMRLanguageBridge.T("ObjectContextMenu.ParentTargetDeniedTip", "This Empty Object's owning folder does not accept all selected object types."))
                AddHandler targetMenu.Click, AddressOf OMREMPTY_ParentSelectionToEmpty_Click
                parentMenu.DropDownItems.Add(targetMenu)
            Next
        End If

        ' The separator is named so the next opening can find and remove it together with the
        ' submenu.
        Dim separator As New ToolStripSeparator()
        separator.Name = "OMREmptyParentSeparator"
        menu.Items.Add(separator)
        menu.Items.Add(parentMenu)
    End Sub

    ''' <summary>
    ''' Removes the items added by the Opening handler, plus any items named OMREmptyParentTo or
    ''' OMREmptyUnparent, and disposes them.
    ''' </summary>
    Private Shared Sub OMREMPTY_RemoveDynamicParentContextItems(menu As ContextMenuStrip)
        If menu Is Nothing Then Return
        ' Walks backward so RemoveAt does not shift the indices of items not yet visited.
        For index = menu.Items.Count - 1 To 0 Step -1
            Dim item = menu.Items(index)
            If item Is Nothing Then Continue For
            If String.Equals(item.Name, "OMREmptyParentMenu", StringComparison.Ordinal) OrElse
               String.Equals(item.Name, "OMREmptyParentSeparator", StringComparison.Ordinal) OrElse
               String.Equals(item.Name, "OMREmptyParentTo", StringComparison.Ordinal) OrElse
               String.Equals(item.Name, "OMREmptyUnparent", StringComparison.Ordinal) Then
                menu.Items.RemoveAt(index)
                If String.Equals(item.Name, "OMREmptyParentMenu", StringComparison.Ordinal) Then
                    ' Only the Parent submenu owns cloned images in its dropdown, so only its
                    ' images are disposed here, before the item itself.
                    OMREMPTY_DisposeMenuImages(TryCast(item, ToolStripMenuItem))
                End If
                item.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Detaches and disposes the images of the item's direct dropdown children and of the item
    ''' itself. Each image is cleared from its item before disposal so the item never holds a
    ''' disposed image.
    ''' </summary>
    Private Shared Sub OMREMPTY_DisposeMenuImages(menuItem As ToolStripMenuItem)
        If menuItem Is Nothing Then Return
        For Each child As ToolStripItem In menuItem.DropDownItems
            Dim childImage = child.Image
            child.Image = Nothing
            If childImage IsNot Nothing Then childImage.Dispose()
        Next
        Dim ownImage = menuItem.Image
        menuItem.Image = Nothing
        If ownImage IsNot Nothing Then ownImage.Dispose()
    End Sub

    ''' <summary>
    ''' Collects every group flagged IsEmptyObject, skipping null entries. A null layout or group
    ''' list gives an empty list, which the menu shows as a disabled placeholder.
    ''' </summary>
    Private Function OMREMPTY_GetAllEmptyObjects(layout As OMRTemplateLayoutDefinition) As List(Of OMRDesignGroupLayoutItem)
        Dim result As New List(Of OMRDesignGroupLayoutItem)()
        If layout Is Nothing OrElse layout.ObjectGroups Is Nothing Then Return result
        For Each group In layout.ObjectGroups
            If group IsNot Nothing AndAlso group.IsEmptyObject Then result.Add(group)
        Next
        result.Sort(AddressOf OMREMPTY_CompareHierarchyNodes)
        Return result
    End Function

    ''' <summary>
    ''' Reports whether all ids share one parent group id, case-insensitively. For example, parents
    ''' "F1" and "f1" give True with "F1". A single object always gives True with its own parent. An
    ''' empty or null list gives False with an empty id.
    ''' </summary>
    Private Function OMREMPTY_TryGetCommonActualParentId(layout As OMRTemplateLayoutDefinition,
                                                         objectIds As List(Of String),
                                                         ByRef commonParentId As String) As Boolean
        commonParentId = String.Empty
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return False
        Dim parentId As String = Nothing
        For Each objectId In objectIds
            ' Trim so ids that differ only by surrounding spaces count as the same parent.
            Dim currentParentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId).Trim()
            If parentId Is Nothing Then
                parentId = currentParentId
            ElseIf Not String.Equals(parentId, currentParentId, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next
        ' commonParentId may be empty on success, meaning every object is a page child.
        commonParentId = If(parentId, String.Empty)
        Return True
    End Function

    ''' <summary>
    ''' True as soon as one selected object has a non-blank parent group id. Used to enable the No
    ''' Parent entry.
    ''' </summary>
    Private Function OMREMPTY_SelectionHasAnyGroupParent(layout As OMRTemplateLayoutDefinition, objectIds As List(Of String)) As Boolean
        If layout Is Nothing OrElse objectIds Is Nothing Then Return False
        For Each objectId In objectIds
            If OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId).Trim().Length > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Decides whether the default-folder entry can be offered and how it is labeled. Returns False
    ''' if any object has no resolvable default folder. allAlreadyInDefaultFolders starts True and
    ''' drops to False once any object's parent differs from its target.
    ''' </summary>
    Private Function OMREMPTY_TryGetDefaultFolderMenuState(layout As OMRTemplateLayoutDefinition,
                                                          objectIds As List(Of String),
                                                          ByRef caption As String,
                                                          ByRef allAlreadyInDefaultFolders As Boolean) As Boolean
        caption = String.Empty
        allAlreadyInDefaultFolders = True
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return False

        ' The set counts distinct target folders case-insensitively, so several objects of types
        ' that share one folder still produce a single named caption.
        Dim targetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim targetName = String.Empty
        For Each objectId In objectIds
            Dim targetFolder = OMREMPTY_ResolveReleasedObjectDefaultFolder(layout, objectId)
            If targetFolder Is Nothing OrElse String.IsNullOrWhiteSpace(targetFolder.Id) Then Return False
            targetIds.Add(targetFolder.Id.Trim())
            ' Keeps the first non-blank folder name. It is used only when exactly one target
            ' folder exists.
            If targetName.Length = 0 AndAlso Not String.IsNullOrWhiteSpace(targetFolder.Name) Then
                targetName = targetFolder.Name.Trim()
            End If
            If Not String.Equals(OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId), targetFolder.Id, StringComparison.OrdinalIgnoreCase) Then
                allAlreadyInDefaultFolders = False
            End If
        Next

        ' For example, two objects whose types both map to folder "Text" give "Default Folder:
        ' Text". Objects mapping to two folders give the generic "Default Type Folders".
        If targetIds.Count = 1 AndAlso targetName.Length > 0 Then
            caption = String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.DefaultFolder", "Default Folder: {0}"), targetName)
        Else
            caption = OMRLanguageBridge.T("ObjectContextMenu.DefaultTypeFolders", "Default Type Folders")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reports whether every object has the same empty-object parent. An object whose parent is
    ''' missing or is a normal folder counts as an empty id. So a mix of root and folder children
    ''' gives True with an empty id, while one object in empty E and one at root gives False.
    ''' </summary>
    Private Function OMREMPTY_TryGetCommonEmptyParentId(layout As OMRTemplateLayoutDefinition,
                                                        objectIds As List(Of String),
                                                        ByRef commonEmptyParentId As String) As Boolean
        commonEmptyParentId = String.Empty
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return False

        Dim seen = False
        Dim result = String.Empty
        For Each objectId In objectIds
            Dim parentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId)
            Dim parentGroup = OMRDesignHierarchy.FindGroupById(layout, parentId)
            Dim candidateEmptyId = String.Empty
            If parentGroup IsNot Nothing AndAlso parentGroup.IsEmptyObject Then
                candidateEmptyId = parentGroup.Id
            End If

            If Not seen Then
                result = candidateEmptyId
                seen = True
            ElseIf Not String.Equals(result, candidateEmptyId, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next

        commonEmptyParentId = result
        ' seen is True only when the loop ran at least once; the guard above already rules out an
        ' empty list.
        Return seen
    End Function

    ''' <summary>
    ''' An empty object can take the selection only if its owning folder exists and accepts every
    ''' selected object. An empty object with no owning folder id is never a valid target.
    ''' </summary>
    Private Function OMREMPTY_CanParentSelectionToEmpty(layout As OMRTemplateLayoutDefinition,
                                                       objectIds As List(Of String),
                                                       emptyItem As OMRDesignGroupLayoutItem) As Boolean
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 OrElse emptyItem Is Nothing OrElse Not emptyItem.IsEmptyObject Then Return False
        Dim folderId = (If(emptyItem.ParentFolderId, String.Empty)).Trim()
        If folderId.Length = 0 Then Return False
        Dim folder = OMRDesignHierarchy.FindGroupById(layout, folderId)
        If folder Is Nothing Then Return False
        For Each objectId In objectIds
            If String.IsNullOrWhiteSpace(objectId) OrElse Not OMRDesignHierarchy.CanFolderAcceptObject(layout, folder, objectId) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds the label "name  [owning folder]" with two spaces. For example, empty "Header" in
    ''' folder "Text" becomes "Header  [Text]". A blank name falls back to "Empty Object", and a
    ''' missing or unnamed folder drops the bracket.
    ''' </summary>
    Private Function OMREMPTY_GetEmptyObjectMenuCaption(layout As OMRTemplateLayoutDefinition, emptyItem As OMRDesignGroupLayoutItem) As String
        If emptyItem Is Nothing Then Return "Empty Object"
        Dim name = (If(emptyItem.Name, String.Empty)).Trim()
        If name.Length = 0 Then name = "Empty Object"
        Dim owningFolder = OMRDesignHierarchy.FindGroupById(layout, emptyItem.ParentFolderId)
        If owningFolder Is Nothing OrElse String.IsNullOrWhiteSpace(owningFolder.Name) Then Return name
        Return name & "  [" & owningFolder.Name.Trim() & "]"
    End Function

    ''' <summary>
    ''' Returns the one owning folder all objects share, or an empty string if any object has no
    ''' owning folder or two objects differ.
    ''' </summary>
    Private Function OMREMPTY_GetCommonOwningFolderId(layout As OMRTemplateLayoutDefinition, objectIds As List(Of String)) As String
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then Return String.Empty
        Dim ownerFolderId As String = Nothing
        For Each id In objectIds
            Dim current = OMREMPTY_GetOwningFolderId(layout, id)
            If current.Length = 0 Then Return String.Empty
            If ownerFolderId Is Nothing Then
                ownerFolderId = current
            ElseIf Not String.Equals(ownerFolderId, current, StringComparison.OrdinalIgnoreCase) Then
                Return String.Empty
            End If
        Next
        Return If(ownerFolderId, String.Empty)
    End Function

    ''' <summary>
    ''' Resolves the real folder that owns an object by looking through an empty-object parent. An
    ''' object inside empty E, whose owning folder is F, gives F. An object directly in F gives F. A
    ''' page child gives an empty string.
    ''' </summary>
    Private Function OMREMPTY_GetOwningFolderId(layout As OMRTemplateLayoutDefinition, objectId As String) As String
        Dim parentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId)
        If parentId.Length = 0 Then Return String.Empty
        Dim parent = OMRDesignHierarchy.FindGroupById(layout, parentId)
        If parent Is Nothing Then Return String.Empty
        If parent.IsEmptyObject Then Return (If(parent.ParentFolderId, String.Empty)).Trim()
        Return parent.Id
    End Function

    ''' <summary>
    ''' True when at least one selected object's direct parent is an empty object.
    ''' </summary>
    Private Function OMREMPTY_SelectionContainsEmptyChild(layout As OMRTemplateLayoutDefinition, objectIds As List(Of String)) As Boolean
        If layout Is Nothing OrElse objectIds Is Nothing Then Return False
        For Each objectId In objectIds
            Dim parentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId)
            Dim parent = OMRDesignHierarchy.FindGroupById(layout, parentId)
            If parent IsNot Nothing AndAlso parent.IsEmptyObject Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reparents the selection under the clicked empty object. The target check runs again here, so
    ''' a stale or disabled item cannot move objects into a folder that rejects them.
    ''' </summary>
    Private Sub OMREMPTY_ParentSelectionToEmpty_Click(sender As Object, e As EventArgs)
        Dim targetItem = TryCast(sender, ToolStripMenuItem)
        If targetItem Is Nothing Then Return
        Dim emptyId = (If(TryCast(targetItem.Tag, String), String.Empty)).Trim()
        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing OrElse emptyId.Length = 0 Then Return
        Dim emptyParent = OMRDesignHierarchy.FindGroupById(layout, emptyId)
        If emptyParent Is Nothing OrElse Not emptyParent.IsEmptyObject Then Return

        Dim actionObjectId = (If(OMRLIST_ObjectContextMenuObjectId, String.Empty)).Trim()
        Dim selectedObjectIds = OMRLIST_GetActionSelectionObjectIds(actionObjectId)
        If Not OMREMPTY_CanParentSelectionToEmpty(layout, selectedObjectIds, emptyParent) Then Return
        Dim changed = False

        For Each objectId In selectedObjectIds
            Dim previousParentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId)
            ' Objects already under this empty object are skipped, so their overrides are not
            ' restored and reapplied for nothing.
            If Not String.Equals(previousParentId, emptyParent.Id, StringComparison.OrdinalIgnoreCase) Then
                Dim previousFolder = OMRDesignHierarchy.FindGroupById(layout, previousParentId)
                ' Source-folder overrides are undone before the move so the object does not keep
                ' settings from a folder it is leaving.
                If previousFolder IsNot Nothing Then OMRHIER_RestoreSourceFolderOverrides(previousFolder, objectId)
                If OMRDesignHierarchy.SetObjectParentGroup(layout, objectId, emptyParent.Id) Then
                    changed = True
                    ' The empty object's overrides are applied first and the owning folder's
                    ' after, so the owning folder's overrides are applied last.
                    OMRHIER_ApplyTargetFolderOverrides(emptyParent, objectId, True)
                    Dim owningFolder = OMRDesignHierarchy.FindGroupById(layout, emptyParent.ParentFolderId)
                    If owningFolder IsNot Nothing Then OMRHIER_ApplyTargetFolderOverrides(owningFolder, objectId, True)
                ElseIf previousFolder IsNot Nothing Then
                    ' When reparenting fails, the object stays in its old folder, so the overrides
                    ' just restored are applied again to leave it as it was.
                    OMRHIER_ApplyTargetFolderOverrides(previousFolder, objectId, True)
                End If
            End If
        Next
        If changed Then
            ' Math.Max raises the schema version to at least 28 but never lowers a higher version.
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Parent object to Empty")
        End If
    End Sub

    ''' <summary>
    ''' Finds the default folder for an object's type. Returns Nothing if the type key is blank, no
    ''' default folder exists, the folder is itself an empty object, or the folder rejects the
    ''' object.
    ''' </summary>
    Private Function OMREMPTY_ResolveReleasedObjectDefaultFolder(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRDesignGroupLayoutItem
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing
        Dim objectTypeKey = OMRDesignHierarchy.GetObjectTypeKey(layout, objectId)
        If String.IsNullOrWhiteSpace(objectTypeKey) Then Return Nothing
        Dim defaultFolder = OMRDesignHierarchy.FindDefaultFolderForObjectType(layout, objectTypeKey)
        If defaultFolder Is Nothing OrElse defaultFolder.IsEmptyObject OrElse
           Not OMRDesignHierarchy.CanFolderAcceptObject(layout, defaultFolder, objectId) Then
            Return Nothing
        End If
        Return defaultFolder
    End Function

    ''' <summary>
    ''' Moves every selected object to the page root. Objects already at root are skipped, and
    ''' nothing is committed unless at least one move succeeded.
    ''' </summary>
    Private Sub OMREMPTY_UnparentSelection_Click(sender As Object, e As EventArgs)
        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return
        Dim actionObjectId = (If(OMRLIST_ObjectContextMenuObjectId, String.Empty)).Trim()
        Dim selectedObjectIds = OMRLIST_GetActionSelectionObjectIds(actionObjectId)
        Dim changed = False
        For Each objectId In selectedObjectIds
            Dim previousParentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId).Trim()
            If previousParentId.Length = 0 Then Continue For
            Dim previousFolder = OMRDesignHierarchy.FindGroupById(layout, previousParentId)
            If previousFolder IsNot Nothing Then OMRHIER_RestoreSourceFolderOverrides(previousFolder, objectId)
            If OMRDesignHierarchy.SetObjectParentGroup(layout, objectId, String.Empty) Then
                changed = True
            ElseIf previousFolder IsNot Nothing Then
                ' A failed reparent leaves the object in its old folder, so that folder's
                ' overrides are applied again.
                OMRHIER_ApplyTargetFolderOverrides(previousFolder, objectId, True)
            End If
        Next
        If changed Then
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Move object to Page root")
        End If
    End Sub

    ''' <summary>
    ''' Moves each selected object to the default folder of its own type, which may be a different
    ''' folder per object.
    ''' </summary>
    Private Sub OMREMPTY_ParentSelectionToDefaultFolder_Click(sender As Object, e As EventArgs)
        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return
        Dim actionObjectId = (If(OMRLIST_ObjectContextMenuObjectId, String.Empty)).Trim()
        Dim selectedObjectIds = OMRLIST_GetActionSelectionObjectIds(actionObjectId)
        If selectedObjectIds.Count = 0 Then Return
        ' All targets are resolved before any change. If one object has no valid default folder,
        ' the handler returns with the layout untouched instead of moving only some objects.
        Dim targets As New Dictionary(Of String, OMRDesignGroupLayoutItem)(StringComparer.OrdinalIgnoreCase)
        For Each objectId In selectedObjectIds
            Dim targetFolder = OMREMPTY_ResolveReleasedObjectDefaultFolder(layout, objectId)
            If targetFolder Is Nothing Then Return
            targets(objectId) = targetFolder
        Next

        Dim changed = False
        For Each objectId In selectedObjectIds
            Dim targetFolder = targets(objectId)
            Dim previousParentId = OMRDesignHierarchy.GetObjectParentGroupId(layout, objectId).Trim()
            ' An object already in its target folder is skipped, so its overrides are not churned.
            If String.Equals(previousParentId, targetFolder.Id, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim previousFolder = OMRDesignHierarchy.FindGroupById(layout, previousParentId)
            If previousFolder IsNot Nothing Then OMRHIER_RestoreSourceFolderOverrides(previousFolder, objectId)
            If OMRDesignHierarchy.SetObjectParentGroup(layout, objectId, targetFolder.Id) Then
                changed = True
                OMRHIER_ApplyTargetFolderOverrides(targetFolder, objectId, True)
            ElseIf previousFolder IsNot Nothing Then
                OMRHIER_ApplyTargetFolderOverrides(previousFolder, objectId, True)
            End If
        Next
        If changed Then
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Move object to Default Type Folder")
        End If
    End Sub

    ''' <summary>
    ''' Shows an empty object in the property grid through an adapter bound to this form and the
    ''' current layout. When the item or the grid controls are missing, it falls back to the
    ''' no-selection view.
    ''' </summary>
    Private Sub OMREMPTY_ShowEmptyProperties(emptyItem As OMRDesignGroupLayoutItem)
        If emptyItem Is Nothing OrElse OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If
        OMRLIST_PropertyGrid.SelectedObject = New OMREMPTY_PropertyAdapter(Me, emptyItem, OMRHIER_GetCurrentLayout())
        ' Records which empty object is selected on the canvas before the async render, so the
        ' render can draw that selection.
        OMREMPTY_SelectedCanvasEmptyId = emptyItem.Id
        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
        OMREMPTY_RenderCanvasEmptyObjectsAsync()
    End Sub

    ''' <summary>
    ''' Moves an empty object to a new top-left position in millimeters and shifts its member
    ''' objects by the same delta, keeping their offsets from it. Locked items and NaN or infinite
    ''' coordinates are ignored.
    ''' </summary>
    Private Sub OMREMPTY_MoveEmptyTo(emptyItem As OMRDesignGroupLayoutItem, newLeftMm As Double, newTopMm As Double, description As String)
        If emptyItem Is Nothing OrElse emptyItem.IsLocked OrElse
           Double.IsNaN(newLeftMm) OrElse Double.IsInfinity(newLeftMm) OrElse
           Double.IsNaN(newTopMm) OrElse Double.IsInfinity(newTopMm) Then
            Return
        End If

        Dim requestedDeltaX = newLeftMm - emptyItem.EmptyLeftMm
        Dim requestedDeltaY = newTopMm - emptyItem.EmptyTopMm
        ' Moves below 0.0000001 mm on both axes count as no move, which avoids commits caused by
        ' floating-point noise.
        If Math.Abs(requestedDeltaX) < 0.0000001 AndAlso Math.Abs(requestedDeltaY) < 0.0000001 Then Return

        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return

        Dim deltaX = requestedDeltaX
        Dim deltaY = requestedDeltaY
        ' The clamp may shrink the requested delta. For example, a requested +5 mm on X may become
        ' +2 mm, and every member and the empty object itself then move by that clamped value.
        OMREMPTY_ClampMoveDelta(layout, emptyItem, requestedDeltaX, requestedDeltaY, deltaX, deltaY)
        ' Checked again because clamping can reduce the move to nothing.
        If Math.Abs(deltaX) < 0.0000001 AndAlso Math.Abs(deltaY) < 0.0000001 Then Return

        Dim memberObjectIds = OMRDesignHierarchy.GetGroupMemberObjectIds(layout, emptyItem.Id)
        For Each objectId In memberObjectIds
            OMREMPTY_MovePersistentObjectByDelta(layout, objectId, deltaX, deltaY)
        Next

        ' The empty object's own position changes only after its members have moved, and by the
        ' same clamped delta.
        emptyItem.EmptyLeftMm += deltaX
        emptyItem.EmptyTopMm += deltaY
        layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(emptyItem.Id)
        ' The commit is queued rather than made at once, unlike the menu handlers, which commit
        ' directly through the page designer.
        OMRHIER_QueueHierarchyPropertyCommit(description)
        OMREMPTY_RenderCanvasEmptyObjectsAsync()
    End Sub
End Class
