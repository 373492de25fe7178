' Handles rich text blocks in the page designer, both editing existing ones and adding new ones. A
' WebView2 bridge message naming a block is checked and then queued with BeginInvoke, so the modal
' editor opens after the message handler has returned. The editor's result is clamped to the page,
' copied onto the existing item with rollback on failure, then committed, and the selection event
' is raised. AddPersistentTextBlock gives a new block a fresh Id and the next sequential name,
' then places it centred at the region top or at a clamped click position. The
' _richTextBlockEditPending flag is set before queuing and cleared when the queued call ends or
' queuing fails, so only one edit is ever queued.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

#Region "New Rich Text Block Tool"
    ''' <summary>
    ''' Parses a bridge message of the form {"objectId": "..."} and queues the editor for that
    ''' block, silently dropping anything that does not name an unlocked text block in the current
    ''' layout.
    ''' </summary>
    Private Sub HandleRichTextBlockEditMessage(ByVal jsonMessage As String)
        ' While an edit is already queued or open, further double-click messages are ignored.
        If _richTextBlockEditPending OrElse IsDisposed OrElse
           Not IsHandleCreated OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Try
            Using document = JsonDocument.Parse(jsonMessage)
                Dim root = document.RootElement
                Dim objectIdElement As JsonElement
                ' The message must carry objectId as a JSON string; other value kinds or a missing
                ' key end the call.
                If Not root.TryGetProperty("objectId", objectIdElement) OrElse
                   objectIdElement.ValueKind <> JsonValueKind.String Then
                    Return
                End If

                Dim objectId = objectIdElement.GetString()
                If String.IsNullOrWhiteSpace(objectId) Then Return

                ' The layout is captured now so the queued callback can tell whether the document
                ' was swapped before it ran.
                Dim expectedLayout = _pageSurface.CurrentLayout
                ' The item is checked here and checked again in EditExistingRichTextBlock, because
                ' it may be locked or removed before the queued call runs.
                Dim currentItem = FindPersistentTextById(expectedLayout, objectId)
                If currentItem Is Nothing OrElse Not currentItem.IsTextBlock OrElse
                   currentItem.IsLocked Then Return

                ' The flag is raised before queuing, so a second message that arrives before the
                ' callback runs is rejected by the guard above.
                _richTextBlockEditPending = True
                Try
                    BeginInvoke(New MethodInvoker(
                        Sub() OpenQueuedRichTextBlockEditor(expectedLayout, objectId)))
                Catch invokeFailure As InvalidOperationException
                    ' BeginInvoke throws InvalidOperationException when no window handle exists,
                    ' so the flag is lowered or every later edit would be blocked.
                    _richTextBlockEditPending = False
                End Try
            End Using
        Catch malformedMessage As JsonException
            ' Ignore malformed bridge messages.
        Catch invalidOperation As InvalidOperationException
            ' Lowering the flag here keeps the guard from blocking later edits after an unexpected
            ' failure.
            _richTextBlockEditPending = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once the bridge handler has returned, and does nothing if the control
    ''' was disposed or the layout changed in the meantime.
    ''' </summary>
    Private Sub OpenQueuedRichTextBlockEditor(ByVal expectedLayout As OMRTemplateLayoutDefinition, ByVal objectId As String)
        Try
            If IsDisposed OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return
            ' A different layout object means the objectId may belong to another document, so the
            ' edit is skipped.
            If Not ReferenceEquals(expectedLayout, _pageSurface.CurrentLayout) Then Return

            EditExistingRichTextBlock(objectId)
        Catch ex As Exception
            ' Failures, including those rethrown by the rollback in EditExistingRichTextBlock, are
            ' reported only while the control still exists.
            If Not IsDisposed Then
                MessageBox.Show(
                    FindForm(),
                    OMRMessageBoxText.F("M129", "Could not edit the text block. The change was not saved.\n{0}: {1}", ex.GetType().Name, ex.Message),
                    OMRMessageBoxText.T("M079", "Text Block"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End If
        Finally
            ' The Finally block clears the flag on every path, including the early returns.
            _richTextBlockEditPending = False
        End Try
    End Sub

    ''' <summary>
    ''' Opens the modal editor on the block, validates the result against page limits and applies it
    ''' in place; the item is restored if applying fails.
    ''' </summary>
    Private Sub EditExistingRichTextBlock(ByVal objectId As String)
        Dim layout = _pageSurface.CurrentLayout
        If layout Is Nothing OrElse layout.Texts Is Nothing Then Return

        Dim currentItem = FindPersistentTextById(layout, objectId)
        If currentItem Is Nothing OrElse Not currentItem.IsTextBlock OrElse currentItem.IsLocked Then Return

        Using editor As New FormOMRTextBlockEditor(currentItem)
            ' On Cancel, or when the editor produced no item, the block is left untouched.
            If editor.ShowDialog(FindForm()) <> DialogResult.OK OrElse editor.CreatedItem Is Nothing Then Return

            ' The width is clamped to 30–195 mm and then limited so the right edge stays at 205
            ' mm. For example, with LeftMm 180 and a requested width of 100, the result is
            ' min(100, 25) = 25, which is under 30, so the block is rejected.
            Dim requestedWidth = Math.Max(30.0, Math.Min(195.0, editor.CreatedItem.WidthMm))
            requestedWidth = Math.Min(requestedWidth, 205.0 - currentItem.LeftMm)
            If requestedWidth < 30.0 Then
                MessageBox.Show(
                    FindForm(),
                    OMRMessageBoxText.T("M130", "Move the text block inside the page before increasing its width."),
                    OMRMessageBoxText.T("M079", "Text Block"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Return
            End If

            ' The clamped width is written back before measuring, so the height is computed at the
            ' width that will actually be stored.
            editor.CreatedItem.WidthMm = requestedWidth
            Dim editedHeight = OMRPageSurface.GetTextLogicalHeightMillimeters(editor.CreatedItem)
            ' The bottom edge may not pass 292 mm. For example, TopMm 250 with a height of 50
            ' gives 300, so the edit is refused and the block keeps its position.
            If currentItem.TopMm + editedHeight > 292.0 Then
                MessageBox.Show(
                    FindForm(),
                    OMRMessageBoxText.T("M131", "The text is too long for the current position. Shorten it or reduce its size."),
                    OMRMessageBoxText.T("M079", "Text Block"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
                Return
            End If

            ' All nine edited fields are saved first, so a failure during commit or in an event
            ' handler can restore the item exactly.
            Dim oldText = currentItem.Text
            Dim oldFontFamily = currentItem.FontFamily
            Dim oldFontSizePt = currentItem.FontSizePt
            Dim oldDirection = currentItem.TextDirection
            Dim oldAlignment = currentItem.TextAlignment
            Dim oldWidth = currentItem.WidthMm
            Dim oldSpans = currentItem.TextBlockSpans
            Dim oldVisualLineStarts = currentItem.TextBlockVisualLineStarts
            Dim oldVisualWidth = currentItem.TextBlockVisualWidthMm

            Try
                currentItem.Text = editor.CreatedItem.Text
                currentItem.FontFamily = editor.CreatedItem.FontFamily
                currentItem.FontSizePt = editor.CreatedItem.FontSizePt
                currentItem.TextDirection = editor.CreatedItem.TextDirection
                currentItem.TextAlignment = editor.CreatedItem.TextAlignment
                currentItem.WidthMm = editor.CreatedItem.WidthMm
                currentItem.TextBlockSpans = editor.CreatedItem.TextBlockSpans
                currentItem.TextBlockVisualLineStarts = editor.CreatedItem.TextBlockVisualLineStarts
                currentItem.TextBlockVisualWidthMm = editor.CreatedItem.TextBlockVisualWidthMm
                _selectedRuntimeDesignerObjectId = currentItem.Id
                CommitLayoutChangeAndRefreshPageInPlace("Edit text block")
                RaiseEvent RuntimeDesignerObjectSelected(Me,
                    New OMRDesignerObjectSelectionChangedEventArgs(currentItem.Id, "Text"))
            Catch
                currentItem.Text = oldText
                currentItem.FontFamily = oldFontFamily
                currentItem.FontSizePt = oldFontSizePt
                currentItem.TextDirection = oldDirection
                currentItem.TextAlignment = oldAlignment
                currentItem.WidthMm = oldWidth
                currentItem.TextBlockSpans = oldSpans
                currentItem.TextBlockVisualLineStarts = oldVisualLineStarts
                currentItem.TextBlockVisualWidthMm = oldVisualWidth
                Throw
            End Try
        End Using
    End Sub
#End Region

#Region "Public API - Rich Text Block"

    ''' <summary>
    ''' Ends any pending placement by clearing the pending block, detaching both placement handlers
    ''' and telling the page script to abort.
    ''' </summary>
    Private Sub CancelPendingRichTextBlockPlacement()
        If _pendingRichTextBlock Is Nothing Then Return
        _pendingRichTextBlock = Nothing
        RemoveHandler RuntimeDocumentNavigationCompleted, AddressOf RichTextBlock_ReinstallPlacement
        ' CoreWebView2 can still be Nothing before initialisation, so it is checked before the
        ' handler is removed.
        If _webView IsNot Nothing AndAlso _webView.CoreWebView2 IsNot Nothing Then
            RemoveHandler _webView.CoreWebView2.WebMessageReceived, AddressOf RichTextBlock_WebMessageReceived
        End If
        If IsWebViewReady Then
            ExecuteScriptSafely("if(window.__omrRichTextPlaceAbort){window.__omrRichTextPlaceAbort();}")
        End If
    End Sub

    ''' <summary>
    ''' Inserts a new static text block. Without click coordinates it is centred at the active
    ''' region's top; with them it is placed around the click, clamped to the page and the active
    ''' half.
    ''' </summary>
    Public Sub AddPersistentTextBlock(ByVal item As OMRTextLayoutItem,
                                      Optional ByVal clickXmm As Double = Double.NaN,
                                      Optional ByVal clickYmm As Double = Double.NaN)
        If item Is Nothing OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Return

        Dim layout = _pageSurface.CurrentLayout
        If layout.Texts Is Nothing Then layout.Texts = New List(Of OMRTextLayoutItem)()

        ' Any incoming Id is replaced, so re-adding the same item object never duplicates an Id.
        item.Id = Guid.NewGuid().ToString("N")
        item.IsTextBlock = True
        item.ContentSource = OMRTextContentSource.StaticText

        ' The name number is the highest existing numeric TextBlock_ suffix plus one. For example,
        ' TextBlock_003 and TextBlock_010 yield TextBlock_011, and names with non-numeric suffixes
        ' are skipped.
        Dim nextTextBlockIndex = 1
        For Each itemAtIndex In layout.Texts
            Dim itemNumber As Integer
            If itemAtIndex IsNot Nothing AndAlso
               itemAtIndex.Name.StartsWith("TextBlock_", StringComparison.OrdinalIgnoreCase) AndAlso
               Integer.TryParse(itemAtIndex.Name.Substring("TextBlock_".Length), itemNumber) Then
                nextTextBlockIndex = Math.Max(nextTextBlockIndex, itemNumber + 1)
            End If
        Next
        item.Name = "TextBlock_" & nextTextBlockIndex.ToString("000", CultureInfo.InvariantCulture)

        item.WidthMm = Math.Max(30.0, Math.Min(195.0, item.WidthMm))
        ' With a width of 100 the block is centred at (210 − 100) / 2 = 55 mm, and never placed
        ' closer than 8 mm to the left edge.
        item.LeftMm = Math.Max(8.0, (210.0 - item.WidthMm) / 2.0)
        ' regionBottom is not used as a coordinate; it is later compared against the block's total
        ' height.
        Dim regionTop As Double = 42.0
        Dim regionBottom As Double = 245.0
        Select Case _pageSurface.ActivePageRegion
            Case OMRActivePageRegion.UpperHalf
                regionBottom = 100.0
            Case OMRActivePageRegion.LowerHalf
                regionTop = 158.5
                regionBottom = 120.0
        End Select
        item.TopMm = regionTop

        ' Click placement applies only when both coordinates are given; a single NaN keeps the
        ' default placement.
        If Not Double.IsNaN(clickXmm) AndAlso Not Double.IsNaN(clickYmm) Then
            Dim itemHeight = OMRPageSurface.GetTextLogicalHeightMillimeters(item)
            Dim leftMin = 5.0
            Dim leftMax = Math.Max(leftMin, 205.0 - item.WidthMm)
            ' The block is centred on the click. For example, a click at X 200 with width 60 gives
            ' 170, which is clamped to leftMax 145.
            Dim unclampedLeft = clickXmm - (item.WidthMm / 2.0)
            item.LeftMm = Math.Max(leftMin, Math.Min(leftMax, unclampedLeft))

            Dim topMin = 5.0
            ' topMax keeps the bottom edge at 291 mm; in the upper half it is held to 143.5 mm,
            ' and in the lower half the top may not rise above 153.5 mm.
            Dim topMax = 291.0 - itemHeight
            Select Case _pageSurface.ActivePageRegion
                Case OMRActivePageRegion.UpperHalf
                    topMax = Math.Min(topMax, 143.5 - itemHeight)
                Case OMRActivePageRegion.LowerHalf
                    topMin = 153.5
            End Select
            ' If the block is taller than the allowed band, the clamping range is empty, so the
            ' add is refused.
            If topMax < topMin Then
                MessageBox.Show(OMRMessageBoxText.T("M132", "The block exceeds the available height. Reduce the font size or line count."), OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' The click's Y becomes the top edge, clamped into the band.
            item.TopMm = Math.Max(topMin, Math.Min(topMax, clickYmm))
        End If

        item.IsLocked = False
        item.IsVisible = True
        ' The block receives the next z-index in the layout, so it is drawn above the existing
        ' texts.
        item.ZIndex = GetNextPersistentTextZIndex(layout)

        Dim textHeight = OMRPageSurface.GetTextLogicalHeightMillimeters(item)
        ' This height check applies to both default and click placement.
        If textHeight > regionBottom Then
            MessageBox.Show(OMRMessageBoxText.T("M133", "The text exceeds the available space on the A4 page. Reduce the font size or split it into blocks."), OMRMessageBoxText.T("M079", "Text Block"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The item joins layout.Texts only after every check has passed, so a refused add leaves
        ' the list unchanged.
        layout.Texts.Add(item)
        _selectedRuntimeDesignerObjectId = item.Id
        CommitLayoutChangeAndRefreshPageInPlace("Add text block")
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(item.Id, "Text"))
    End Sub

#End Region

End Class
