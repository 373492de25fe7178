' Loads the layer-list icons and a numeric-drag cursor from an Icons folder beside the executable,
' and draws built-in fallbacks for some icon types. It owner-draws the type column of the layer
' ListView using those icons. It also watches right-clicks on the property grid's value side to
' open either a ColorDialog or a per-character color dialog. After a successful edit it refreshes
' the grid and calls NotifyLayoutChanged on the page surface. Two open-dialog flags block
' re-entry, and the icon fields are always disposed before they are reloaded.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO


Partial Public Class FormOMRDesigner
    Inherits Form

#Region "Layer List, Property Grid and Color Dialog Handling"

    Private Const BlenderSidePanelMinimumHeightLogical As Integer = 120
    ''' <summary>
    ''' OMRLIST_LoadLayerIcon looks for each of these names in the Icons folder and its Layers
    ''' subfolder, under both the base directory and the startup path.
    ''' </summary>
    Private Const OMRLIST_VisibleIconFile As String = "layer_visible.png"
    Private Const OMRLIST_HiddenIconFile As String = "layer_hidden.png"
    Private Const OMRLIST_UnlockedIconFile As String = "layer_unlocked.png"
    Private Const OMRLIST_LockedIconFile As String = "layer_locked.png"
    Private Const OMRLIST_LineIconFile As String = "layer_line.png"
    Private Const OMRLIST_FrameIconFile As String = "layer_frame.png"
    Private Const OMRLIST_ShapeIconFile As String = "layer_shape.png"
    Private Const OMRLIST_TextIconFile As String = "layer_text.png"
    Private Const OMRLIST_BubbleGridIconFile As String = "layer_bubbles.png"
    Private Const OMRLIST_ImageObjectIconFile As String = "image.png"
    Private Const OMRLIST_BarcodeIconFile As String = "barcode.png"
    Private Const OMRLIST_RegistrationMarkIconFile As String = "square.png"

    ''' <summary>
    ''' Set while a dialog is showing, so that a right-click queued through BeginInvoke meanwhile
    ''' cannot open a second dialog.
    ''' </summary>
    Private OMRLIST_StrokeColorDialogOpen As Boolean
    Private OMRLIST_CharacterColorDialogOpen As Boolean
    Private Const OMRLIST_NumericDragCursorFile As String = "property_numeric_drag.cur"
    ''' <summary>
    ''' Owned by the form and disposed before each reload; while it is Nothing,
    ''' OMRLIST_GetNumericDragCursor returns SizeWE instead.
    ''' </summary>
    Private OMRLIST_NumericDragCursor As Cursor
    Private Const FloatingImageButtonMargin As Integer = 14
    ''' <summary>
    ''' Puts back the cursor saved at drag start on the source control, or Default if none was
    ''' saved, then clears the saved cursor so the next drag captures a fresh one.
    ''' </summary>
    Private Sub OMRLIST_RestoreNumericDragCursor()
        If OMRLIST_NumericDragSourceControl IsNot Nothing Then
            If OMRLIST_NumericDragOriginalCursor IsNot Nothing Then
                OMRLIST_NumericDragSourceControl.Cursor = OMRLIST_NumericDragOriginalCursor

            Else
                OMRLIST_NumericDragSourceControl.Cursor = Cursors.Default

            End If

        End If

        OMRLIST_NumericDragOriginalCursor = Nothing
        If OMRLIST_PropertyGrid IsNot Nothing Then
            OMRLIST_PropertyGrid.Cursor = Cursors.Default

        End If

        Cursor.Current = Cursors.Default

    End Sub
    ''' <summary>
    ''' Disposes any earlier cursor first so reloading does not leak the handle, then tries the base
    ''' directory before the startup path; the first file that constructs wins.
    ''' </summary>
    Private Sub OMRLIST_LoadNumericDragCursor()
        If OMRLIST_NumericDragCursor IsNot Nothing Then
            OMRLIST_NumericDragCursor.Dispose()
            OMRLIST_NumericDragCursor = Nothing

        End If

        For Each cursorPath In New String() {Path.Combine(AppContext.BaseDirectory, "Icons", OMRLIST_NumericDragCursorFile), Path.Combine(Application.StartupPath, "Icons", OMRLIST_NumericDragCursorFile)}
            If File.Exists(cursorPath) Then
                Try
                    OMRLIST_NumericDragCursor = New Cursor(cursorPath)

                Catch ex As ArgumentException
                    ' A bad cursor format or a read error moves on to the next candidate path; if
                    ' none loads, the field stays Nothing.
                    Continue For

                Catch ex As IOException
                    Continue For

                End Try

                ' Reached only after a successful load, so a working cursor is never overwritten
                ' by a later candidate.
                Exit For

            End If

        Next

    End Sub
    Private Function OMRLIST_GetNumericDragCursor() As Cursor
        Return If(OMRLIST_NumericDragCursor, Cursors.SizeWE)

    End Function
    ''' <summary>
    ''' Recursively subscribes the root and every descendant, and handles ControlAdded so that child
    ''' controls created later are hooked too. Removing each handler before adding it keeps one
    ''' subscription per control when the same tree is hooked again.
    ''' </summary>
    Private Sub OMRLIST_HookStrokeColorMouseInput(rootControl As Control)
        If rootControl Is Nothing Then
            Return

        End If

        RemoveHandler rootControl.MouseUp, AddressOf OMRLIST_StrokeColorMouseUp
        AddHandler rootControl.MouseUp, AddressOf OMRLIST_StrokeColorMouseUp
        RemoveHandler rootControl.ControlAdded, AddressOf OMRLIST_StrokeColorControlAdded
        AddHandler rootControl.ControlAdded, AddressOf OMRLIST_StrokeColorControlAdded
        For Each innerControl As Control In rootControl.Controls
            OMRLIST_HookStrokeColorMouseInput(innerControl)

        Next

    End Sub
    Private Sub OMRLIST_StrokeColorControlAdded(sender As Object, e As ControlEventArgs)
        If e Is Nothing OrElse e.Control Is Nothing Then
            Return

        End If

        OMRLIST_HookStrokeColorMouseInput(e.Control)

    End Sub
    ''' <summary>
    ''' The name match is ordinal and case-sensitive; this row opens the per-character dialog
    ''' instead of a ColorDialog.
    ''' </summary>
    Private Shared Function OMRLIST_IsCharacterColorsProperty(descriptor As PropertyDescriptor) As Boolean
        If descriptor Is Nothing Then
            Return False

        End If

        Return String.Equals(descriptor.Name, "CharacterColors", StringComparison.Ordinal)

    End Function
    ''' <summary>
    ''' Decides which grid rows a right-click turns into a ColorDialog; the name must match exactly,
    ''' case included.
    ''' </summary>
    Private Shared Function OMRLIST_IsColorProperty(descriptor As PropertyDescriptor) As Boolean
        If descriptor Is Nothing Then
            Return False

        End If

        Return String.Equals(descriptor.Name, "StrokeColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "BorderColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "BorderColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "FillColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "TextColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "GradientColor1", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "GradientColor2", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "GradientColor3", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "GradientColor4", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "BorderColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "FillColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "LabelColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "RowLabelColor", StringComparison.Ordinal) OrElse
                String.Equals(descriptor.Name, "ColumnLabelColor", StringComparison.Ordinal)

    End Function
    ''' <summary>
    ''' Acts only on right-clicks. It uses the grid's current selection rather than hit-testing the
    ''' row under the pointer.
    ''' </summary>
    Private Sub OMRLIST_StrokeColorMouseUp(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Right OrElse OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_StrokeColorDialogOpen Then
            Return

        End If

        Dim gridItem = OMRLIST_PropertyGrid.SelectedGridItem
        If gridItem Is Nothing OrElse gridItem.PropertyDescriptor Is Nothing Then
            Return

        End If

        If Not OMRLIST_IsColorProperty(gridItem.PropertyDescriptor) AndAlso Not OMRLIST_IsCharacterColorsProperty(gridItem.PropertyDescriptor) Then
            Return

        End If

        ' Clicks left of 44% of the grid width are ignored. For example, a grid 400 wide gives a
        ' threshold of CInt(176.0) = 176, so only X >= 176 opens a dialog.
        Dim clientPoint = OMRLIST_PropertyGrid.PointToClient(Control.MousePosition)
        If clientPoint.X < CInt(OMRLIST_PropertyGrid.ClientSize.Width * 0.44) Then
            Return

        End If

        ' Checked before the general color path, because OMRLIST_IsColorProperty is false for
        ' CharacterColors.
        If OMRLIST_IsCharacterColorsProperty(gridItem.PropertyDescriptor) Then
            ' BeginInvoke defers the modal dialog until the current mouse event has finished.
            BeginInvoke(CType(AddressOf OMRLIST_ShowCharacterColorOverridesDialog, MethodInvoker))
            Return

        End If

        BeginInvoke(CType(AddressOf OMRLIST_ShowStrokeColorDialog, MethodInvoker))

    End Sub
    ''' <summary>
    ''' Re-checks the grid, flag and selection because they may have changed between BeginInvoke and
    ''' this call.
    ''' </summary>
    Private Sub OMRLIST_ShowStrokeColorDialog()
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_StrokeColorDialogOpen Then
            Return

        End If

        Dim gridItem = OMRLIST_PropertyGrid.SelectedGridItem
        If gridItem Is Nothing OrElse gridItem.PropertyDescriptor Is Nothing OrElse Not OMRLIST_IsColorProperty(gridItem.PropertyDescriptor) Then
            Return

        End If

        Dim selectedObject = OMRLIST_PropertyGrid.SelectedObject
        If selectedObject Is Nothing Then
            Return

        End If

        Dim currentValue = gridItem.PropertyDescriptor.GetValue(selectedObject)
        ' A value that is not a Color, including Nothing, opens the dialog preset to black.
        Dim currentColor As Color = Color.Black
        If TypeOf currentValue Is Color Then
            currentColor = CType(currentValue, Color)

        End If

        ' The flag is set before the dialog shows, and Finally clears it even when the user
        ' cancels and the method returns early.
        OMRLIST_StrokeColorDialogOpen = True
        Try
            Using colorDialog As New ColorDialog()
                colorDialog.Color = currentColor
                colorDialog.FullOpen = True
                colorDialog.AnyColor = True
                If colorDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return

                End If

                ' Writes through the descriptor into the selected object, then repaints both the
                ' grid and the page so they show the new color.
                gridItem.PropertyDescriptor.SetValue(selectedObject, colorDialog.Color)
                OMRLIST_PropertyGrid.Refresh()
                If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
                    UserControlomrPageDesigner1.PageSurface.NotifyLayoutChanged()

                End If

            End Using

        Finally
            OMRLIST_StrokeColorDialogOpen = False

        End Try

    End Sub
    ''' <summary>
    ''' Works only when the grid shows a text adapter with a source text item, because the dialog
    ''' edits that text item directly.
    ''' </summary>
    Private Sub OMRLIST_ShowCharacterColorOverridesDialog()
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_CharacterColorDialogOpen Then
            Return

        End If

        Dim propertyAdapter = TryCast(OMRLIST_PropertyGrid.SelectedObject, OMRLIST_TextPropertyAdapter)
        If propertyAdapter Is Nothing OrElse propertyAdapter.SourceTextItem Is Nothing Then
            Return

        End If

        OMRLIST_CharacterColorDialogOpen = True
        Try
            Using characterColorDialog As New OMRLIST_CharacterColorOverridesDialog(propertyAdapter.SourceTextItem)
                characterColorDialog.ShowDialog(Me)
                ' The grid and page are refreshed only if the dialog reports changes; closing it
                ' without edits does nothing further.
                If characterColorDialog.HasChanges Then
                    OMRLIST_PropertyGrid.Refresh()
                    If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
                        UserControlomrPageDesigner1.PageSurface.NotifyLayoutChanged()

                    End If

                End If

            End Using

        Finally
            OMRLIST_CharacterColorDialogOpen = False

        End Try

    End Sub
    ''' <summary>
    ''' Treats null as empty and turns CRLF and lone CR into LF. It then splits into lines and
    ''' collects the text elements of each line, so the line breaks themselves are dropped. For
    ''' example, "a" + CRLF + "b" gives ["a", "b"], and empty input gives an empty list.
    ''' </summary>
    Private Shared Function OMRLIST_GetVisibleUnicodeTextElements(content As String) As List(Of String)
        Dim textElements As New List(Of String)()
        Dim normalizedContent = If(content, String.Empty).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        For Each lineText In normalizedContent.Split({ChrW(10)}, StringSplitOptions.None)
            ' Text elements keep combining sequences together, so a base letter with its accent
            ' counts as one entry rather than two chars.
            Dim enumerator = StringInfo.GetTextElementEnumerator(lineText)
            While enumerator.MoveNext()
                textElements.Add(enumerator.GetTextElement())

            End While

        Next

        Return textElements

    End Function
    Private Sub OMRLIST_PropertyGrid_PropertyValueChanged(sender As Object, e As PropertyValueChangedEventArgs)
        ' Does nothing while a numeric drag is active or about to start.
        If OMRLIST_NumericDragActive OrElse OMRLIST_NumericDragStartPending OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing Then
            Return

        End If

        Try
            UserControlomrPageDesigner1.PageSurface.NotifyLayoutChanged()

        Catch ex As ArgumentException
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M048", "Invalid Property"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

        End Try
        OMRLIST_UpdateSelectedObjectStateIndicators(OMRLIST_GetCurrentSelectedObjectId())

    End Sub
    ''' <summary>
    ''' Disposes the current icons first so a reload does not leak them. Frame, shape, text,
    ''' bubble-grid and registration-mark icons get a drawn fallback when no file loads; the others
    ''' may stay Nothing.
    ''' </summary>
    Private Sub OMRLIST_LoadLayerIcons()
        OMRLIST_DisposeLayerIcons()
        OMRLIST_ImageVisible = OMRLIST_LoadLayerIcon(OMRLIST_VisibleIconFile)
        OMRLIST_ImageHidden = OMRLIST_LoadLayerIcon(OMRLIST_HiddenIconFile)
        OMRLIST_ImageUnlocked = OMRLIST_LoadLayerIcon(OMRLIST_UnlockedIconFile)
        OMRLIST_ImageLocked = OMRLIST_LoadLayerIcon(OMRLIST_LockedIconFile)
        OMRLIST_ImageLine = OMRLIST_LoadLayerIcon(OMRLIST_LineIconFile)
        OMRLIST_ImageFrame = OMRLIST_LoadLayerIcon(OMRLIST_FrameIconFile)
        If OMRLIST_ImageFrame Is Nothing Then
            OMRLIST_ImageFrame = OMRLIST_CreateFrameTypeFallbackIcon()

        End If

        OMRLIST_ImageShape = OMRLIST_LoadLayerIcon(OMRLIST_ShapeIconFile)
        If OMRLIST_ImageShape Is Nothing Then
            OMRLIST_ImageShape = OMRLIST_CreateShapeTypeFallbackIcon()

        End If

        OMRLIST_ImageText = OMRLIST_LoadLayerIcon(OMRLIST_TextIconFile)
        If OMRLIST_ImageText Is Nothing Then
            OMRLIST_ImageText = OMRLIST_CreateTextTypeFallbackIcon()

        End If

        OMRLIST_ImageBubbleGrid = OMRLIST_LoadLayerIcon(OMRLIST_BubbleGridIconFile)
        If OMRLIST_ImageBubbleGrid Is Nothing Then
            OMRLIST_ImageBubbleGrid = OMRLIST_CreateBubbleGridTypeFallbackIcon()

        End If

        OMRLIST_ImageImageObject = OMRLIST_LoadLayerIcon(OMRLIST_ImageObjectIconFile)
        OMRLIST_ImageBarcode = OMRLIST_LoadLayerIcon(OMRLIST_BarcodeIconFile)
        OMRLIST_ImageRegistrationMark = OMRLIST_LoadLayerIcon(OMRLIST_RegistrationMarkIconFile)
        If OMRLIST_ImageRegistrationMark Is Nothing Then
            OMRLIST_ImageRegistrationMark = OMRLIST_CreateRegistrationMarkTypeFallbackIcon()

        End If

    End Sub
    ''' <summary>
    ''' Whitespace or empty names return Nothing. Candidate paths are tried in order, and the first
    ''' readable image is returned.
    ''' </summary>
    Private Shared Function OMRLIST_LoadLayerIcon(fileName As String) As Image
        If String.IsNullOrWhiteSpace(fileName) Then
            Return Nothing

        End If

        For Each iconPath In New String() {Path.Combine(AppContext.BaseDirectory, "Icons", fileName), Path.Combine(AppContext.BaseDirectory, "Icons", "Layers", fileName), Path.Combine(Application.StartupPath, "Icons", fileName), Path.Combine(Application.StartupPath, "Icons", "Layers", fileName)}
            If File.Exists(iconPath) Then
                Try
                    ' The image is copied into a new Bitmap inside Using, so the file handle that
                    ' Image.FromFile keeps open is released.
                    Using loadedImage As Image = Image.FromFile(iconPath)
                        Return New Bitmap(loadedImage)

                    End Using

                Catch ex As ArgumentException
                    ' Bad image data, read errors and access denials each skip to the next
                    ' candidate path.
                    Continue For

                Catch ex As IOException
                    Continue For

                Catch ex As UnauthorizedAccessException
                    Continue For

                End Try

            End If

        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' On a 24x24 canvas, a translucent shadow offset by 2 px sits under a black 15x15 square with
    ''' a grey outline.
    ''' </summary>
    Private Shared Function OMRLIST_CreateRegistrationMarkTypeFallbackIcon() As Image
        Dim iconBitmap As New Bitmap(24, 24)
        Using g As Graphics = Graphics.FromImage(iconBitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using shadowBrush As New SolidBrush(Color.FromArgb(70, 0, 0, 0))
                g.FillRectangle(shadowBrush, 5, 5, 15, 15)

            End Using

            Using squareBrush As New SolidBrush(Color.Black)
                g.FillRectangle(squareBrush, 3, 3, 15, 15)

            End Using

            Using borderPen As New Pen(Color.FromArgb(95, 95, 95), 1.0F)
                g.DrawRectangle(borderPen, 3, 3, 15, 15)

            End Using

        End Using

        Return iconBitmap

    End Function
    ''' <summary>
    ''' Draws two nested square outlines, a heavier outer one and a lighter inner one, on a
    ''' transparent 32x32 canvas.
    ''' </summary>
    Private Shared Function OMRLIST_CreateFrameTypeFallbackIcon() As Image
        Dim iconBitmap As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(iconBitmap)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using strokePen As New Pen(Color.FromArgb(70, 70, 70), 3.0F)
                g.DrawRectangle(strokePen, 4, 4, 23, 23)

            End Using

            Using innerPen As New Pen(Color.FromArgb(120, 120, 120), 2.0F)
                g.DrawRectangle(innerPen, 9, 9, 13, 13)

            End Using

        End Using

        Return iconBitmap

    End Function
    ''' <summary>
    ''' Draws an overlapping rectangle and circle to stand for a generic shape.
    ''' </summary>
    Private Shared Function OMRLIST_CreateShapeTypeFallbackIcon() As Image
        Dim iconBitmap As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(iconBitmap)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using strokePen As New Pen(Color.FromArgb(70, 70, 70), 2.5F)
                g.DrawRectangle(strokePen, 4, 7, 14, 11)
                g.DrawEllipse(strokePen, 13, 13, 14, 14)

            End Using

        End Using

        Return iconBitmap

    End Function
    Private Shared Function OMRLIST_CreateTextTypeFallbackIcon() As Image
        Dim iconBitmap As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(iconBitmap)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Pixel units keep the glyph size fixed whatever the screen DPI.
            Using iconFont As New Font("Segoe UI", 17.0F, FontStyle.Bold, GraphicsUnit.Pixel)
                TextRenderer.DrawText(g, "T", iconFont, New Rectangle(3, 2, 26, 27), Color.FromArgb(70, 70, 70), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)

            End Using

        End Using

        Return iconBitmap

    End Function
    Private Shared Function OMRLIST_CreateBubbleGridTypeFallbackIcon() As Image
        Dim iconBitmap As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(iconBitmap)
            g.Clear(Color.Transparent)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using dotPen As New Pen(Color.FromArgb(70, 70, 70), 2.0F)
                ' A 3x3 grid on a 9 px pitch puts circles at 4, 13 and 22; the last one spans 22
                ' to 28 inside the 32 px canvas.
                For row = 0 To 2
                    For column = 0 To 2
                        g.DrawEllipse(dotPen, 4 + (column * 9), 4 + (row * 9), 6, 6)

                    Next

                Next

            End Using

        End Using

        Return iconBitmap

    End Function
    ''' <summary>
    ''' Fits the icon into a square of at most 22 px, with a 4 px side and 3 px vertical margin,
    ''' keeping its aspect ratio and centering it. For example, a 40x20 cell gives available 32x14
    ''' and a target of 14, so a 32x32 icon scales by 0.4375 to 14x14 at left offset (40-14)\2 = 13.
    ''' </summary>
    Private Shared Sub OMRLIST_DrawCenteredLayerIcon(graphicsValue As Graphics, cellBounds As Rectangle, iconImage As Image)
        If graphicsValue Is Nothing OrElse iconImage Is Nothing OrElse iconImage.Width <= 0 OrElse iconImage.Height <= 0 Then
            Return

        End If

        Dim availableWidth = Math.Max(1, cellBounds.Width - 8)
        Dim availableHeight = Math.Max(1, cellBounds.Height - 6)
        Dim targetSide = Math.Min(22, Math.Min(availableWidth, availableHeight))
        Dim scaleFactor = Math.Min(CDbl(targetSide) / CDbl(iconImage.Width), CDbl(targetSide) / CDbl(iconImage.Height))
        Dim drawWidth = Math.Max(1, CInt(iconImage.Width * scaleFactor))
        Dim drawHeight = Math.Max(1, CInt(iconImage.Height * scaleFactor))
        Dim drawLeft = cellBounds.Left + ((cellBounds.Width - drawWidth) \ 2)
        Dim drawTop = cellBounds.Top + ((cellBounds.Height - drawHeight) \ 2)
        ' The caller's interpolation and smoothing modes are saved and restored in Finally, so
        ' later drawing on the same Graphics is unaffected.
        Dim previousInterpolationMode = graphicsValue.InterpolationMode
        Dim previousSmoothingMode = graphicsValue.SmoothingMode
        Try
            graphicsValue.InterpolationMode = InterpolationMode.HighQualityBicubic
            graphicsValue.SmoothingMode = SmoothingMode.HighQuality
            graphicsValue.DrawImage(iconImage, New Rectangle(drawLeft, drawTop, drawWidth, drawHeight))

        Finally
            graphicsValue.InterpolationMode = previousInterpolationMode
            graphicsValue.SmoothingMode = previousSmoothingMode

        End Try

    End Sub
    ''' <summary>
    ''' Disposes all thirteen image fields, then sets them to Nothing so that no later paint or
    ''' dispose touches a released image.
    ''' </summary>
    Private Sub OMRLIST_DisposeLayerIcons()
        OMRLIST_DisposeImage(OMRLIST_ImageVisible)
        OMRLIST_DisposeImage(OMRLIST_ImageHidden)
        OMRLIST_DisposeImage(OMRLIST_ImageUnlocked)
        OMRLIST_DisposeImage(OMRLIST_ImageLocked)
        OMRLIST_DisposeImage(OMRLIST_ImageLine)
        OMRLIST_DisposeImage(OMRLIST_ImageFrame)
        OMRLIST_DisposeImage(OMRLIST_ImageShape)
        OMRLIST_DisposeImage(OMRLIST_ImageText)
        OMRLIST_DisposeImage(OMRLIST_ImageBubbleGrid)
        OMRLIST_DisposeImage(OMRLIST_ImageImageObject)
        OMRLIST_DisposeImage(OMRLIST_ImageBarcode)
        OMRLIST_DisposeImage(OMRLIST_ImageRegistrationMark)
        OMRLIST_DisposeImage(OMRLIST_ImagePinkCorrection)
        OMRLIST_ImageVisible = Nothing
        OMRLIST_ImageHidden = Nothing
        OMRLIST_ImageUnlocked = Nothing
        OMRLIST_ImageLocked = Nothing
        OMRLIST_ImageLine = Nothing
        OMRLIST_ImageFrame = Nothing
        OMRLIST_ImageShape = Nothing
        OMRLIST_ImageText = Nothing
        OMRLIST_ImageBubbleGrid = Nothing
        OMRLIST_ImageImageObject = Nothing
        OMRLIST_ImageBarcode = Nothing
        OMRLIST_ImageRegistrationMark = Nothing
        OMRLIST_ImagePinkCorrection = Nothing

    End Sub
    Private Shared Sub OMRLIST_DisposeImage(imageValue As Image)
        If imageValue IsNot Nothing Then
            imageValue.Dispose()

        End If

    End Sub
    Private Sub OMRLIST_ListView_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs)
        e.DrawDefault = True

    End Sub
    ''' <summary>
    ''' Custom drawing applies only in Details view, and only the fourth subitem (the type-icon
    ''' column) is painted here. Rows with fewer than four subitems are left unpainted by this
    ''' handler.
    ''' </summary>
    Private Sub OMRLIST_ListView_DrawItem(sender As Object, e As DrawListViewItemEventArgs)
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse e.Item Is Nothing Then
            Return

        End If

        If OMRLIST_ListViewDesignerObjects.View <> View.Details Then
            e.DrawDefault = True
            Return

        End If

        If e.Item.SubItems.Count <= 3 Then
            Return

        End If

        Dim typeIconBounds = e.Item.SubItems(3).Bounds
        If typeIconBounds.Width <= 0 OrElse typeIconBounds.Height <= 0 Then
            Return

        End If

        Dim itemObjectId = OMRLIST_GetLayerItemObjectId(e.Item)
        ' The primary selection is matched by object id, ignoring case. When no primary id is set,
        ' the row's own Selected state decides.
        Dim isPrimarySelected = itemObjectId.Length > 0 AndAlso String.Equals(itemObjectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then
            isPrimarySelected = e.Item.Selected

        End If

        Dim isSecondarySelection = Not isPrimarySelected AndAlso OMRLIST_IsSecondaryLayerSelection(e.Item)
        Dim backColor As Color
        If isPrimarySelected Then
            backColor = OMRLIST_ColorSelectedLayerFill

        ElseIf isSecondarySelection Then
            backColor = OMRLIST_GetSecondarySelectionFillColor(e.Item)

        Else
            ' Unselected rows alternate colors: even indexes use the layer background and odd
            ' indexes use the alternate fill.
            backColor = If(e.Item.Index Mod 2 = 0, OMRLIST_ColorLayersBackground, OMRLIST_ColorAlternateRowFill)

        End If

        ' Max keeps the fill width positive when the type column extends past the client area. The
        ' fill runs to the client's right edge and is inset by 1 px top and bottom.
        Dim listViewClientRight = Math.Max(typeIconBounds.Right, OMRLIST_ListViewDesignerObjects.ClientRectangle.Right)
        Dim backgroundBounds = New Rectangle(typeIconBounds.Left, e.Bounds.Top + 1, Math.Max(1, listViewClientRight - typeIconBounds.Left - 1), Math.Max(1, e.Bounds.Height - 2))
        Using backBrush As New SolidBrush(backColor)
            e.Graphics.FillRectangle(backBrush, backgroundBounds)

        End Using

        Dim iconImage = OMRLIST_GetBulkTypeImage(e.Item.SubItems(3).Text)
        ' Rows whose type text has no image fall back to the line icon; if that is also Nothing,
        ' the drawing call returns without drawing.
        If iconImage Is Nothing Then
            iconImage = OMRLIST_ImageLine

        End If

        OMRLIST_DrawCenteredLayerIcon(e.Graphics, typeIconBounds, iconImage)

    End Sub
    ''' <summary>
    ''' Counts the secondary-selected rows above this one and uses the parity so that consecutive
    ''' secondary rows alternate. For example, the third such row has ordinal 2 and gets the base
    ''' color. Each call scans all earlier rows.
    ''' </summary>
    Private Function OMRLIST_GetSecondarySelectionFillColor(layerItem As ListViewItem) As Color
        If layerItem Is Nothing OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then
            Return OMRLIST_ColorSecondarySelectedLayerFill

        End If

        Dim secondaryOrdinal As Integer = 0
        For itemIndex = 0 To layerItem.Index - 1
            If itemIndex < 0 OrElse itemIndex >= OMRLIST_ListViewDesignerObjects.Items.Count Then
                Continue For

            End If

            Dim checkedItem = OMRLIST_ListViewDesignerObjects.Items(itemIndex)
            If OMRLIST_IsSecondaryLayerSelection(checkedItem) Then
                secondaryOrdinal += 1

            End If

        Next

        Return If(secondaryOrdinal Mod 2 = 0, OMRLIST_ColorSecondarySelectedLayerFill, OMRLIST_ColorSecondarySelectedLayerFillAlternate)

    End Function

#End Region

End Class
