Partial Public Class FormOMRDesigner
    Inherits Form

    '---------------------------------------------------------------------------------------
    '                   #CODEBLOCK OMR DESIGNER FORM CONTROL METHODS
    '---------------------------------------------------------------------------------------

    '---------------------------------------------------------------------------------------
    '                   #OMR LAYER OBJECTS LIST - Control and Initialization of graphical objects list
    '---------------------------------------------------------------------------------------
#Region "Layers list"


    'List of graphical objects

    Private OMRLIST_ButtonLockAll As Button
    Private OMRLIST_ButtonHideAll As Button
    Private OMRLIST_LayersHeaderToolTip As ToolTip 'ToolTips assigned to locked / hidden all controls in layers panel
    Private OMRLIST_LockByTypeMenu As ContextMenuStrip 'ContextMenuStrip to allow locking all objects (containing specific component) at once
    Private OMRLIST_VisibilityByTypeMenu As ContextMenuStrip  'ContextMenuStrip to allow hiding all objects (containing specific component) at once

    ''' <summary>
    ''' Builds a 32 by 32 menu icon: the object icon is scaled into 25 by 25 at (1,1), and the state
    ''' badge fills the 16 by 16 lower-right quadrant at (16,16), overlapping it. Either image may
    ''' be Nothing. The caller owns the returned bitmap.
    ''' </summary>
    Private Shared Function OMRLIST_CreateBulkTypeStateImage(componentImage As Image, stateImage As Image) As Image
        Dim stateCompositeImage As New Bitmap(FloatingImageButtonSize, FloatingImageButtonSize)
        Using stateImageGraphics As Graphics = Graphics.FromImage(stateCompositeImage)
            'Just draw on a transparent canvas.
            stateImageGraphics.Clear(Color.Transparent)
            ' High-quality scaling keeps small icons readable when they are shrunk to 25 pixels.
            stateImageGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            stateImageGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            stateImageGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            'Draw the base object icon with full opacity.
            If componentImage IsNot Nothing Then
                ' 32 - 7 = 25, which leaves a margin so the badge covers only the corner of the
                ' icon.
                stateImageGraphics.DrawImage(componentImage, New Rectangle(1, 1, FloatingImageButtonSize - 7, FloatingImageButtonSize - 7))
            End If

            'Draw the locked/hidden indicator in the lower-right corner.
            If stateImage IsNot Nothing Then
                stateImageGraphics.DrawImage(stateImage, New Rectangle(16, 16, 16, 16))
            End If
        End Using
        'Return the bitmap
        Return stateCompositeImage
    End Function

    'Dispose all resources
    Private Shared Sub OMRLIST_DisposeBulkTypeMenuItemImages(menuValue As ContextMenuStrip)
        'Disposes the image.
        'This avoids leaking the generated bitmaps every time the popup is rebuilt (GDI+ memory leak)
        If menuValue IsNot Nothing Then
            ' Only ToolStripMenuItem entries carry generated images; separators and other items
            ' are passed over.
            For Each menuItemValue As ToolStripItem In menuValue.Items
                Dim menuItemValueMenuItem As ToolStripMenuItem = TryCast(menuItemValue, ToolStripMenuItem)
                If menuItemValueMenuItem IsNot Nothing AndAlso menuItemValueMenuItem.Image IsNot Nothing Then
                    menuItemValueMenuItem.Image.Dispose()
                    ' Clearing the reference stops the item from painting a disposed bitmap and
                    ' stops a second pass from disposing it again.
                    menuItemValueMenuItem.Image = Nothing
                End If
            Next
        End If
    End Sub

    'Dispose all pop-up menus (both visibility + lock state)
    Private Sub OMRLIST_DisposeBulkTypeMenus()
        'Check if lock all menu exists
        If OMRLIST_LockByTypeMenu IsNot Nothing Then
            'Remove all resources
            OMRLIST_DisposeBulkTypeMenuItemImages(OMRLIST_LockByTypeMenu)
            'Remove all menu and variable
            OMRLIST_LockByTypeMenu.Dispose()
            ' Setting the field to Nothing makes later calls skip this menu, so it is never
            ' disposed twice.
            OMRLIST_LockByTypeMenu = Nothing
        End If
        'Check if visibility all menu exists
        If OMRLIST_VisibilityByTypeMenu IsNot Nothing Then
            'Remove all resources
            OMRLIST_DisposeBulkTypeMenuItemImages(OMRLIST_VisibilityByTypeMenu)
            'Remove the menu and variable
            OMRLIST_VisibilityByTypeMenu.Dispose()
            ' Same rule as the lock menu: it is disposed once, then cleared.
            OMRLIST_VisibilityByTypeMenu = Nothing
        End If
    End Sub

    Private Sub OMRLIST_LockAllObjects_Click(sender As Object, e As EventArgs)
        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
            ' If every layer object is already locked the target is unlocked; any unlocked object,
            ' even one in a mixed list, makes the target locked.
            Dim targetLockedState As Boolean = Not OMRLIST_AreAllLayerObjectsLocked()
            Dim stateChanged As Boolean = False

            ' Painting is suspended while many rows change; EndUpdate sits in Finally so the list
            ' paints again even if a toggle throws.
            OMRLIST_ListViewDesignerObjects.BeginUpdate()
            Try
                'Lock / unlock all items
                For Each layerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
                    If layerItem IsNot Nothing Then
                        Dim objectId As String = TryCast(layerItem.Tag, String)
                        If String.IsNullOrWhiteSpace(objectId) OrElse OMRHIER_IsHierarchyTag(objectId) Then
                            Continue For
                        End If

                        'Only update items which differ from the current Locked state
                        If OMRLIST_GetObjectLockState(objectId) = targetLockedState Then
                            Continue For
                        End If

                        ' The toggle returns False when no layout object has this id; such a row
                        ' keeps its text and does not count as a change.
                        If OMRLIST_ToggleObjectLock(objectId) Then
                            stateChanged = True
                            If layerItem.SubItems.Count > 1 Then
                                ' Sub-item 1 holds the lock column text, matching the hit test in
                                ' the mouse-up handler.
                                layerItem.SubItems(1).Text = If(targetLockedState, OMRLIST_StateLocked, OMRLIST_StateUnlocked)
                            End If
                        End If
                    End If
                Next
            Finally
                OMRLIST_ListViewDesignerObjects.EndUpdate()
            End Try

            ' The buttons are refreshed even when nothing changed; only the refresh and undo
            ' commit below depend on stateChanged.
            OMRLIST_UpdateBulkActionButtonsVisual()
            ' The caption only chooses the undo wording, so it must keep the word "Visibility" for
            ' visibility actions or the undo entry will be labelled as a lock change.
            OMRLIST_CommitBulkLayerStateChange(stateChanged, "Invalid Lock State")
        End If
    End Sub

    Private Sub OMRLIST_HideAllObjects_Click(sender As Object, e As EventArgs)
        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
            ' If every object is already hidden the target is visible (True); otherwise every
            ' visible object is hidden (False).
            Dim targetVisibility As Boolean = OMRLIST_AreAllLayerObjectsHidden()
            Dim stateChanged As Boolean = False

            OMRLIST_ListViewDesignerObjects.BeginUpdate()
            Try
                For Each layerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
                    If layerItem IsNot Nothing Then
                        Dim objectId As String = TryCast(layerItem.Tag, String)
                        'Only update items which differ from the current Visible state
                        If String.IsNullOrWhiteSpace(objectId) OrElse OMRLIST_GetObjectVisibility(objectId) = targetVisibility Then
                            Continue For
                        End If

                        If OMRLIST_ToggleObjectVisibility(objectId) Then
                            stateChanged = True
                            If layerItem.SubItems.Count > 0 Then
                                ' Sub-item 0 holds the visibility column text.
                                layerItem.SubItems(0).Text = If(targetVisibility, OMRLIST_StateVisible, OMRLIST_StateHidden)
                            End If
                        End If
                    End If
                Next
            Finally
                OMRLIST_ListViewDesignerObjects.EndUpdate()
            End Try

            OMRLIST_UpdateBulkActionButtonsVisual()
            OMRLIST_CommitBulkLayerStateChange(stateChanged, "Invalid Visibility State")
        End If
    End Sub

    ''' <summary>
    ''' When the list has no real layer objects this returns False, so a Lock all click then targets
    ''' locked.
    ''' </summary>
    Private Function OMRLIST_AreAllLayerObjectsLocked() As Boolean
        'Determine whether every layer item is currently locked.
        'Empty lists return False so the bulk button does not appear pressed.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed OrElse OMRLIST_ListViewDesignerObjects.Items.Count = 0 Then Return False
        Dim hasLayerItems As Boolean = False 'Tracks whether the listview contains at least one real layer object.
        For Each layerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            If layerItem Is Nothing Then Continue For
            Dim objectId As String = TryCast(layerItem.Tag, String)
            ' Rows without an id and hierarchy rows do not count towards "all locked".
            If String.IsNullOrWhiteSpace(objectId) OrElse OMRHIER_IsHierarchyTag(objectId) Then Continue For
            hasLayerItems = True
            'Only when every layer item is locked will this function return "true"
            If Not OMRLIST_GetObjectLockState(objectId) Then Return False
        Next
        ' False when every row was skipped, e.g. a list holding only hierarchy rows.
        Return hasLayerItems
    End Function

    Private Function OMRLIST_AreAllLayerObjectsHidden() As Boolean
        'Determine whether every layer item is currently hidden.
        'Empty lists return False so the bulk button does not appear pressed.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed OrElse OMRLIST_ListViewDesignerObjects.Items.Count = 0 Then Return False
        Dim hasLayerItems As Boolean = False 'Tracks whether the listview contains at least one real layer object.
        For Each layerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            If layerItem Is Nothing Then Continue For
            Dim objectId As String = TryCast(layerItem.Tag, String)
            ' Rows without an id and hierarchy rows do not count towards "all hidden".
            If String.IsNullOrWhiteSpace(objectId) OrElse OMRHIER_IsHierarchyTag(objectId) Then Continue For
            hasLayerItems = True
            'Only when every layer item is hidden will this function return "true"
            If OMRLIST_GetObjectVisibility(objectId) Then Return False
        Next
        ' False when every row was skipped, so the button then shows the visible image.
        Return hasLayerItems
    End Function

    Private Sub OMRLIST_UpdateBulkActionButtonsVisual()
        'Update the two static bulk-action panel buttons.
        Dim allObjectsLocked As Boolean = OMRLIST_AreAllLayerObjectsLocked()
        Dim allObjectsHidden As Boolean = OMRLIST_AreAllLayerObjectsHidden()
        'Locked status
        If OMRLIST_ButtonLockAll IsNot Nothing AndAlso Not OMRLIST_ButtonLockAll.IsDisposed Then
            ' The button shows the current overall state, and its tooltip offers the opposite
            ' action.
            OMRLIST_ButtonLockAll.BackgroundImage = If(allObjectsLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked)
            If OMRLIST_LayersHeaderToolTip IsNot Nothing Then
                OMRLIST_LayersHeaderToolTip.SetToolTip(OMRLIST_ButtonLockAll, If(allObjectsLocked, "Unlock all objects", "Lock all objects"))
            End If
        End If
        'Visibility status
        If OMRLIST_ButtonHideAll IsNot Nothing AndAlso Not OMRLIST_ButtonHideAll.IsDisposed Then
            OMRLIST_ButtonHideAll.BackgroundImage = If(allObjectsHidden, OMRLIST_ImageHidden, OMRLIST_ImageVisible)
            If OMRLIST_LayersHeaderToolTip IsNot Nothing Then
                OMRLIST_LayersHeaderToolTip.SetToolTip(OMRLIST_ButtonHideAll, If(allObjectsHidden, "Show all objects", "Hide all objects"))
            End If
        End If
    End Sub

    Private Sub OMRLIST_CommitBulkLayerStateChange(stateChanged As Boolean, errorCaption As String)
        'Refresh the layer list and push the updated state into the designer object after a bulk action.
        If stateChanged Then
            'Visibility and lock state affect the rendered canvas, layer list, property grid, and selected-object indicators.
            If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
                ' The whole list is invalidated because a bulk action can change any row.
                OMRLIST_ListViewDesignerObjects.Invalidate()
            End If
            If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then
                ' The grid may be showing IsVisible or IsLocked of a changed object.
                OMRLIST_PropertyGrid.Refresh()
            End If
            ' Indicators are refreshed for whatever is selected now, which need not be one of the
            ' changed rows.
            OMRLIST_UpdateSelectedObjectStateIndicators(OMRLIST_GetCurrentSelectedObjectId())
            If UserControlomrPageDesigner1 IsNot Nothing Then
                ' Any caption containing "Visibility", in any case, gives the visibility wording;
                ' every other caption is recorded as a lock change.
                Dim undoDescription As String = If(errorCaption.IndexOf("Visibility", StringComparison.OrdinalIgnoreCase) >= 0, "Change layer visibility", "Change layer lock state")
                UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(undoDescription)
            End If
        End If
    End Sub

    Private Sub OMRLIST_ListView_MouseUp(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then Return

        'When a synchronized designer multi-selection gesture reached this list while it was still settling, apply that
        'latest designer selection as soon as the selected rows exist. This repair also runs when all icons are already
        'marked, because that case has no state change to report.
        If OMRLIST_PendingMultiSelectionMouseApply Then
            ' This runs before the column check and hit test, so a pending selection is applied
            ' even when the click lands on no row or outside the icon columns.
            OMRLIST_SchedulePendingMultiSelectionMouseGesture()
        End If

        ' Without both columns the hit ranges below cannot be worked out, so nothing is toggled.
        If OMRLIST_ColumnVisible Is Nothing OrElse OMRLIST_ColumnLocked Is Nothing Then Return
        'Column order may move later, but the current fixed layer layout expects visibility as column 0 and lock as column 1.
        Dim listViewItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(e.X, e.Y)
        If listViewItem Is Nothing Then Return
        Dim objectId As String = TryCast(listViewItem.Tag, String)
        If String.IsNullOrWhiteSpace(objectId) Then Return
        'In the OMR layer list/listview there are 2 icons
        '- Visible and hidden object
        '- Locked and unlocked object
        'When clicking on them, the status is changed and saved both on the graphical component AND in the layer list panel
        Dim columnVisibilityWidth As Integer = Math.Max(0, OMRLIST_ColumnVisible.Width)
        ' The ranges are cumulative. With widths 24 and 24, x 0 to 23 toggles visibility, x 24 to
        ' 47 toggles the lock, and x 48 or more does nothing. Negative widths are clamped to 0,
        ' which gives an empty range.
        Dim columnLockWidth As Integer = columnVisibilityWidth + Math.Max(0, OMRLIST_ColumnLocked.Width)
        Dim stateChanged As Boolean = False  'Used to know that the object is in the right canvas state
        Dim invalidCaption As String = "Invalid Layer State"
        If e.X >= 0 AndAlso e.X < columnVisibilityWidth Then
            stateChanged = OMRLIST_ToggleObjectVisibility(objectId)
            If stateChanged AndAlso listViewItem.SubItems.Count > 0 Then
                ' The text is read back after the toggle so the row shows the stored state instead
                ' of a guess.
                listViewItem.SubItems(0).Text = If(OMRLIST_GetObjectVisibility(objectId), OMRLIST_StateVisible, OMRLIST_StateHidden)
            End If
            invalidCaption = "Invalid Visibility State"
        ElseIf e.X >= columnVisibilityWidth AndAlso e.X < columnLockWidth Then
            stateChanged = OMRLIST_ToggleObjectLock(objectId)
            If stateChanged AndAlso listViewItem.SubItems.Count > 1 Then
                listViewItem.SubItems(1).Text = If(OMRLIST_GetObjectLockState(objectId), OMRLIST_StateLocked, OMRLIST_StateUnlocked)
            End If
            invalidCaption = "Invalid Lock State"
        Else
            ' Clicks to the right of both icon columns change nothing and record no undo entry.
            Return
        End If

        ' An id with no matching layout object leaves the panel, property grid and undo history
        ' untouched.
        If Not stateChanged Then Return

        OMRLIST_UpdateBulkActionButtonsVisual()
        ' Only the clicked row's bounds are repainted; the bulk handlers invalidate the whole
        ' list.
        OMRLIST_ListViewDesignerObjects.Invalidate(listViewItem.Bounds)
        If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then
            OMRLIST_PropertyGrid.Refresh()
        End If
        OMRLIST_UpdateSelectedObjectStateIndicators(OMRLIST_GetCurrentSelectedObjectId())
        If UserControlomrPageDesigner1 IsNot Nothing Then
            ' The undo wording is chosen by the same "Visibility" test used for bulk changes, but
            ' with object-level text.
            Dim undoDescription As String = If(invalidCaption.IndexOf("Visibility", StringComparison.OrdinalIgnoreCase) >= 0, "Change object visibility", "Change object lock state")
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange(undoDescription)
        End If
    End Sub

    ''' <summary>
    ''' Types are searched in a fixed order (line, frame, shape, bubble grid, text, image, machine
    ''' code, registration mark), and only the first match is changed. The getters use the same
    ''' order, so they read the object that was toggled.
    ''' </summary>
    Private Function OMRLIST_ToggleObjectVisibility(objectId As String) As Boolean
        'Object is line?
        Dim omrLineLayoutItem As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If omrLineLayoutItem IsNot Nothing Then
            omrLineLayoutItem.IsVisible = Not omrLineLayoutItem.IsVisible
            Return True
        End If
        'Object is frame?
        Dim omrFrameLayoutItem As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If omrFrameLayoutItem IsNot Nothing Then
            omrFrameLayoutItem.IsVisible = Not omrFrameLayoutItem.IsVisible
            Return True
        End If
        'Object is shape?
        Dim omrShapeLayoutItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If omrShapeLayoutItem IsNot Nothing Then
            omrShapeLayoutItem.IsVisible = Not omrShapeLayoutItem.IsVisible
            Return True
        End If
        'Object is bubblegrid?
        Dim omrBubbleGridLayoutItem As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If omrBubbleGridLayoutItem IsNot Nothing Then
            omrBubbleGridLayoutItem.IsVisible = Not omrBubbleGridLayoutItem.IsVisible
            Return True
        End If
        'Object is text?
        Dim omrTextLayoutItem As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If omrTextLayoutItem IsNot Nothing Then
            omrTextLayoutItem.IsVisible = Not omrTextLayoutItem.IsVisible
            Return True
        End If
        'Object is image?
        Dim omrImageLayoutItem As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If omrImageLayoutItem IsNot Nothing Then
            omrImageLayoutItem.IsVisible = Not omrImageLayoutItem.IsVisible
            Return True
        End If
        'Object is machine code?
        Dim omrMachineCodeLayoutItem As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If omrMachineCodeLayoutItem IsNot Nothing Then
            omrMachineCodeLayoutItem.IsVisible = Not omrMachineCodeLayoutItem.IsVisible
            Return True
        End If
        'Object is registration mark?
        Dim omrRegistrationMarkLayoutItem As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If omrRegistrationMarkLayoutItem IsNot Nothing Then
            omrRegistrationMarkLayoutItem.IsVisible = Not omrRegistrationMarkLayoutItem.IsVisible
            Return True
        End If

        ' No type matched the id, so nothing was changed.
        Return False
    End Function

    Private Function OMRLIST_GetObjectVisibility(objectId As String) As Boolean
        'Object is line?
        Dim omrLineLayoutItem As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If omrLineLayoutItem IsNot Nothing Then
            Return omrLineLayoutItem.IsVisible
        End If
        'Object is frame?
        Dim omrFrameLayoutItem As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If omrFrameLayoutItem IsNot Nothing Then
            Return omrFrameLayoutItem.IsVisible
        End If
        'Object is shape?
        Dim omrShapeLayoutItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If omrShapeLayoutItem IsNot Nothing Then
            Return omrShapeLayoutItem.IsVisible
        End If
        'Object is bubblegrid?
        Dim omrBubbleGridLayoutItem As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If omrBubbleGridLayoutItem IsNot Nothing Then
            Return omrBubbleGridLayoutItem.IsVisible
        End If
        'Object is text?
        Dim omrTextLayoutItem As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If omrTextLayoutItem IsNot Nothing Then
            Return omrTextLayoutItem.IsVisible
        End If
        'Object is image?
        Dim omrImageLayoutItem As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If omrImageLayoutItem IsNot Nothing Then
            Return omrImageLayoutItem.IsVisible
        End If
        'Object is machine code?
        Dim omrMachineCodeLayoutItem As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If omrMachineCodeLayoutItem IsNot Nothing Then
            Return omrMachineCodeLayoutItem.IsVisible
        End If
        'Object is registration mark?
        Dim omrRegistrationMarkLayoutItem As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If omrRegistrationMarkLayoutItem IsNot Nothing Then
            Return omrRegistrationMarkLayoutItem.IsVisible
        End If

        ' An unknown id reads as hidden.
        Return False
    End Function

    ''' <summary>
    ''' Uses the same type order as the visibility toggle, so the lock getter reads the same object.
    ''' </summary>
    Private Function OMRLIST_ToggleObjectLock(objectId As String) As Boolean
        'Case line
        Dim omrLineLayoutItem As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If omrLineLayoutItem IsNot Nothing Then
            omrLineLayoutItem.IsLocked = Not omrLineLayoutItem.IsLocked
            Return True
        End If
        'Case frame
        Dim omrFrameLayoutItem As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If omrFrameLayoutItem IsNot Nothing Then
            omrFrameLayoutItem.IsLocked = Not omrFrameLayoutItem.IsLocked
            Return True
        End If
        'Case shape
        Dim omrShapeLayoutItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If omrShapeLayoutItem IsNot Nothing Then
            omrShapeLayoutItem.IsLocked = Not omrShapeLayoutItem.IsLocked
            Return True
        End If
        'Case bubblegrid
        Dim omrBubbleGridLayoutItem As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If omrBubbleGridLayoutItem IsNot Nothing Then
            omrBubbleGridLayoutItem.IsLocked = Not omrBubbleGridLayoutItem.IsLocked
            Return True
        End If
        'Case text
        Dim omrTextLayoutItem As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If omrTextLayoutItem IsNot Nothing Then
            omrTextLayoutItem.IsLocked = Not omrTextLayoutItem.IsLocked
            Return True
        End If
        'Case image
        Dim omrImageLayoutItem As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If omrImageLayoutItem IsNot Nothing Then
            omrImageLayoutItem.IsLocked = Not omrImageLayoutItem.IsLocked
            Return True
        End If
        'Case machine code
        Dim omrMachineCodeLayoutItem As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If omrMachineCodeLayoutItem IsNot Nothing Then
            omrMachineCodeLayoutItem.IsLocked = Not omrMachineCodeLayoutItem.IsLocked
            Return True
        End If
        'Case registration mark
        Dim omrRegistrationMarkLayoutItem As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If omrRegistrationMarkLayoutItem IsNot Nothing Then
            omrRegistrationMarkLayoutItem.IsLocked = Not omrRegistrationMarkLayoutItem.IsLocked
            Return True
        End If
        'In case of no locked state change, returns false
        Return False
    End Function

    Private Function OMRLIST_GetObjectLockState(objectId As String) As Boolean
        'Object is line?
        Dim omrLineLayoutItem As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If omrLineLayoutItem IsNot Nothing Then
            Return omrLineLayoutItem.IsLocked
        End If
        'Object is frame?
        Dim omrFrameLayoutItem As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If omrFrameLayoutItem IsNot Nothing Then
            Return omrFrameLayoutItem.IsLocked
        End If
        'Object is shape?
        Dim omrShapeLayoutItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If omrShapeLayoutItem IsNot Nothing Then
            Return omrShapeLayoutItem.IsLocked
        End If
        'Object is bubblegrid?
        Dim omrBubbleGridLayoutItem As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If omrBubbleGridLayoutItem IsNot Nothing Then
            Return omrBubbleGridLayoutItem.IsLocked
        End If
        'Object is text?
        Dim omrTextLayoutItem As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If omrTextLayoutItem IsNot Nothing Then
            Return omrTextLayoutItem.IsLocked
        End If
        'Object is image?
        Dim omrImageLayoutItem As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If omrImageLayoutItem IsNot Nothing Then
            Return omrImageLayoutItem.IsLocked
        End If
        'Object is machine code?
        Dim omrMachineCodeLayoutItem As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If omrMachineCodeLayoutItem IsNot Nothing Then
            Return omrMachineCodeLayoutItem.IsLocked
        End If
        'Object is registration mark?
        Dim omrRegistrationMarkLayoutItem As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If omrRegistrationMarkLayoutItem IsNot Nothing Then
            Return omrRegistrationMarkLayoutItem.IsLocked
        End If

        Return False
    End Function

    Private Sub OMRLIST_RefreshLayers()
        ' The hierarchy view does its own refresh when it is active; otherwise the flat list is
        ' rebuilt.
        If OMRHIER_Installed Then
            OMRHIER_RefreshAllLayers()
        Else
            OMRLIST_RefreshFlatLayersCore()
            'Don't add new code here, add it in OMRLIST_RefreshFlatLayersCore
        End If
    End Sub

    'OMR LAYERS LIST - On move all mouse items, hide, show, lock or unlock items in the listview if triggered
#End Region

End Class
