' Draws and lays out the form's layers list and wires classic clipboard context menus onto it and
' the page designer. The list is owner-drawn one sub item at a time. Its four column widths are
' set from the client width, and user column resizing is cancelled. The right inspector's split
' container is made to fill its host, then the splitter is set to the remembered distance or to
' half the height. The flags OMRLIST_IsUpdatingColumnWidths and OMRLIST_LayoutNormalizationRunning
' let the code's own layout changes pass through handlers that would otherwise block or record
' them. The clipboard menus are installed after the form is shown, closed on a left click on the
' canvas, and disposed when the form closes.
Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Paints one cell of a layers row. It fills the background, then draws the column's icon or
    ''' text, then a selection border or a focus rectangle. Each cell draws its own share of the
    ''' border, so the cells together outline the whole row.
    ''' </summary>
    Private Sub OMRLIST_ListView_DrawSubItem(ByVal sender As Object, ByVal e As DrawListViewSubItemEventArgs)
        If e.Item Is Nothing OrElse e.SubItem Is Nothing Then
            Return
        End If

        Dim itemObjectId As String = OMRLIST_GetLayerItemObjectId(e.Item)
        ' The primary selection is matched by object id without regard to case. An empty id never
        ' counts as primary.
        Dim isPrimarySelected As Boolean = itemObjectId.Length > 0 AndAlso String.Equals(itemObjectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase)
        ' When no logical primary id is set, the list view's own Selected state decides which row
        ' is primary.
        If String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then
            isPrimarySelected = e.Item.Selected
        End If
        Dim isSecondarySelected As Boolean = Not isPrimarySelected AndAlso OMRLIST_IsSecondaryLayerSelection(e.Item)
        Dim isAnySelected As Boolean = isPrimarySelected OrElse isSecondarySelected
        ' Unselected rows alternate their fill by index: even rows use the layers background and
        ' odd rows use the alternate fill.
        Dim rowBackColor As Color = If(e.Item.Index Mod 2 = 0, OMRLIST_ColorLayersBackground, OMRLIST_ColorAlternateRowFill)
        Dim fillColor As Color = If(isPrimarySelected, OMRLIST_ColorSelectedLayerFill, If(isSecondarySelected, OMRLIST_GetSecondarySelectionFillColor(e.Item), rowBackColor))
        Dim fillBounds As Rectangle = e.Bounds
        ' The last column's fill is stretched to the client's right edge so that no unpainted
        ' strip is left past the final column. For example, with cell left 200 and right 260,
        ' client right 320, items present and a 17-pixel scrollbar, the edge becomes 303 and the
        ' width max(60, 103) = 103.
        If Not OMRLIST_ListViewDesignerObjects Is Nothing AndAlso e.ColumnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
            Dim clientRight As Integer = OMRLIST_ListViewDesignerObjects.ClientRectangle.Right
            ' Room for the vertical scrollbar is kept only when the list has items.
            If OMRLIST_ListViewDesignerObjects.Items.Count > 0 Then
                clientRight = clientRight - SystemInformation.VerticalScrollBarWidth
            End If
            clientRight = Math.Max(e.Bounds.Right, clientRight)
            fillBounds.Width = Math.Max(e.Bounds.Width, clientRight - e.Bounds.Left)
        End If

        Using fillBrush As New SolidBrush(fillColor)
            e.Graphics.FillRectangle(fillBrush, fillBounds)
        End Using

        Select Case e.ColumnIndex
            Case 0
                ' Only a value equal to OMRLIST_StateVisible (ignoring case) shows the visible
                ' icon. Any other text, including empty, shows the hidden icon.
                Dim VisibleImage As Image = If(String.Equals(e.SubItem.Text, OMRLIST_StateVisible, StringComparison.OrdinalIgnoreCase), OMRLIST_ImageVisible, OMRLIST_ImageHidden)
                OMRLIST_DrawCenteredLayerIcon(e.Graphics, e.Bounds, VisibleImage)
            Case 1
                Dim LockedImage As Image = If(String.Equals(e.SubItem.Text, OMRLIST_StateLocked, StringComparison.OrdinalIgnoreCase), OMRLIST_ImageLocked, OMRLIST_ImageUnlocked)
                OMRLIST_DrawCenteredLayerIcon(e.Graphics, e.Bounds, LockedImage)
            Case 2
                ' The name text is inset 6 pixels on each side. It is truncated with an ellipsis,
                ' and NoPrefix keeps an ampersand from being drawn as a mnemonic underline.
                Dim textBounds As Rectangle = Rectangle.Inflate(e.Bounds, -6, 0)
                TextRenderer.DrawText(e.Graphics, e.SubItem.Text, OMRLIST_ListViewDesignerObjects.Font, textBounds, OMRLIST_ColorBodyText, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix)
            Case 3
                Dim TypeImage As Image
                ' The type text is compared to each known type name without regard to case.
                If String.Equals(e.SubItem.Text, OMRLIST_TypeFrame, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageFrame
                ElseIf String.Equals(e.SubItem.Text, OMRLIST_TypeShape, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageShape
                ElseIf String.Equals(e.SubItem.Text, OMRLIST_TypeText, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageText
                ElseIf String.Equals(e.SubItem.Text, OMRLIST_TypeBubbleGrid, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageBubbleGrid
                ElseIf String.Equals(e.SubItem.Text, OMRLIST_TypeImage, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageImageObject
                ElseIf String.Equals(e.SubItem.Text, OMRLIST_TypeBarcode, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageBarcode
                ElseIf String.Equals(e.SubItem.Text, OMRLIST_TypeRegistrationMark, StringComparison.OrdinalIgnoreCase) Then
                    TypeImage = OMRLIST_ImageRegistrationMark
                Else
                    TypeImage = OMRLIST_ImageLine
                End If
                OMRLIST_DrawCenteredLayerIcon(e.Graphics, e.Bounds, TypeImage)
        End Select

        ' Unselected cells draw no border. Only the focused row gets a dashed rectangle, drawn
        ' once during the last column's pass so that it spans the whole row.
        If Not isAnySelected Then
            If e.Item.Focused AndAlso Not OMRLIST_ListViewDesignerObjects Is Nothing AndAlso e.ColumnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
                Dim focusRectangle As Rectangle = e.Item.Bounds
                ' The focus rectangle runs from the item's left edge to the stretched fill's right
                ' edge. Width and height lose one pixel so the right and bottom edges stay inside
                ' the row. Both are clamped to at least 1.
                focusRectangle.Width = Math.Max(1, fillBounds.Right - focusRectangle.Left - 1)
                focusRectangle.Height = Math.Max(1, focusRectangle.Height - 1)
                Using focusPen As New Pen(OMRLIST_ColorSecondarySelectedLayerBorder, 1.0F)
                    focusPen.DashStyle = Drawing2D.DashStyle.Dash
                    e.Graphics.DrawRectangle(focusPen, focusRectangle)
                End Using
            End If
            Return
        End If

        ' Primary and secondary selections differ only in border colour here. Their fill was
        ' already chosen above.
        Dim borderColor As Color = If(isPrimarySelected, OMRLIST_ColorSelectedLayerBorder, OMRLIST_ColorSecondarySelectedLayerBorder)
        Using selectionPen As New Pen(borderColor, 1.0F)
            Dim leftEdge As Integer = e.Bounds.Left
            Dim rightEdge As Integer = fillBounds.Right - 1
            Dim top As Integer = e.Bounds.Top
            Dim bottom As Integer = e.Bounds.Bottom - 1
            e.Graphics.DrawLine(selectionPen, leftEdge, top, rightEdge, top)
            e.Graphics.DrawLine(selectionPen, leftEdge, bottom, rightEdge, bottom)
            ' The left edge is drawn only by the first column and the right edge only by the last.
            ' Every column draws the top and bottom, so the row reads as one box.
            If e.ColumnIndex = 0 Then
                e.Graphics.DrawLine(selectionPen, leftEdge, top, leftEdge, bottom)
            End If
            If e.ColumnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
                e.Graphics.DrawLine(selectionPen, rightEdge, top, rightEdge, bottom)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Cancels every user resize of a known column by putting back its current width. The flag
    ''' skips this while OMRLIST_UpdateListColumnWidths assigns widths itself.
    ''' </summary>
    Private Sub OMRLIST_ListView_ColumnWidthChanging(ByVal sender As Object, ByVal e As ColumnWidthChangingEventArgs)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_IsUpdatingColumnWidths Then
            Return
        End If

        If e.ColumnIndex < 0 OrElse e.ColumnIndex >= OMRLIST_ListViewDesignerObjects.Columns.Count Then
            Return
        End If

        e.Cancel = True
        e.NewWidth = OMRLIST_ListViewDesignerObjects.Columns(e.ColumnIndex).Width
    End Sub

    Private Sub OMRLIST_ListView_Resize(ByVal sender As Object, ByVal e As EventArgs)
        OMRLIST_UpdateListColumnWidths()
    End Sub

    ''' <summary>
    ''' Hides the scrollbar as soon as the list handle exists. The width update is queued with the
    ''' form's BeginInvoke, which needs the form's handle, so it runs after the current message
    ''' instead of inside handle creation.
    ''' </summary>
    Private Sub OMRLIST_ListView_HandleCreated(ByVal sender As Object, ByVal e As EventArgs)
        OMRLIST_HideHorizontalScrollbar()
        If IsHandleCreated AndAlso Not IsDisposed Then
            BeginInvoke(New MethodInvoker(AddressOf OMRLIST_UpdateListColumnWidths))
        End If
    End Sub

    ''' <summary>
    ''' Sets the four column widths from the client width. Visible, locked and type get fixed
    ''' widths, and the name column takes what is left, floored at 0. For example, a client width of
    ''' 300 gives a target of 299 and a name width of 299 − 36 − 36 − 54 = 173. A width of 150 gives
    ''' 149 − 26 − 26 − 50 = 47.
    ''' </summary>
    Private Sub OMRLIST_UpdateListColumnWidths()
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ColumnVisible Is Nothing OrElse OMRLIST_ColumnLocked Is Nothing OrElse OMRLIST_ColumnName Is Nothing OrElse OMRLIST_ColumnType Is Nothing Then
            Return
        End If

        Dim availableWidth As Integer = OMRLIST_ListViewDesignerObjects.ClientSize.Width
        ' A zero or negative client width, as before layout, leaves the widths unchanged.
        If availableWidth <= 0 Then
            Return
        End If

        ' One pixel is held back from the client width so the column total stays just inside it.
        Dim targetClientWidth As Integer = Math.Max(0, availableWidth - 1)
        Dim visibleWidth As Integer = 36
        Dim lockedWidth As Integer = 36
        Dim typeWidth As Integer = 54
        If targetClientWidth < 170 Then
            visibleWidth = 30
            lockedWidth = 30
            typeWidth = 50
        End If
        ' This check comes after the one above, so below 170 its widths
        ' always win.
        If targetClientWidth < 170 Then
            visibleWidth = 26
            lockedWidth = 26
            typeWidth = 50
        End If
        Dim nameWidth As Integer = Math.Max(0, targetClientWidth - visibleWidth - lockedWidth - typeWidth)

        ' The flag tells OMRLIST_ListView_ColumnWidthChanging to let these assignments through.
        ' Finally clears it even if a width assignment throws.
        OMRLIST_IsUpdatingColumnWidths = True
        Try
            OMRLIST_ColumnVisible.Width = visibleWidth
            OMRLIST_ColumnLocked.Width = lockedWidth
            OMRLIST_ColumnName.Width = nameWidth
            OMRLIST_ColumnType.Width = typeWidth
        Finally
            OMRLIST_IsUpdatingColumnWidths = False
        End Try

        ' Changing column widths can make the scrollbar appear again, so it is hidden again here.
        OMRLIST_HideHorizontalScrollbar()
    End Sub

    Private Sub OMRLIST_HideHorizontalScrollbar()
        ' The call works on the native window handle, so it is skipped until that handle exists.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse Not OMRLIST_ListViewDesignerObjects.IsHandleCreated Then
            Return
        End If

        OMRLIST_ShowScrollBar(OMRLIST_ListViewDesignerObjects.Handle, 0, False)
    End Sub

    Private Sub OMRLIST_SplitContainerRight_SizeChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Splitter resizing is skipped during the startup layout pass and while the question paper
        ' UI is shown or changing.
        If IsStartupLayoutPassActive OrElse QuestionPaperUiVisibilityTransitioning OrElse QuestionPaperUiVisibilityActive Then Return
        OMRLIST_ApplySafeSplitterDistance()
    End Sub

    Private Sub OMRLIST_SplitContainerRight_SplitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs)
        ' Normalization sets SplitterDistance to 0 itself. Skipping here keeps that temporary
        ' value from being stored as the user's preferred distance.
        If QuestionPaperUiVisibilityTransitioning OrElse QuestionPaperUiVisibilityActive OrElse OMRLIST_LayoutNormalizationRunning Then
            Return
        End If

        If OMRLIST_SplitContainerRight Is Nothing OrElse OMRLIST_SplitContainerRight.IsDisposed Then
            Return
        End If

        ' A user drag becomes the preferred distance that OMRLIST_ApplySafeSplitterDistance
        ' restores later.
        OMRLIST_PreferredSplitterDistance = Math.Max(0, OMRLIST_SplitContainerRight.SplitterDistance)
        OMRLIST_SplitterDistanceInitialized = True
    End Sub

    Private Sub OMRLIST_RightInspectorHost_Resize(ByVal sender As Object, ByVal e As EventArgs)
        If IsStartupLayoutPassActive OrElse QuestionPaperUiVisibilityTransitioning OrElse QuestionPaperUiVisibilityActive Then Return
        OMRLIST_NormalizeRightInspectorLayout()
    End Sub

    ''' <summary>
    ''' Returns the first table in the current layout whose Id equals objectId, ignoring case. It
    ''' returns Nothing for a blank id, for any missing link in the designer, surface, layout and
    ''' tables chain, or when no table matches.
    ''' </summary>
    Private Function OMRLIST_FindTableById(ByVal objectId As String) As OMRTableLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing OrElse UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse UserControlomrPageDesigner1.PageSurface.CurrentLayout.Tables Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each OMRTable As OMRTableLayoutItem In UserControlomrPageDesigner1.PageSurface.CurrentLayout.Tables
            If Not OMRTable Is Nothing AndAlso String.Equals(OMRTable.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return OMRTable
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing converts to an empty string, so a null id falls through to the blank-id case and
    ''' returns Nothing.
    ''' </summary>
    Private Function OMRLIST_FindTableById(ByVal objectId As Object) As OMRTableLayoutItem
        Return OMRLIST_FindTableById(Convert.ToString(objectId))
    End Function

    ''' <summary>
    ''' Builds a 24×24 layers glyph from three outlined 18×12 rectangles placed at 2, 4 and 6
    ''' pixels, so each later one overlaps the last. The caller owns the returned bitmap.
    ''' </summary>
    Private Function OMRLIST_CreateLayersPanelIcon() As Image
        Dim Bitmap As New Bitmap(24, 24)
        Using g As Graphics = Graphics.FromImage(Bitmap)
            Using OutlinePen As New Pen(Color.FromArgb(48, 54, 61), 1.0F)
                Using FillBrush As New SolidBrush(Color.FromArgb(226, 139, 239))
                    g.Clear(Color.Transparent)
                    For index As Integer = 0 To 2
                        Dim offset As Integer = 2 + index * 2
                        Dim LayerRectangle As New Rectangle(offset, offset, 18, 12)
                        g.FillRectangle(FillBrush, LayerRectangle)
                        g.DrawRectangle(OutlinePen, LayerRectangle)
                    Next index
                End Using
            End Using
        End Using
        Return Bitmap
    End Function

    ''' <summary>
    ''' Builds a 24×24 properties glyph: an outlined 20×20 sheet with three rows at y = 6, 11 and
    ''' 16. Each row is a 4×3 swatch followed by a line one pixel lower. The caller owns the
    ''' returned bitmap.
    ''' </summary>
    Private Function OMRLIST_CreatePropertiesPanelIcon() As Image
        Dim Bitmap As New Bitmap(24, 24)
        Using g As Graphics = Graphics.FromImage(Bitmap)
            Using OutlinePen As New Pen(Color.FromArgb(48, 54, 61), 1.0F)
                Using FillBrush As New SolidBrush(Color.FromArgb(238, 238, 238))
                    Using ControlBrush As New SolidBrush(Color.FromArgb(74, 186, 255))
                        g.Clear(Color.Transparent)
                        Dim MasterRectangle As New Rectangle(2, 2, 20, 20)
                        g.FillRectangle(FillBrush, MasterRectangle)
                        g.DrawRectangle(OutlinePen, MasterRectangle)
                        For index As Integer = 0 To 2
                            Dim RowTop As Integer = 6 + index * 5
                            g.FillRectangle(ControlBrush, New Rectangle(5, RowTop, 4, 3))
                            g.DrawLine(OutlinePen, 11, RowTop + 1, 19, RowTop + 1)
                        Next index
                    End Using
                End Using
            End Using
        End Using
        Return Bitmap
    End Function

    ''' <summary>
    ''' Makes the inspector host, split container, panels and list fill their parents with no
    ''' minimum sizes. It then lays out from the grandparent down and reapplies the splitter
    ''' distance and column widths. The running flag stops re-entry from the resize and splitter
    ''' events this causes.
    ''' </summary>
    Private Sub OMRLIST_NormalizeRightInspectorLayout()
        If QuestionPaperUiVisibilityTransitioning OrElse QuestionPaperUiVisibilityActive OrElse OMRLIST_LayoutNormalizationRunning OrElse PanelRightInspectorHost Is Nothing OrElse PanelRightInspectorHost.IsDisposed Then
            Return
        End If

        OMRLIST_LayoutNormalizationRunning = True
        Try
            PanelRightInspectorHost.Dock = DockStyle.Fill
            PanelRightInspectorHost.AutoSize = False
            PanelRightInspectorHost.MinimumSize = New Drawing.Size(0, 0)
            PanelRightInspectorHost.MaximumSize = Drawing.Size.Empty
            PanelRightInspectorHost.Margin = New Padding(0)

            If Not OMRLIST_SplitContainerRight Is Nothing AndAlso Not OMRLIST_SplitContainerRight.IsDisposed Then
                ' The current distance is saved before it is set to 0 below, but only once a real
                ' distance has been recorded.
                If OMRLIST_SplitterDistanceInitialized Then
                    OMRLIST_PreferredSplitterDistance = Math.Max(0, OMRLIST_SplitContainerRight.SplitterDistance)
                End If

                ' Both minimum sizes are zeroed first, so the extent check below only fails when
                ' the client is smaller than the splitter.
                OMRLIST_SplitContainerRight.Panel1MinSize = 0
                OMRLIST_SplitContainerRight.Panel2MinSize = 0

                Dim totalExtent As Integer = If(OMRLIST_SplitContainerRight.Orientation = Orientation.Vertical, _
                                                OMRLIST_SplitContainerRight.ClientSize.Width, _
                                                OMRLIST_SplitContainerRight.ClientSize.Height)
                Dim availableExtent As Integer = totalExtent - OMRLIST_SplitContainerRight.SplitterWidth - OMRLIST_SplitContainerRight.Panel2MinSize
                If availableExtent < OMRLIST_SplitContainerRight.Panel1MinSize Then
                    ' This Return still runs the Finally block, which clears the running flag.
                    Return
                End If

                ' The distance is parked at 0 while docking and minimum sizes change.
                ' OMRLIST_ApplySafeSplitterDistance puts back the saved or default distance at the
                ' end.
                OMRLIST_SplitContainerRight.SplitterDistance = 0
                OMRLIST_SplitContainerRight.Dock = DockStyle.Fill
                OMRLIST_SplitContainerRight.MinimumSize = New Drawing.Size(0, 0)
            End If

            If Not OMRLIST_PanelLayers Is Nothing Then
                OMRLIST_PanelLayers.Dock = DockStyle.Fill
                OMRLIST_PanelLayers.MinimumSize = New Drawing.Size(0, 0)
            End If

            If Not OMRLIST_PanelProperties Is Nothing Then
                OMRLIST_PanelProperties.Dock = DockStyle.Fill
                OMRLIST_PanelProperties.MinimumSize = New Drawing.Size(0, 0)
            End If

            If Not OMRLIST_ListViewDesignerObjects Is Nothing Then
                OMRLIST_ListViewDesignerObjects.Dock = DockStyle.Fill
                OMRLIST_ListViewDesignerObjects.MinimumSize = New Drawing.Size(0, 0)
            End If

            ' Layout runs from the grandparent down to the host and then the split container, so
            ' each level sizes its children before the splitter and columns are measured.
            Dim parentControl As Control = PanelRightInspectorHost.Parent
            If Not parentControl Is Nothing AndAlso Not parentControl.IsDisposed Then
                parentControl.PerformLayout()
                If Not parentControl.Parent Is Nothing AndAlso Not parentControl.Parent.IsDisposed Then
                    parentControl.Parent.PerformLayout()
                End If
            End If

            PanelRightInspectorHost.PerformLayout()
            If Not OMRLIST_SplitContainerRight Is Nothing Then
                OMRLIST_SplitContainerRight.PerformLayout()
            End If
            OMRLIST_ApplySafeSplitterDistance()
            OMRLIST_UpdateListColumnWidths()
        Finally
            OMRLIST_LayoutNormalizationRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets the splitter to the preferred distance kept within the allowed range. If no distance
    ''' was recorded yet, or the stored one no longer fits, it uses half the available height. The
    ''' range is measured on the container's height. For example, a height of 400 with a 4-pixel
    ''' splitter gives 396 available, a range of 0 to 396 with zero minimums, and a default distance
    ''' of 198.
    ''' </summary>
    Private Sub OMRLIST_ApplySafeSplitterDistance()
        If OMRLIST_SplitContainerRight Is Nothing Then
            Return
        End If

        Dim availableHeight As Integer = OMRLIST_SplitContainerRight.ClientSize.Height - OMRLIST_SplitContainerRight.SplitterWidth
        If availableHeight <= 0 Then
            Return
        End If

        Dim minimumPanelTop As Integer = OMRLIST_SplitContainerRight.Panel1MinSize
        Dim minimumPanelBottom As Integer = OMRLIST_SplitContainerRight.Panel2MinSize
        Dim minimumDistance As Integer = minimumPanelTop
        Dim maximumDistance As Integer = availableHeight - minimumPanelBottom
        ' If the minimum panel sizes cannot both fit, the splitter is left untouched.
        If maximumDistance < minimumDistance Then
            Return
        End If

        Dim targetDistance As Integer
        ' A preference outside the current range, such as 500 when the maximum is 396, is dropped
        ' in favour of the halved default rather than pinned to the edge.
        If Not OMRLIST_SplitterDistanceInitialized OrElse OMRLIST_PreferredSplitterDistance < minimumDistance OrElse OMRLIST_PreferredSplitterDistance > maximumDistance Then
            targetDistance = availableHeight \ 2
            targetDistance = Math.Max(minimumDistance, targetDistance)
            targetDistance = Math.Min(maximumDistance, targetDistance)
        Else
            targetDistance = Math.Min(maximumDistance, Math.Max(minimumDistance, OMRLIST_PreferredSplitterDistance))
        End If

        If targetDistance < minimumDistance OrElse targetDistance > maximumDistance Then
            Return
        End If

        ' The applied value is stored as the new preference, so later resizes start from it.
        OMRLIST_SplitContainerRight.SplitterDistance = targetDistance
        OMRLIST_PreferredSplitterDistance = targetDistance
        OMRLIST_SplitterDistanceInitialized = True
    End Sub

    ''' <summary>
    ''' Depth-first, parent-first search of rootControl and all of its descendants. It returns the
    ''' first control whose Name matches without regard to case, or Nothing for a null root, a blank
    ''' name or no match.
    ''' </summary>
    Private Function OMRLIST_FindControlRecursive(ByVal rootControl As Control, ByVal controlName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(controlName) Then
            Return Nothing
        End If

        If String.Equals(rootControl.Name, controlName, StringComparison.OrdinalIgnoreCase) Then
            Return rootControl
        End If

        For Each childControl As Control In rootControl.Controls
            Dim resultControl As Control = OMRLIST_FindControlRecursive(childControl, controlName)
            If Not resultControl Is Nothing Then
                Return resultControl
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Installation is queued so it runs after Shown returns, once the form and the designer are
    ''' fully created.
    ''' </summary>
    Private Sub FormOMRDesigner_ClassicClipboard_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        If IsHandleCreated AndAlso Not IsDisposed Then
            BeginInvoke(New MethodInvoker(AddressOf InstallClassicClipboardMenus))
        End If
    End Sub

    ''' <summary>
    ''' Disposes the paste-only and layers type menus and clears their fields. The type menu's item
    ''' images are disposed before the menu itself.
    ''' </summary>
    Private Sub FormOMRDesigner_ClassicClipboard_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If Not _classicPasteOnlyMenu Is Nothing Then
            _classicPasteOnlyMenu.Dispose()
            _classicPasteOnlyMenu = Nothing
        End If
        If Not _classicLayersTypeMenu Is Nothing Then
            ClassicDisposeMenuItemImages(_classicLayersTypeMenu)
            _classicLayersTypeMenu.Dispose()
            _classicLayersTypeMenu = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs once, guarded by _classicClipboardMenuInstalled. Each handler is removed before it is
    ''' added, so no handler is attached twice even if this runs again.
    ''' </summary>
    Private Sub InstallClassicClipboardMenus()
        If _classicClipboardMenuInstalled OrElse UserControlomrPageDesigner1 Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then
            Return
        End If

        OMRLIST_EnsureObjectContextMenu()
        If Not OMRLIST_ObjectContextMenu Is Nothing Then
            ' Sets the context menu's image size to 28×28 pixels.
            OMRLIST_ObjectContextMenu.ImageScalingSize = New Size(28, 28)
            RemoveHandler OMRLIST_ObjectContextMenu.Opening, AddressOf ClassicObjectContextMenu_Opening
            AddHandler OMRLIST_ObjectContextMenu.Opening, AddressOf ClassicObjectContextMenu_Opening
        End If

        If Not OMRLIST_ListViewDesignerObjects Is Nothing Then
            RemoveHandler OMRLIST_ListViewDesignerObjects.MouseUp, AddressOf ClassicLayersList_MouseUp
            AddHandler OMRLIST_ListViewDesignerObjects.MouseUp, AddressOf ClassicLayersList_MouseUp
            RemoveHandler OMRLIST_ListViewDesignerObjects.KeyDown, AddressOf ClassicLayersList_KeyDown
            AddHandler OMRLIST_ListViewDesignerObjects.KeyDown, AddressOf ClassicLayersList_KeyDown
        End If

        RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerBlankContextMenuRequested, AddressOf ClassicBlankPageContextMenuRequested
        AddHandler UserControlomrPageDesigner1.RuntimeDesignerBlankContextMenuRequested, AddressOf ClassicBlankPageContextMenuRequested

        RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerCanvasLeftPointerDown, AddressOf ClassicCanvasLeftPointerDown
        AddHandler UserControlomrPageDesigner1.RuntimeDesignerCanvasLeftPointerDown, AddressOf ClassicCanvasLeftPointerDown

        _classicClipboardMenuInstalled = True
    End Sub

    ''' <summary>
    ''' A left click on the canvas closes whichever of the three context menus is open.
    ''' </summary>
    Private Sub ClassicCanvasLeftPointerDown(ByVal sender As Object, ByVal e As EventArgs)
        If Not OMRLIST_ObjectContextMenu Is Nothing AndAlso Not OMRLIST_ObjectContextMenu.IsDisposed AndAlso OMRLIST_ObjectContextMenu.Visible Then
            OMRLIST_ObjectContextMenu.Close()
        End If
        If Not _classicPasteOnlyMenu Is Nothing AndAlso Not _classicPasteOnlyMenu.IsDisposed AndAlso _classicPasteOnlyMenu.Visible Then
            _classicPasteOnlyMenu.Close()
        End If
        If Not _classicLayersTypeMenu Is Nothing AndAlso Not _classicLayersTypeMenu.IsDisposed AndAlso _classicLayersTypeMenu.Visible Then
            _classicLayersTypeMenu.Close()
        End If
    End Sub

    ''' <summary>
    ''' On each opening, records whether the cursor is over the layers list. The cut, copy, paste
    ''' and delete items are inserted at the top only when no item named ClassicCutObject is in the
    ''' menu yet.
    ''' </summary>
    Private Sub ClassicObjectContextMenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim menuHost As ContextMenuStrip = TryCast(sender, ContextMenuStrip)
        If menuHost Is Nothing Then
            Return
        End If
        _classicObjectMenuOpenedFromLayers = ClassicCursorIsOverLayersList()

        If menuHost.Items.ContainsKey("ClassicCutObject") Then
            Return
        End If

        ' The id of the object the menu was opened for is trimmed, and null becomes empty. The
        ' action selection is built from it.
        Dim currentObjectId As String = If(OMRLIST_ObjectContextMenuObjectId, String.Empty).Trim()
        Dim selectedObjectIds As List(Of String) = OMRLIST_GetActionSelectionObjectIds(currentObjectId)
        Dim selectedObjectCount As Integer = selectedObjectIds.Count
        Dim hasObjectSelected As Boolean = selectedObjectCount > 0
        ' A locked object anywhere in the selection disables cut and delete. Copy stays enabled.
        Dim hasLockedSelection As Boolean = hasObjectSelected AndAlso OMRLIST_IsAnyActionSelectionLocked(currentObjectId)
        Dim canPasteObject As Boolean = Not UserControlomrPageDesigner1 Is Nothing AndAlso UserControlomrPageDesigner1.CanPasteRuntimeDesignerObject

        ' With more than one object the label shows the count, formatted with the invariant
        ' culture. For example, three selected objects give "Cut 3 Objects" from the fallback
        ' text.
        Dim cutCommandMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem( _
            "ClassicCutObject", _
            If(selectedObjectCount > 1, _
               String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.CutMultiple", "Cut {0} Objects"), selectedObjectCount), _
               OMRLanguageBridge.T("ObjectContextMenu.Cut", "Cut")), _
            "Ctrl+X", ClassicCutIconBase64, AddressOf ClassicCutObject_Click)
        cutCommandMenuItem.Enabled = hasObjectSelected AndAlso Not hasLockedSelection

        Dim copyCommandMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem( _
            "ClassicCopyObject", _
            If(selectedObjectCount > 1, _
               String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.CopyMultiple", "Copy {0} Objects"), selectedObjectCount), _
               OMRLanguageBridge.T("ObjectContextMenu.Copy", "Copy")), _
            "Ctrl+C", ClassicCopyIconBase64, AddressOf ClassicCopyObject_Click)
        copyCommandMenuItem.Enabled = hasObjectSelected

        Dim pasteObjectCommandMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem( _
            "ClassicPasteObject", _
            OMRLanguageBridge.T("ObjectContextMenu.Paste", "Paste"), _
            "Ctrl+V", ClassicPasteIconBase64, AddressOf ClassicPasteObject_Click)
        pasteObjectCommandMenuItem.Enabled = canPasteObject

        Dim deleteCommandMenuItem As ToolStripMenuItem = ClassicCreateCommandMenuItem( _
            "ClassicDeleteObject", _
            If(selectedObjectCount > 1, _
               String.Format(Globalization.CultureInfo.InvariantCulture, OMRLanguageBridge.T("ObjectContextMenu.DeleteMultiple", "Delete {0} Objects"), selectedObjectCount), _
               OMRLanguageBridge.T("ObjectContextMenu.Delete", "Delete")), _
            "Del", ClassicDeleteIconBase64, AddressOf ClassicDeleteObject_Click)
        deleteCommandMenuItem.Enabled = hasObjectSelected AndAlso Not hasLockedSelection

        ' The four commands and a separator take positions 0 to 4, ahead of the menu's existing
        ' items.
        menuHost.Items.Insert(0, cutCommandMenuItem)
        menuHost.Items.Insert(1, copyCommandMenuItem)
        menuHost.Items.Insert(2, pasteObjectCommandMenuItem)
        menuHost.Items.Insert(3, deleteCommandMenuItem)
        menuHost.Items.Insert(4, New ToolStripSeparator())
    End Sub

    ''' <summary>
    ''' Only right-button releases are handled. A release on empty space opens the paste-only menu.
    ''' A release on a row makes sure the row is selected, records its id and type, and opens the
    ''' layers type menu at the cursor.
    ''' </summary>
    Private Sub ClassicLayersList_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> Windows.Forms.MouseButtons.Right OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then
            Return
        End If

        Dim lvi As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(e.X, e.Y)
        If lvi Is Nothing Then
            ' Right-click on blank layers list area: show a standalone paste menu.
            _classicPasteOnlyUseCanvasPoint = False
            ShowClassicPasteOnlyMenu(Windows.Forms.Cursor.Position)
            Return
        End If

        ' A row whose Tag is not a non-empty string, after trimming, opens no menu.
        Dim objectId As String = If(TryCast(lvi.Tag, String), String.Empty).Trim()
        If objectId.Length = 0 Then
            Return
        End If

        ' A right-click inside the current multi-selection keeps that selection: only the native
        ' primary moves to the clicked row, and the result is synced to the page. A click outside
        ' it replaces the selection with this one object, both in the list and on the page.
        If OMRLIST_IsObjectIdInLogicalSelection(objectId) Then
            OMRLIST_RestoreNativePrimarySelection(lvi.Index)
            OMRLIST_SynchronizeLogicalMultiSelectionToPage()
        Else
            lvi.Selected = True
            lvi.Focused = True
            lvi.EnsureVisible()
            OMRLIST_SelectLayerById(objectId, False)
            If Not UserControlomrPageDesigner1 Is Nothing Then
                UserControlomrPageDesigner1.SelectRuntimeDesignerObject(objectId)
            End If
        End If

        OMRLIST_ObjectContextMenuObjectId = objectId
        Dim objectTypeText As String = String.Empty
        ' The type text comes from sub item 3, the same type column that
        ' OMRLIST_ListView_DrawSubItem uses for icons. Rows without it give an empty type.
        If lvi.SubItems.Count > 3 Then
            objectTypeText = If(lvi.SubItems(3).Text, String.Empty).Trim()
        End If
        OMRLIST_ObjectContextMenuObjectType = objectTypeText
        ' Mark this menu as launched from Layers.
        _classicObjectMenuOpenedFromLayers = True

        ' The menu opens at the cursor's current screen position, not at the mouse event's client
        ' coordinates.
        ShowClassicLayersTypeMenu(lvi, Windows.Forms.Cursor.Position)
    End Sub

End Class
