' Drives the selected-object inspector and starts drag-to-edit on numeric properties. Lookups find
' layout items by id. The header shows the name, a localized type label, a type icon and a lock
' overlay. The property grid gets a per-type adapter for the item, or falls back to a "no
' selection" label. For the drag gesture, mouse handlers are hooked across a whole control tree. A
' left press only records a pending start and defers the real start with BeginInvoke. The deferred
' call re-checks that the button is still held over a writable numeric value, then stores the drag
' state fields and captures the mouse.
Imports System.Globalization

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cached pink-correction header icon; Nothing until a "Pink Correction" header is first shown,
    ''' after which the same bitmap is reused.
    ''' </summary>
    Private OMRLIST_ImagePinkCorrection As Image
    Private OMRLIST_PictureSelectedObjectIcon As PictureBox
    Private OMRLIST_PictureSelectedObjectLockState As PictureBox
    Private OMRLIST_PictureSelectedObjectVisibilityState As PictureBox
    Private OMRLIST_LabelSelectedObjectType As Label
    ''' <summary>
    ''' Property descriptor and adapter object under an active drag; both are assigned together only
    ''' when OMRLIST_TryStartPendingNumericDrag accepts a drag.
    ''' </summary>
    Private OMRLIST_NumericDragProperty As System.ComponentModel.PropertyDescriptor
    Private OMRLIST_NumericDragTarget As Object
    ''' <summary>
    ''' Control that received mouse capture for the drag, and the cursor it had before, kept so the
    ''' drag cursor can be swapped back later.
    ''' </summary>
    Private OMRLIST_NumericDragSourceControl As Control
    Private OMRLIST_NumericDragOriginalCursor As Cursor
    ''' <summary>
    ''' Screen X of the original press, the baseline for measuring horizontal drag distance.
    ''' </summary>
    Private OMRLIST_NumericDragStartScreenX As Integer
    ''' <summary>
    ''' Pending-start state written by the mouse-down handler and consumed and cleared by the
    ''' deferred start call.
    ''' </summary>
    Private OMRLIST_NumericDragStartPending As Boolean
    Private OMRLIST_NumericDragPendingScreenPoint As Point
    Private OMRLIST_NumericDragPendingSourceControl As Control
    ''' <summary>
    ''' Property value converted to Double at drag start, with the step index set to 0 at the same
    ''' moment.
    ''' </summary>
    Private OMRLIST_NumericDragStartValue As Double
    Private OMRLIST_NumericDragLastStepIndex As Integer
    ''' <summary>
    ''' Both flags are reset to False whenever a new drag starts.
    ''' </summary>
    Private OMRLIST_NumericDragLivePreviewUsed As Boolean
    Private OMRLIST_NumericDragNeedsFullReloadCommit As Boolean

    ''' <summary>
    ''' Returns the first registration mark whose Id matches, ignoring case, so with duplicate ids
    ''' the earliest wins. Returns Nothing when any link from designer to mark list is missing, when
    ''' the id is blank, or when nothing matches; Nothing entries in the list are skipped.
    ''' </summary>
    Private Function OMRLIST_FindRegistrationMarkById(objectId As String) As OMRRegistrationMarkLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface.CurrentLayout.RegistrationMarks Is Nothing OrElse
           String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In UserControlomrPageDesigner1.PageSurface.CurrentLayout.RegistrationMarks
            If item IsNot Nothing AndAlso String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Same null-guarded, case-insensitive, first-match lookup as the registration mark search, run
    ''' over the layout's Images list.
    ''' </summary>
    Private Function OMRLIST_FindImageById(objectId As String) As OMRImageLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface.CurrentLayout.Images Is Nothing OrElse
           String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In UserControlomrPageDesigner1.PageSurface.CurrentLayout.Images
            If item IsNot Nothing AndAlso
       String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup again, over the layout's MachineCodes list.
    ''' </summary>
    Private Function OMRLIST_FindMachineCodeById(objectId As String) As OMRMachineCodeLayoutItem
        If UserControlomrPageDesigner1 Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing OrElse
       UserControlomrPageDesigner1.PageSurface.CurrentLayout.MachineCodes Is Nothing OrElse
       String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If

        For Each item In UserControlomrPageDesigner1.PageSurface.CurrentLayout.MachineCodes
            If item IsNot Nothing AndAlso
           String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only RoundedRectangle gets translated text; every other member shows its enum name as
    ''' ToString returns it.
    ''' </summary>
    Private Shared Function OMRLIST_GetShapeTypeDisplayName(shapeType As OMRShapeType) As String
        If shapeType = OMRShapeType.RoundedRectangle Then
            Return OMRLanguageBridge.T("PropertyGrid.Values.RoundedRectangle", "Rounded Rectangle")
        End If

        Return shapeType.ToString()
    End Function

    ''' <summary>
    ''' Fills the inspector header from a name, a type key and an id. The type key is an
    ''' untranslated English string: it chooses the icon and is localized only for the label.
    ''' </summary>
    Private Sub OMRLIST_UpdateSelectedObjectHeader(objectName As String, objectType As String, Optional objectId As String = "")

        If OMRLIST_LabelSelectedObject Is Nothing Then
            Return
        End If

        Dim safeName As String = If(objectName, String.Empty).Trim()
        Dim safeType As String = If(objectType, String.Empty).Trim()
        Dim safeObjectId As String = If(objectId, String.Empty).Trim()
        ' A name that is empty, Nothing or only spaces trims to length 0 and is treated as no
        ' selection, even when a type and id are supplied.
        If safeName.Length = 0 Then
            OMRLIST_LabelSelectedObject.Text = OMRLanguageBridge.T("Inspector.None", "None")

            If OMRLIST_LabelSelectedObjectType IsNot Nothing Then
                OMRLIST_LabelSelectedObjectType.Text = String.Empty
            End If

            If OMRLIST_PictureSelectedObjectIcon IsNot Nothing Then
                OMRLIST_PictureSelectedObjectIcon.Image = Nothing
                OMRLIST_PictureSelectedObjectIcon.Visible = False
            End If

            ' An empty id makes the indicator update clear the lock image, so no stale lock
            ' overlay remains.
            OMRLIST_UpdateSelectedObjectStateIndicators(String.Empty)
            Return
        End If
        If OMRLIST_PictureSelectedObjectIcon IsNot Nothing Then
            ' The icon is hidden only when the lookup returns Nothing, which happens for an empty
            ' type or an unset image field; unknown types still get the line image.
            OMRLIST_PictureSelectedObjectIcon.Image = OMRLIST_GetSelectedObjectTypeImage(safeType)
            OMRLIST_PictureSelectedObjectIcon.Visible =
                (OMRLIST_PictureSelectedObjectIcon.Image IsNot Nothing)
        End If

        OMRLIST_LabelSelectedObject.Text = safeName

        If OMRLIST_LabelSelectedObjectType IsNot Nothing Then
            OMRLIST_LabelSelectedObjectType.Text = OMRTR_LocalizeObjectType(safeType)
        End If
        ' Runs after the labels so the lock state follows the id that was just shown.
        OMRLIST_UpdateSelectedObjectStateIndicators(safeObjectId)
    End Sub

    ''' <summary>
    ''' Draws the lock image as a 20×20 overlay in the icon's bottom-left corner. The lock
    ''' PictureBox itself is kept hidden, so this paint is where its image appears.
    ''' </summary>
    Private Sub OMRLIST_PictureSelectedObjectIcon_Paint(sender As Object, e As PaintEventArgs)
        If e Is Nothing Then
            Return
        End If

        If OMRLIST_PictureSelectedObjectLockState Is Nothing OrElse
       OMRLIST_PictureSelectedObjectLockState.Image Is Nothing Then
            Return
        End If

        Dim overlaySize As Integer = 20
        ' For a 32-pixel-high icon y is 12; for an icon shorter than 20 pixels Math.Max pins y to
        ' 0, and the overlay is drawn from the top.
        Dim y As Integer = Math.Max(0, OMRLIST_PictureSelectedObjectIcon.ClientSize.Height - overlaySize)

        e.Graphics.DrawImage(
        OMRLIST_PictureSelectedObjectLockState.Image,
        New Rectangle(0, y, overlaySize, overlaySize)
    )
    End Sub
    ''' <summary>
    ''' Updates the lock image used by the icon overlay for the given id. Any Invalidate here makes
    ''' the icon repaint so its Paint handler redraws or removes the overlay.
    ''' </summary>
    Private Sub OMRLIST_UpdateSelectedObjectStateIndicators(objectId As String)
        Dim safeObjectId As String = If(objectId, String.Empty).Trim()

        If safeObjectId.Length = 0 Then
            If OMRLIST_PictureSelectedObjectLockState IsNot Nothing Then
                OMRLIST_PictureSelectedObjectLockState.Image = Nothing
                OMRLIST_PictureSelectedObjectLockState.Visible = False
            End If

            If OMRLIST_PictureSelectedObjectIcon IsNot Nothing Then
                OMRLIST_PictureSelectedObjectIcon.Invalidate()
            End If

            If OMRLIST_PictureSelectedObjectVisibilityState IsNot Nothing Then
                OMRLIST_PictureSelectedObjectVisibilityState.Image = Nothing
                OMRLIST_PictureSelectedObjectVisibilityState.Visible = False
            End If
            Return
        End If

        ' The id is trimmed before the lock state is queried, so ids with stray spaces still
        ' resolve.
        Dim isLocked As Boolean = OMRLIST_GetObjectLockState(safeObjectId)

        If OMRLIST_PictureSelectedObjectLockState IsNot Nothing Then
            OMRLIST_PictureSelectedObjectLockState.Image =
            If(isLocked, OMRLIST_ImageLocked, OMRLIST_ImageUnlocked)
            ' The image is stored but the box stays hidden; the lock shows through the icon's
            ' Paint handler, which the next Invalidate triggers.
            OMRLIST_PictureSelectedObjectLockState.Visible = False

            If OMRLIST_PictureSelectedObjectIcon IsNot Nothing Then
                OMRLIST_PictureSelectedObjectIcon.Invalidate()
            End If

            If OMRLIST_LayersHeaderToolTip IsNot Nothing Then
                ' The tooltip text is fixed English, not passed through OMRLanguageBridge like the
                ' other header strings.
                OMRLIST_LayersHeaderToolTip.SetToolTip(
                OMRLIST_PictureSelectedObjectLockState,
                If(isLocked, "Object is locked", "Object is unlocked")
            )
            End If
        End If

        ' The visibility indicator is cleared in both branches, so it never shows from this
        ' method.
        If OMRLIST_PictureSelectedObjectVisibilityState IsNot Nothing Then
            OMRLIST_PictureSelectedObjectVisibilityState.Image = Nothing
            OMRLIST_PictureSelectedObjectVisibilityState.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Priority order: the list's selected id first, then the page designer's runtime selection,
    ''' otherwise an empty string (never Nothing).
    ''' </summary>
    Private Function OMRLIST_GetCurrentSelectedObjectId() As String

        Dim selectedId As String = OMRLIST_GetSelectedListObjectId()
        If Not String.IsNullOrWhiteSpace(selectedId) Then
            Return selectedId
        End If

        If UserControlomrPageDesigner1 IsNot Nothing Then
            Dim runtimeId As String = UserControlomrPageDesigner1.SelectedRuntimeDesignerObjectId
            If Not String.IsNullOrWhiteSpace(runtimeId) Then
                Return runtimeId
            End If
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Maps a type key to its icon, ignoring case and surrounding spaces. "Bubble" shares the
    ''' bubble grid image, and any other non-empty key, "Line" included, falls through to the line
    ''' image.
    ''' </summary>
    Private Function OMRLIST_GetSelectedObjectTypeImage(objectType As String) As Image
        Dim safeType As String = If(objectType, String.Empty).Trim()

        If safeType.Length = 0 Then

            Return Nothing
        End If

        If String.Equals(safeType, "Frame", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageFrame
        End If

        If String.Equals(safeType, "Shape", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageShape
        End If

        If String.Equals(safeType, "Text", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageText
        End If

        If String.Equals(safeType, "Bubble Grid", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageBubbleGrid
        End If

        If String.Equals(safeType, "Bubble", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageBubbleGrid
        End If

        If String.Equals(safeType, "Image", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageImageObject
        End If

        If String.Equals(safeType, "Barcode", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageBarcode
        End If

        If String.Equals(safeType, "Registration Mark", StringComparison.OrdinalIgnoreCase) Then
            Return OMRLIST_ImageRegistrationMark
        End If

        If String.Equals(safeType, "Pink Correction", StringComparison.OrdinalIgnoreCase) Then
            ' Created on first use and kept in the field, so later calls return the same Image
            ' instance.
            If OMRLIST_ImagePinkCorrection Is Nothing Then
                OMRLIST_ImagePinkCorrection = OMRLIST_CreatePinkCorrectionSelectedIcon()
            End If

            Return OMRLIST_ImagePinkCorrection
        End If

        Return OMRLIST_ImageLine
    End Function
    ''' <summary>
    ''' Builds a 24×24 transparent bitmap with an antialiased circle of diameter 20, inset 2 pixels,
    ''' filled and outlined in the selected-layer colours. The caller gets the bitmap, which the
    ''' type-image lookup caches in a field.
    ''' </summary>
    Private Shared Function OMRLIST_CreatePinkCorrectionSelectedIcon() As Image
        Dim bmp As New Bitmap(24, 24)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)

            Using fillBrush As New SolidBrush(OMRLIST_ColorSelectedLayerFill)
                g.FillEllipse(fillBrush, New RectangleF(2, 2, 20, 20))
            End Using

            Using pen As New Pen(OMRLIST_ColorSelectedLayerBorder, 1.2F)
                g.DrawEllipse(pen, New RectangleF(2, 2, 20, 20))
            End Using
        End Using

        Return bmp
    End Function
    ''' <summary>
    ''' Every Show*Properties method follows this order. It quits silently if either panel control
    ''' is missing, and turns a Nothing item into the no-selection view. Otherwise it updates the
    ''' header, wraps the item in its adapter through OMRTR_PreparePropertyGridObject, then hides
    ''' the placeholder label and raises the grid.
    ''' </summary>
    Private Sub OMRLIST_ShowLineProperties(lineItem As OMRLineLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            Return
        End If

        If lineItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        OMRLIST_UpdateSelectedObjectHeader(lineItem.Name, "Line", lineItem.Id)

        ' The grid edits the adapter, not the layout item directly; the adapter is rebuilt on
        ' every call.
        OMRLIST_PropertyGrid.SelectedObject =
            OMRTR_PreparePropertyGridObject(New OMRLIST_LinePropertyAdapter(lineItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowFrameProperties(frameItem As OMRFrameLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then Return

        If frameItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        OMRLIST_UpdateSelectedObjectHeader(frameItem.Name, "Frame", frameItem.Id)

        OMRLIST_PropertyGrid.SelectedObject =
        OMRTR_PreparePropertyGridObject(New OMRLIST_FramePropertyAdapter(frameItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowShapeProperties(shapeItem As OMRShapeLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then Return

        If shapeItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If
        ' Pink-correction shapes are diverted before the header is written, so they get the "Pink
        ' Correction" type key and its generated icon instead of "Shape".
        If OMRDesignHierarchy.IsPinkCorrectionShape(shapeItem) Then
            OMRLIST_ShowPinkCorrectionProperties(shapeItem)
            Return
        End If


        OMRLIST_UpdateSelectedObjectHeader(shapeItem.Name, "Shape", shapeItem.Id)

        OMRLIST_PropertyGrid.SelectedObject =
        OMRTR_PreparePropertyGridObject(New OMRLIST_ShapePropertyAdapter(shapeItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowPinkCorrectionProperties(shapeItem As OMRShapeLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then Return

        If shapeItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If


        OMRLIST_UpdateSelectedObjectHeader(shapeItem.Name, "Pink Correction", shapeItem.Id)

        ' Uses the same shape adapter as ordinary shapes; only the header type and icon differ.
        OMRLIST_PropertyGrid.SelectedObject =
        OMRTR_PreparePropertyGridObject(New OMRLIST_ShapePropertyAdapter(shapeItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowBubbleGridProperties(bubbleGrid As OMRBubbleGridLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then Return

        If bubbleGrid Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        ' The "Bubble Grid" key must match the string tested in the type-image lookup for the icon
        ' to be chosen.
        OMRLIST_UpdateSelectedObjectHeader(bubbleGrid.Name, "Bubble Grid", bubbleGrid.Id)
        OMRLIST_PropertyGrid.SelectedObject =
    OMRTR_PreparePropertyGridObject(New OMRLIST_BubbleGridPropertyAdapter(bubbleGrid))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowBubbleProperties(bubbleItem As OMRBubbleLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then Return

        If bubbleItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        OMRLIST_UpdateSelectedObjectHeader(bubbleItem.Name, "Bubble", bubbleItem.Id)
        OMRLIST_PropertyGrid.SelectedObject =
    OMRTR_PreparePropertyGridObject(New OMRLIST_BubblePropertyAdapter(bubbleItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowTextProperties(textItem As OMRTextLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            Return
        End If

        If textItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        OMRLIST_UpdateSelectedObjectHeader(textItem.Name, "Text", textItem.Id)

        OMRLIST_PropertyGrid.SelectedObject =
        OMRTR_PreparePropertyGridObject(New OMRLIST_TextPropertyAdapter(textItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowRegistrationMarkProperties(registrationMarkItem As OMRRegistrationMarkLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            Return
        End If

        If registrationMarkItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        OMRLIST_UpdateSelectedObjectHeader(registrationMarkItem.Name, "Registration Mark", registrationMarkItem.Id)

        OMRLIST_PropertyGrid.SelectedObject =
        OMRTR_PreparePropertyGridObject(New OMRLIST_RegistrationMarkPropertyAdapter(registrationMarkItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    Private Sub OMRLIST_ShowImageProperties(imageItem As OMRImageLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            Return
        End If

        If imageItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If
        OMRLIST_UpdateSelectedObjectHeader(imageItem.Name, "Image", imageItem.Id)

        ' Tag pictures and ordinary images share the "Image" header and icon but get different
        ' adapters in the grid.
        If imageItem.IsTagPicture Then
            OMRLIST_PropertyGrid.SelectedObject =
            OMRTR_PreparePropertyGridObject(New OMRLIST_TagPicturePropertyAdapter(imageItem))
        Else
            OMRLIST_PropertyGrid.SelectedObject =
            OMRTR_PreparePropertyGridObject(New OMRLIST_ImagePropertyAdapter(imageItem))
        End If

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub

    Private Sub OMRLIST_ShowBarcodeProperties(barcodeItem As OMRMachineCodeLayoutItem)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            Return
        End If

        If barcodeItem Is Nothing Then
            OMRLIST_ShowNoSelection()
            Return
        End If

        ' Machine-code items use the "Barcode" key, which picks the barcode icon in the type-image
        ' lookup.
        OMRLIST_UpdateSelectedObjectHeader(barcodeItem.Name, "Barcode", barcodeItem.Id)

        OMRLIST_PropertyGrid.SelectedObject =
        OMRTR_PreparePropertyGridObject(New OMRLIST_BarcodePropertyAdapter(barcodeItem))

        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()
    End Sub
    ''' <summary>
    ''' Restores the empty inspector. The header is cleared through an empty name, the grid receives
    ''' the prepared form of Nothing before it is hidden, and the placeholder label is shown on top.
    ''' </summary>
    Private Sub OMRLIST_ShowNoSelection()
        OMRLIST_UpdateSelectedObjectHeader(String.Empty, String.Empty, "")
        If OMRLIST_PropertyGrid IsNot Nothing Then
            OMRLIST_PropertyGrid.SelectedObject =
                OMRTR_PreparePropertyGridObject(Nothing)
            OMRLIST_PropertyGrid.Visible = False
        End If

        If OMRLIST_LabelNoObjectSelected IsNot Nothing Then
            OMRLIST_LabelNoObjectSelected.Visible = True
            OMRLIST_LabelNoObjectSelected.BringToFront()
        End If
    End Sub
    ''' <summary>
    ''' Attaches the drag handlers to a control and all its descendants. Removing each handler
    ''' before adding it means repeated calls on an already-hooked control leave exactly one
    ''' subscription.
    ''' </summary>
    Private Sub OMRLIST_HookNumericDragMouseInput(rootControl As Control)
        If rootControl Is Nothing Then
            Return
        End If
        RemoveHandler rootControl.MouseDown, AddressOf OMRLIST_NumericDragMouseDown
        AddHandler rootControl.MouseDown, AddressOf OMRLIST_NumericDragMouseDown
        RemoveHandler rootControl.MouseMove, AddressOf OMRLIST_NumericDragMouseMove
        AddHandler rootControl.MouseMove, AddressOf OMRLIST_NumericDragMouseMove
        RemoveHandler rootControl.MouseUp, AddressOf OMRLIST_NumericDragMouseUp
        AddHandler rootControl.MouseUp, AddressOf OMRLIST_NumericDragMouseUp
        RemoveHandler rootControl.MouseLeave, AddressOf OMRLIST_NumericDragMouseLeave
        AddHandler rootControl.MouseLeave, AddressOf OMRLIST_NumericDragMouseLeave
        RemoveHandler rootControl.MouseCaptureChanged, AddressOf OMRLIST_NumericDragMouseCaptureChanged
        AddHandler rootControl.MouseCaptureChanged, AddressOf OMRLIST_NumericDragMouseCaptureChanged
        ' ControlAdded keeps the hook live, so child controls created later, such as grid editors,
        ' are hooked too.
        RemoveHandler rootControl.ControlAdded, AddressOf OMRLIST_NumericDragControlAdded
        AddHandler rootControl.ControlAdded, AddressOf OMRLIST_NumericDragControlAdded

        For Each child As Control In rootControl.Controls
            OMRLIST_HookNumericDragMouseInput(child)
        Next
    End Sub
    Private Sub OMRLIST_NumericDragControlAdded(sender As Object, e As ControlEventArgs)
        If e Is Nothing OrElse e.Control Is Nothing Then
            Return
        End If

        OMRLIST_HookNumericDragMouseInput(e.Control)
    End Sub
    ''' <summary>
    ''' Only a left press on a shown property grid can begin a drag. Presses are ignored while a
    ''' drag is active or a start is still pending, so fast repeated clicks queue at most one
    ''' deferred start.
    ''' </summary>
    Private Sub OMRLIST_NumericDragMouseDown(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        If OMRLIST_PropertyGrid Is Nothing Then
            Return
        End If

        If OMRLIST_NumericDragActive Then
            Return
        End If

        If OMRLIST_NumericDragStartPending Then
            Return
        End If

        OMRLIST_NumericDragStartPending = True
        ' Uses the screen position rather than e.Location, so presses from any nested control give
        ' coordinates comparable with later screen-based checks.
        OMRLIST_NumericDragPendingScreenPoint = Control.MousePosition
        OMRLIST_NumericDragPendingSourceControl = TryCast(sender, Control)

        ' BeginInvoke defers the start until the current mouse-down message has finished
        ' processing, when SelectedGridItem can reflect the row that was clicked.
        BeginInvoke(New MethodInvoker(AddressOf OMRLIST_TryStartPendingNumericDrag))
    End Sub
    ''' <summary>
    ''' Decides whether the pending press becomes a drag. Each failed check returns with no drag
    ''' state changed.
    ''' </summary>
    Private Sub OMRLIST_TryStartPendingNumericDrag()
        If Not OMRLIST_NumericDragStartPending Then
            Return
        End If

        Dim pendingScreenPoint As Point = OMRLIST_NumericDragPendingScreenPoint
        Dim pendingSourceControl As Control = OMRLIST_NumericDragPendingSourceControl

        ' Pending state is cleared before any check, so an early return never leaves a stale
        ' pending start that would block the next mouse-down.
        OMRLIST_NumericDragStartPending = False
        OMRLIST_NumericDragPendingScreenPoint = Point.Empty
        OMRLIST_NumericDragPendingSourceControl = Nothing

        If OMRLIST_PropertyGrid Is Nothing Then
            Return
        End If

        If OMRLIST_NumericDragActive Then
            Return
        End If

        ' If the left button was already released by the time this runs, the press was a plain
        ' click and is left to the grid.
        If (Control.MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then
            Return
        End If

        ' Drags begin only from the value column; presses on the name side are ignored.
        If Not OMRLIST_IsScreenPointOnPropertyValueSide(pendingScreenPoint) Then
            Return
        End If

        Dim selectedItem As GridItem = OMRLIST_PropertyGrid.SelectedGridItem
        If selectedItem Is Nothing OrElse selectedItem.PropertyDescriptor Is Nothing Then
            Return
        End If

        Dim descriptor As System.ComponentModel.PropertyDescriptor = selectedItem.PropertyDescriptor

        ' Read-only properties and properties whose drag increment is zero or negative never start
        ' a drag.
        If descriptor.IsReadOnly OrElse OMRLIST_GetNumericDragIncrement(descriptor) <= 0 Then
            Return
        End If

        Dim target As Object = OMRLIST_PropertyGrid.SelectedObject
        If target Is Nothing Then
            Return
        End If

        ' The value is read through the descriptor from the adapter object the grid is showing.
        Dim rawValue As Object = descriptor.GetValue(target)
        If rawValue Is Nothing Then
            Return
        End If

        Dim startValue As Double

        Try
            ' Invariant culture keeps string values from depending on the user's locale. A value
            ' such as 12.5 converts directly, while a non-convertible type, an unparseable string
            ' or an out-of-range value aborts the drag silently.
            startValue = Convert.ToDouble(rawValue, CultureInfo.InvariantCulture)
        Catch ex As InvalidCastException
            Return
        Catch ex As FormatException
            Return
        Catch ex As OverflowException
            Return
        End Try

        ' All drag state is set together only after every check has passed. A drag that starts has
        ' its property, target, baseline X and start value assigned at this point, and the step
        ' index reset to 0.
        OMRLIST_NumericDragActive = True
        OMRLIST_NumericDragProperty = descriptor
        OMRLIST_NumericDragTarget = target
        ' The baseline is the X of the original press, not the current mouse position, so movement
        ' made before this deferred call still counts.
        OMRLIST_NumericDragStartScreenX = pendingScreenPoint.X
        OMRLIST_NumericDragStartValue = startValue
        OMRLIST_NumericDragLastStepIndex = 0
        OMRLIST_NumericDragLivePreviewUsed = False
        OMRLIST_NumericDragNeedsFullReloadCommit = False

        OMRLIST_NumericDragSourceControl = pendingSourceControl
        If OMRLIST_NumericDragSourceControl IsNot Nothing Then
            OMRLIST_NumericDragOriginalCursor = OMRLIST_NumericDragSourceControl.Cursor
            ' Capture keeps mouse messages coming to the source control even when the pointer
            ' leaves it during the drag.
            OMRLIST_NumericDragSourceControl.Capture = True
            OMRLIST_NumericDragSourceControl.Cursor = OMRLIST_GetNumericDragCursor()
        End If

        OMRLIST_PropertyGrid.Cursor = OMRLIST_GetNumericDragCursor()
        ' Setting the drag cursor on the grid and as Cursor.Current makes it show right away, not
        ' only after the next mouse move.
        Cursor.Current = OMRLIST_GetNumericDragCursor()
    End Sub
End Class
