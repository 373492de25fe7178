' Restores an autosave recovery snapshot into the designer, disables the main workspace whenever a
' license check blocks designer work, and runs the floating viewport buttons (zoom, pan, full
' screen, grid) over the workspace panel. Recovery validates the payload and clones the project
' metadata before it touches any designer state. It then swaps the project in under a transition
' flag and resets the saved and autosaved baselines. Each viewport helper picks one target: the
' question paper designer when the sheet-designer tab is selected, otherwise the page designer.
' The buttons are built once, on the form's first Shown event, and are wired to these helpers
' through their click and mouse handlers.
Option Strict On
Option Explicit On

Imports DrawingBitmap = System.Drawing.Bitmap
Imports DrawingImage = System.Drawing.Image

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Holds each control's Enabled value from just before the license restriction disabled it, so
    ''' lifting the restriction restores each control's own state. It is only filled while the
    ''' restriction is on.
    ''' </summary>
    Private ReadOnly _bankOnlyOriginalStates As New Dictionary(Of Control, Boolean)()
    ''' <summary>
    ''' Holds the last restriction state applied. Because repeated activations with the same result
    ''' return early, a second disable can't overwrite the saved states with False.
    ''' </summary>
    Private _bankOnlyUiRestricted As Boolean

    ''' <summary>
    ''' Null snapshots or packages return silently. Any exception from validation, cloning or
    ''' loading is caught and shown in a message box, and the steps after the failing one are
    ''' skipped.
    ''' </summary>
    Private Sub OMRASR_ApplyRecoveredSnapshot(snapshotInfo As OMRAutoSaveRecoverySnapshotInfo)
        If snapshotInfo Is Nothing OrElse snapshotInfo.Package Is Nothing Then Return

        Dim package = snapshotInfo.Package
        Try
            ' Validation and the companion-layout check below change no form state, so a bad
            ' payload reaches the Catch while the current document is still loaded.
            Dim recoveredDocumentJson = OMRASR_ValidateRecoveryPayload(package)
            ' The project is cloned so that the document fields written below never alter the
            ' package's own project object.
            Dim recoveredProject = OMRASR_CloneProject(package.TemplateProject)
            recoveredProject.DocumentType = package.DocumentType
            recoveredProject.SheetType = package.SheetType
            ' If() only falls back on Nothing, so a null package name keeps the cloned name, but
            ' an empty string replaces it.
            recoveredProject.TemplateName = If(package.TemplateName, recoveredProject.TemplateName)
            ' A question paper keeps its payload in QuestionPaperJson, and every other document
            ' type keeps it in ObjectsJson.
            If recoveredProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                recoveredProject.QuestionPaperJson = recoveredDocumentJson
            Else
                recoveredProject.ObjectsJson = recoveredDocumentJson
            End If
            ' This is called only after DocumentType and SheetType have been copied from the
            ' package.
            recoveredProject.ApplySheetDimensions()
            ' This stays empty for documents that are not question papers, and that empty value is
            ' what gets stored as the last autosaved linked answer sheet.
            Dim recoveredLinkedAnswerSheetJson = String.Empty
            If recoveredProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                recoveredLinkedAnswerSheetJson = OMRTP_GetValidatedQuestionPaperCompanionLayout(recoveredProject)
            End If
            ' The flag stays raised for the whole swap, and the Finally clears it even if loading
            ' throws, so it can't be left True.
            OMRTP_IsApplyingDocumentTransition = True
            Try
                _currentTemplateProject = recoveredProject
                ' An empty path leaves the recovered project with no file on disk.
                OMRTP_CurrentTemplateFilePath = String.Empty
                ApplyActiveTemplateToDesigner()
                If recoveredProject.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
                    ' A question paper loads its own document into its designer and its companion
                    ' answer-sheet layout onto the page surface. Undo history is then cleared so
                    ' it holds no edits from the replaced document.
                    OMRTP_GetQuestionPaperDesigner().LoadDocumentJson(recoveredDocumentJson)
                    OMRTP_GetPageSurface().LoadLayoutFromJson(recoveredLinkedAnswerSheetJson)
                    If Not UserControlomrPageDesigner1 Is Nothing Then
                        UserControlomrPageDesigner1.ResetUndoRedoHistory()
                    End If
                Else
                    OMRTP_GetPageSurface().LoadLayoutFromJson(recoveredDocumentJson)
                    If Not UserControlomrPageDesigner1 Is Nothing Then
                        UserControlomrPageDesigner1.ResetUndoRedoHistory()
                    End If
                End If
                ' Editing is re-enabled and the workspace is switched to match the recovered
                ' template, all while the transition flag is still up.
                SetDesignerEditingEnabled(True)
                ShowTemplateDesignerSurface()
                SelectWorkspaceForActiveTemplate()
            Finally
                OMRTP_IsApplyingDocumentTransition = False
            End Try

            ' Both saved snapshots are set to empty strings while the baseline flags are turned
            ' on. The linked-answer-sheet baseline is flagged only for question papers.
            OMRTP_SavedLayoutSnapshot = String.Empty
            OMRTP_SavedLinkedAnswerSheetSnapshot = String.Empty
            OMRTP_HasLinkedAnswerSheetBaseline = recoveredProject.DocumentType = OMRTemplateDocumentType.QuestionPaper
            OMRTP_HasSavedLayoutBaseline = True
            ' The recovered payload is recorded as the last autosaved content, together with the
            ' session it came from.
            OMRASR_LastAutoSavedDocumentJson = recoveredDocumentJson
            OMRASR_LastAutoSavedLinkedAnswerSheetJson = recoveredLinkedAnswerSheetJson
            OMRASR_RecoveredSourceSessionId = package.SessionId
            OMRTP_UpdateWindowTitle()
        Catch ex As Exception
            ' F fills {0} with the exception message. M022 and M023 are message keys whose
            ' fallback texts are the literals shown.
            MessageBox.Show(Me, OMRMessageBoxText.F("M022", "The recovery snapshot could not be opened.\n\n{0}", ex.Message), OMRMessageBoxText.T("M023", "Recover Unsaved Work"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the document JSON to install, and throws InvalidDataException when the package is
    ''' null or its ActiveDocumentJson is blank. Question-paper JSON is validated and returned
    ''' unchanged. Other types are loaded into a throwaway OMRPageSurface and re-exported, so the
    ''' caller gets that surface's own export rather than the raw snapshot text.
    ''' </summary>
    Private Function OMRASR_ValidateRecoveryPayload(package As OMRAutoSaveRecoverySnapshot) As String
        If package Is Nothing OrElse String.IsNullOrWhiteSpace(package.ActiveDocumentJson) Then
            Throw New IO.InvalidDataException("The recovery snapshot does not contain a document payload.")
        End If

        If package.DocumentType = OMRTemplateDocumentType.QuestionPaper Then
            OMRTP_ValidateQuestionPaperJson(package.ActiveDocumentJson)
            Return package.ActiveDocumentJson
        End If

        Dim validationSurface As New OMRPageSurface()
        ' HalfA4 maps to A4Half, and every other sheet type uses A4Full.
        validationSurface.PageProfile = If(package.SheetType = OMRTemplateSheetType.HalfA4, OMRPageProfile.A4Half, OMRPageProfile.A4Full)
        validationSurface.LoadLayoutFromJson(package.ActiveDocumentJson)
        Return validationSurface.ExportLayoutToJson()
    End Function

    ''' <summary>
    ''' Makes a deep copy by a System.Text.Json round trip, so only what the serializer writes and
    ''' reads back survives (public properties by default). A null source throws, and so does a
    ''' deserialize that yields Nothing. EnsureProjectIdentity runs on the copy, never on the
    ''' source.
    ''' </summary>
    Private Shared Function OMRASR_CloneProject(sourceProject As OMRTemplateProject) As OMRTemplateProject
        If sourceProject Is Nothing Then Throw New IO.InvalidDataException("The recovery project metadata is unavailable.")

        Dim clone = System.Text.Json.JsonSerializer.Deserialize(Of OMRTemplateProject)(System.Text.Json.JsonSerializer.Serialize(sourceProject))
        If clone Is Nothing Then Throw New IO.InvalidDataException("The recovery project metadata could not be cloned.")
        clone.EnsureProjectIdentity()
        Return clone
    End Function



    ''' <summary>
    ''' Runs on every activation. It asks the license monitor whether a CreateNew operation on
    ''' "Designer.Workspace" is blocked and restricts the workspace to match. It does nothing while
    ''' the form is disposed or disposing, so controls being torn down are never touched.
    ''' </summary>
    Private Sub BankOnlyAccess_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If IsDisposed OrElse Disposing Then Return

        Dim blockDesigner = OMRLicenseOperationMonitor.TryBlockOperation(
            OMRLicenseReadOnlyPolicy.OperationKind.CreateNew,
            "Designer.Workspace")
        SetBankOnlyWorkspaceRestricted(blockDesigner)
    End Sub

    ''' <summary>
    ''' Does nothing when the requested state equals the current one. Disabling records each
    ''' control's Enabled value first, so a control that was already disabled for another reason
    ''' comes back disabled, not forced to True. Null or disposed controls are skipped in both
    ''' directions.
    ''' </summary>
    Private Sub SetBankOnlyWorkspaceRestricted(blockDesigner As Boolean)
        If blockDesigner = _bankOnlyUiRestricted Then Return

        Dim controls() As Control = {
            PanelTop,
            PanelWorkspace,
            PanelRight,
            PanelBottom,
            ButtonQuestionPaper,
            ButtonAnswerSheet,
            ButtonOpenLocalGradingServer,
            ButtonReports
        }

        If blockDesigner Then
            ' Entries left from an earlier restriction are dropped before recording, so only the
            ' states captured now get restored.
            _bankOnlyOriginalStates.Clear()
            For Each ctrl In controls
                If ctrl Is Nothing OrElse ctrl.IsDisposed Then Continue For
                _bankOnlyOriginalStates(ctrl) = ctrl.Enabled
                ctrl.Enabled = False
            Next
        Else
            For Each pair In _bankOnlyOriginalStates
                If pair.Key Is Nothing OrElse pair.Key.IsDisposed Then Continue For
                pair.Key.Enabled = pair.Value
            Next
            ' The saved states are cleared after restoring, so the next restriction starts from a
            ' fresh capture.
            _bankOnlyOriginalStates.Clear()
        End If
        _bankOnlyUiRestricted = blockDesigner
    End Sub


    ''' <summary>
    ''' This is raised only for icons that the click handler does not handle itself. Of the four
    ''' buttons installed here, only Zoom reaches it.
    ''' </summary>
    Public Event BlenderViewportFloatingButtonClicked As BlenderViewportFloatingButtonClickedEventHandler

    ''' <summary>
    ''' This is True only when TabPageSheetDesigner is the selected tab, and that tab is treated as
    ''' the question paper viewport throughout. A null or disposed tab control gives False.
    ''' </summary>
    Private Function IsQuestionPaperViewportSelected() As Boolean
        Return Not TabControlWorkspacePages Is Nothing _
               AndAlso Not TabControlWorkspacePages.IsDisposed _
               AndAlso Not TabPageSheetDesigner Is Nothing _
               AndAlso TabControlWorkspacePages.SelectedTab Is TabPageSheetDesigner
    End Function

    ''' <summary>
    ''' Returns QuestionPaperDesigner only when its tab is selected and the designer is alive,
    ''' otherwise Nothing. Every viewport helper below starts from this call.
    ''' </summary>
    Private Function GetActiveQuestionPaperViewportDesigner() As UserControlQuestionPaperDesigner
        If Not IsQuestionPaperViewportSelected() OrElse QuestionPaperDesigner Is Nothing OrElse QuestionPaperDesigner.IsDisposed Then
            Return Nothing
        End If

        Return QuestionPaperDesigner
    End Function

    ''' <summary>
    ''' While the question-paper tab is selected, availability depends only on the question paper
    ''' designer and never falls back to the page designer.
    ''' </summary>
    Private Function ActiveBlenderViewportTargetAvailable() As Boolean
        If IsQuestionPaperViewportSelected() Then
            Return Not GetActiveQuestionPaperViewportDesigner() Is Nothing
        End If

        Return Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed
    End Function

    ''' <summary>
    ''' Returns 100 when neither designer is available.
    ''' </summary>
    Private Function GetActiveBlenderViewportZoomPercent() As Integer
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            Return questionPaper.ZoomPercent
        End If

        If Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            Return UserControlomrPageDesigner1.ZoomPercent
        End If

        Return 100
    End Function

    ''' <summary>
    ''' Like the other setters, this falls back to the page designer only when the question-paper
    ''' tab is not selected. A dead question paper designer on its own tab therefore does not
    ''' redirect the command to the hidden page designer.
    ''' </summary>
    Private Sub SetActiveBlenderViewportZoomPercent(value As Integer)
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.ZoomPercent = value
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.ZoomPercent = value
        End If
    End Sub

    ''' <summary>
    ''' The two targets behave differently: the question paper designer snaps back to 100%, while
    ''' the page designer toggles its temporary zoom bar instead.
    ''' </summary>
    Private Sub ResetOrToggleActiveBlenderViewportZoom()
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.ZoomPercent = 100
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.ToggleTemporaryZoomBar()
        End If
    End Sub

    ''' <summary>
    ''' For the question paper designer, 150% gives True and 100% gives False. For the page
    ''' designer, the result reflects whether the zoom bar is showing, not the zoom percentage.
    ''' </summary>
    Private Function ActiveBlenderViewportZoomVisualIsActive() As Boolean
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            Return questionPaper.ZoomPercent <> 100
        End If

        Return Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed AndAlso UserControlomrPageDesigner1.TemporaryZoomBarVisible
    End Function

    ''' <summary>
    ''' This is called when a pan-button drag starts, so the drag and scene pan mode are never
    ''' active together.
    ''' </summary>
    Private Sub DisableActiveBlenderViewportScenePanMode()
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.SetViewportScenePanMode(False)
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.SetViewportScenePanMode(False)
        End If
    End Sub

    ''' <summary>
    ''' The deltas are screen-pixel movements since the last pan step, and they are forwarded
    ''' unchanged to the active target.
    ''' </summary>
    Private Sub PanActiveBlenderViewportByMouseDelta(deltaX As Integer, deltaY As Integer)
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.PanViewportByMouseDelta(deltaX, deltaY)
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.PanViewportByMouseDelta(deltaX, deltaY)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when no target applies.
    ''' </summary>
    Private Function ActiveBlenderViewportScrollbarsVisible() As Boolean
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            Return questionPaper.ViewportScrollbarsVisible
        End If

        Return Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed AndAlso UserControlomrPageDesigner1.ViewportScrollbarsVisible
    End Function

    Private Sub SetActiveBlenderViewportScrollbarsVisible(value As Boolean)
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.SetViewportScrollbarsVisible(value)
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.SetViewportScrollbarsVisible(value)
        End If
    End Sub

    Private Function ActiveBlenderViewportGridVisible() As Boolean
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            Return questionPaper.ViewportPageGridVisible
        End If

        Return Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed AndAlso UserControlomrPageDesigner1.ViewportPageGridVisible
    End Function

    ''' <summary>
    ''' Returns 35 when no target is available.
    ''' </summary>
    Private Function GetActiveBlenderViewportGridOpacityPercent() As Integer
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            Return questionPaper.ViewportPageGridOpacityPercent
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            Return UserControlomrPageDesigner1.ViewportPageGridOpacityPercent
        End If

        Return 35
    End Function

    ''' <summary>
    ''' Flips the grid on whichever target is active, and does nothing if there is none.
    ''' </summary>
    Private Sub ToggleActiveBlenderViewportGrid()
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.ToggleViewportPageGrid()
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.ToggleViewportPageGrid()
        End If
    End Sub

    Private Sub SetActiveBlenderViewportGridVisible(value As Boolean)
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.SetViewportPageGridVisible(value)
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.SetViewportPageGridVisible(value)
        End If
    End Sub

    Private Sub SetActiveBlenderViewportGridOpacityPercent(value As Integer)
        Dim questionPaper = GetActiveQuestionPaperViewportDesigner()
        If Not questionPaper Is Nothing Then
            questionPaper.SetViewportPageGridOpacityPercent(value)
            Return
        End If

        If Not IsQuestionPaperViewportSelected() AndAlso Not UserControlomrPageDesigner1 Is Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.SetViewportPageGridOpacityPercent(value)
        End If
    End Sub

    ''' <summary>
    ''' Installs the buttons first, so that the hooks and the visual-state updates after it have
    ''' buttons to act on. Full-screen integration is then queued with argument 0.
    ''' </summary>
    Private Sub FormOMRDesigner_BlenderFloatingButtons_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        InstallRuntimeBlenderViewportButtons()
        EnsureRuntimeBlenderZoomBarVisibilityHook()
        EnsureRuntimeBlenderViewportStateHook()
        ApplyRuntimeBlenderZoomButtonActiveVisual()
        ApplyRuntimeBlenderPanButtonActiveVisual()
        ApplyRuntimeBlenderGridButtonActiveVisual()
        QueueRuntimeBlenderFullScreenButtonIntegration(0)
    End Sub

    ''' <summary>
    ''' A missing or disposed PanelWorkspace returns without setting the installed flag, so a later
    ''' call can still install. Every button gets the shared click handler. Zoom, Pan and Grid also
    ''' get their own mouse handlers, and full screen gets click only. BringToFront keeps each
    ''' button above the designer surface inside the panel.
    ''' </summary>
    Private Sub InstallRuntimeBlenderViewportButtons()
        If RuntimeBlenderViewportButtonsInstalled OrElse PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then Return

        ' The flag is set right after the guard, so a repeated Shown event can't add a second set
        ' of buttons or handlers.
        RuntimeBlenderViewportButtonsInstalled = True
        ' The Disposed handler is attached only once, and it frees the images collected below.
        If Not RuntimeBlenderButtonImageDisposeHooked Then
            AddHandler Me.Disposed, AddressOf FormOMRDesigner_RuntimeBlenderButtonImages_Disposed
            RuntimeBlenderButtonImageDisposeHooked = True
        End If
        ' The list is cleared before the four buttons are created, so it holds only this set.
        RuntimeBlenderViewportButtons.Clear()
        RuntimeBlenderViewportButtons.Add(CreateBlenderViewportButton(OMRBlenderViewportButtonIcon.Zoom, "Zoom"))
        RuntimeBlenderViewportButtons.Add(CreateBlenderViewportButton(OMRBlenderViewportButtonIcon.Pan, "Pan - hold and drag this button"))
        RuntimeBlenderViewportButtons.Add(CreateBlenderViewportButton(OMRBlenderViewportButtonIcon.Camera, "Full Screen"))
        RuntimeBlenderViewportButtons.Add(CreateBlenderViewportButton(OMRBlenderViewportButtonIcon.Grid, "Grid"))

        For Each floatingButton In RuntimeBlenderViewportButtons
            PanelWorkspace.Controls.Add(floatingButton)
            AddHandler floatingButton.Click, AddressOf RuntimeBlenderViewportFloatingButton_Click
            If floatingButton.IconType = OMRBlenderViewportButtonIcon.Zoom Then
                AddHandler floatingButton.DoubleClick, AddressOf RuntimeBlenderZoomButton_DoubleClick
                AddHandler floatingButton.MouseDown, AddressOf RuntimeBlenderZoomButton_MouseDown
                AddHandler floatingButton.MouseMove, AddressOf RuntimeBlenderZoomButton_MouseMove
                AddHandler floatingButton.MouseUp, AddressOf RuntimeBlenderZoomButton_MouseUp
                AddHandler floatingButton.MouseCaptureChanged, AddressOf RuntimeBlenderZoomButton_MouseCaptureChanged
            ElseIf floatingButton.IconType = OMRBlenderViewportButtonIcon.Pan Then
                AddHandler floatingButton.MouseDown, AddressOf RuntimeBlenderPanButton_MouseDown
                AddHandler floatingButton.MouseMove, AddressOf RuntimeBlenderPanButton_MouseMove
                AddHandler floatingButton.MouseUp, AddressOf RuntimeBlenderPanButton_MouseUp
                AddHandler floatingButton.MouseCaptureChanged, AddressOf RuntimeBlenderPanButton_MouseCaptureChanged
                AddHandler floatingButton.DoubleClick, AddressOf RuntimeBlenderPanButton_DoubleClick
            ElseIf floatingButton.IconType = OMRBlenderViewportButtonIcon.Grid Then
                AddHandler floatingButton.MouseDown, AddressOf RuntimeBlenderGridButton_MouseDown
                AddHandler floatingButton.MouseMove, AddressOf RuntimeBlenderGridButton_MouseMove
                AddHandler floatingButton.MouseUp, AddressOf RuntimeBlenderGridButton_MouseUp
                AddHandler floatingButton.MouseCaptureChanged, AddressOf RuntimeBlenderGridButton_MouseCaptureChanged
            End If
            floatingButton.BringToFront()
        Next

        ' The resize hook keeps the buttons laid out as the panel changes size, and the first
        ' layout is applied right away.
        AddHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_BlenderFloatingButtons_Resize
        ApplyRuntimeBlenderViewportButtonsLayout()
    End Sub

    ''' <summary>
    ''' Each button is 24x24, carries its icon type in Tag, is kept out of tab order and shows a
    ''' hand cursor. A loaded image is added to the owned list, so it is disposed with the form.
    ''' </summary>
    Private Function CreateBlenderViewportButton(iconType As OMRBlenderViewportButtonIcon, toolTipText As String) As OMRBlenderViewportFloatingButton
        Dim floatingButton As New OMRBlenderViewportFloatingButton()
        floatingButton.IconType = iconType
        floatingButton.Size = New Size(24, 24)
        floatingButton.Tag = iconType
        floatingButton.TabStop = False
        floatingButton.Cursor = Cursors.Hand
        ' The Camera button never gets a custom image, because the loader returns Nothing for it.
        Dim customImage = LoadRuntimeBlenderViewportButtonImage(iconType)
        If Not customImage Is Nothing Then
            floatingButton.CustomImage = customImage
            RuntimeBlenderOwnedButtonImages.Add(customImage)
        End If
        ApplyLocalizedBlenderViewportButtonToolTip(floatingButton, toolTipText)
        Return floatingButton
    End Function


    ''' <summary>
    ''' Gives the language-bridge key for each icon, and an empty key for unknown icons.
    ''' </summary>
    Private Shared Function GetBlenderViewportToolTipKey(iconType As OMRBlenderViewportButtonIcon) As String
        Select Case iconType
            Case OMRBlenderViewportButtonIcon.Zoom
                Return "ToolTips.ViewportButtonZoom"
            Case OMRBlenderViewportButtonIcon.Pan
                Return "ToolTips.ViewportButtonPan"
            Case OMRBlenderViewportButtonIcon.Camera
                Return "ToolTips.ViewportButtonFullScreen"
            Case OMRBlenderViewportButtonIcon.Grid
                Return "ToolTips.ViewportButtonGrid"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' These texts match the literals passed at install, so re-localizing later falls back to the
    ''' same defaults.
    ''' </summary>
    Private Shared Function GetBlenderViewportToolTipFallback(iconType As OMRBlenderViewportButtonIcon) As String
        Select Case iconType
            Case OMRBlenderViewportButtonIcon.Zoom
                Return "Zoom"
            Case OMRBlenderViewportButtonIcon.Pan
                Return "Pan - hold and drag this button"
            Case OMRBlenderViewportButtonIcon.Camera
                Return "Full Screen"
            Case OMRBlenderViewportButtonIcon.Grid
                Return "Grid"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Creates one shared ToolTip on first use. The localized text also becomes the button's
    ''' accessible name and description.
    ''' </summary>
    Private Sub ApplyLocalizedBlenderViewportButtonToolTip(floatingButton As OMRBlenderViewportFloatingButton, fallbackText As String)
        If floatingButton Is Nothing OrElse floatingButton.IsDisposed Then Return
        If RuntimeBlenderViewportButtonToolTip Is Nothing Then RuntimeBlenderViewportButtonToolTip = New ToolTip()
        Dim localizedText = OMRLanguageBridge.T(GetBlenderViewportToolTipKey(floatingButton.IconType), fallbackText)
        RuntimeBlenderViewportButtonToolTip.SetToolTip(floatingButton, localizedText)
        floatingButton.AccessibleName = localizedText
        floatingButton.AccessibleDescription = localizedText
    End Sub

    ''' <summary>
    ''' Returns early when no ToolTip exists yet, which means before any button has been created.
    ''' </summary>
    Private Sub ApplyLocalizedBlenderViewportToolTips()
        If RuntimeBlenderViewportButtonToolTip Is Nothing Then Return
        For Each floatingButton In RuntimeBlenderViewportButtons
            If floatingButton Is Nothing OrElse floatingButton.IsDisposed Then Continue For
            ApplyLocalizedBlenderViewportButtonToolTip(floatingButton, GetBlenderViewportToolTipFallback(floatingButton.IconType))
        Next
    End Sub

    ''' <summary>
    ''' Looks in an Icons folder under AppContext.BaseDirectory, then under Application.StartupPath,
    ''' and the first file that loads wins. Copying into a new Bitmap and disposing the source
    ''' releases the file, which Image.FromFile otherwise keeps open. Listed load errors move on to
    ''' the next candidate, and if none loads the result is Nothing.
    ''' </summary>
    Private Shared Function LoadRuntimeBlenderViewportButtonImage(iconType As OMRBlenderViewportButtonIcon) As DrawingImage
        Dim iconFileName As String
        Select Case iconType
            Case OMRBlenderViewportButtonIcon.Zoom
                iconFileName = BlenderViewportZoomIconFileName
            Case OMRBlenderViewportButtonIcon.Pan
                iconFileName = BlenderViewportPanIconFileName
            Case OMRBlenderViewportButtonIcon.Camera
                Return Nothing
            Case OMRBlenderViewportButtonIcon.Grid
                iconFileName = BlenderViewportGridIconFileName
            Case Else
                Return Nothing
        End Select

        Dim candidates As String() = {
            IO.Path.Combine(AppContext.BaseDirectory, "Icons", iconFileName),
            IO.Path.Combine(Application.StartupPath, "Icons", iconFileName)
        }

        For Each candidate In candidates
            If IO.File.Exists(candidate) Then
                Try
                    Using sourceImage = DrawingImage.FromFile(candidate)
                        Return New DrawingBitmap(sourceImage)
                    End Using
                Catch ex As ArgumentException
                Catch ex As IO.IOException
                Catch ex As UnauthorizedAccessException
                Catch ex As OutOfMemoryException
                End Try
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Frees the owned images and the shared ToolTip when the form is disposed. The buttons
    ''' themselves belong to PanelWorkspace's control collection.
    ''' </summary>
    Private Sub FormOMRDesigner_RuntimeBlenderButtonImages_Disposed(sender As Object, e As EventArgs)
        For Each ownedImage In RuntimeBlenderOwnedButtonImages
            If Not ownedImage Is Nothing Then ownedImage.Dispose()
        Next
        RuntimeBlenderOwnedButtonImages.Clear()
        If Not RuntimeBlenderViewportButtonToolTip Is Nothing Then
            RuntimeBlenderViewportButtonToolTip.Dispose()
            RuntimeBlenderViewportButtonToolTip = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Pan, Camera and Grid are handled here. Any other icon, which in practice means Zoom, falls
    ''' through to the public event.
    ''' </summary>
    Private Sub RuntimeBlenderViewportFloatingButton_Click(sender As Object, e As EventArgs)
        Dim clickedButton = TryCast(sender, OMRBlenderViewportFloatingButton)
        If clickedButton Is Nothing Then Return

        Select Case clickedButton.IconType
            Case OMRBlenderViewportButtonIcon.Pan
                ' Pan is handled by its dedicated mouse handlers.
                Return
            Case OMRBlenderViewportButtonIcon.Camera
                ToggleWorkspaceFullScreenFromRuntimeBlenderButton()
                Return
            Case OMRBlenderViewportButtonIcon.Grid
                ' When the suppress flag is set, this click only consumes and clears it, and the
                ' grid is not toggled.
                If RuntimeBlenderGridSuppressNextClick Then
                    RuntimeBlenderGridSuppressNextClick = False
                    Return
                End If
                ' The grid is toggled only when a target exists, and the button visual is
                ' refreshed afterwards to match.
                If Not ActiveBlenderViewportTargetAvailable() Then Return
                ToggleActiveBlenderViewportGrid()
                ApplyRuntimeBlenderGridButtonActiveVisual()
                Return
        End Select

        RaiseEvent BlenderViewportFloatingButtonClicked(Me, New OMRBlenderViewportButtonEventArgs(clickedButton.IconType))
    End Sub

    ''' <summary>
    ''' Subscribes to the page designer's state event only once. There is no matching subscription
    ''' for the question paper designer here.
    ''' </summary>
    Private Sub EnsureRuntimeBlenderViewportStateHook()
        If RuntimeBlenderViewportStateHooked OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Return

        AddHandler UserControlomrPageDesigner1.ViewportNavigationVisualStateChanged, AddressOf RuntimeBlenderViewportNavigationVisualStateChanged
        RuntimeBlenderViewportStateHooked = True
    End Sub

    ''' <summary>
    ''' Any change in the page designer's navigation state refreshes both the pan and grid button
    ''' visuals.
    ''' </summary>
    Private Sub RuntimeBlenderViewportNavigationVisualStateChanged(sender As Object, e As EventArgs)
        ApplyRuntimeBlenderPanButtonActiveVisual()
        ApplyRuntimeBlenderGridButtonActiveVisual()
    End Sub

    ''' <summary>
    ''' Responds only to the left button. It stores the press point in screen coordinates and
    ''' captures the mouse, so moves keep arriving after the pointer leaves the 24-pixel button.
    ''' </summary>
    Private Sub RuntimeBlenderPanButton_MouseDown(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left OrElse Not ActiveBlenderViewportTargetAvailable() Then Return

        Dim panButton = TryCast(sender, OMRBlenderViewportFloatingButton)
        If panButton Is Nothing OrElse panButton.IsDisposed Then Return

        DisableActiveBlenderViewportScenePanMode()
        RuntimeBlenderPanButtonDragActive = True
        RuntimeBlenderPanButtonLastScreenPoint = panButton.PointToScreen(e.Location)
        panButton.Capture = True
    End Sub

    ''' <summary>
    ''' For example, a last point of (500,300) and a current point of (507,296) pan by (7,-4) and
    ''' store (507,296). A zero delta is skipped and leaves the stored point as it was. If capture
    ''' has been lost, the drag flag is cleared and the move is ignored.
    ''' </summary>
    Private Sub RuntimeBlenderPanButton_MouseMove(sender As Object, e As MouseEventArgs)
        If Not RuntimeBlenderPanButtonDragActive OrElse e Is Nothing OrElse Not ActiveBlenderViewportTargetAvailable() Then Return

        Dim panButton = TryCast(sender, OMRBlenderViewportFloatingButton)
        If panButton Is Nothing OrElse panButton.IsDisposed OrElse Not panButton.Capture Then
            RuntimeBlenderPanButtonDragActive = False
            Return
        End If

        Dim currentScreenPoint = panButton.PointToScreen(e.Location)
        Dim deltaX = currentScreenPoint.X - RuntimeBlenderPanButtonLastScreenPoint.X
        Dim deltaY = currentScreenPoint.Y - RuntimeBlenderPanButtonLastScreenPoint.Y

        If deltaX <> 0 OrElse deltaY <> 0 Then
            RuntimeBlenderPanButtonLastScreenPoint = currentScreenPoint
            PanActiveBlenderViewportByMouseDelta(deltaX, deltaY)
        End If
    End Sub

    ''' <summary>
    ''' The drag ends only when the left button is released.
    ''' </summary>
    Private Sub RuntimeBlenderPanButton_MouseUp(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        EndRuntimeBlenderPanButtonDrag(TryCast(sender, OMRBlenderViewportFloatingButton))
    End Sub

    End Class
