' Builds the classic right-click menus for the layers list and for blank page space, routes
' Ctrl+C/X/V and Delete from the layers list to the page designer control, and keeps the form's
' texts in step with the chosen language. Both menus are created once, cached in fields, and
' refilled on every show: old item images are disposed, items are cleared, and command items are
' rebuilt through ClassicCreateCommandMenuItem, enabled according to the current selection, lock
' state and clipboard state. The cut, copy and delete click handlers resolve the selection again
' from OMRLIST_ObjectContextMenuObjectId when clicked, and paste targets the designer's stored
' page point when the menu came from the canvas. Load subscribes to
' OMRLanguageBridge.LanguageChanged, which re-runs OMRTR_ApplyRuntimeLocalization on the UI
' thread, and FormClosed unsubscribes.
Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Guards the LanguageChanged subscription so Load adds the handler at most once and FormClosed
    ''' removes it only when it was added.
    ''' </summary>
    Private OMRTR_LanguageHandlerAttached As Boolean

    ''' <summary>
    ''' The four command icons all share one base64 value; ClassicCreateImageFromBase64 returns
    ''' Nothing when it is blank, and the menu items then show no image.
    ''' </summary>
    Private Const ClassicCutIconBase64 As String = BlankPlaceholderIconBase64
    Private Const ClassicCopyIconBase64 As String = BlankPlaceholderIconBase64
    Private Const ClassicPasteIconBase64 As String = BlankPlaceholderIconBase64
    Private Const ClassicDeleteIconBase64 As String = BlankPlaceholderIconBase64
    Private _classicClipboardMenuInstalled As Boolean
    ''' <summary>
    ''' Cached menus are reused across shows and recreated only when missing or disposed, so their
    ''' items are rebuilt rather than the strips themselves.
    ''' </summary>
    Private _classicLayersTypeMenu As ContextMenuStrip
    Private _classicPasteOnlyMenu As ContextMenuStrip
    ''' <summary>
    ''' When set, menu paste ignores the designer's stored canvas point and uses the designer's
    ''' plain paste instead.
    ''' </summary>
    Private _classicObjectMenuOpenedFromLayers As Boolean
    ''' <summary>
    ''' Set by the blank-page request so that paste-only uses the stored canvas point when the
    ''' designer has one.
    ''' </summary>
    Private _classicPasteOnlyUseCanvasPoint As Boolean

    Private Sub ShowClassicLayersTypeMenu(clickedItem As ListViewItem, screenPoint As Point)
        ' Nothing is shown without a clicked row or a designer control to act on.
        If clickedItem Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If

        If _classicLayersTypeMenu Is Nothing OrElse _classicLayersTypeMenu.IsDisposed Then
            _classicLayersTypeMenu = New ContextMenuStrip() With {
                .Name = "ContextMenuLayersSelectedTypeActions"
            }
            _classicLayersTypeMenu.ShowImageMargin = True
            _classicLayersTypeMenu.ShowCheckMargin = False
            _classicLayersTypeMenu.ImageScalingSize = New Size(28, 28)
        End If

        ' Images are disposed before Clear because Clear drops the items without disposing their
        ' bitmaps; each show creates new ones.
        ClassicDisposeMenuItemImages(_classicLayersTypeMenu)
        _classicLayersTypeMenu.Items.Clear()

        ' The row's Tag holds the object id; a row without a usable id leaves the menu cleared and
        ' never shows it.
        Dim ownerObjectId As String = TryCast(clickedItem.Tag, String)
        ownerObjectId = If(ownerObjectId, String.Empty).Trim()
        If ownerObjectId.Length = 0 Then
            Exit Sub
        End If

        ' Every enabled state below is derived from this selection set keyed by the clicked row,
        ' so a right-click on one row can act on a wider selection.
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(ownerObjectId)
        Dim selectionCount As Integer = selectionObjectIds.Count
        Dim anyLocked As Boolean = OMRLIST_IsAnyActionSelectionLocked(ownerObjectId)
        Dim allLocked As Boolean = OMRLIST_AreAllActionSelectionLocked(ownerObjectId)
        Dim allHidden As Boolean = OMRLIST_AreAllActionSelectionHidden(ownerObjectId)
        Dim selectionSuffix As String = If(selectionCount > 1, " " & selectionCount.ToString(Globalization.CultureInfo.InvariantCulture) & " Objects", String.Empty)
        Dim canPasteRuntimeObject As Boolean = UserControlomrPageDesigner1.CanPasteRuntimeDesignerObject

        ' With three objects selected the text is String.Format of "Cut {0} Objects" with 3,
        ' giving "Cut 3 Objects"; with one or zero it is the plain "Cut".
        Dim classicCutMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem("ClassicLayersCutObject",
                                                                                   If(selectionCount > 1,
                                                                                      String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.CutMultiple", "Cut {0} Objects"), selectionCount),
                                                                                      OMRLanguageBridge.T("ObjectContextMenu.Cut", "Cut")),
                                                                                   "Ctrl+X",
                                                                                   ClassicCutIconBase64,
                                                                                   AddressOf ClassicCutObject_Click)
        ' Cut and Delete are disabled when any selected object is locked, while Copy stays
        ' enabled, since copying leaves the objects unchanged.
        classicCutMenuItem.Enabled = (selectionCount > 0) AndAlso Not anyLocked

        Dim classicCopyMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem("ClassicLayersCopyObject",
                                                                                    If(selectionCount > 1,
                                                                                       String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.CopyMultiple", "Copy {0} Objects"), selectionCount),
                                                                                       OMRLanguageBridge.T("ObjectContextMenu.Copy", "Copy")),
                                                                                    "Ctrl+C",
                                                                                    ClassicCopyIconBase64,
                                                                                    AddressOf ClassicCopyObject_Click)
        classicCopyMenuItem.Enabled = (selectionCount > 0)

        Dim classicPasteMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem("ClassicLayersPasteObject",
                                                                                     OMRLanguageBridge.T("ObjectContextMenu.Paste", "Paste"),
                                                                                     "Ctrl+V",
                                                                                     ClassicPasteIconBase64,
                                                                                     AddressOf ClassicPasteObject_Click)
        ' Paste depends only on the designer's clipboard state, not on the clicked row.
        classicPasteMenuItem.Enabled = canPasteRuntimeObject

        Dim classicDeleteMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem("ClassicLayersDeleteObject",
                                                                                      If(selectionCount > 1,
                                                                                         String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.DeleteMultiple", "Delete {0} Objects"), selectionCount),
                                                                                         OMRLanguageBridge.T("ObjectContextMenu.Delete", "Delete")),
                                                                                      "Del",
                                                                                      ClassicDeleteIconBase64,
                                                                                      AddressOf ClassicDeleteObject_Click)
        classicDeleteMenuItem.Enabled = (selectionCount > 0) AndAlso Not anyLocked

        _classicLayersTypeMenu.Items.Add(classicCutMenuItem)
        _classicLayersTypeMenu.Items.Add(classicCopyMenuItem)
        _classicLayersTypeMenu.Items.Add(classicPasteMenuItem)
        _classicLayersTypeMenu.Items.Add(classicDeleteMenuItem)

        ' The bulk lock and visibility toggles appear only for multi-selections; each carries the
        ' owner id in Tag, the same key used above to resolve the selection.
        If selectionCount > 1 Then
            Dim bulkLockMenuItem As New ToolStripMenuItem() With {
                .Name = "ClassicLayersLockSelectedObjects",
                .Text = If(allLocked,
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.UnlockMultiple", "Unlock {0} Objects"), selectionCount),
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.LockMultiple", "Lock {0} Objects"), selectionCount)),
                .Tag = ownerObjectId,
                .Image = If(allLocked, If(OMRLIST_ImageLocked Is Nothing, Nothing, DirectCast(OMRLIST_ImageLocked.Clone(), Image)), If(OMRLIST_ImageUnlocked Is Nothing, Nothing, DirectCast(OMRLIST_ImageUnlocked.Clone(), Image))),
                .ImageScaling = ToolStripItemImageScaling.None,
                .ToolTipText = If(allLocked, OMRLanguageBridge.T("ObjectContextMenu.UnlockSelectedTip", "Unlock all selected objects"), OMRLanguageBridge.T("ObjectContextMenu.LockSelectedTip", "Lock all selected objects"))
            }
            AddHandler bulkLockMenuItem.Click, AddressOf OMRLIST_ObjectLockMenuItem_Click

            ' The text flips on allHidden: when every selected object is hidden it offers Show,
            ' otherwise Hide, so a mixed selection is offered Hide.
            Dim bulkVisibilityMenuItem As New ToolStripMenuItem() With {
                .Name = "ClassicLayersVisibilitySelectedObjects",
                .Text = If(allHidden,
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.ShowMultiple", "Show {0} Objects"), selectionCount),
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.HideMultiple", "Hide {0} Objects"), selectionCount)),
                .Tag = ownerObjectId,
                .Image = If(allHidden, If(OMRLIST_ImageHidden Is Nothing, Nothing, DirectCast(OMRLIST_ImageHidden.Clone(), Image)), If(OMRLIST_ImageVisible Is Nothing, Nothing, DirectCast(OMRLIST_ImageVisible.Clone(), Image))),
                .ImageScaling = ToolStripItemImageScaling.None,
                .ToolTipText = If(allHidden, OMRLanguageBridge.T("ObjectContextMenu.ShowSelectedTip", "Show all selected objects"), OMRLanguageBridge.T("ObjectContextMenu.HideSelectedTip", "Hide all selected objects"))
            }
            AddHandler bulkVisibilityMenuItem.Click, AddressOf OMRLIST_ObjectVisibilityMenuItem_Click

            _classicLayersTypeMenu.Items.Add(New ToolStripSeparator())
            _classicLayersTypeMenu.Items.Add(bulkLockMenuItem)
            _classicLayersTypeMenu.Items.Add(bulkVisibilityMenuItem)
        End If

        ' The separator is added on every show, ahead of the optional per-type block.
        _classicLayersTypeMenu.Items.Add(New ToolStripSeparator())

        ' A blank type key for the row skips the per-type lock and visibility items.
        Dim bulkTypeKey As String = OMRLIST_GetLayerItemBulkTypeKey(clickedItem)
        If Not String.IsNullOrWhiteSpace(bulkTypeKey) Then
            Dim bulkTypeName As String = OMRLIST_GetBulkTypeDisplayName(bulkTypeKey)
            Dim bulkTypeImage As Image = OMRLIST_GetBulkTypeImage(bulkTypeKey)
            Dim allTypeLocked As Boolean = OMRLIST_AreAllLayerItemsOfTypeLocked(bulkTypeKey)

            ' Acts on every layer of the clicked row's type, not just the selection; the Tag
            ' carries the type key instead of an object id.
            Dim lockAllTypeMenuItem As New ToolStripMenuItem() With {
                .Text = If(allTypeLocked,
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.UnlockTypeAll", "Unlock All {0} Objects"), bulkTypeName),
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.LockTypeAll", "Lock All {0} Objects"), bulkTypeName)),
                .Tag = bulkTypeKey,
                .Image = OMRLIST_CreateBulkTypeStateImage(bulkTypeImage, If(allTypeLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked)),
                .ImageScaling = ToolStripItemImageScaling.None,
                .ToolTipText = If(allTypeLocked, OMRLanguageBridge.T("ObjectContextMenu.UnlockTypeAllTip", "Unlock all objects of this type"), OMRLanguageBridge.T("ObjectContextMenu.LockTypeAllTip", "Lock all objects of this type"))
            }
            AddHandler lockAllTypeMenuItem.Click, AddressOf OMRLIST_LockTypeMenuItem_Click

            Dim allTypeHidden As Boolean = OMRLIST_AreAllLayerItemsOfTypeHidden(bulkTypeKey)

            Dim visibilityAllTypeMenuItem As New ToolStripMenuItem() With {
                .Text = If(allTypeHidden,
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.ShowTypeAll", "Show All {0} Objects"), bulkTypeName),
                           String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.HideTypeAll", "Hide All {0} Objects"), bulkTypeName)),
                .Tag = bulkTypeKey,
                .Image = OMRLIST_CreateBulkTypeStateImage(bulkTypeImage, If(allTypeHidden, OMRLIST_ImageHidden, OMRLIST_ImageVisible)),
                .ImageScaling = ToolStripItemImageScaling.None,
                .ToolTipText = If(allTypeHidden, OMRLanguageBridge.T("ObjectContextMenu.ShowTypeAllTip", "Show all objects of this type"), OMRLanguageBridge.T("ObjectContextMenu.HideTypeAllTip", "Hide all objects of this type"))
            }
            AddHandler visibilityAllTypeMenuItem.Click, AddressOf OMRLIST_VisibilityTypeMenuItem_Click

            _classicLayersTypeMenu.Items.Add(lockAllTypeMenuItem)
            _classicLayersTypeMenu.Items.Add(visibilityAllTypeMenuItem)
        End If

        ' The menu opens at the screen point supplied by the caller.
        _classicLayersTypeMenu.Show(screenPoint)
    End Sub
    ''' <summary>
    ''' Only top-level items are visited; separators carry no image and are skipped by the Nothing
    ''' test.
    ''' </summary>
    Private Shared Sub ClassicDisposeMenuItemImages(menu As ContextMenuStrip)
        If menu Is Nothing Then
            Exit Sub
        End If

        For Each item As ToolStripItem In menu.Items
            If item.Image IsNot Nothing Then
                item.Image.Dispose()
                item.Image = Nothing
            End If
        Next
    End Sub

    Private Sub ClassicLayersList_KeyDown(sender As Object, e As KeyEventArgs)
        ' Alt combinations are left to normal processing, and nothing is handled without a
        ' designer.
        If e Is Nothing OrElse e.Alt OrElse UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If
        Dim ownerObjectId As String = ClassicGetSelectedLayerObjectId()
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(ownerObjectId)
        ' With an empty selection the lock lookup is skipped by AndAlso and anyLocked stays False.
        Dim anyLocked As Boolean = selectionObjectIds.Count > 0 AndAlso OMRLIST_IsAnyActionSelectionLocked(ownerObjectId)

        Dim handled As Boolean = False
        If e.Control Then
            ' Copy needs a selection, Cut also needs no locked object, and Paste runs regardless
            ' of selection.
            Select Case e.KeyCode
                Case Keys.C
                    If selectionObjectIds.Count > 0 Then
                        handled = UserControlomrPageDesigner1.CopyRuntimeDesignerObjects(selectionObjectIds)
                    End If
                Case Keys.X
                    If selectionObjectIds.Count > 0 AndAlso Not anyLocked Then
                        handled = UserControlomrPageDesigner1.CutRuntimeDesignerObjects(selectionObjectIds)
                    End If
                Case Keys.V
                    handled = UserControlomrPageDesigner1.PasteRuntimeDesignerObject("")
            End Select
        ElseIf e.KeyCode = Keys.Delete Then
            If selectionObjectIds.Count > 0 AndAlso Not anyLocked Then
                handled = UserControlomrPageDesigner1.DeleteRuntimeDesignerObjects(selectionObjectIds, "")
            End If
        End If

        ' The key is swallowed only when the designer reports success; otherwise the ListView
        ' still processes it normally.
        If handled Then
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    Private Sub ClassicBlankPageContextMenuRequested(sender As Object, e As EventArgs)
        ' The flag must be set before showing so that ClassicPasteOnly_Click later pastes at the
        ' canvas point.
        _classicPasteOnlyUseCanvasPoint = True
        ' The menu opens at the current mouse position rather than at a point taken from the
        ' event.
        ShowClassicPasteOnlyMenu(Cursor.Position)
    End Sub

    Private Sub ShowClassicPasteOnlyMenu(screenPoint As Point)
        If _classicPasteOnlyMenu Is Nothing OrElse _classicPasteOnlyMenu.IsDisposed Then
            _classicPasteOnlyMenu = New ContextMenuStrip() With {
                .Name = "ContextMenuClassicPasteOnly"
            }
            _classicPasteOnlyMenu.ShowImageMargin = True
            _classicPasteOnlyMenu.ShowCheckMargin = False
            _classicPasteOnlyMenu.ImageScalingSize = New Size(28, 28)
        End If

        ' Same dispose-then-clear step as the layers menu, so each show starts from an empty
        ' strip.
        For Each item As ToolStripItem In _classicPasteOnlyMenu.Items
            If item.Image IsNot Nothing Then
                item.Image.Dispose()
                item.Image = Nothing
            End If
        Next
        _classicPasteOnlyMenu.Items.Clear()

        Dim classicPasteOnlyMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem("ClassicPasteOnly",
                                                                                         OMRLanguageBridge.T("ObjectContextMenu.Paste", "Paste"),
                                                                                         "Ctrl+V",
                                                                                         ClassicPasteIconBase64,
                                                                                         AddressOf ClassicPasteOnly_Click)
        ' Without a designer the item is shown but disabled.
        classicPasteOnlyMenuItem.Enabled = (UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.CanPasteRuntimeDesignerObject)
        _classicPasteOnlyMenu.Items.Add(classicPasteOnlyMenuItem)
        _classicPasteOnlyMenu.Show(screenPoint)
    End Sub
    Private Sub ClassicCutObject_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If

        ' The id comes from OMRLIST_ObjectContextMenuObjectId rather than from the row that opened
        ' the menu, and the lock check is repeated because state may change while the menu is
        ' open.
        Dim ownerObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim()
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(ownerObjectId)
        If selectionObjectIds.Count = 0 OrElse OMRLIST_IsAnyActionSelectionLocked(ownerObjectId) Then
            Exit Sub
        End If

        UserControlomrPageDesigner1.CutRuntimeDesignerObjects(selectionObjectIds)
    End Sub

    Private Sub ClassicCopyObject_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If

        ' Copy needs only a non-empty selection; locked objects may be copied.
        Dim ownerObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim()
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(ownerObjectId)
        If selectionObjectIds.Count = 0 Then
            Exit Sub
        End If

        UserControlomrPageDesigner1.CopyRuntimeDesignerObjects(selectionObjectIds)
    End Sub

    Private Sub ClassicPasteObject_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If

        ' A canvas-opened menu pastes at the stored page point in millimetres; a layers-opened
        ' menu, or one without a stored point, uses the designer's default paste.
        If Not _classicObjectMenuOpenedFromLayers AndAlso UserControlomrPageDesigner1.HasClassicRuntimeContextPoint Then
            UserControlomrPageDesigner1.PasteRuntimeDesignerObjectAtPagePoint(UserControlomrPageDesigner1.ClassicRuntimeContextPointXmm, UserControlomrPageDesigner1.ClassicRuntimeContextPointYmm, "")
        Else
            UserControlomrPageDesigner1.PasteRuntimeDesignerObject("")
        End If
    End Sub

    Private Sub ClassicDeleteObject_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If

        Dim ownerObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim()
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(ownerObjectId)
        ' Same guard as Cut: one locked object in the selection blocks the whole delete.
        If selectionObjectIds.Count = 0 OrElse OMRLIST_IsAnyActionSelectionLocked(ownerObjectId) Then
            Exit Sub
        End If

        UserControlomrPageDesigner1.DeleteRuntimeDesignerObjects(selectionObjectIds, "")
    End Sub

    Private Sub ClassicPasteOnly_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing Then
            Exit Sub
        End If

        ' Without a stored context point this falls back to the designer's default paste even when
        ' the canvas flag is set.
        If _classicPasteOnlyUseCanvasPoint AndAlso UserControlomrPageDesigner1.HasClassicRuntimeContextPoint Then
            UserControlomrPageDesigner1.PasteRuntimeDesignerObjectAtPagePoint(UserControlomrPageDesigner1.ClassicRuntimeContextPointXmm, UserControlomrPageDesigner1.ClassicRuntimeContextPointYmm, "")
        Else
            UserControlomrPageDesigner1.PasteRuntimeDesignerObject("")
        End If
    End Sub

    ''' <summary>
    ''' Only the first selected row is used; its Tag id is trimmed, and a missing list, empty
    ''' selection or non-string Tag yields an empty string.
    ''' </summary>
    Private Function ClassicGetSelectedLayerObjectId() As String
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 Then
            Return String.Empty
        End If

        Return If(TryCast(OMRLIST_ListViewDesignerObjects.SelectedItems(0).Tag, String), String.Empty).Trim()
    End Function

    Private Function ClassicCursorIsOverLayersList() As Boolean
        ' A hidden, disposed or missing list can never be under the cursor.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed OrElse Not OMRLIST_ListViewDesignerObjects.Visible Then
            Return False
        End If

        ' The cursor's screen position is converted to list coordinates and tested against the
        ' client area, so the column header and borders fall outside.
        Dim localPoint As Point = OMRLIST_ListViewDesignerObjects.PointToClient(Cursor.Position)
        Return OMRLIST_ListViewDesignerObjects.ClientRectangle.Contains(localPoint)
    End Function
    ''' <summary>
    ''' Each item shows its shortcut text for display only; the keys themselves are handled in
    ''' ClassicLayersList_KeyDown, and the caller owns the returned item and its image.
    ''' </summary>
    Private Function ClassicCreateCommandMenuItem(itemName As String, itemText As String, shortcutText As String, iconBase64 As String, clickHandler As EventHandler) As ToolStripMenuItem
        Dim menuItem As New ToolStripMenuItem() With {
            .Name = itemName,
            .Text = itemText
        }
        ' ShortcutKeyDisplayString only sets the label text; no ShortcutKeys are assigned, so the
        ' menu never handles the key itself.
        menuItem.ShortcutKeyDisplayString = shortcutText
        menuItem.ShowShortcutKeys = True
        menuItem.Image = ClassicCreateImageFromBase64(iconBase64)
        ' SizeToFit scales the icon to the strip's 28 by 28 ImageScalingSize.
        menuItem.ImageScaling = ToolStripItemImageScaling.SizeToFit
        AddHandler menuItem.Click, clickHandler
        Return menuItem
    End Function

    Private Shared Function ClassicCreateImageFromBase64(base64Value As String) As Image
        If String.IsNullOrWhiteSpace(base64Value) Then
            Return Nothing
        End If

        Try
            ' Invalid base64 raises FormatException, and bytes that are not a readable image raise
            ' ArgumentException from Image.FromStream; both give Nothing, and any other exception
            ' reaches the caller.
            Dim imageBytes() As Byte = Convert.FromBase64String(base64Value)
            Using memoryStream As New System.IO.MemoryStream(imageBytes, False)
                Using sourceImage As Image = Image.FromStream(memoryStream)
                    ' The new Bitmap copies the pixels, because an image loaded by
                    ' Image.FromStream needs its stream to stay open; the copy stays valid after
                    ' both Using blocks dispose the stream and the source.
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch exception As ArgumentException
            Return Nothing
        Catch exception As FormatException
            Return Nothing
        End Try
    End Function

    Private Sub OMRTR_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not OMRTR_LanguageHandlerAttached Then
            ' The bridge's event holds a reference to this form until the handler is removed on
            ' close.
            AddHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRTR_LanguageChanged
            OMRTR_LanguageHandlerAttached = True
        End If

        ' The texts are applied once at load, so the form starts in the current language without
        ' waiting for a change event.
        OMRTR_ApplyRuntimeLocalization()
    End Sub

    Private Sub OMRTR_Form_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRTR_LanguageHandlerAttached Then
            RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf OMRTR_LanguageChanged
            OMRTR_LanguageHandlerAttached = False
        End If

        ' Also detaches the property grid's language provider, after the event handler has been
        ' removed.
        OMRTR_RemovePropertyGridLanguageProvider()
    End Sub

    Private Sub OMRTR_LanguageChanged(sender As Object, e As EventArgs)
        ' Without a created handle BeginInvoke cannot be used, and a disposed form has nothing to
        ' update.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Exit Sub
        End If

        If Me.InvokeRequired Then
            Try
                ' The change event may be raised on another thread, so the update is queued to the
                ' UI thread; if the handle goes away between the check and the call, BeginInvoke
                ' throws InvalidOperationException and the update is dropped.
                Me.BeginInvoke(New MethodInvoker(AddressOf OMRTR_ApplyRuntimeLocalization))
            Catch exception As InvalidOperationException
                Exit Sub
            End Try
            Exit Sub
        End If

        OMRTR_ApplyRuntimeLocalization()
    End Sub

    Private Sub OMRTR_ApplyRuntimeLocalization()
        If Me.IsDisposed Then
            Exit Sub
        End If

        ' The generic pass over the form runs first, and the specific steps after it overwrite
        ' texts it cannot resolve on its own.
        OMRLanguageBridge.ApplyLanguage(Me)
        ApplyLocalizedToolTips()
        OMRTR_RebuildNativeMainMenu()
        OMRTR_ApplyRightInspectorLocalization()

        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then
            ' The layers list is rebuilt so row texts pick up the new language.
            OMRLIST_RefreshLayers()
        End If

        If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then
            RuntimeToolboxShelf.ApplyLocalizedToolTips()
        End If

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.ApplyLocalizedLanguage()
        End If

        OMRTR_RefreshPropertyGridLanguage()
    End Sub

    Private Sub OMRTR_RebuildNativeMainMenu()
        ' The native menu is removed and installed again so it is rebuilt with the new texts; if
        ' it was never installed it stays absent.
        If OMRNM_MenuInstalled Then
            OMRNM_RemoveNativeMainMenu()
            OMRNM_InstallNativeMainMenu()
        End If
    End Sub

    Private Sub OMRTR_ApplyRightInspectorLocalization()
        ' Header labels are found by name anywhere in the form's control tree, and each control
        ' that is not found is skipped.
        Dim titleListViewLabel As Control = OMRLIST_FindControlRecursive(Me, "LabelLayersTitleListView")
        If titleListViewLabel IsNot Nothing Then
            titleListViewLabel.Text = OMRLanguageBridge.T("Inspector.Layers", "Layers")
        End If

        Dim titlePropertiesLabel As Control = OMRLIST_FindControlRecursive(Me, "LabelPropertiesTitleListView")
        If titlePropertiesLabel IsNot Nothing Then
            titlePropertiesLabel.Text = OMRLanguageBridge.T("Inspector.Properties", "Properties")
        End If

        If OMRLIST_ColumnName IsNot Nothing Then
            OMRLIST_ColumnName.Text = OMRLanguageBridge.T("Inspector.ColumnName", "Name")
        End If

        If OMRLIST_ColumnType IsNot Nothing Then
            OMRLIST_ColumnType.Text = OMRLanguageBridge.T("Inspector.ColumnType", "Type")
        End If

        If OMRLIST_LabelNoObjectSelected IsNot Nothing Then
            OMRLIST_LabelNoObjectSelected.Text = OMRLanguageBridge.T("Inspector.NoObjectSelected", "Select an object to view its properties.")
        End If

        If OMRLIST_LayersHeaderToolTip IsNot Nothing Then
            ' Tooltips are updated only when the header tooltip component exists.
            OMRLIST_LayersHeaderToolTip.SetToolTip(OMRLIST_ButtonLockAll, OMRLanguageBridge.T("ToolTips.ButtonLayersLockAll", "Lock all objects"))
            OMRLIST_LayersHeaderToolTip.SetToolTip(OMRLIST_ButtonHideAll, OMRLanguageBridge.T("ToolTips.ButtonLayersHideAll", "Hide all objects"))
        End If
    End Sub

End Class
