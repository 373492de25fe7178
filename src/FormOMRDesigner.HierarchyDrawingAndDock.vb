' Draws the custom-painted cells of the designer's object hierarchy list and lets objects inside
' an Empty Object folder be docked to its edges, its center, or Fill it. Each hierarchy row is
' identified by a string tag made of a fixed prefix plus an id, and the static helpers build and
' parse these tags case-insensitively. Docking is installed once, after the form is first shown:
' it hooks the object context menu, the property grid and the page designer's history events, and
' all of these handlers are removed on FormClosed. While a child of an Empty Object is selected in
' the property grid, a custom TypeDescriptionProvider is attached to that object, and it is
' detached whenever the selection changes or the form closes. A dock change made from the menu or
' from the property updates the object's group assignment, raises the layout schema version to at
' least 28, and commits through the page designer.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public Class FormOMRDesigner
    Inherits Form

    Private Const BlenderSideTabLogicalHeight As Integer = 34
    ''' <summary>
    ''' Tags are this prefix followed by an id. The page-border prefix does not begin with the page
    ''' prefix, so a border tag never matches OMRHIER_IsPageTag.
    ''' </summary>
    Private Const OMRHIER_PageTagPrefix As String = "__omr_page__:"
    Private Const OMRHIER_PageBorderTagPrefix As String = "__omr_pageborder__:"
    Private Const OMRHIER_FolderTagPrefix As String = "__omr_folder__:"
    ''' <summary>
    ''' Only recognized when a tag is parsed as a folder. OMRHIER_CreateFolderTag never produces
    ''' this prefix.
    ''' </summary>
    Private Const OMRHIER_LegacyGroupTagPrefix As String = "__omr_group__:"
    Private Const FloatingMagnifierIniLeftKey As String = "Left"
    Private Const FloatingMagnifierIniTopKey As String = "Top"

    ''' <summary>
    ''' The menu is shared by all rows. The id holds the row it was opened on, and both dock
    ''' handlers read it with Nothing treated as empty and surrounding spaces trimmed.
    ''' </summary>
    Private OMRLIST_ObjectContextMenu As ContextMenuStrip
    Private OMRLIST_ObjectContextMenuObjectId As String

    '===========================================================END OF DECLARATIONS AREA=================================================================

    Private Shared Function OMRHIER_GetReadableTextColor(backgroundColor As Color) As Color
        ' Weighted brightness on the 0–255 scale. Pure blue (0,0,255) gives about 29, so the text
        ' is white. Yellow (255,255,0) gives about 226, so the text is dark gray.
        Dim luminance As Double = (0.299 * CDbl(backgroundColor.R)) + (0.587 * CDbl(backgroundColor.G)) + (0.114 * CDbl(backgroundColor.B))
        If Not (luminance < 140) Then
            Return Color.FromArgb(34, 34, 34)
        End If
        Return Color.White
    End Function

    ''' <summary>
    ''' Each cell draws its own top and bottom lines, but only the first column draws a left edge
    ''' and only the last column draws a right edge, so the cells of a row join into one outline.
    ''' The -1 offsets keep every line inside the cell's bounds.
    ''' </summary>
    Private Sub OMRHIER_DrawSelectedHierarchyCellBorder(graphics As Graphics, item As ListViewItem, columnIndex As Integer, bounds As Rectangle)
        If graphics Is Nothing OrElse item Is Nothing Then
            Return
        End If

        Using borderPen As New Pen(OMRLIST_ColorPrimaryLayerSelectionBorder, 1.0!)
            graphics.DrawLine(borderPen, bounds.Left, bounds.Top, bounds.Right - 1, bounds.Top)
            graphics.DrawLine(borderPen, bounds.Left, bounds.Bottom - 1, bounds.Right - 1, bounds.Bottom - 1)
            If columnIndex = 0 Then
                graphics.DrawLine(borderPen, bounds.Left, bounds.Top, bounds.Left, bounds.Bottom - 1)
            End If

            If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso columnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
                graphics.DrawLine(borderPen, bounds.Right - 1, bounds.Top, bounds.Right - 1, bounds.Bottom - 1)
            End If
        End Using
    End Sub

    Private Shared Sub OMRHIER_DrawCenteredHierarchyImage(graphics As Graphics, bounds As Rectangle, imageValue As Image, requestedSize As Integer)
        If graphics Is Nothing OrElse imageValue Is Nothing Then
            Return
        End If

        ' The 8 px floor applies to the cell's inner size, not to the request. For a 20x14 cell
        ' with a request of 16, the inner minimum is 12, so the image is 12 px and is offset by 4
        ' and 1. In a cell 6 high the image is still 8 px, the offset clamps to 0, and the image
        ' runs past the bottom of the cell.
        Dim imageSize As Integer = System.Math.Min(requestedSize, System.Math.Max(8, System.Math.Min(bounds.Width - 2, bounds.Height - 2)))
        Dim imageBounds As New Rectangle(
            bounds.Left + System.Math.Max(0, (bounds.Width - imageSize) \ 2),
            bounds.Top + System.Math.Max(0, (bounds.Height - imageSize) \ 2),
            imageSize,
            imageSize)
        graphics.DrawImage(imageValue, imageBounds)
    End Sub

    ''' <summary>
    ''' Uses the same edge pattern as the selection border, with a dotted light-blue 1.5 px pen, so
    ''' the row under a drag shows one dotted outline.
    ''' </summary>
    Private Sub OMRHIER_DrawDragTargetCellBorder(graphics As Graphics, item As ListViewItem, columnIndex As Integer, bounds As Rectangle)
        If graphics Is Nothing OrElse item Is Nothing Then
            Return
        End If

        Using link As New Pen(Color.FromArgb(74, 186, 255), 1.5!)
            link.DashStyle = DashStyle.Dot
            graphics.DrawLine(link, bounds.Left, bounds.Top, bounds.Right - 1, bounds.Top)
            graphics.DrawLine(link, bounds.Left, bounds.Bottom - 1, bounds.Right - 1, bounds.Bottom - 1)
            If columnIndex = 0 Then
                graphics.DrawLine(link, bounds.Left, bounds.Top, bounds.Left, bounds.Bottom - 1)
            End If

            If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso columnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
                graphics.DrawLine(link, bounds.Right - 1, bounds.Top, bounds.Right - 1, bounds.Bottom - 1)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The tab sits at the top-left and the body starts a quarter of the height lower. For a 16x16
    ''' box, the tab is 8x5 at x+1, and the body starts 4 px down and is 15x11. Only the body gets
    ''' the dark outline.
    ''' </summary>
    Private Shared Sub OMRHIER_DrawFolderGlyph(graphics As Graphics, bounds As Rectangle, folderColor As Color)
        Dim tabHeight As Integer = System.Math.Max(3, bounds.Height \ 3)
        Dim tabRectangle As New Rectangle(
            bounds.Left + 1,
            bounds.Top,
            System.Math.Max(5, bounds.Width \ 2),
            tabHeight)
        Dim bodyOffset As Integer = System.Math.Max(2, bounds.Height \ 4)
        Dim bodyRectangle As New Rectangle(
            bounds.Left,
            bounds.Top + bodyOffset,
            System.Math.Max(1, bounds.Width - 1),
            System.Math.Max(1, bounds.Height - bodyOffset - 1))

        Using fillBrush As New SolidBrush(folderColor)
            graphics.FillRectangle(fillBrush, tabRectangle)
            graphics.FillRectangle(fillBrush, bodyRectangle)
        End Using

        Using borderPen As New Pen(Color.FromArgb(100, 80, 35), 1.0!)
            graphics.DrawRectangle(borderPen, bodyRectangle)
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing if the designer control or its page surface is missing. Every
    ''' layout-dependent method below exits early in that case.
    ''' </summary>
    Private Function OMRHIER_GetCurrentLayout() As OMRTemplateLayoutDefinition
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing Then
            Return Nothing
        End If

        Return UserControlomrPageDesigner1.PageSurface.CurrentLayout
    End Function

    ''' <summary>
    ''' Selects only the first matching row. Other rows keep their current selection, the
    ''' synchronization flag is not set, and the list is not invalidated.
    ''' </summary>
    Private Sub OMRHIER_SelectRowDuringRebuild(targetTag As String)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse String.IsNullOrWhiteSpace(targetTag) Then
            Return
        End If

        For Each item As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
            ' A non-string tag compares as empty, which can never equal the non-blank target.
            If String.Equals(If(TryCast(item.Tag, String), String.Empty), targetTag, StringComparison.OrdinalIgnoreCase) Then
                item.Selected = True
                item.Focused = True
                item.EnsureVisible()
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Every row's Selected value is rewritten, so earlier selections are cleared and every row
    ''' whose tag matches ends up selected. OMRLIST_IsSynchronizingSelection stays True for the
    ''' whole loop, and Finally resets it even if a row throws.
    ''' </summary>
    Private Sub OMRHIER_SelectHierarchyRow(targetTag As String)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse String.IsNullOrWhiteSpace(targetTag) Then
            Return
        End If

        OMRLIST_IsSynchronizingSelection = True
        Try
            For Each item As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
                Dim itemTag As String = If(TryCast(item.Tag, String), String.Empty)
                item.Selected = String.Equals(itemTag, targetTag, StringComparison.OrdinalIgnoreCase)
                If item.Selected Then
                    item.Focused = True
                    item.EnsureVisible()
                End If
            Next
        Finally
            OMRLIST_IsSynchronizingSelection = False
        End Try

        ' Repaints the list so the custom-drawn selection borders follow the new selection.
        OMRLIST_ListViewDesignerObjects.Invalidate()
    End Sub


    ''' <summary>
    ''' A Nothing id yields the bare prefix, which the Is*Tag checks still accept.
    ''' </summary>
    Private Shared Function OMRHIER_CreatePageTag(pageId As String) As String
        Return OMRHIER_PageTagPrefix & If(pageId, String.Empty)
    End Function

    Private Shared Function OMRHIER_CreateFolderTag(folderId As String) As String
        Return OMRHIER_FolderTagPrefix & If(folderId, String.Empty)
    End Function

    Private Shared Function OMRHIER_CreatePageBorderTag(pageId As String) As String
        Return OMRHIER_PageBorderTagPrefix & If(pageId, String.Empty)
    End Function

    Private Shared Function OMRHIER_IsPageBorderTag(tagValue As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tagValue) AndAlso
            tagValue.StartsWith(OMRHIER_PageBorderTagPrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A page tag, a page-border tag, or either folder prefix counts as a hierarchy row. Both
    ''' border and page are tested because neither prefix contains the other.
    ''' </summary>
    Private Shared Function OMRHIER_IsHierarchyTag(tagValue As String) As Boolean
        Return OMRHIER_IsPageTag(tagValue) OrElse OMRHIER_IsPageBorderTag(tagValue) OrElse OMRHIER_IsFolderTag(tagValue)
    End Function

    Private Shared Function OMRHIER_IsPageTag(tagValue As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tagValue) AndAlso
            tagValue.StartsWith(OMRHIER_PageTagPrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function OMRHIER_IsFolderTag(tagValue As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(tagValue) AndAlso
            (
                tagValue.StartsWith(OMRHIER_FolderTagPrefix, StringComparison.OrdinalIgnoreCase) OrElse
                tagValue.StartsWith(OMRHIER_LegacyGroupTagPrefix, StringComparison.OrdinalIgnoreCase)
            )
    End Function

    ''' <summary>
    ''' The current prefix is checked before the legacy one. "__omr_group__:abc" gives "abc", a bare
    ''' folder prefix gives an empty id, and any other tag also gives an empty id.
    ''' </summary>
    Private Shared Function OMRHIER_GetFolderIdFromTag(tagValue As String) As String
        If String.IsNullOrWhiteSpace(tagValue) Then
            Return String.Empty
        End If
        If tagValue.StartsWith(OMRHIER_FolderTagPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return tagValue.Substring(OMRHIER_FolderTagPrefix.Length)
        End If
        If tagValue.StartsWith(OMRHIER_LegacyGroupTagPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return tagValue.Substring(OMRHIER_LegacyGroupTagPrefix.Length)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Precedence is: an Empty Object folder first, then an answer-map folder, then the default
    ''' folder color. With no layout, the default is returned.
    ''' </summary>
    Private Function OMRHIER_GetFolderColor(tagValue As String) As Color
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then
            Return OMRLIST_ColorLayerTypeFolder
        End If
        Dim folderItem As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, OMRHIER_GetFolderIdFromTag(tagValue))
        If folderItem IsNot Nothing AndAlso folderItem.IsEmptyObject Then
            Return OMRLIST_ColorLayerTypeEmptyObject
        End If
        If OMRHIER_IsAnswerMapFolder(folderItem) Then
            Return OMRLIST_ColorAnswerMapFolderFill
        End If
        Return OMRLIST_ColorLayerTypeFolder
    End Function

    ''' <summary>
    ''' A ColorArgb of 0 is treated as unset and falls back to a fixed yellow. Any other value is
    ''' used as a full ARGB color, alpha included.
    ''' </summary>
    Private Shared Function OMRHIER_GetSafeFolderColor(folderItem As OMRDesignGroupLayoutItem) As Color
        If folderItem Is Nothing OrElse folderItem.ColorArgb = 0 Then
            Return Color.FromArgb(255, 214, 102)
        End If
        Return Color.FromArgb(folderItem.ColorArgb)
    End Function

    ''' <summary>
    ''' Set by OMRDOCK_Install so that repeated calls do nothing.
    ''' </summary>
    Private OMRDOCK_Installed As Boolean
    ''' <summary>
    ''' The object that currently carries the custom provider. It is set and cleared together with
    ''' OMRDOCK_PropertyProvider, so at most one object is wrapped at a time.
    ''' </summary>
    Private OMRDOCK_PropertyProviderInstance As Object
    Private OMRDOCK_PropertyProvider As TypeDescriptionProvider
    ''' <summary>
    ''' Stops OMRDOCK_RefreshPropertyDockProvider from running again while it is already in
    ''' progress.
    ''' </summary>
    Private OMRDOCK_IsRefreshingPropertyProvider As Boolean
    ''' <summary>
    ''' These names mark the dynamically added dock items so the next menu opening can find and
    ''' remove them.
    ''' </summary>
    Private Const OMRDOCK_MenuName As String = "OMREmptyChildDockMenu"
    Private Const OMRDOCK_SeparatorName As String = "OMREmptyChildDockSeparator"

    ''' <summary>
    ''' Installation is queued with BeginInvoke so it runs after Shown has finished. If the handle
    ''' cannot accept the call, the InvalidOperationException is ignored and docking is not
    ''' installed.
    ''' </summary>
    Private Sub FormOMRDesigner_EmptyChildDock_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Not IsDisposed AndAlso IsHandleCreated Then
            Try
                BeginInvoke(New MethodInvoker(AddressOf OMRDOCK_Install))
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Detaching the provider stops TypeDescriptor from keeping the custom provider on the last
    ''' selected object after the form is gone.
    ''' </summary>
    Private Sub FormOMRDesigner_EmptyChildDock_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRLIST_ObjectContextMenu IsNot Nothing Then RemoveHandler OMRLIST_ObjectContextMenu.Opening, AddressOf OMRDOCK_ObjectContextMenu_Opening
        If OMRLIST_PropertyGrid IsNot Nothing Then RemoveHandler OMRLIST_PropertyGrid.SelectedObjectsChanged, AddressOf OMRDOCK_PropertyGrid_SelectedObjectsChanged
        OMRDOCK_DetachPropertyDockProvider()
        If UserControlomrPageDesigner1 IsNot Nothing Then
            RemoveHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMRDOCK_UserControl_WebViewReady
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerHistoryCommitting, AddressOf OMRDOCK_RuntimeDesignerHistoryCommitting
            RemoveHandler UserControlomrPageDesigner1.UndoRedoHistoryChanged, AddressOf OMRDOCK_UndoRedoHistoryChanged
        End If
    End Sub

    ''' <summary>
    ''' Each hook removes the handler before adding it, so one subscription per event results even
    ''' if this runs again. The flag is set only after hooking, and then the current grid selection
    ''' and the live constraints are refreshed at once.
    ''' </summary>
    Private Sub OMRDOCK_Install()
        If OMRDOCK_Installed OrElse IsDisposed Then Exit Sub
        OMRLIST_EnsureObjectContextMenu()
        If OMRLIST_ObjectContextMenu IsNot Nothing Then
            RemoveHandler OMRLIST_ObjectContextMenu.Opening, AddressOf OMRDOCK_ObjectContextMenu_Opening
            AddHandler OMRLIST_ObjectContextMenu.Opening, AddressOf OMRDOCK_ObjectContextMenu_Opening
        End If
        If OMRLIST_PropertyGrid IsNot Nothing Then
            RemoveHandler OMRLIST_PropertyGrid.SelectedObjectsChanged, AddressOf OMRDOCK_PropertyGrid_SelectedObjectsChanged
            AddHandler OMRLIST_PropertyGrid.SelectedObjectsChanged, AddressOf OMRDOCK_PropertyGrid_SelectedObjectsChanged
        End If
        If UserControlomrPageDesigner1 IsNot Nothing Then
            RemoveHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMRDOCK_UserControl_WebViewReady
            AddHandler UserControlomrPageDesigner1.WebViewReady, AddressOf OMRDOCK_UserControl_WebViewReady
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerHistoryCommitting, AddressOf OMRDOCK_RuntimeDesignerHistoryCommitting
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerHistoryCommitting, AddressOf OMRDOCK_RuntimeDesignerHistoryCommitting
            RemoveHandler UserControlomrPageDesigner1.UndoRedoHistoryChanged, AddressOf OMRDOCK_UndoRedoHistoryChanged
            AddHandler UserControlomrPageDesigner1.UndoRedoHistoryChanged, AddressOf OMRDOCK_UndoRedoHistoryChanged
        End If
        OMRDOCK_Installed = True
        OMRDOCK_RefreshPropertyDockProvider()
        OMRDOCK_PushLiveConstraintsAsync()
    End Sub

    Private Sub OMRDOCK_UserControl_WebViewReady(sender As Object, e As EventArgs)
        OMRDOCK_PushLiveConstraintsAsync()
    End Sub

    ''' <summary>
    ''' The work is deferred to the message loop, so the provider and constraints are rebuilt after
    ''' the history change has been handled. A disposed form or a missing handle skips it.
    ''' </summary>
    Private Sub OMRDOCK_UndoRedoHistoryChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                             OMRDOCK_RefreshPropertyDockProvider()
                                             OMRDOCK_PushLiveConstraintsAsync()
                                         End Sub))
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' The child rules are applied to the layout here, in the committing handler, before control
    ''' returns to the page designer.
    ''' </summary>
    Private Sub OMRDOCK_RuntimeDesignerHistoryCommitting(sender As Object, e As EventArgs)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Exit Sub
        Dim changed As Boolean = OMRDOCK_ApplyAllChildRules(layout)
        ' Math.Max never lowers the version. A version of 25 becomes 28, and a version of 30 stays
        ' 30.
        If changed Then layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        If IsHandleCreated AndAlso Not IsDisposed Then
            Try
                BeginInvoke(New MethodInvoker(Sub()
                                             End Sub))
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    Private Sub OMRDOCK_PropertyGrid_SelectedObjectsChanged(sender As Object, e As EventArgs)
        OMRDOCK_RefreshPropertyDockProvider()
    End Sub

    ''' <summary>
    ''' The old provider is always detached first. A new one is attached only when the selected
    ''' object has a non-blank id, a group assignment exists, and the parent group is an Empty
    ''' Object. Otherwise no provider remains.
    ''' </summary>
    Private Sub OMRDOCK_RefreshPropertyDockProvider()
        If OMRDOCK_IsRefreshingPropertyProvider Then Exit Sub
        OMRDOCK_IsRefreshingPropertyProvider = True
        Try
            OMRDOCK_DetachPropertyDockProvider()
            If OMRLIST_PropertyGrid Is Nothing Then Exit Sub
            Dim selected As Object = OMRLIST_PropertyGrid.SelectedObject
            If selected Is Nothing Then Exit Sub
            Dim objectId As String = OMRLIST_GetCurrentSelectedObjectId()
            If String.IsNullOrWhiteSpace(objectId) Then Exit Sub
            Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
            If layout Is Nothing Then Exit Sub
            Dim assignment As OMRObjectGroupAssignment = OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
            If assignment Is Nothing OrElse String.IsNullOrWhiteSpace(assignment.GroupId) Then Exit Sub
            Dim parent As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, assignment.GroupId)
            If parent Is Nothing OrElse Not parent.IsEmptyObject Then Exit Sub
            ' The existing provider is captured before AddProvider, so the custom provider
            ' receives the provider it wraps.
            Dim originalProvider As TypeDescriptionProvider = TypeDescriptor.GetProvider(selected)
            Dim provider As New OMRDOCK_TypeDescriptionProvider(Me, objectId, selected.GetType(), originalProvider)
            TypeDescriptor.AddProvider(provider, selected)
            OMRDOCK_PropertyProviderInstance = selected
            OMRDOCK_PropertyProvider = provider
            ' Refreshing TypeDescriptor and then the grid makes the grid pick up the wrapped
            ' property descriptors.
            TypeDescriptor.Refresh(selected)
            OMRLIST_PropertyGrid.Refresh()
        Finally
            OMRDOCK_IsRefreshingPropertyProvider = False
        End Try
    End Sub

    ''' <summary>
    ''' Both fields are cleared on every path. If only one of them was set, nothing is removed from
    ''' TypeDescriptor.
    ''' </summary>
    Private Sub OMRDOCK_DetachPropertyDockProvider()
        If OMRDOCK_PropertyProviderInstance Is Nothing OrElse OMRDOCK_PropertyProvider Is Nothing Then
            OMRDOCK_PropertyProviderInstance = Nothing
            OMRDOCK_PropertyProvider = Nothing
            Exit Sub
        End If
        Try
            TypeDescriptor.RemoveProvider(OMRDOCK_PropertyProvider, OMRDOCK_PropertyProviderInstance)
            TypeDescriptor.Refresh(OMRDOCK_PropertyProviderInstance)
        Catch ex As InvalidOperationException
        Finally
            OMRDOCK_PropertyProviderInstance = Nothing
            OMRDOCK_PropertyProvider = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns None when there is no layout, no assignment, or a stored integer that is not a
    ''' defined OMREmptyChildDockMode value.
    ''' </summary>
    Private Function OMRDOCK_GetObjectDockMode(objectId As String) As OMREmptyChildDockMode
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Return OMREmptyChildDockMode.None
        Dim assignment As OMRObjectGroupAssignment = OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
        If assignment Is Nothing Then Return OMREmptyChildDockMode.None
        If Not [Enum].IsDefined(GetType(OMREmptyChildDockMode), assignment.EmptyDockMode) Then Return OMREmptyChildDockMode.None
        Return assignment.EmptyDockMode
    End Function

    ''' <summary>
    ''' Applies a mode to one object, and only if its parent group is an Empty Object. A rejected
    ''' Fill shows a message and refreshes the grid so it shows the unchanged mode again.
    ''' </summary>
    Private Sub OMRDOCK_SetObjectDockModeFromProperty(objectId As String, requestedMode As OMREmptyChildDockMode)
        If String.IsNullOrWhiteSpace(objectId) Then Exit Sub
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Exit Sub
        Dim assignment As OMRObjectGroupAssignment = OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
        If assignment Is Nothing Then Exit Sub
        Dim parent As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(layout, assignment.GroupId)
        If parent Is Nothing OrElse Not parent.IsEmptyObject Then Exit Sub
        If requestedMode = OMREmptyChildDockMode.Fill AndAlso Not OMRDOCK_ObjectSupportsFill(layout, objectId) Then
            MessageBox.Show(Me,
                            OMRMessageBoxText.T("M030", "Fill is unavailable for this object type because its resize behavior or geometry is protected."),
                            OMRMessageBoxText.T("M031", "Dock Fill"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            If OMRLIST_PropertyGrid IsNot Nothing Then OMRLIST_PropertyGrid.Refresh()
            Exit Sub
        End If
        Dim changed As Boolean = False
        If assignment.EmptyDockMode <> requestedMode Then
            assignment.EmptyDockMode = requestedMode
            changed = True
        End If
        ' Any mode other than None arms containment. Choosing None leaves EmptyContainmentArmed as
        ' it was.
        If requestedMode <> OMREmptyChildDockMode.None AndAlso Not assignment.EmptyContainmentArmed Then
            assignment.EmptyContainmentArmed = True
            changed = True
        End If
        If OMRDOCK_ApplyChildRule(layout, objectId, requestedMode <> OMREmptyChildDockMode.None) Then changed = True
        ' The commit and the grid refresh happen only when the mode, the arming, or the child rule
        ' actually changed something. Re-selecting the current mode commits nothing.
        If changed Then
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
            If UserControlomrPageDesigner1 IsNot Nothing Then UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Change Empty child Dock")
            If OMRLIST_PropertyGrid IsNot Nothing Then OMRLIST_PropertyGrid.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' The dock submenu is rebuilt on each opening. The items added on the previous opening are
    ''' removed first so they do not stack up. The submenu is added only when the whole action
    ''' selection shares one Empty Object parent.
    ''' </summary>
    Private Sub OMRDOCK_ObjectContextMenu_Opening(sender As Object, e As CancelEventArgs)
        Dim menu As ContextMenuStrip = TryCast(sender, ContextMenuStrip)
        If menu Is Nothing Then Exit Sub
        OMRDOCK_RemoveDynamicDockMenu(menu)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Exit Sub
        Dim clickedObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim()
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(clickedObjectId)
        If selectionObjectIds Is Nothing OrElse selectionObjectIds.Count = 0 Then Exit Sub
        Dim parent As OMRDesignGroupLayoutItem = OMRDOCK_GetCommonEmptyParent(layout, selectionObjectIds)
        If parent Is Nothing Then Exit Sub
        Dim currentMode As OMREmptyChildDockMode = OMREmptyChildDockMode.None
        ' A check mark appears only when every selected object has the same mode. A mixed
        ' selection shows no check.
        Dim hasCommonMode As Boolean = OMRDOCK_TryGetCommonDockMode(layout, selectionObjectIds, currentMode)
        Dim dockMenu As New ToolStripMenuItem("Dock in Empty") With {.Name = OMRDOCK_MenuName}
        dockMenu.ToolTipText = "Attach the selected child object(s) to an edge, the center, or Fill the current Empty Object."
        OMRDOCK_AddDockMenuItem(dockMenu, "None", OMREmptyChildDockMode.None, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.None)
        dockMenu.DropDownItems.Add(New ToolStripSeparator())
        OMRDOCK_AddDockMenuItem(dockMenu, "Left", OMREmptyChildDockMode.Left, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.Left)
        OMRDOCK_AddDockMenuItem(dockMenu, "Right", OMREmptyChildDockMode.Right, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.Right)
        OMRDOCK_AddDockMenuItem(dockMenu, "Center", OMREmptyChildDockMode.Center, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.Center)
        OMRDOCK_AddDockMenuItem(dockMenu, "Top", OMREmptyChildDockMode.Top, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.Top)
        OMRDOCK_AddDockMenuItem(dockMenu, "Bottom", OMREmptyChildDockMode.Bottom, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.Bottom)
        dockMenu.DropDownItems.Add(New ToolStripSeparator())
        ' Fill stays visible but is disabled unless every selected object supports it.
        Dim fillSupported As Boolean = OMRDOCK_AllObjectsSupportFill(layout, selectionObjectIds)
        OMRDOCK_AddDockMenuItem(dockMenu, "Fill", OMREmptyChildDockMode.Fill, hasCommonMode AndAlso currentMode = OMREmptyChildDockMode.Fill, fillSupported)
        Dim separator As New ToolStripSeparator() With {.Name = OMRDOCK_SeparatorName}
        menu.Items.Add(separator)
        menu.Items.Add(dockMenu)
    End Sub

    Private Sub OMRDOCK_AddDockMenuItem(parentMenu As ToolStripMenuItem, caption As String, mode As OMREmptyChildDockMode, isChecked As Boolean, Optional isEnabled As Boolean = True)
        If parentMenu Is Nothing Then Exit Sub
        ' The mode is stored in Tag as an Integer. The click handler converts it back and
        ' validates it with Enum.IsDefined.
        Dim item As New ToolStripMenuItem(caption) With {.Tag = CInt(mode), .Checked = isChecked, .CheckOnClick = False, .Enabled = isEnabled}
        AddHandler item.Click, AddressOf OMRDOCK_DockMenuItem_Click
        parentMenu.DropDownItems.Add(item)
    End Sub

    Private Shared Sub OMRDOCK_RemoveDynamicDockMenu(menu As ContextMenuStrip)
        If menu Is Nothing Then Exit Sub
        ' The loop runs backward because RemoveAt shifts later indexes. Each removed item is also
        ' disposed.
        For i As Integer = menu.Items.Count - 1 To 0 Step -1
            Dim item As ToolStripItem = menu.Items(i)
            If item Is Nothing Then Continue For
            If String.Equals(item.Name, OMRDOCK_MenuName, StringComparison.Ordinal) OrElse
               String.Equals(item.Name, OMRDOCK_SeparatorName, StringComparison.Ordinal) Then
                menu.Items.RemoveAt(i)
                item.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' The selection and the common Empty parent are resolved again at click time, not carried over
    ''' from menu opening. Fill support is also checked again before any assignment is changed.
    ''' </summary>
    Private Sub OMRDOCK_DockMenuItem_Click(sender As Object, e As EventArgs)
        Dim item As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse item.Tag Is Nothing Then Exit Sub
        Dim intMode As Integer
        Try
            intMode = Convert.ToInt32(item.Tag, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Exit Sub
        End Try
        If Not [Enum].IsDefined(GetType(OMREmptyChildDockMode), intMode) Then Exit Sub
        Dim requestedMode As OMREmptyChildDockMode = CType(intMode, OMREmptyChildDockMode)
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Exit Sub
        Dim clickedObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim()
        Dim selectionObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(clickedObjectId)
        If selectionObjectIds Is Nothing OrElse selectionObjectIds.Count = 0 Then Exit Sub
        Dim parent As OMRDesignGroupLayoutItem = OMRDOCK_GetCommonEmptyParent(layout, selectionObjectIds)
        If parent Is Nothing Then Exit Sub
        If requestedMode = OMREmptyChildDockMode.Fill AndAlso Not OMRDOCK_AllObjectsSupportFill(layout, selectionObjectIds) Then Exit Sub
        Dim changed As Boolean = False
        ' Each object gets the same mode, arming and child-rule update as in
        ' OMRDOCK_SetObjectDockModeFromProperty. A missing assignment skips only that object.
        For Each objectId As String In selectionObjectIds
            Dim assignment As OMRObjectGroupAssignment = OMRDesignHierarchy.FindObjectGroupAssignment(layout, objectId)
            If assignment Is Nothing Then Continue For
            If assignment.EmptyDockMode <> requestedMode Then
                assignment.EmptyDockMode = requestedMode
                changed = True
            End If
            If requestedMode <> OMREmptyChildDockMode.None AndAlso Not assignment.EmptyContainmentArmed Then
                assignment.EmptyContainmentArmed = True
                changed = True
            End If
            If OMRDOCK_ApplyChildRule(layout, objectId, requestedMode <> OMREmptyChildDockMode.None) Then changed = True
        Next
        ' One commit covers the whole selection, so a multi-object dock change is recorded as a
        ' single history step.
        If changed Then
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
            UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Change Empty child Dock")
        End If
    End Sub

End Class
