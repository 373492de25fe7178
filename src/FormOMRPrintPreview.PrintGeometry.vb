' Decides how the OMR sheet is scaled and offset for preview and for printing, checks that exact
' 100% placement fits the printer before a print goes ahead, and fits the preview zoom to the
' window. The geometry combo index chooses the mode, and each applying method ends in
' ApplySvgPrintTransformAsync with a scale and X/Y offsets in inches. The validation method is
' meant to run before printing, so that the direct-print method finds a valid exact placement.
' Question-paper-only content skips validation and both transforms.
Imports System.Globalization

Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

    ''' <summary>
    ''' Returns True when printing may proceed. Only the exact 100% geometry mode is checked, and
    ''' the question paper alone is exempt.
    ''' </summary>
    Private Async Function ValidateExactPrinterSafeBeforePrintAsync() As Task(Of Boolean)
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then Return True
        ' Any mode other than exact 100% is let through without a placement check.
        If ComboBoxGeometryMode.SelectedIndex <> 0 Then Return True

        Dim placement As ExactPrinterSafePlacementInfo = Await CalculateExactPrinterSafePlacementAsync()
        If placement IsNot Nothing AndAlso placement.IsValid Then
            Return True
        End If

        ' Automatic repair is offered only outside grading-session mode, and only when repair
        ' marks and fresh print HTML are present; otherwise the code falls straight through to the
        ' blocking warning.
        If Not IsGradingSessionPrintMode AndAlso _autoRepairMarks IsNot Nothing AndAlso _freshPrintHtml IsNot Nothing Then
            Dim answer As DialogResult = MessageBox.Show(
                Me,
                OMRMessageBoxText.T("M075", "The Registration Marks are missing or outside the printer's safe A4 area at OMR 100%.\nAdd/reposition the four persistent markers automatically?\nNo printing occurs unless validation succeeds."),
                OMRMessageBoxText.T("M076", "OMR Exact 100%"),
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question)

            If answer = DialogResult.Yes Then
                Dim repaired As Boolean = Await TryRepairPrinterSafeMarksAsync()
                If repaired Then
                    ' The placement is calculated again because the repair moves the marks, and
                    ' printing is allowed only if that new result is valid.
                    placement = Await CalculateExactPrinterSafePlacementAsync()
                    If placement IsNot Nothing AndAlso placement.IsValid Then
                        Return True
                    End If
                End If
            End If
        End If

        ' The reason comes from whichever placement was calculated last, which is the post-repair
        ' one if a repair ran, and generic text is used when that placement is null or gives no
        ' reason.
        Dim reason As String = If(placement Is Nothing OrElse String.IsNullOrWhiteSpace(placement.FailureReason),
                                  "The exact 100% printer-safe placement could not be calculated.",
                                  placement.FailureReason)
        MessageBox.Show(
            Me,
            OMRMessageBoxText.F("M077", "{0}\n\nPrinting was cancelled because OMR scale must remain exactly 100%.\nMove the Registration Marks farther inside the A4 page, use a printer with smaller hard margins, or deliberately choose another Geometry mode.", reason),
            OMRMessageBoxText.T("M076", "OMR Exact 100%"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning)
        LabelStatus.Text = "OMR Exact 100% blocked: " & reason
        Return False
    End Function

    Private Async Function ApplySelectedPrintGeometryAsync() As Task
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then Exit Function
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then Exit Function

        ' Index 0 is exact 100%, index 1 is printer-safe fit, and any other index draws at scale 1
        ' with no offset.
        Select Case ComboBoxGeometryMode.SelectedIndex
            Case 1 ' Printer-Safe Fit uses the saved printer's selected paper size and real parameters.
                Dim geometry As PrinterGeometryInfo = Nothing
                Dim selectedMessage As String = String.Empty
                If Not TryGetSelectedPrinterGeometry(geometry, selectedMessage) Then
                    ' When the selected printer's geometry can't be read, a fallback safe geometry
                    ' still supplies a scale and offsets.
                    geometry = CreateFallbackSafeGeometry()
                End If
                Await ApplySvgPrintTransformAsync(geometry.ScaleFactor, geometry.OffsetXInches, geometry.OffsetYInches)
            Case 0 ' True 100% keeps the exact printer-safe offset.
                Dim placement As ExactPrinterSafePlacementInfo = Await CalculateExactPrinterSafePlacementAsync()
                If placement IsNot Nothing AndAlso placement.IsValid Then
                    Await ApplySvgPrintTransformAsync(1.0, placement.PreviewOffsetXInches, placement.PreviewOffsetYInches)
                Else
                    ' An invalid placement is not blocked in the preview; it is drawn unshifted,
                    ' and blocking is left to the pre-print validation.
                    Await ApplySvgPrintTransformAsync(1.0, 0.0, 0.0)
                End If
            Case Else
                Await ApplySvgPrintTransformAsync(1.0, 0.0, 0.0)
        End Select
    End Function

    Private Async Function ApplyDirectPrintOriginCompensationAsync() As Task
        If _printContentMode = PrintContentMode.QuestionPaperOnly Then Exit Function
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then Exit Function

        Select Case ComboBoxGeometryMode.SelectedIndex
            Case 2
                Await ApplySvgPrintTransformAsync(1.0, 0.0, 0.0)
            Case 0 ' True 100% uses the direct-print-origin-compensated placement.
                Dim placement As ExactPrinterSafePlacementInfo = Await CalculateExactPrinterSafePlacementAsync()
                If placement Is Nothing OrElse Not placement.IsValid Then
                    ' Unlike the preview path, this throws, so the caller must handle the
                    ' exception; a placement that passed validation should not reach here.
                    Throw New InvalidOperationException(If(placement Is Nothing OrElse String.IsNullOrWhiteSpace(placement.FailureReason),
                                                           "The exact 100% printer-safe placement could not be calculated.",
                                                           placement.FailureReason))
                End If
                Await ApplySvgPrintTransformAsync(1.0, placement.DirectOffsetXInches, placement.DirectOffsetYInches)
            Case Else
                Dim geometry As PrinterGeometryInfo = Nothing
                Dim selectedMessage As String = String.Empty
                If Not TryGetSelectedPrinterGeometry(geometry, selectedMessage) Then
                    geometry = CreateFallbackSafeGeometry()
                End If
                Dim scale As Double = geometry.ScaleFactor
                ' The scaled page is centred, so each side gets half of the space it gives up;
                ' scale 0.9 leaves (W − 0.9W)/2 = 0.05W per side.
                Dim compensatedLeftMarginInches As Double = (A4WidthInches - (A4WidthInches * scale)) / 2.0
                Dim compensatedTopMarginInches As Double = (A4HeightInches - (A4HeightInches * scale)) / 2.0
                ' The printer's hard margin is subtracted from the centring margin; a margin of
                ' 0.4 with a 0.25 hard margin gives 0.15, and a 0.5 hard margin clamps to 0.
                Dim directOffsetX As Double = Math.Max(0, compensatedLeftMarginInches - geometry.LeftHardMarginInches)
                Dim directOffsetY As Double = Math.Max(0, compensatedTopMarginInches - geometry.TopHardMarginInches)
                Await ApplySvgPrintTransformAsync(scale, directOffsetX, directOffsetY)
        End Select
    End Function

    Private Async Function FitPageAsync() As Task
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then Return
        Try
            ' Smart Scale is no longer automatic.
            ' The preview is reset to 100% before being fitted.
            WebViewPrintPreview.ZoomFactor = 1.0
            Await Task.Delay(25)
            ' The script leaves 64px of padding, takes the smaller of the width and height ratios,
            ' and clamps the result to 0.1–2, returning 1 when no page exists; a window 864px wide
            ' with a 1600px page gives 0.5.
            Dim fitScript As String = "(() => {const page=document.querySelector('.omr-page,.question-page');if(!page){return 1;}const r=page.getBoundingClientRect();const sx=Math.max(.1,(window.innerWidth-64)/Math.max(1,r.width));const sy=Math.max(.1,(window.innerHeight-64)/Math.max(1,r.height));return Math.max(.1,Math.min(2,Math.min(sx,sy)));})()"
            Dim text As String = Await WebViewPrintPreview.CoreWebView2.ExecuteScriptAsync(fitScript)
            Dim numeric As Double = 1.0
            ' The script result comes back as JSON text and is parsed with invariant culture; if
            ' parsing fails, the zoom stays at 1.0.
            If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, numeric) Then
                WebViewPrintPreview.ZoomFactor = Math.Max(0.1, Math.Min(2.0, numeric))
            End If
            UpdateZoomLabel()
        Catch ex As Exception
            ' Errors go to the status label, because the Async Sub click handler has no caller
            ' that could catch them.
            LabelStatus.Text = "Preview fit failed: " & ex.Message
        End Try
    End Function

    Private Async Sub ButtonFit_Click(sender As Object, e As EventArgs)
        Await FitPageAsync()
    End Sub

End Class
