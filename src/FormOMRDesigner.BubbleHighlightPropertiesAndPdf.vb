' Extends the OMR designer form with three features that share its layer list, property grid and
' page designer. When a layer or page object is selected, its ID is resolved against the current
' layout, and a bubble-highlight shape is shown in the property grid through an adapter. After the
' form is shown, one deferred step installs an owner-draw handler that paints a marker icon in the
' layer list's type column. A second Shown handler binds an existing button by name to the
' correction-map PDF export, which checks the layout, asks for a path, consults the license
' monitor and then verifies the written file. FormClosed releases the icon image and clears the
' install flag so a later install can run again.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class FormOMRDesigner
    Inherits Form

    Private Const BubbleHighlightLayerIconFileName As String = "bubble_highlight_marker.png"
    ''' <summary>
    ''' Set once the DrawSubItem handler is attached, so repeated Shown events do not attach it
    ''' twice; cleared on FormClosed.
    ''' </summary>
    Private BubbleHighlightLayerIconInstalled As Boolean
    ''' <summary>
    ''' Comes from the icon loader or the drawn fallback, so it is never Nothing once installation
    ''' finishes; disposed on FormClosed.
    ''' </summary>
    Private BubbleHighlightLayerIconImage As Image
    Private CorrectionMapPdfButtonBound As Boolean
    Private CorrectionMapPdfToolTip As ToolTip
    ''' <summary>
    ''' Owns the tooltip created in BindCorrectionMapPdfButton, so disposing this container in
    ''' Dispose also disposes that tooltip.
    ''' </summary>
    Private components As System.ComponentModel.IContainer = New System.ComponentModel.Container()
    Private Const OMRLIST_TypePinkCorrection As String = "pink-correction"
    Private OMRLIST_LabelNoObjectSelected As Label
    Private OMRLIST_PropertyGrid As PropertyGrid
    ''' <summary>
    ''' When blank, DrawSubItem falls back to the ListView's own Selected state to decide the
    ''' primary selection.
    ''' </summary>
    Private OMRLIST_MultiSelectionPrimaryObjectId As String
    Private Const FloatingImageButtonSize As Integer = 32

    Private Sub BubbleHighlighterProperties_LayerSelectionChanged(sender As Object, e As EventArgs)

        TryShowBubbleHighlightPropertiesForCurrentSelection()

    End Sub

    Private Sub BubbleHighlighterProperties_PageSelectionChanged(sender As Object, e As OMRDesignerObjectSelectionChangedEventArgs)

        ' Events without a usable object ID are ignored, so the grid keeps whatever it last
        ' showed.
        If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.ObjectId) Then
            Return
        End If
        TryShowBubbleHighlightPropertiesById(e.ObjectId)

    End Sub

    Private Sub TryShowBubbleHighlightPropertiesForCurrentSelection()

        ' Only the first selected item is used; with a multi-selection, the other items do not
        ' affect the property grid.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_ListViewDesignerObjects.SelectedItems.Count = 0 Then
            Return
        End If

        Dim selectedItem As ListViewItem = OMRLIST_ListViewDesignerObjects.SelectedItems(0)
        Dim objectId As String = TryCast(selectedItem.Tag, String)
        TryShowBubbleHighlightPropertiesById(objectId)

    End Sub

    Private Sub TryShowBubbleHighlightPropertiesById(objectId As String)

        ' Any missing piece of UI or layout makes this a silent no-op rather than clearing the
        ' grid.
        If String.IsNullOrWhiteSpace(objectId) OrElse OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_LabelNoObjectSelected Is Nothing Then
            Return
        End If
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing OrElse UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing Then
            Return
        End If

        Dim shape As OMRShapeLayoutItem = FindBubbleHighlightShapeById(UserControlomrPageDesigner1.PageSurface.CurrentLayout, objectId)
        ' Shapes that are not bubble highlights return here without touching the grid, so whatever
        ' the other selection logic put there stays.
        If Not UserControlOMRPageDesigner.IsBubbleHighlightShape(shape) Then
            Return
        End If

        ' The grid edits a new adapter that wraps the shape, not the layout item itself; the label
        ' is hidden and the grid raised so it is not covered.
        OMRLIST_PropertyGrid.SelectedObject = New BubbleHighlightPropertyAdapter(shape)
        OMRLIST_LabelNoObjectSelected.Visible = False
        OMRLIST_PropertyGrid.Visible = True
        OMRLIST_PropertyGrid.BringToFront()

    End Sub

    ''' <summary>
    ''' Linear scan that skips Nothing entries and compares IDs case-insensitively, so "BH-1"
    ''' matches "bh-1"; the first match in list order wins, and Nothing means no match.
    ''' </summary>
    Private Shared Function FindBubbleHighlightShapeById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRShapeLayoutItem

        If layout Is Nothing OrElse layout.Shapes Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return Nothing
        End If
        For Each item As OMRShapeLayoutItem In layout.Shapes
            If item Is Nothing Then
                Continue For
            End If
            If String.Equals(item.Id, objectId, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next
        Return Nothing

    End Function

    Private Sub FormOMRDesigner_BubbleHighlightLayerIcon_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        ' Run the icon/list bridge after the designer form finished initializing.
        Try
            ' BeginInvoke queues the install on the message loop, so it runs after every Shown
            ' handler has returned; if the handle is gone or was never created, the call throws
            ' and the install is simply skipped.
            Me.BeginInvoke(New Action(AddressOf InstallBubbleHighlightLayerIconBridge))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try

    End Sub

    Private Sub InstallBubbleHighlightLayerIconBridge()

        If BubbleHighlightLayerIconInstalled OrElse Me.IsDisposed OrElse OMRLIST_ListViewDesignerObjects Is Nothing Then
            Return
        End If

        ' A missing or unloadable icon file falls back to a 32-pixel circle drawn in code, so the
        ' draw handler always has an image to paint.
        BubbleHighlightLayerIconImage = OMRLIST_LoadLayerIcon(BubbleHighlightLayerIconFileName)
        If BubbleHighlightLayerIconImage Is Nothing Then
            BubbleHighlightLayerIconImage = CreateBubbleHighlightLayerIconFallback()
        End If

        AddHandler OMRLIST_ListViewDesignerObjects.DrawSubItem, AddressOf BubbleHighlightLayerIcon_DrawSubItem
        BubbleHighlightLayerIconInstalled = True
        ' Invalidate forces rows that are already visible to repaint with the new icon straight
        ' away.
        OMRLIST_ListViewDesignerObjects.Invalidate()

    End Sub

    ''' <summary>
    ''' An item counts as a bubble highlight if any one rule matches, checked in order: the type
    ''' sub-item equals the pink-correction type, the Tag ID has the technical prefix, or the
    ''' visible name has the visible prefix. All three comparisons ignore case.
    ''' </summary>
    Private Function IsBubbleHighlightLayerItem(item As ListViewItem) As Boolean

        If item Is Nothing Then
            Return False
        End If

        ' The Count guard keeps rows with fewer than four sub-items from throwing.
        If item.SubItems.Count > 3 AndAlso String.Equals(item.SubItems(3).Text, OMRLIST_TypePinkCorrection, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim objectId As String = TryCast(item.Tag, String)
        If Not String.IsNullOrWhiteSpace(objectId) AndAlso objectId.StartsWith(BubbleHighlightTechnicalIdPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        If item.SubItems.Count > 2 Then
            Dim visibleName As String = item.SubItems(2).Text
            If Not String.IsNullOrWhiteSpace(visibleName) AndAlso visibleName.StartsWith(BubbleHighlightVisibleNamePrefix, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If

        Return False

    End Function

    Private Sub BubbleHighlightLayerIcon_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs)

        If e Is Nothing OrElse e.Item Is Nothing OrElse e.SubItem Is Nothing Then
            Return
        End If
        ' Only the fourth column, the same sub-item that holds the type text, is painted here;
        ' every other cell is left to the list's other drawing code.
        If e.ColumnIndex <> 3 OrElse Not IsBubbleHighlightLayerItem(e.Item) Then
            Return
        End If

        Dim objectId As String = OMRLIST_GetLayerItemObjectId(e.Item)
        ' Primary selection is matched by ID against the form-wide primary ID rather than by the
        ' ListView's Selected flag.
        Dim isPrimarySelected As Boolean = objectId.Length > 0 AndAlso String.Equals(objectId, OMRLIST_MultiSelectionPrimaryObjectId, StringComparison.OrdinalIgnoreCase)
        If String.IsNullOrWhiteSpace(OMRLIST_MultiSelectionPrimaryObjectId) Then
            isPrimarySelected = e.Item.Selected
        End If
        ' Secondary selection is considered only when the row is not primary, so one row never
        ' gets both fills or both border colors.
        Dim isSecondarySelected As Boolean = Not isPrimarySelected AndAlso OMRLIST_IsSecondaryLayerSelection(e.Item)
        Dim hasSecondaryBorder As Boolean = isPrimarySelected OrElse isSecondarySelected

        Dim itemBackColor As Color = If(isPrimarySelected,
                                        OMRLIST_ColorSelectedLayerFill,
                                        If(isSecondarySelected,
                                           OMRLIST_GetSecondarySelectionFillColor(e.Item),
                                           OMRLIST_ColorLayersBackground))
        Using backgroundBrush As New SolidBrush(itemBackColor)
            ' The cell background is filled first, so the icon drawn next sits on the selection or
            ' plain layer color.
            e.Graphics.FillRectangle(backgroundBrush, e.Bounds)
        End Using
        OMRLIST_DrawCenteredLayerIcon(e.Graphics, e.Bounds, BubbleHighlightLayerIconImage)

        If hasSecondaryBorder Then
            Using selectedBorderPen As New Pen(If(isPrimarySelected, OMRLIST_ColorSelectedLayerBorder, OMRLIST_ColorSecondarySelectedLayerBorder), 1!)
                Dim leftX As Integer = e.Bounds.Left
                ' Rectangle.Right and Bottom lie one pixel past the cell, so 1 is subtracted: a
                ' cell with Left 100 and Width 40 has Right 140, and its last drawable column is
                ' 139.
                Dim rightX As Integer = e.Bounds.Right - 1
                Dim topY As Integer = e.Bounds.Top
                Dim bottomY As Integer = e.Bounds.Bottom - 1

                e.Graphics.DrawLine(selectedBorderPen, leftX, topY, rightX, topY)
                e.Graphics.DrawLine(selectedBorderPen, leftX, bottomY, rightX, bottomY)
                ' Top and bottom lines are drawn in every painted cell, but the closing vertical
                ' edge only in the last column, so the outline wraps the row without a line
                ' between columns.
                If e.ColumnIndex = OMRLIST_ListViewDesignerObjects.Columns.Count - 1 Then
                    e.Graphics.DrawLine(selectedBorderPen, rightX, topY, rightX, bottomY)
                End If
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Draws a 20x20 circle at offset 6 on a transparent 32x32 bitmap, which centers it (6 + 20 + 6
    ''' = 32), with a 2-pixel outline in a darker shade of the fill. The caller owns the returned
    ''' bitmap.
    ''' </summary>
    Private Shared Function CreateBubbleHighlightLayerIconFallback() As Image

        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)
            Using fill As New SolidBrush(Color.FromArgb(226, 139, 239))
                g.FillEllipse(fill, 6, 6, 20, 20)
            End Using
            Using pen As New Pen(Color.FromArgb(176, 79, 194), 2.0!)
                g.DrawEllipse(pen, 6, 6, 20, 20)
            End Using
        End Using
        Return bmp

    End Function

    Private Sub FormOMRDesigner_BubbleHighlightLayerIcon_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        If BubbleHighlightLayerIconImage IsNot Nothing Then
            ' Disposes whichever image was installed, loaded or drawn, and clears the field so it
            ' is not disposed twice.
            BubbleHighlightLayerIconImage.Dispose()
            BubbleHighlightLayerIconImage = Nothing
        End If
        BubbleHighlightLayerIconInstalled = False

    End Sub

    Private Sub FormOMRDesigner_CorrectionMapPdfBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        BindCorrectionMapPdfButton()

    End Sub

    Private Sub BindCorrectionMapPdfButton()

        If CorrectionMapPdfButtonBound OrElse Me.IsDisposed Then
            Return
        End If

        Dim captureButton As Control = Nothing
        ' Candidate names are tried in alias order across the whole control tree, and the first
        ' control found is used.
        For Each buttonName As String In CorrectionMapPdfButtonAliases
            captureButton = FindCorrectionMapControlByName(Me, buttonName)
            If captureButton IsNot Nothing Then
                Exit For
            End If
        Next
        If captureButton Is Nothing Then
            Return
        End If

        ' Removing before adding keeps exactly one click subscription even if this method runs
        ' again for the same control; removing a handler that is not attached does nothing.
        RemoveHandler captureButton.Click, AddressOf ButtonSaveCorrectionMapPdf_Click
        AddHandler captureButton.Click, AddressOf ButtonSaveCorrectionMapPdf_Click
        captureButton.AccessibleName = "Save Correction Map PDF"
        captureButton.AccessibleDescription = "Save a true A4 vector PDF containing only registration marks and pink correction marks."

        If CorrectionMapPdfToolTip Is Nothing Then
            CorrectionMapPdfToolTip = New ToolTip(components)
        End If
        CorrectionMapPdfToolTip.SetToolTip(captureButton, OMRLanguageBridge.T("ToolTips.ButtonSaveCorrectionMapPdf", "Save Correction Map PDF"))
        ' Set only after a button was found, so a Shown event that finds no button leaves binding
        ' possible on a later Shown.
        CorrectionMapPdfButtonBound = True

    End Sub

    Private Sub ButtonSaveCorrectionMapPdf_Click(sender As Object, e As EventArgs)

        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed OrElse
           UserControlomrPageDesigner1.PageSurface Is Nothing OrElse UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M024", "The current OMR layout is not available."), OMRMessageBoxText.T("M025", "Save Correction Map PDF"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim layout As OMRTemplateLayoutDefinition = UserControlomrPageDesigner1.PageSurface.CurrentLayout
        ' Both counts are taken before the dialog opens and are reused in the success message, so
        ' that message reports the layout as it was when the click began.
        Dim registrationCount As Integer = OMRCorrectionMapPdfExporter.CountVisibleRegistrationMarks(layout)
        Dim pinkCount As Integer = OMRCorrectionMapPdfExporter.CountVisiblePinkCorrections(layout)
        ' The export runs only when at least one kind of mark is visible; an empty map is refused
        ' before any file dialog appears.
        If registrationCount = 0 AndAlso pinkCount = 0 Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M026", "There are no visible registration marks or pink correction marks to export."), OMRMessageBoxText.T("M025", "Save Correction Map PDF"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dialog As New SaveFileDialog()
            dialog.Title = "Save Correction Map PDF"
            dialog.Filter = "PDF files (*.pdf)|*.pdf"
            dialog.DefaultExt = "pdf"
            dialog.AddExtension = True
            dialog.FileName = "Correction_Map_A4.pdf"
            dialog.OverwritePrompt = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' The operation is reported to the monitor first and then checked for blocking. The
            ' path is already chosen by then, so a blocked export shows the notice and writes
            ' nothing.
            OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.CorrectionMapPdf")
            If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.CorrectionMapPdf") Then
                OMRLicenseOperationMonitor.ShowBlockNotice(Me)
                Return
            End If

            Try
                OMRCorrectionMapPdfExporter.Save(dialog.FileName, layout)
                ' A Save call that returns without leaving a file is turned into an IOException,
                ' so it reaches the same error message as a thrown failure.
                If Not File.Exists(dialog.FileName) Then
                    Throw New IOException("The correction-map PDF file was not created.")
                End If

                MessageBox.Show(Me,
                                OMRMessageBoxText.F("M027", "Correction map saved successfully.\n\nA4: 210 x 297 mm\nRegistration marks: {0}\nPink corrections: {1}\n\n{2}", registrationCount.ToString(), pinkCount.ToString(), dialog.FileName),
                                OMRMessageBoxText.T("M025", "Save Correction Map PDF"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(Me,
                                OMRMessageBoxText.F("M028", "Failed to save the correction-map PDF.\n\n{0}", ex.Message),
                                OMRMessageBoxText.T("M025", "Save Correction Map PDF"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Error)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Depth-first search that tests the root before its children, in Controls order, and compares
    ''' names case-sensitively; the first match found ends the search.
    ''' </summary>
    Private Shared Function FindCorrectionMapControlByName(rootControl As Control, requestedName As String) As Control

        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then
            Return Nothing
        End If
        If String.Equals(rootControl.Name, requestedName, StringComparison.Ordinal) Then
            Return rootControl
        End If

        For Each child As Control In rootControl.Controls
            Dim resolved As Control = FindCorrectionMapControlByName(child, requestedName)
            If resolved IsNot Nothing Then
                Return resolved
            End If
        Next
        Return Nothing

    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' Disposes the components container before the base Form disposes itself, so
            ' components such as the correction-map tooltip go with the form.
            If disposing AndAlso (components IsNot Nothing) Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
