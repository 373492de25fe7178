' Lets the user rename layer-list entries in place, tints property-grid rows by how much setup
' each property needs, and mirrors the page designer's selection events into the layer list. A
' double-click on a name cell opens a TextBox over that cell. Enter, Escape or losing focus closes
' it through OMRLIST_EndLayerNameEdit, which removes the editor first and, when committing,
' renames the object through the id lookups and then refreshes the list item, selection label,
' property grid and page designer. The row tint reaches the grid's internal view control by
' reflection and asks OMRLIST_GetPropertySetupColor for each visible property row. The editor
' fields hold the one open edit, and the closing flag stops a close from running twice.
Imports System.Reflection

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    Private Const BlenderViewportButtonRightOffset As Integer = 13

    Private OMRLIST_ColumnName As ColumnHeader
    Private OMRLIST_LabelSelectedObject As Label

    ''' <summary>
    ''' While True, OMRLIST_PageSurface_LayoutChanged does not rebuild the layer list.
    ''' </summary>
    Private OMRLIST_NumericDragActive As Boolean
    ''' <summary>
    ''' The open inline editor, or Nothing when no rename is in progress; only one editor exists at
    ''' a time.
    ''' </summary>
    Private OMRLIST_LayerNameEditor As TextBox
    Private OMRLIST_LayerNameEditorObjectId As String
    Private OMRLIST_LayerNameEditorItem As ListViewItem
    ''' <summary>
    ''' Set while OMRLIST_EndLayerNameEdit tears the editor down, so the LostFocus handler and any
    ''' nested call cannot close it a second time.
    ''' </summary>
    Private OMRLIST_LayerNameEditorClosing As Boolean

    ''' <summary>
    ''' Depth-first search of the control tree for a child whose runtime type name is
    ''' PropertyGridView, matched by name so the internal WinForms type is never referenced. It
    ''' returns the first match in child order, or Nothing for a null root or no match.
    ''' </summary>
    Private Function OMRLIST_FindPropertyGridViewControl(rootControl As Control) As Control
        If rootControl Is Nothing Then Return Nothing

        For Each ChildControl As Control In rootControl.Controls
            If String.Equals(ChildControl.GetType().Name, "PropertyGridView", StringComparison.Ordinal) Then Return ChildControl

            Dim NestedControl As Control = OMRLIST_FindPropertyGridViewControl(ChildControl)
            If NestedControl IsNot Nothing Then Return NestedControl
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Picks a row tint from the property's trimmed category and display name, compared
    ''' case-insensitively. The checks run in order: General, State, Layer and Source always give
    ''' the optional colour, then rules for each adapter type, then shared fallbacks. For example, a
    ''' bubble-grid "Grid" property named "Rows" is required but "Horizontal Direction" is preset,
    ''' and a text adapter's "Geometry" property falls through to the canvas colour.
    ''' </summary>
    Private Function OMRLIST_GetPropertySetupColor(selectedObject As Object, propertyDescriptor As System.ComponentModel.PropertyDescriptor) As Color
        ' With no descriptor there is nothing to classify, so the row gets the optional colour.
        If propertyDescriptor Is Nothing Then Return OMRLIST_ColorPropertyOptionalSetup

        Dim CategoryName As String = (If(propertyDescriptor.Category, String.Empty)).Trim()
        Dim DisplayName As String = (If(propertyDescriptor.DisplayName, String.Empty)).Trim()

        If String.Equals(CategoryName, "General", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "State", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Layer", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Source", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ColorPropertyOptionalSetup
        End If

        ' Bubble-grid categories not matched here fall through to the shared rules further down.
        If TypeOf selectedObject Is OMRLIST_BubbleGridPropertyAdapter Then
            If String.Equals(CategoryName, "Geometry", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyCanvasSetup
            If String.Equals(CategoryName, "Grid", StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(DisplayName, "Horizontal Direction", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(DisplayName, "Vertical Direction", StringComparison.OrdinalIgnoreCase) Then
                    Return OMRLIST_ColorPropertyPresetSetup
                End If

                Return OMRLIST_ColorPropertyRequiredSetup
            End If
            If String.Equals(CategoryName, "Bubble Labels", StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(DisplayName, "Start Number", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(DisplayName, "Numbering Mode", StringComparison.OrdinalIgnoreCase) Then
                    Return OMRLIST_ColorPropertyRequiredSetup
                End If

                Return OMRLIST_ColorPropertyPresetSetup
            End If
            If String.Equals(CategoryName, "Row Labels", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(CategoryName, "Column Labels", StringComparison.OrdinalIgnoreCase) Then
                If String.Equals(DisplayName, "Start Value", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyRequiredSetup
                Return OMRLIST_ColorPropertyPresetSetup
            End If
            If String.Equals(CategoryName, "Bubble", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(CategoryName, "Appearance", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyPresetSetup
        End If

        If TypeOf selectedObject Is OMRLIST_TextPropertyAdapter Then
            If String.Equals(CategoryName, "Content", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyRequiredSetup
            If String.Equals(CategoryName, "Layout", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(CategoryName, "Typography", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(CategoryName, "Text Fill", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(CategoryName, "Appearance", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyPresetSetup
        End If

        If TypeOf selectedObject Is OMRLIST_BarcodePropertyAdapter Then
            If String.Equals(CategoryName, "Barcode", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyRequiredSetup
            If String.Equals(CategoryName, "Appearance", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyPresetSetup
        End If

        If TypeOf selectedObject Is OMRLIST_RegistrationMarkPropertyAdapter Then
            If String.Equals(CategoryName, "Mark", StringComparison.OrdinalIgnoreCase) OrElse
               (String.Equals(CategoryName, "Geometry", StringComparison.OrdinalIgnoreCase) AndAlso
                String.Equals(DisplayName, "Size (mm)", StringComparison.OrdinalIgnoreCase)) Then Return OMRLIST_ColorPropertyRequiredSetup
            If String.Equals(CategoryName, "Appearance", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyPresetSetup
        End If

        ' Only "Shape Type" is required for shapes; other shape Geometry rows reach the canvas
        ' rule below.
        If TypeOf selectedObject Is OMRLIST_ShapePropertyAdapter AndAlso
           String.Equals(CategoryName, "Geometry", StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(DisplayName, "Shape Type", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyRequiredSetup

        If String.Equals(CategoryName, "Geometry", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyCanvasSetup

        If String.Equals(CategoryName, "Appearance", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Border", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Fill", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Typography", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Text Fill", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(CategoryName, "Image", StringComparison.OrdinalIgnoreCase) Then Return OMRLIST_ColorPropertyPresetSetup

        ' Any category not named above, for any object, counts as required.
        Return OMRLIST_ColorPropertyRequiredSetup
    End Function

    ''' <summary>
    ''' Paints a translucent wash over each visible property row, using nonpublic members of the
    ''' grid view found by reflection. It draws through CreateGraphics rather than in a paint event,
    ''' so the tint lasts only until the control repaints itself.
    ''' </summary>
    Private Sub OMRLIST_DrawPropertyGridAlternatingRows(gridView As Control)
        If gridView Is Nothing OrElse gridView.IsDisposed OrElse Not gridView.IsHandleCreated OrElse gridView.ClientSize.Width <= 0 OrElse gridView.ClientSize.Height <= 0 Then Return

        ' Disposal, invalid-operation, invocation and argument errors from the reflected calls are
        ' swallowed, so a failed tint leaves the grid as it was.
        Try
            Dim Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
            Dim GridType As Type = gridView.GetType()
            Dim GetScrollOffsetMethod As Reflection.MethodInfo = GridType.GetMethod("GetScrollOffset", Flags, Nothing, Type.EmptyTypes, Nothing)
            Dim TotalPropertiesProperty As Reflection.PropertyInfo = GridType.GetProperty("TotalProperties", Flags)
            Dim GetRectangleMethod As Reflection.MethodInfo = GridType.GetMethod("GetRectangle", Flags, Nothing, {GetType(Integer), GetType(Integer)}, Nothing)
            ' If any required internal member is missing, nothing is drawn.
            If GetScrollOffsetMethod Is Nothing OrElse TotalPropertiesProperty Is Nothing OrElse GetRectangleMethod Is Nothing Then Return

            ' Row indexes in the loop are visible positions. With 20 properties and a scroll
            ' offset of 15, rows 0 to 4 are tried and row 5 stops the loop.
            Dim ScrollOffset As Integer = Convert.ToInt32(GetScrollOffsetMethod.Invoke(gridView, Nothing), Globalization.CultureInfo.InvariantCulture)
            Dim TotalProperties As Integer = Convert.ToInt32(TotalPropertiesProperty.GetValue(gridView, Nothing), Globalization.CultureInfo.InvariantCulture)
            If TotalProperties <= 0 Then Return

            Dim SelectedRow As Integer = -1
            Dim SelectedRowField As Reflection.FieldInfo = GridType.GetField("_selectedRow", Flags)
            ' The selected-row field is optional. Without it SelectedRow stays -1 and no row is
            ' left out.
            If SelectedRowField IsNot Nothing Then SelectedRow = Convert.ToInt32(SelectedRowField.GetValue(gridView), Globalization.CultureInfo.InvariantCulture)

            Dim GetGridEntryFromRowMethod As Reflection.MethodInfo = GridType.GetMethod("GetGridEntryFromRow", Flags, Nothing, {GetType(Integer)}, Nothing)
            If GetGridEntryFromRowMethod Is Nothing Then Return
            Dim SelectedObject As Object = Nothing
            If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then SelectedObject = OMRLIST_PropertyGrid.SelectedObject

            Using Graphics As Graphics = gridView.CreateGraphics()
                For Row As Integer = 0 To TotalProperties - 1
                    If ScrollOffset + Row >= TotalProperties Then Exit For

                    Dim RowRectangleObject As Object = GetRectangleMethod.Invoke(gridView, New Object() {Row, 3})
                    If RowRectangleObject Is Nothing OrElse RowRectangleObject.GetType() IsNot GetType(Rectangle) Then Continue For

                    Dim RowRectangle As Rectangle = CType(RowRectangleObject, Rectangle)
                    ' Rows run top to bottom, so once one starts below the client area no later
                    ' row can be seen.
                    If RowRectangle.Top >= gridView.ClientSize.Height Then Exit For
                    ' The selected row keeps the grid's own highlight and is not washed over.
                    If RowRectangle.Bottom <= 0 OrElse Row = SelectedRow Then Continue For

                    Dim GridEntry As Object = GetGridEntryFromRowMethod.Invoke(gridView, New Object() {Row})
                    If GridEntry Is Nothing Then Continue For

                    Dim GridItem As GridItem = TryCast(GridEntry, GridItem)
                    ' Category header rows have no setup colour and are skipped.
                    If GridItem Is Nothing OrElse GridItem.GridItemType = GridItemType.Category Then Continue For

                    Dim PropertyDescriptor As System.ComponentModel.PropertyDescriptor = GridItem.PropertyDescriptor
                    If PropertyDescriptor Is Nothing Then Continue For

                    Dim FillColor As Color = OMRLIST_GetPropertySetupColor(SelectedObject, PropertyDescriptor)

                    ' Clips to the visible client area so the fill never spills outside the
                    ' control.
                    RowRectangle.Intersect(gridView.ClientRectangle)
                    If RowRectangle.Width <= 0 OrElse RowRectangle.Height <= 0 Then Continue For

                    ' An alpha of 82 out of 255 is about 32% opacity, so the row text stays
                    ' readable under the tint.
                    Using Brush As New SolidBrush(Color.FromArgb(82, FillColor))
                        Graphics.FillRectangle(Brush, RowRectangle)
                    End Using
                Next
            End Using

        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        Catch ex As Reflection.TargetInvocationException
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Opens the rename editor only for a left-button double-click inside sub-item 2, the name
    ''' cell. Rows with too few sub-items, rows without an id and page-border entries are ignored.
    ''' </summary>
    Private Sub OMRLIST_ListView_NameCellMouseDoubleClick(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ColumnName Is Nothing Then Return

        Dim LayerItem As ListViewItem = OMRLIST_ListViewDesignerObjects.GetItemAt(e.X, e.Y)
        If LayerItem Is Nothing OrElse LayerItem.SubItems.Count <= 2 OrElse Not LayerItem.SubItems(2).Bounds.Contains(e.Location) Then Return

        Dim ObjectId As String = OMRLIST_GetLayerItemObjectId(LayerItem)
        If String.IsNullOrWhiteSpace(ObjectId) OrElse OMRHIER_IsPageBorderTag(ObjectId) Then Return

        OMRLIST_BeginLayerNameEdit(LayerItem, ObjectId, LayerItem.SubItems(2).Bounds)
    End Sub

    ''' <summary>
    ''' Before opening a new editor, any editor still open is closed and its text committed. The
    ''' cell is shrunk 2 px on each side and 1 px top and bottom, so a 100x20 cell gives a 96x18
    ''' editor. Cells that would give an editor narrower than 24 px or shorter than 16 px get no
    ''' editor.
    ''' </summary>
    Private Sub OMRLIST_BeginLayerNameEdit(layerItem As ListViewItem, objectId As String, nameCellBounds As Rectangle)
        If layerItem Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) OrElse OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.IsDisposed Then Return

        OMRLIST_EndLayerNameEdit(True)

        Dim EditorBounds As Rectangle = nameCellBounds
        EditorBounds.Inflate(-2, -1)
        If EditorBounds.Width < 24 OrElse EditorBounds.Height < 16 Then Return

        ' The target is stored before the editor exists, because OMRLIST_EndLayerNameEdit reads
        ' these fields and not the TextBox.
        OMRLIST_LayerNameEditorObjectId = objectId.Trim()
        OMRLIST_LayerNameEditorItem = layerItem
        OMRLIST_LayerNameEditorClosing = False

        OMRLIST_LayerNameEditor = New TextBox() With {
            .Name = "LayerNameInlineEditor",
            .BorderStyle = BorderStyle.FixedSingle,
            .Font = OMRLIST_ListViewDesignerObjects.Font,
            .ForeColor = OMRLIST_ColorBodyText,
            .BackColor = Color.White,
            .Text = layerItem.SubItems(2).Text,
            .Bounds = EditorBounds,
            .TextAlign = HorizontalAlignment.Left,
            .MaxLength = 255,
            .TabStop = False
        }

        AddHandler OMRLIST_LayerNameEditor.KeyDown, AddressOf OMRLIST_LayerNameEditor_KeyDown
        AddHandler OMRLIST_LayerNameEditor.LostFocus, AddressOf OMRLIST_LayerNameEditor_LostFocus

        ' The editor is a child of the list view, so the sub-item bounds, which are in list-view
        ' client coordinates, place it straight over the cell. Focus followed by SelectAll lets
        ' typing replace the whole name.
        OMRLIST_ListViewDesignerObjects.Controls.Add(OMRLIST_LayerNameEditor)
        OMRLIST_LayerNameEditor.BringToFront()
        OMRLIST_LayerNameEditor.Focus()
        OMRLIST_LayerNameEditor.SelectAll()
    End Sub

    ''' <summary>
    ''' Enter commits and Escape cancels. Both keys are marked handled and suppressed so they do not
    ''' reach the TextBox as input.
    ''' </summary>
    Private Sub OMRLIST_LayerNameEditor_KeyDown(sender As Object, e As KeyEventArgs)
        If e Is Nothing Then Return

        If e.KeyCode = Keys.Return Then
            e.SuppressKeyPress = True
            e.Handled = True
            OMRLIST_EndLayerNameEdit(True)
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            e.Handled = True
            OMRLIST_EndLayerNameEdit(False)
        End If
    End Sub

    ''' <summary>
    ''' Clicking away commits the rename unless a close is already running.
    ''' </summary>
    Private Sub OMRLIST_LayerNameEditor_LostFocus(sender As Object, e As EventArgs)
        If Not OMRLIST_LayerNameEditorClosing Then OMRLIST_EndLayerNameEdit(True)
    End Sub

    ''' <summary>
    ''' Tears the editor down first, then applies the rename. The closing flag is raised before the
    ''' handlers are detached and the control is removed, so a focus change during teardown cannot
    ''' re-enter. The id, item and text are copied to locals because the fields are reset before the
    ''' commit runs. Calling this with no editor open does nothing.
    ''' </summary>
    Private Sub OMRLIST_EndLayerNameEdit(commitChanges As Boolean)
        If OMRLIST_LayerNameEditor Is Nothing OrElse OMRLIST_LayerNameEditorClosing Then Return

        OMRLIST_LayerNameEditorClosing = True

        Dim ActiveEditor As TextBox = OMRLIST_LayerNameEditor
        Dim ObjectId As String = OMRLIST_LayerNameEditorObjectId
        Dim LayerItem As ListViewItem = OMRLIST_LayerNameEditorItem
        Dim NewName As String = ActiveEditor.Text

        RemoveHandler ActiveEditor.KeyDown, AddressOf OMRLIST_LayerNameEditor_KeyDown
        RemoveHandler ActiveEditor.LostFocus, AddressOf OMRLIST_LayerNameEditor_LostFocus

        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed AndAlso OMRLIST_ListViewDesignerObjects.Controls.Contains(ActiveEditor) Then OMRLIST_ListViewDesignerObjects.Controls.Remove(ActiveEditor)
        ActiveEditor.Dispose()

        OMRLIST_LayerNameEditor = Nothing
        OMRLIST_LayerNameEditorObjectId = String.Empty
        OMRLIST_LayerNameEditorItem = Nothing
        ' Clears the flag so a later edit can open.
        OMRLIST_LayerNameEditorClosing = False

        If Not commitChanges Then Return

        NewName = (If(NewName, String.Empty)).Trim()
        ' The rename is skipped when the trimmed name is empty, the id is blank, the name is
        ' unchanged, or no object has that id. The comparison is ordinal, so changing only the
        ' letter case, for example "q1" to "Q1", still counts as a rename.
        If NewName.Length = 0 OrElse String.IsNullOrWhiteSpace(ObjectId) OrElse String.Equals(OMRLIST_GetObjectNameById(ObjectId), NewName, StringComparison.Ordinal) OrElse Not OMRLIST_SetObjectNameById(ObjectId, NewName) Then Return

        ' The list item is updated only if it still belongs to this list view and has a name
        ' column. An item dropped by a list rebuild no longer belongs to it. The tooltip becomes
        ' "Name (Kind)", with the kind taken from sub-item 3 or "Object".
        If LayerItem IsNot Nothing AndAlso LayerItem.ListView Is OMRLIST_ListViewDesignerObjects AndAlso LayerItem.SubItems.Count > 2 Then
            LayerItem.SubItems(2).Text = NewName
            Dim KindText As String = If(LayerItem.SubItems.Count > 3, LayerItem.SubItems(3).Text, "Object")
            LayerItem.ToolTipText = NewName & " (" & KindText & ")"
        End If

        ' The selection label shows the new name only when the renamed object is the primary
        ' selection; ids are compared case-insensitively.
        If String.Equals(OMRLIST_MultiSelectionPrimaryObjectId, ObjectId, StringComparison.OrdinalIgnoreCase) AndAlso OMRLIST_LabelSelectedObject IsNot Nothing Then OMRLIST_LabelSelectedObject.Text = NewName
        If OMRLIST_PropertyGrid IsNot Nothing AndAlso Not OMRLIST_PropertyGrid.IsDisposed Then OMRLIST_PropertyGrid.Refresh()
        If OMRLIST_ListViewDesignerObjects IsNot Nothing AndAlso Not OMRLIST_ListViewDesignerObjects.IsDisposed Then OMRLIST_ListViewDesignerObjects.Invalidate()
        ' Hands the change to the page designer as one state change labelled "Rename designer
        ' object".
        If UserControlomrPageDesigner1 IsNot Nothing Then UserControlomrPageDesigner1.CommitExternalDesignerObjectStateChange("Rename designer object")
    End Sub

    ''' <summary>
    ''' Looks up the name of the first object with this id, searching lines, frames, shapes, bubble
    ''' grids, texts, images, machine codes and registration marks in that order. An unknown id and
    ''' an object with a null name both give an empty string.
    ''' </summary>
    Private Function OMRLIST_GetObjectNameById(objectId As String) As String
        Dim Line As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If Line IsNot Nothing Then Return If(Line.Name, String.Empty)

        Dim Frame As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If Frame IsNot Nothing Then Return If(Frame.Name, String.Empty)

        Dim Shape As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If Shape IsNot Nothing Then Return If(Shape.Name, String.Empty)

        Dim BubbleGrid As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If BubbleGrid IsNot Nothing Then Return If(BubbleGrid.Name, String.Empty)

        Dim Text As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If Text IsNot Nothing Then Return If(Text.Name, String.Empty)

        Dim Image As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If Image IsNot Nothing Then Return If(Image.Name, String.Empty)

        Dim MachineCode As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If MachineCode IsNot Nothing Then Return If(MachineCode.Name, String.Empty)

        Dim RegistrationMark As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If RegistrationMark IsNot Nothing Then Return If(RegistrationMark.Name, String.Empty)

        Return String.Empty
    End Function

    ''' <summary>
    ''' Renames the first object with this id, searching the same kinds in the same order as
    ''' OMRLIST_GetObjectNameById, so both act on the same object. It returns False for a blank id,
    ''' a blank name or an unknown id, and the caller then skips all UI updates.
    ''' </summary>
    Private Function OMRLIST_SetObjectNameById(objectId As String, newName As String) As Boolean
        If String.IsNullOrWhiteSpace(objectId) OrElse String.IsNullOrWhiteSpace(newName) Then Return False

        Dim Line As OMRLineLayoutItem = OMRLIST_FindLineById(objectId)
        If Line IsNot Nothing Then
            Line.Name = newName
            Return True
        End If

        Dim Frame As OMRFrameLayoutItem = OMRLIST_FindFrameById(objectId)
        If Frame IsNot Nothing Then
            Frame.Name = newName
            Return True
        End If

        Dim Shape As OMRShapeLayoutItem = OMRLIST_FindShapeById(objectId)
        If Shape IsNot Nothing Then
            Shape.Name = newName
            Return True
        End If

        Dim BubbleGrid As OMRBubbleGridLayoutItem = OMRLIST_FindBubbleGridById(objectId)
        If BubbleGrid IsNot Nothing Then
            BubbleGrid.Name = newName
            Return True
        End If

        Dim Text As OMRTextLayoutItem = OMRLIST_FindTextById(objectId)
        If Text IsNot Nothing Then
            Text.Name = newName
            Return True
        End If

        Dim Image As OMRImageLayoutItem = OMRLIST_FindImageById(objectId)
        If Image IsNot Nothing Then
            Image.Name = newName
            Return True
        End If

        Dim MachineCode As OMRMachineCodeLayoutItem = OMRLIST_FindMachineCodeById(objectId)
        If MachineCode IsNot Nothing Then
            MachineCode.Name = newName
            Return True
        End If

        Dim RegistrationMark As OMRRegistrationMarkLayoutItem = OMRLIST_FindRegistrationMarkById(objectId)
        If RegistrationMark IsNot Nothing Then
            RegistrationMark.Name = newName
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The layer list is rebuilt on layout changes only when no numeric drag is active and
    ''' OMRHIER_Installed is False.
    ''' </summary>
    Private Sub OMRLIST_PageSurface_LayoutChanged(sender As Object, e As EventArgs)
        If Not OMRLIST_NumericDragActive AndAlso Not OMRHIER_Installed Then OMRLIST_RefreshLayers()
    End Sub

    ''' <summary>
    ''' Tries the layer list first. If the id is not a listed layer, it is looked up as a bubble and
    ''' the bubble's properties are shown. Either way the page designer then adopts the
    ''' single-selection state for that id.
    ''' </summary>
    Private Sub OMRLIST_RuntimeDesignerObjectSelected(sender As Object, e As OMRDesignerObjectSelectionChangedEventArgs)
        If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.ObjectId) Then Return

        If OMRLIST_SelectLayerById(e.ObjectId, False) AndAlso UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.AdoptRuntimeDesignerSingleSelectionState(e.ObjectId)
            Return
        End If

        Dim BubbleObject As OMRBubbleLayoutItem = OMRLIST_FindBubbleObjectById(e.ObjectId)
        If BubbleObject IsNot Nothing Then
            OMRLIST_ShowBubbleProperties(BubbleObject)
            If UserControlomrPageDesigner1 IsNot Nothing Then UserControlomrPageDesigner1.AdoptRuntimeDesignerSingleSelectionState(e.ObjectId)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the list's multi-selection from the designer's event. The primary id must exist in
    ''' the list and be selectable, or nothing changes. Anchor and cursor both start at the
    ''' primary's row index. Secondary ids are trimmed, and blanks, the primary itself and ids not
    ''' in the list are dropped.
    ''' </summary>
    Private Sub OMRLIST_RuntimeDesignerMultiSelectionChanged(sender As Object, e As OMRDesignerMultiSelectionChangedEventArgs)
        If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.PrimaryObjectId) OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then Return

        Dim PrimaryId As String = e.PrimaryObjectId.Trim()
        Dim PrimaryItem As ListViewItem = OMRLIST_FindLayerItemByObjectId(PrimaryId)
        If PrimaryItem Is Nothing OrElse Not OMRLIST_SelectLayerById(PrimaryId, False) Then Return

        OMRLIST_MultiSelectionPrimaryObjectId = PrimaryId
        OMRLIST_MultiSelectionAnchorIndex = PrimaryItem.Index
        OMRLIST_MultiSelectionCursorIndex = PrimaryItem.Index
        OMRLIST_MultiSelectionSecondaryObjectIds.Clear()

        For Each SelectedId As String In e.SelectedObjectIds
            Dim NormalizedSelectedId As String = (If(SelectedId, String.Empty)).Trim()
            If NormalizedSelectedId.Length = 0 OrElse String.Equals(NormalizedSelectedId, PrimaryId, StringComparison.OrdinalIgnoreCase) Then Continue For
            If OMRLIST_FindLayerItemByObjectId(NormalizedSelectedId) Is Nothing Then Continue For
            OMRLIST_MultiSelectionSecondaryObjectIds.Add(NormalizedSelectedId)
        Next

        ' Repaints so the list redraws its selection marks from the new state.
        OMRLIST_ListViewDesignerObjects.Invalidate()
    End Sub

    ''' <summary>
    ''' Resets the multi-selection, using -1 for "no index", and deselects every list item.
    ''' OMRLIST_IsSynchronizingSelection stays True during the loop so selection handlers can tell
    ''' the change came from here; Finally clears it even if the loop throws.
    ''' </summary>
    Private Sub OMRLIST_RuntimeDesignerSelectionCleared(sender As Object, e As EventArgs)
        OMRLIST_MultiSelectionPrimaryObjectId = String.Empty
        OMRLIST_MultiSelectionSecondaryObjectIds.Clear()
        OMRLIST_MultiSelectionAnchorIndex = -1
        OMRLIST_MultiSelectionCursorIndex = -1

        If OMRLIST_ListViewDesignerObjects IsNot Nothing Then
            OMRLIST_IsSynchronizingSelection = True
            Try
                For Each Item As ListViewItem In OMRLIST_ListViewDesignerObjects.Items
                    Item.Selected = False
                    Item.Focused = False
                Next
            Finally
                OMRLIST_IsSynchronizingSelection = False
            End Try

            OMRLIST_ListViewDesignerObjects.Invalidate()
        End If

        ' After the list is cleared, the property panel switches to its empty state.
        OMRLIST_ShowNoSelection()
    End Sub

End Class
