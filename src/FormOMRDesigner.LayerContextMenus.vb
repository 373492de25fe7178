' Builds and handles the layer list's right-click menu and its two drop-down menus that lock,
' unlock, hide or show objects by type. The per-object menu is created once, refilled with a lock
' item and a visibility item each time it is populated, and emptied again when it closes. Its
' items carry the clicked object id in Tag, and their handlers pass that id to the selection-wide
' toggles. The bulk menus are rebuilt on every Opening event with one item per object type found
' in the list view, classified from each row's type column. Their click handlers walk the list
' view rows, toggle only the objects not yet in the target state, then update that row's state
' column and refresh the bulk buttons.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.Data.Sqlite
Imports ZXing
Imports ZXing.Common

Partial Public Class FormOMRDesigner
    Inherits Form

#Region "Layers list object context menu"

    ''' <summary>
    ''' Creates the menu only when it is missing or disposed. The Closed handler is attached only at
    ''' creation, so calling this repeatedly does not stack duplicate handlers.
    ''' </summary>
    Private Sub OMRLIST_EnsureObjectContextMenu()

        ' A disposed menu cannot be shown again, so it is replaced rather than reused.
        If OMRLIST_ObjectContextMenu Is Nothing OrElse OMRLIST_ObjectContextMenu.IsDisposed Then

            OMRLIST_ObjectContextMenu = New ContextMenuStrip With {
                .Name = "ContextMenuCanvasObjectActions",
                .ShowImageMargin = True,
                .ShowCheckMargin = False
            }
            ' Closing empties the menu, so every showing must be preceded by
            ' OMRLIST_PopulateObjectContextMenu.
            AddHandler OMRLIST_ObjectContextMenu.Closed, AddressOf OMRLIST_ObjectContextMenu_Closed

        End If

    End Sub

    ''' <summary>
    ''' Reads the object id and type stored in OMRLIST_ObjectContextMenuObjectId and
    ''' OMRLIST_ObjectContextMenuObjectType, so those must be set before this runs. A blank or
    ''' missing id leaves the menu with no items.
    ''' </summary>
    Private Sub OMRLIST_PopulateObjectContextMenu()

        If OMRLIST_ObjectContextMenu Is Nothing Then
            Return
        End If

        ' Runs before Items.Clear so it still reaches the items from the previous showing; after
        ' clearing they are no longer reachable through the menu.
        OMRLIST_DisposeBulkTypeMenuItemImages(OMRLIST_ObjectContextMenu)
        OMRLIST_ObjectContextMenu.Items.Clear()

        ' A Nothing id becomes an empty string, and surrounding spaces are removed before the
        ' emptiness test.
        Dim vObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim
        If vObjectId.Length = 0 Then
            Return
        End If

        ' The type key picks the base icon, and the lock or visibility state icon is combined with
        ' it below.
        Dim vTypeKey As String =
            OMRLIST_GetContextObjectTypeKey(vObjectId, OMRLIST_ObjectContextMenuObjectType)
        Dim vTypeImage As Image = OMRLIST_GetBulkTypeImage(vTypeKey)

        ' Every right-click action covers all currently selected objects. The shown
        ' state is reversed only when the whole selection already agrees.
        Dim vSelectionIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(vObjectId)
        ' The count decides between singular and plural wording. For example, three selected
        ' objects that are all locked give "Unlock 3 Objects", while one unlocked object gives
        ' "Lock Object".
        Dim vSelectedObjectCount As Integer = vSelectionIds.Count
        Dim vAllSelectedObjectsLocked As Boolean = OMRLIST_AreAllActionSelectionLocked(vObjectId)
        Dim vAllSelectedObjectsHidden As Boolean = OMRLIST_AreAllActionSelectionHidden(vObjectId)

        ' Four wordings are possible: count above one or not, crossed with whether the whole
        ' selection is locked. The count is inserted with the invariant culture.
        Dim vLockMenuText As String = If(vSelectedObjectCount > 1,
            If(vAllSelectedObjectsLocked,
                String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.UnlockMultiple", "Unlock {0} Objects"), vSelectedObjectCount),
                String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.LockMultiple", "Lock {0} Objects"), vSelectedObjectCount)),
            If(vAllSelectedObjectsLocked,
                OMRLanguageBridge.T("ObjectContextMenu.UnlockObject", "Unlock Object"),
                OMRLanguageBridge.T("ObjectContextMenu.LockObject", "Lock Object")))

        ' Same scheme as the lock text, keyed on whether every selected object is hidden; a mixed
        ' selection offers Hide.
        Dim vVisibilityMenuText As String = If(vSelectedObjectCount > 1,
            If(vAllSelectedObjectsHidden,
                String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.ShowMultiple", "Show {0} Objects"), vSelectedObjectCount),
                String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.HideMultiple", "Hide {0} Objects"), vSelectedObjectCount)),
            If(vAllSelectedObjectsHidden,
                OMRLanguageBridge.T("ObjectContextMenu.ShowObject", "Show Object"),
                OMRLanguageBridge.T("ObjectContextMenu.HideObject", "Hide Object")))

        ' Tag carries the object id for the click handlers.
        Dim vLockObjectMenuItem As New ToolStripMenuItem() With {
            .Text = vLockMenuText,
            .Tag = vObjectId,
            .Image = OMRLIST_CreateBulkTypeStateImage(
                vTypeImage,
                If(vAllSelectedObjectsLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked)),
            .ImageScaling = ToolStripItemImageScaling.None,
            .ToolTipText = If(vSelectedObjectCount > 1,
                If(vAllSelectedObjectsLocked,
                    OMRLanguageBridge.T("ObjectContextMenu.UnlockSelectedTip", "Unlock all selected objects"),
                    OMRLanguageBridge.T("ObjectContextMenu.LockSelectedTip", "Lock all selected objects")),
                If(vAllSelectedObjectsLocked,
                    OMRLanguageBridge.T("ObjectContextMenu.UnlockOneTip", "Unlock only this object"),
                    OMRLanguageBridge.T("ObjectContextMenu.LockOneTip", "Lock only this object")))
        }
        AddHandler vLockObjectMenuItem.Click, AddressOf OMRLIST_ObjectLockMenuItem_Click

        Dim vVisibilityObjectMenuItem As New ToolStripMenuItem() With {
            .Text = vVisibilityMenuText,
            .Tag = vObjectId,
            .Image = OMRLIST_CreateBulkTypeStateImage(
                vTypeImage,
                If(vAllSelectedObjectsHidden, OMRLIST_ImageHidden, OMRLIST_ImageVisible)),
            .ImageScaling = ToolStripItemImageScaling.None,
            .ToolTipText = If(vSelectedObjectCount > 1,
                If(vAllSelectedObjectsHidden,
                    OMRLanguageBridge.T("ObjectContextMenu.ShowSelectedTip", "Show all selected objects"),
                    OMRLanguageBridge.T("ObjectContextMenu.HideSelectedTip", "Hide all selected objects")),
                If(vAllSelectedObjectsHidden,
                    OMRLanguageBridge.T("ObjectContextMenu.ShowOneTip", "Show only this object"),
                    OMRLanguageBridge.T("ObjectContextMenu.HideOneTip", "Hide only this object")))
        }
        AddHandler vVisibilityObjectMenuItem.Click, AddressOf OMRLIST_ObjectVisibilityMenuItem_Click

        ' The lock item is always added first and the visibility item second.
        OMRLIST_ObjectContextMenu.Items.Add(vLockObjectMenuItem)
        OMRLIST_ObjectContextMenu.Items.Add(vVisibilityObjectMenuItem)

    End Sub

    ''' <summary>
    ''' Ignores clicks from anything other than a menu item whose Tag holds a non-blank string id.
    ''' </summary>
    Private Sub OMRLIST_ObjectLockMenuItem_Click(sender As Object, e As EventArgs)

        Dim vMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If vMenuItem Is Nothing Then
            Return
        End If

        Dim vObjectId As String = TryCast(vMenuItem.Tag, String)
        If String.IsNullOrWhiteSpace(vObjectId) Then
            Return
        End If

        ' The id is the right-clicked object; the toggle applies to the whole action selection
        ' derived from it.
        OMRLIST_ToggleActionSelectionLock(vObjectId)

    End Sub

    Private Sub OMRLIST_ObjectVisibilityMenuItem_Click(sender As Object, e As EventArgs)

        Dim vMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If vMenuItem Is Nothing Then
            Return
        End If

        Dim vObjectId As String = TryCast(vMenuItem.Tag, String)
        If String.IsNullOrWhiteSpace(vObjectId) Then
            Return
        End If

        ' As with locking, the clicked id anchors a toggle over the full action selection.
        OMRLIST_ToggleActionSelectionVisibility(vObjectId)

    End Sub

    ''' <summary>
    ''' Maps an object id and a free-text type name to one of the bulk type keys. An id with the
    ''' bubble highlight technical prefix is always classed as pink correction, whatever its type
    ''' name.
    ''' </summary>
    Private Shared Function OMRLIST_GetContextObjectTypeKey(objectId As String, objectType As String) As String

        ' The prefix test is case-insensitive and is skipped for blank ids.
        If Not String.IsNullOrWhiteSpace(objectId) AndAlso
           objectId.StartsWith(BubbleHighlightTechnicalIdPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_TypePinkCorrection
        End If

        ' The type is trimmed and lower-cased before matching, so the constant cases only match
        ' when the constants themselves are lower case.
        Select Case If(objectType, String.Empty).Trim.ToLowerInvariant
            Case OMRLIST_TypeFrame : Return OMRLIST_TypeFrame
            Case OMRLIST_TypeShape : Return OMRLIST_TypeShape
            Case "bubble grid" : Return OMRLIST_TypeBubbleGrid
            Case OMRLIST_TypeText : Return OMRLIST_TypeText
            Case OMRLIST_TypeLine : Return OMRLIST_TypeLine
            ' Two spellings fold into the barcode key.
            Case "machine code", OMRLIST_TypeBarcode : Return OMRLIST_TypeBarcode
            Case OMRLIST_TypeImage : Return OMRLIST_TypeImage
            Case "registration mark" : Return OMRLIST_TypeRegistrationMark
            Case "pink correction" : Return OMRLIST_TypePinkCorrection
            ' Unknown types are returned as passed in, without trimming or lower-casing.
            Case Else : Return objectType
        End Select

    End Function

    ''' <summary>
    ''' Empties the menu after every close, so nothing from one showing is carried into the next.
    ''' </summary>
    Private Sub OMRLIST_ObjectContextMenu_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs)

        If OMRLIST_ObjectContextMenu IsNot Nothing Then
            OMRLIST_DisposeBulkTypeMenuItemImages(OMRLIST_ObjectContextMenu)
            OMRLIST_ObjectContextMenu.Items.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Besides disposing the menu, clears the stored object id and type so a later populate cannot
    ''' act on a stale object.
    ''' </summary>
    Private Sub OMRLIST_DisposeObjectContextMenu()

        If OMRLIST_ObjectContextMenu IsNot Nothing Then
            OMRLIST_DisposeBulkTypeMenuItemImages(OMRLIST_ObjectContextMenu)
            OMRLIST_ObjectContextMenu.Dispose()
            OMRLIST_ObjectContextMenu = Nothing
            OMRLIST_ObjectContextMenuObjectId = String.Empty
            OMRLIST_ObjectContextMenuObjectType = String.Empty
        End If

    End Sub

#End Region

#Region "Layers list bulk action menus"

    ' The bulk actions live in drop-down menus that are filled each time they open.
    Private Sub OMRLIST_LockByTypeMenu_Opening(sender As Object, e As CancelEventArgs)

        ' Only a ContextMenuStrip sender is filled; True selects lock mode.
        Dim vMenu As ContextMenuStrip = TryCast(sender, ContextMenuStrip)
        If vMenu IsNot Nothing Then
            OMRLIST_PopulateBulkTypeMenu(vMenu, True)
        End If

    End Sub

    Private Sub OMRLIST_VisibilityByTypeMenu_Opening(sender As Object, e As CancelEventArgs)

        Dim vMenu As ContextMenuStrip = TryCast(sender, ContextMenuStrip)
        If vMenu IsNot Nothing Then
            OMRLIST_PopulateBulkTypeMenu(vMenu, False)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the menu from scratch. Each item's Tag holds its type key, and its icon and tooltip
    ''' show whether every object of that type is already in the lock state (lock mode) or hidden
    ''' state (visibility mode).
    ''' </summary>
    Private Sub OMRLIST_PopulateBulkTypeMenu(menuValue As ContextMenuStrip, useLockState As Boolean)

        If menuValue Is Nothing Then
            Return
        End If

        ' Old items are handed to the image cleanup before being removed, as in the per-object
        ' menu.
        OMRLIST_DisposeBulkTypeMenuItemImages(menuValue)
        menuValue.Items.Clear()

        ' This fixed array sets the order of the menu items.
        Dim vTypeKeys As String() = New String() {
            OMRLIST_TypeFrame,
            OMRLIST_TypeShape,
            OMRLIST_TypeBubbleGrid,
            OMRLIST_TypeText,
            OMRLIST_TypeLine,
            OMRLIST_TypeBarcode,
            OMRLIST_TypeImage,
            OMRLIST_TypeRegistrationMark,
            OMRLIST_TypePinkCorrection
        }

        For Each vTypeKey As String In vTypeKeys

            ' Types with no rows in the list view get no menu item.
            If OMRLIST_CountLayerItemsOfType(vTypeKey) <= 0 Then
                Continue For
            End If

            ' True only when at least one row of the type exists and all such rows are locked, or
            ' hidden, depending on the mode.
            Dim vAllMatchingObjectsHaveState As Boolean
            Dim vStateImage As Image
            If useLockState Then
                vAllMatchingObjectsHaveState = OMRLIST_AreAllLayerItemsOfTypeLocked(vTypeKey)
                vStateImage = If(vAllMatchingObjectsHaveState,
                                 OMRLIST_ImageLocked,
                                 OMRLIST_ImageUnlocked)
            Else
                vAllMatchingObjectsHaveState = OMRLIST_AreAllLayerItemsOfTypeHidden(vTypeKey)
                vStateImage = If(vAllMatchingObjectsHaveState,
                                 OMRLIST_ImageHidden,
                                 OMRLIST_ImageVisible)
            End If

            Dim vTypeImage As Image = OMRLIST_GetBulkTypeImage(vTypeKey)
            ' ImageScaling None keeps the combined icon at its built size.
            Dim vTypeMenuItem As New ToolStripMenuItem() With {
                .Text = OMRLIST_GetBulkTypeDisplayName(vTypeKey),
                .Tag = vTypeKey,
                .Image = OMRLIST_CreateBulkTypeStateImage(vTypeImage, vStateImage),
                .ImageScaling = ToolStripItemImageScaling.None
            }

            If useLockState Then
                vTypeMenuItem.ToolTipText = If(vAllMatchingObjectsHaveState,
                    "Unlock all objects of this type",
                    "Lock all objects of this type")
                AddHandler vTypeMenuItem.Click, AddressOf OMRLIST_LockTypeMenuItem_Click
            Else
                vTypeMenuItem.ToolTipText = If(vAllMatchingObjectsHaveState,
                    "Show all objects of this type",
                    "Hide all objects of this type")
                AddHandler vTypeMenuItem.Click, AddressOf OMRLIST_VisibilityTypeMenuItem_Click
            End If
            menuValue.Items.Add(vTypeMenuItem)

        Next

        ' When the list view has no rows of any listed type, a disabled placeholder is shown so
        ' the drop-down is never empty.
        If menuValue.Items.Count = 0 Then
            menuValue.Items.Add(New ToolStripMenuItem("No objects") With {
                .Enabled = False
            })
        End If

    End Sub

    ''' <summary>
    ''' Locks every object of the clicked type unless all of them are already locked, in which case
    ''' it unlocks them all. For example, with three frames and one unlocked, the target is locked
    ''' and only that one frame is toggled.
    ''' </summary>
    Private Sub OMRLIST_LockTypeMenuItem_Click(sender As Object, e As EventArgs)

        Dim vMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If vMenuItem Is Nothing Then
            Return
        End If

        Dim vTypeKey As String = TryCast(vMenuItem.Tag, String)
        If String.IsNullOrWhiteSpace(vTypeKey) Then
            Return
        End If

        ' The target is fixed before the loop, so objects toggled during the loop do not change
        ' it.
        Dim vTargetLockedState As Boolean = Not OMRLIST_AreAllLayerItemsOfTypeLocked(vTypeKey)
        Dim vLockChanged As Boolean = False

        ' Without a live list view there are no rows to act on.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return
        End If

        ' BeginUpdate with EndUpdate in Finally batches the repaint and restores painting even if
        ' a toggle throws.
        OMRLIST_ListViewDesignerObjects.BeginUpdate()
        Try

            For Each vLayerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items

                If Not OMRLIST_IsLayerItemOfBulkType(vLayerItem, vTypeKey) Then
                    Continue For
                End If

                Dim vObjectId As String = TryCast(vLayerItem.Tag, String)
                If String.IsNullOrWhiteSpace(vObjectId) Then
                    Continue For
                End If

                ' Objects already in the target state are skipped, because the only tool available
                ' is a toggle.
                If OMRLIST_GetObjectLockState(vObjectId) = vTargetLockedState Then
                    Continue For
                End If

                ' The row's lock column, the second subitem, is rewritten only when the toggle
                ' reports success and that column exists.
                If OMRLIST_ToggleObjectLock(vObjectId) Then
                    vLockChanged = True
                    If vLayerItem.SubItems.Count > 1 Then
                        vLayerItem.SubItems(1).Text =
                            If(vTargetLockedState, OMRLIST_StateLocked, OMRLIST_StateUnlocked)
                    End If
                End If

            Next

        Finally
            OMRLIST_ListViewDesignerObjects.EndUpdate()
        End Try

        ' Runs after EndUpdate, whether or not anything changed; the changed flag is passed to the
        ' commit step.
        OMRLIST_UpdateBulkActionButtonsVisual()
        OMRLIST_CommitBulkLayerStateChange(vLockChanged, "Invalid Lock State")

    End Sub

    ''' <summary>
    ''' Makes every object of the type visible when all are hidden, and otherwise hides them all.
    ''' </summary>
    Private Sub OMRLIST_VisibilityTypeMenuItem_Click(sender As Object, e As EventArgs)

        Dim vMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If vMenuItem Is Nothing Then
            Return
        End If

        Dim vTypeKey As String = TryCast(vMenuItem.Tag, String)
        If String.IsNullOrWhiteSpace(vTypeKey) Then
            Return
        End If

        ' Compared with OMRLIST_GetObjectVisibility below, where True means visible. When all are
        ' hidden this is True, so only objects whose visibility is False are toggled and their
        ' column is set to visible. Otherwise it is False, so visible objects are toggled and
        ' marked hidden.
        Dim vTargetHiddenState As Boolean = OMRLIST_AreAllLayerItemsOfTypeHidden(vTypeKey)
        Dim vVisibilityChanged As Boolean = False

        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return
        End If

        OMRLIST_ListViewDesignerObjects.BeginUpdate()
        Try

            For Each vLayerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items

                If Not OMRLIST_IsLayerItemOfBulkType(vLayerItem, vTypeKey) Then
                    Continue For
                End If

                Dim vObjectId As String = TryCast(vLayerItem.Tag, String)
                If String.IsNullOrWhiteSpace(vObjectId) Then
                    Continue For
                End If

                ' Objects whose visibility already equals the target are left alone.
                If OMRLIST_GetObjectVisibility(vObjectId) = vTargetHiddenState Then
                    Continue For
                End If

                If OMRLIST_ToggleObjectVisibility(vObjectId) Then
                    vVisibilityChanged = True
                    ' SubItems(0) is the row's own first column, which holds the visibility state
                    ' text.
                    If vLayerItem.SubItems.Count > 0 Then
                        vLayerItem.SubItems(0).Text =
                            If(vTargetHiddenState, OMRLIST_StateVisible, OMRLIST_StateHidden)
                    End If
                End If

            Next

        Finally
            OMRLIST_ListViewDesignerObjects.EndUpdate()
        End Try

        OMRLIST_UpdateBulkActionButtonsVisual()
        OMRLIST_CommitBulkLayerStateChange(vVisibilityChanged, "Invalid Visibility State")

    End Sub

    ''' <summary>
    ''' Counts rows classified as the given type; returns 0 when the list view is missing or
    ''' disposed.
    ''' </summary>
    Private Function OMRLIST_CountLayerItemsOfType(typeKey As String) As Integer

        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return 0
        End If

        Dim vMatchingItemCount As Integer = 0
        For Each vLayerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            If OMRLIST_IsLayerItemOfBulkType(vLayerItem, typeKey) Then
                vMatchingItemCount += 1
            End If
        Next

        Return vMatchingItemCount

    End Function

    ''' <summary>
    ''' Rows with a blank id are ignored. With no counted rows the result is False, which makes a
    ''' later click lock the objects.
    ''' </summary>
    Private Function OMRLIST_AreAllLayerItemsOfTypeLocked(typeKey As String) As Boolean

        Dim vHasMatchingItem As Boolean = False

        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return False
        End If

        For Each vLayerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items

            If Not OMRLIST_IsLayerItemOfBulkType(vLayerItem, typeKey) Then
                Continue For
            End If

            Dim vObjectId As String = TryCast(vLayerItem.Tag, String)
            If String.IsNullOrWhiteSpace(vObjectId) Then
                Continue For
            End If

            ' Stops at the first unlocked object, so the whole list is read only when every
            ' matching object is locked.
            vHasMatchingItem = True
            If Not OMRLIST_GetObjectLockState(vObjectId) Then
                Return False
            End If

        Next

        ' Distinguishes "no matching objects" (False) from "all locked" (True).
        Return vHasMatchingItem

    End Function

    ''' <summary>
    ''' Hidden means OMRLIST_GetObjectVisibility returns False. As with locking, no matching rows
    ''' yields False.
    ''' </summary>
    Private Function OMRLIST_AreAllLayerItemsOfTypeHidden(typeKey As String) As Boolean

        Dim vHasMatchingItem As Boolean = False

        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return False
        End If

        For Each vLayerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items

            If Not OMRLIST_IsLayerItemOfBulkType(vLayerItem, typeKey) Then
                Continue For
            End If

            Dim vObjectId As String = TryCast(vLayerItem.Tag, String)
            If String.IsNullOrWhiteSpace(vObjectId) Then
                Continue For
            End If

            vHasMatchingItem = True
            ' The first visible object ends the scan with False.
            If OMRLIST_GetObjectVisibility(vObjectId) Then
                Return False
            End If

        Next

        Return vHasMatchingItem

    End Function

    ''' <summary>
    ''' Reads the type from the fourth column and the name from the third. Rows with fewer than four
    ''' columns get an empty key and so match no bulk type.
    ''' </summary>
    Private Function OMRLIST_GetLayerItemBulkTypeKey(layerItem As ListViewItem) As String

        ' Nothing and short rows are handled here, so later index access is in range.
        If layerItem Is Nothing OrElse layerItem.SubItems.Count < 4 Then
            Return String.Empty
        End If

        Dim vTypeKey As String = If(layerItem.SubItems(3).Text, String.Empty).Trim
        ' A row already labelled pink correction keeps that key whatever its letter case.
        If String.Equals(vTypeKey, OMRLIST_TypePinkCorrection, StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_TypePinkCorrection
        End If
        ' Shape rows are reclassified as pink correction when any of three tests holds: the shape
        ' found by id is a pink correction shape, the id has the technical prefix, or the visible
        ' name has the visible prefix.
        If String.Equals(vTypeKey, OMRLIST_TypeShape, StringComparison.OrdinalIgnoreCase) Then
            Dim vObjectId As String = TryCast(layerItem.Tag, String)
            Dim vShapeItem As OMRShapeLayoutItem = OMRLIST_FindShapeById(vObjectId)
            If vShapeItem IsNot Nothing AndAlso OMRDesignHierarchy.IsPinkCorrectionShape(vShapeItem) Then
                Return OMRLIST_TypePinkCorrection
            End If
            ' A Nothing name becomes an empty string so the prefix test below cannot fail on it.
            Dim vObjectName As String = If(layerItem.SubItems(2).Text, String.Empty)
            Dim vIsPinkCorrectionByTechnicalId As Boolean =
                Not String.IsNullOrWhiteSpace(vObjectId) AndAlso
                vObjectId.StartsWith(BubbleHighlightTechnicalIdPrefix, StringComparison.OrdinalIgnoreCase)
            Dim vIsPinkCorrectionByVisibleName As Boolean =
                Not String.IsNullOrWhiteSpace(vObjectName) AndAlso
                vObjectName.StartsWith(BubbleHighlightVisibleNamePrefix, StringComparison.OrdinalIgnoreCase)
            ' Either prefix alone is enough to reclassify the shape.
            If vIsPinkCorrectionByTechnicalId OrElse
               vIsPinkCorrectionByVisibleName Then
                Return OMRLIST_TypePinkCorrection
            End If
        End If

        ' Other types are returned trimmed but with their original letter case; the comparison in
        ' OMRLIST_IsLayerItemOfBulkType ignores case.
        Return vTypeKey

    End Function

    ''' <summary>
    ''' A Nothing type key is compared as an empty string, which only matches rows that produced an
    ''' empty key.
    ''' </summary>
    Private Function OMRLIST_IsLayerItemOfBulkType(layerItem As ListViewItem, typeKey As String) As Boolean

        Return String.Equals(OMRLIST_GetLayerItemBulkTypeKey(layerItem),
                             If(typeKey, String.Empty),
                             StringComparison.OrdinalIgnoreCase)

    End Function

    ''' <summary>
    ''' Returns localized names through OMRLanguageBridge.T with English fallbacks, matching on the
    ''' trimmed lower-case key.
    ''' </summary>
    Private Shared Function OMRLIST_GetBulkTypeDisplayName(typeKey As String) As String

        Select Case If(typeKey, String.Empty).Trim.ToLowerInvariant
            Case OMRLIST_TypeFrame : Return OMRLanguageBridge.T("LayerTypes.Frame", "Frame")
            Case OMRLIST_TypeShape : Return OMRLanguageBridge.T("LayerTypes.Shape", "Shape")
            Case OMRLIST_TypeBubbleGrid : Return OMRLanguageBridge.T("LayerTypes.BubbleGrid", "Bubble Grid")
            Case OMRLIST_TypeText : Return OMRLanguageBridge.T("LayerTypes.Text", "Text")
            Case OMRLIST_TypeLine : Return OMRLanguageBridge.T("LayerTypes.Line", "Line")
            Case OMRLIST_TypeBarcode : Return OMRLanguageBridge.T("LayerTypes.Barcode", "Barcode")
            Case OMRLIST_TypeImage : Return OMRLanguageBridge.T("LayerTypes.Image", "Image")
            Case OMRLIST_TypeRegistrationMark : Return OMRLanguageBridge.T("LayerTypes.RegistrationMark", "Registration Mark")
            Case OMRLIST_TypePinkCorrection : Return OMRLanguageBridge.T("LayerTypes.PinkCorrection", "Pink Correction")
            ' Unrecognised keys are shown as passed in.
            Case Else : Return typeKey
        End Select

    End Function

    ''' <summary>
    ''' Not Shared, because the pink correction branch writes to an instance field.
    ''' </summary>
    Private Function OMRLIST_GetBulkTypeImage(typeKey As String) As Image

        Select Case If(typeKey, String.Empty).Trim.ToLowerInvariant
            Case OMRLIST_TypeFrame : Return OMRLIST_ImageFrame
            Case OMRLIST_TypeShape : Return OMRLIST_ImageShape
            Case OMRLIST_TypeBubbleGrid : Return OMRLIST_ImageBubbleGrid
            Case OMRLIST_TypeText : Return OMRLIST_ImageText
            Case OMRLIST_TypeLine : Return OMRLIST_ImageLine
            Case OMRLIST_TypeBarcode : Return OMRLIST_ImageBarcode
            Case OMRLIST_TypeImage : Return OMRLIST_ImageImageObject
            Case OMRLIST_TypeRegistrationMark : Return OMRLIST_ImageRegistrationMark
            Case OMRLIST_TypePinkCorrection
                ' The pink correction icon is created on first use and then cached.
                If OMRLIST_ImagePinkCorrection Is Nothing Then
                    OMRLIST_ImagePinkCorrection = OMRLIST_CreatePinkCorrectionSelectedIcon()
                End If
                Return OMRLIST_ImagePinkCorrection
            ' Unknown keys get no icon, and the result is passed on as the base image for the
            ' combined state icon.
            Case Else : Return Nothing
        End Select

    End Function

#End Region

End Class
