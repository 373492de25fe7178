' Works out where the printed OMR page must sit so that all four registration marks fall inside
' the selected printer's hard margins at 100% scale. The marks' bounding box is read from the
' rendered SVG through script run in WebView2. It is combined with the printer's hard margins from
' TryGetSelectedPrinterGeometry to give an allowed offset range, and a chosen offset can be
' applied to every page SVG as a CSS transform. The auto-fix button repairs the marks through the
' _autoRepairMarks delegate, rebuilds the HTML from _freshPrintHtml and refreshes the preview. It
' then recomputes placement to report whether the marks now fit.
Imports System.Drawing.Printing
Imports System.Text.Json
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core

Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

    ''' <summary>
    ''' Returns the union box of the registration marks in SVG user units, which callers treat as
    ''' millimetres. Returns Nothing when the preview is not ready or no usable box is found.
    ''' </summary>
    Private Async Function GetRegistrationMarkBoundsAsync() As Task(Of RegistrationMarkBoundsInfo)
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then Return Nothing

        Dim script As String
        ' In batch grading, the number of page SVGs must equal _printStudents.Count and each page
        ' must hold exactly four marks with valid boxes. Any mismatch nulls the whole result; for
        ' example, 30 students but 29 SVGs gives null. The reported count is then a fixed 4.
        If IsGradingSessionPrintMode AndAlso _displayingBatchDocument Then
            Dim expectedMarkCount As String = _printStudents.Count.ToString(Globalization.CultureInfo.InvariantCulture)
            script = "(() => {const svgs=Array.from(document.querySelectorAll('.omr-page svg'));if(svgs.length!==" & expectedMarkCount & "){return null;}let minL=Infinity,minT=Infinity,maxR=-Infinity,maxB=-Infinity;" &
                     "for(const svg of svgs){const marks=Array.from(svg.querySelectorAll('g[data-runtime-object=registration-mark]'));if(marks.length!==4){return null;}for(const m of marks){let b=null;try{b=m.getBBox();}catch(e){return null;}" &
                     "if(!b||!Number.isFinite(b.x)||!Number.isFinite(b.y)||!Number.isFinite(b.width)||!Number.isFinite(b.height)||b.width<=0||b.height<=0){return null;}" &
                     "minL=Math.min(minL,b.x);minT=Math.min(minT,b.y);maxR=Math.max(maxR,b.x+b.width);maxB=Math.max(maxB,b.y+b.height);}}return [4,minL,minT,maxR,maxB];})()"
        Else
            ' For a single page, only the first page SVG is read. Marks whose getBBox throws, or
            ' whose size is zero or non-finite, are skipped, so the count is the number of usable
            ' marks and the caller can reject any count other than four.
            script = "(() => {const svg=document.querySelector('.omr-page svg');if(!svg){return null;}const marks=Array.from(svg.querySelectorAll('g[data-runtime-object=registration-mark]'));if(marks.length===0){return null;}" &
                     "let minL=Infinity,minT=Infinity,maxR=-Infinity,maxB=-Infinity,count=0;for(const m of marks){let b=null;try{b=m.getBBox();}catch(e){b=null;}" &
                     "if(!b||!Number.isFinite(b.x)||!Number.isFinite(b.y)||!Number.isFinite(b.width)||!Number.isFinite(b.height)||b.width<=0||b.height<=0){continue;}minL=Math.min(minL,b.x);minT=Math.min(minT,b.y);maxR=Math.max(maxR,b.x+b.width);maxB=Math.max(maxB,b.y+b.height);count++;}if(count===0){return null;}return [count,minL,minT,maxR,maxB];})()"
        End If

        ' The script result arrives as JSON text, so a script null comes back as the text "null".
        Dim json As String = Await WebViewPrintPreview.CoreWebView2.ExecuteScriptAsync(script)
        If String.IsNullOrWhiteSpace(json) OrElse String.Equals(json, "null", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ' A parse error, or an element that GetInt32 or GetDouble cannot read, is caught and gives
        ' Nothing instead of an exception.
        Try
            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = doc.RootElement
                If root.ValueKind <> JsonValueKind.Array OrElse root.GetArrayLength() < 5 Then
                    Return Nothing
                End If
                Return New RegistrationMarkBoundsInfo With {
                    .MarkCount = root(0).GetInt32(),
                    .MinimumLeftMm = root(1).GetDouble(),
                    .MinimumTopMm = root(2).GetDouble(),
                    .MaximumRightMm = root(3).GetDouble(),
                    .MaximumBottomMm = root(4).GetDouble()
                }
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Always returns an object. IsValid is set only when both axes fit; every earlier exit fills
    ''' FailureReason instead.
    ''' </summary>
    Private Async Function CalculateExactPrinterSafePlacementAsync() As Task(Of ExactPrinterSafePlacementInfo)
        Dim result As New ExactPrinterSafePlacementInfo()
        Dim printerGeometry As PrinterGeometryInfo = Nothing
        Dim geometryMessage As String = String.Empty

        If Not TryGetSelectedPrinterGeometry(printerGeometry, geometryMessage) Then
            result.FailureReason = If(String.IsNullOrWhiteSpace(geometryMessage),
                                      "The selected printer's hard margins could not be read.",
                                      geometryMessage)
            Return result
        End If

        Dim markBounds As RegistrationMarkBoundsInfo = Await GetRegistrationMarkBoundsAsync()
        If markBounds Is Nothing OrElse markBounds.MarkCount <> 4 Then
            result.FailureReason = "Exactly four persistent Registration Marks are required in the printable SVG."
            Return result
        End If

        ' The hard margins are copied before the fit check, so they are present in the result even
        ' when placement fails.
        result.MarkCount = markBounds.MarkCount
        result.LeftHardMarginInches = printerGeometry.LeftHardMarginInches
        result.RightHardMarginInches = printerGeometry.RightHardMarginInches
        result.TopHardMarginInches = printerGeometry.TopHardMarginInches
        result.BottomHardMarginInches = printerGeometry.BottomHardMarginInches

        ' Extra clearance added inside each hard margin, on top of the mark box.
        Dim halfMarkInches As Double = 0.005905511811023622
        Dim markLeftInches As Double = markBounds.MinimumLeftMm / MillimetersPerInch
        Dim markTopInches As Double = markBounds.MinimumTopMm / MillimetersPerInch
        Dim markRightInches As Double = markBounds.MaximumRightMm / MillimetersPerInch
        Dim markBottomInches As Double = markBounds.MaximumBottomMm / MillimetersPerInch

        ' Shifting the page by an offset moves every mark edge by the same amount. The left edge
        ' must stay at or beyond the left margin plus clearance, and the right edge at or within
        ' the A4 width minus the right margin and clearance. Example: a left margin of 0.25 in and
        ' a mark edge at 5 mm (0.19685 in) give a minimum X offset of about 0.065 in, so the
        ' content must move right.
        Dim minimumOffsetX As Double = printerGeometry.LeftHardMarginInches + halfMarkInches - markLeftInches
        Dim maximumOffsetX As Double = A4WidthInches - printerGeometry.RightHardMarginInches - halfMarkInches - markRightInches
        Dim minimumOffsetY As Double = printerGeometry.TopHardMarginInches + halfMarkInches - markTopInches
        Dim maximumOffsetY As Double = A4HeightInches - printerGeometry.BottomHardMarginInches - halfMarkInches - markBottomInches

        ' The marks fit on an axis only when its allowed range is non-empty.
        result.CanFitHorizontally = minimumOffsetX <= maximumOffsetX
        result.CanFitVertically = minimumOffsetY <= maximumOffsetY
        If Not result.CanFitHorizontally OrElse Not result.CanFitVertically Then
            result.FailureReason = "The four Registration Marks cannot all fit inside this printer's printable A4 area at exact 100% scale."
            Return result
        End If

        ' Picks the offset nearest zero inside the range, so content moves only when it must. For
        ' example, the range [-0.1, 0.2] gives 0, [0.065, 0.3] gives 0.065, and [-0.4, -0.2] gives
        ' -0.2. The earlier fit check guarantees that the minimum is not above the maximum.
        Dim previewOffsetXInches As Double = Math.Max(minimumOffsetX, Math.Min(0.0, maximumOffsetX))
        Dim previewOffsetYInches As Double = Math.Max(minimumOffsetY, Math.Min(0.0, maximumOffsetY))
        result.PreviewOffsetXInches = previewOffsetXInches
        result.PreviewOffsetYInches = previewOffsetYInches
        ' The direct offsets subtract the left and top hard margins, which measures the same
        ' position from the corner of the printable area instead of the paper edge.
        result.DirectOffsetXInches = previewOffsetXInches - printerGeometry.LeftHardMarginInches
        result.DirectOffsetYInches = previewOffsetYInches - printerGeometry.TopHardMarginInches
        result.IsValid = True
        Return result
    End Function

    ''' <summary>
    ''' Values are formatted with the invariant culture so the CSS always uses a period as the
    ''' decimal separator. The origin is set to 0 0 so scaling grows from the top-left corner. The
    ''' script's true or false result is ignored, and with no page SVGs nothing changes.
    ''' </summary>
    Private Async Function ApplySvgPrintTransformAsync(scaleFactor As Double, offsetXInches As Double, offsetYInches As Double) As Task
        Dim scaleText As String = scaleFactor.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        Dim offsetXText As String = offsetXInches.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        Dim offsetYText As String = offsetYInches.ToString("0.000000", Globalization.CultureInfo.InvariantCulture)
        Dim script As String = "(() => {const svgs=Array.from(document.querySelectorAll('.omr-page svg'));if(svgs.length===0){return false;}" &
            "for(const svg of svgs){svg.style.transformOrigin='0 0';svg.style.transform='translate(" & offsetXText & "in," & offsetYText & "in) scale(" & scaleText & ")';}return true;})()"
        Await WebViewPrintPreview.CoreWebView2.ExecuteScriptAsync(script)
    End Function

    Private Async Sub ButtonAutoRepairMarks_Click(sender As Object, e As EventArgs)
        ' Repair is blocked while printing, before the preview is ready, in grading sessions, and
        ' when only the question paper is shown.
        If _isPrinting OrElse Not _previewReady OrElse IsGradingSessionPrintMode OrElse _printContentMode = PrintContentMode.QuestionPaperOnly Then Return
        ' The repair rewrites the saved mark positions, so the user must confirm before anything
        ' changes.
        If MessageBox.Show(Me, OMRMessageBoxText.T("M068", "Add missing corner markers and automatically position all four within the selected printer's printable A4 area?\nTheir saved positions will be updated; page scale stays at 100%."), OMRMessageBoxText.T("M069", "Auto-fix OMR Registration Marks"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' A failed repair has either shown its own warning or returns without a message.
        If Not Await TryRepairPrinterSafeMarksAsync() Then Return

        ' Placement is recomputed on the refreshed preview to confirm that the repaired marks
        ' really fit. If not, the computed FailureReason is shown.
        Dim exactPlacement As ExactPrinterSafePlacementInfo = Await CalculateExactPrinterSafePlacementAsync()
        If exactPlacement IsNot Nothing AndAlso exactPlacement.IsValid Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M070", "The four Registration Marks were aligned successfully. Save the design to keep the new positions."), OMRMessageBoxText.T("M071", "Auto-fix OMR"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show(Me, If(exactPlacement Is Nothing, OMRMessageBoxText.T("M148", "The print geometry could not be confirmed."), exactPlacement.FailureReason), OMRMessageBoxText.T("M072", "OMR print safety"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Returns False without any message in grading mode or when either delegate is absent.
    ''' </summary>
    Private Async Function TryRepairPrinterSafeMarksAsync() As Task(Of Boolean)
        If IsGradingSessionPrintMode OrElse
           _autoRepairMarks Is Nothing OrElse
           _freshPrintHtml Is Nothing Then Return False

        Dim printerGeometry As PrinterGeometryInfo = Nothing
        Dim geometryMessage As String = String.Empty
        If Not TryGetSelectedPrinterGeometry(printerGeometry, geometryMessage) Then
            MessageBox.Show(Me, geometryMessage, OMRMessageBoxText.T("M073", "Printer margins"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Try
            ' The delegate receives the margins in millimetres, in the order left, top, right,
            ' bottom. A False from the delegate stops the repair before the HTML is rebuilt.
            If Not _autoRepairMarks(printerGeometry.LeftHardMarginInches * MillimetersPerInch,
                                    printerGeometry.TopHardMarginInches * MillimetersPerInch,
                                    printerGeometry.RightHardMarginInches * MillimetersPerInch,
                                    printerGeometry.BottomHardMarginInches * MillimetersPerInch) Then Return False
            ' The HTML is rebuilt and the preview refreshed so that the next bounds read sees the
            ' new mark positions.
            _printHtml = _freshPrintHtml()
            Await RefreshCurrentStudentPreviewAsync()
            Return True
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, OMRMessageBoxText.T("M074", "Registration Mark auto-fix"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

End Class
