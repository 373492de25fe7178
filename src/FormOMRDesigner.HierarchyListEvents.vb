' Handles the mouse, keyboard, context-menu and owner-draw events for the hierarchy rows of the
' designer's object list: the page, the fixed frame (page border) row, folders and empty objects.
' Every handler reads the row's string tag, trims it, and classifies it with the OMRHIER_Is*Tag
' helpers before acting, so ordinary layer rows pass through untouched. Click handling depends on
' the column geometry: column 0 holds visibility, column 1 holds lock, and column 2 holds the name
' with a 26-pixel chevron zone at its left; the widths of the first two are measured on every
' click. One ContextMenuStrip is reused and rebuilt on each right-click, and the target folder id
' is stored in OMRHIER_ContextFolderId for the menu click handlers to read later. Drawing looks up
' the folder in the current layout for each cell to choose fills, icons and type text.
Partial Public Class FormOMRDesigner
    Inherits Form

    'OMRWORKSPACE: Hierarchy folder - select, new folder, and context menu
    Private Sub OMRHIER_ListView_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        ' Only left-button double-clicks act, and nothing happens before the list view exists.
        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then
            Return
        End If
        ' GetItemAt takes client coordinates; a double-click below the last row finds no item and
        ' does nothing.
        Dim hitItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(e.X, e.Y)
        If hitItem Is Nothing Then
            Return
        End If
        ' A missing or non-string tag becomes an empty string, so the tag helpers below never
        ' receive Nothing.
        Dim hitTag As String = (If(TryCast(hitItem.Tag, String), String.Empty)).Trim()
        ' The frame row is fixed: a double-click anywhere on it opens the frame settings and stops
        ' there.
        If OMRHIER_IsPageBorderTag(hitTag) Then
            ShowAnswerSheetPageBorderSettingsDialog()
            Return
        End If
        ' A folder double-click toggles collapse only to the right of the chevron zone. For
        ' example, with visibility and lock columns 24 pixels each, the threshold is 74. Left of
        ' that, the single-click MouseUp handler already toggles visibility, lock or collapse.
        If OMRHIER_IsFolderTag(hitTag) Then
            Dim measuredActionsWidth As Integer = 0
            If OMRLIST_ColumnVisible IsNot Nothing Then measuredActionsWidth += Math.Max(0, OMRLIST_ColumnVisible.Width)
            If OMRLIST_ColumnLocked IsNot Nothing Then measuredActionsWidth += Math.Max(0, OMRLIST_ColumnLocked.Width)
            ' Folder rows fall through to the next check, but it excludes hierarchy tags, so a
            ' folder never reaches the designer requests.
            If e.X >= measuredActionsWidth + 26 Then OMRHIER_ToggleFolderCollapsed(OMRHIER_GetFolderIdFromTag(hitTag))
        End If
        ' Outside the name cell (which renames), a bubble-grid or table row opens its designer.
        If hitTag.Length > 0 AndAlso Not OMRHIER_IsHierarchyTag(hitTag) AndAlso Not (hitItem.SubItems.Count > 2 AndAlso hitItem.SubItems(2).Bounds.Contains(e.Location)) Then
            ' Both designer requests receive the same tag in turn; this handler does not choose
            ' between bubble grid and table itself.
            UserControlomrPageDesigner1.RequestBubbleGridDesignerEditFromLayers(hitTag)
            UserControlomrPageDesigner1.RequestTableDesignerEditFromLayers(hitTag)
        End If
    End Sub

    'OMRWORKSPACE: keyboard shortcuts for explorer nodes
    Private Sub OMRHIER_ListView_KeyDown(sender As Object, e As KeyEventArgs)
        ' Without the list view there is no selection to act on.
        If e Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then
            Return
        End If
        ' Ctrl+Shift+N is tested before the selection check, so it creates a folder even with no
        ' row selected or with a layer row selected.
        If e.Control AndAlso e.Shift AndAlso e.KeyCode = Keys.N Then
            OMRHIER_CreateFolderCommand()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        'OMRWORKSPACE: folder shortcuts require an active folder row.
        If OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 Then
            Return
        End If
        ' Only the first selected row is used, even when several are selected.
        Dim tagValue As String = (If(TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String), String.Empty)).Trim()
        ' For ordinary layer rows the key is left unhandled, because e.Handled stays False.
        If Not OMRHIER_IsHierarchyTag(tagValue) Then
            Return
        End If
        If OMRHIER_IsPageBorderTag(tagValue) Then
            'OMRWORKSPACE: F4 opens frame settings, F2/Delete/Del are intentionally ignored for this fixed node.
            If e.KeyCode = Keys.F4 Then ShowAnswerSheetPageBorderSettingsDialog()
            If e.KeyCode = Keys.F4 OrElse e.KeyCode = Keys.F2 OrElse e.KeyCode = Keys.Delete Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
            Return
        End If
        ' F2 renames the page on the page row; on any other hierarchy row it renames the folder
        ' whose id is taken from the tag.
        If e.KeyCode = Keys.F2 Then
            If OMRHIER_IsPageTag(tagValue) Then
                OMRHIER_RenamePageCommand()
            Else
                OMRHIER_RenameFolderCommand(OMRHIER_GetFolderIdFromTag(tagValue))
            End If
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        ' Delete on a folder row finds the group in the current layout. Empty objects go to the
        ' empty-object handler; every other case goes to the folder delete command, including a
        ' lookup that finds nothing.
        If OMRHIER_IsFolderTag(tagValue) AndAlso e.KeyCode = Keys.Delete Then
            Dim folderId As String = OMRHIER_GetFolderIdFromTag(tagValue)
            Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), folderId)
            'OMRWORKSPACE: empty objects are deleted through the empty-object handler.
            If folderItem IsNot Nothing AndAlso folderItem.IsEmptyObject Then
                OMREMPTY_DeleteEmptyById(folderId)
            Else
                OMRHIER_DeleteFolderCommand(folderId)
            End If
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        ' F4 toggles collapse only on folder rows; on the page row, F4 and Delete fall through
        ' without being marked handled.
        If OMRHIER_IsFolderTag(tagValue) AndAlso e.KeyCode = Keys.F4 Then
            OMRHIER_ToggleFolderCollapsed(OMRHIER_GetFolderIdFromTag(tagValue))
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    'OMRWORKSPACE: hierarchy row click / context menu
    Private Sub OMRHIER_ListView_MouseUp(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then Return
        Dim hitItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(e.X, e.Y)
        If hitItem Is Nothing Then Return
        Dim tagValue As String = (If(TryCast(hitItem.Tag, String), String.Empty)).Trim()
        ' The frame row returns here for every button, so it never gets a context menu or a click
        ' toggle.
        If Not OMRHIER_IsHierarchyTag(tagValue) Then Return
        If OMRHIER_IsPageBorderTag(tagValue) Then
            Return
        End If
        ' On a left click of a folder row, the X position selects the action, assuming visibility
        ' then lock occupy the left edge. With widths of 24 and 24: X 0–23 toggles visibility,
        ' 24–47 toggles lock, and 48–73 toggles collapse.
        If e.Button = MouseButtons.Left AndAlso OMRHIER_IsFolderTag(tagValue) Then
            Dim measuredVisibleColumnWidth As Integer = If(OMRLIST_ColumnVisible Is Nothing, 0, Math.Max(0, OMRLIST_ColumnVisible.Width))
            Dim measuredLockColumnWidth As Integer = If(OMRLIST_ColumnLocked Is Nothing, 0, Math.Max(0, OMRLIST_ColumnLocked.Width))
            Dim measuredActionsWidth As Integer = measuredVisibleColumnWidth + measuredLockColumnWidth
            Dim measuredFolderId As String = OMRHIER_GetFolderIdFromTag(tagValue)
            If e.X >= 0 AndAlso e.X < measuredVisibleColumnWidth Then
                OMRHIER_ToggleFolderVisibility(measuredFolderId)
                Return
            End If
            If e.X >= measuredVisibleColumnWidth AndAlso e.X < measuredActionsWidth Then
                OMRHIER_ToggleFolderLock(measuredFolderId)
                Return
            End If
            ' Requiring Clicks = 1 limits the chevron toggle to single-click events.
            If e.Clicks = 1 AndAlso e.X >= measuredActionsWidth AndAlso e.X < measuredActionsWidth + 26 Then
                OMRHIER_ToggleFolderCollapsed(measuredFolderId)
                Return
            End If
            ' Left clicks elsewhere on a folder row, such as on the name text, do nothing here.
            Return
        End If
        ' Past this point only right clicks proceed; a left click on the page row ends here.
        If e.Button <> MouseButtons.Right Then Return
        ' The row is selected and its tag remembered before the menu is built, so the highlighted
        ' row matches the menu's target.
        OMRHIER_SelectHierarchyRow(tagValue)
        OMRHIER_SelectedHierarchyTag = tagValue
        Dim currentLayout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        ' Without a current layout, the row stays selected but no properties or menu are shown.
        If currentLayout Is Nothing Then Return
        ' Designer object selection is cleared before this row's properties are shown.
        UserControlomrPageDesigner1.ClearRuntimeDesignerObjectSelection()
        ' The page row passes an empty folder id, so its menu holds only New Folder plus whatever
        ' empty-object items are appended.
        If OMRHIER_IsPageTag(tagValue) Then
            OMRHIER_ShowPageProperties(currentLayout.Page)
            OMRHIER_ShowContextMenu(String.Empty, Cursor.Position)
            Return
        End If
        Dim folderId As String = OMRHIER_GetFolderIdFromTag(tagValue)
        ' selectedFolder can be Nothing when the id is not in the layout; it is still passed on,
        ' and the menu then shows only the non-folder items.
        Dim selectedFolder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(currentLayout, folderId)
        'OMRLAYERPROPS: select an empty row before showing standard layer-style properties.
        If selectedFolder IsNot Nothing AndAlso selectedFolder.IsEmptyObject Then
            OMREMPTY_ShowEmptyProperties(selectedFolder)
        Else
            OMRHIER_ShowFolderProperties(selectedFolder)
        End If
        OMRHIER_ShowContextMenu(folderId, Cursor.Position)
    End Sub

    Private Sub OMRHIER_ShowContextMenu(folderId As String, screenPoint As Point)
        ' The menu is created lazily and recreated only after disposal; otherwise the same strip
        ' is refilled.
        If OMRHIER_ContextMenu Is Nothing OrElse OMRHIER_ContextMenu.IsDisposed Then
            OMRHIER_ContextMenu = New ContextMenuStrip With {
                .Name = "ContextMenuLayersFolders",
                .ShowImageMargin = True,
                .ShowCheckMargin = False,
                .ImageScalingSize = New Size(18, 18)
            }
        End If
        ' Images are disposed before Items.Clear because every menu image is a clone owned by its
        ' item; clearing first would lose the only references to them.
        OMRHIER_DisposeContextMenuImages()
        OMRHIER_ContextMenu.Items.Clear()
        ' The click handlers read this field rather than the current selection, so it must be set
        ' before the menu shows. Nothing becomes an empty string.
        OMRHIER_ContextFolderId = (If(folderId, String.Empty)).Trim()

        'OMRWORKSPACE: menu comparison mirrors layer actions for folder/page hierarchy rows.
        Dim menuNewFolder As New ToolStripMenuItem("New Folder") With {.ShortcutKeyDisplayString = "Ctrl+Shift+N", .Image = OMRHIER_CloneImage(OMRHIER_ImageFolderAdd), .ImageScaling = ToolStripItemImageScaling.SizeToFit}
        ' The header button and this menu item both route to the same create command.
        AddHandler menuNewFolder.Click, AddressOf OMRHIER_NewFolderMenu_Click
        OMRHIER_ContextMenu.Items.Add(menuNewFolder)

        ' Folder-specific items are added only when the id is non-empty and the group exists in
        ' the current layout.
        If OMRHIER_ContextFolderId.Length > 0 Then
            Dim layoutItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), OMRHIER_ContextFolderId)
            If layoutItem IsNot Nothing Then
                OMRHIER_ContextMenu.Items.Add(New ToolStripSeparator())

                ' Labels and icons reflect the state when the menu opens; the click handlers
                ' toggle the state rather than set a value.
                Dim menuVisibility As New ToolStripMenuItem(If(layoutItem.IsVisible, "Hide Folder", "Show Folder")) With {.Image = OMRHIER_CloneImage(If(layoutItem.IsVisible, OMRLIST_ImageVisible, OMRLIST_ImageHidden)), .ImageScaling = ToolStripItemImageScaling.SizeToFit}
                AddHandler menuVisibility.Click, AddressOf OMRHIER_VisibilityFolderMenu_Click

                Dim menuLock As New ToolStripMenuItem(If(layoutItem.IsLocked, "Unlock Folder", "Lock Folder")) With {.Image = OMRHIER_CloneImage(If(layoutItem.IsLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked)), .ImageScaling = ToolStripItemImageScaling.SizeToFit}
                AddHandler menuLock.Click, AddressOf OMRHIER_LockFolderMenu_Click

                'OMRLAYERPROPS: the default-folder action needs a folder object type.
                Dim defaultTargetObjectTypeKey As String = OMRDesignHierarchy.NormalizeFolderObjectTypeKey(layoutItem.ObjectTypeKey)
                Dim menuDefaultFolder As New ToolStripMenuItem(If(layoutItem.IsDefaultFolder, "Remove Default Folder", "Set as Default Folder")) With {.Image = OMRHIER_CloneImage(OMRHIER_ImageDefaultFolder), .ImageScaling = ToolStripItemImageScaling.SizeToFit}
                ' The default-folder item stays visible but is disabled when the folder has no
                ' normalized object type key.
                menuDefaultFolder.Enabled = defaultTargetObjectTypeKey.Length > 0
                AddHandler menuDefaultFolder.Click, AddressOf OMRHIER_DefaultFolderMenu_Click

                Dim menuRename As New ToolStripMenuItem("Rename Folder") With {.ShortcutKeyDisplayString = "F2"}
                AddHandler menuRename.Click, AddressOf OMRHIER_RenameFolderMenu_Click
                Dim menuColor As New ToolStripMenuItem("Change Folder Color") With {.Image = OMRHIER_CloneImage(OMRHIER_ImageFolderColor), .ImageScaling = ToolStripItemImageScaling.SizeToFit}
                AddHandler menuColor.Click, AddressOf OMRHIER_ColorFolderMenu_Click
                ' Collapse state comes from OMRHIER_CollapsedFolderIds, not from the layout item.
                Dim isFolderCollapsed As Boolean = OMRHIER_CollapsedFolderIds.Contains(OMRHIER_ContextFolderId)
                Dim menuCollapse As New ToolStripMenuItem(If(isFolderCollapsed, "Expand Folder", "Collapse Folder")) With {.Image = OMRHIER_CloneImage(If(isFolderCollapsed, OMRHIER_ImageChevronRight, OMRHIER_ImageChevronDown)), .ImageScaling = ToolStripItemImageScaling.SizeToFit}
                AddHandler menuCollapse.Click, AddressOf OMRHIER_CollapseFolderMenu_Click
                ' The general folder's delete item is disabled in this menu.
                Dim menuDeleteFolder As New ToolStripMenuItem("Delete Folder") With {.ShortcutKeyDisplayString = "Del", .Enabled = Not layoutItem.IsGeneralFolder}
                AddHandler menuDeleteFolder.Click, AddressOf OMRHIER_DeleteFolderMenu_Click

                ' Items are added after construction so the order is fixed: state toggles, then
                ' edit actions, then delete, separated by separators.
                OMRHIER_ContextMenu.Items.Add(menuVisibility)
                OMRHIER_ContextMenu.Items.Add(menuLock)
                OMRHIER_ContextMenu.Items.Add(menuDefaultFolder)
                OMRHIER_ContextMenu.Items.Add(New ToolStripSeparator())
                OMRHIER_ContextMenu.Items.Add(menuRename)
                OMRHIER_ContextMenu.Items.Add(menuColor)
                OMRHIER_ContextMenu.Items.Add(menuCollapse)
                OMRHIER_ContextMenu.Items.Add(New ToolStripSeparator())
                OMRHIER_ContextMenu.Items.Add(menuDeleteFolder)
            End If
        End If

        'OMRWORKSPACE: empty-object helpers share the Workspace context menu but are governed by OMREMPTY_* code.
        OMREMPTY_AppendHierarchyContextItems(OMRHIER_ContextFolderId)

        ' The menu opens at the screen point captured from Cursor.Position by the caller.
        OMRHIER_ContextMenu.Show(screenPoint)
    End Sub

    'OMRWORKSPACE: image helpers for context menu icons
    Private Shared Function OMRHIER_CloneImage(sourceImage As Image) As Image
        ' Cloning gives each menu item its own image, so disposing menu images never disposes the
        ' shared source images, such as the visibility icons also drawn in cells.
        If sourceImage Is Nothing Then Return Nothing
        Return DirectCast(sourceImage.Clone(), Image)
    End Function

    ''' <summary>
    ''' Only top-level items are walked; separators carry no image and are skipped.
    ''' </summary>
    Private Sub OMRHIER_DisposeContextMenuImages()
        If OMRHIER_ContextMenu Is Nothing Then Return
        For Each toolItem As ToolStripItem In OMRHIER_ContextMenu.Items
            If toolItem.Image IsNot Nothing Then
                toolItem.Image.Dispose()
                ' Clearing the reference after disposal stops a second call from disposing the
                ' same image again.
                toolItem.Image = Nothing
            End If
        Next
    End Sub

    Private Sub OMRHIER_NewFolderHeaderButton_Click(sender As Object, e As EventArgs)
        OMRHIER_CreateFolderCommand()
    End Sub

    Private Sub OMRHIER_NewFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_CreateFolderCommand()
    End Sub

    ''' <summary>
    ''' Every menu handler below acts on the folder id captured when the menu was opened.
    ''' </summary>
    Private Sub OMRHIER_VisibilityFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_ToggleFolderVisibility(OMRHIER_ContextFolderId)
    End Sub

    Private Sub OMRHIER_LockFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_ToggleFolderLock(OMRHIER_ContextFolderId)
    End Sub

    Private Sub OMRHIER_DefaultFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_ToggleDefaultFolderCommand(OMRHIER_ContextFolderId)
    End Sub

    Private Sub OMRHIER_RenameFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_RenameFolderCommand(OMRHIER_ContextFolderId)
    End Sub

    Private Sub OMRHIER_ColorFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_ChangeFolderColorCommand(OMRHIER_ContextFolderId)
    End Sub

    Private Sub OMRHIER_CollapseFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_ToggleFolderCollapsed(OMRHIER_ContextFolderId)
    End Sub

    Private Sub OMRHIER_DeleteFolderMenu_Click(sender As Object, e As EventArgs)
        OMRHIER_DeleteFolderCommand(OMRHIER_ContextFolderId)
    End Sub

    'OMRWORKSPACE: hierarchy row / folder / page owner-draw
    Private Sub OMRHIER_ListView_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)
        ' Owner-draw for sub-items only paints hierarchy rows; layer rows return without drawing
        ' here.
        If e Is Nothing OrElse e.Item Is Nothing Then Return
        Dim tagValue As String = (If(TryCast(e.Item.Tag, String), String.Empty)).Trim()
        If Not OMRHIER_IsHierarchyTag(tagValue) Then Return
        OMRHIER_DrawHierarchyCell(e.Graphics, e.Item, e.ColumnIndex, e.Bounds)
    End Sub

    Private Sub OMRHIER_ListView_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        ' The item-level draw repaints column 3 for hierarchy rows and needs at least four
        ' sub-items to read its bounds.
        If e Is Nothing OrElse e.Item Is Nothing OrElse e.Item.SubItems.Count <= 3 Then Return
        Dim tagValue As String = (If(TryCast(e.Item.Tag, String), String.Empty)).Trim()
        If Not OMRHIER_IsHierarchyTag(tagValue) Then Return
        OMRHIER_DrawHierarchyCell(e.Graphics, e.Item, 3, e.Item.SubItems(3).Bounds)
    End Sub

    ''' <summary>
    ''' Paints one hierarchy cell: background fill, type accent, then content by column, and finally
    ''' the selection and drag borders.
    ''' </summary>
    Private Sub OMRHIER_DrawHierarchyCell(graphics As Graphics, item As ListViewItem, columnIndex As Integer, bounds As Rectangle)
        If graphics Is Nothing OrElse item Is Nothing Then Return
        Dim tagValue As String = (If(TryCast(item.Tag, String), String.Empty)).Trim()
        If Not OMRHIER_IsHierarchyTag(tagValue) Then Return
        ' A row is the drag target when its tag matches the hover tag, ignoring case.
        Dim isExplorerDragTarget As Boolean = Not String.IsNullOrWhiteSpace(OMRHIER_DragHoverTargetTag) AndAlso
            String.Equals(tagValue, OMRHIER_DragHoverTargetTag, StringComparison.OrdinalIgnoreCase)
        'OMRWORKSPACE: folder rows use a type-colored background.
        Dim emptyFolderItem As OMRDesignGroupLayoutItem = If(OMRHIER_IsFolderTag(tagValue), OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), OMRHIER_GetFolderIdFromTag(tagValue)), Nothing)
        ' A found folder row takes its type colour (empty, answer map or ordinary folder) even
        ' when selected or drag-hovered. Only other rows use selection, then drag hover, then
        ' alternating fill; index 4, being even, gets the layers background.
        Dim emptyFolderFillColor As Color
        If emptyFolderItem IsNot Nothing Then
            If emptyFolderItem.IsEmptyObject Then
                emptyFolderFillColor = OMRLIST_ColorLayerTypeEmptyObject
            ElseIf OMRHIER_IsAnswerMapFolder(emptyFolderItem) Then
                emptyFolderFillColor = OMRLIST_ColorAnswerMapFolderFill
            Else
                emptyFolderFillColor = OMRLIST_ColorLayerTypeFolder
            End If
        ElseIf item.Selected Then
            emptyFolderFillColor = OMRLIST_ColorPrimaryLayerSelectionFill
        ElseIf isExplorerDragTarget Then
            emptyFolderFillColor = Color.FromArgb(232, 246, 255)
        ElseIf item.Index Mod 2 = 0 Then
            emptyFolderFillColor = OMRLIST_ColorLayersBackground
        Else
            emptyFolderFillColor = OMRLIST_ColorAlternateRowFill
        End If
        'OMRWORKSPACE: vertical ListView scrollbars cover the final subitem; extend the last cell backdrop under that OS overlay.
        Dim backgroundBounds As Rectangle = bounds
        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso columnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
            Dim listInnerRight As Integer = OMRLIST_ListViewDesignerObjects.ClientRectangle.Right
            If OMRLIST_ListViewDesignerObjects.Items.Count > 0 Then listInnerRight -= SystemInformation.VerticalScrollBarWidth
            ' Example: cell left 200, width 80, client right 320, rows present, and a 17-pixel
            ' scrollbar give an inner right of 303, so the width becomes max(80, 103) = 103.
            backgroundBounds.Width = Math.Max(bounds.Width, Math.Max(bounds.Right, listInnerRight) - bounds.Left)
        End If
        Using rowBackgroundBrush As New SolidBrush(emptyFolderFillColor)
            graphics.FillRectangle(rowBackgroundBrush, backgroundBounds)
        End Using
        ' The accent bar is drawn only when no folder group was found: page, frame, and folder
        ' tags missing from the layout.
        If emptyFolderItem Is Nothing Then OMRHIER_DrawFixedHierarchyTypeAccent(graphics, tagValue, columnIndex, bounds)
        ' The frame row draws its own name and type and returns, so columns 0 and 1 stay blank for
        ' it.
        If OMRHIER_IsPageBorderTag(tagValue) Then
            If columnIndex = 2 Then
                ' The frame icon sits 48 pixels in and is vertically centred; a 24-pixel row gives
                ' a top offset of 3.
                Dim borderIconBounds As New Rectangle(bounds.Left + 48, bounds.Top + Math.Max(1, (bounds.Height - 18) \ 2), 18, 18)
                If OMRLIST_ImageFrame IsNot Nothing Then graphics.DrawImage(OMRLIST_ImageFrame, borderIconBounds)
                Dim borderTextBounds As New Rectangle(borderIconBounds.Right + 5, bounds.Top, Math.Max(1, bounds.Right - borderIconBounds.Right - 8), bounds.Height)
                TextRenderer.DrawText(graphics, "Frame (Page Border)", OMRLIST_ListViewDesignerObjects.Font, borderTextBounds, OMRLIST_ColorBodyText, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            ElseIf columnIndex = 3 Then
                TextRenderer.DrawText(graphics, OMRTR_LocalizeObjectType("Frame"), OMRLIST_ListViewDesignerObjects.Font, bounds, OMRLIST_ColorBodyText, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            End If
            If item.Selected Then OMRHIER_DrawSelectedHierarchyCellBorder(graphics, item, columnIndex, backgroundBounds)
            Return
        End If
        ' Visibility and lock icons are drawn only for found folders; the page row leaves columns
        ' 0 and 1 blank.
        If OMRHIER_IsFolderTag(tagValue) AndAlso columnIndex = 0 Then
            Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), OMRHIER_GetFolderIdFromTag(tagValue))
            If folderItem IsNot Nothing Then OMRHIER_DrawCenteredHierarchyImage(graphics, bounds, If(folderItem.IsVisible, OMRLIST_ImageVisible, OMRLIST_ImageHidden), 18)
        ElseIf OMRHIER_IsFolderTag(tagValue) AndAlso columnIndex = 1 Then
            Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), OMRHIER_GetFolderIdFromTag(tagValue))
            If folderItem IsNot Nothing Then OMRHIER_DrawCenteredHierarchyImage(graphics, bounds, If(folderItem.IsLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked), 18)
        ElseIf columnIndex = 2 Then
            If OMRHIER_IsPageTag(tagValue) Then OMRHIER_DrawPageNameCell(graphics, item, bounds) Else OMRHIER_DrawFolderNameCell(graphics, item, bounds, tagValue)
        ElseIf columnIndex = 3 Then
            ' The type defaults to Page. For folders the precedence is Empty, then Answer Map,
            ' then General, then the object type name, and the name "Any" is shown as Folder.
            Dim typeText As String = OMRTR_LocalizeObjectType("Page")
            If OMRHIER_IsFolderTag(tagValue) Then
                Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), OMRHIER_GetFolderIdFromTag(tagValue))
                If folderItem IsNot Nothing Then
                    If folderItem.IsEmptyObject Then
                        typeText = OMRTR_LocalizeObjectType("Empty")
                    ElseIf OMRHIER_IsAnswerMapFolder(folderItem) Then
                        typeText = OMRTR_LocalizeObjectType("Answer Map")
                    ElseIf folderItem.IsGeneralFolder Then
                        typeText = OMRTR_LocalizeObjectType("General")
                    Else
                        Dim folderObjectTypeText As String = OMRHIER_GetFolderObjectTypeDisplayName(folderItem.ObjectTypeKey)
                        typeText = If(String.Equals(folderObjectTypeText, "Any", StringComparison.Ordinal), OMRTR_LocalizeObjectType("Folder"), OMRTR_LocalizeObjectType(folderObjectTypeText))
                    End If
                Else
                    typeText = OMRTR_LocalizeObjectType("Folder")
                End If
            End If
            'OMRLAYERPROPS: TYPE labels reuse Layers-like readable text colors over custom folder fills.
            Dim hierarchyCellTextColor As Color = If(emptyFolderItem Is Nothing, OMRLIST_ColorBodyText, OMRHIER_GetReadableTextColor(emptyFolderFillColor))
            TextRenderer.DrawText(graphics, typeText, OMRLIST_ListViewDesignerObjects.Font, bounds, hierarchyCellTextColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
        End If
        ' The selection border is drawn before the drag border, so the drag border ends up on top.
        If item.Selected Then OMRHIER_DrawSelectedHierarchyCellBorder(graphics, item, columnIndex, backgroundBounds)
        If isExplorerDragTarget Then OMRHIER_DrawDragTargetCellBorder(graphics, item, columnIndex, backgroundBounds)
    End Sub

    Private Sub OMRHIER_DrawPageNameCell(graphics As Graphics, item As ListViewItem, bounds As Rectangle)
        ' The icon is capped at 20 pixels. Below that it follows row height minus 5, but never
        ' below 14. A 30-pixel row gives 20.
        Dim iconSize As Integer = Math.Min(20, Math.Max(14, bounds.Height - 5))
        ' A 30-pixel row with a 20-pixel icon gives a vertical offset of (30 − 20) \ 2 = 5; the
        ' offset never goes below 1.
        Dim pageIconBounds As New Rectangle(bounds.Left + 8, bounds.Top + Math.Max(1, (bounds.Height - iconSize) \ 2), iconSize, iconSize)
        If OMRHIER_ImagePage IsNot Nothing Then
            graphics.DrawImage(OMRHIER_ImagePage, pageIconBounds)
        Else
            ' Without a page image, a white sheet with a grey outline is drawn, at least 7 by 10
            ' pixels.
            Dim pageSheet As New Rectangle(pageIconBounds.Left + 3, pageIconBounds.Top + 2, Math.Max(7, pageIconBounds.Width - 6), Math.Max(10, pageIconBounds.Height - 4))
            Using pageFillBrush As New SolidBrush(Color.White)
                graphics.FillRectangle(pageFillBrush, pageSheet)
            End Using
            Using pageBorderPen As New Pen(Color.FromArgb(110, 110, 110), 1.0F)
                graphics.DrawRectangle(pageBorderPen, pageSheet)
            End Using
        End If
        ' Text starts 6 pixels right of the icon and stops 3 pixels short of the cell's right
        ' edge, with width at least 1.
        Dim textBounds As New Rectangle(pageIconBounds.Right + 6, bounds.Top, Math.Max(1, bounds.Right - pageIconBounds.Right - 9), bounds.Height)
        ' The name comes from sub-item 2, so hierarchy rows need at least three sub-items.
        TextRenderer.DrawText(graphics, item.SubItems(2).Text, OMRLIST_ListViewDesignerObjects.Font, textBounds, OMRLIST_ColorBodyText, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
    End Sub

    Private Sub OMRHIER_DrawFolderNameCell(graphics As Graphics, item As ListViewItem, bounds As Rectangle, tagValue As String)
        Dim folderId As String = OMRHIER_GetFolderIdFromTag(tagValue)
        Dim isFolderCollapsed As Boolean = OMRHIER_CollapsedFolderIds.Contains(folderId)
        ' The 16-pixel chevron spans left+5 to left+21, inside the 26-pixel zone the click
        ' handlers treat as the collapse toggle.
        Dim chevronBounds As New Rectangle(bounds.Left + 5, bounds.Top + Math.Max(1, (bounds.Height - 16) \ 2), 16, 16)
        Dim chevronImage As Image = If(isFolderCollapsed, OMRHIER_ImageChevronRight, OMRHIER_ImageChevronDown)
        If chevronImage IsNot Nothing Then
            graphics.DrawImage(chevronImage, chevronBounds)
        Else
            TextRenderer.DrawText(graphics, If(isFolderCollapsed, "▶", "▼"), OMRLIST_ListViewDesignerObjects.Font, chevronBounds, OMRLIST_ColorBodyText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End If
        ' The 22×20 folder icon runs from left+24 to left+46, so the label starts at left+52.
        Dim folderIconBounds As New Rectangle(chevronBounds.Right + 3, bounds.Top + Math.Max(1, (bounds.Height - 20) \ 2), 22, 20)
        Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), folderId)
        ' The answer-map icon overrides the open and closed icons; the empty-object helper may
        ' then replace the result for this id.
        Dim defaultFolderIcon As Image = If(folderItem IsNot Nothing AndAlso OMRHIER_IsAnswerMapFolder(folderItem), OMRHIER_ImageAnswerMapFolder, If(isFolderCollapsed, OMRHIER_ImageFolderClosed, OMRHIER_ImageFolderOpen))
        Dim folderIcon As Image = OMREMPTY_GetHierarchyNodeImage(folderId, defaultFolderIcon)
        Dim folderColor As Color = OMRHIER_GetFolderColor(tagValue)
        If folderIcon IsNot Nothing Then
            graphics.DrawImage(folderIcon, folderIconBounds)
        Else
            ' Without any image, a glyph tinted with the folder colour is drawn instead.
            OMRHIER_DrawFolderGlyph(graphics, folderIconBounds, folderColor)
        End If
        If folderItem IsNot Nothing AndAlso folderItem.IsDefaultFolder Then
            ' The default badge overlaps the bottom-right corner of the folder icon by 2 pixels.
            ' Its diameter is at least 10 but capped at 14.
            Dim defaultBadgeDiameter As Integer = Math.Min(14, Math.Max(10, folderIconBounds.Height - 6))
            ' A 20-pixel icon gives a diameter of min(14, max(10, 14)) = 14, so the badge starts
            ' 12 pixels left of and above the icon's bottom-right corner.
            Dim defaultBadgeBounds As New Rectangle(folderIconBounds.Right - defaultBadgeDiameter + 2, folderIconBounds.Bottom - defaultBadgeDiameter + 2, defaultBadgeDiameter, defaultBadgeDiameter)
            If OMRHIER_ImageDefaultFolder IsNot Nothing Then
                graphics.DrawImage(OMRHIER_ImageDefaultFolder, defaultBadgeBounds)
            Else
                Using defaultBadgeBrush As New SolidBrush(Color.FromArgb(255, 178, 78))
                    graphics.FillEllipse(defaultBadgeBrush, defaultBadgeBounds)
                End Using
                TextRenderer.DrawText(graphics, "D", OMRLIST_ListViewDesignerObjects.Font, defaultBadgeBounds, Color.Black, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            End If
        End If
        Dim textBounds As New Rectangle(folderIconBounds.Right + 6, bounds.Top, Math.Max(1, bounds.Right - folderIconBounds.Right - 9), bounds.Height)
        ' The label colour is derived from the folder colour, not from the row fill painted
        ' earlier.
        Dim folderLabelColor As Color = OMRHIER_GetReadableTextColor(OMRHIER_GetFolderColor(tagValue))
        TextRenderer.DrawText(graphics, item.SubItems(2).Text, OMRLIST_ListViewDesignerObjects.Font, textBounds, folderLabelColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
    End Sub

    'OMRLAYERPROPS: keep non-empty folder rows visually consistent with layer-object object-type accents.
    Private Sub OMRHIER_DrawFixedHierarchyTypeAccent(graphics As Graphics, tagValue As String, columnIndex As Integer, bounds As Rectangle)
        ' The accent is only drawn in the name column.
        If graphics Is Nothing OrElse columnIndex <> 2 Then Return
        Dim typeColor As Color = OMRLIST_ColorLayerTypePage
        If OMRHIER_IsFolderTag(tagValue) Then
            Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(OMRHIER_GetCurrentLayout(), OMRHIER_GetFolderIdFromTag(tagValue))
            ' A folder tag whose group is missing still gets the ordinary folder colour.
            typeColor = If(folderItem IsNot Nothing AndAlso folderItem.IsEmptyObject, OMRLIST_ColorLayerTypeEmptyObject, OMRLIST_ColorLayerTypeFolder)
        End If
        ' The bar is 5 pixels wide, inset 1 from the left and 3 from the top and bottom; a
        ' 24-pixel row gives an 18-pixel bar.
        Dim accentBounds As New Rectangle(bounds.Left + 1, bounds.Top + 3, 5, Math.Max(1, bounds.Height - 6))
        Using accentBrush As New SolidBrush(typeColor)
            graphics.FillRectangle(accentBrush, accentBounds)
        End Using
    End Sub

    'OMRWORKSPACE: Answer Map collection marker
    Private Shared Function OMRHIER_IsAnswerMapFolder(folderItem As OMRDesignGroupLayoutItem) As Boolean
        ' An empty object is never an answer-map folder, whatever its key or name.
        If folderItem Is Nothing OrElse folderItem.IsEmptyObject Then Return False
        ' The semantic key is checked first; otherwise any folder whose trimmed name equals
        ' "Answer Map", ignoring case, also counts.
        If String.Equals((If(folderItem.SemanticKey, String.Empty)).Trim(), OMRHIER_AnswerMapFolderSemanticKey, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return String.Equals((If(folderItem.Name, String.Empty)).Trim(), "Answer Map", StringComparison.OrdinalIgnoreCase)
    End Function

End Class
