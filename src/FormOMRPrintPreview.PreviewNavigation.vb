' Loads generated printable HTML into the WebView2 preview and keeps it in step with the
' print-selection combo boxes. Each selection handler rebuilds its dependent lists while
' _updatingStudentSelectionUi is raised, then calls RefreshCurrentStudentPreviewAsync. That method
' navigates to the current student's HTML through NavigatePrintDocumentAsync, reapplies print
' geometry and restores the user's zoom. NavigatePrintDocumentAsync writes the HTML to a temporary
' file, loads it by file URI and turns the NavigationCompleted event into an awaitable result with
' a 20-second limit. Printer and geometry changes reapply geometry only once _previewReady is set.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.Json.Nodes
Imports System.Windows.Forms.ComponentModel.Com2Interop
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public NotInheritable Class FormOMRPrintPreview
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Completes when the first non-cancelled navigation finishes successfully. It throws
    ''' TimeoutException after 20000 ms and InvalidOperationException if the engine is missing, the
    ''' HTML is blank or navigation reports failure.
    ''' </summary>
    Private Async Function NavigatePrintDocumentAsync(htmlDocument As String) As Task
        If WebViewPrintPreview.CoreWebView2 Is Nothing Then
            Throw New InvalidOperationException("The print preview engine is not ready.")
        End If

        If String.IsNullOrWhiteSpace(htmlDocument) Then
            Throw New InvalidOperationException("The printable OMR document is empty.")
        End If

        Dim temporaryHtmlPath = CreateTemporaryPrintHtmlFile(htmlDocument)
        ' Bridges the event to the Await; TrySetResult is used so a result arriving after the task
        ' is already settled does not throw.
        Dim navigationCompletion As New TaskCompletionSource(Of Boolean)()
        Dim navigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs) = Nothing
        navigationCompleted =
            Sub(sender, e)
                ' A navigation cancelled by a newer one is ignored, so it cannot fail this wait.
                ' Otherwise the handler removes itself on its first call, so each navigation
                ' completes at most one waiting task. It is declared first and assigned here so
                ' the lambda can refer to itself.
                If Not e.IsSuccess AndAlso e.WebErrorStatus = CoreWebView2WebErrorStatus.OperationCanceled Then
                    Return
                End If
                RemoveHandler WebViewPrintPreview.NavigationCompleted, navigationCompleted
                navigationCompletion.TrySetResult(e.IsSuccess)
            End Sub

        ' Attached before Navigate is called so a navigation that completes quickly is not missed.
        AddHandler WebViewPrintPreview.NavigationCompleted, navigationCompleted

        Try
            WebViewPrintPreview.CoreWebView2.Navigate(New Uri(temporaryHtmlPath).AbsoluteUri)
            ' Whichever task finishes first wins. The 20-second delay is never cancelled and
            ' simply runs out unobserved when navigation finishes first.
            Dim completedTask = Await Task.WhenAny(navigationCompletion.Task, Task.Delay(20000))
            If completedTask IsNot navigationCompletion.Task Then
                ' Detaching here keeps a late completion from reaching this abandoned wait.
                RemoveHandler WebViewPrintPreview.NavigationCompleted, navigationCompleted
                Throw New TimeoutException("The vector print document did not finish loading within 20 seconds.")
            End If

            ' The task is already complete at this point, so this only reads the IsSuccess value
            ' the handler stored.
            Dim navigationSucceeded = Await navigationCompletion.Task
            If Not navigationSucceeded Then
                Throw New InvalidOperationException("The personalized OMR preview could not be rendered.")
            End If
        Catch ex As Exception
            ' Covers the timeout and failure paths too. Removing a handler that is no longer
            ' attached has no effect, and Throw rethrows the original exception.
            RemoveHandler WebViewPrintPreview.NavigationCompleted, navigationCompleted
            Throw
        End Try
    End Function

    Private Async Function RefreshCurrentStudentPreviewAsync() As Task
        If Not _previewReady OrElse WebViewPrintPreview.CoreWebView2 Is Nothing Then
            Return
        End If

        ' Captured before navigating and written back after geometry is applied, so the user's
        ' zoom survives switching students.
        Dim currentZoomFactor = WebViewPrintPreview.ZoomFactor

        Try
            Await NavigatePrintDocumentAsync(GetCurrentPreviewHtml())
            ' Cleared only after a successful load; a failed navigation leaves the previous value.
            _displayingBatchDocument = False
            Await ApplySelectedPrintGeometryAsync()
            WebViewPrintPreview.ZoomFactor = currentZoomFactor
            UpdateZoomLabel()
            UpdatePrinterStatus()
        Catch ex As Exception
            ' Callers are Async Sub event handlers, so errors are shown in the status label
            ' instead of escaping to the UI thread. In grading-session mode the unusable plan is
            ' also dropped.
            LabelStatus.Text = "Student preview failed: " & ex.Message
            If IsGradingSessionPrintMode Then
                _gradingSessionPrintPlan = Nothing
                UpdatePrintButtonState()
            End If
        End Try
    End Function

    Private Async Sub ComboBoxPrintScope_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _updatingStudentSelectionUi Then
            Return
        End If

        If IsGradingSessionPrintMode Then
            ' If no plan can be prepared, scope is forced back to index 0 under the guard. The
            ' nested SelectedIndexChanged call then returns at once, and the lists are rebuilt
            ' before the preview refreshes.
            If Not TryPrepareGradingSessionPrintPlan() Then
                _updatingStudentSelectionUi = True
                Try
                    ComboBoxPrintScope.SelectedIndex = 0
                    PopulateGradeItems()
                    PopulateClassItems()
                    RebuildStudentCandidates()
                Finally
                    _updatingStudentSelectionUi = False
                End Try
                ApplyPrintContentUi()
                UpdateStudentSelectionControlState()
                Await RefreshCurrentStudentPreviewAsync()
                Return
            End If

            ' A prepared grading-session plan forces content to index 1 and BubbleAnswerSheetOnly,
            ' with the flag marking the change as programmatic.
            _updatingPrintContentUi = True
            Try
                ComboBoxPrintContent.SelectedIndex = 1
                _printContentMode = PrintContentMode.BubbleAnswerSheetOnly
            Finally
                _updatingPrintContentUi = False
            End Try
        Else
            ' Leaving grading-session mode discards any prepared plan.
            _gradingSessionPrintPlan = Nothing
        End If

        _updatingStudentSelectionUi = True
        Try
            PopulateGradeItems()
            PopulateClassItems()
            RebuildStudentCandidates()
        Finally
            _updatingStudentSelectionUi = False
        End Try

        ApplyPrintContentUi()
        ' Auto-repair is offered only outside grading-session mode, when repair data exists and no
        ' print is running.
        ButtonAutoRepairMarks.Enabled = Not IsGradingSessionPrintMode AndAlso _autoRepairMarks IsNot Nothing AndAlso Not _isPrinting
        UpdateStudentSelectionControlState()
        UpdateStudentSelectionSummary()

        Await RefreshCurrentStudentPreviewAsync()
    End Sub

    Private Async Sub ComboBoxGrade_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' A grade change cascades to the class list and then the students. The guard also stops
        ' those repopulations from re-entering this handler and the class handler.
        If Not _updatingStudentSelectionUi Then
            _updatingStudentSelectionUi = True
            Try
                PopulateClassItems()
                RebuildStudentCandidates()
            Finally
                _updatingStudentSelectionUi = False
            End Try

            Await RefreshCurrentStudentPreviewAsync()
        End If
    End Sub

    Private Async Sub ComboBoxClass_SelectedIndexChanged(sender As Object, e As EventArgs)
        If Not _updatingStudentSelectionUi Then
            _updatingStudentSelectionUi = True
            Try
                RebuildStudentCandidates()
            Finally
                _updatingStudentSelectionUi = False
            End Try

            Await RefreshCurrentStudentPreviewAsync()
        End If
    End Sub

    Private Async Sub ComboBoxStudent_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _updatingStudentSelectionUi Then
            Return
        End If

        ' SelectedIndex is stored as is and is -1 when nothing is selected.
        _currentStudentIndex = ComboBoxStudent.SelectedIndex
        RebuildPrintStudentList()
        Await RefreshCurrentStudentPreviewAsync()
    End Sub

    Private Async Sub ComboBoxPrinter_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Geometry is reapplied only once the preview is ready; printer status is refreshed in
        ' every case.
        If _previewReady Then
            Await ApplySelectedPrintGeometryAsync()
        End If
        UpdatePrinterStatus()
    End Sub

    Private Async Sub ComboBoxGeometryMode_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Ignores index changes raised while localized labels are being applied.
        If _applyingPrintPreviewLocalization Then
            Return
        End If

        If _previewReady Then
            Await ApplySelectedPrintGeometryAsync()
        End If
        UpdatePrinterStatus()
    End Sub

End Class
