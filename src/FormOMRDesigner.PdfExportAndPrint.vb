' Attaches run-time behaviour to controls the form already owns, once the form is first shown. The
' PDF export command is found by trying several possible names, retrying on a timer until a
' control or tool-strip item turns up. The print button opens a print preview that is given the
' sheet HTML plus callbacks into the page designer. Selecting the sheet-designer tab switches the
' right-hand panel and toolboxes into a question-paper layout, saving their visibility first so it
' can be restored when the tab is left. A polled button saves the active correction-map JSON by
' writing it to disk through a temporary file.
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports OMRSheetDesigner.OMRLanguageBridge
Imports Microsoft.Web.WebView2.Core
Imports System.Text.Json
Imports System.Reflection
Imports Microsoft.Data.Sqlite

Partial Public Class FormOMRDesigner
    Inherits Form

    ' Designer names of the print, PDF-export and correction-map buttons; the run-time bindings
    ' look the buttons up by these names.
    Private Const PrintCommandButtonName As String = "ButtonPrintSheet"
    Private Const PdfExportPreferredButtonName As String = "ButtonExportToPdf"
    Private Const CorrectionMapPdfButtonName As String = "ButtonSaveCorrectionMapPdf"

    ''' <summary>
    ''' Holds whichever of the two export targets was bound. Only one is ever set, because binding
    ''' stops at the first name that matches.
    ''' </summary>
    Private RuntimePdfExportButton As Control
    Private RuntimePdfExportToolStripItem As ToolStripItem
    ''' <summary>
    ''' Once this is True, TryBindRuntimePdfExportButton returns at once, so repeated Shown events
    ''' or timer ticks never search or rebind again.
    ''' </summary>
    Private RuntimePdfExportButtonBound As Boolean
    ''' <summary>
    ''' Counts timer ticks in the current binding round. The tick handler gives up at 40, which is
    ''' about six seconds at the 150 ms interval.
    ''' </summary>
    Private RuntimePdfExportBindAttempts As Integer
    Private RuntimePdfExportBindTimer As Timer
    Private RuntimePdfExportIsRunning As Boolean
    Private PdfExportToolTip As ToolTip

    ''' <summary>
    ''' The print button found by name. It is kept so that FormClosed can detach the same Click
    ''' handler that InstallPrintSheetCommand attached.
    ''' </summary>
    Private _printCommandButton As Control
    Private _printCommandInstalled As Boolean
    Private _printCommandToolTip As New ToolTip()

    ''' <summary>
    ''' Button, polling timer and tooltip for the correction-map JSON save. All three are released
    ''' together in OptionalJsonExport_Disposed.
    ''' </summary>
    Private _optionalJsonExportButton As Button
    Private _optionalJsonExportTimer As Timer
    Private _optionalJsonExportToolTip As ToolTip

    Private Sub FormOMRDesigner_PdfExportBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Posting the binding to the message queue lets it run after the Shown handlers and
            ' any pending layout have finished, so controls created at that stage can be found.
            ' The two catches cover a form that is closing or has no handle yet, and in those
            ' cases the binding is simply skipped.
            BeginInvoke(New Action(AddressOf StartRuntimePdfExportButtonBinding))
        Catch ex As ObjectDisposedException
            ' The designer was closing.
        Catch ex As InvalidOperationException
            ' The control handle is not available yet.
        End Try
    End Sub

    Private Sub StartRuntimePdfExportButtonBinding()
        If IsDisposed Then
            Exit Sub
        End If

        ' The search is tried once right away. The timer is used only when that first search
        ' fails.
        If Not RuntimePdfExportButtonBound AndAlso Not TryBindRuntimePdfExportButton() Then
            ' Resetting the count gives each new binding round the full 40 tries, even when an
            ' earlier round used some of them.
            RuntimePdfExportBindAttempts = 0
            If RuntimePdfExportBindTimer Is Nothing Then
                ' The timer is created lazily and reused across rounds.
                ' StopRuntimePdfExportBindTimer disposes it and sets the field to Nothing, so a
                ' later round builds a fresh one.
                RuntimePdfExportBindTimer = New Timer With {
                    .Interval = 150
                }
                AddHandler RuntimePdfExportBindTimer.Tick, AddressOf RuntimePdfExportBindTimer_Tick
            End If

            RuntimePdfExportBindTimer.Start()
        End If
    End Sub

    Private Sub RuntimePdfExportBindTimer_Tick(sender As Object, e As EventArgs)
        RuntimePdfExportBindAttempts += 1

        ' Stops on success or after the 40th tick. On success TryBindRuntimePdfExportButton has
        ' already stopped the timer, and the null check in StopRuntimePdfExportBindTimer makes the
        ' second stop a no-op.
        If TryBindRuntimePdfExportButton() OrElse RuntimePdfExportBindAttempts >= 40 Then
            StopRuntimePdfExportBindTimer()
        End If
    End Sub

    Private Sub StopRuntimePdfExportBindTimer()
        If RuntimePdfExportBindTimer IsNot Nothing Then
            RuntimePdfExportBindTimer.Stop()
            ' The Tick handler is detached before disposal so a tick already queued cannot reach a
            ' disposed timer.
            RemoveHandler RuntimePdfExportBindTimer.Tick, AddressOf RuntimePdfExportBindTimer_Tick
            RuntimePdfExportBindTimer.Dispose()
            RuntimePdfExportBindTimer = Nothing
        End If
    End Sub

    Private Function TryBindRuntimePdfExportButton() As Boolean
        If RuntimePdfExportButtonBound Then
            Return True
        End If

        ' Names are tried in this order, so the preferred designer name wins when more than one of
        ' them exists on the form.
        Dim buttonCandidateNames() As String = {
            PdfExportPreferredButtonName,
            "ButtonExportPdf",
            "ButtonPdf",
            "ButtonPDF",
            "ToolStripButtonExportToPdf",
            "ToolStripButtonExportPdf"
        }

        ' For each name, the control tree is searched before tool-strip items. A ToolStrip that
        ' itself carries the name is therefore bound as a control, not as one of its items.
        For Each requestedName In buttonCandidateNames
            Dim exportControl = FindPdfExportControlByName(Me, requestedName)
            If exportControl IsNot Nothing Then
                RuntimePdfExportButton = exportControl
                ' Removing before adding keeps exactly one subscription, even if this same control
                ' was wired before.
                RemoveHandler RuntimePdfExportButton.Click, AddressOf RuntimePdfExportButton_Click
                AddHandler RuntimePdfExportButton.Click, AddressOf RuntimePdfExportButton_Click
                ConfigureRuntimePdfExportControl(RuntimePdfExportButton)
                RuntimePdfExportButtonBound = True
                StopRuntimePdfExportBindTimer()
                Return True
            End If

            ' Tool-strip items are not in Controls, so they need the separate search through each
            ' strip's Items and its nested drop-downs.
            Dim exportToolStripItem = FindPdfExportToolStripItemByName(Me, requestedName)
            If exportToolStripItem IsNot Nothing Then
                RuntimePdfExportToolStripItem = exportToolStripItem
                RemoveHandler RuntimePdfExportToolStripItem.Click, AddressOf RuntimePdfExportButton_Click
                AddHandler RuntimePdfExportToolStripItem.Click, AddressOf RuntimePdfExportButton_Click
                ConfigureRuntimePdfExportToolStripItem(RuntimePdfExportToolStripItem)
                RuntimePdfExportButtonBound = True
                StopRuntimePdfExportBindTimer()
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub ConfigureRuntimePdfExportControl(pdfControl As Control)
        If pdfControl Is Nothing Then
            Exit Sub
        End If

        pdfControl.Cursor = Cursors.Hand
        pdfControl.AccessibleName = "Export to PDF"
        pdfControl.AccessibleDescription = "Export the current OMR sheet to an exact A4 PDF."

        If PdfExportToolTip Is Nothing Then
            ' Creating the tooltip with the form's components container ties its disposal to the
            ' form. It is created on the first call only and then reused.
            PdfExportToolTip = New ToolTip(components)
        End If

        PdfExportToolTip.SetToolTip(pdfControl, T("ToolTips.ButtonExportToPdf", "Export to PDF"))
    End Sub

    ''' <summary>
    ''' Tool-strip items show their own ToolTipText, so no ToolTip component is needed here, unlike
    ''' the control case.
    ''' </summary>
    Private Sub ConfigureRuntimePdfExportToolStripItem(pdfItem As ToolStripItem)
        If pdfItem Is Nothing Then
            Exit Sub
        End If

        pdfItem.ToolTipText = T("ToolTips.ButtonExportToPdf", "Export to PDF")
        pdfItem.AccessibleName = "Export to PDF"
        pdfItem.AccessibleDescription = "Export the current OMR sheet to an exact A4 PDF."
    End Sub

    ''' <summary>
    ''' Acts only on a target that was bound. The disposed check guards the control, whose handle
    ''' may already be gone while the form is closing.
    ''' </summary>
    Private Sub SetPdfExportCommandEnabled(enabledValue As Boolean)
        If RuntimePdfExportButton IsNot Nothing AndAlso Not RuntimePdfExportButton.IsDisposed Then
            RuntimePdfExportButton.Enabled = enabledValue
        End If

        If RuntimePdfExportToolStripItem IsNot Nothing Then
            RuntimePdfExportToolStripItem.Enabled = enabledValue
        End If
    End Sub

    ''' <summary>
    ''' Falls back from the template file name, to the window title, to "OMR_Sheet". For example,
    ''' with no template and the title "OMR Sheet Designer - Math Quiz? [*]", the title gives "Math
    ''' Quiz?", and the invalid '?' then becomes "Math Quiz_".
    ''' </summary>
    Private Function BuildPdfExportDefaultFileName() As String
        Dim templatePath = TryGetCurrentTemplatePath()
        Dim baseName As String = String.Empty

        If Not String.IsNullOrWhiteSpace(templatePath) Then
            baseName = Path.GetFileNameWithoutExtension(templatePath)
        End If

        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = ExtractPdfBaseNameFromWindowTitle(Text)
        End If

        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "OMR_Sheet"
        End If

        ' Every character that Path rejects in file names is replaced with '_', so the result can
        ' be used directly as a save-dialog file name.
        For Each invalidCharacter In Path.GetInvalidFileNameChars()
            baseName = baseName.Replace(invalidCharacter, "_"c)
        Next

        ' Leading and trailing spaces and dots are cut off, so a name such as "..." ends up empty
        ' and falls back to "OMR_Sheet" below.
        baseName = baseName.Trim().Trim("."c)

        If String.IsNullOrWhiteSpace(baseName) Then
            baseName = "OMR_Sheet"
        End If

        Return baseName
    End Function

    ''' <summary>
    ''' Reads the private field OMRTP_CurrentTemplateFilePath by reflection, so this file compiles
    ''' without a direct reference to it. Any reflection failure, or a blank value, yields an empty
    ''' string.
    ''' </summary>
    Private Function TryGetCurrentTemplatePath() As String
        Try
            Dim formType = Me.GetType()

            ' GetField with NonPublic does not return private fields declared on base types. The
            ' loop therefore walks up BaseType until some level declares a non-blank value.
            While formType IsNot Nothing
                Dim templatePathField = formType.GetField(
                    "OMRTP_CurrentTemplateFilePath",
                    BindingFlags.Instance Or BindingFlags.NonPublic)

                If templatePathField IsNot Nothing Then
                    Dim templatePath = TryCast(templatePathField.GetValue(Me), String)
                    If Not String.IsNullOrWhiteSpace(templatePath) Then
                        Return templatePath.Trim()
                    End If
                End If

                formType = formType.BaseType
            End While
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns an empty string when there is no template path or when the path cannot be resolved.
    ''' </summary>
    Private Function TryGetCurrentTemplateDirectory() As String
        Dim templatePath = TryGetCurrentTemplatePath()

        If String.IsNullOrWhiteSpace(templatePath) Then
            Return String.Empty
        End If

        Try
            ' GetFullPath resolves a relative template path against the current working directory
            ' before the folder is taken. An invalid path throws here and falls into the empty
            ' result.
            Return Path.GetDirectoryName(Path.GetFullPath(templatePath))
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Removes the application prefix and a trailing bracketed marker. For example, "OMR Sheet
    ''' Designer - Exam 3 [modified]" becomes "Exam 3", and "Untitled" maps to "OMR_Sheet".
    ''' </summary>
    Private Function ExtractPdfBaseNameFromWindowTitle(windowTitle As String) As String
        Dim title = (If(windowTitle, String.Empty)).Trim()

        If title.StartsWith("OMR Sheet Designer - ", StringComparison.OrdinalIgnoreCase) Then
            title = title.Substring("OMR Sheet Designer - ".Length).Trim()
        End If

        ' LastIndexOf means only the final " [" counts. A title like "A [x] B [*]" keeps "A [x]
        ' B".
        Dim dirtyMarkerIndex = title.LastIndexOf(" [", StringComparison.Ordinal)

        ' Requiring an index greater than 0 keeps a title that consists of nothing but a bracketed
        ' part from being reduced to an empty string.
        If dirtyMarkerIndex > 0 AndAlso title.EndsWith("]", StringComparison.Ordinal) Then
            title = title.Substring(0, dirtyMarkerIndex).Trim()
        End If

        If String.Equals(title, "Untitled", StringComparison.OrdinalIgnoreCase) Then
            Return "OMR_Sheet"
        End If

        Return title
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search that also tests the root itself. Names are compared ordinally
    ''' and case-sensitively, which is why both "ButtonPdf" and "ButtonPDF" are listed as
    ''' candidates.
    ''' </summary>
    Private Function FindPdfExportControlByName(rootControl As Control, requestedName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then
            Return Nothing
        End If

        If String.Equals(rootControl.Name, requestedName, StringComparison.Ordinal) Then
            Return rootControl
        End If

        For Each childControl As Control In rootControl.Controls
            Dim candidate = FindPdfExportControlByName(childControl, requestedName)

            If candidate IsNot Nothing Then
                Return candidate
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Visits every control in the tree, but looks for items only inside controls that are
    ''' ToolStrips. This includes MenuStrip and StatusStrip, because they derive from ToolStrip.
    ''' </summary>
    Private Function FindPdfExportToolStripItemByName(rootControl As Control, requestedName As String) As ToolStripItem
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then
            Return Nothing
        End If

        Dim rootStrip = TryCast(rootControl, ToolStrip)
        If rootStrip IsNot Nothing Then
            Dim itemInStrip = FindPdfExportToolStripItemInCollection(rootStrip.Items, requestedName)
            If itemInStrip IsNot Nothing Then
                Return itemInStrip
            End If
        End If

        For Each childControl As Control In rootControl.Controls
            Dim candidate = FindPdfExportToolStripItemByName(childControl, requestedName)
            If candidate IsNot Nothing Then
                Return candidate
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Recurses into the DropDownItems of menu and split items, so an export entry nested in a
    ''' submenu is found too. The first match in item order is returned.
    ''' </summary>
    Private Function FindPdfExportToolStripItemInCollection(items As ToolStripItemCollection, requestedName As String) As ToolStripItem
        For Each item As ToolStripItem In items
            If String.Equals(item.Name, requestedName, StringComparison.Ordinal) Then
                Return item
            End If

            Dim dropDownItem = TryCast(item, ToolStripDropDownItem)
            If dropDownItem IsNot Nothing Then
                Dim nestedItem = FindPdfExportToolStripItemInCollection(dropDownItem.DropDownItems, requestedName)
                If nestedItem IsNot Nothing Then
                    Return nestedItem
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the given message inside the localized "PDF export failed" text, with the form as
    ''' owner.
    ''' </summary>
    Private Sub ShowPdfExportError(errorMessage As String)
        MessageBox.Show(
            Me,
            OMRMessageBoxText.F("M047", "PDF export failed.\n\n{0}", errorMessage),
            OMRMessageBoxText.T("M046", "Export to PDF"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Runs on every Shown event, but InstallPrintSheetCommand returns early once it has installed.
    ''' </summary>
    Private Sub FormOMRDesigner_PrintBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        InstallPrintSheetCommand()
    End Sub

    ''' <summary>
    ''' Detaches the Click handler and clears the installed flag. The shared tooltip is disposed
    ''' here, so its lifetime ends with the form.
    ''' </summary>
    Private Sub FormOMRDesigner_PrintBridge_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _printCommandButton IsNot Nothing Then
            RemoveHandler _printCommandButton.Click, AddressOf PrintSheetButton_Click
        End If
        _printCommandButton = Nothing
        _printCommandInstalled = False
        _printCommandToolTip.Dispose()
    End Sub

    ''' <summary>
    ''' Only one search is made, with no retry. If the button does not exist when the form is shown,
    ''' printing stays unwired until another Shown event.
    ''' </summary>
    Private Sub InstallPrintSheetCommand()
        If _printCommandInstalled Then Return

        Dim printButton As Control = FindPrintControlByName(Me, PrintCommandButtonName)
        If printButton Is Nothing Then Return

        _printCommandButton = printButton
        ' Removing before adding keeps exactly one subscription, even if the same button was wired
        ' before.
        RemoveHandler _printCommandButton.Click, AddressOf PrintSheetButton_Click
        AddHandler _printCommandButton.Click, AddressOf PrintSheetButton_Click
        _printCommandToolTip.SetToolTip(_printCommandButton, OMRLanguageBridge.T("ToolTips.ButtonPrintSheet", "Print"))
        _printCommandInstalled = True
    End Sub

    ''' <summary>
    ''' Any failure while building the HTML or opening the preview is caught and reported in the
    ''' localized error box, so it never escapes the click event.
    ''' </summary>
    Private Sub PrintSheetButton_Click(sender As Object, e As EventArgs)
        Try
            If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
                MessageBox.Show(
                    Me,
                    OMRLanguageBridge.T("FormOMRPrintPreview.DesignerUnavailable", "The OMR page designer is not available."),
                    OMRLanguageBridge.T("FormOMRPrintPreview.TitlePrint", "Print"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
                Return
            End If

            ' The generic sheet HTML is built before the dialog opens, and the preview shows this
            ' snapshot first.
            Dim printHtml As String = UserControlomrPageDesigner1.BuildOmrPrintPreviewHtml()
            ' The question-paper HTML is optional. An empty string stands for a missing designer
            ' or a build that threw.
            Dim questionPaperPrintHtml As String = BuildQuestionPaperPrintHtmlSafely()

            ' Besides the HTML, the preview receives callbacks. One builds personalized HTML per
            ' binding context, one repairs registration marks, and one rebuilds the sheet HTML, so
            ' it can regenerate output after a repair. Using disposes the dialog once ShowDialog
            ' returns.
            Using printForm As New FormOMRPrintPreview(printHtml, AddressOf BuildPersonalizedPrintHtml, questionPaperPrintHtml, AddressOf UserControlomrPageDesigner1.AutoRepairRegistrationMarksForPrinting, AddressOf UserControlomrPageDesigner1.BuildOmrPrintPreviewHtml)
                ' Lets the preview ask the page designer whether the required student-name QR is
                ' present before it prints.
                printForm.ConfigureStudentNameQrValidation(AddressOf UserControlomrPageDesigner1.HasRequiredStudentNameQrForPrinting)
                printForm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(
                Me,
                OMRLanguageBridge.T("FormOMRPrintPreview.PreviewOpenFailed", "The print preview could not be opened:") & Environment.NewLine & Environment.NewLine & ex.Message,
                OMRLanguageBridge.T("FormOMRPrintPreview.TitlePrint", "Print"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Any exception from the question-paper designer is swallowed and turned into an empty string,
    ''' so a broken question paper does not stop the answer sheet from printing.
    ''' </summary>
    Private Function BuildQuestionPaperPrintHtmlSafely() As String
        If QuestionPaperDesigner Is Nothing OrElse QuestionPaperDesigner.IsDisposed Then Return String.Empty

        Try
            Return QuestionPaperDesigner.BuildQuestionPaperPrintPreviewHtml()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Called back by the preview for each binding context. It throws instead of returning empty
    ''' text, so the caller sees that the designer is gone.
    ''' </summary>
    Private Function BuildPersonalizedPrintHtml(bindingContext As OMRDataBindingContext) As String
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Throw New InvalidOperationException("The OMR page designer is not available.")
        End If

        Return UserControlomrPageDesigner1.BuildOmrPrintPreviewHtml(bindingContext)
    End Function

    ''' <summary>
    ''' Unlike the PDF search, this one compares names case-insensitively and tests only
    ''' descendants, never the starting control itself. The first match in depth-first order is
    ''' returned.
    ''' </summary>
    Private Shared Function FindPrintControlByName(parent As Control, controlName As String) As Control
        If parent Is Nothing OrElse String.IsNullOrWhiteSpace(controlName) Then
            Return Nothing
        End If

        For Each control As Control In parent.Controls
            If String.Equals(control.Name, controlName, StringComparison.OrdinalIgnoreCase) Then
                Return control
            End If

            Dim foundControl As Control = FindPrintControlByName(control, controlName)
            If foundControl IsNot Nothing Then
                Return foundControl
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The question-bank manager is modal, and Using disposes it when it closes.
    ''' </summary>
    Private Sub ButtonQuestionBankManager_Click(sender As Object, e As EventArgs) Handles ButtonQuestionBankManager.Click
        Using form As New FormQuestionBankManager()
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub FormOMRDesigner_QuestionPaperUiVisibility_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The flag is set before the posted call runs, so later Shown events cannot queue a second
        ' installation.
        If QuestionPaperUiVisibilityBridgeInstalled Then Return
        QuestionPaperUiVisibilityBridgeInstalled = True
        ' Deferred through BeginInvoke so the tab control and right panel are fully laid out
        ' before their state is captured.
        BeginInvoke(CType(AddressOf InstallQuestionPaperUiVisibilityBridge, MethodInvoker))
    End Sub

    ''' <summary>
    ''' Resolves the inspector host, hooks both tab events, and then applies the mode for whichever
    ''' tab is already selected.
    ''' </summary>
    Private Sub InstallQuestionPaperUiVisibilityBridge()
        If IsDisposed OrElse TabControlWorkspacePages Is Nothing OrElse TabControlWorkspacePages.IsDisposed Then Return
        ResolveQuestionPaperRightInspectorHost()
        ' Each handler is removed before it is added, so a repeated call never leaves duplicate
        ' subscriptions.
        RemoveHandler TabControlWorkspacePages.Selecting, AddressOf QuestionPaperUiVisibility_Selecting
        AddHandler TabControlWorkspacePages.Selecting, AddressOf QuestionPaperUiVisibility_Selecting
        RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf QuestionPaperUiVisibility_SelectedIndexChanged
        AddHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf QuestionPaperUiVisibility_SelectedIndexChanged
        ApplyQuestionPaperUiVisibilityForCurrentPage()
    End Sub

    ''' <summary>
    ''' Enters question-paper mode while the tab switch is still pending, so the sheet-designer page
    ''' first appears with its layout already applied. Switches that another handler has cancelled
    ''' are ignored.
    ''' </summary>
    Private Sub QuestionPaperUiVisibility_Selecting(sender As Object, e As TabControlCancelEventArgs)
        If e Is Nothing OrElse e.Cancel OrElse TabPageSheetDesigner Is Nothing Then Return
        ' Only a switch to the sheet-designer page triggers this. Leaving that page is handled
        ' after the fact by SelectedIndexChanged.
        If Not Object.ReferenceEquals(e.TabPage, TabPageSheetDesigner) Then Return
        EnterQuestionPaperUiVisibilityMode()
    End Sub

    Private Sub QuestionPaperUiVisibility_SelectedIndexChanged(sender As Object, e As EventArgs)
        ApplyQuestionPaperUiVisibilityForCurrentPage()
    End Sub

    ''' <summary>
    ''' Both references are cleared when the right panel is missing or disposed, so callers test
    ''' them for Nothing instead of using stale controls.
    ''' </summary>
    Private Sub ResolveQuestionPaperRightInspectorHost()
        If PanelRight Is Nothing OrElse PanelRight.IsDisposed Then
            RuntimeQuestionPaperRightInspectorHost = Nothing
            RuntimeQuestionPaperRightSplitContainer = Nothing
            Return
        End If

        ' "SplitContainerRightListView" is preferred, with "SplitContainerRight" as the fallback.
        RuntimeQuestionPaperRightInspectorHost = FindControlByNameRecursive(PanelRight, "PanelRightInspectorHost")
        RuntimeQuestionPaperRightSplitContainer = TryCast(FindControlByNameRecursive(PanelRight, "SplitContainerRightListView"), SplitContainer)
        If RuntimeQuestionPaperRightSplitContainer Is Nothing Then
            RuntimeQuestionPaperRightSplitContainer = TryCast(FindControlByNameRecursive(PanelRight, "SplitContainerRight"), SplitContainer)
        End If
        ' When no dedicated inspector host exists, the split container itself is treated as the
        ' host whose visibility is saved and restored.
        If RuntimeQuestionPaperRightInspectorHost Is Nothing Then RuntimeQuestionPaperRightInspectorHost = RuntimeQuestionPaperRightSplitContainer
    End Sub

    ''' <summary>
    ''' Returns the known designer if it is alive. Otherwise it takes the first
    ''' UserControlQuestionPaperDesigner among the direct children of the sheet-designer tab,
    ''' without searching deeper.
    ''' </summary>
    Private Function ResolveQuestionPaperDesigner() As UserControlQuestionPaperDesigner
        If QuestionPaperDesigner IsNot Nothing AndAlso Not QuestionPaperDesigner.IsDisposed Then Return QuestionPaperDesigner
        If TabPageSheetDesigner Is Nothing OrElse TabPageSheetDesigner.IsDisposed Then Return Nothing
        For Each control As Control In TabPageSheetDesigner.Controls
            Dim paperDesigner As UserControlQuestionPaperDesigner = TryCast(control, UserControlQuestionPaperDesigner)
            If paperDesigner IsNot Nothing Then Return paperDesigner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reconciles the mode with the selected tab. It is safe to call repeatedly, because both enter
    ''' and exit return early when nothing needs to change.
    ''' </summary>
    Private Sub ApplyQuestionPaperUiVisibilityForCurrentPage()
        If TabControlWorkspacePages Is Nothing OrElse TabControlWorkspacePages.IsDisposed Then Return
        If TabPageSheetDesigner IsNot Nothing AndAlso Object.ReferenceEquals(TabControlWorkspacePages.SelectedTab, TabPageSheetDesigner) Then
            EnterQuestionPaperUiVisibilityMode()
        Else
            ExitQuestionPaperUiVisibilityMode()
        End If
    End Sub

    Private Sub EnterQuestionPaperUiVisibilityMode()
        ' This guard keeps the saved state from being captured a second time while the toolboxes
        ' are already hidden. A second capture would record them as hidden, and exiting would then
        ' leave them hidden.
        If QuestionPaperUiVisibilityActive Then Return

        ' The transitioning flag and the suspended layout cover the whole swap. The Finally block
        ' resumes layout and clears the flag even if a step throws.
        QuestionPaperUiVisibilityTransitioning = True
        If TableLayoutPanel13 IsNot Nothing Then TableLayoutPanel13.SuspendLayout()
        If PanelRight IsNot Nothing Then PanelRight.SuspendLayout()
        Try
            ResolveQuestionPaperRightInspectorHost()
            ' Visibility is captured before anything is hidden, so it reflects the answer-sheet
            ' layout that Exit will restore.
            CaptureQuestionPaperUiVisibilityState()
            ' The active flag is raised before the page list is mounted, so code that runs during
            ' the remount already sees question-paper mode.
            QuestionPaperUiVisibilityActive = True
            MountQuestionPaperPageListInRightUpperArea()
            If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then _omrDockableToolBar.Visible = False
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then RuntimeFullScreenObjectToolbox.Visible = False
            If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then RuntimeToolboxShelf.Visible = False
            ApplyRuntimeBlenderZoomButtonActiveVisual()
            ApplyRuntimeBlenderPanButtonActiveVisual()
            ApplyRuntimeBlenderGridButtonActiveVisual()
        Finally
            If PanelRight IsNot Nothing Then PanelRight.ResumeLayout(True)
            If TableLayoutPanel13 IsNot Nothing Then TableLayoutPanel13.ResumeLayout(True)
            QuestionPaperUiVisibilityTransitioning = False
        End Try
        ' One layout pass is forced after both panels have resumed, so the new arrangement is
        ' measured together.
        PerformLayout()
    End Sub

    Private Sub ExitQuestionPaperUiVisibilityMode()
        ' Even when the mode was never entered, the answer-sheet inspector layout is still
        ' applied, so calls from the tab events always leave a consistent panel.
        If Not QuestionPaperUiVisibilityActive Then
            Call ApplyAnswerSheetRightInspectorLayout()
            Return
        End If

        QuestionPaperUiVisibilityTransitioning = True
        If TableLayoutPanel13 IsNot Nothing Then TableLayoutPanel13.SuspendLayout()
        If PanelRight IsNot Nothing Then PanelRight.SuspendLayout()
        Try
            ' The flag is cleared first, then the page list is unmounted and hidden children are
            ' restored, before the saved visibilities are reapplied.
            QuestionPaperUiVisibilityActive = False
            UnmountQuestionPaperPageListFromRightUpperArea()
            RestoreQuestionPaperInspectorChildrenVisibility()
            ExitQuestionPaperPagesBankSplitLayout()
            ResolveQuestionPaperRightInspectorHost()
            ' The host is resolved again because the unmount and split-layout steps may have
            ' changed which control is present. Each saved visibility is applied only to controls
            ' that still exist.
            If RuntimeQuestionPaperRightInspectorHost IsNot Nothing AndAlso Not RuntimeQuestionPaperRightInspectorHost.IsDisposed Then RuntimeQuestionPaperRightInspectorHost.Visible = QuestionPaperSavedRightInspectorHostVisible
            If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then _omrDockableToolBar.Visible = QuestionPaperSavedManipulationToolboxVisible
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then RuntimeFullScreenObjectToolbox.Visible = QuestionPaperSavedObjectToolboxVisible
            If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then RuntimeToolboxShelf.Visible = QuestionPaperSavedToolboxShelfVisible
            ApplyRuntimeBlenderZoomButtonActiveVisual()
            ApplyRuntimeBlenderPanButtonActiveVisual()
            ApplyRuntimeBlenderGridButtonActiveVisual()
            Call ApplyAnswerSheetRightInspectorLayout()
        Finally
            If PanelRight IsNot Nothing Then PanelRight.ResumeLayout(True)
            If TableLayoutPanel13 IsNot Nothing Then TableLayoutPanel13.ResumeLayout(True)
            QuestionPaperUiVisibilityTransitioning = False
        End Try
        ' Normalization and the layer refresh run after layout has resumed, so they work with the
        ' restored sizes.
        OMRLIST_NormalizeRightInspectorLayout()
        OMRLIST_RefreshLayers()
        PerformLayout()
    End Sub

    ''' <summary>
    ''' Runs on every Shown event. The guard in InstallOptionalJsonExportCommand makes only the
    ''' first call do any work.
    ''' </summary>
    Private Sub FormOMRDesigner_OptionalJsonExport_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        InstallOptionalJsonExportCommand()
    End Sub

    ''' <summary>
    ''' Wires btnSaveCorrectionMapJson once. The timer keeps the button enabled only while a
    ''' correction map is published, since that package is what the button saves.
    ''' </summary>
    Private Sub InstallOptionalJsonExportCommand()
        ' Returns when already installed or when the designer button does not exist. In that
        ' second case no timer is started.
        If _optionalJsonExportButton IsNot Nothing OrElse btnSaveCorrectionMapJson Is Nothing Then Return

        _optionalJsonExportButton = btnSaveCorrectionMapJson
        RemoveHandler _optionalJsonExportButton.Click, AddressOf OptionalJsonExport_Click
        AddHandler _optionalJsonExportButton.Click, AddressOf OptionalJsonExport_Click
        _optionalJsonExportToolTip = New ToolTip()
        _optionalJsonExportToolTip.SetToolTip(_optionalJsonExportButton, OMRLanguageBridge.T("ToolTips.btnSaveCorrectionMapJson", "Save Correction Map (JSON)"))
        ' The 500 ms poll is the only thing that keeps Enabled in step with the session store,
        ' because nothing in the shown code raises an event when the package changes.
        _optionalJsonExportTimer = New Timer() With {.Interval = 500}
        AddHandler _optionalJsonExportTimer.Tick, AddressOf OptionalJsonExport_RefreshEnabled
        _optionalJsonExportTimer.Start()
        ' Cleanup is tied to the form's Disposed event rather than to FormClosed, so the timer
        ' lives exactly as long as the form.
        AddHandler Me.Disposed, AddressOf OptionalJsonExport_Disposed
        OptionalJsonExport_RefreshEnabled(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The button is enabled exactly when ActivePackageJson is non-blank, so it follows the store
    ''' within one poll interval.
    ''' </summary>
    Private Sub OptionalJsonExport_RefreshEnabled(ByVal sender As Object, ByVal e As EventArgs)
        If _optionalJsonExportButton Is Nothing OrElse _optionalJsonExportButton.IsDisposed Then Return
        _optionalJsonExportButton.Enabled = Not String.IsNullOrWhiteSpace(OMRMultiModelGradingSessionStore.ActivePackageJson)
    End Sub

    ''' <summary>
    ''' The package is read again at click time. If it disappeared since the last poll, the button
    ''' is refreshed and nothing is saved.
    ''' </summary>
    Private Sub OptionalJsonExport_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim optionalJsonText As String = OMRMultiModelGradingSessionStore.ActivePackageJson
        If String.IsNullOrWhiteSpace(optionalJsonText) Then
            OptionalJsonExport_RefreshEnabled(Me, EventArgs.Empty)
            Exit Sub
        End If

        ' Only affects the suggested file name: "maps1_session.json" for a published session,
        ' otherwise "map1.json".
        Dim optionalSessionSaved As Boolean = OMRMultiModelGradingSessionStore.HasPublishedSession

        Using optionalSaveDialog As New SaveFileDialog()
            optionalSaveDialog.Title = "Save Correction Map (JSON)"
            optionalSaveDialog.Filter = "JSON files (*.json)|*.json"
            optionalSaveDialog.DefaultExt = "json"
            optionalSaveDialog.AddExtension = True
            optionalSaveDialog.OverwritePrompt = True
            optionalSaveDialog.RestoreDirectory = True
            optionalSaveDialog.FileName = If(optionalSessionSaved, "maps1_session.json", "map1.json")

            If optionalSaveDialog.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If

            Dim optionalTempFile As String = String.Empty

            Try
                ' A path with no directory part is rejected before anything is written.
                Dim optionalDirectory As String = Path.GetDirectoryName(optionalSaveDialog.FileName)
                If String.IsNullOrWhiteSpace(optionalDirectory) Then
                    Throw New IOException("Invalid destination folder.")
                End If

                ' The temporary file goes in the target folder, so the later Replace or Move stays
                ' on one volume. The leading dot and the GUID keep its name from clashing with an
                ' existing file.
                optionalTempFile = Path.Combine(
                    optionalDirectory,
                    ".omr-json-export-" & Guid.NewGuid().ToString("N") & ".tmp")

                ' The JSON is written as UTF-8 without a byte-order mark.
                Dim optionalUtf8NoBom As New UTF8Encoding(False)
                File.WriteAllText(optionalTempFile, optionalJsonText, optionalUtf8NoBom)
                ' Replace swaps an existing target for the new file with no backup. Move is used
                ' when there is no target yet, because File.Replace requires the destination to
                ' exist.
                If File.Exists(optionalSaveDialog.FileName) Then File.Replace(optionalTempFile, optionalSaveDialog.FileName, Nothing) Else File.Move(optionalTempFile, optionalSaveDialog.FileName)
                ' Clearing the path marks the temporary file as consumed, so the Finally block
                ' does not try to delete the saved result.
                optionalTempFile = String.Empty

                MessageBox.Show(
                    Me,
                    "Correction map JSON saved successfully.",
                    "Save JSON",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(
                    Me,
                    "Unable to save JSON:" & Environment.NewLine & ex.Message,
                    "Save JSON",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            Finally
                ' Runs only when the write or the swap failed part-way. Any error while deleting
                ' the leftover temporary file is ignored, so it does not hide the message already
                ' shown.
                If optionalTempFile.Length > 0 Then
                    Try
                        If File.Exists(optionalTempFile) Then File.Delete(optionalTempFile)
                    Catch
                    End Try
                End If
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Stops and releases the timer first, so no tick can reach the button after it is detached.
    ''' </summary>
    Private Sub OptionalJsonExport_Disposed(ByVal sender As Object, ByVal e As EventArgs)
        If _optionalJsonExportTimer IsNot Nothing Then
            _optionalJsonExportTimer.Stop()
            RemoveHandler _optionalJsonExportTimer.Tick, AddressOf OptionalJsonExport_RefreshEnabled
            _optionalJsonExportTimer.Dispose()
            _optionalJsonExportTimer = Nothing
        End If

        If _optionalJsonExportButton IsNot Nothing Then
            RemoveHandler _optionalJsonExportButton.Click, AddressOf OptionalJsonExport_Click
            _optionalJsonExportButton = Nothing
        End If

        If _optionalJsonExportToolTip IsNot Nothing Then
            _optionalJsonExportToolTip.Dispose()
            _optionalJsonExportToolTip = Nothing
        End If

        ' The handler removes itself, so the form keeps no reference back to this cleanup after
        ' disposal.
        RemoveHandler Me.Disposed, AddressOf OptionalJsonExport_Disposed
    End Sub

End Class
