' Drives the form's template lifecycle: creating, opening, saving and Save As, the unsaved-changes
' guard, and the Object Snap toolbar button. Creating and opening first build or validate the
' layout JSON. They then swap _currentTemplateProject and its file path, push the content into the
' page surface or question paper designer while OMRTP_IsApplyingDocumentTransition is set, and
' record a saved baseline. Dirtiness comes from comparing fresh JSON exports with that baseline;
' it drives the title star and the Yes/No/Cancel prompt before new, open or close. Buttons are
' found by name and wired with remove-then-add, so repeated installation never doubles a handler.
' Object Snap is on while toggled manually or while move or resize mode is on.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.IO
Imports System.Security.Cryptography
Imports ZXing
Imports ZXing.Common
Imports ZXing.Multi
Imports System.Drawing.Drawing2D
Imports SkiaSharp
Imports System.Web


Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Order: the unsaved-changes prompt comes first, then the dialog, then the licence check. The
    ''' current project and path are snapshotted before anything changes, so a failure before the
    ''' commit can restore them.
    ''' </summary>
    Private Sub ButtonNewTemplate_Click(sender As Object, e As EventArgs)
        ' Cancel in the prompt, or a failed save chosen from it, leaves the current document
        ' untouched.
        If Not OMRTP_ConfirmCanAbandonCurrentTemplate("creating a new template") Then
            Return
        End If

        Using dialog As New FormNewTemplate()
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim createdTemplate As OMRTemplateProject = dialog.CreatedTemplate

            If createdTemplate Is Nothing Then
                MessageBox.Show(
                Me,
                OMRMessageBoxText.T("M034", "The new template information was not created."),
                OMRMessageBoxText.T("M015", "New Template"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
                Return
            End If

            ' The attempt is recorded even when it is then blocked, and the block happens before
            ' any state has changed.
            OMRLicenseOperationMonitor.Observe(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Template.New")

            If OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Template.New") Then
                OMRLicenseOperationMonitor.ShowBlockNotice(Me)
                Return
            End If

            ' These copies feed the rollback in the Catch block below.
            Dim previousTemplateProject As OMRTemplateProject = _currentTemplateProject
            Dim previousTemplateFilePath As String = OMRTP_CurrentTemplateFilePath
            Dim newDocumentCommitted As Boolean = False

            Try
                _currentTemplateProject = createdTemplate
                OMRTP_CurrentTemplateFilePath = String.Empty

                ' A question paper still gets a page-surface layout: its linked answer sheet
                ' starts as an empty full A4 page, whatever SheetType the dialog chose.
                If createdTemplate.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                    Dim designer = EnsureQuestionPaperDesignerIsAvailable()

                    If designer Is Nothing Then
                        Throw New InvalidOperationException("The Question Paper designer is not available.")
                    End If

                    Dim newDocumentJson As String = OMRTP_CreateBlankTemplateJson(OMRTemplateSheetType.FullA4)

                    ' The question paper designer is cleared before the commit, so the baseline
                    ' taken inside the commit sees the empty paper.
                    designer.ResetToNewDocument()
                    OMRTP_CommitNewTemplateDocument(String.Empty, newDocumentJson)
                Else
                    Dim newObjectsJson As String = OMRTP_CreateBlankTemplateJson(createdTemplate.SheetType)
                    OMRTP_CommitNewTemplateDocument(String.Empty, newObjectsJson)
                End If
                ' Set only after the commit succeeds; any later exception therefore leaves the new
                ' template in place instead of rolling back.
                newDocumentCommitted = True

                ' ApplyActiveTemplateToDesigner writes a plain title; the next call replaces it
                ' with the trimmed name and dirty marker.
                ApplyActiveTemplateToDesigner()
                OMRTP_UpdateWindowTitle()

            Catch ex As Exception
                ' Once the blank document is committed the page holds it, so the new template and its
                ' empty path stay with it.
                If Not newDocumentCommitted Then
                    _currentTemplateProject = previousTemplateProject
                    OMRTP_CurrentTemplateFilePath = previousTemplateFilePath
                End If

                MessageBox.Show(
                Me,
                OMRMessageBoxText.F("M035", "The new template could not be activated.\n\nThe previous document was kept whenever possible.\n\n{0}", ex.Message),
                OMRMessageBoxText.T("M015", "New Template"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Pushes _currentTemplateProject into the UI. Sheet dimensions are applied first, then the
    ''' title, editing state and designer surface. Only the designer matching DocumentType is set
    ''' up, and the workspace is chosen last. With no project it does nothing.
    ''' </summary>
    Private Sub ApplyActiveTemplateToDesigner()
        If _currentTemplateProject Is Nothing Then
            Return
        End If

        _currentTemplateProject.ApplySheetDimensions()

        ' This title has no dirty marker and does not trim the name; callers that need those call
        ' OMRTP_UpdateWindowTitle afterwards.
        Me.Text = "OMR Sheet Designer - " & _currentTemplateProject.TemplateName & " [" &
        GetDocumentTypeDisplayName(_currentTemplateProject.DocumentType) & "]"
        SetDesignerEditingEnabled(True)
        ShowTemplateDesignerSurface()

        If _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            EnsureQuestionPaperDesignerIsAvailable()
        Else
            ApplyTemplatePageProfileToWebView()
        End If

        SelectWorkspaceForActiveTemplate()
    End Sub

    Private Sub ApplyCreatedTemplateToDesigner()
        ApplyActiveTemplateToDesigner()
    End Sub


    ''' <summary>
    ''' Despite its name, this only sets the page surface's A4 profile and brings the page designer
    ''' forward. It returns early for question papers and when no template is open.
    ''' </summary>
    Private Sub ApplyTemplatePageProfileToWebView()
        If _currentTemplateProject Is Nothing OrElse _
       _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            Return
        End If

        Dim designer = EnsureOMRPageDesignerIsAvailable()
        If designer IsNot Nothing AndAlso designer.PageSurface IsNot Nothing Then
            ' HalfA4 maps to A4Half; every other sheet type, including any added later, falls to
            ' A4Full.
            If _currentTemplateProject.SheetType = OMRTemplateSheetType.HalfA4 Then
                designer.PageSurface.PageProfile = OMRPageProfile.A4Half
            Else
                designer.PageSurface.PageProfile = OMRPageProfile.A4Full
            End If

            designer.Visible = True
            designer.Enabled = True
            designer.BringToFront()
            designer.Refresh()
        End If
    End Sub


    ''' <summary>
    ''' Any document type other than QuestionPaper is shown as a bubble answer sheet.
    ''' </summary>
    Private Function GetDocumentTypeDisplayName(documentType As OMRTemplateDocumentType) As String
        If documentType = OMRTemplateDocumentType.QuestionPaper Then
            Return "Question Paper"
        End If

        Return "Bubble Answer Sheet"
    End Function

    ''' <summary>
    ''' Depth-first, parent before children, with a case-insensitive name match. The first match in
    ''' Controls order wins, so a duplicate name deeper in the tree or later in the order is never
    ''' returned.
    ''' </summary>
    Private Function FindControlRecursive(rootControl As Control, controlName As String) As Control
        If rootControl Is Nothing Then
            Return Nothing
        End If

        If String.Equals(rootControl.Name, controlName, StringComparison.OrdinalIgnoreCase) Then
            Return rootControl
        End If

        For Each childControl As Control In rootControl.Controls
            Dim foundControl As Control = FindControlRecursive(childControl, controlName)

            If foundControl IsNot Nothing Then
                Return foundControl
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Installation is deferred with BeginInvoke so it runs after the Shown handlers finish, when
    ''' the toolbar created elsewhere is in place.
    ''' </summary>
    Private Sub FormOMRDesigner_InstallObjectSnapOnShown(sender As Object, e As EventArgs) Handles Me.Shown
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then
            Return
        End If

        Me.BeginInvoke(New MethodInvoker(AddressOf InstallObjectSnapTool))
    End Sub

    ''' <summary>
    ''' Runs at most once: a button that already exists ends it. With no dockable toolbar it does
    ''' nothing, and a later call can still install.
    ''' </summary>
    Private Sub InstallObjectSnapTool()
        If Me.IsDisposed OrElse _omrObjectSnapButton IsNot Nothing OrElse _omrDockableToolBar Is Nothing Then
            Return
        End If

        _omrObjectSnapButton = New OMRObjectSnapToggleButton() With {
        .Name = "ButtonObjectSnap",
        .AccessibleName = "Object Snap",
        .AccessibleDescription = "Independent Snap service. Click ON/OFF. Hold Alt to show the waiting icon and keep Snap armed continuously until Alt is released.",
        .ToolImage = CreateEmbeddedObjectSnapIcon()
    }

        AddHandler _omrObjectSnapButton.Click, AddressOf OMRObjectSnapButton_Click

        ' The Alt message filter is application-wide, so it is registered only once and removed in
        ' FormClosed.
        If _omrObjectSnapAltFilter Is Nothing Then
            _omrObjectSnapAltFilter = New OMRObjectSnapAltMessageFilter(Me)
            Application.AddMessageFilter(_omrObjectSnapAltFilter)
        End If

        _omrDockableToolBar.AddToolItem(
        _omrObjectSnapButton,
        "Object Snap - Click ON/OFF | Hold Alt = ready/waiting | Release Alt = neutral icon")
        _omrDockableToolBar.BringToFront()

        ' The state hook is added once, tracked by _omrObjectSnapStateHooked. Refreshing straight
        ' after brings the designer's snap state into line with the manual, move and resize flags.
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not _omrObjectSnapStateHooked Then
            AddHandler UserControlomrPageDesigner1.RuntimeObjectSnapStateChanged,
            AddressOf OMRPageDesigner_RuntimeObjectSnapStateChanged
            _omrObjectSnapStateHooked = True
            RefreshObjectSnapActivationForManipulation()
        End If

        ' The first visual uses Mode None, so the button gets the neutral icon and only its active
        ' flag reflects the designer.
        ApplyObjectSnapButtonVisual(
        UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.RuntimeObjectSnapEnabled,
        OMRObjectSnapMode.None)
    End Sub

    ''' <summary>
    ''' Forwards only real transitions, so repeated key-down messages while Alt is held reach the
    ''' designer once.
    ''' </summary>
    Private Sub SetObjectSnapPhysicalAltState(isDown As Boolean)
        If _omrObjectSnapAltPhysicalDown = isDown Then
            Return
        End If

        _omrObjectSnapAltPhysicalDown = isDown

        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.SetRuntimeObjectSnapModifierActive(isDown)
        End If
    End Sub

    ''' <summary>
    ''' When the window loses focus, Alt's key-up may go to another window. Clearing the state here
    ''' stops the modifier from staying active.
    ''' </summary>
    Private Sub FormOMRDesigner_ObjectSnapDeactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        SetObjectSnapPhysicalAltState(False)
    End Sub

    ''' <summary>
    ''' Flips only the manual part of the snap state; move or resize mode can still keep snap on
    ''' after the user turns it off.
    ''' </summary>
    Private Sub OMRObjectSnapButton_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        _omrObjectSnapManuallyEnabled = Not _omrObjectSnapManuallyEnabled
        RefreshObjectSnapActivationForManipulation()
    End Sub

    ''' <summary>
    ''' Example: manual off and move on gives True. Later, with move turned off and resize also off,
    ''' it gives False and snap is disabled. The designer is told only when its state differs from
    ''' the computed one.
    ''' </summary>
    Private Sub RefreshObjectSnapActivationForManipulation()
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        Dim shouldEnableSnap As Boolean =
        _omrObjectSnapManuallyEnabled OrElse
        _omrMoveModeEnabled OrElse
        _omrResizeModeEnabled

        If UserControlomrPageDesigner1.RuntimeObjectSnapEnabled = shouldEnableSnap Then
            Return
        End If

        UserControlomrPageDesigner1.SetRuntimeObjectSnapEnabled(shouldEnableSnap)
    End Sub

    ''' <summary>
    ''' The designer may raise this off the UI thread. BeginInvoke marshals the icon update onto the
    ''' form's thread instead of touching the button directly.
    ''' </summary>
    Private Sub OMRPageDesigner_RuntimeObjectSnapStateChanged(sender As Object, e As OMRObjectSnapStateChangedEventArgs)
        If e Is Nothing OrElse Me.IsDisposed Then
            Return
        End If

        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(
                Sub()
                    ApplyObjectSnapButtonVisual(e.IsArmed, e.Mode)
                End Sub))
            Return
        End If

        ApplyObjectSnapButtonVisual(e.IsArmed, e.Mode)
    End Sub

    ''' <summary>
    ''' The active flag is set every time, but the bitmap is rebuilt only when enabled, mode or
    ''' first use changes, or the image is missing. This avoids decoding a new icon on each state
    ''' event.
    ''' </summary>
    Private Sub ApplyObjectSnapButtonVisual(enabled As Boolean, mode As OMRObjectSnapMode)
        If _omrObjectSnapButton Is Nothing Then
            Return
        End If

        _omrObjectSnapButton.IsActive = enabled

        If Not _omrObjectSnapVisualInitialized OrElse
       _omrObjectSnapVisualEnabled <> enabled OrElse
       _omrObjectSnapVisualMode <> mode OrElse
       _omrObjectSnapButton.ToolImage Is Nothing Then
            Dim visualImage As Image = Nothing
            ' Only an armed Unified mode gets the active icon; every other mode, and any decode
            ' that yields nothing, falls back to the plain icon.
            If enabled AndAlso mode = OMRObjectSnapMode.Unified Then
                visualImage = CreateEmbeddedActiveObjectSnapIcon()
            End If

            If visualImage Is Nothing Then
                visualImage = CreateEmbeddedObjectSnapIcon()
            End If

            _omrObjectSnapButton.ToolImage = visualImage
            _omrObjectSnapVisualEnabled = enabled
            _omrObjectSnapVisualMode = mode
            _omrObjectSnapVisualInitialized = True
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank name, a missing file, or a file that cannot be read or decoded.
    ''' Callers must handle a missing icon.
    ''' </summary>
    Private Shared Function LoadObjectSnapModifierIcon(fileName As String) As Image
        Dim iconPath As String = ResolveObjectSnapModifierIconPath(fileName)
        If String.IsNullOrWhiteSpace(iconPath) OrElse Not File.Exists(iconPath) Then
            Return Nothing
        End If

        Try
            ' FileShare.ReadWrite lets the icon be read even while another process holds it open
            ' for writing.
            Using stream = New FileStream(iconPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sourceImage = Image.FromStream(stream)
                    ' The image is copied into a new Bitmap because an image made by
                    ' Image.FromStream needs its stream for its whole life. The copy outlives both
                    ' Using blocks.
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch ex As IOException
            Return Nothing
        Catch ex As ArgumentException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks in the Icons folder under AppContext.BaseDirectory, then under
    ''' Application.StartupPath. When neither holds the file it still returns the first path, so the
    ''' caller's File.Exists check decides.
    ''' </summary>
    Private Shared Function ResolveObjectSnapModifierIconPath(fileName As String) As String
        If String.IsNullOrWhiteSpace(fileName) Then
            Return String.Empty
        End If

        Dim appIconPath As String = Path.Combine(AppContext.BaseDirectory, "Icons", fileName)
        If File.Exists(appIconPath) Then
            Return appIconPath
        End If

        Dim startupIconPath As String = Path.Combine(Application.StartupPath, "Icons", fileName)
        If File.Exists(startupIconPath) Then
            Return startupIconPath
        End If

        Return appIconPath
    End Function

    ''' <summary>
    ''' Decodes the embedded active icon and copies it into a Bitmap that does not depend on the
    ''' closed MemoryStream; each call returns a new image.
    ''' </summary>
    Private Shared Function CreateEmbeddedActiveObjectSnapIcon() As Image
        Dim buffer = Convert.FromBase64String(EmbeddedObjectSnapActiveIconBase64)
        Using stream As New MemoryStream(buffer, False)
            Using sourceImage As Image = Image.FromStream(stream)
                Return New Bitmap(sourceImage)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Same decode-and-copy as the active icon, for the neutral icon used in every other state.
    ''' </summary>
    Private Shared Function CreateEmbeddedObjectSnapIcon() As Image
        Dim buffer = Convert.FromBase64String(EmbeddedObjectSnapIconBase64)
        Using stream As New MemoryStream(buffer, False)
            Using sourceImage As Image = Image.FromStream(stream)
                Return New Bitmap(sourceImage)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Undoes what InstallObjectSnapTool set up. Removing the message filter matters most: the
    ''' filter is registered with the Application, so it would otherwise keep receiving messages
    ''' after this form closes.
    ''' </summary>
    Private Sub FormOMRDesigner_DisposeObjectSnap(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso _omrObjectSnapStateHooked Then
            RemoveHandler UserControlomrPageDesigner1.RuntimeObjectSnapStateChanged,
            AddressOf OMRPageDesigner_RuntimeObjectSnapStateChanged
            _omrObjectSnapStateHooked = False
        End If

        If _omrObjectSnapButton IsNot Nothing Then
            RemoveHandler _omrObjectSnapButton.Click, AddressOf OMRObjectSnapButton_Click
        End If

        If _omrObjectSnapAltFilter IsNot Nothing Then
            Application.RemoveMessageFilter(_omrObjectSnapAltFilter)
            _omrObjectSnapAltFilter = Nothing
        End If

        _omrObjectSnapAltPhysicalDown = False
    End Sub


#Region " Open Template JSON Restore Layer "

    ''' <summary>
    ''' Records the project that is current at load time. The first Open click is then only treated
    ''' as a change if it replaces that project.
    ''' </summary>
    Private Sub OMRRESTORE_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        OMRRESTORE_LastObservedTemplateProject = _currentTemplateProject
        OMRRESTORE_InstallCommandHandlers()
    End Sub

    ''' <summary>
    ''' The open command is found as "ButtonOpenTemplate", falling back to "Button1". Removing
    ''' before adding keeps a single subscription on repeated calls.
    ''' </summary>
    Private Sub OMRRESTORE_InstallCommandHandlers()
        If OMRRESTORE_CommandInstalled Then Exit Sub

        Dim openButton As Button = TryCast(OMRRESTORE_FindControlRecursive(Me, "ButtonOpenTemplate"), Button)
        If openButton Is Nothing Then
            openButton = TryCast(OMRRESTORE_FindControlRecursive(Me, "Button1"), Button)
        End If

        If openButton IsNot Nothing Then
            RemoveHandler openButton.Click, AddressOf OMRRESTORE_OpenTemplate_AfterExistingHandler
            AddHandler openButton.Click, AddressOf OMRRESTORE_OpenTemplate_AfterExistingHandler
        End If

        Dim newButton As Button = TryCast(OMRRESTORE_FindControlRecursive(Me, "ButtonNewTemplate"), Button)
        If newButton IsNot Nothing Then
            RemoveHandler newButton.Click, AddressOf OMRRESTORE_NewTemplate_AfterExistingHandler
            AddHandler newButton.Click, AddressOf OMRRESTORE_NewTemplate_AfterExistingHandler
        End If

        ' Only a found open button marks the layer installed. Without one a later call retries,
        ' and it may add the new-template handler again, but remove-then-add keeps it single.
        OMRRESTORE_CommandInstalled = openButton IsNot Nothing
    End Sub

    ''' <summary>
    ''' Runs after the new-template handler and records the project it produced, so the next Open
    ''' click compares against that project.
    ''' </summary>
    Private Sub OMRRESTORE_NewTemplate_AfterExistingHandler(sender As Object, e As EventArgs)
        OMRRESTORE_LastObservedTemplateProject = _currentTemplateProject
    End Sub

    ''' <summary>
    ''' Runs after the Open button's other handlers. If the project reference did not change, the
    ''' dialog was cancelled or failed and nothing is restored.
    ''' </summary>
    Private Sub OMRRESTORE_OpenTemplate_AfterExistingHandler(sender As Object, e As EventArgs)
        If Object.ReferenceEquals(_currentTemplateProject, OMRRESTORE_LastObservedTemplateProject) Then
            Exit Sub
        End If

        OMRRESTORE_LastObservedTemplateProject = _currentTemplateProject

        ' Question papers are skipped; only an answer sheet's ObjectsJson is reapplied to the page
        ' surface here.
        If _currentTemplateProject Is Nothing OrElse _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            Exit Sub
        End If

        Try
            OMRRESTORE_ApplyObjectsJsonToDesigner()
        Catch ex As Exception
            MessageBox.Show(
            Me,
            OMRMessageBoxText.F("M036", "The template metadata was opened, but the saved page layout could not be restored.\n\n{0}", ex.Message),
            OMRMessageBoxText.T("M037", "Open Template"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the field first and falls back to a search by name. Without a designer or page surface
    ''' it throws, and the caller shows the restore error.
    ''' </summary>
    Private Sub OMRRESTORE_ApplyObjectsJsonToDesigner()
        Dim designer As UserControlOMRPageDesigner = UserControlomrPageDesigner1

        If designer Is Nothing Then
            designer = TryCast(OMRRESTORE_FindControlRecursive(Me, "UserControlomrPageDesigner1"), UserControlOMRPageDesigner)
        End If

        If designer Is Nothing OrElse designer.PageSurface Is Nothing Then
            Throw New InvalidOperationException("The OMR page designer is not available.")
        End If

        Dim objectsJson As String = If(_currentTemplateProject.ObjectsJson, String.Empty).Trim()

        ' Whitespace, empty or "[]" ObjectsJson counts as no layout. The page is cleared and given
        ' the profile matching SheetType, so a half-A4 template does not open as full A4.
        If objectsJson.Length = 0 OrElse String.Equals(objectsJson, "[]", StringComparison.Ordinal) Then
            designer.PageSurface.ClearPage()

            If _currentTemplateProject.SheetType = OMRTemplateSheetType.HalfA4 Then
                designer.PageSurface.PageProfile = OMRPageProfile.A4Half
            Else
                designer.PageSurface.PageProfile = OMRPageProfile.A4Full
            End If
        Else
            ' A stored layout is handed to the page surface as it is; errors from it reach the
            ' caller's message box.
            designer.PageSurface.LoadLayoutFromJson(objectsJson)
        End If

        designer.Visible = True
        designer.Enabled = True
        designer.BringToFront()
        designer.Refresh()
    End Sub

    ''' <summary>
    ''' Same search as FindControlRecursive, but a null, empty or whitespace name returns Nothing at
    ''' once.
    ''' </summary>
    Private Function OMRRESTORE_FindControlRecursive(rootControl As Control, controlName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(controlName) Then
            Return Nothing
        End If

        If String.Equals(rootControl.Name, controlName, StringComparison.OrdinalIgnoreCase) Then
            Return rootControl
        End If

        For Each child As Control In rootControl.Controls
            Dim foundControl As Control = OMRRESTORE_FindControlRecursive(child, controlName)

            If foundControl IsNot Nothing Then
                Return foundControl
            End If
        Next

        Return Nothing
    End Function

#End Region

#Region " Template Save And Open Command Layer "

    ''' <summary>
    ''' True once a snapshot of the saved document exists. Without it, dirty checks report clean.
    ''' </summary>
    Private OMRTP_HasSavedLayoutBaseline As Boolean
    ''' <summary>
    ''' Set only for question papers, once their linked answer sheet has been snapshotted.
    ''' </summary>
    Private OMRTP_HasLinkedAnswerSheetBaseline As Boolean
    ''' <summary>
    ''' Set while a document is being loaded, so change events raised by the load do not refresh the
    ''' title.
    ''' </summary>
    Private OMRTP_IsApplyingDocumentTransition As Boolean
    ''' <summary>
    ''' Keeps the form Load handler from being wired more than once.
    ''' </summary>
    Private OMRTP_CommandBridgeInstalled As Boolean
    ''' <summary>
    ''' Keeps the closing guard single; the layout and question paper hook flags below do the same
    ''' for their change events.
    ''' </summary>
    Private OMRTP_FormClosingGuardInstalled As Boolean
    Private OMRTP_LayoutChangedHookInstalled As Boolean
    Private OMRTP_QuestionPaperChangedHookInstalled As Boolean
    ''' <summary>
    ''' Appended to the template file name without its extension to name the gallery thumbnail.
    ''' </summary>
    Private Const OMRTP_TemplateThumbnailSuffix As String = ".thumbnail.png"

    ''' <summary>
    ''' A failed open is reported here. Validation throws before the document is replaced, so on
    ''' those errors the previous template stays open.
    ''' </summary>
    Private Sub OMRTP_OpenTemplate_Click(sender As Object, e As EventArgs)
        If Not OMRTP_ConfirmCanAbandonCurrentTemplate("opening another template") Then
            Return
        End If

        Using dialog As New FormOpenTemplate()
            If dialog.ShowDialog(Me) <> DialogResult.OK OrElse dialog.SelectedTemplate Is Nothing Then
                Return
            End If

            Try
                OMRTP_OpenTemplateProject(dialog.SelectedTemplate, dialog.SelectedTemplateFilePath)
            Catch ex As Exception
                OMRTP_ShowTemplateError(OMRMessageBoxText.T("M163", "The template could not be opened."), OMRMessageBoxText.T("M037", "Open Template"), ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Everything read from the file is validated before the open document is replaced. A question
    ''' paper loads its paper into the question paper designer and its linked answer sheet into the
    ''' page surface; an answer sheet loads its layout into the page surface.
    ''' </summary>
    Private Sub OMRTP_OpenTemplateProject(templateProject As OMRTemplateProject, templateFilePath As String)
        ' All validation and JSON preparation happen before the first assignment to
        ' _currentTemplateProject.
        Dim isQuestionPaper As Boolean = templateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper
        Dim layoutJson As String

        If isQuestionPaper Then
            OMRTP_ValidateQuestionPaperJson(templateProject.QuestionPaperJson)
            layoutJson = OMRTP_GetValidatedQuestionPaperCompanionLayout(templateProject)
        Else
            ' An answer sheet with no layout, or "[]", gets a fresh empty page for its sheet type
            ' instead of an empty string.
            layoutJson = If(templateProject.ObjectsJson, String.Empty).Trim()
            If layoutJson.Length = 0 OrElse String.Equals(layoutJson, "[]", StringComparison.Ordinal) Then
                layoutJson = OMRTP_CreateBlankTemplateJson(templateProject.SheetType)
            End If
        End If

        ' The flag is cleared in Finally, so a load that throws cannot leave change tracking
        ' switched off.
        OMRTP_IsApplyingDocumentTransition = True
        Try
            _currentTemplateProject = templateProject
            OMRTP_CurrentTemplateFilePath = If(templateFilePath, String.Empty)
            ApplyActiveTemplateToDesigner()

            If isQuestionPaper Then
                OMRTP_GetQuestionPaperDesigner().LoadDocumentJson(templateProject.QuestionPaperJson)
            End If

            OMRTP_GetPageSurface().LoadLayoutFromJson(layoutJson)
            If UserControlomrPageDesigner1 IsNot Nothing Then
                ' Undo history is reset after the load, so the loaded layout cannot be undone back
                ' to the previous template.
                UserControlomrPageDesigner1.ResetUndoRedoHistory()
            End If
        Finally
            OMRTP_IsApplyingDocumentTransition = False
        End Try

        ' The baseline is taken after the flag is cleared and the content loaded. The freshly
        ' opened document therefore compares as clean.
        OMRTP_CaptureSavedBaseline()
    End Sub

    ''' <summary>
    ''' Returns False when the user cancels the name dialog or declines to overwrite another
    ''' template. Save errors reach the caller; the template keeps its previous name then.
    ''' </summary>
    Private Function OMRTP_SaveTemplateAs(showSuccessMessage As Boolean) As Boolean
        ' With no open template there is nothing to save, and False is returned.
        If _currentTemplateProject Is Nothing Then
            Return False
        End If

        Dim newName As String

        Using dialog As New FormSaveAsTemplate(_currentTemplateProject.TemplateName)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            newName = dialog.TemplateName
        End Using

        ' A name that sanitizes to nothing cannot form a file name and is rejected before any path
        ' is built.
        If OMRTemplateStorage.SanitizeFileName(newName).Length = 0 Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M042", "The template name is invalid."), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Dim newFullPath As String = Path.GetFullPath(OMRTemplateStorage.BuildTemplateFilePath(newName))
        ' Full paths are compared case-insensitively. Re-saving under the current name, even with
        ' different letter case, counts as the same file and asks nothing.
        Dim isCurrentFile As Boolean = Not String.IsNullOrWhiteSpace(OMRTP_CurrentTemplateFilePath) AndAlso
            String.Equals(Path.GetFullPath(OMRTP_CurrentTemplateFilePath), newFullPath, StringComparison.OrdinalIgnoreCase)

        ' Overwrite is asked only for a different existing file, and No is the default button.
        If Not isCurrentFile AndAlso File.Exists(newFullPath) AndAlso
           MessageBox.Show(Me, OMRMessageBoxText.T("M050", "A template with this name already exists.\n\nDo you want to overwrite it?"), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return False
        End If

        ' The new name is set before writing so the file holds it; on any failure the old name is
        ' put back and the exception rethrown.
        Dim originalName As String = _currentTemplateProject.TemplateName
        _currentTemplateProject.TemplateName = newName

        Try
            OMRTP_SaveTemplateToPath(newFullPath)
        Catch
            _currentTemplateProject.TemplateName = originalName
            Throw
        End Try

        If showSuccessMessage Then
            MessageBox.Show(Me, OMRMessageBoxText.F("M051", "Template saved successfully as:\n{0}", newName), OMRMessageBoxText.T("M043", "Save As"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return True
    End Function

    ''' <summary>
    ''' The licence is checked before anything is written; a blocked save throws with the block
    ''' explanation, which the callers show in their error box.
    ''' </summary>
    Private Sub OMRTP_SaveTemplateToPath(templateFilePath As String)
        ' Observe is recorded for every save attempt, including blocked ones.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.Save")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "Template.Save") Then
            Throw New InvalidOperationException(OMRLicenseOperationMonitor.BlockExplanation)
        End If

        ' Reached only when the licence allows the save.
        OMRTP_WriteTemplateFile(templateFilePath)
    End Sub

    ''' <summary>
    ''' Stores the designers' current content in the project, writes it, then makes the written
    ''' state the saved baseline, drops this session's recovery snapshots and refreshes the
    ''' gallery thumbnail.
    ''' </summary>
    Private Sub OMRTP_WriteTemplateFile(templateFilePath As String)
        ' Steps run in this order: snapshot, write, then path, baseline, recovery and thumbnail. A
        ' failed write leaves the path and baseline unchanged, so the document stays dirty.
        If _currentTemplateProject Is Nothing Then
            Throw New InvalidOperationException("No template is open.")
        End If

        Dim fullPath As String = Path.GetFullPath(templateFilePath)

        ' A question paper stores its paper in QuestionPaperJson and its linked answer sheet in
        ' ObjectsJson. Any other type stores only its page layout in ObjectsJson.
        If _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            _currentTemplateProject.QuestionPaperJson = OMRTP_GetCurrentDocumentSnapshot()
            _currentTemplateProject.ObjectsJson = OMRTP_GetCurrentLinkedAnswerSheetSnapshot()
        Else
            _currentTemplateProject.ObjectsJson = OMRTP_GetCurrentDocumentSnapshot()
        End If

        OMRTemplateStorage.SaveTemplate(_currentTemplateProject, fullPath)
        OMRTP_CurrentTemplateFilePath = fullPath
        OMRTP_CaptureSavedBaseline()
        OMRASR_OnManualSaveCommitted()
        ' The thumbnail refresh is started and not awaited, so the save returns before the
        ' thumbnail is written.
        Dim thumbnailTask As Task = OMRTP_RefreshTemplateThumbnailAsync(fullPath)
    End Sub

    ''' <summary>
    ''' The exception message, when present, follows the message after a blank line.
    ''' </summary>
    Private Sub OMRTP_ShowTemplateError(message As String, title As String, ex As Exception)
        Dim detail As String = If(ex Is Nothing, String.Empty, Environment.NewLine & Environment.NewLine & ex.Message)
        MessageBox.Show(Me, message & detail, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Example: "OMR Sheet Designer - Quiz 1 [Question Paper *]", where the star marks unsaved
    ''' changes. Without an open template the title is the program name alone.
    ''' </summary>
    Private Sub OMRTP_UpdateWindowTitle()
        ' Both _isTemplateOpen and a project are needed before a name is shown.
        If Not _isTemplateOpen OrElse _currentTemplateProject Is Nothing Then
            Text = "OMR Sheet Designer"
            Return
        End If

        ' A blank or whitespace name shows as "Untitled"; other names are trimmed.
        Dim templateName As String = If(String.IsNullOrWhiteSpace(_currentTemplateProject.TemplateName), "Untitled", _currentTemplateProject.TemplateName.Trim())
        Text = "OMR Sheet Designer - " & templateName & " [" &
            GetDocumentTypeDisplayName(_currentTemplateProject.DocumentType) &
            If(OMRTP_IsCurrentTemplateDirty(), " *", String.Empty) & "]"
    End Sub

    ''' <summary>
    ''' The JSON of an empty page for the given sheet type, as the page surface exports it.
    ''' </summary>
    Private Function OMRTP_CreateBlankTemplateJson(sheetType As OMRTemplateSheetType) As String
        ' A new, unattached surface is used, so the exported JSON reflects only the chosen profile
        ' and the page designer is not touched.
        Dim blankSurface As New OMRPageSurface()
        blankSurface.PageProfile = If(sheetType = OMRTemplateSheetType.HalfA4, OMRPageProfile.A4Half, OMRPageProfile.A4Full)
        Return blankSurface.ExportLayoutToJson()
    End Function

    ''' <summary>
    ''' Loads the new document's layout into the page surface with a fresh undo history, binds the
    ''' document to the given path (empty for a document never saved) and takes the result as the
    ''' saved baseline.
    ''' </summary>
    Private Sub OMRTP_CommitNewTemplateDocument(templateFilePath As String, layoutJson As String)
        ' The layout is loaded with change events muted, the same way as in
        ' OMRTP_OpenTemplateProject.
        OMRTP_IsApplyingDocumentTransition = True
        Try
            OMRTP_GetPageSurface().LoadLayoutFromJson(layoutJson)
            If UserControlomrPageDesigner1 IsNot Nothing Then
                UserControlomrPageDesigner1.ResetUndoRedoHistory()
            End If
        Finally
            OMRTP_IsApplyingDocumentTransition = False
        End Try

        ' ObjectsJson and the path are set only after the load succeeds. The baseline is then
        ' taken from the loaded surface.
        _currentTemplateProject.ObjectsJson = layoutJson
        OMRTP_CurrentTemplateFilePath = If(templateFilePath, String.Empty)
        OMRTP_CaptureSavedBaseline()
    End Sub

    ''' <summary>
    ''' Makes sure the page designer exists; throws rather than returning Nothing, so callers can
    ''' use the result directly.
    ''' </summary>
    Private Function OMRTP_GetPageSurface() As OMRPageSurface
        Dim designer As UserControlOMRPageDesigner = EnsureOMRPageDesignerIsAvailable()

        If designer Is Nothing OrElse designer.PageSurface Is Nothing Then
            Throw New InvalidOperationException("The OMR page designer is not available.")
        End If

        Return designer.PageSurface
    End Function

    ''' <summary>
    ''' Applies the rule the question paper designer loads by: a JSON object whose Pages array holds
    ''' at least one page. Throws InvalidDataException otherwise, without touching the designer.
    ''' </summary>
    Private Shared Sub OMRTP_ValidateQuestionPaperJson(questionPaperJson As String)
        ' Null, empty and whitespace JSON fail before parsing.
        If String.IsNullOrWhiteSpace(questionPaperJson) Then
            Throw New InvalidDataException("The Question Paper document is empty.")
        End If

        Try
            Using document As JsonDocument = JsonDocument.Parse(questionPaperJson)
                ' Example: {"pages":[{}]} passes because the name match ignores case. {"Pages":[]}
                ' and a root array both fall through to the "no pages" exception.
                If document.RootElement.ValueKind = JsonValueKind.Object Then
                    For Each documentProperty As JsonProperty In document.RootElement.EnumerateObject()
                        If String.Equals(documentProperty.Name, "Pages", StringComparison.OrdinalIgnoreCase) AndAlso
                           documentProperty.Value.ValueKind = JsonValueKind.Array AndAlso
                           documentProperty.Value.GetArrayLength() > 0 Then
                            Return
                        End If
                    Next
                End If
            End Using
        Catch ex As JsonException
            ' Parse errors are rewrapped as InvalidDataException with the original kept as the
            ' inner exception.
            Throw New InvalidDataException("The Question Paper document is not valid JSON.", ex)
        End Try

        Throw New InvalidDataException("The Question Paper document does not contain any pages.")
    End Sub

    ''' <summary>
    ''' The answer sheet linked to a question paper, loaded into a throwaway page surface and
    ''' re-exported. No linked layout gives an empty full A4 page.
    ''' </summary>
    Private Function OMRTP_GetValidatedQuestionPaperCompanionLayout(templateProject As OMRTemplateProject) As String
        ' Empty or "[]" gives the same blank full A4 page a new question paper gets.
        Dim layoutJson As String = If(templateProject.ObjectsJson, String.Empty).Trim()

        If layoutJson.Length = 0 OrElse String.Equals(layoutJson, "[]", StringComparison.Ordinal) Then
            Return OMRTP_CreateBlankTemplateJson(OMRTemplateSheetType.FullA4)
        End If

        ' Loading into a throwaway surface means a layout that fails to load throws before the
        ' open document changes. The re-export is what actually gets loaded.
        Dim validationSurface As New OMRPageSurface()
        validationSurface.LoadLayoutFromJson(layoutJson)
        Return validationSurface.ExportLayoutToJson()
    End Function

    ''' <summary>
    ''' The gallery's thumbnail beside the template: "Exam1.omrtemplate" pairs with
    ''' "Exam1.thumbnail.png".
    ''' </summary>
    Private Shared Function OMRTP_GetTemplateThumbnailPath(templateFilePath As String) As String
        ' GetFullPath makes a relative template path resolve against the current directory, so the
        ' thumbnail lands beside the actual file.
        Dim folderPath As String = Path.GetDirectoryName(Path.GetFullPath(templateFilePath))
        Return Path.Combine(folderPath, Path.GetFileNameWithoutExtension(templateFilePath) & OMRTP_TemplateThumbnailSuffix)
    End Function

    ''' <summary>
    ''' Can be called more than once. The flag and remove-then-add keep the Load handler single, and
    ''' the wiring calls below are safe to repeat.
    ''' </summary>
    Private Sub InstallOpenTemplateCommand()
        If Not OMRTP_CommandBridgeInstalled Then
            OMRTP_CommandBridgeInstalled = True
            RemoveHandler Me.Load, AddressOf OMRTP_Form_Load
            AddHandler Me.Load, AddressOf OMRTP_Form_Load
        End If

        OMRTP_WireTemplateCommands()
        OMRTP_EnsureDocumentTracking()
        OMRTP_UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' Wiring is repeated at load because controls searched for earlier may only exist now. A
    ''' baseline is captured only if none exists yet, so one set by an earlier open or new is kept.
    ''' </summary>
    Private Sub OMRTP_Form_Load(sender As Object, e As EventArgs)
        OMRTP_WireTemplateCommands()
        OMRTP_EnsureDocumentTracking()

        If Not OMRTP_HasSavedLayoutBaseline Then
            OMRTP_CaptureSavedBaseline()
        Else
            OMRTP_UpdateWindowTitle()
        End If
    End Sub

    ''' <summary>
    ''' Both Save As names are wired to the same handler, so whichever of the two controls exists
    ''' gets it.
    ''' </summary>
    Private Sub OMRTP_WireTemplateCommands()
        OMRTP_WireClickCommand("ButtonOpenTemplate", AddressOf OMRTP_OpenTemplate_Click)
        OMRTP_WireClickCommand("ButtonSaveTemplate", AddressOf OMRTP_SaveTemplate_Click)
        OMRTP_WireClickCommand("ButtonSaveTemplateAs", AddressOf OMRTP_SaveTemplateAs_Click)
        OMRTP_WireClickCommand("ButtonSaveAsTemplate", AddressOf OMRTP_SaveTemplateAs_Click)
    End Sub

    ''' <summary>
    ''' Controls are searched first; only when none matches is a ToolStrip item with that name
    ''' looked for. Remove-then-add stops a handler firing twice after repeated wiring.
    ''' </summary>
    Private Sub OMRTP_WireClickCommand(objectName As String, handler As EventHandler)
        Dim targetControl As Control = FindControlRecursive(Me, objectName)

        If targetControl IsNot Nothing Then
            RemoveHandler targetControl.Click, handler
            AddHandler targetControl.Click, handler
            Return
        End If

        Dim targetItem As ToolStripItem = FindPdfExportToolStripItemByName(Me, objectName)

        If targetItem IsNot Nothing Then
            RemoveHandler targetItem.Click, handler
            AddHandler targetItem.Click, handler
        End If
    End Sub

    ''' <summary>
    ''' Each hook has its own flag. A designer that does not exist yet is simply skipped, and a
    ''' later call hooks it once it appears.
    ''' </summary>
    Private Sub OMRTP_EnsureDocumentTracking()
        If Not OMRTP_FormClosingGuardInstalled Then
            RemoveHandler Me.FormClosing, AddressOf OMRTP_FormClosingGuard
            AddHandler Me.FormClosing, AddressOf OMRTP_FormClosingGuard
            OMRTP_FormClosingGuardInstalled = True
        End If

        If Not OMRTP_LayoutChangedHookInstalled AndAlso
           UserControlomrPageDesigner1 IsNot Nothing AndAlso
           UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
            AddHandler UserControlomrPageDesigner1.PageSurface.LayoutChanged, AddressOf OMRTP_PageSurface_LayoutChanged
            OMRTP_LayoutChangedHookInstalled = True
        End If

        Dim questionPaperDesigner As UserControlQuestionPaperDesigner = Me.QuestionPaperDesigner

        If Not OMRTP_QuestionPaperChangedHookInstalled AndAlso questionPaperDesigner IsNot Nothing Then
            ' Question paper edits are tracked through the designer's undo/redo history event, not
            ' a layout event.
            AddHandler questionPaperDesigner.UndoRedoHistoryChanged, AddressOf OMRTP_QuestionPaperChanged
            OMRTP_QuestionPaperChangedHookInstalled = True
        End If
    End Sub

    ''' <summary>
    ''' Prefers the existing designer and only asks for it to be made available when the field is
    ''' empty.
    ''' </summary>
    Private Function OMRTP_GetQuestionPaperDesigner() As UserControlQuestionPaperDesigner
        If QuestionPaperDesigner IsNot Nothing Then
            Return QuestionPaperDesigner
        End If

        Return EnsureQuestionPaperDesignerIsAvailable()
    End Function

    ''' <summary>
    ''' The main document's JSON: the paper for question papers, the page layout for everything
    ''' else, including when no project is open.
    ''' </summary>
    Private Function OMRTP_GetCurrentDocumentSnapshot() As String
        If _currentTemplateProject IsNot Nothing AndAlso _
       _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            Dim paperDesigner As UserControlQuestionPaperDesigner = OMRTP_GetQuestionPaperDesigner()

            If paperDesigner Is Nothing Then
                Throw New InvalidOperationException("The Question Paper designer is not available.")
            End If

            Return paperDesigner.ExportDocumentJson()
        End If

        Return OMRTP_GetPageSurface().ExportLayoutToJson()
    End Function

    ''' <summary>
    ''' An empty string for anything but a question paper. For a question paper it is the page
    ''' surface layout that serves as its answer sheet.
    ''' </summary>
    Private Function OMRTP_GetCurrentLinkedAnswerSheetSnapshot() As String
        If _currentTemplateProject Is Nothing OrElse _
       _currentTemplateProject.DocumentType <> OMRTemplateDocumentType.QuestionPaper Then
            Return String.Empty
        End If

        Return OMRTP_GetPageSurface().ExportLayoutToJson()
    End Function

    ''' <summary>
    ''' Answer sheets clear this baseline, so only question papers compare a second snapshot when
    ''' checking dirtiness.
    ''' </summary>
    Private Sub OMRTP_CaptureLinkedAnswerSheetBaseline()
        If _currentTemplateProject Is Nothing OrElse _
       _currentTemplateProject.DocumentType <> OMRTemplateDocumentType.QuestionPaper Then
            OMRTP_SavedLinkedAnswerSheetSnapshot = String.Empty
            OMRTP_HasLinkedAnswerSheetBaseline = False
            Return
        End If

        OMRTP_SavedLinkedAnswerSheetSnapshot = OMRTP_GetCurrentLinkedAnswerSheetSnapshot()
        OMRTP_HasLinkedAnswerSheetBaseline = True
    End Sub

    ''' <summary>
    ''' Changes raised while a document is loading are ignored. Otherwise each change re-evaluates
    ''' the dirty star.
    ''' </summary>
    Private Sub OMRTP_PageSurface_LayoutChanged(sender As Object, e As EventArgs)
        If OMRTP_IsApplyingDocumentTransition Then
            Return
        End If

        OMRTP_UpdateWindowTitle()
    End Sub

    Private Sub OMRTP_QuestionPaperChanged(sender As Object, e As EventArgs)
        If OMRTP_IsApplyingDocumentTransition Then
            Return
        End If

        OMRTP_UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' If a snapshot cannot be taken, every baseline is cleared. OMRTP_IsCurrentTemplateDirty then
    ''' reports clean rather than prompting against a half-recorded state.
    ''' </summary>
    Private Sub OMRTP_CaptureSavedBaseline()
        Try
            OMRTP_SavedLayoutSnapshot = OMRTP_GetCurrentDocumentSnapshot()
            OMRTP_CaptureLinkedAnswerSheetBaseline()
            OMRTP_HasSavedLayoutBaseline = True
        Catch
            OMRTP_HasSavedLayoutBaseline = False
            OMRTP_SavedLayoutSnapshot = String.Empty
            OMRTP_SavedLinkedAnswerSheetSnapshot = String.Empty
            OMRTP_HasLinkedAnswerSheetBaseline = False
        End Try

        OMRTP_UpdateWindowTitle()
    End Sub

    ''' <summary>
    ''' Ordinal comparison of fresh exports with the saved ones. An edit that is undone back to the
    ''' saved JSON counts as clean again.
    ''' </summary>
    Private Function OMRTP_IsCurrentTemplateDirty() As Boolean
        If Not _isTemplateOpen OrElse Not OMRTP_HasSavedLayoutBaseline Then
            Return False
        End If

        Try
            If Not String.Equals(OMRTP_GetCurrentDocumentSnapshot(), OMRTP_SavedLayoutSnapshot, StringComparison.Ordinal) Then
                Return True
            End If

            If _currentTemplateProject IsNot Nothing AndAlso _
           _currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                ' A question paper whose answer sheet was never baselined is treated as changed.
                If Not OMRTP_HasLinkedAnswerSheetBaseline Then
                    Return True
                End If

                Return Not String.Equals(
                    OMRTP_GetCurrentLinkedAnswerSheetSnapshot(),
                    OMRTP_SavedLinkedAnswerSheetSnapshot,
                    StringComparison.Ordinal)
            End If

            Return False
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' True means the caller may replace or close the document. A clean document, or choosing No,
    ''' discards this session's recovery data unless cleanupRecoveryBeforeTransition is False. Yes
    ''' depends on the save succeeding, and Cancel returns False.
    ''' </summary>
    Private Function OMRTP_ConfirmCanAbandonCurrentTemplate(
        actionDescription As String,
        Optional cleanupRecoveryBeforeTransition As Boolean = True) As Boolean
        If Not OMRTP_IsCurrentTemplateDirty() Then
            If cleanupRecoveryBeforeTransition Then
                OMRASR_OnDocumentDiscarded()
            End If

            Return True
        End If

        Dim choice As DialogResult = MessageBox.Show(
        Me,
        OMRMessageBoxText.F("M038", "The current template has unsaved changes.\n\nDo you want to save them before {0}?\n\nYes = Save\nNo = Don't Save\nCancel = Keep editing", actionDescription),
        OMRMessageBoxText.T("M039", "Unsaved Changes"),
        MessageBoxButtons.YesNoCancel,
        MessageBoxIcon.Warning,
        MessageBoxDefaultButton.Button1)

        Select Case choice
            Case DialogResult.Yes
                Return OMRTP_SaveCurrentTemplateForGuard()
            Case DialogResult.No
                If cleanupRecoveryBeforeTransition Then
                    OMRASR_OnDocumentDiscarded()
                End If

                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Never throws: errors are shown and turn into False. An untitled document goes through Save
    ''' As without a success message, and cancelling that dialog also gives False.
    ''' </summary>
    Private Function OMRTP_SaveCurrentTemplateForGuard() As Boolean
        Try
            If String.IsNullOrWhiteSpace(OMRTP_CurrentTemplateFilePath) Then
                Return OMRTP_SaveTemplateAs(False)
            End If

            OMRTP_SaveTemplateToPath(OMRTP_CurrentTemplateFilePath)
            Return True
        Catch ex As Exception
            OMRTP_ShowTemplateError(OMRMessageBoxText.T("M161", "The template could not be saved. The requested action was canceled."), "Save Template", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If a user-initiated close arrives already cancelled, the cancellation is cleared, so the
    ''' unsaved-changes prompt below decides the outcome.
    ''' </summary>
    Private Sub OMRTP_FormClosingGuard(sender As Object, e As FormClosingEventArgs)
        If e Is Nothing Then
            Return
        End If

        If e.CloseReason = CloseReason.UserClosing AndAlso e.Cancel Then
            e.Cancel = False
        End If

        If e.Cancel Then
            Return
        End If

        ' Recovery cleanup is not done inside the prompt; it runs in OMRASR_OnFormClosingConfirmed
        ' only once the close is confirmed.
        If Not OMRTP_ConfirmCanAbandonCurrentTemplate("closing OMR Sheet Designer", False) Then
            e.Cancel = True
        Else
            OMRASR_OnFormClosingConfirmed()
        End If
    End Sub

    ''' <summary>
    ''' An untitled document is routed to Save As, which shows its own success message; its True or
    ''' False result is not needed here.
    ''' </summary>
    Private Sub OMRTP_SaveTemplate_Click(sender As Object, e As EventArgs)
        If Not _isTemplateOpen Then
            Return
        End If

        Try
            If String.IsNullOrWhiteSpace(OMRTP_CurrentTemplateFilePath) Then
                OMRTP_SaveTemplateAs(True)
                Return
            End If

            OMRTP_SaveTemplateToPath(OMRTP_CurrentTemplateFilePath)
            MessageBox.Show(
            Me,
            OMRMessageBoxText.T("M040", "Template saved successfully."),
            OMRMessageBoxText.T("M041", "Save Template"),
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
        Catch ex As Exception
            OMRTP_ShowTemplateError(OMRMessageBoxText.T("M162", "The template could not be saved."), "Save Template", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Errors from Save As, including a licence block, are shown here; a cancelled dialog shows
    ''' nothing.
    ''' </summary>
    Private Sub OMRTP_SaveTemplateAs_Click(sender As Object, e As EventArgs)
        If Not _isTemplateOpen Then
            Return
        End If

        Try
            OMRTP_SaveTemplateAs(True)
        Catch ex As Exception
            OMRTP_ShowTemplateError(OMRMessageBoxText.T("M162", "The template could not be saved."), "Save As", ex)
        End Try
    End Sub

#End Region

End Class
