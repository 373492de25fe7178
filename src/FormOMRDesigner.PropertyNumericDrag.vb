' Implements drag-to-adjust ("spinner") editing for numeric properties in the form's PropertyGrid,
' and selects all of a numeric editor's text on a plain click. Mouse-move turns horizontal mouse
' travel into whole steps and writes the start value plus steps times a per-property increment
' through the PropertyDescriptor. Frame, shape and text adapters get a live canvas preview. Other
' targets are marked for a full page reload. Mouse-up or lost capture calls
' OMRLIST_EndNumericDrag, which resets the shared OMRLIST_NumericDrag* state before it commits, so
' no later event sees a half-finished drag.
Imports System.ComponentModel
Imports System.Globalization

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

#Region "Spinner Light Scroll"

    ''' <summary>
    ''' Handles both hover and drag. With no active drag it only updates the cursor; during a drag
    ''' it recomputes the value from the fixed start value, so steps never add up rounding drift.
    ''' </summary>
    Private Sub OMRLIST_NumericDragMouseMove(sender As Object, e As MouseEventArgs)
        If Not OMRLIST_NumericDragActive Then
            OMRLIST_UpdateNumericHoverCursor(TryCast(sender, Control))
            Return
        End If

        ' An active drag needs both the descriptor and the object it edits; without either, moves
        ' are ignored until the drag ends.
        If OMRLIST_NumericDragProperty Is Nothing OrElse OMRLIST_NumericDragTarget Is Nothing Then
            Return
        End If

        System.Windows.Forms.Cursor.Current = OMRLIST_GetNumericDragCursor()

        ' Every 4 screen pixels is one step, and Fix truncates toward zero. For example, +10 px
        ' gives 2.5, which becomes 2 steps, and -7 px gives -1.75, which becomes -1 step. Travel
        ' within 3 px of the start stays at step 0.
        Dim deltaPixels As Integer = CInt(Fix((System.Windows.Forms.Control.MousePosition.X - OMRLIST_NumericDragStartScreenX) / 4.0))
        ' Writes happen only when the step index changes, so small moves inside one 4-pixel band
        ' cause no setter calls or redraws.
        If deltaPixels = OMRLIST_NumericDragLastStepIndex Then
            Return
        End If

        ' Stored before the write is tried, so a rejected value is not retried until the mouse
        ' crosses into another step.
        OMRLIST_NumericDragLastStepIndex = deltaPixels

        ' A zero increment marks a property that cannot be dragged, such as a non-numeric or
        ' excluded property.
        Dim increment As Double = OMRLIST_GetNumericDragIncrement(OMRLIST_NumericDragProperty)
        If increment <= 0 Then
            Return
        End If

        ' Absolute value from the drag start. For example, a start value of 10.0 with an increment
        ' of 0.1 and 3 steps gives 10.3, then it is converted and, for integral types, rounded and
        ' clamped to the property's type.
        Dim newValue As Object = OMRLIST_ConvertNumericDragValue(OMRLIST_NumericDragStartValue + (deltaPixels * increment), OMRLIST_NumericDragProperty.PropertyType)
        Try
            ' The setter may refuse a value with ArgumentException or OverflowException. Such
            ' values are dropped quietly and the drag goes on at the last accepted value.
            OMRLIST_NumericDragProperty.SetValue(OMRLIST_NumericDragTarget, newValue)
            ' Refreshes the grid so its row shows the new value during the drag.
            OMRLIST_PropertyGrid.Refresh()
            ' Frame, shape and text targets redraw live. Line adapters and any other target are
            ' redrawn once by a full reload at drag end.
            If OMRLIST_TryApplyNumericLivePreview(OMRLIST_NumericDragTarget, OMRLIST_NumericDragProperty) Then
                ' Remembered so OMRLIST_EndNumericDrag can commit with a layout notification that
                ' skips the reload.
                OMRLIST_NumericDragLivePreviewUsed = True
            ElseIf TypeOf OMRLIST_NumericDragTarget Is OMRLIST_LinePropertyAdapter Then
                ' The line page reload also waits for mouse-up and keeps the current zoom.
                OMRLIST_NumericDragNeedsFullReloadCommit = True
            Else
                OMRLIST_NumericDragNeedsFullReloadCommit = True
            End If
        Catch ex As ArgumentException
        Catch ex As OverflowException
        End Try
    End Sub

    ''' <summary>
    ''' Only the left button ends a drag or counts as a click. Other buttons leave the drag state
    ''' untouched.
    ''' </summary>
    Private Sub OMRLIST_NumericDragMouseUp(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        ' Counts as a real drag only if at least one step was reached. A press and release without
        ' crossing 4 px is treated as a click.
        Dim dragWasActive As Boolean = OMRLIST_NumericDragActive AndAlso OMRLIST_NumericDragLastStepIndex <> 0
        ' Sampled before the drag is ended, so the click test uses the release position.
        Dim clickPoint As Point = System.Windows.Forms.Control.MousePosition
        If OMRLIST_NumericDragActive Then
            ' An active drag is committed with the inspector refresh allowed. A start that is only
            ' pending has its pending fields cleared without any commit.
            OMRLIST_EndNumericDrag(True)
        ElseIf OMRLIST_NumericDragStartPending Then
            OMRLIST_EndNumericDrag(False)
        End If

        ' On a plain click over the value column of an editable numeric row, the editor text is
        ' selected so typing replaces it.
        If Not dragWasActive AndAlso OMRLIST_IsScreenPointOnPropertyValueSide(clickPoint) AndAlso OMRLIST_IsSelectedPropertyEditableNumeric() Then
            OMRLIST_ScheduleSelectAllNumericEditorText()
        End If

        OMRLIST_UpdateNumericHoverCursor(OMRLIST_PropertyGrid)
    End Sub

    ''' <summary>
    ''' Uses the same rule as dragging, a positive increment, so clicks select text only on
    ''' properties that can also be dragged.
    ''' </summary>
    Private Function OMRLIST_IsSelectedPropertyEditableNumeric() As Boolean
        If OMRLIST_PropertyGrid Is Nothing Then
            Return False
        End If

        Dim gridItem As GridItem = OMRLIST_PropertyGrid.SelectedGridItem
        If gridItem Is Nothing OrElse gridItem.PropertyDescriptor Is Nothing OrElse gridItem.PropertyDescriptor.IsReadOnly Then
            Return False
        End If

        Return OMRLIST_GetNumericDragIncrement(gridItem.PropertyDescriptor) > 0
    End Function

    ''' <summary>
    ''' Deferred with BeginInvoke so it runs after the grid has handled the click itself. Calls that
    ''' fail because the grid is disposed or has no handle are ignored.
    ''' </summary>
    Private Sub OMRLIST_ScheduleSelectAllNumericEditorText()
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_PropertyGrid.IsDisposed Then
            Return
        End If

        Try
            OMRLIST_PropertyGrid.BeginInvoke(CType(Sub()
                                                       OMRLIST_SelectAllNumericEditorText(True)
                                                   End Sub, MethodInvoker))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Tries at most twice: if no usable editor box is found, one more deferred attempt is queued
    ''' with allowOneRetry set to False.
    ''' </summary>
    Private Sub OMRLIST_SelectAllNumericEditorText(allowOneRetry As Boolean)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_PropertyGrid.IsDisposed OrElse Not OMRLIST_IsSelectedPropertyEditableNumeric() Then
            Return
        End If

        ' Re-checks the selected row first, because the selection may have changed between
        ' scheduling and running.
        Dim editBox As System.Windows.Forms.TextBoxBase = OMRLIST_FindNumericEditorTextBox(OMRLIST_PropertyGrid)
        If editBox IsNot Nothing AndAlso editBox.Visible AndAlso editBox.Enabled AndAlso Not editBox.ReadOnly Then
            Try
                editBox.Focus()
                editBox.SelectAll()
                Return
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
        End If

        If allowOneRetry Then
            Try
                OMRLIST_PropertyGrid.BeginInvoke(CType(Sub()
                                                           OMRLIST_SelectAllNumericEditorText(False)
                                                       End Sub, MethodInvoker))
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Searches depth-first for the grid's editor box. It prefers a visible, enabled box that
    ''' contains focus and falls back to the first visible, enabled box that is not read-only.
    ''' </summary>
    Private Function OMRLIST_FindNumericEditorTextBox(rootControl As Control) As System.Windows.Forms.TextBoxBase
        If rootControl Is Nothing OrElse rootControl.IsDisposed Then
            Return Nothing
        End If

        Dim currentTextBox As System.Windows.Forms.TextBoxBase = TryCast(rootControl, System.Windows.Forms.TextBoxBase)
        If currentTextBox IsNot Nothing AndAlso currentTextBox.Visible AndAlso currentTextBox.Enabled AndAlso currentTextBox.ContainsFocus Then
            Return currentTextBox
        End If

        ' Each child is searched with this same two-pass rule. A child subtree with no focused box
        ' can therefore return its first editable box before later siblings are checked for focus.
        For Each child As Control In rootControl.Controls
            Dim found As System.Windows.Forms.TextBoxBase = OMRLIST_FindNumericEditorTextBox(child)
            If found IsNot Nothing Then
                Return found
            End If
        Next

        ' The fallback for this control itself runs only after all children found nothing.
        currentTextBox = TryCast(rootControl, System.Windows.Forms.TextBoxBase)
        If currentTextBox IsNot Nothing AndAlso currentTextBox.Visible AndAlso currentTextBox.Enabled AndAlso Not currentTextBox.ReadOnly Then
            Return currentTextBox
        End If

        For Each child As Control In rootControl.Controls
            Dim found As System.Windows.Forms.TextBoxBase = OMRLIST_FindVisibleEditableTextBox(child)
            If found IsNot Nothing Then
                Return found
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Pre-order depth-first search that returns the first visible, enabled, writable TextBoxBase,
    ''' or Nothing.
    ''' </summary>
    Private Function OMRLIST_FindVisibleEditableTextBox(rootControl As Control) As System.Windows.Forms.TextBoxBase
        If rootControl Is Nothing OrElse rootControl.IsDisposed Then
            Return Nothing
        End If

        Dim currentTextBox As System.Windows.Forms.TextBoxBase = TryCast(rootControl, System.Windows.Forms.TextBoxBase)
        If currentTextBox IsNot Nothing AndAlso currentTextBox.Visible AndAlso currentTextBox.Enabled AndAlso Not currentTextBox.ReadOnly Then
            Return currentTextBox
        End If

        For Each child As Control In rootControl.Controls
            Dim found As System.Windows.Forms.TextBoxBase = OMRLIST_FindVisibleEditableTextBox(child)
            If found IsNot Nothing Then
                Return found
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' During a drag the drag cursor is kept, even when the pointer leaves the control.
    ''' </summary>
    Private Sub OMRLIST_NumericDragMouseLeave(sender As Object, e As EventArgs)
        If Not OMRLIST_NumericDragActive Then
            OMRLIST_UpdateNumericHoverCursor(TryCast(sender, Control))
        End If
    End Sub

    ''' <summary>
    ''' If the source control no longer holds mouse capture, for example because another window took
    ''' it, the drag is committed as though the mouse were released.
    ''' </summary>
    Private Sub OMRLIST_NumericDragMouseCaptureChanged(sender As Object, e As EventArgs)
        If Not OMRLIST_NumericDragActive Then
            Return
        End If

        If OMRLIST_NumericDragSourceControl Is Nothing OrElse Not OMRLIST_NumericDragSourceControl.Capture Then
            OMRLIST_EndNumericDrag(True)
        End If
    End Sub

    ''' <summary>
    ''' The drag cursor is shown only when the pointer is over the value column and the selected row
    ''' is writable and numeric. It is set on the source control, the grid and the current cursor,
    ''' so whichever one handles the next mouse message shows the same cursor.
    ''' </summary>
    Private Sub OMRLIST_UpdateNumericHoverCursor(sourceControl As Control)
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_NumericDragActive Then
            Return
        End If

        Dim useDragCursor As Boolean = False
        If OMRLIST_IsMouseOnPropertyValueSide() Then
            Dim gridItem As GridItem = OMRLIST_PropertyGrid.SelectedGridItem
            If gridItem IsNot Nothing AndAlso gridItem.PropertyDescriptor IsNot Nothing AndAlso Not gridItem.PropertyDescriptor.IsReadOnly Then
                useDragCursor = OMRLIST_GetNumericDragIncrement(gridItem.PropertyDescriptor) > 0
            End If
        End If

        Dim targetCursor As System.Windows.Forms.Cursor = If(useDragCursor, OMRLIST_GetNumericDragCursor(), Cursors.Default)
        If sourceControl IsNot Nothing Then
            sourceControl.Cursor = targetCursor
        End If

        OMRLIST_PropertyGrid.Cursor = targetCursor
        System.Windows.Forms.Cursor.Current = targetCursor
    End Sub

    Private Function OMRLIST_IsMouseOnPropertyValueSide() As Boolean
        Return OMRLIST_IsScreenPointOnPropertyValueSide(System.Windows.Forms.Control.MousePosition)
    End Function

    ''' <summary>
    ''' The label/value boundary is a fixed 44% of the grid's client width. For example, a width of
    ''' 300 gives a split at 132, so client x values 132 through 299 count when y is inside the
    ''' client height.
    ''' </summary>
    Private Function OMRLIST_IsScreenPointOnPropertyValueSide(screenPoint As Point) As Boolean
        If OMRLIST_PropertyGrid Is Nothing OrElse OMRLIST_PropertyGrid.ClientSize.Width <= 0 Then
            Return False
        End If

        Dim clientPoint As Point = OMRLIST_PropertyGrid.PointToClient(screenPoint)
        Dim splitX As Integer = CInt(OMRLIST_PropertyGrid.ClientSize.Width * 0.44)

        Return clientPoint.X >= splitX AndAlso
               clientPoint.X < OMRLIST_PropertyGrid.ClientSize.Width AndAlso
               clientPoint.Y >= 0 AndAlso
               clientPoint.Y < OMRLIST_PropertyGrid.ClientSize.Height
    End Function

    ''' <summary>
    ''' Returns the value change per drag step, and 0 for anything that cannot be dragged. The name
    ''' checks run in order and the first match wins, so a name that matches both "angle" and
    ''' "thickness" gets 1.
    ''' </summary>
    Private Function OMRLIST_GetNumericDragIncrement(descriptor As PropertyDescriptor) As Double
        If descriptor Is Nothing OrElse descriptor.IsReadOnly Then
            Return 0
        End If

        ' ScorePerQuestion is excluded by exact, case-sensitive name, even though it may be
        ' numeric.
        If String.Equals(descriptor.Name, "ScorePerQuestion", StringComparison.Ordinal) Then
            Return 0
        End If

        Dim numericType As Type = OMRLIST_GetUnderlyingNumericType(descriptor.PropertyType)
        If numericType Is Nothing Then
            Return 0
        End If

        ' Integral types always step by 1, whatever their name.
        If OMRLIST_IsIntegralNumericType(numericType) Then
            Return 1
        End If

        ' Name and display name are combined and lower-cased, so a match in either one counts. For
        ' example, "FontSizePt" gives "fontsizept ..." and matches "fontsize", giving 0.5.
        Dim propertyText As String = (If(descriptor.Name, String.Empty) & " " & If(descriptor.DisplayName, String.Empty)).ToLowerInvariant()

        If propertyText.Contains("opacity") OrElse
           propertyText.Contains("percent") OrElse
           propertyText.Contains("%") OrElse
           propertyText.Contains("z-index") OrElse
           propertyText.Contains("zindex") OrElse
           propertyText.Contains("rotation") OrElse
           propertyText.Contains("angle") Then
            Return 1
        End If

        If propertyText.Contains("strokewidth") OrElse
           propertyText.Contains("borderwidth") OrElse
           propertyText.Contains("stroke width") OrElse
           propertyText.Contains("border width") OrElse
           propertyText.Contains("thickness") Then
            ' Width and thickness values get fine steps. For example, BorderWidthMm matches
            ' "borderwidth", so 8 steps change it by 0.08.
            Return 0.01
        End If

        If propertyText.Contains("fontsize") OrElse
           propertyText.Contains("font size") Then
            Return 0.5
        End If

        ' Floating-point values that match no rule, such as LeftMm or WidthMm, change by 0.1 per
        ' step.
        Return 0.1
    End Function

    ''' <summary>
    ''' Unwraps Nullable(Of T) and returns the type only if it is one of the eleven built-in numeric
    ''' types. Enums and all other types give Nothing.
    ''' </summary>
    Private Shared Function OMRLIST_GetUnderlyingNumericType(propertyType As Type) As Type
        If propertyType Is Nothing Then
            Return Nothing
        End If

        Dim underlyingType As Type = System.Nullable.GetUnderlyingType(propertyType)
        If underlyingType IsNot Nothing Then
            propertyType = underlyingType
        End If

        If propertyType Is GetType(Byte) OrElse
           propertyType Is GetType(SByte) OrElse
           propertyType Is GetType(Short) OrElse
           propertyType Is GetType(UShort) OrElse
           propertyType Is GetType(Integer) OrElse
           propertyType Is GetType(UInteger) OrElse
           propertyType Is GetType(Long) OrElse
           propertyType Is GetType(ULong) OrElse
           propertyType Is GetType(Single) OrElse
           propertyType Is GetType(Double) OrElse
           propertyType Is GetType(Decimal) Then
            Return propertyType
        End If

        Return Nothing
    End Function

    Private Shared Function OMRLIST_IsIntegralNumericType(numericType As Type) As Boolean
        Return numericType Is GetType(Byte) OrElse
               numericType Is GetType(SByte) OrElse
               numericType Is GetType(Short) OrElse
               numericType Is GetType(UShort) OrElse
               numericType Is GetType(Integer) OrElse
               numericType Is GetType(UInteger) OrElse
               numericType Is GetType(Long) OrElse
               numericType Is GetType(ULong)
    End Function

    ''' <summary>
    ''' Picks a preview path by adapter type. False means no live preview, and the caller then marks
    ''' the drag for a full reload at the end.
    ''' </summary>
    Private Function OMRLIST_TryApplyNumericLivePreview(numericTarget As Object, descriptor As PropertyDescriptor) As Boolean
        If numericTarget Is Nothing OrElse descriptor Is Nothing Then
            Return False
        End If

        Dim frameAdapter As OMRLIST_FramePropertyAdapter = TryCast(numericTarget, OMRLIST_FramePropertyAdapter)
        If frameAdapter IsNot Nothing Then
            Return OMRLIST_TryApplyFrameNumericLivePreview(frameAdapter, descriptor)
        End If

        Dim shapeAdapter As OMRLIST_ShapePropertyAdapter = TryCast(numericTarget, OMRLIST_ShapePropertyAdapter)
        If shapeAdapter IsNot Nothing Then
            Return OMRLIST_TryApplyShapeNumericLivePreview(shapeAdapter, descriptor)
        End If

        Dim textAdapter As OMRLIST_TextPropertyAdapter = TryCast(numericTarget, OMRLIST_TextPropertyAdapter)
        If textAdapter IsNot Nothing Then
            Return OMRLIST_TryApplyTextNumericLivePreview(textAdapter, descriptor)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Previews only the one property that changed. The value is read back through the descriptor
    ''' after the setter ran and converted with the invariant culture. A value that cannot be
    ''' converted disables the preview for this step.
    ''' </summary>
    Private Function OMRLIST_TryApplyFrameNumericLivePreview(frameAdapter As OMRLIST_FramePropertyAdapter, descriptor As PropertyDescriptor) As Boolean
        If frameAdapter Is Nothing OrElse descriptor Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return False
        End If

        Dim rawValue As Object
        Select Case descriptor.Name
            Case "LeftMm", "TopMm", "WidthMm", "HeightMm", "BorderWidthMm", "DoubleBorderGapMm", "CornerRadiusMm", "Opacity"
                rawValue = descriptor.GetValue(frameAdapter)
            Case Else
                Return False
        End Select

        If rawValue Is Nothing Then
            Return False
        End If

        Dim numericValue As Double
        Try
            numericValue = Convert.ToDouble(rawValue, CultureInfo.InvariantCulture)
        Catch ex As InvalidCastException
            Return False
        Catch ex As FormatException
            Return False
        Catch ex As OverflowException
            Return False
        End Try

        UserControlomrPageDesigner1.PreviewRuntimeDesignerFrameNumericProperty(frameAdapter.Id, descriptor.Name, numericValue)
        Return True
    End Function

    ''' <summary>
    ''' The name check only gates the preview. When it passes, every listed geometry and style value
    ''' is read from the adapter and sent in one call.
    ''' </summary>
    Private Function OMRLIST_TryApplyShapeNumericLivePreview(shapeAdapter As OMRLIST_ShapePropertyAdapter, descriptor As PropertyDescriptor) As Boolean
        If shapeAdapter Is Nothing OrElse descriptor Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return False
        End If

        Select Case descriptor.Name
            Case "LeftMm", "TopMm", "WidthMm", "HeightMm", "CornerRadiusMm", "BorderWidthMm", "Opacity"
            Case Else
                Return False
        End Select

        UserControlomrPageDesigner1.PreviewRuntimeDesignerShapeNumericProperties(shapeAdapter.Id, shapeAdapter.LeftMm, shapeAdapter.TopMm, shapeAdapter.WidthMm, shapeAdapter.HeightMm, shapeAdapter.CornerRadiusMm, shapeAdapter.BorderWidthMm, shapeAdapter.Opacity)
        Return True
    End Function

    ''' <summary>
    ''' HeightMm is not in this list, so a text height drag, if offered, falls back to a full reload
    ''' at drag end.
    ''' </summary>
    Private Function OMRLIST_TryApplyTextNumericLivePreview(textAdapter As OMRLIST_TextPropertyAdapter, descriptor As PropertyDescriptor) As Boolean
        If textAdapter Is Nothing OrElse descriptor Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return False
        End If

        Select Case descriptor.Name
            Case "LeftMm", "TopMm", "WidthMm", "FontSizePt", "Opacity", "GradientAngleDegrees", "RotationDegrees"
            Case Else
                Return False
        End Select

        UserControlomrPageDesigner1.PreviewRuntimeDesignerTextNumericProperties(textAdapter.Id, textAdapter.LeftMm, textAdapter.TopMm, textAdapter.WidthMm, textAdapter.FontSizePt, textAdapter.Opacity, textAdapter.GradientAngleDegrees, textAdapter.RotationDegrees)
        Return True
    End Function

    ''' <summary>
    ''' Integral targets round half away from zero and clamp to the type's range. For example, 2.5
    ''' gives 3, -2.5 gives -3, and 300 for a Byte gives 255. Single and Decimal use the unrounded
    ''' value. Double and unlisted types return the Double unchanged.
    ''' </summary>
    Private Shared Function OMRLIST_ConvertNumericDragValue(value As Double, propertyType As Type) As Object
        If propertyType Is Nothing Then
            Return value
        End If

        Dim numericType As Type = If(System.Nullable.GetUnderlyingType(propertyType), propertyType)
        Dim roundedValue As Double = Math.Round(value, MidpointRounding.AwayFromZero)

        If numericType Is GetType(Byte) Then
            Return CByte(Math.Max(0.0, Math.Min(255.0, roundedValue)))
        ElseIf numericType Is GetType(SByte) Then
            Return CSByte(Math.Max(-128.0, Math.Min(127.0, roundedValue)))
        ElseIf numericType Is GetType(Short) Then
            Return CShort(Math.Max(-32768.0, Math.Min(32767.0, roundedValue)))
        ElseIf numericType Is GetType(UShort) Then
            Return CUShort(Math.Max(0.0, Math.Min(65535.0, roundedValue)))
        ElseIf numericType Is GetType(Integer) Then
            Return CInt(Math.Max(-2147483648.0, Math.Min(2147483647.0, roundedValue)))
        ElseIf numericType Is GetType(UInteger) Then
            Return CUInt(Math.Max(0.0, Math.Min(4294967295.0, roundedValue)))
        ElseIf numericType Is GetType(Long) Then
            Return CLng(Math.Max(-9.2233720368547758E+18, Math.Min(9.2233720368547758E+18, roundedValue)))
        ElseIf numericType Is GetType(ULong) Then
            ' Only the lower bound is clamped for ULong.
            Return CULng(Math.Max(0.0, roundedValue))
        ElseIf numericType Is GetType(Single) Then
            Return CSng(value)
        ElseIf numericType Is GetType(Decimal) Then
            Return New Decimal(value)
        End If

        Return value
    End Function

    ''' <summary>
    ''' With no active drag, only the pending-start fields are cleared and the cursor restored. No
    ''' commit or refresh happens.
    ''' </summary>
    Private Sub OMRLIST_EndNumericDrag(refreshInspector As Boolean)
        If Not OMRLIST_NumericDragActive Then
            OMRLIST_NumericDragStartPending = False
            OMRLIST_NumericDragPendingScreenPoint = Point.Empty
            OMRLIST_NumericDragPendingSourceControl = Nothing
            OMRLIST_RestoreNumericDragCursor()
            Return
        End If

        ' The commit flags are copied first, because the reset below clears them before they are
        ' used.
        Dim didLivePreview As Boolean = OMRLIST_NumericDragLivePreviewUsed
        Dim needsFullReloadCommit As Boolean = OMRLIST_NumericDragNeedsFullReloadCommit
        ' Cleared before capture is released, so the MouseCaptureChanged that this may raise sees
        ' no active drag and does not end the drag a second time.
        OMRLIST_NumericDragActive = False
        If OMRLIST_NumericDragSourceControl IsNot Nothing Then
            OMRLIST_NumericDragSourceControl.Capture = False
        End If
        OMRLIST_RestoreNumericDragCursor()
        OMRLIST_NumericDragProperty = Nothing
        OMRLIST_NumericDragTarget = Nothing
        OMRLIST_NumericDragSourceControl = Nothing
        OMRLIST_NumericDragStartScreenX = 0
        OMRLIST_NumericDragStartPending = False
        OMRLIST_NumericDragPendingScreenPoint = Point.Empty
        OMRLIST_NumericDragPendingSourceControl = Nothing
        OMRLIST_NumericDragStartValue = 0
        OMRLIST_NumericDragLastStepIndex = 0
        OMRLIST_NumericDragLivePreviewUsed = False
        OMRLIST_NumericDragNeedsFullReloadCommit = False

        If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
            Try
                ' A full reload keeps the current zoom and takes priority over the live-preview
                ' path. A drag that only previewed ends with a layout notification that skips the
                ' reload.
                If needsFullReloadCommit Then
                    UserControlomrPageDesigner1.PreserveZoomForNextDocumentReload()
                    UserControlomrPageDesigner1.PageSurface.NotifyLayoutChanged()
                ElseIf didLivePreview Then
                    UserControlomrPageDesigner1.PageSurface.NotifyLayoutChangedWithoutReload()
                End If
            Catch ex As ArgumentException
                ' An ArgumentException raised while the layout is committed is shown to the user
                ' as a warning, not thrown further.
                MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M048", "Invalid Property"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If

        ' The layer list is refreshed only when neither commit path ran, for example after a drag
        ' in which no value was set.
        If refreshInspector AndAlso Not didLivePreview AndAlso Not needsFullReloadCommit Then
            OMRLIST_RefreshLayers()
        End If
    End Sub

#End Region

End Class
