' Handles three jobs for the OMR page designer: messages from the hosted WebView2 page, pasting a
' copied designer object into the current layout at a page point in millimetres, and printable A4
' export. The context-menu message handler stores the last page point in shared fields, which the
' public point properties expose to callers that may later pass it to
' PasteRuntimeDesignerObjectAtPagePoint. For PDF output, BuildPdfExportSvgOnlyHtml cuts the
' printable SVG out of the page surface's HTML and wraps it in a bare A4 document. Separately,
' WriteSingleImageA4Pdf writes a one-page PDF around a compressed RGB raster the caller supplies.
' Teardown has two stages: PrepareForFormClosing quiets the WebView without disposing it, and the
' Disposed handler detaches handlers and disposes the child controls.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>True when the last runtime context menu message carried a valid page point.</summary>
    Public ReadOnly Property HasClassicRuntimeContextPoint As Boolean
        Get
            Return _classicRuntimeContextPointValid
        End Get
    End Property

    ''' <summary>
    ''' Last X coordinate parsed from a context-menu message. It keeps its old value when a later
    ''' message has no usable point, so read it only while HasClassicRuntimeContextPoint is True.
    ''' </summary>
    Public ReadOnly Property ClassicRuntimeContextPointXmm As Double
        Get
            Return _classicRuntimeContextPointXmm
        End Get
    End Property

    ''' <summary>
    ''' Last Y coordinate parsed from a context-menu message. Like the X value, it can be stale or
    ''' non-finite when HasClassicRuntimeContextPoint is False.
    ''' </summary>
    Public ReadOnly Property ClassicRuntimeContextPointYmm As Double
        Get
            Return _classicRuntimeContextPointYmm
        End Get
    End Property

    ''' <summary>
    ''' Runs on each WebViewReady. The hook method is guarded by flags, so repeated readiness never
    ''' double-subscribes, and the bridge is then applied to the currently loaded document.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_ClassicClipboard_WebViewReady(sender As Object, e As EventArgs) Handles Me.WebViewReady
        EnsureClassicClipboardRuntimeHooks()
        ApplyClassicClipboardBridgeToDocumentAsync()
    End Sub

    ''' <summary>
    ''' Subscribes the navigation and web-message handlers at most once each. The two boolean flags
    ''' record what is already attached, because AddHandler would otherwise add a duplicate handler
    ''' on every call.
    ''' </summary>
    Private Sub EnsureClassicClipboardRuntimeHooks()
        If _webView Is Nothing OrElse _webView.IsDisposed Then
            Return
        End If

        ' The navigation hook only needs the WebView2 control, so it can attach before the
        ' CoreWebView2 runtime exists.
        If Not _classicClipboardNavigationHooked Then
            AddHandler _webView.NavigationCompleted, AddressOf ClassicClipboard_WebViewNavigationCompleted
            _classicClipboardNavigationHooked = True
        End If

        ' Until CoreWebView2 is created, the message hook is skipped without setting its flag, so
        ' a later call can still attach it.
        If _classicClipboardWebMessageHooked OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf ClassicClipboard_CoreWebMessageReceived
        _classicClipboardWebMessageHooked = True
    End Sub

    ''' <summary>
    ''' Sorts incoming page messages by looking for a quoted marker anywhere in the raw JSON text. A
    ''' pointer-down marker wins and returns early. A context-menu message is parsed for a page
    ''' point and an optional objectId.
    ''' </summary>
    Private Sub ClassicClipboard_CoreWebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        If e Is Nothing Then
            Return
        End If

        Dim rawJson = e.WebMessageAsJson
        If String.IsNullOrWhiteSpace(rawJson) Then
            Return
        End If

        ' A plain substring test is cheaper than parsing. Because the marker includes its quotes,
        ' it matches the exact token whether it appears as a key or as a string value.
        If rawJson.Contains("""classicCanvasLeftPointerDown""") Then
            RaiseEvent RuntimeDesignerCanvasLeftPointerDown(Me, EventArgs.Empty)
            Return
        End If

        ' A malformed payload throws JsonException, which is swallowed below. In that case the
        ' stored point and its validity flag keep whatever they held before.
        If rawJson.Contains("""runtimeDesignerContextMenu""") Then
            Try
                Using document = JsonDocument.Parse(rawJson)
                    Dim root = document.RootElement

                    Dim pxEl As JsonElement
                    Dim pyEl As JsonElement
                    ' Both pageXmm and pageYmm must be JSON numbers. A missing or string-typed
                    ' coordinate falls to the Else branch and clears the validity flag.
                    Dim pxOk As Boolean = root.TryGetProperty("pageXmm", pxEl) AndAlso pxEl.ValueKind = JsonValueKind.Number
                    If pxOk AndAlso root.TryGetProperty("pageYmm", pyEl) AndAlso pyEl.ValueKind = JsonValueKind.Number Then
                        _classicRuntimeContextPointXmm = pxEl.GetDouble()
                        _classicRuntimeContextPointYmm = pyEl.GetDouble()
                        ' The fields are assigned before the check. A message carrying an infinite
                        ' or NaN value therefore still overwrites the coordinates but marks them
                        ' invalid.
                        _classicRuntimeContextPointValid =
                        Not Double.IsNaN(_classicRuntimeContextPointXmm) AndAlso Not Double.IsInfinity(_classicRuntimeContextPointXmm) AndAlso
                        Not Double.IsNaN(_classicRuntimeContextPointYmm) AndAlso Not Double.IsInfinity(_classicRuntimeContextPointYmm)
                    Else
                        _classicRuntimeContextPointValid = False
                    End If

                    ' A missing objectId, a non-string objectId, a null value or a whitespace-only
                    ' string all leave this empty, and the code treats that as a click on blank
                    ' page area.
                    Dim objectIdText As String = String.Empty
                    Dim idEl As JsonElement
                    If root.TryGetProperty("objectId", idEl) AndAlso idEl.ValueKind = JsonValueKind.String Then
                        objectIdText = If(idEl.GetString(), String.Empty).Trim()
                    End If

                    ' The blank-area menu is requested only when no object was hit and the point
                    ' is usable. For example, {"pageXmm":12.5,"pageYmm":40} raises the event,
                    ' while the same message with "objectId":"abc" does not.
                    If objectIdText.Length = 0 AndAlso _classicRuntimeContextPointValid Then
                        RaiseEvent RuntimeDesignerBlankContextMenuRequested(Me, EventArgs.Empty)
                    End If
                End Using
            Catch ex As JsonException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pastes the clipboard content with its top-left corner at the given page point. A
    ''' multi-object batch takes priority over the single-object clipboard. Returns False without
    ''' changing the layout when the point is not finite, when nothing suitable is on the clipboard,
    ''' or when the clipboard kind or its rules reject the paste.
    ''' </summary>
    Public Function PasteRuntimeDesignerObjectAtPagePoint(pageXmm As Double, pageYmm As Double, Optional historyDescription As String = "") As Boolean
        If Not Double.IsNaN(pageXmm) AndAlso Not Double.IsInfinity(pageXmm) AndAlso
           Not Double.IsNaN(pageYmm) AndAlso Not Double.IsInfinity(pageYmm) AndAlso
           HasRuntimeDesignerClipboardBatch() Then
            Return PasteRuntimeDesignerClipboardBatchAtPagePoint(pageXmm, pageYmm, historyDescription)
        End If

        ' Reached either because the point is non-finite or because there is no batch. The point
        ' test is repeated so the single-object path rejects NaN and infinity too.
        If Double.IsNaN(pageXmm) OrElse Double.IsInfinity(pageXmm) OrElse
           Double.IsNaN(pageYmm) OrElse Double.IsInfinity(pageYmm) OrElse
           _runtimeDesignerObjectClipboard Is Nothing OrElse
           String.IsNullOrWhiteSpace(_runtimeDesignerObjectClipboard.ObjectKind) OrElse
           String.IsNullOrWhiteSpace(_runtimeDesignerObjectClipboard.ObjectJson) OrElse
           _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return False
        End If

        Dim layout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
        Dim pastedObjectId As String = String.Empty
        Dim pastedObjectKind As String = String.Empty

        Try
            ' ObjectKind is matched against these literals. Each branch deserializes a fresh item
            ' from the stored JSON, so the clipboard copy itself is never added to the layout and
            ' can be pasted again.
            Select Case _runtimeDesignerObjectClipboard.ObjectKind
                Case "Frame"
                    ' Each branch then gives the item a new 32-hex-digit Id ("N" format has no
                    ' hyphens), the next generated name and the next z-index. This keeps a pasted
                    ' copy from colliding with the source object.
                    Dim frameItem = JsonSerializer.Deserialize(Of OMRFrameLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If frameItem Is Nothing Then
                        Return False
                    End If
                    ' A frame is refused whenever OMRPAGE_HasFrameOrBorder reports one already on
                    ' the layout, so a page carries at most one frame through this path.
                    If OMRPAGE_HasFrameOrBorder(layout) Then
                        Return False
                    End If
                    If layout.Frames Is Nothing Then
                        layout.Frames = New List(Of OMRFrameLayoutItem)()
                    End If
                    frameItem.Id = Guid.NewGuid().ToString("N")
                    frameItem.Name = CreateNextPersistentFrameName(layout)
                    frameItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    frameItem.LeftMm = pageXmm
                    frameItem.TopMm = pageYmm
                    layout.Frames.Add(frameItem)
                    pastedObjectId = frameItem.Id
                    pastedObjectKind = "Frame"

                Case "Shape"
                    Dim shapeItem = JsonSerializer.Deserialize(Of OMRShapeLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If shapeItem Is Nothing Then
                        Return False
                    End If
                    If layout.Shapes Is Nothing Then
                        layout.Shapes = New List(Of OMRShapeLayoutItem)()
                    End If
                    shapeItem.Id = Guid.NewGuid().ToString("N")
                    shapeItem.Name = CreateNextPersistentShapeName(layout)
                    shapeItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    shapeItem.LeftMm = pageXmm
                    shapeItem.TopMm = pageYmm
                    layout.Shapes.Add(shapeItem)
                    pastedObjectId = shapeItem.Id
                    pastedObjectKind = "Shape"

                Case "MachineCode"
                    Dim machineCodeItem = JsonSerializer.Deserialize(Of OMRMachineCodeLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If machineCodeItem Is Nothing Then
                        Return False
                    End If
                    If layout.MachineCodes Is Nothing Then
                        layout.MachineCodes = New List(Of OMRMachineCodeLayoutItem)()
                    End If
                    machineCodeItem.Id = Guid.NewGuid().ToString("N")
                    machineCodeItem.Name = CreateNextPersistentMachineCodeName(layout)
                    machineCodeItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    machineCodeItem.LeftMm = pageXmm
                    machineCodeItem.TopMm = pageYmm
                    layout.MachineCodes.Add(machineCodeItem)
                    pastedObjectId = machineCodeItem.Id
                    pastedObjectKind = "Machine Code"

                Case "Image"
                    Dim imageItem = JsonSerializer.Deserialize(Of OMRImageLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If imageItem Is Nothing Then
                        Return False
                    End If
                    If layout.Images Is Nothing Then
                        layout.Images = New List(Of OMRImageLayoutItem)()
                    End If
                    ' A tag picture may appear only once. Pasting one is refused if any existing
                    ' non-null image already has IsTagPicture set, while ordinary images paste
                    ' freely.
                    If imageItem.IsTagPicture Then
                        If layout.Images.Exists(Function(existing) existing IsNot Nothing AndAlso existing.IsTagPicture) Then
                            Return False
                        End If
                    End If
                    imageItem.Id = Guid.NewGuid().ToString("N")
                    imageItem.Name = CreateNextPersistentImageName(layout)
                    imageItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    imageItem.LeftMm = pageXmm
                    imageItem.TopMm = pageYmm
                    layout.Images.Add(imageItem)
                    pastedObjectId = imageItem.Id
                    pastedObjectKind = "Image"

                Case "RegistrationMark"
                    Dim markItem = JsonSerializer.Deserialize(Of OMRRegistrationMarkLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If markItem Is Nothing Then
                        Return False
                    End If
                    If layout.RegistrationMarks Is Nothing Then
                        layout.RegistrationMarks = New List(Of OMRRegistrationMarkLayoutItem)()
                    End If
                    markItem.Id = Guid.NewGuid().ToString("N")
                    markItem.Name = CreateNextPersistentRegistrationMarkName(layout)
                    markItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    markItem.LeftMm = pageXmm
                    markItem.TopMm = pageYmm
                    layout.RegistrationMarks.Add(markItem)
                    pastedObjectId = markItem.Id
                    pastedObjectKind = "Registration Mark"

                Case "BubbleGrid"
                    Dim bubbleGridItem = JsonSerializer.Deserialize(Of OMRBubbleGridLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If bubbleGridItem Is Nothing Then
                        Return False
                    End If
                    If layout.BubbleGrids Is Nothing Then
                        layout.BubbleGrids = New List(Of OMRBubbleGridLayoutItem)()
                    End If
                    bubbleGridItem.Id = Guid.NewGuid().ToString("N")
                    bubbleGridItem.Name = CreateNextPersistentBubbleGridName(layout)
                    bubbleGridItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    bubbleGridItem.LeftMm = pageXmm
                    bubbleGridItem.TopMm = pageYmm
                    layout.BubbleGrids.Add(bubbleGridItem)
                    pastedObjectId = bubbleGridItem.Id
                    pastedObjectKind = "Bubble Grid"

                Case "Text"
                    Dim textItem = JsonSerializer.Deserialize(Of OMRTextLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If textItem Is Nothing Then
                        Return False
                    End If
                    If layout.Texts Is Nothing Then
                        layout.Texts = New List(Of OMRTextLayoutItem)()
                    End If
                    textItem.Id = Guid.NewGuid().ToString("N")
                    textItem.Name = CreateNextPersistentTextName(layout)
                    textItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    textItem.LeftMm = pageXmm
                    textItem.TopMm = pageYmm
                    layout.Texts.Add(textItem)
                    pastedObjectId = textItem.Id
                    pastedObjectKind = "Text"

                Case "Line"
                    Dim lineItem = JsonSerializer.Deserialize(Of OMRLineLayoutItem)(_runtimeDesignerObjectClipboard.ObjectJson)
                    If lineItem Is Nothing Then
                        Return False
                    End If
                    If layout.Lines Is Nothing Then
                        layout.Lines = New List(Of OMRLineLayoutItem)()
                    End If
                    ' A line has no Left/Top, so its length and direction are kept by moving both
                    ' ends together. Example: a copy from (10,20) to (50,20) pasted at (100,30)
                    ' becomes (100,30) to (140,30).
                    Dim deltaXmm As Double = lineItem.EndXmm - lineItem.StartXmm
                    Dim deltaYmm As Double = lineItem.EndYmm - lineItem.StartYmm
                    lineItem.Id = Guid.NewGuid().ToString("N")
                    lineItem.Name = CreateNextPersistentLineName(layout)
                    lineItem.ZIndex = GetNextPersistentObjectZIndex(layout)
                    lineItem.StartXmm = pageXmm
                    lineItem.StartYmm = pageYmm
                    lineItem.EndXmm = pageXmm + deltaXmm
                    lineItem.EndYmm = pageYmm + deltaYmm
                    layout.Lines.Add(lineItem)
                    pastedObjectId = lineItem.Id
                    pastedObjectKind = "Line"

                ' Unknown kinds are refused rather than guessed, and the layout is left untouched.
                Case Else
                    Return False
            End Select
        Catch ex As JsonException
            Return False
        End Try

        If String.IsNullOrWhiteSpace(pastedObjectId) Then
            Return False
        End If

        _runtimeDesignerClipboardPasteSequence = 0
        ' The pasted object is made the selection before the commit, and the selection event is
        ' raised only after the layout has been committed and refreshed.
        _selectedRuntimeDesignerObjectId = pastedObjectId
        ' A blank description yields a label such as "Paste Bubble Grid", built from the display
        ' kind with spaces. A supplied description is trimmed and used as is.
        CommitLayoutChangeAndRefreshPageInPlace(If(String.IsNullOrWhiteSpace(historyDescription), "Paste " & pastedObjectKind, historyDescription.Trim()))
        RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(pastedObjectId, pastedObjectKind))
        Return True
    End Function

    ''' <summary>
    ''' Writes a minimal, uncompressed-structure PDF 1.4 file with one A4 page filled edge to edge
    ''' by a single image. The image dictionary declares DeviceRGB, 8 bits per component and
    ''' FlateDecode, so compressedRgbBytes must be zlib-compressed rows of imageWidth × imageHeight
    ''' × 3 bytes. Any existing file at filePath is overwritten.
    ''' </summary>
    Private Shared Sub WriteSingleImageA4Pdf(filePath As String, imageWidth As Integer, imageHeight As Integer, compressedRgbBytes As Byte())
        If imageWidth <= 0 OrElse imageHeight <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(imageWidth), "The captured PDF image dimensions are invalid.")
        End If
        If compressedRgbBytes Is Nothing OrElse compressedRgbBytes.Length = 0 Then
            Throw New InvalidDataException("The compressed PDF image is empty.")
        End If

        ' A4 size in PDF points, where one point is 1/72 inch: 210 mm / 25.4 × 72 = 595.2756 and
        ' 297 mm / 25.4 × 72 = 841.8898.
        Const pageWidthPoint = 595.2755905511812R
        Const pageHeightPoint = 841.8897637795277R
        Dim pageWidth = FormatPdfExportNumber(pageWidthPoint)
        Dim pageHeight = FormatPdfExportNumber(pageHeightPoint)
        ' An image XObject is drawn in a 1×1 unit square. The cm matrix scales it to the full page
        ' width and height at origin 0 0, so the raster covers the page whatever its pixel size.
        Dim contentStream = "q" & vbLf & pageWidth & " 0 0 " & pageHeight & " 0 0 cm" & vbLf & "/Im0 Do" & vbLf & "Q" & vbLf
        Dim contentBytes = System.Text.Encoding.ASCII.GetBytes(contentStream)
        ' Index i holds the byte offset of object i for the cross-reference table. Index 0 stays
        ' unused because object 0 is the mandatory free entry.
        Dim objectOffsets(6) As Long

        ' Offsets are read from Position just before each object is written. The stream must be
        ' written strictly in object order for the xref table to be correct.
        Using outputStream As New FileStream(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
            WritePdfExportAscii(outputStream, "%PDF-1.4" & vbLf & "%OMRSheetDesigner" & vbLf)

            objectOffsets(1) = outputStream.Position
            WritePdfExportAscii(outputStream, "1 0 obj" & vbLf & "<< /Type /Catalog /Pages 2 0 R >>" & vbLf & "endobj" & vbLf)

            objectOffsets(2) = outputStream.Position
            WritePdfExportAscii(outputStream, "2 0 obj" & vbLf & "<< /Type /Pages /Kids [3 0 R] /Count 1 >>" & vbLf & "endobj" & vbLf)

            objectOffsets(3) = outputStream.Position
            WritePdfExportAscii(outputStream, "3 0 obj" & vbLf & "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & pageWidth & " " & pageHeight & "] /CropBox [0 0 " & pageWidth & " " & pageHeight & "] /Resources << /XObject << /Im0 5 0 R >> >> /Contents 4 0 R >>" & vbLf & "endobj" & vbLf)

            objectOffsets(4) = outputStream.Position
            ' /Length must equal the exact byte count of the stream data. The content string is
            ' ASCII, so its byte length equals its character length, including the trailing line
            ' feed.
            WritePdfExportAscii(outputStream, "4 0 obj" & vbLf & "<< /Length " & contentBytes.Length.ToString(CultureInfo.InvariantCulture) & " >>" & vbLf & "stream" & vbLf)
            outputStream.Write(contentBytes, 0, contentBytes.Length)
            WritePdfExportAscii(outputStream, "endstream" & vbLf & "endobj" & vbLf)

            objectOffsets(5) = outputStream.Position
            ' The declared /Length counts only the compressed bytes. The line feed written before
            ' endstream lies outside the stream data and is not included.
            WritePdfExportAscii(outputStream, "5 0 obj" & vbLf &
                                "<< /Type /XObject /Subtype /Image /Width " & imageWidth.ToString(CultureInfo.InvariantCulture) &
                                " /Height " & imageHeight.ToString(CultureInfo.InvariantCulture) &
                                " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /FlateDecode /Length " &
                                compressedRgbBytes.Length.ToString(CultureInfo.InvariantCulture) &
                                " >>" & vbLf & "stream" & vbLf)
            outputStream.Write(compressedRgbBytes, 0, compressedRgbBytes.Length)
            WritePdfExportAscii(outputStream, vbLf & "endstream" & vbLf & "endobj" & vbLf)

            objectOffsets(6) = outputStream.Position
            WritePdfExportAscii(outputStream, "6 0 obj" & vbLf & "<< /Title (OMR Sheet) /Creator (OMRSheetDesigner) /Producer (OMRSheetDesigner Clean A4 Exporter) >>" & vbLf & "endobj" & vbLf)

            ' startxref in the trailer must point at the first byte of the "xref" keyword, so the
            ' position is captured before it is written.
            Dim xrefOffset = outputStream.Position
            ' The table covers 7 objects, numbered 0 to 6. Entry 0 is the head of the free list
            ' with generation 65535, as the PDF format requires.
            WritePdfExportAscii(outputStream, "xref" & vbLf & "0 " & 7.ToString(CultureInfo.InvariantCulture) & vbLf & "0000000000 65535 f " & vbLf)
            For i = 1 To 6
                ' Each entry must be exactly 20 bytes: a 10-digit offset, a space, a 5-digit
                ' generation, a space, "n", a space and a line feed. For example, offset 15 is
                ' written as "0000000015 00000 n ".
                WritePdfExportAscii(outputStream, objectOffsets(i).ToString("0000000000", CultureInfo.InvariantCulture) & " 00000 n " & vbLf)
            Next

            ' /Size matches the entry count above. /Root names the catalog (object 1) and /Info
            ' the metadata dictionary (object 6).
            WritePdfExportAscii(outputStream, "trailer" & vbLf &
                                "<< /Size " & 7.ToString(CultureInfo.InvariantCulture) &
                                " /Root 1 0 R /Info 6 0 R >>" & vbLf &
                                "startxref" & vbLf & xrefOffset.ToString(CultureInfo.InvariantCulture) & vbLf & "%%EOF" & vbLf)
        End Using
    End Sub

    ''' <summary>
    ''' ASCII encoding gives one byte per character, so stream Position advances by the string
    ''' length. The recorded object offsets rely on this, and any non-ASCII character would be
    ''' written as '?'.
    ''' </summary>
    Private Shared Sub WritePdfExportAscii(outputStream As Stream, value As String)
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(value)
        outputStream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' The invariant culture guarantees a '.' decimal separator, which PDF requires. The format
    ''' keeps at most six decimals and drops trailing zeros, so 595.2755905511812 becomes
    ''' "595.275591" and 210 becomes "210".
    ''' </summary>
    Private Shared Function FormatPdfExportNumber(value As Double) As String
        Return value.ToString("0.######", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds a standalone HTML page holding only the printable SVG. It throws
    ''' InvalidOperationException when the surface, its HTML or a complete SVG root is missing, so
    ''' callers never render an empty or partial page.
    ''' </summary>
    Private Function BuildPdfExportSvgOnlyHtml() As String
        If _pageSurface Is Nothing Then
            Throw New InvalidOperationException("The OMR page surface is not available for PDF export.")
        End If

        Dim sourceHtml = _pageSurface.BuildHtmlDocument()
        If String.IsNullOrWhiteSpace(sourceHtml) Then
            Throw New InvalidOperationException("The OMR page did not produce SVG content for PDF export.")
        End If

        ' The search is case-insensitive but literal. The root is found only if its tag starts
        ' exactly with id="omrSvg" as the first attribute.
        Dim svgStart = sourceHtml.IndexOf("<svg id=""omrSvg""", StringComparison.OrdinalIgnoreCase)
        If svgStart < 0 Then
            Throw New InvalidOperationException("The printable OMR SVG root was not found.")
        End If

        ' Takes the first closing tag after the root's start, searching from svgStart so earlier
        ' SVG elements in the page are ignored.
        Dim svgEnd = sourceHtml.IndexOf("</svg>", svgStart, StringComparison.OrdinalIgnoreCase)
        If svgEnd < 0 Then
            Throw New InvalidOperationException("The printable OMR SVG root is incomplete.")
        End If

        ' The end index is moved past "</svg>" so the Substring length includes the closing tag.
        ' For example, a start of 100 with the tag found at 900 yields 806 characters.
        svgEnd = svgEnd + "</svg>".Length
        Dim svgOnlyHtml = sourceHtml.Substring(svgStart, svgEnd - svgStart)

        Dim builder As New System.Text.StringBuilder(svgOnlyHtml.Length + 4096)
        builder.AppendLine("<!DOCTYPE html>")
        builder.AppendLine("<html lang=""en"">")
        builder.AppendLine("<head>")
        builder.AppendLine("<meta charset=""utf-8"">")
        builder.AppendLine("<meta name=""viewport"" content=""width=device-width,initial-scale=1"">")
        builder.AppendLine("<style>")
        ' Zero page margin and fixed 210 × 297 mm sizes make the SVG fill exactly one A4 sheet.
        ' !important overrides any styles carried inside the SVG.
        builder.AppendLine("@page{size:A4 portrait;margin:0;}")
        builder.AppendLine("html,body{width:210mm!important;height:297mm!important;min-width:210mm!important;min-height:297mm!important;margin:0!important;padding:0!important;overflow:hidden!important;background:transparent!important;}")
        builder.AppendLine("body{display:block!important;}")
        builder.AppendLine("svg#omrSvg{display:block!important;width:210mm!important;height:297mm!important;margin:0!important;padding:0!important;background:transparent!important;}")
        ' Hides screen-only helpers, the design-time page background and shapes whose object id
        ' starts with "bubblehighlight_", so these visuals do not appear in printed output.
        builder.AppendLine(".screen-only,.design-only-page-background,[data-runtime-object=""shape""][data-object-id^=""bubblehighlight_""]{display:none!important;}")
        builder.AppendLine("</style>")
        builder.AppendLine("</head>")
        builder.AppendLine("<body>")
        builder.AppendLine(svgOnlyHtml)
        builder.AppendLine("</body>")
        builder.AppendLine("</html>")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Public entry point for a full refresh. It delegates to RequestDocumentReload rather than
    ''' patching the current page in place.
    ''' </summary>
    Public Sub RefreshPageLayout()
        RequestDocumentReload()
    End Sub

    ''' <summary>
    ''' Runs at final disposal. It sets the disposing and readiness flags first, then detaches every
    ''' handler before disposing each child, so no event reaches a half-disposed control. It does
    ''' not check whether PrepareForFormClosing already ran, so disposal always happens.
    ''' </summary>
    Private Sub UserControlOMRPageDesigner_Disposed(sender As Object, e As EventArgs)
        _isControlDisposing = True
        _isWebViewReady = False
        _runtimeInitializationQueued = False
        RemoveRuntimeLifecycleHooks()

        If _webView IsNot Nothing Then
            ' An ObjectDisposedException means the WebView was already torn down, so it is ignored
            ' and the timer and zoom controls below are still disposed.
            Try
                If _webView.CoreWebView2 IsNot Nothing Then
                    RemoveHandler _webView.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived
                End If
                RemoveHandler _webView.DesignerShortcutPressed, AddressOf WebView_DesignerShortcutPressed
                RemoveHandler _webView.NavigationCompleted, AddressOf WebView_NavigationCompleted
                _webView.Dispose()
            Catch ex As ObjectDisposedException
            End Try
        End If

        If _fitPageResizeTimer IsNot Nothing Then
            RemoveHandler _fitPageResizeTimer.Tick, AddressOf FitPageResizeTimer_Tick
            _fitPageResizeTimer.Stop()
            _fitPageResizeTimer.Dispose()
        End If

        If _zoomSlider IsNot Nothing Then
            RemoveHandler _zoomSlider.ValueChanged, AddressOf OMRZoomSlider_ValueChanged
            RemoveHandler _zoomSlider.MouseWheel, AddressOf OMRZoomControl_MouseWheel
            _zoomSlider.Dispose()
        End If

        If _zoomToolTip IsNot Nothing Then
            _zoomToolTip.Dispose()
        End If

        If _zoomBarPanel IsNot Nothing Then
            RemoveHandler _zoomBarPanel.MouseWheel, AddressOf OMRZoomControl_MouseWheel
            _zoomBarPanel.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Quiets the designer during form closing without disposing anything. It stops the resize
    ''' timer, hides the WebView and detaches its handlers. The Disposed handler later releases the
    ''' objects themselves.
    ''' </summary>
    Friend Sub PrepareForFormClosing()
        If _isControlDisposing Then
            Return
        End If

        ' The guard above makes this method safe to call repeatedly. Clearing
        ' _pendingDocumentReload here, which the Disposed handler does not do, drops any queued
        ' reload.
        _isControlDisposing = True
        _isWebViewReady = False
        _pendingDocumentReload = False
        _runtimeInitializationQueued = False
        RemoveRuntimeLifecycleHooks()

        ' The timer is only stopped, so it can no longer fire during closing. Its handler and the
        ' timer itself are removed in the Disposed handler.
        If _fitPageResizeTimer IsNot Nothing Then
            _fitPageResizeTimer.Stop()
        End If

        If _webView Is Nothing Then
            Return
        End If

        ' Hiding the WebView first keeps the page from showing while the form closes. An
        ' already-disposed WebView is tolerated.
        Try
            _webView.Visible = False
            If _webView.CoreWebView2 IsNot Nothing Then
                RemoveHandler _webView.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived
            End If
            RemoveHandler _webView.DesignerShortcutPressed, AddressOf WebView_DesignerShortcutPressed
            RemoveHandler _webView.NavigationCompleted, AddressOf WebView_NavigationCompleted
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public ReadOnly Property ViewportScenePanModeEnabled As Boolean
        Get
            Return _viewportScenePanModeEnabled
        End Get
    End Property

    Public ReadOnly Property ViewportScrollbarsVisible As Boolean
        Get
            Return _viewportScrollbarsVisible
        End Get
    End Property

End Class
