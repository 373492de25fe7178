' These two click handlers send the WebView2 preview to a printer. The Advanced button opens the
' Windows system print dialog, and the Print button prints directly with settings from
' CreateDirectPrintSettings to the printer chosen in ComboBoxPrinter. Both run the same gates in
' order: preview readiness, the grading-session source and student-name QR confirmations, then a
' license monitor that records the operation and may block it. When more than one student is
' selected outside question-paper mode, each swaps in a batch document from BuildBatchPrintHtml
' and sets _displayingBatchDocument. Only direct printing guards against reentry with _isPrinting
' and restores the shown page, geometry and zoom afterwards.
Imports Microsoft.Web.WebView2.Core
Imports System.Globalization

Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

    ''' <summary>
    ''' Printing itself happens inside the system dialog, so this handler leaves the batch document,
    ''' 100% zoom and applied geometry in place when it returns. It also has no _isPrinting guard.
    ''' </summary>
    Private Async Sub ButtonAdvancedPrint_Click(sender As Object, e As EventArgs)
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then
            Return
        End If

        ' If either confirmation returns False, the print stops before the license monitor is
        ' consulted.
        If Not ConfirmGradingSessionSourcesBeforePrint() Then
            Return
        End If

        If Not ConfirmStudentNameQrBeforePrint() Then
            Return
        End If

        ' Observe is always called before TryBlockOperation, with the same operation kind and the
        ' tag "Print.AdvancedSystemDialog". When the operation is blocked, only the notice is
        ' shown.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.AdvancedSystemDialog")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.AdvancedSystemDialog") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If

        Try
            ' An empty selection is reported only when students could have matched. For example,
            ' 12 active students filtered down to 0 shows this message, but 0 active students
            ' falls through and prints the page already shown.
            If _printHtmlFactory IsNot Nothing AndAlso _studentDatabaseAvailable AndAlso _activeStudents.Count > 0 AndAlso _printStudents.Count = 0 Then
                MessageBox.Show(Me, PrintText("NoStudentsMatch", "No students match the current print selection."), PrintText("TitleAdvancedPrint", "Advanced Print"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' A batch document is built only for more than one student outside question-paper mode.
            ' A single student prints the page already shown.
            If _printContentMode <> PrintContentMode.QuestionPaperOnly AndAlso _printHtmlFactory IsNot Nothing AndAlso _printStudents.Count > 1 Then
                LabelStatus.Text = FormatPrintText("StatusPreparing", "Preparing {0} {1}...", _printStudents.Count.ToString(CultureInfo.InvariantCulture), GetPrintUnitLabel(_printStudents.Count))
                Await NavigatePrintDocumentAsync(BuildBatchPrintHtml(_printStudents))
                _displayingBatchDocument = True
            End If

            ' Zoom is reset to 100% before the geometry is applied, so the dialog receives
            ' unscaled CSS pixels, as on the direct path.
            WebViewPrintPreview.ZoomFactor = 1.0R
            UpdateZoomLabel()
            Await ApplySelectedPrintGeometryAsync()
            ' Only geometry index 0 in grading-session mode gets the exact placement check. A null
            ' or invalid placement throws, so the catch reports it and the dialog never opens.
            If IsGradingSessionPrintMode AndAlso ComboBoxGeometryMode.SelectedIndex = 0 Then
                Dim placement = Await CalculateExactPrinterSafePlacementAsync()
                If placement Is Nothing OrElse Not placement.IsValid Then
                    Throw New InvalidOperationException("Session printing was cancelled: one model sheet cannot fit its marks within the printer safe area. " & If(placement Is Nothing, String.Empty, placement.FailureReason))
                End If
            End If
            WebViewPrintPreview.CoreWebView2.ShowPrintUI(CoreWebView2PrintDialogKind.System)
            LabelStatus.Text = PrintText("StatusWindowsOptionsOpened", "Windows printer options opened. Select A4 and the printer's highest-quality driver mode before printing.")
        Catch ex As Exception
            ' Failures from navigation, geometry or placement all land here. A batch document that
            ' was already navigated stays displayed.
            MessageBox.Show(Me, OMRMessageBoxText.F("M078", "Windows printer options could not be opened:\n\n{0}", ex.Message), PrintText("TitleAdvancedPrint", "Advanced Print"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' OrElse short-circuits, so the confirmation prompts are skipped while a print is running or
    ''' the preview is not ready.
    ''' </summary>
    Private Async Sub ButtonPrint_Click(sender As Object, e As EventArgs)
        If _isPrinting OrElse Not _previewReady OrElse Not ConfirmGradingSessionSourcesBeforePrint() OrElse Not ConfirmStudentNameQrBeforePrint() Then
            Return
        End If

        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.Direct")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Print.Direct") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If

        If ComboBoxPrinter.SelectedItem Is Nothing Then
            MessageBox.Show(Me, PrintText("SelectPrinter", "Select a printer before printing."), PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If _printHtmlFactory IsNot Nothing AndAlso _studentDatabaseAvailable AndAlso _activeStudents.Count > 0 AndAlso _printStudents.Count = 0 Then
            MessageBox.Show(Me, PrintText("NoStudentsMatch", "No students match the current print selection."), PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Other modes check the safe area here, before the UI is locked. Grading sessions check
        ' per model later, once the batch document is loaded.
        ' Guard against reentrant clicks while an async operation is in flight.
        _isPrinting = True
        ' The flag is set before the first Await, so a click that arrives during validation
        ' returns at the top. A failed check clears the flag and returns before the UI is locked.
        If Not IsGradingSessionPrintMode AndAlso Not Await ValidateExactPrinterSafeBeforePrintAsync() Then
            _isPrinting = False
            Return
        End If

        ' From here on, SetPrintUiEnabled(True) at the end is the only unlock. That is why the Try
        ' below catches every exception and the restore block swallows its own errors.
        SetPrintUiEnabled(False)

        ' The user's zoom is captured before it is forced to 100%, so it can be restored
        ' afterwards. The unit count is taken before the batch swap and is reused in every status
        ' message.
        Dim previousPreviewZoom As Double = WebViewPrintPreview.ZoomFactor
        Dim modifiedDocumentDisplayed As Boolean = False
        Dim printUnitCount As Integer = GetCurrentPrintUnitCount()

        Try
            If _printContentMode <> PrintContentMode.QuestionPaperOnly AndAlso _printHtmlFactory IsNot Nothing AndAlso _printStudents.Count > 1 Then
                LabelStatus.Text = FormatPrintText("StatusPreparing", "Preparing {0} {1}...", _printStudents.Count.ToString(CultureInfo.InvariantCulture), GetPrintUnitLabel(_printStudents.Count))
                Await NavigatePrintDocumentAsync(BuildBatchPrintHtml(_printStudents))
                _displayingBatchDocument = True
                modifiedDocumentDisplayed = True
            End If

            ' Grading sessions check placement here, after the batch document is loaded, so the
            ' check runs on the pages that will actually print. Failure throws into the generic
            ' catch.
            If IsGradingSessionPrintMode AndAlso ComboBoxGeometryMode.SelectedIndex = 0 Then
                Dim placement = Await CalculateExactPrinterSafePlacementAsync()
                If placement Is Nothing OrElse Not placement.IsValid Then
                    Throw New InvalidOperationException("Unable to print the grading session: registration marks for one model are outside the selected printer safe area. " & If(placement Is Nothing, String.Empty, placement.FailureReason))
                End If
            End If

            ' Browser/WebView zoom is neither page scale nor printer-driver scale.
            ' Exact 100% browser rendering keeps CSS pixels identical on the
            ' screen preview and PDF path while the printer remains authoritative
            ' for mapping those CSS pixels to physical A4 points in its driver.
            WebViewPrintPreview.ZoomFactor = 1.0R
            ' Origin compensation is applied at 100% zoom, and the 50 ms delay gives the WebView a
            ' moment before PrintAsync starts.
            Await ApplyDirectPrintOriginCompensationAsync()
            Await Task.Delay(50)

            Dim selectedPrinterName As String = ComboBoxPrinter.SelectedItem.ToString()
            LabelStatus.Text = FormatPrintText("StatusPrinting", "Printing {0} {1} to {2}...", printUnitCount.ToString(CultureInfo.InvariantCulture), GetPrintUnitLabel(printUnitCount), selectedPrinterName)

            Dim printSettings As CoreWebView2PrintSettings = CreateDirectPrintSettings()
            ' Printer problems come back as a status rather than an exception. Succeeded and
            ' PrinterUnavailable get their own messages, and every other status is reported as a
            ' generic printer error.
            Dim status As CoreWebView2PrintStatus = Await WebViewPrintPreview.CoreWebView2.PrintAsync(printSettings)

            Select Case status
                Case CoreWebView2PrintStatus.Succeeded
                    LabelStatus.Text = FormatPrintText("StatusPrinted", "{0} {1} printed successfully on {2}.", printUnitCount.ToString(CultureInfo.InvariantCulture), GetPrintUnitLabel(printUnitCount), selectedPrinterName)
                    MessageBox.Show(Me, BuildPrintSuccessMessage(printUnitCount, selectedPrinterName), PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case CoreWebView2PrintStatus.PrinterUnavailable
                    LabelStatus.Text = "The selected printer is unavailable: " & selectedPrinterName
                    MessageBox.Show(Me, PrintText("PrinterUnavailable", "The selected printer is unavailable or offline:") & Environment.NewLine & Environment.NewLine & selectedPrinterName, PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

                Case Else
                    LabelStatus.Text = PrintText("PrinterReturnedError", "The printer returned an error.")
                    MessageBox.Show(Me, PrintText("PrinterPrintFailed", "The printer could not complete the print job."), PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Select
        Catch ex As ArgumentException
            ' ArgumentException is caught before Exception, so this case gets its own advice: it
            ' is treated as the printer rejecting the exact A4 settings, and the user is pointed
            ' to Advanced... for driver-level choices.
            LabelStatus.Text = PrintText("PrinterRejectedSettings", "The selected printer rejected one or more exact A4 settings.")
            MessageBox.Show(Me, PrintText("PrinterRejectedMessage", "The selected printer rejected the exact A4 print settings.") & Environment.NewLine & Environment.NewLine & PrintText("UseAdvancedMessage", "Use Advanced... to select the printer's A4 media and highest-quality driver mode.") & Environment.NewLine & Environment.NewLine & ex.Message, PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch ex As Exception
            LabelStatus.Text = PrintText("PrintingFailed", "Printing failed: ") & ex.Message
            MessageBox.Show(Me, PrintText("PrintJobFailed", "The print job failed:") & Environment.NewLine & Environment.NewLine & ex.Message, PrintText("TitlePrint", "Print"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Restoration runs after success and after failure. The shown page is renavigated only if
        ' a batch document replaced it, and geometry is then reapplied. Every error is swallowed
        ' so the unlock below is still reached.
        If Not WebViewPrintPreview.IsDisposed Then
            Try
                If modifiedDocumentDisplayed Then
                    Await NavigatePrintDocumentAsync(GetCurrentPreviewHtml())
                    _displayingBatchDocument = False
                End If

                Await ApplySelectedPrintGeometryAsync()
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            Catch
            End Try

            ' The control is checked again because the awaits above can run while the form is
            ' being disposed.
            If Not WebViewPrintPreview.IsDisposed Then
                WebViewPrintPreview.ZoomFactor = previousPreviewZoom
                UpdateZoomLabel()
            End If
        End If

        ' The reentrancy flag and the UI lock are released last, together, on every path that got
        ' past validation.
        _isPrinting = False
        SetPrintUiEnabled(True)
    End Sub

End Class
