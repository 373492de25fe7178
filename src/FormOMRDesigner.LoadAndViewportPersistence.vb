' Handles teardown when the form closes, startup selection of the answer-key tab, toolbar buttons
' that switch workspace tabs or open modal dialogs, and saving two viewport display preferences to
' the program settings file. When the form closes, OnFormClosed clears drag and resize state,
' releases mouse capture, disposes the images, menus and tooltips the form holds, and detaches
' designer and button handlers before stopping license renewal and calling the base class.
' Viewport persistence starts after Shown. A posted callback hooks double-clicks on the zoom and
' pan floating buttons, then restores the saved zoom-bar and scrollbar visibility once and writes
' the current values back. Each later double-click queues another save, and a restoring flag
' blocks saves while restored values are being applied.
Imports FormsApplication = System.Windows.Forms.Application

Partial Public Class FormOMRDesigner
    Inherits Form

#Region " OMR Designer Startup Recovery Window "

    ''' <summary>
    ''' Scanned by EnsureViewportDisplayPersistenceHooks, which uses only the buttons whose IconType
    ''' is Zoom or Pan; the list reference itself never changes.
    ''' </summary>
    Private ReadOnly RuntimeBlenderViewportButtons As New List(Of OMRBlenderViewportFloatingButton)
    ''' <summary>
    ''' Owned by the form and disposed in OnFormClosed, which first clears
    ''' ImageButtonToggleWorkspaceFullScreen.Image so the button is not left pointing at a disposed
    ''' image.
    ''' </summary>
    Private WorkspaceFullscreenExpandImage As Image
    Private WorkspaceFullscreenRestoreImage As Image
    Private FloatingButtonToolTip As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' When Nothing, every viewport persistence method returns early, so nothing is restored or
    ''' saved.
    ''' </summary>
    Private ProgramSettings As SimpleIniFile
    Private RuntimeButtonUndo As Button
    Private RuntimeButtonRedo As Button
    Private RuntimeUndoHistoryMenu As ContextMenuStrip
    Private RuntimeRedoHistoryMenu As ContextMenuStrip
    Private UndoRedoToolTip As ToolTip
    Private RuntimeButtonCut As Button
    Private RuntimeButtonCopy As Button
    Private RuntimeButtonPaste As Button
    Private RuntimeButtonDuplicate As Button
    Private RuntimeButtonDelete As Button
    Private RuntimeButtonBringToFront As Button
    Private RuntimeButtonSendToBack As Button
    ''' <summary>
    ''' Created lazily on the first click of chkTutorialKeystrokes and kept for the life of the
    ''' form.
    ''' </summary>
    Private _tutorialKeystrokes As TutorialKeystrokesController
    Private DesignerEditToolTip As System.Windows.Forms.ToolTip
    Private RuntimeButtonTogglePageInheritance As Button
    Private PageInheritanceToolTip As System.Windows.Forms.ToolTip

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The idle handler is removed first so no startup finalize pass can run against a form
        ' that is tearing down; the startup flags are then cleared before redraw suppression is
        ' ended.
        RemoveHandler FormsApplication.Idle, AddressOf FormOMRDesigner_StartupIdleFinalize
        IsStartupRedrawReleaseQueued = False
        IsStartupLayoutPassActive = False
        EndStartupRedrawSuppression(False)

        IsTopPanelResizeActive = False
        ActiveSidePanelResizeTarget = SidePanelResizeTarget.None
        ActiveSidePanelResizeHandle = Nothing
        IsFloatingImageDragActive = False

        ' LabelTopWorkspaceResizeHandle is used without a null check, while the runtime-created
        ' handles and the fullscreen button are checked first because they may not exist.
        If LabelTopWorkspaceResizeHandle.Capture Then LabelTopWorkspaceResizeHandle.Capture = False
        If RuntimeLeftWorkspaceResizeHandle IsNot Nothing AndAlso RuntimeLeftWorkspaceResizeHandle.Capture Then RuntimeLeftWorkspaceResizeHandle.Capture = False
        If RuntimeRightWorkspaceResizeHandle IsNot Nothing AndAlso RuntimeRightWorkspaceResizeHandle.Capture Then RuntimeRightWorkspaceResizeHandle.Capture = False
        If ImageButtonToggleWorkspaceFullScreen IsNot Nothing AndAlso ImageButtonToggleWorkspaceFullScreen.Capture Then ImageButtonToggleWorkspaceFullScreen.Capture = False

        LabelTopWorkspaceResizeHandle.Cursor = Cursors.Default
        If RuntimeLeftWorkspaceResizeHandle IsNot Nothing Then RuntimeLeftWorkspaceResizeHandle.Cursor = Cursors.Default
        If RuntimeRightWorkspaceResizeHandle IsNot Nothing Then RuntimeRightWorkspaceResizeHandle.Cursor = Cursors.Default
        ' The image reference is cleared before the two fullscreen images are disposed below.
        If ImageButtonToggleWorkspaceFullScreen IsNot Nothing Then ImageButtonToggleWorkspaceFullScreen.Image = Nothing
        If WorkspaceFullscreenExpandImage IsNot Nothing Then
            WorkspaceFullscreenExpandImage.Dispose()
            WorkspaceFullscreenExpandImage = Nothing
        End If

        If WorkspaceFullscreenRestoreImage IsNot Nothing Then
            WorkspaceFullscreenRestoreImage.Dispose()
            WorkspaceFullscreenRestoreImage = Nothing
        End If

        ReleaseVerticalResizeCursor()
        ReleaseHorizontalResizeCursor()

        ' Handlers are removed from whichever designer GetUndoRedoPageDesigner returns; when it
        ' returns Nothing, this step is skipped.
        Dim designer As UserControlOMRPageDesigner = GetUndoRedoPageDesigner()
        If designer IsNot Nothing Then
            RemoveHandler designer.UndoRedoHistoryChanged, AddressOf PageDesigner_UndoRedoHistoryChanged
            RemoveHandler designer.RuntimeDesignerObjectSelected, AddressOf PageDesigner_RuntimeDesignerObjectSelectedForCommands
            RemoveHandler designer.PageInheritanceStateChanged, AddressOf PageDesigner_PageInheritanceStateChanged
        End If

        Dim questionPaperDesigner As UserControlQuestionPaperDesigner = GetUndoRedoQuestionPaperDesigner()
        If questionPaperDesigner IsNot Nothing Then RemoveHandler questionPaperDesigner.UndoRedoHistoryChanged, AddressOf QuestionPaperDesigner_UndoRedoHistoryChanged

        If TabControlWorkspacePages IsNot Nothing Then RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf WorkspaceUndoRedoContext_SelectedIndexChanged
        If RuntimeButtonUndo IsNot Nothing Then
            RemoveHandler RuntimeButtonUndo.Click, AddressOf RuntimeButtonUndo_Click
            RemoveHandler RuntimeButtonUndo.MouseUp, AddressOf RuntimeButtonUndo_MouseUp
        End If
        If RuntimeButtonRedo IsNot Nothing Then
            RemoveHandler RuntimeButtonRedo.Click, AddressOf RuntimeButtonRedo_Click
            RemoveHandler RuntimeButtonRedo.MouseUp, AddressOf RuntimeButtonRedo_MouseUp
        End If
        If RuntimeUndoHistoryMenu IsNot Nothing Then
            RuntimeUndoHistoryMenu.Dispose()
            RuntimeUndoHistoryMenu = Nothing
        End If

        If RuntimeRedoHistoryMenu IsNot Nothing Then
            RuntimeRedoHistoryMenu.Dispose()
            RuntimeRedoHistoryMenu = Nothing
        End If

        If UndoRedoToolTip IsNot Nothing Then
            UndoRedoToolTip.Dispose()
            UndoRedoToolTip = Nothing
        End If

        ' Each edit button is passed together with its own click handler, so any change to these
        ' buttons must keep each pair matched.
        DisconnectDesignerEditButton(RuntimeButtonCut, AddressOf RuntimeButtonCut_Click)
        DisconnectDesignerEditButton(RuntimeButtonCopy, AddressOf RuntimeButtonCopy_Click)
        DisconnectDesignerEditButton(RuntimeButtonPaste, AddressOf RuntimeButtonPaste_Click)
        DisconnectDesignerEditButton(RuntimeButtonDuplicate, AddressOf RuntimeButtonDuplicate_Click)
        DisconnectDesignerEditButton(RuntimeButtonDelete, AddressOf RuntimeButtonDelete_Click)
        DisconnectDesignerEditButton(RuntimeButtonBringToFront, AddressOf RuntimeButtonBringToFront_Click)
        DisconnectDesignerEditButton(RuntimeButtonSendToBack, AddressOf RuntimeButtonSendToBack_Click)

        If DesignerEditToolTip IsNot Nothing Then
            DesignerEditToolTip.Dispose()
            DesignerEditToolTip = Nothing
        End If

        If RuntimeButtonTogglePageInheritance IsNot Nothing Then
            RemoveHandler RuntimeButtonTogglePageInheritance.Click, AddressOf RuntimeButtonTogglePageInheritance_Click
        End If

        If PageInheritanceToolTip IsNot Nothing Then
            PageInheritanceToolTip.Dispose()
            PageInheritanceToolTip = Nothing
        End If

        If FloatingButtonToolTip IsNot Nothing Then

            FloatingButtonToolTip.Dispose()
            FloatingButtonToolTip = Nothing
        End If
        ' MyBase.OnFormClosed raises the FormClosed event, so handlers such as
        ' FormOMRDesigner_ViewportDisplayPersistence_FormClosed run only after all the teardown
        ' above.
        OMRLicenseLeaseClient.StopAutomaticRenewal()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Starts redraw suppression, puts the page surface into AnswerKeyEntry mode and selects the
    ''' answer-key tab, so the form opens on answer-key entry.
    ''' </summary>
    Private Sub FormOMRDesigner_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        BeginStartupRedrawSuppression()

        Dim designer As UserControlOMRPageDesigner = Me.UserControlomrPageDesigner1
        If designer IsNot Nothing AndAlso designer.PageSurface IsNot Nothing Then
            designer.PageSurface.InteractionMode = OMRPageInteractionMode.AnswerKeyEntry
        End If

        If Me.TabControlWorkspacePages IsNot Nothing AndAlso TabPageAnswerKey IsNot Nothing Then
            ' Selection only happens when the page is still in the tab collection, so a page that
            ' is absent from the tabs is never selected.
            If Me.TabControlWorkspacePages.TabPages.Contains(TabPageAnswerKey) Then
                Me.TabControlWorkspacePages.SelectedTab = TabPageAnswerKey
            End If
        End If
    End Sub

    Private Sub TableLayoutPanel8_Paint(sender As Object, e As PaintEventArgs) Handles TableLayoutPanel8.Paint

    End Sub

    Private Sub ButtonOpenLocalGradingServer_Click(sender As Object, e As EventArgs) Handles ButtonOpenLocalGradingServer.Click

    End Sub

    ''' <summary>
    ''' Repeats the answer-key tab selection from the Load handler, with the same null and
    ''' membership checks.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles ButtonAnswerSheet.Click
        If Me.TabControlWorkspacePages IsNot Nothing AndAlso TabPageAnswerKey IsNot Nothing Then
            If Me.TabControlWorkspacePages.TabPages.Contains(TabPageAnswerKey) Then
                Me.TabControlWorkspacePages.SelectedTab = TabPageAnswerKey
            End If
        End If

    End Sub

    Private Sub ButtonQuestionPaper_Click(sender As Object, e As EventArgs) Handles ButtonQuestionPaper.Click
        If Me.TabControlWorkspacePages IsNot Nothing AndAlso TabPageSheetDesigner IsNot Nothing Then
            If Me.TabControlWorkspacePages.TabPages.Contains(TabPageSheetDesigner) Then
                Me.TabControlWorkspacePages.SelectedTab = TabPageSheetDesigner
            End If
        End If
    End Sub

    ''' <summary>
    ''' OMRASR_RecoveryWindowShown is reset to False before the manual show call, so the call always
    ''' starts with the flag cleared, whatever happened earlier.
    ''' </summary>
    Private Sub ButtonOpenAutoSaveRecovery_Click(sender As Object, e As EventArgs) Handles ButtonOpenAutoSaveRecovery.Click
        OMRASR_RecoveryWindowShown = False
        OMRASR_ShowRecoveryWindowManually()
    End Sub

    Private Sub ButtonProgramPreferences_Click(sender As Object, e As EventArgs) Handles ButtonProgramPreferences.Click
        ' The Using block disposes the preferences form once its modal dialog returns.
        Using preferencesForm As New FormProgramPreferences()
            preferencesForm.ShowDialog(Me)
        End Using
    End Sub
#End Region

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles ButtonAIJsonGenerator.Click
        Using dialog As New FormAIImportWizard()
            ' The importer forwards each reviewed payload, together with this dialog, to the
            ' shared ImportReviewedPayload; database import is then enabled for the four listed
            ' kinds only.
            dialog.DatabaseImporter = Function(payload) FormAIImportWizard.ImportReviewedPayload(dialog, payload)
            For Each kind In {AiImportKind.MultipleChoice, AiImportKind.Matching, AiImportKind.FillBlank, AiImportKind.WordBank} : dialog.EnableDatabaseImportFor(kind) : Next
            dialog.ShowDialog(Me)
        End Using
    End Sub

    Private Sub chkTutorialKeystrokes_CheckedChanged(sender As Object, e As EventArgs) Handles chkTutorialKeystrokes.CheckedChanged

    End Sub

    ''' <summary>
    ''' The controller is built on the first Click and reused afterwards, so repeated clicks never
    ''' create a second instance.
    ''' </summary>
    Private Sub chkTutorialKeystrokes_Click(sender As Object, e As EventArgs) Handles chkTutorialKeystrokes.Click
        If _tutorialKeystrokes Is Nothing Then
            _tutorialKeystrokes = New TutorialKeystrokesController(Me, chkTutorialKeystrokes)
        End If
    End Sub

#Region " Viewport display settings persistence "

    ''' <summary>
    ''' All keys live in this INI section; if a key is missing, the restore treats the zoom bar as
    ''' hidden and the scrollbars as visible.
    ''' </summary>
    Private Const ViewportDisplayIniSection As String = "ViewportDisplay"
    Private Const ViewportDisplayZoomBarVisibleKey As String = "ZoomBarVisible"
    Private Const ViewportDisplayScrollbarsVisibleKey As String = "ScrollbarsVisible"

    ''' <summary>
    ''' Set only when at least one button was hooked, so a later call rescans if none were found.
    ''' </summary>
    Private _viewportDisplayPersistenceHooksInstalled As Boolean
    ''' <summary>
    ''' True only while restored values are being applied, so the double-click handlers do not queue
    ''' saves during that time.
    ''' </summary>
    Private _viewportDisplayPersistenceRestoring As Boolean
    ''' <summary>
    ''' Makes the restore run at most once per form instance.
    ''' </summary>
    Private _viewportDisplayPersistenceRestored As Boolean
    Private _viewportDisplayZoomButton As OMRBlenderViewportFloatingButton
    Private _viewportDisplayPanButton As OMRBlenderViewportFloatingButton


    ''' <summary>
    ''' Shown fires once, after the form is first displayed.
    ''' </summary>
    Private Sub FormOMRDesigner_ViewportDisplayPersistence_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        QueueViewportDisplayPersistenceInitialization()
    End Sub

    Private Sub FormOMRDesigner_ViewportDisplayPersistence_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveViewportDisplayPersistenceHooks()
    End Sub

    ''' <summary>
    ''' BeginInvoke posts the initialization to the message queue, so it runs after the Shown
    ''' handler returns; if the handle is gone or disposed meanwhile, the exception is swallowed and
    ''' persistence is skipped.
    ''' </summary>
    Private Sub QueueViewportDisplayPersistenceInitialization()
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub

        Try
            Me.BeginInvoke(CType(
                Sub()
                    InitializeViewportDisplayPersistence()
                End Sub, Action))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Hooks are installed before the restore runs, and both steps depend on ProgramSettings and a
    ''' live page designer.
    ''' </summary>
    Private Sub InitializeViewportDisplayPersistence()
        If Me.IsDisposed Then Exit Sub
        If ProgramSettings Is Nothing Then Exit Sub
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Exit Sub
        EnsureViewportDisplayPersistenceHooks()
        RestoreViewportDisplaySettings()
    End Sub

    ''' <summary>
    ''' If several buttons share an icon type, the last one in the list wins.
    ''' </summary>
    Private Sub EnsureViewportDisplayPersistenceHooks()
        If _viewportDisplayPersistenceHooksInstalled Then Exit Sub

        ' Both references are cleared first, so a rescan never keeps a button from an earlier
        ' scan.
        _viewportDisplayZoomButton = Nothing
        _viewportDisplayPanButton = Nothing

        For Each button As OMRBlenderViewportFloatingButton In RuntimeBlenderViewportButtons
            If button Is Nothing OrElse button.IsDisposed Then Continue For

            If button.IconType = OMRBlenderViewportButtonIcon.Zoom Then
                _viewportDisplayZoomButton = button
            ElseIf button.IconType = OMRBlenderViewportButtonIcon.Pan Then
                _viewportDisplayPanButton = button
            End If
        Next

        If _viewportDisplayZoomButton IsNot Nothing Then
            AddHandler _viewportDisplayZoomButton.DoubleClick, AddressOf ViewportDisplay_ZoomButton_DoubleClick
        End If

        If _viewportDisplayPanButton IsNot Nothing Then
            AddHandler _viewportDisplayPanButton.DoubleClick, AddressOf ViewportDisplay_PanButton_DoubleClick
        End If

        ' For example, if the list holds a Pan button but no Zoom button, only the pan hook is
        ' added and the flag still becomes True.
        _viewportDisplayPersistenceHooksInstalled = (_viewportDisplayZoomButton IsNot Nothing OrElse _viewportDisplayPanButton IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Disposed buttons are skipped because their events are no longer useful; the references and
    ''' flag are reset so the hooks could be installed again.
    ''' </summary>
    Private Sub RemoveViewportDisplayPersistenceHooks()
        If _viewportDisplayZoomButton IsNot Nothing AndAlso Not _viewportDisplayZoomButton.IsDisposed Then
            RemoveHandler _viewportDisplayZoomButton.DoubleClick, AddressOf ViewportDisplay_ZoomButton_DoubleClick
        End If

        If _viewportDisplayPanButton IsNot Nothing AndAlso Not _viewportDisplayPanButton.IsDisposed Then
            RemoveHandler _viewportDisplayPanButton.DoubleClick, AddressOf ViewportDisplay_PanButton_DoubleClick
        End If

        _viewportDisplayZoomButton = Nothing
        _viewportDisplayPanButton = Nothing
        _viewportDisplayPersistenceHooksInstalled = False
    End Sub

    ''' <summary>
    ''' Applies the saved visibility once, then saves the values back to the file.
    ''' </summary>
    Private Sub RestoreViewportDisplaySettings()
        If _viewportDisplayPersistenceRestored Then Exit Sub
        If ProgramSettings Is Nothing Then Exit Sub
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Exit Sub

        Dim zoomBarVisible As Boolean = ProgramSettings.GetBoolean(ViewportDisplayIniSection, ViewportDisplayZoomBarVisibleKey, False)
        Dim scrollbarsVisible As Boolean = ProgramSettings.GetBoolean(ViewportDisplayIniSection, ViewportDisplayScrollbarsVisibleKey, True)

        ' If either setter throws, the Finally block still clears the restoring flag, but the
        ' restored flag stays False and the save below is skipped as the exception propagates.
        _viewportDisplayPersistenceRestoring = True

        Try
            UserControlomrPageDesigner1.SetTemporaryZoomBarPersistentVisibility(zoomBarVisible)
            UserControlomrPageDesigner1.SetViewportScrollbarsVisible(scrollbarsVisible)
            _viewportDisplayPersistenceRestored = True
        Finally
            _viewportDisplayPersistenceRestoring = False
        End Try

        ' Writing back fills in missing keys; with an empty section, the file ends up with
        ' ZoomBarVisible False and ScrollbarsVisible True.
        SaveViewportDisplaySettings()
    End Sub

    ''' <summary>
    ''' Both buttons share the same queued save.
    ''' </summary>
    Private Sub ViewportDisplay_ZoomButton_DoubleClick(sender As Object, e As EventArgs)
        ' The save is posted rather than run directly, so the values are read only after the
        ' current double-click message has finished.
        QueueViewportDisplaySettingsSave()
    End Sub

    Private Sub ViewportDisplay_PanButton_DoubleClick(sender As Object, e As EventArgs)
        QueueViewportDisplaySettingsSave()
    End Sub

    Private Sub QueueViewportDisplaySettingsSave()
        ' Drops saves raised while RestoreViewportDisplaySettings is applying values, so a
        ' half-applied state is never written.
        If _viewportDisplayPersistenceRestoring Then Exit Sub
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Exit Sub

        Try
            ' As in QueueViewportDisplayPersistenceInitialization, failures to post because the
            ' handle is missing or disposed are swallowed.
            Me.BeginInvoke(CType(
                Sub()
                    SaveViewportDisplaySettings()
                End Sub, Action))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Reads the designer's current preference properties, not the values last restored, so the
    ''' file follows whatever the double-click changed.
    ''' </summary>
    Private Sub SaveViewportDisplaySettings()
        If ProgramSettings Is Nothing Then Exit Sub
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Exit Sub

        ' Any failure while setting or saving is swallowed, so a settings write error never
        ' reaches the user interface.
        Try
            ProgramSettings.SetBoolean(ViewportDisplayIniSection, ViewportDisplayZoomBarVisibleKey, UserControlomrPageDesigner1.TemporaryZoomBarPersistentVisiblePreference)
            ProgramSettings.SetBoolean(ViewportDisplayIniSection, ViewportDisplayScrollbarsVisibleKey, UserControlomrPageDesigner1.ViewportScrollbarsVisible)
            ProgramSettings.Save()
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Both flags are cleared in OnFormClosed along with the other drag and resize state.
    ''' </summary>
    Private IsTopPanelResizeActive As Boolean
    Private IsFloatingImageDragActive As Boolean
End Class
