' Keeps a logical multi-selection over the designer's layer ListView: one primary object id, a set
' of secondary ids, an anchor index for range selection and a cursor index for keyboard focus. The
' native ListView selection is only ever set to the primary item, so secondaries exist in the
' logical set alone. Shift and Ctrl mouse clicks are recorded on mouse down and applied later
' through BeginInvoke, while Shift and Ctrl keys are applied at once.
' OMRLIST_IsSynchronizingSelection makes SelectedIndexChanged ignore the native changes this code
' makes itself. After each change the logical set is pushed to UserControlomrPageDesigner1, and
' bulk lock, visibility and context-menu actions apply to the whole set when their target is part
' of it.
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports System.Text.Encodings.Web
Imports System.Text.Json

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Type of the object a page context menu was opened for, stored beside
    ''' OMRLIST_ObjectContextMenuObjectId when the request arrives.
    ''' </summary>
    Private OMRLIST_ObjectContextMenuObjectType As String
    ''' <summary>
    ''' Column headers whose widths are added together in the mouse-down handler to find the click
    ''' zone that must not start a multi-selection gesture.
    ''' </summary>
    Private OMRLIST_ColumnVisible As ColumnHeader
    Private OMRLIST_ColumnLocked As ColumnHeader
    ''' <summary>
    ''' Pending Shift/Ctrl click recorded on mouse down. The apply flag marks it as waiting, and the
    ''' index and modifiers are reset to -1 and no keys once it is consumed or dropped.
    ''' </summary>
    Private OMRLIST_PendingMultiSelectionMouseIndex As Integer
    Private OMRLIST_PendingMultiSelectionMouseModifiers As Keys
    Private OMRLIST_PendingMultiSelectionMouseApply As Boolean

    ''' <summary>
    ''' Handles plain native selection changes by making the first selected item the sole primary.
    ''' It then selects that object on the page and shows the property panel for its type.
    ''' </summary>
    Private Sub OMRLIST_ListView_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Preserve the logical primary/secondary set when the right mouse button targets a selected object.
        If Not OMRLIST_IsSynchronizingSelection AndAlso OMRLIST_ListViewDesignerObjects IsNot Nothing Then
            ' A right-button press on an item that is already primary or secondary returns early.
            ' This keeps the multi-selection intact so a context menu can act on all of it.
            If (Control.MouseButtons And MouseButtons.Right) = MouseButtons.Right AndAlso
               (Not String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId)) Then
                If OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 Then Return

                Dim focusInLogicalSelection As String = OMRLIST_GetLayerItemObjectId(OMRLIST_ListViewDesignerObjects.SelectedItems(0))
                If OMRLIST_IsObjectIdInLogicalSelection(focusInLogicalSelection) Then Return
            End If

            ' With nothing selected, the logical state is fully reset. Anchor and cursor go to -1
            ' so OMRLIST_EnsureMultiSelectionPrimary can set them again later.
            If OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 Then
                OMRLIST_MultiSelectionPrimaryObjectId = String.Empty
                OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
                OMRLIST_MultiSelectionAnchorIndex = -1
                OMRLIST_MultiSelectionCursorIndex = -1
                OMRLIST_ShowNoSelection()
                If UserControlomrPageDesigner1 IsNot Nothing Then
                    UserControlomrPageDesigner1.ClearRuntimeDesignerObjectSelection()
                End If
                OMRLIST_ListViewDesignerObjects.Invalidate()
                Return
            End If

            Dim selectedItem = OMRLIST_ListViewDesignerObjects.SelectedItems(0)
            Dim objectId = TryCast(selectedItem.Tag, String)
            objectId = If(objectId, String.Empty).Trim()

            If String.IsNullOrWhiteSpace(objectId) Then
                OMRLIST_ShowNoSelection()
                Return
            End If

            ' A plain selection starts a new set: secondaries are dropped, and anchor and cursor
            ' both move to the clicked row, so the next Shift range starts here.
            OMRLIST_MultiSelectionPrimaryObjectId = objectId
            OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
            OMRLIST_MultiSelectionAnchorIndex = selectedItem.Index
            OMRLIST_MultiSelectionCursorIndex = selectedItem.Index

            Dim selectedLine = OMRLIST_FindLineById(objectId)
            Dim selectedFrame = OMRLIST_FindFrameById(objectId)
            Dim selectedShape = OMRLIST_FindShapeById(objectId)
            Dim selectedBubbleGrid = OMRLIST_FindBubbleGridById(objectId)
            Dim selectedText = OMRLIST_FindTextById(objectId)
            Dim selectedImage = OMRLIST_FindImageById(objectId)
            Dim selectedMachineCode = OMRLIST_FindMachineCodeById(objectId)
            Dim selectedRegistrationMark = OMRLIST_FindRegistrationMarkById(objectId)

            ' The id must match an object of at least one of the eight kinds. Otherwise the panel
            ' shows no selection and the page designer is not told.
            If selectedLine Is Nothing AndAlso selectedFrame Is Nothing AndAlso selectedShape Is Nothing AndAlso selectedBubbleGrid Is Nothing AndAlso selectedText Is Nothing AndAlso selectedImage Is Nothing AndAlso selectedMachineCode Is Nothing AndAlso selectedRegistrationMark Is Nothing Then
                OMRLIST_ShowNoSelection()
                Return
            End If

            If UserControlomrPageDesigner1 IsNot Nothing Then
                UserControlomrPageDesigner1.SelectRuntimeDesignerObject(objectId)
            End If

            ' When more than one lookup matches, the first in this order wins: line, frame, shape,
            ' bubble grid, text, image, machine code, registration mark.
            If selectedLine IsNot Nothing Then
                OMRLIST_ShowLineProperties(selectedLine)
            ElseIf selectedFrame IsNot Nothing Then
                OMRLIST_ShowFrameProperties(selectedFrame)
            ElseIf selectedShape IsNot Nothing Then
                OMRLIST_ShowShapeProperties(selectedShape)
            ElseIf selectedBubbleGrid IsNot Nothing Then
                OMRLIST_ShowBubbleGridProperties(selectedBubbleGrid)
            ElseIf selectedText IsNot Nothing Then
                OMRLIST_ShowTextProperties(selectedText)
            ElseIf selectedImage IsNot Nothing Then
                OMRLIST_ShowImageProperties(selectedImage)
            ElseIf selectedMachineCode IsNot Nothing Then
                OMRLIST_ShowBarcodeProperties(selectedMachineCode)
            Else
                OMRLIST_ShowRegistrationMarkProperties(selectedRegistrationMark)
            End If

            OMRLIST_ListViewDesignerObjects.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Runs before the ListView changes its own selection for a left click. Plain clicks only reset
    ''' secondaries, while Shift/Ctrl clicks are stored to be applied after the native processing
    ''' finishes.
    ''' </summary>
    Private Sub OMRLIST_ListView_MultiSelectionMouseDown(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then Return

        Dim clickedItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(e.X, e.Y)
        If clickedItem Is Nothing Then Return

        ' Clicks whose X is smaller than the two state columns' combined width are ignored. For
        ' example, with widths 24 and 30, any click at X below 54 returns here.
        Dim infoColumnsWidth As Integer = 0
        If OMRLIST_ColumnVisible IsNot Nothing Then infoColumnsWidth += Math.Max(0, OMRLIST_ColumnVisible.Width)
        If OMRLIST_ColumnLocked IsNot Nothing Then infoColumnsWidth += Math.Max(0, OMRLIST_ColumnLocked.Width)
        If e.X < infoColumnsWidth Then Return

        Dim modifiers = Control.ModifierKeys
        Dim isShiftPressed = (modifiers And Keys.Shift) = Keys.Shift
        Dim isCtrlPressed = (modifiers And Keys.Control) = Keys.Control
        ' A plain click drops all secondaries. When the clicked row is already the primary, the
        ' native selection may not change, so the page is resynced here to show only the primary.
        If Not isShiftPressed AndAlso Not isCtrlPressed Then
            OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
            OMRLIST_MultiSelectionCursorIndex = clickedItem.Index
            If String.Equals(OMRLIST_GetLayerItemObjectId(clickedItem), OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase) Then
                OMRLIST_SynchronizeLogicalMultiSelectionToPage()
            End If
            OMRLIST_ListViewDesignerObjects.Invalidate()
            Return
        End If

        ' Shift/Ctrl gestures need a primary to build on. If none can be set up from the current
        ' state, the click gets no special handling.
        OMRLIST_EnsureMultiSelectionPrimary()
        If String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then Return

        OMRLIST_PendingMultiSelectionMouseIndex = clickedItem.Index
        OMRLIST_PendingMultiSelectionMouseModifiers = modifiers
        OMRLIST_PendingMultiSelectionMouseApply = True
        ' Raising the flag now makes SelectedIndexChanged ignore the selection change the ListView
        ' makes for this click. The flag is cleared once the gesture is applied or dropped.
        OMRLIST_IsSynchronizingSelection = True
    End Sub

    ''' <summary>
    ''' Posts the recorded gesture so it runs after the current message is done. If nothing is
    ''' pending or the list is gone, it only clears the synchronizing flag so selection events work
    ''' again.
    ''' </summary>
    Private Sub OMRLIST_SchedulePendingMultiSelectionMouseGesture()
        If Not OMRLIST_PendingMultiSelectionMouseApply OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            OMRLIST_IsSynchronizingSelection = False
            Return
        End If

        ' BeginInvoke throws when the control is disposed or its handle does not exist. Both
        ' catches drop the pending gesture and clear the flag, so the list is not left ignoring
        ' selection events.
        Try
            OMRLIST_ListViewDesignerObjects.BeginInvoke(New MethodInvoker(AddressOf OMRLIST_ApplyPendingMultiSelectionMouseGesture))
        Catch ex As ObjectDisposedException
            OMRLIST_PendingMultiSelectionMouseApply = False
            OMRLIST_PendingMultiSelectionMouseIndex = -1
            OMRLIST_PendingMultiSelectionMouseModifiers = CType(0, Keys)
            OMRLIST_IsSynchronizingSelection = False
        Catch ex As InvalidOperationException
            OMRLIST_PendingMultiSelectionMouseApply = False
            OMRLIST_PendingMultiSelectionMouseIndex = -1
            OMRLIST_PendingMultiSelectionMouseModifiers = CType(0, Keys)
            OMRLIST_IsSynchronizingSelection = False
        End Try
    End Sub

    ''' <summary>
    ''' Applies a deferred Shift/Ctrl click to the logical set, then resets the native selection so
    ''' only the primary stays selected.
    ''' </summary>
    Private Sub OMRLIST_ApplyPendingMultiSelectionMouseGesture()
        If Not OMRLIST_PendingMultiSelectionMouseApply OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            OMRLIST_IsSynchronizingSelection = False
            Return
        End If

        Dim targetIndex As Integer = OMRLIST_PendingMultiSelectionMouseIndex
        Dim modifiers = OMRLIST_PendingMultiSelectionMouseModifiers
        ' The pending state is consumed before any work is done. A second posted call, or a call
        ' after an early return, then finds nothing to apply.
        OMRLIST_PendingMultiSelectionMouseApply = False
        OMRLIST_PendingMultiSelectionMouseIndex = -1
        OMRLIST_PendingMultiSelectionMouseModifiers = CType(0, Keys)

        Try
            If targetIndex < 0 OrElse targetIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then Return

            Dim clickedObjectId As String = OMRLIST_GetLayerItemObjectId(OMRLIST_ListViewDesignerObjects.Items(targetIndex))
            If clickedObjectId.Length = 0 Then Return

            ' If the primary has been lost, the clicked row becomes the primary. When Shift and
            ' Ctrl are both held, Shift wins and a range is selected.
            If String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then
                OMRLIST_MultiSelectionPrimaryObjectId = clickedObjectId
                OMRLIST_MultiSelectionAnchorIndex = targetIndex
                OMRLIST_MultiSelectionCursorIndex = targetIndex
                OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
            ElseIf (modifiers And Keys.Shift) = Keys.Shift Then
                OMRLIST_ApplyShiftSelectionRange(targetIndex)
            ElseIf (modifiers And Keys.Control) = Keys.Control Then
                OMRLIST_ToggleSecondaryLayerSelection(targetIndex)
            End If

            OMRLIST_RestoreNativePrimarySelection(targetIndex)
        Finally
            OMRLIST_IsSynchronizingSelection = False
        End Try

        OMRLIST_SynchronizeLogicalMultiSelectionToPage()
        OMRLIST_ListViewDesignerObjects.Invalidate()
    End Sub

    ''' <summary>
    ''' Keyboard extension of the multi-selection. Shift alone extends a range, Ctrl alone moves the
    ''' cursor without selecting, and Ctrl+Space toggles the item under the cursor. Alt combinations
    ''' and Ctrl+Shift are left to the ListView.
    ''' </summary>
    Private Sub OMRLIST_ListView_MultiSelectionKeyDown(sender As Object, e As KeyEventArgs)
        If e Is Nothing OrElse e.Alt OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.Items.Count = 0 Then Return

        OMRLIST_EnsureMultiSelectionPrimary()
        If String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then Return

        Dim navigationKey = (e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Home OrElse e.KeyCode = Keys.End)
        ' Shift with a non-navigation key returns without setting Handled, so the ListView
        ' processes that key normally.
        If e.Shift AndAlso Not e.Control Then
            If navigationKey Then
                Dim shiftTargetIndex As Integer = OMRLIST_GetMultiSelectionNavigationTarget(e.KeyCode)
                If shiftTargetIndex >= 0 Then
                    OMRLIST_ApplyShiftSelectionRange(shiftTargetIndex)
                    OMRLIST_RestoreNativePrimarySelection(shiftTargetIndex)
                    OMRLIST_SynchronizeLogicalMultiSelectionToPage()
                    OMRLIST_ListViewDesignerObjects.Invalidate()
                End If

                ' Shift+navigation is marked handled even when no target is found, so the ListView
                ' never runs its own single-selection navigation for it.
                e.Handled = True
                e.SuppressKeyPress = True
            End If

            Return
        End If

        If Not e.Control OrElse e.Shift Then Return

        ' Ctrl+navigation moves only the logical cursor and the focus rectangle. Neither the
        ' primary nor any secondary changes, which lets Ctrl+Space toggle a distant row later.
        If navigationKey Then
            Dim targetIndex As Integer = OMRLIST_GetMultiSelectionNavigationTarget(e.KeyCode)
            If targetIndex >= 0 Then
                OMRLIST_MultiSelectionCursorIndex = targetIndex
                Dim targetItem As ListViewItem = OMRLIST_ListViewDesignerObjects.Items(targetIndex)
                targetItem.Focused = True
                targetItem.EnsureVisible()
                OMRLIST_ListViewDesignerObjects.Invalidate()
            End If

            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        If e.KeyCode = Keys.Space Then
            ' Space toggles the row at the cursor. When the cursor is unset (-1), it falls back to
            ' the anchor row.
            Dim targetIndex As Integer = OMRLIST_MultiSelectionCursorIndex
            If targetIndex < 0 Then targetIndex = OMRLIST_MultiSelectionAnchorIndex
            If targetIndex >= 0 AndAlso targetIndex < OMRLIST_ListViewDesignerObjects.Items.Count Then
                OMRLIST_ToggleSecondaryLayerSelection(targetIndex)
                OMRLIST_RestoreNativePrimarySelection(targetIndex)
                OMRLIST_SynchronizeLogicalMultiSelectionToPage()
                OMRLIST_ListViewDesignerObjects.Invalidate()
            End If

            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Repairs the logical primary before a gesture. If the primary id is still listed, only
    ''' missing anchor and cursor indexes are filled from its row. Otherwise the first natively
    ''' selected item becomes the new primary with no secondaries. With nothing selected, the
    ''' primary stays as it was.
    ''' </summary>
    Private Sub OMRLIST_EnsureMultiSelectionPrimary()
        If OMRLIST_ListViewDesignerObjects Is Nothing Then Return

        If Not String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then
            Dim primaryItem As ListViewItem = OMRLIST_FindLayerItemByObjectId(OMRLIST_MultiSelectionPrimaryObjectId)
            If primaryItem IsNot Nothing Then
                If OMRLIST_MultiSelectionAnchorIndex < 0 Then OMRLIST_MultiSelectionAnchorIndex = primaryItem.Index
                If OMRLIST_MultiSelectionCursorIndex < 0 Then OMRLIST_MultiSelectionCursorIndex = primaryItem.Index
                Return
            End If
        End If

        If OMRLIST_ListViewDesignerObjects.SelectedItems.Count > 0 Then
            Dim selectedItem As ListViewItem = OMRLIST_ListViewDesignerObjects.SelectedItems(0)
            OMRLIST_MultiSelectionPrimaryObjectId = OMRLIST_GetLayerItemObjectId(selectedItem)
            OMRLIST_MultiSelectionAnchorIndex = selectedItem.Index
            OMRLIST_MultiSelectionCursorIndex = selectedItem.Index
            OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Replaces all secondaries with the rows between the anchor and the target, inclusive. The
    ''' anchor itself does not move, so repeated Shift gestures all start from it. For example,
    ''' anchor 2 and target 5 select rows 2 to 5, except the primary and rows with no id.
    ''' </summary>
    Private Sub OMRLIST_ApplyShiftSelectionRange(targetIndex As Integer)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse targetIndex < 0 OrElse targetIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then Return

        ' An anchor that is out of range, for example after rows were removed, is reset to the
        ' primary's current row. If the primary is no longer listed, the range is not applied.
        If OMRLIST_MultiSelectionAnchorIndex < 0 OrElse OMRLIST_MultiSelectionAnchorIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then
            Dim primaryItem As ListViewItem = OMRLIST_FindLayerItemByObjectId(OMRLIST_MultiSelectionPrimaryObjectId)
            If primaryItem Is Nothing Then Return
            OMRLIST_MultiSelectionAnchorIndex = primaryItem.Index
        End If

        OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
        Dim rangeStart As Integer = Math.Min(OMRLIST_MultiSelectionAnchorIndex, targetIndex)
        Dim rangeEnd As Integer = Math.Max(OMRLIST_MultiSelectionAnchorIndex, targetIndex)
        For layerIndex As Integer = rangeStart To rangeEnd
            Dim objectId As String = OMRLIST_GetLayerItemObjectId(OMRLIST_ListViewDesignerObjects.Items(layerIndex))
            If objectId.Length = 0 Then Continue For
            If String.Equals(objectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase) Then Continue For

            OMRLIST_MultiSelectionSecondaryObjectIds.Add(objectId)
        Next

        OMRLIST_MultiSelectionCursorIndex = targetIndex
    End Sub

    ''' <summary>
    ''' Ctrl toggle. The primary can never be toggled off. For any other id, Remove returning False
    ''' means it was not present, so it is added instead.
    ''' </summary>
    Private Sub OMRLIST_ToggleSecondaryLayerSelection(targetIndex As Integer)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse targetIndex < 0 OrElse targetIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then Return

        Dim objectId As String = OMRLIST_GetLayerItemObjectId(OMRLIST_ListViewDesignerObjects.Items(targetIndex))
        If objectId.Length = 0 Then Return

        If Not String.Equals(objectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase) AndAlso Not OMRLIST_MultiSelectionSecondaryObjectIds.Remove(objectId) Then
            OMRLIST_MultiSelectionSecondaryObjectIds.Add(objectId)
        End If
        OMRLIST_MultiSelectionCursorIndex = targetIndex
    End Sub

    ''' <summary>
    ''' Finds the row a navigation key moves to. The start is the cursor, or the anchor if the
    ''' cursor is out of range, or else row 0. Moves are clamped to the list: with 5 rows and the
    ''' cursor at 4, Down returns 4. Any key other than the four navigation keys returns the start
    ''' row.
    ''' </summary>
    Private Function OMRLIST_GetMultiSelectionNavigationTarget(keyCode As Keys) As Integer
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.Items.Count = 0 Then Return -1

        Dim currentIndex As Integer = OMRLIST_MultiSelectionCursorIndex
        If currentIndex < 0 OrElse currentIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then currentIndex = OMRLIST_MultiSelectionAnchorIndex
        If currentIndex < 0 OrElse currentIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then currentIndex = 0

        Select Case keyCode
            Case Keys.Up
                Return Math.Max(0, currentIndex - 1)
            Case Keys.Down
                Return Math.Min(OMRLIST_ListViewDesignerObjects.Items.Count - 1, currentIndex + 1)
            Case Keys.Home
                Return 0
            Case Keys.End
                Return OMRLIST_ListViewDesignerObjects.Items.Count - 1
            Case Else
                Return currentIndex
        End Select
    End Function

    ''' <summary>
    ''' Makes the native ListView show only the primary as selected, with focus on focusIndex, or on
    ''' the primary when that index is out of range. The flag stops the resulting
    ''' SelectedIndexChanged events from wiping the logical set.
    ''' </summary>
    Private Sub OMRLIST_RestoreNativePrimarySelection(focusIndex As Integer)
        If OMRLIST_ListViewDesignerObjects Is Nothing Then Return

        Dim primaryItem As ListViewItem = OMRLIST_FindLayerItemByObjectId(OMRLIST_MultiSelectionPrimaryObjectId)
        If primaryItem Is Nothing Then Return

        OMRLIST_IsSynchronizingSelection = True
        Try
            For Each item As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
                item.Selected = False
                item.Focused = False
            Next

            primaryItem.Selected = True
            Dim focusItem As ListViewItem = primaryItem
            If focusIndex >= 0 AndAlso focusIndex < OMRLIST_ListViewDesignerObjects.Items.Count Then
                focusItem = OMRLIST_ListViewDesignerObjects.Items(focusIndex)
            End If
            focusItem.Focused = True
            focusItem.EnsureVisible()
        Finally
            OMRLIST_IsSynchronizingSelection = False
        End Try
    End Sub

    ''' <summary>
    ''' Linear search for the first row whose trimmed Tag id matches, ignoring case. Blank ids
    ''' always give Nothing.
    ''' </summary>
    Private Function OMRLIST_FindLayerItemByObjectId(objectId As String) As ListViewItem
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing

        For Each item As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            If String.Equals(OMRLIST_GetLayerItemObjectId(item), objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A Tag that is missing or not a String gives an empty id, which every caller treats as a row
    ''' without an object.
    ''' </summary>
    Private Shared Function OMRLIST_GetLayerItemObjectId(item As ListViewItem) As String
        If item Is Nothing Then Return String.Empty
        Return If(TryCast(item.Tag, String), String.Empty).Trim()
    End Function

    Private Function OMRLIST_IsSecondaryLayerSelection(item As ListViewItem) As Boolean
        Dim objectId As String = OMRLIST_GetLayerItemObjectId(item)
        Return objectId.Length > 0 AndAlso OMRLIST_MultiSelectionSecondaryObjectIds.Contains(objectId)
    End Function

    Private Function OMRLIST_IsObjectIdInLogicalSelection(objectId As String) As Boolean
        Dim normalizedObjectId As String = If(objectId, String.Empty).Trim()
        If normalizedObjectId.Length = 0 Then Return False
        If String.Equals(normalizedObjectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase) Then Return True
        Return OMRLIST_MultiSelectionSecondaryObjectIds.Contains(normalizedObjectId)
    End Function

    ''' <summary>
    ''' Returns the primary first, then secondaries in list order. Secondary ids that are no longer
    ''' listed are left out, and a blank primary gives an empty list even if secondaries remain.
    ''' </summary>
    Private Function OMRLIST_GetLogicalSelectionObjectIds() As List(Of String)
        Dim logicalSelectionObjectIds As New List(Of String)()
        Dim primarySelectionObjectId As String = If(OMRLIST_MultiSelectionPrimaryObjectId, String.Empty).Trim()
        If primarySelectionObjectId.Length = 0 Then Return logicalSelectionObjectIds

        logicalSelectionObjectIds.Add(primarySelectionObjectId)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then Return logicalSelectionObjectIds

        For Each layerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            Dim objectId As String = OMRLIST_GetLayerItemObjectId(layerItem)
            If objectId.Length = 0 OrElse String.Equals(objectId, primarySelectionObjectId, StringComparison.OrdinalIgnoreCase) Then Continue For
            If OMRLIST_MultiSelectionSecondaryObjectIds.Contains(objectId) Then
                logicalSelectionObjectIds.Add(objectId)
            End If
        Next

        Return logicalSelectionObjectIds
    End Function

    ''' <summary>
    ''' Chooses what a command acts on. A target inside the logical selection means the whole
    ''' selection; otherwise only the target. For example, with primary A and secondary B, a request
    ''' for B returns [A, B], and a request for C returns [C].
    ''' </summary>
    Private Function OMRLIST_GetActionSelectionObjectIds(requestedObjectId As String) As List(Of String)
        Dim normalizedObjectId As String = If(requestedObjectId, String.Empty).Trim()
        If normalizedObjectId.Length = 0 Then Return New List(Of String)()

        If OMRLIST_IsObjectIdInLogicalSelection(normalizedObjectId) Then
            Return OMRLIST_GetLogicalSelectionObjectIds()
        End If

        Return New List(Of String) From {normalizedObjectId}
    End Function

    Private Function OMRLIST_IsAnyActionSelectionLocked(requestedObjectId As String) As Boolean
        For Each actionObjectId As String In OMRLIST_GetActionSelectionObjectIds(requestedObjectId)
            If OMRLIST_GetObjectLockState(actionObjectId) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' An empty action set counts as not all locked, so a toggle on it locks instead of unlocking.
    ''' </summary>
    Private Function OMRLIST_AreAllActionSelectionLocked(requestedObjectId As String) As Boolean
        Dim actionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(requestedObjectId)
        If actionObjectIds.Count = 0 Then Return False

        For Each actionObjectId As String In actionObjectIds
            If Not OMRLIST_GetObjectLockState(actionObjectId) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns False as soon as any object reports visible. An empty action set also returns False.
    ''' </summary>
    Private Function OMRLIST_AreAllActionSelectionHidden(requestedObjectId As String) As Boolean
        Dim actionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(requestedObjectId)
        If actionObjectIds.Count = 0 Then Return False

        For Each actionObjectId As String In actionObjectIds
            If OMRLIST_GetObjectVisibility(actionObjectId) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Mixed or all-unlocked sets become fully locked, and fully locked sets become unlocked.
    ''' Objects already in the target state are skipped, so a mixed set is never flipped object by
    ''' object.
    ''' </summary>
    Private Function OMRLIST_ToggleActionSelectionLock(requestedObjectId As String) As Boolean
        Dim actionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(requestedObjectId)
        If actionObjectIds.Count = 0 Then Return False

        Dim nextLockState As Boolean = Not OMRLIST_AreAllActionSelectionLocked(requestedObjectId)
        Dim actionStateChanged As Boolean = False

        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
            ' BeginUpdate and EndUpdate bracket the row text edits, and EndUpdate sits in Finally
            ' so a failing toggle cannot leave the list frozen against repainting.
            OMRLIST_ListViewDesignerObjects.BeginUpdate()
        End If

        Try
            For Each actionObjectId As String In actionObjectIds
                If OMRLIST_GetObjectLockState(actionObjectId) = nextLockState Then Continue For
                ' Only objects whose toggle reports success update their row text in the second
                ' column and count as changed. The commit call receives this flag along with its
                ' message text.
                If Not OMRLIST_ToggleObjectLock(actionObjectId) Then Continue For

                actionStateChanged = True
                Dim layerItem As ListViewItem = OMRLIST_FindLayerItemByObjectId(actionObjectId)
                If layerItem IsNot Nothing AndAlso layerItem.SubItems.Count > 1 Then
                    layerItem.SubItems(1).Text = If(nextLockState, OMRLIST_StateLocked, OMRLIST_StateUnlocked)
                End If
            Next
        Finally
            If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
                OMRLIST_ListViewDesignerObjects.EndUpdate()
            End If
        End Try

        OMRLIST_UpdateBulkActionButtonsVisual()
        OMRLIST_CommitBulkLayerStateChange(actionStateChanged, "Invalid Lock State")
        Return actionStateChanged
    End Function

    ''' <summary>
    ''' Visibility follows the same rule as locking, inverted: if any object is visible, the whole
    ''' set is hidden. Only a fully hidden set is shown again, and the first column's row text is
    ''' updated.
    ''' </summary>
    Private Function OMRLIST_ToggleActionSelectionVisibility(requestedObjectId As String) As Boolean
        Dim actionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(requestedObjectId)
        If actionObjectIds.Count = 0 Then Return False

        Dim nextVisibleState As Boolean = OMRLIST_AreAllActionSelectionHidden(requestedObjectId)
        Dim actionStateChanged As Boolean = False

        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
            OMRLIST_ListViewDesignerObjects.BeginUpdate()
        End If

        Try
            For Each actionObjectId As String In actionObjectIds
                If OMRLIST_GetObjectVisibility(actionObjectId) = nextVisibleState Then Continue For
                If Not OMRLIST_ToggleObjectVisibility(actionObjectId) Then Continue For

                actionStateChanged = True
                Dim layerItem As ListViewItem = OMRLIST_FindLayerItemByObjectId(actionObjectId)
                If layerItem IsNot Nothing AndAlso layerItem.SubItems.Count > 0 Then
                    layerItem.SubItems(0).Text = If(nextVisibleState, OMRLIST_StateVisible, OMRLIST_StateHidden)
                End If
            Next
        Finally
            If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
                OMRLIST_ListViewDesignerObjects.EndUpdate()
            End If
        End Try

        OMRLIST_UpdateBulkActionButtonsVisual()
        OMRLIST_CommitBulkLayerStateChange(actionStateChanged, "Invalid Visibility State")
        Return actionStateChanged
    End Function

    ''' <summary>
    ''' Pushes the logical set to UserControlomrPageDesigner1. A blank primary clears the page
    ''' selection. Otherwise the list passed with the primary starts with the primary itself,
    ''' followed by the still-listed secondaries in list order.
    ''' </summary>
    Private Sub OMRLIST_SynchronizeLogicalMultiSelectionToPage()
        If UserControlomrPageDesigner1 Is Nothing Then Return

        Dim primarySelectionObjectId As String = If(OMRLIST_MultiSelectionPrimaryObjectId, String.Empty).Trim()
        If primarySelectionObjectId.Length = 0 Then
            UserControlomrPageDesigner1.ClearRuntimeDesignerObjectSelection()
            Return
        End If

        Dim secondarySelectionObjectIds As New List(Of String) From {primarySelectionObjectId}
        If OMRLIST_ListViewDesignerObjects IsNot Nothing Then
            For Each layerItem As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
                Dim objectId As String = OMRLIST_GetLayerItemObjectId(layerItem)
                If objectId.Length = 0 OrElse String.Equals(objectId, primarySelectionObjectId, StringComparison.OrdinalIgnoreCase) Then Continue For
                If OMRLIST_MultiSelectionSecondaryObjectIds.Contains(objectId) Then
                    secondarySelectionObjectIds.Add(objectId)
                End If
            Next
        End If

        UserControlomrPageDesigner1.SelectRuntimeDesignerObjects(primarySelectionObjectId, secondarySelectionObjectIds)
    End Sub

    ''' <summary>
    ''' Reapplies a saved set of secondary ids. Blank ids, the current primary and ids no longer in
    ''' the list are dropped, so the primary must be set before this is called.
    ''' </summary>
    Private Sub OMRLIST_RestoreSecondarySelectionIds(preservedIds As IEnumerable(Of String))
        OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
        If preservedIds Is Nothing Then Return

        For Each objectId As String In preservedIds
            If String.IsNullOrWhiteSpace(objectId) Then Continue For
            If String.Equals(objectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase) Then Continue For
            If OMRLIST_FindLayerItemByObjectId(objectId) Is Nothing Then Continue For
            OMRLIST_MultiSelectionSecondaryObjectIds.Add(objectId)
        Next

        If OMRLIST_ListViewDesignerObjects IsNot Nothing Then
            OMRLIST_ListViewDesignerObjects.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Right-click on the page. If the object is inside the logical selection, the multi-selection
    ''' is kept and resent to the page so the menu's bulk actions can apply to all of it. Otherwise
    ''' that layer alone is selected first.
    ''' </summary>
    Private Sub OMRLIST_RuntimeDesignerObjectContextMenuRequested(sender As Object, e As OMRDesignerObjectSelectionChangedEventArgs)
        If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.ObjectId) Then Return

        OMRLIST_ObjectContextMenuObjectId = e.ObjectId.Trim()
        OMRLIST_ObjectContextMenuObjectType = If(e.ObjectType, String.Empty).Trim()
        If OMRLIST_IsObjectIdInLogicalSelection(OMRLIST_ObjectContextMenuObjectId) Then
            OMRLIST_SynchronizeLogicalMultiSelectionToPage()
        Else
            OMRLIST_SelectLayerById(OMRLIST_ObjectContextMenuObjectId, False)
        End If
        OMRLIST_EnsureObjectContextMenu()
        OMRLIST_PopulateObjectContextMenu()
        ' The menu opens at the mouse position only when populating it added at least one item.
        If OMRLIST_ObjectContextMenu IsNot Nothing AndAlso OMRLIST_ObjectContextMenu.Items.Count > 0 Then
            OMRLIST_ObjectContextMenu.Show(Cursor.Position)
        End If
    End Sub
End Class
