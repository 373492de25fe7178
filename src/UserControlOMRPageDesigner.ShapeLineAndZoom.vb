' Turns JSON messages from the WebView2 page designer into shape and line objects on the current
' layout, drives the zoom slider, mouse wheel and fit-to-page behaviour, and writes a captured
' page image out as a single-image PDF. Each message handler parses its JSON, reads fields through
' the ReadJson helpers, finds or creates the item by id, and then either commits the change with a
' page refresh (creation) or records undo history and notifies the surface without reloading (move
' or resize). The handlers read and write the same _pageSurface.CurrentLayout and
' _selectedRuntimeDesignerObjectId. The zoom members share the slider value with
' _savedZoomPercent, _hasUserSelectedZoom and _isApplyingAutomaticZoom. The PDF path runs decode,
' flatten to RGB, zlib-compress and write, in that order.
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Text.Json
Imports SkiaSharp

Partial Public Class UserControlOMRPageDesigner
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Handles only "click" events and drops a 6 mm filled circle centred on the click, clamped
    ''' inside a fixed 210 x 297 mm page. A missing or non-numeric coordinate falls back to the page
    ''' centre. Parse errors and the other caught exceptions leave the layout unchanged and are
    ''' dropped without a report.
    ''' </summary>
    Private Sub HandleRuntimeDesignerPinkProbeMessage(jsonMessage As String)
        If String.IsNullOrWhiteSpace(jsonMessage) OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Exit Sub
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root As JsonElement = document.RootElement
                If Not String.Equals(ReadJsonString(root, "eventName"), "click", StringComparison.OrdinalIgnoreCase) Then Exit Sub
                Dim pageWidthMm As Double = 210.0R
                Dim pageHeightMm As Double = 297.0R
                Dim xMm As Double
                Dim yMm As Double
                If Not TryReadJsonDouble(root, "x", xMm) Then xMm = pageWidthMm / 2.0R
                If Not TryReadJsonDouble(root, "y", yMm) Then yMm = pageHeightMm / 2.0R
                ' Centres the 6 mm circle on the click and keeps it on the page, so left runs from
                ' 0 to 204. For example, x = 1 gives max(0, min(204, -2)) = 0, x = 209 gives
                ' min(204, 206) = 204, and a missing x gives 105 - 3 = 102.
                Dim leftMm As Double = Math.Max(0.0R, Math.Min(pageWidthMm - 6.0R, xMm - 3.0R))
                Dim topMm As Double = Math.Max(0.0R, Math.Min(pageHeightMm - 6.0R, yMm - 3.0R))
                Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
                If layout.Shapes Is Nothing Then layout.Shapes = New List(Of OMRShapeLayoutItem)()
                ' The "N" format gives 32 hex digits with no hyphens, so each probe gets a fresh
                ' id that never matches an existing shape.
                Dim objectId As String = "pinkprobe_" & Guid.NewGuid().ToString("N")
                Dim newShape As New OMRShapeLayoutItem() With {
                    .Id = objectId,
                    .Name = CreateNextPinkDiagnosticName(layout),
                    .ShapeType = OMRShapeType.Circle,
                    .LeftMm = leftMm,
                    .TopMm = topMm,
                    .WidthMm = 6.0R,
                    .HeightMm = 6.0R
                }
                newShape.BorderColorArgb = Color.FromArgb(176, 79, 194).ToArgb()
                newShape.BorderWidthMm = 0.18R
                newShape.BorderStyle = OMRLineStyle.Solid
                newShape.FillEnabled = True
                newShape.FillColorArgb = Color.FromArgb(226, 139, 239).ToArgb()
                newShape.CornerRadiusMm = 3.0R
                newShape.Opacity = 100
                newShape.IsVisible = True
                newShape.IsLocked = False
                ' Stacks the probe above existing objects using the shared object z-order helper,
                ' not the shape-only one below.
                newShape.ZIndex = GetNextPersistentObjectZIndex(layout)
                layout.Shapes.Add(newShape)
                ' The selection is set before the commit, so the refreshed page can show the new
                ' circle as selected.
                _selectedRuntimeDesignerObjectId = objectId
                CommitLayoutChangeAndRefreshPageInPlace("Create independent pink diagnostic circle")
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Shape"))
            End Using
        Catch ex As JsonException
        Catch ex As ArgumentException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Scans shape names that start with "PinkProbe_" (any letter case) followed by an integer, and
    ''' returns the next number padded to three digits. For example, "PinkProbe_007" and
    ''' "pinkprobe_3" give "PinkProbe_008". Names with a non-numeric suffix are skipped, and an
    ''' empty or null layout gives "PinkProbe_001".
    ''' </summary>
    Private Shared Function CreateNextPinkDiagnosticName(layout As OMRTemplateLayoutDefinition) As String
        Dim highestNumber As Integer = 0
        If layout IsNot Nothing AndAlso layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                Dim existingNumber As Integer
                If shape IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(shape.Name) AndAlso shape.Name.StartsWith("PinkProbe_", StringComparison.OrdinalIgnoreCase) AndAlso Integer.TryParse(shape.Name.Substring("PinkProbe_".Length).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, existingNumber) Then
                    highestNumber = Math.Max(highestNumber, existingNumber)
                End If
            Next
        End If
        ' The "000" format only pads, so 999 + 1 becomes "PinkProbe_1000".
        Return "PinkProbe_" & (highestNumber + 1).ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A plain substring test that matches the quoted token anywhere in the text, as a key or as a
    ''' value. The full JSON is parsed later by the handler.
    ''' </summary>
    Private Function IsRuntimeDesignerShapeMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Return jsonMessage.Contains("""runtimeDesignerShape""")
    End Function

    ''' <summary>
    ''' Applies shape events from the designer page: "select" only updates the selection, "draw-end"
    ''' creates a rectangle, and "move-end" or "resize-end" rewrite the geometry of an existing
    ''' shape. ReadJsonDouble throws ArgumentException when a coordinate is missing, and the Catch
    ''' drops it, so a message with bad geometry changes nothing.
    ''' </summary>
    Private Sub HandleRuntimeDesignerShapeMessage(jsonMessage As String)
        If String.IsNullOrWhiteSpace(jsonMessage) OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Exit Sub
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root As JsonElement = document.RootElement, eventName As String = ReadJsonString(root, "eventName"), objectId As String = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then Exit Sub
                If String.Equals(eventName, "select", StringComparison.OrdinalIgnoreCase) Then
                    _selectedRuntimeDesignerObjectId = objectId
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Shape"))
                    Exit Sub
                End If
                Dim isDrawEnd As Boolean = String.Equals(eventName, "draw-end", StringComparison.OrdinalIgnoreCase)
                Dim isMoveEnd As Boolean = String.Equals(eventName, "move-end", StringComparison.OrdinalIgnoreCase)
                Dim isResizeEnd As Boolean = String.Equals(eventName, "resize-end", StringComparison.OrdinalIgnoreCase)
                If Not isDrawEnd AndAlso Not isMoveEnd AndAlso Not isResizeEnd Then Exit Sub
                Dim leftMm As Double = ReadJsonDouble(root, "left"), topMm As Double = ReadJsonDouble(root, "top"), widthMm As Double = ReadJsonDouble(root, "width"), heightMm As Double = ReadJsonDouble(root, "height")
                ' Shapes narrower or shorter than 2 mm are ignored, so a click without a drag does
                ' not create a zero-size rectangle.
                If widthMm < 2.0R OrElse heightMm < 2.0R Then Exit Sub
                Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
                If layout.Shapes Is Nothing Then layout.Shapes = New List(Of OMRShapeLayoutItem)()
                Dim existingShape As OMRShapeLayoutItem = FindPersistentShapeById(layout, objectId)
                ' When a shape with this id already exists, draw-end does not change its geometry
                ' or style; it is only re-selected and committed.
                If isDrawEnd Then
                    If existingShape Is Nothing Then
                        Dim newShape As New OMRShapeLayoutItem() With {
                            .Id = objectId,
                            .Name = CreateNextPersistentShapeName(layout),
                            .ShapeType = OMRShapeType.Rectangle,
                            .LeftMm = leftMm,
                            .TopMm = topMm,
                            .WidthMm = widthMm,
                            .HeightMm = heightMm
                        }
                        newShape.BorderColorArgb = Color.Black.ToArgb()
                        newShape.BorderWidthMm = 0.35R
                        newShape.BorderStyle = OMRLineStyle.Solid
                        newShape.FillEnabled = False
                        newShape.FillColorArgb = Color.White.ToArgb()
                        newShape.CornerRadiusMm = 3.0R
                        newShape.Opacity = 100
                        newShape.IsVisible = True
                        newShape.IsLocked = False
                        ' The z-index is one above the highest frame, shape or line, so the new
                        ' rectangle is drawn on top.
                        newShape.ZIndex = GetNextPersistentShapeZIndex(layout)
                        existingShape = newShape
                        layout.Shapes.Add(existingShape)
                    End If
                    _selectedRuntimeDesignerObjectId = objectId
                    CommitLayoutChangeAndRefreshPageInPlace("Add shape")
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Shape"))
                    ' Ends the creation tool after the commit, so each drag of the tool creates
                    ' one shape.
                    CompleteRuntimeDesignerCreationTool()
                    Exit Sub
                End If
                If existingShape Is Nothing Then Exit Sub
                ' Resize-end on an id with the bubble-highlight prefix only selects the shape, so
                ' its stored size stays as it was.
                If isResizeEnd AndAlso objectId.StartsWith(BubbleHighlightIdPrefix, StringComparison.OrdinalIgnoreCase) Then
                    _selectedRuntimeDesignerObjectId = objectId
                    Exit Sub
                End If
                existingShape.LeftMm = leftMm
                existingShape.TopMm = topMm
                existingShape.WidthMm = widthMm
                existingShape.HeightMm = heightMm
                ' Square and circle shapes keep equal sides by taking the smaller side, with a 2
                ' mm minimum. For example, a 10 x 6 mm resize becomes 6 x 6 mm.
                If existingShape.ShapeType = OMRShapeType.Square OrElse existingShape.ShapeType = OMRShapeType.Circle Then
                    Dim sideMm As Double = Math.Max(2.0R, Math.Min(existingShape.WidthMm, existingShape.HeightMm))
                    existingShape.WidthMm = sideMm
                    existingShape.HeightMm = sideMm
                End If
                _selectedRuntimeDesignerObjectId = objectId
                ' Moves and resizes record undo history and notify the surface without reloading,
                ' because the page already shows the new geometry. Creation instead goes through
                ' the full commit and refresh.
                RecordUndoRedoHistory("Move or resize shape")
                _pageSurface.NotifyLayoutChangedWithoutReload()
            End Using
        Catch ex As JsonException
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Finds a shape by id, ignoring letter case, and skips null entries. Returns Nothing for a
    ''' null layout, a null list or a blank id.
    ''' </summary>
    Private Shared Function FindPersistentShapeById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRShapeLayoutItem
        If layout Is Nothing OrElse layout.Shapes Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing
        For Each shape As OMRShapeLayoutItem In layout.Shapes
            If shape IsNot Nothing AndAlso String.Equals(shape.Id, objectId, StringComparison.OrdinalIgnoreCase) Then Return shape
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The number is the current shape count plus one, padded to three digits. For example, four
    ''' shapes give "Shape_005".
    ''' </summary>
    Private Shared Function CreateNextPersistentShapeName(layout As OMRTemplateLayoutDefinition) As String
        Dim nextNumber As Integer = 1
        If layout IsNot Nothing AndAlso layout.Shapes IsNot Nothing Then nextNumber = layout.Shapes.Count + 1
        Return "Shape_" & nextNumber.ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns one more than the highest z-index across frames, shapes and lines, so the new shape
    ''' sorts above all three kinds. With frames up to 2, shapes up to 5 and lines up to 3 the
    ''' result is 6. An empty or null layout gives 0.
    ''' </summary>
    Private Shared Function GetNextPersistentShapeZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        If layout Is Nothing Then Return 0
        Dim highestZIndex As Integer = -1
        If layout.Frames IsNot Nothing Then
            For Each frame As OMRFrameLayoutItem In layout.Frames
                If frame IsNot Nothing Then highestZIndex = Math.Max(highestZIndex, frame.ZIndex)
            Next
        End If
        If layout.Shapes IsNot Nothing Then
            For Each shape As OMRShapeLayoutItem In layout.Shapes
                If shape IsNot Nothing Then highestZIndex = Math.Max(highestZIndex, shape.ZIndex)
            Next
        End If
        If layout.Lines IsNot Nothing Then
            For Each line As OMRLineLayoutItem In layout.Lines
                If line IsNot Nothing Then highestZIndex = Math.Max(highestZIndex, line.ZIndex)
            Next
        End If
        Return highestZIndex + 1
    End Function

    ''' <summary>
    ''' Matches the type marker in exactly two spellings: no space after the colon, or one space.
    ''' Any other whitespace around the colon does not match.
    ''' </summary>
    Private Function IsRuntimeDesignerLineMessage(jsonMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(jsonMessage) Then Return False
        Dim compactTypeMarker As String = """type"":""runtimeDesignerLine"""
        Dim spacedTypeMarker As String = """type"": ""runtimeDesignerLine"""
        Return jsonMessage.Contains(compactTypeMarker) OrElse jsonMessage.Contains(spacedTypeMarker)
    End Function

    ''' <summary>
    ''' Turns any wheel movement into a single 5 percent step, whatever the size of the delta. The
    ''' args are marked handled when their type supports it, so the wheel is treated as consumed by
    ''' the zoom.
    ''' </summary>
    Private Sub OMRZoomControl_MouseWheel(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Delta = 0 Then Exit Sub
        ChangeZoomByWheelDirection(Math.Sign(e.Delta))
        Dim handledArgs As HandledMouseEventArgs = TryCast(e, HandledMouseEventArgs)
        If handledArgs IsNot Nothing Then handledArgs.Handled = True
    End Sub

    Private Sub ChangeZoomByWheelDirection(direction As Integer)
        If direction = 0 OrElse _zoomSlider Is Nothing Then Exit Sub
        ' Only the sign of direction counts. For example, 3 at slider value 100 gives 105, and -1
        ' gives 95. Any range limit is left to the ZoomPercent setter.
        Dim newZoomPercent As Integer = _zoomSlider.Value + Math.Sign(direction) * 5
        ZoomPercent = newZoomPercent
    End Sub

    Private Sub ApplyCurrentZoom()
        If Not IsWebViewReady OrElse _zoomSlider Is Nothing Then Exit Sub
        ' Converts the slider percent to a WebView2 zoom factor. For example, 125 becomes 1.25.
        _webView.ZoomFactor = _zoomSlider.Value / 100.0R
    End Sub

    Private Sub OMRZoomSlider_ValueChanged(sender As Object, e As EventArgs)
        ' The last value is always saved. Changes made outside an automatic zoom mark the zoom as
        ' user-chosen, which stops the resize handler from re-fitting the page.
        If _zoomSlider IsNot Nothing Then _savedZoomPercent = _zoomSlider.Value
        If Not _isApplyingAutomaticZoom Then _hasUserSelectedZoom = True
        ApplyCurrentZoom()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Restarting the timer on each resize means a burst of resize events leads to one fit
        ' after the timer interval. This applies only before the first navigation has finished and
        ' while the user has not picked a zoom.
        If Not IsRunningInsideVisualStudioDesigner() AndAlso Not _hasCompletedInitialDocumentNavigation AndAlso Not _hasUserSelectedZoom AndAlso _fitPageResizeTimer IsNot Nothing AndAlso IsWebViewReady Then
            _fitPageResizeTimer.Stop() : _fitPageResizeTimer.Start()
        End If
    End Sub

    Public Sub FitPage()
        ' Clearing the user-choice flag lets automatic fitting resume. If the WebView is not ready
        ' yet, only the flag changes.
        _hasUserSelectedZoom = False : If IsWebViewReady Then FitPageToViewportAsync()
    End Sub

    ''' <summary>
    ''' Decodes the captured PNG, flattens it onto a white 24-bit canvas so any transparent areas
    ''' become white, and then passes packed RGB bytes through zlib compression into the PDF writer.
    ''' The PDF image has the same pixel size as the capture.
    ''' </summary>
    Private Shared Sub WriteCapturedA4Pdf(filePath As String, pngStream As Stream)
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentException("The PDF output path is required.", NameOf(filePath))
        If pngStream Is Nothing Then Throw New ArgumentNullException(NameOf(pngStream))
        ' The stream is rewound when possible, because the caller may have just written the PNG
        ' into it.
        If pngStream.CanSeek Then pngStream.Position = 0
        Dim rawRgbBytes As Byte(), pdfWidth As Integer, pdfHeight As Integer
        Using capturedImage As Bitmap = New Bitmap(pngStream)
            If capturedImage.Width <= 0 OrElse capturedImage.Height <= 0 Then Throw New InvalidDataException("The captured A4 image could not be decoded.")
            pdfWidth = capturedImage.Width : pdfHeight = capturedImage.Height
            Using pdfBitmap As Bitmap = New Bitmap(pdfWidth, pdfHeight, Drawing.Imaging.PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(pdfBitmap)
                    g.Clear(Color.White) : g.DrawImageUnscaled(capturedImage, 0, 0)
                End Using
                rawRgbBytes = ExtractPdfRgbBytes(pdfBitmap)
            End Using
        End Using
        Dim compressedRgbBytes As Byte() = CompressPdfRgbBytes(rawRgbBytes)
        WriteSingleImageA4Pdf(filePath, pdfWidth, pdfHeight, compressedRgbBytes)
    End Sub

    ''' <summary>
    ''' Copies the bitmap row by row into a tightly packed RGB array of width * height * 3 bytes.
    ''' GDI+ stores 24-bit pixels as blue, green, red, and pads each row to a multiple of 4 bytes.
    ''' For example, a 3-pixel row holds 9 data bytes inside a 12-byte stride.
    ''' </summary>
    Private Shared Function ExtractPdfRgbBytes(sourceBitmap As Bitmap) As Byte()
        If sourceBitmap Is Nothing Then Throw New ArgumentNullException(NameOf(sourceBitmap))
        Dim bitmapRectangle As Rectangle = New Rectangle(0, 0, sourceBitmap.Width, sourceBitmap.Height), bitmapData As Drawing.Imaging.BitmapData = Nothing
        Try
            bitmapData = sourceBitmap.LockBits(bitmapRectangle, Drawing.Imaging.ImageLockMode.[ReadOnly], Drawing.Imaging.PixelFormat.Format24bppRgb)
            ' The stride can be negative for bottom-up bitmaps. Its absolute value is the row
            ' length, while y * Stride still steps to the correct row address.
            Dim bytesPerBgrRow As Integer = Math.Abs(bitmapData.Stride)
            Dim sourceBgrRow As Byte() = New Byte(bytesPerBgrRow - 1) {}, rawRgbBytes As Byte() = New Byte(sourceBitmap.Width * sourceBitmap.Height * 3 - 1) {}
            Dim rawRgbBytesIndex As Integer = 0
            For y As Integer = 0 To sourceBitmap.Height - 1
                Marshal.Copy(IntPtr.Add(bitmapData.Scan0, y * bitmapData.Stride), sourceBgrRow, 0, bytesPerBgrRow)
                For x As Integer = 0 To sourceBitmap.Width - 1
                    ' Reverses each BGR triple into RGB order. The padding bytes past width * 3
                    ' are never read.
                    Dim pixelIndex As Integer = x * 3 : rawRgbBytes(rawRgbBytesIndex) = sourceBgrRow(pixelIndex + 2) : rawRgbBytes(rawRgbBytesIndex + 1) = sourceBgrRow(pixelIndex + 1) : rawRgbBytes(rawRgbBytesIndex + 2) = sourceBgrRow(pixelIndex) : rawRgbBytesIndex += 3
                Next
            Next
            Return rawRgbBytes
        Finally
            ' UnlockBits runs in Finally, so the bitmap is released even if a copy fails.
            If bitmapData IsNot Nothing Then sourceBitmap.UnlockBits(bitmapData)
        End Try
    End Function

    Private Shared Function CompressPdfRgbBytes(rawRgbBytes As Byte()) As Byte()
        If rawRgbBytes Is Nothing Then Throw New ArgumentNullException(NameOf(rawRgbBytes))
        Using compressedStream As MemoryStream = New MemoryStream()
            ' The zlib header, the deflate data and the Adler-32 checksum are written here.
            ' leaveOpen True keeps the MemoryStream usable after the deflate stream is disposed.
            compressedStream.WriteByte(&H78)
            ' A raw DeflateStream writes no zlib framing of its own, so the header bytes go before
            ' the deflate data and the checksum is appended after it.
            compressedStream.WriteByte(&H9C)
            Using zlibStream As DeflateStream = New DeflateStream(compressedStream, CompressionLevel.Optimal, True)
                zlibStream.Write(rawRgbBytes, 0, rawRgbBytes.Length)
            End Using
            ' The checksum covers the uncompressed bytes. The low sum starts at 1, the high sum at
            ' 0, both are reduced modulo 65521, and they are packed as high << 16 | low. For one
            ' byte 0x01 this gives low 2, high 2 and 0x00020002.
            Dim adlerLow As UInteger = 1UI
            Dim adlerHigh As UInteger = 0UI
            For Each value As Byte In rawRgbBytes
                adlerLow = (adlerLow + value) Mod 65521UI
                adlerHigh = (adlerHigh + adlerLow) Mod 65521UI
            Next
            Dim adler As UInteger = (adlerHigh << 16) Or adlerLow
            ' The checksum is written most-significant byte first.
            compressedStream.Write(New Byte() {CByte(adler >> 24), CByte((adler >> 16) And &HFFUI), CByte((adler >> 8) And &HFFUI), CByte(adler And &HFFUI)}, 0, 4)
            Return compressedStream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Applies line events from the designer page: "select", "draw-end", "move-end" and
    ''' "extend-end". Lines shorter than 2 mm and messages with a missing coordinate are ignored,
    ''' since the ArgumentException from ReadJsonDouble is caught.
    ''' </summary>
    Private Sub HandleRuntimeDesignerLineMessage(jsonMessage As String)
        If String.IsNullOrWhiteSpace(jsonMessage) OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then Exit Sub
        Try
            Using document As JsonDocument = JsonDocument.Parse(jsonMessage)
                Dim root As JsonElement = document.RootElement, eventName As String = ReadJsonString(root, "eventName"), objectId As String = ReadJsonString(root, "objectId")
                If String.IsNullOrWhiteSpace(objectId) Then Exit Sub
                If String.Equals(eventName, "select", StringComparison.OrdinalIgnoreCase) Then _selectedRuntimeDesignerObjectId = objectId : RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Line")) : Exit Sub
                ' This filter, and the draw-end checks below it, compare event names with exact
                ' letter case. Only "select" ignores case.
                If eventName <> "draw-end" AndAlso eventName <> "move-end" AndAlso eventName <> "extend-end" Then Exit Sub
                Dim startXmm As Double = ReadJsonDouble(root, "x1"), startYmm As Double = ReadJsonDouble(root, "y1"), endXmm As Double = ReadJsonDouble(root, "x2"), endYmm As Double = ReadJsonDouble(root, "y2")
                Dim deltaX As Double = endXmm - startXmm, deltaY As Double = endYmm - startYmm
                ' The length is the straight distance between the endpoints. For example, (0,0) to
                ' (1,1) is about 1.41 mm and is dropped.
                If Math.Sqrt(deltaX * deltaX + deltaY * deltaY) < 2.0R Then Exit Sub
                Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
                If layout.Lines Is Nothing Then layout.Lines = New List(Of OMRLineLayoutItem)()
                Dim existingLine As OMRLineLayoutItem = FindPersistentLineById(layout, objectId)
                If eventName = "draw-end" Then
                    If existingLine Is Nothing Then
                        Dim newLine As New OMRLineLayoutItem() With {
                            .Id = objectId,
                            .Name = CreateNextPersistentLineName(layout),
                            .StartXmm = startXmm,
                            .StartYmm = startYmm,
                            .EndXmm = endXmm,
                            .EndYmm = endYmm
                        }
                        newLine.StrokeColorArgb = Color.Black.ToArgb()
                        newLine.StrokeWidthMm = 0.35R
                        newLine.LineStyle = OMRLineStyle.Solid
                        newLine.LineType = OMRLineType.SingleLine
                        newLine.DoubleLineGapMm = 1.0R
                        newLine.StartCap = OMRLineCapStyle.None
                        newLine.EndCap = OMRLineCapStyle.None
                        newLine.Opacity = 100
                        newLine.IsVisible = True
                        newLine.IsLocked = False
                        ' This z-index counts only existing lines, unlike the shape helper, which
                        ' counts frames, shapes and lines.
                        newLine.ZIndex = GetNextPersistentLineZIndex(layout)
                        existingLine = newLine
                        layout.Lines.Add(existingLine)
                    End If
                ElseIf existingLine Is Nothing Then
                    Exit Sub
                End If
                ' Unlike the shape handler, the geometry is written on every accepted event,
                ' including a draw-end for an id that already exists.
                existingLine.StartXmm = startXmm
                existingLine.StartYmm = startYmm
                existingLine.EndXmm = endXmm
                existingLine.EndYmm = endYmm
                _selectedRuntimeDesignerObjectId = objectId
                ' Creation commits and refreshes the page. Moves and extends record undo history
                ' and notify the surface without a reload.
                If String.Equals(eventName, "draw-end", StringComparison.OrdinalIgnoreCase) Then
                    CommitLayoutChangeAndRefreshPageInPlace("Add line")
                Else
                    RecordUndoRedoHistory("Move or resize line")
                    _pageSurface.NotifyLayoutChangedWithoutReload()
                End If
                RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(objectId, "Line"))
                If String.Equals(eventName, "draw-end", StringComparison.OrdinalIgnoreCase) Then
                    ' After a draw, the creation tool is ended and listeners are told the line
                    ' tool has finished.
                    CompleteRuntimeDesignerCreationTool()
                    RaiseEvent RuntimeDesignerLineToolCompleted(Me, EventArgs.Empty)
                End If
            End Using
        Catch ex As JsonException
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>
    ''' Finds a line by id, ignoring letter case. Returns Nothing for a null layout, a null list or
    ''' a blank id.
    ''' </summary>
    Private Shared Function FindPersistentLineById(layout As OMRTemplateLayoutDefinition, objectId As String) As OMRLineLayoutItem
        If layout Is Nothing OrElse layout.Lines Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then Return Nothing
        For Each line As OMRLineLayoutItem In layout.Lines
            If line IsNot Nothing AndAlso String.Equals(line.Id, objectId, StringComparison.OrdinalIgnoreCase) Then Return line
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The number is the current line count plus one, padded to three digits. For example, no lines
    ''' gives "Line_001".
    ''' </summary>
    Private Shared Function CreateNextPersistentLineName(layout As OMRTemplateLayoutDefinition) As String
        Dim nextNumber As Integer = 1
        If layout IsNot Nothing AndAlso layout.Lines IsNot Nothing Then nextNumber = layout.Lines.Count + 1
        Return "Line_" & nextNumber.ToString("000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns one more than the highest line z-index, or 0 when there are no lines.
    ''' </summary>
    Private Shared Function GetNextPersistentLineZIndex(layout As OMRTemplateLayoutDefinition) As Integer
        Dim highestZIndex As Integer = -1
        If layout IsNot Nothing AndAlso layout.Lines IsNot Nothing Then
            For Each line As OMRLineLayoutItem In layout.Lines
                If line IsNot Nothing Then highestZIndex = Math.Max(highestZIndex, line.ZIndex)
            Next
        End If
        Return highestZIndex + 1
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing property or a non-string value. It never throws, so
    ''' callers test the result for blank.
    ''' </summary>
    Private Shared Function ReadJsonString(root As JsonElement, propertyName As String) As String
        Dim propertyValue As JsonElement
        If root.TryGetProperty(propertyName, propertyValue) AndAlso propertyValue.ValueKind = JsonValueKind.String Then
            Return If(propertyValue.GetString(), String.Empty)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns only finite numbers. A missing, non-numeric, NaN or infinite value throws
    ''' ArgumentException, which the message handlers catch to drop the whole message.
    ''' </summary>
    Private Shared Function ReadJsonDouble(root As JsonElement, propertyName As String) As Double
        Dim propertyValue As JsonElement
        Dim numberValue As Double
        If root.TryGetProperty(propertyName, propertyValue) AndAlso propertyValue.ValueKind = JsonValueKind.Number AndAlso propertyValue.TryGetDouble(numberValue) AndAlso Not Double.IsNaN(numberValue) AndAlso Not Double.IsInfinity(numberValue) Then
            Return numberValue
        End If
        Throw New ArgumentException("The runtime line message is missing a valid " & propertyName & " value.")
    End Function

    ''' <summary>
    ''' The non-throwing form sets value to 0 and returns False on the same failures, so the caller
    ''' can choose its own default.
    ''' </summary>
    Private Shared Function TryReadJsonDouble(root As JsonElement, propertyName As String, ByRef value As Double) As Boolean
        value = 0.0R
        Dim propertyValue As JsonElement
        Dim numberValue As Double
        If root.TryGetProperty(propertyName, propertyValue) AndAlso propertyValue.ValueKind = JsonValueKind.Number AndAlso propertyValue.TryGetDouble(numberValue) AndAlso Not Double.IsNaN(numberValue) AndAlso Not Double.IsInfinity(numberValue) Then
            value = numberValue
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Escapes the text for a single-quoted JavaScript literal. Backslashes are replaced first so
    ''' the escapes added later are not doubled. For example, a'b becomes a\'b, and a line break
    ''' becomes \r\n.
    ''' </summary>
    Private Shared Function EscapeJavaScriptString(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

End Class
