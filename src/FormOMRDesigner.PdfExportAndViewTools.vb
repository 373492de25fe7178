' Handles the designer form's PDF export from the sidebar, its template thumbnail refresh and
' switching between pointer tools. The export click checks that the designer and its renderer are
' available, asks for a target path, then awaits ExportCurrentOmrPageToPdfAsync. That method holds
' the RuntimePdfExportIsRunning flag and a disabled command for the whole export and restores both
' in Finally. The tool handlers share the mode flags and switch the other active modes off before
' turning their own on. Bubble selection is cleared by setting its flag and button directly and
' then awaiting ApplyOMRBubbleSelectionModeAsync.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices



Partial Public Class FormOMRDesigner
    Inherits Form



    ''' <summary>
    ''' Starts an asynchronous thumbnail refresh without blocking the caller.
    ''' </summary>
    Private Async Function OMRTP_RefreshTemplateThumbnailAsync(templateFilePath As String) As Task
        ' The empty Catch swallows every exception, including ones from the capture calls, so a
        ' caller awaiting this never sees a failure.
        Try
            ' Without a loaded project or a template path, the method returns a completed task and
            ' writes nothing.
            If _currentTemplateProject Is Nothing OrElse String.IsNullOrWhiteSpace(templateFilePath) Then
                Exit Function
            End If

            Dim thumbnailFilePath As String = OMRTP_GetTemplateThumbnailPath(templateFilePath)

            ' Question papers are captured from the question-paper designer, and every other
            ' document type uses the OMR page designer. If the chosen designer is Nothing, no
            ' thumbnail is written and the method ends quietly.
            If _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                Dim questionPaperDesigner As UserControlQuestionPaperDesigner = OMRTP_GetQuestionPaperDesigner()

                If questionPaperDesigner IsNot Nothing Then
                    Await questionPaperDesigner.CaptureTemplateThumbnailPngAsync(thumbnailFilePath)
                End If
            Else

                If UserControlomrPageDesigner1 IsNot Nothing Then
                    Await UserControlomrPageDesigner1.CaptureTemplateThumbnailPngAsync(thumbnailFilePath)
                End If
            End If
        Catch
            ' Thumbnail generation should not interrupt template operations.
        End Try
    End Function


    ''' <summary>
    ''' Handles clicks on the runtime sidebar PDF export button.
    ''' </summary>
    Private Async Sub RuntimePdfExportButton_Click(sender As Object, e As EventArgs)
        ' ExportCurrentOmrPageToPdfAsync sets this flag before its first await and clears it in
        ' Finally. A click during a pending export therefore returns without opening a second
        ' dialog.
        If RuntimePdfExportIsRunning Then
            Exit Sub
        End If

        ' These checks run before the dialog opens, so the user is never asked for a file that
        ' cannot be produced. IsDisposed covers a control that is still referenced after disposal.
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            ShowPdfExportError("The OMR page designer is not available.")
            Exit Sub
        End If

        If UserControlomrPageDesigner1.PageSurface Is Nothing Then
            ShowPdfExportError("The current OMR page is not available.")
            Exit Sub
        End If

        If Not UserControlomrPageDesigner1.IsWebViewReady Then
            ShowPdfExportError("The page renderer is still initializing. Please try again in a moment.")
            Exit Sub
        End If

        ' The await sits inside the Using block, so the dialog is disposed only after the export
        ' finishes.
        Using saveDialog As New SaveFileDialog()
            saveDialog.Title = "Export to PDF"
            saveDialog.Filter = "PDF files (*.pdf)|*.pdf"
            saveDialog.DefaultExt = "pdf"
            saveDialog.AddExtension = True
            saveDialog.OverwritePrompt = True
            saveDialog.RestoreDirectory = True
            saveDialog.FileName = $"{BuildPdfExportDefaultFileName()}.pdf"

            ' The template's folder is used as the starting folder only if it is an existing
            ' directory; otherwise the dialog's own default applies.
            Dim defaultDirectory As String = TryGetCurrentTemplateDirectory()
            If Not String.IsNullOrWhiteSpace(defaultDirectory) AndAlso Directory.Exists(defaultDirectory) Then
                saveDialog.InitialDirectory = defaultDirectory
            End If

            ' Cancelling leaves the export flag, the command and the cursor untouched.
            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Await ExportCurrentOmrPageToPdfAsync(saveDialog.FileName)
        End Using
    End Sub


    ''' <summary>
    ''' Exports the WebView2-rendered A4 page to PDF.
    ''' </summary>
    Private Async Function ExportCurrentOmrPageToPdfAsync(filePath As String) As Task
        ' A blocked operation shows its notice and returns before any export state changes, so
        ' there is nothing to restore.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.ExamPdf")

        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.PrintDocuments, "Export.ExamPdf") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Exit Function
        End If

        Dim previousCursor As Cursor = Nothing
        Dim fullTargetFilePath As String = String.Empty

        ' The flag, the disabled command and the wait cursor stay in place across the whole await
        ' below. Finally puts them back in reverse order.
        RuntimePdfExportIsRunning = True
        SetPdfExportCommandEnabled(False)
        previousCursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor

        Try
            ' A relative path is resolved against the current directory, so the existence check,
            ' the size check and the success message all use the same absolute path. An invalid
            ' path throws into the Catch and is shown as an export error.
            fullTargetFilePath = Path.GetFullPath(filePath)
            Dim targetDirectory As String = Path.GetDirectoryName(fullTargetFilePath)

            ' Missing folders are created first; for a root path GetDirectoryName yields nothing
            ' and this step is skipped.
            If Not String.IsNullOrWhiteSpace(targetDirectory) Then
                Directory.CreateDirectory(targetDirectory)
            End If

            Dim succeeded As Boolean = Await UserControlomrPageDesigner1.PageSurface.ExportPdfAsync(fullTargetFilePath)

            ' A False result and a True result with no file on disk are both turned into an
            ' IOException, so every failure reaches the user through the one Catch.
            If Not succeeded OrElse Not File.Exists(fullTargetFilePath) Then
                Throw New IOException("WebView2 did not create the requested PDF file.")
            End If

            Dim fileInfo As New FileInfo(fullTargetFilePath)
            ' A file that exists but has zero bytes is also treated as a failure. For example, a
            ' 0-byte output raises "The exported PDF file is empty."
            If fileInfo.Length <= 0 Then
                Throw New IOException("The exported PDF file is empty.")
            End If

            MessageBox.Show(
                Me,
                OMRMessageBoxText.F("M045", "A4 PDF exported successfully.\n\n{0}", fullTargetFilePath),
                OMRMessageBoxText.T("M046", "Export to PDF"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            ' Only the exception's message is shown; the file that was written, if any, is left
            ' where it is.
            ShowPdfExportError(ex.Message)
        Finally
            Me.Cursor = previousCursor
            SetPdfExportCommandEnabled(True)
            RuntimePdfExportIsRunning = False
        End Try
    End Function


    ''' <summary>
    ''' Resets the designer to cursor mode, turning off the other pointer modes.
    ''' </summary>
    Private Async Sub OMRCursorButton_Click(sender As Object, e As EventArgs)
        ' Move and resize are switched off without checking their flags, while pan, focus and
        ' bubble selection are changed only if they are on.
        DeactivateRuntimeMeasurementInteractionForExternalTool()

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        ' Bubble selection has no setter here, so the flag and the button state are cleared
        ' directly. The awaited apply call then acts on the cleared flag.
        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False

            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If

            Await ApplyOMRBubbleSelectionModeAsync()
        End If

        ' Cursor mode is enabled last, after the await, so it is the final state whichever mode
        ' was active before.
        SetOMRMoveMode(False)
        SetOMRResizeMode(False)
        SetOMRCursorMode(True)
    End Sub


    ''' <summary>
    ''' Toggles rubber-band multi-selection; turning it on switches the other pointer modes off.
    ''' </summary>
    Private Async Sub OMRObjectMultiSelectButton_Click(sender As Object, e As EventArgs)
        ' A second click toggles multi-select off and falls back to cursor mode instead of leaving
        ' no tool active.
        If _omrObjectMultiSelectModeEnabled Then
            SetOMRObjectMultiSelectMode(False)
            SetOMRCursorMode(True)
            Exit Sub
        End If

        ' Measurement is deactivated only when multi-select is being turned on, unlike the pan and
        ' focus handlers, which deactivate it before their toggle check.
        DeactivateRuntimeMeasurementInteractionForExternalTool()
        SetOMRCursorMode(False)

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrMoveModeEnabled Then
            SetOMRMoveMode(False)
        End If

        If _omrResizeModeEnabled Then
            SetOMRResizeMode(False)
        End If

        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False

            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If

            Await ApplyOMRBubbleSelectionModeAsync()
        End If

        ' Multi-select is enabled only after the bubble-selection apply has completed.
        SetOMRObjectMultiSelectMode(True)
    End Sub


    ''' <summary>
    ''' Starts pointer-style scene panning while leaving document edit modes inactive.
    ''' </summary>
    Private Async Sub OMRPanButton_Click(sender As Object, e As EventArgs)
        DeactivateRuntimeMeasurementInteractionForExternalTool()

        ' Clicking while pan is active turns pan off and returns to cursor mode.
        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
            SetOMRCursorMode(True)
            Exit Sub
        End If

        SetOMRCursorMode(False)

        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
        End If

        If _omrMoveModeEnabled Then
            SetOMRMoveMode(False)
        End If

        If _omrResizeModeEnabled Then
            SetOMRResizeMode(False)
        End If

        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False

            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If

            Await ApplyOMRBubbleSelectionModeAsync()
        End If

        ' Pan is enabled last, once every other mode is off and any bubble-selection change has
        ' been applied.
        SetOMRScenePanMode(True)
    End Sub


    ''' <summary>
    ''' Starts temporary focus mode that suppresses hover highlighting until the first click is consumed.
    ''' </summary>
    Private Async Sub OMRFocusButton_Click(sender As Object, e As EventArgs)
        DeactivateRuntimeMeasurementInteractionForExternalTool()

        ' Clicking while focus is active ends focus mode early and restores cursor mode.
        If _omrFocusModeEnabled Then
            SetOMRFocusMode(False)
            SetOMRCursorMode(True)
            Exit Sub
        End If

        SetOMRCursorMode(False)

        If _omrPanModeEnabled Then
            SetOMRScenePanMode(False)
        End If

        If _omrMoveModeEnabled Then
            SetOMRMoveMode(False)
        End If

        If _omrResizeModeEnabled Then
            SetOMRResizeMode(False)
        End If

        If _omrBubbleSelectionModeEnabled Then
            _omrBubbleSelectionModeEnabled = False

            If _omrBubbleSelectionButton IsNot Nothing Then
                _omrBubbleSelectionButton.IsActive = False
            End If

            Await ApplyOMRBubbleSelectionModeAsync()
        End If

        ' Focus mode is enabled last, so no other pointer mode is active while it waits for its
        ' first click.
        SetOMRFocusMode(True)
    End Sub


End Class
