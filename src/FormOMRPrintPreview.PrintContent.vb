' Switches the print preview between the question paper, the bubble answer sheet or both when the
' print-content combo box changes. Any choice other than the answer sheet alone needs question
' paper HTML. Without it, the user gets a message and the combo is put back to index 1. Otherwise
' the mode is stored and the controls are updated. Once the preview is ready, the document is
' reloaded, then geometry, page fit, buttons, student summary and printer status are refreshed in
' that order.
Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits Form

    ''' <summary>
    ''' BubbleAnswerSheetOnly is the only mode the handler lets through when the question paper HTML
    ''' is empty.
    ''' </summary>
    Private Enum PrintContentMode
        QuestionPaperOnly = 0
        BubbleAnswerSheetOnly = 1
        CompleteExam = 2
    End Enum

    Private Async Sub ComboBoxPrintContent_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Set while this code changes SelectedIndex itself, so the forced reset does not re-run
        ' the check or reload the preview.
        If _updatingPrintContentUi Then
            Return
        End If

        Dim selectedMode = GetSelectedPrintContentMode()
        If selectedMode <> PrintContentMode.BubbleAnswerSheetOnly AndAlso String.IsNullOrWhiteSpace(_questionPaperHtml) Then
            MessageBox.Show(Me,
                            PrintText("PrintContentUnavailable",
                                      "The question paper is not available yet. Open the Question Paper designer and try again."),
                            PrintText("PrintContentTitle", "Print content"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            ' The Finally clears the flag even if setting the index throws; otherwise every later
            ' user selection would be ignored.
            _updatingPrintContentUi = True
            Try
                ComboBoxPrintContent.SelectedIndex = 1
            Finally
                _updatingPrintContentUi = False
            End Try
            Return
        End If

        _printContentMode = selectedMode
        ApplyPrintContentUi()
        ' The mode and controls update even before the preview exists; only the reload waits.
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then
            Return
        End If

        Try
            Await NavigatePrintDocumentAsync(GetCurrentPreviewHtml())
            _displayingBatchDocument = False
            Await ApplySelectedPrintGeometryAsync()
            Await FitPageAsync()
            UpdatePrintButtonState()
            UpdateStudentSelectionSummary()
            UpdatePrinterStatus()
        Catch ex As Exception
            LabelStatus.Text = PrintText("PreviewFailed", "Print-content preview failed: ") & ex.Message
            MessageBox.Show(Me,
                            PrintText("PreviewFailedMessage",
                                      "The selected print content could not be previewed:") & Environment.NewLine & Environment.NewLine & ex.Message,
                            PrintText("PrintContentTitle", "Print content"),
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

End Class
