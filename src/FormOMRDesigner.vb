' Adds two save commands to the layers list's context menu, enables them from the marks in the
' current page layout, and saves registration marks or a full answer-key package through the
' object library service. It also opens the answer-sheet page border dialog after clearing every
' active tool, and runs the auto-save recovery session that starts on Shown, offers recovery of
' abandoned sessions and clears snapshots on save, discard and close. The menu code keeps its
' state in menu-item and timer fields; the recovery code keeps its state in the OMRASR_ fields.
' Both are driven by the form's Shown and FormClosed events. The file also holds the name
' prefixes, colours and control-name tables that the rest of the form uses.
Option Strict On
Imports System.ComponentModel
Imports System.Text.Json
Imports SkiaSharp

Partial Public Class FormOMRDesigner
    Inherits System.Windows.Forms.Form

    Private Const MaximumCustomCursorSize As Integer = 64

#Region "Answer Key marks save menu"
    ''' <summary>
    ''' These texts are both the visible captions and the lookup keys: FindMenuItemByText matches
    ''' them ignoring case, so an item already in the menu is reused rather than added twice.
    ''' </summary>
    Private Const SaveRegistrationMarksMenuText As String = "Save Registration Marks"
    Private Const SaveAnswerKeyMarksMenuText As String = "Save Answer Key Marks"
    ''' <summary>
    ''' Set once both items and the Opening handler are in place, and cleared when the list gets a
    ''' new menu or the form closes.
    ''' </summary>
    Private AnswerKeyMarksSaveMenuInstalled As Boolean
    ''' <summary>
    ''' Holds the item whether it was created here or found in the menu; it is Nothing if a found
    ''' item with the same text is not a ToolStripMenuItem, which the Opening handler checks for.
    ''' </summary>
    Private SaveRegistrationMarksMenuItem As ToolStripMenuItem
    Private SaveAnswerKeyMarksMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Created lazily and reused; its Tag carries the number of failed install attempts as an
    ''' Integer.
    ''' </summary>
    Private AnswerKeyMarksSaveMenuRetryTimer As Timer

    Private Sub FormOMRDesigner_AnswerKeyMarksSaveMenu_Shown(sender As System.Object, e As System.EventArgs) Handles Me.Shown
        Try
            ' BeginInvoke posts the install to the message queue, so it runs after the Shown
            ' handlers return, when a menu attached late in startup may exist. A disposed form or
            ' missing handle ends the attempt quietly.
            BeginInvoke(New Action(AddressOf BeginAnswerKeyMarksSaveMenuInstallation))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub BeginAnswerKeyMarksSaveMenuInstallation()
        If IsDisposed Then Exit Sub
        If OMRLIST_ListViewDesignerObjects Is Nothing Then Exit Sub

        ' Removing the handler before adding it keeps exactly one subscription, even if this
        ' method runs more than once.
        RemoveHandler OMRLIST_ListViewDesignerObjects.ContextMenuStripChanged, AddressOf LayersList_ContextMenuStripChanged
        AddHandler OMRLIST_ListViewDesignerObjects.ContextMenuStripChanged, AddressOf LayersList_ContextMenuStripChanged

        ' If the menu is already there the work is done; otherwise the timer keeps polling until
        ' it appears.
        If TryInstallAnswerKeyMarksSaveMenu() Then Exit Sub

        If AnswerKeyMarksSaveMenuRetryTimer Is Nothing Then
            AnswerKeyMarksSaveMenuRetryTimer = New Timer() With {
                .Interval = 150
            }
            AddHandler AnswerKeyMarksSaveMenuRetryTimer.Tick, AddressOf AnswerKeyMarksSaveMenuRetryTimer_Tick
        End If

        ' The count is reset to 0 so that each call starts a full new run of retries.
        AnswerKeyMarksSaveMenuRetryTimer.Tag = 0
        AnswerKeyMarksSaveMenuRetryTimer.Start()
    End Sub

    ''' <summary>
    ''' Items added to the old ContextMenuStrip do not move to a new one, so the install runs again
    ''' on whatever menu is now attached.
    ''' </summary>
    Private Sub LayersList_ContextMenuStripChanged(sender As Object, e As EventArgs)
        AnswerKeyMarksSaveMenuInstalled = False
        TryInstallAnswerKeyMarksSaveMenu()
    End Sub

    ''' <summary>
    ''' Stops on the first success or after 20 failed ticks. A Tag that is not an Integer counts as
    ''' 0.
    ''' </summary>
    Private Sub AnswerKeyMarksSaveMenuRetryTimer_Tick(sender As Object, e As EventArgs)
        If TryInstallAnswerKeyMarksSaveMenu() Then
            AnswerKeyMarksSaveMenuRetryTimer.Stop()
            Exit Sub
        End If

        Dim retryCount As Integer = 0
        If TypeOf AnswerKeyMarksSaveMenuRetryTimer.Tag Is Integer Then
            retryCount = CInt(AnswerKeyMarksSaveMenuRetryTimer.Tag)
        End If

        retryCount += 1
        AnswerKeyMarksSaveMenuRetryTimer.Tag = retryCount

        ' With a 150 ms interval, 20 ticks give about 3 seconds of polling after the first attempt
        ' fails; the 20th failure sets retryCount to 20 and stops the timer.
        If retryCount >= 20 Then
            AnswerKeyMarksSaveMenuRetryTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the form is disposed, the list is missing or no menu is attached;
    ''' otherwise it makes sure both items exist and returns True. Existing items are found by text,
    ''' so repeated calls from the timer or a menu change add nothing twice.
    ''' </summary>
    Private Function TryInstallAnswerKeyMarksSaveMenu() As Boolean
        If IsDisposed Then Return False
        If OMRLIST_ListViewDesignerObjects Is Nothing Then Return False

        Dim menu As ContextMenuStrip = OMRLIST_ListViewDesignerObjects.ContextMenuStrip
        If menu Is Nothing Then Return False

        Dim existingRegistrationMarksItem As ToolStripItem = FindMenuItemByText(menu, SaveRegistrationMarksMenuText)
        Dim existingAnswerKeyMarksItem As ToolStripItem = FindMenuItemByText(menu, SaveAnswerKeyMarksMenuText)

        If existingRegistrationMarksItem Is Nothing Then
            SaveRegistrationMarksMenuItem = New ToolStripMenuItem(SaveRegistrationMarksMenuText)
            ' The Click handler is attached only to items created here; a reused item keeps
            ' whatever handlers it already had.
            AddHandler SaveRegistrationMarksMenuItem.Click, AddressOf SaveRegistrationMarksMenuItem_Click
            menu.Items.Add(SaveRegistrationMarksMenuItem)
        Else
            SaveRegistrationMarksMenuItem = TryCast(existingRegistrationMarksItem, ToolStripMenuItem)
        End If

        If existingAnswerKeyMarksItem Is Nothing Then
            SaveAnswerKeyMarksMenuItem = New ToolStripMenuItem(SaveAnswerKeyMarksMenuText)
            AddHandler SaveAnswerKeyMarksMenuItem.Click, AddressOf SaveAnswerKeyMarksMenuItem_Click
            menu.Items.Add(SaveAnswerKeyMarksMenuItem)
        Else
            SaveAnswerKeyMarksMenuItem = TryCast(existingAnswerKeyMarksItem, ToolStripMenuItem)
        End If

        ' Enable states are worked out again every time the menu opens, so they follow the layout
        ' as it is at that moment.
        RemoveHandler menu.Opening, AddressOf AnswerKeyMarksSaveMenu_Opening
        AddHandler menu.Opening, AddressOf AnswerKeyMarksSaveMenu_Opening
        AnswerKeyMarksSaveMenuInstalled = True

        Return True
    End Function

    ''' <summary>
    ''' Searches only the menu's top-level items, not their drop-downs, and returns the first item
    ''' whose text matches ignoring case.
    ''' </summary>
    Private Shared Function FindMenuItemByText(menu As ContextMenuStrip, expectedText As String) As ToolStripItem
        If menu Is Nothing Then Return Nothing

        For Each item As ToolStripItem In menu.Items
            If item Is Nothing Then Continue For
            If String.Equals(item.Text, expectedText, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The answer-key item needs both kinds of mark because its package includes the registration
    ''' marks. Example: a layout with 4 registration marks and no highlight shapes enables the
    ''' registration item and disables the answer-key item.
    ''' </summary>
    Private Sub AnswerKeyMarksSaveMenu_Opening(sender As Object, e As CancelEventArgs)
        Dim layout As OMRTemplateLayoutDefinition = GetCurrentAnswerKeySaveLayout()
        If SaveRegistrationMarksMenuItem IsNot Nothing Then
            SaveRegistrationMarksMenuItem.Enabled = HasRegistrationMarks(layout)
        End If

        If SaveAnswerKeyMarksMenuItem IsNot Nothing Then
            SaveAnswerKeyMarksMenuItem.Enabled = HasRegistrationMarks(layout) AndAlso HasAnswerKeyMarks(layout)
        End If
    End Sub

    Private Sub SaveRegistrationMarksMenuItem_Click(sender As Object, e As EventArgs)
        Dim layout As OMRTemplateLayoutDefinition = GetCurrentAnswerKeySaveLayout()
        Dim objectIds As List(Of String) = GetAllRegistrationMarkIds(layout)
        SaveSemanticMarkPackage(layout, objectIds, OMRObjectLibrarySaveFilter.RegistrationMarks, "Registration Marks")
    End Sub

    Private Sub SaveAnswerKeyMarksMenuItem_Click(sender As Object, e As EventArgs)
        Dim layout As OMRTemplateLayoutDefinition = GetCurrentAnswerKeySaveLayout()
        ' The package IDs are the registration marks followed by the answer-key marks, each listed
        ' once.
        Dim objectIds As List(Of String) = GetAllAnswerKeyPackageIds(layout)
        SaveSemanticMarkPackage(layout, objectIds, OMRObjectLibrarySaveFilter.AnswerKeyMarks, "Answer Key")
    End Sub

    ''' <summary>
    ''' Steps run in this order: check there is something to save, pass the license gate, ask for a
    ''' name, save, then report the counts. A layout lost or emptied since the menu opened stops at
    ''' the first check.
    ''' </summary>
    Private Sub SaveSemanticMarkPackage(layout As OMRTemplateLayoutDefinition,
                                               objectIds As List(Of String),
                                               filter As OMRObjectLibrarySaveFilter,
                                               defaultDisplayName As String)
        If layout Is Nothing OrElse objectIds Is Nothing OrElse objectIds.Count = 0 Then
            MessageBox.Show(Me, OMRMessageBoxText.T("M018", "No matching marks are available to save."), OMRMessageBoxText.T("M019", "Save Marks"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' The operation is reported to the license monitor before the block check. A blocked save
        ' shows the notice and stops before the user is asked for anything.
        OMRLicenseOperationMonitor.Observe(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "AnswerKey.SaveMarkPackage")
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.SaveChanges, "AnswerKey.SaveMarkPackage") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Exit Sub
        End If

        ' InputBox returns an empty string when cancelled, so a cancel and a blank or all-space
        ' name both end here without saving.
        Dim displayName As String = InputBox("Enter a name for the saved mark set:", "Save Marks", defaultDisplayName).Trim()
        If displayName.Length = 0 Then Exit Sub

        ' Both variables are passed to SaveSelection; savedObjectCount, starting at 0, is the
        ' total the success message reports.
        Dim originalLibraryId As String = String.Empty
        Dim savedObjectCount As Integer = 0

        Try
            If Not OMRObjectLibraryService.SaveSelection(layout,
                                                         objectIds,
                                                         filter,
                                                         displayName,
                                                         originalLibraryId,
                                                         savedObjectCount) Then
                ' A False result from the service is shown as a warning, not an error.
                MessageBox.Show(Me, OMRMessageBoxText.T("M020", "No matching marks were saved."), OMRMessageBoxText.T("M019", "Save Marks"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim successMessage As String = OMRMessageBoxText.F("M154", "{0} mark(s) saved successfully.", savedObjectCount.ToString())

            If filter = OMRObjectLibrarySaveFilter.AnswerKeyMarks Then
                ' For the answer-key package, the two per-kind counts are read again from the
                ' current layout, while the total comes from the save. Example: 4 registration
                ' marks and 30 highlights show as 4, 30 and the returned total.
                Dim registrationMarkCount As Integer = GetAllRegistrationMarkIds(layout).Count
                Dim answerKeyMarkCount As Integer = GetAllAnswerKeyMarkIds(layout).Count
                successMessage = OMRMessageBoxText.F("M155", "Complete Answer Key saved successfully.\n\nRegistration Marks: {0}\nAnswer Key Marks: {1}\nTotal saved objects: {2}", registrationMarkCount.ToString(), answerKeyMarkCount.ToString(), savedObjectCount.ToString())
            End If

            MessageBox.Show(Me, successMessage, OMRMessageBoxText.T("M019", "Save Marks"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Any exception from the save is shown with its message and goes no further.
            MessageBox.Show(Me, OMRMessageBoxText.F("M021", "Unable to save the marks.\n{0}", ex.Message), OMRMessageBoxText.T("M019", "Save Marks"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function GetCurrentAnswerKeySaveLayout() As OMRTemplateLayoutDefinition
        ' Returns Nothing when the designer or its page surface is missing; every ID helper below
        ' turns Nothing into an empty list, so the menu items end up disabled and a click shows
        ' the "nothing to save" message.
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing Then Return Nothing
        Return UserControlomrPageDesigner1.PageSurface.CurrentLayout
    End Function

    Private Shared Function HasRegistrationMarks(layout As OMRTemplateLayoutDefinition) As Boolean
        Return GetAllRegistrationMarkIds(layout).Count > 0
    End Function

    Private Shared Function HasAnswerKeyMarks(layout As OMRTemplateLayoutDefinition) As Boolean
        Return GetAllAnswerKeyMarkIds(layout).Count > 0
    End Function

    ''' <summary>
    ''' Skips a null layout, a null list, null entries and blank IDs. Duplicates are not removed
    ''' here.
    ''' </summary>
    Private Shared Function GetAllRegistrationMarkIds(layout As OMRTemplateLayoutDefinition) As List(Of String)
        Dim idList As New List(Of String)()

        If layout Is Nothing Then Return idList
        If layout.RegistrationMarks Is Nothing Then Return idList

        For Each registrationMark As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
            If registrationMark Is Nothing Then Continue For
            If String.IsNullOrWhiteSpace(registrationMark.Id) Then Continue For
            idList.Add(registrationMark.Id)
        Next

        Return idList
    End Function

    ''' <summary>
    ''' Keeps order and drops repeats, using List.Contains, which compares case-sensitively.
    ''' Example: registration ["r1","r2"] and highlights ["h1","r1"] give ["r1","r2","h1"].
    ''' </summary>
    Private Shared Function GetAllAnswerKeyPackageIds(layout As OMRTemplateLayoutDefinition) As List(Of String)
        Dim idList As New List(Of String)()

        For Each registrationMarkId As String In GetAllRegistrationMarkIds(layout)
            If Not idList.Contains(registrationMarkId) Then idList.Add(registrationMarkId)
        Next

        For Each answerKeyMarkId As String In GetAllAnswerKeyMarkIds(layout)
            If Not idList.Contains(answerKeyMarkId) Then idList.Add(answerKeyMarkId)
        Next

        Return idList
    End Function

    ''' <summary>
    ''' Collects the IDs of shapes that count as answer-key highlights, skipping null shapes and
    ''' blank IDs.
    ''' </summary>
    Private Shared Function GetAllAnswerKeyMarkIds(layout As OMRTemplateLayoutDefinition) As List(Of String)
        Dim idList As New List(Of String)()

        If layout Is Nothing Then Return idList
        If layout.Shapes Is Nothing Then Return idList

        For Each shapeItem As OMRShapeLayoutItem In layout.Shapes
            If shapeItem Is Nothing Then Continue For
            If Not IsAnswerKeyMarkForSaveMenu(shapeItem) Then Continue For
            If String.IsNullOrWhiteSpace(shapeItem.Id) Then Continue For
            idList.Add(shapeItem.Id)
        Next

        Return idList
    End Function

    ''' <summary>
    ''' Tests the trimmed Id first and the trimmed Name second; Nothing counts as empty. Example: Id
    ''' " BUBBLEHIGHLIGHT_q3 " matches after trimming, and Name "BubbleHighlight_A" matches whatever
    ''' the Id is.
    ''' </summary>
    Private Shared Function IsAnswerKeyMarkForSaveMenu(shapeItem As OMRShapeLayoutItem) As Boolean
        If shapeItem Is Nothing Then Return False

        Dim technicalId As String = If(shapeItem.Id, String.Empty).Trim()
        If technicalId.StartsWith(BubbleHighlightTechnicalIdPrefix, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim visibleName As String = If(shapeItem.Name, String.Empty).Trim()
        Return visibleName.StartsWith(BubbleHighlightVisibleNamePrefix, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Stops and frees the retry timer and unhooks the list handler, so no tick or menu-change
    ''' event runs against a closed form.
    ''' </summary>
    Private Sub FormOMRDesigner_AnswerKeyMarksSaveMenu_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If AnswerKeyMarksSaveMenuRetryTimer IsNot Nothing Then
            AnswerKeyMarksSaveMenuRetryTimer.Stop()
            RemoveHandler AnswerKeyMarksSaveMenuRetryTimer.Tick, AddressOf AnswerKeyMarksSaveMenuRetryTimer_Tick
            AnswerKeyMarksSaveMenuRetryTimer.Dispose()
            AnswerKeyMarksSaveMenuRetryTimer = Nothing
        End If

        If OMRLIST_ListViewDesignerObjects IsNot Nothing Then
            RemoveHandler OMRLIST_ListViewDesignerObjects.ContextMenuStripChanged, AddressOf LayersList_ContextMenuStripChanged
        End If

        AnswerKeyMarksSaveMenuInstalled = False
    End Sub
#End Region

#Region "Answer sheet page border"

    ''' <summary>
    ''' Every tool source is cleared first, including both toolboxes, eyedropper mode and the
    ''' designer's current tool, so no drawing tool or eyedropper is still active behind the modal
    ''' dialog.
    ''' </summary>
    Private Sub ShowAnswerSheetPageBorderSettingsDialog()
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Exit Sub

        RuntimeLastObjectToolboxTool = OMRToolboxToolType.None
        RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.None
        RuntimeObjectToolboxEyedropperActive = False

        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
            OMRLeftToolboxControl.ClearToolSelection()
        End If

        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RuntimeFullScreenObjectToolbox.ClearToolSelection()
        End If

        UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
        ApplyNeutralDesignerTool()

        Dim borderSettings As QuestionPaperPageBorderSettings = UserControlomrPageDesigner1.GetAnswerSheetPageBorderSettings()
        Using borderDialog As New FormQuestionPaperBorderSettings(borderSettings)
            If borderDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' Settings are applied only on OK; Cancel leaves the page border unchanged.
            ' ResultSettings is read before Using disposes the dialog.
            UserControlomrPageDesigner1.ApplyAnswerSheetPageBorderSettings(borderDialog.ResultSettings)
        End Using
    End Sub

#End Region

#Region "Auto-save recovery"

    ''' <summary>
    ''' 60000 ms, so the timer ticks once a minute.
    ''' </summary>
    Private Const OMRASR_TimerIntervalMilliseconds As Integer = 60000
    Private OMRASR_Session As OMRAutoSaveRecoverySession
    Private OMRASR_Timer As Timer
    ''' <summary>
    ''' Set before any work, so the Shown handler runs its setup at most once, even if that setup
    ''' throws.
    ''' </summary>
    Private OMRASR_Initialized As Boolean
    ''' <summary>
    ''' Once set, OMRASR_IsStillTheSameDirtyDocument always returns False.
    ''' </summary>
    Private OMRASR_Closing As Boolean
    ''' <summary>
    ''' Guards the recovery dialog against being shown twice or re-entered while it is open.
    ''' </summary>
    Private OMRASR_RecoveryWindowShown As Boolean
    Private OMRASR_LastAutoSavedDocumentJson As String
    Private OMRASR_LastAutoSavedLinkedAnswerSheetJson As String
    ''' <summary>
    ''' The session whose snapshots were recovered into this form; its snapshots and marker are
    ''' deleted on manual save, discard and close.
    ''' </summary>
    Private OMRASR_RecoveredSourceSessionId As String
    Private OMRASR_SaveInProgress As Boolean

    ''' <summary>
    ''' Starts the session, hooks change events, starts the timer and, if an earlier session was
    ''' abandoned, posts the recovery window so that it shows once the form is on screen. Any
    ''' failure is swallowed, which leaves auto-save off for this form.
    ''' </summary>
    Private Sub OMRASR_FormShown(sender As Object, e As EventArgs) Handles Me.Shown
        If OMRASR_Initialized Then Exit Sub
        OMRASR_Initialized = True

        Try
            OMRASR_Session = OMRAutoSaveRecoveryService.BeginSession()
            OMRASR_WireDocumentChangeNotifications()

            OMRASR_Timer = New Timer() With {
                .Interval = OMRASR_TimerIntervalMilliseconds
            }
            AddHandler OMRASR_Timer.Tick, AddressOf OMRASR_Timer_Tick
            OMRASR_Timer.Start()

            If OMRASR_Session.HadAbandonedSession Then
                Try
                    BeginInvoke(New MethodInvoker(AddressOf OMRASR_ShowRecoveryWindow))
                Catch ex As InvalidOperationException
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped before snapshots are deleted, so no tick runs during cleanup. The
    ''' session is ended last.
    ''' </summary>
    Private Sub OMRASR_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OMRASR_StopTimer()
        OMRASR_DeleteCurrentSessionRecovery()
        OMRASR_DeleteRecoveredSourceSessionRecovery()
        OMRAutoSaveRecoveryService.EndSession(OMRASR_Session)
    End Sub

    ''' <summary>
    ''' The Finally block clears the field even if Stop or Dispose throws, so later calls return at
    ''' once and the method can run repeatedly.
    ''' </summary>
    Private Sub OMRASR_StopTimer()
        If OMRASR_Timer Is Nothing Then Exit Sub

        Try
            OMRASR_Timer.Stop()
            RemoveHandler OMRASR_Timer.Tick, AddressOf OMRASR_Timer_Tick
            OMRASR_Timer.Dispose()
        Catch ex As Exception
        Finally
            OMRASR_Timer = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Both page layout changes and question-paper undo/redo history changes are routed to the same
    ''' handler.
    ''' </summary>
    Private Sub OMRASR_WireDocumentChangeNotifications()
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
            AddHandler UserControlomrPageDesigner1.PageSurface.LayoutChanged, AddressOf OMRASR_DocumentChanged
        End If

        If QuestionPaperDesigner IsNot Nothing Then
            AddHandler QuestionPaperDesigner.UndoRedoHistoryChanged, AddressOf OMRASR_DocumentChanged
        End If
    End Sub

    Private Sub OMRASR_DocumentChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Compares a captured project ID and JSON pair with the live document. It returns True only
    ''' while a template is open, not closing and still dirty, the project ID matches ignoring case,
    ''' and both snapshots match exactly. A snapshot that throws counts as changed.
    ''' </summary>
    Private Function OMRASR_IsStillTheSameDirtyDocument(projectId As String, documentJson As String, linkedAnswerSheetJson As String) As Boolean
        If Not _isTemplateOpen OrElse OMRASR_Closing OrElse _currentTemplateProject Is Nothing OrElse Not OMRTP_IsCurrentTemplateDirty() Then Return False
        If Not String.Equals(_currentTemplateProject.ProjectId, projectId, StringComparison.OrdinalIgnoreCase) Then Return False

        Try
            Return String.Equals(OMRTP_GetCurrentDocumentSnapshot(), documentJson, StringComparison.Ordinal) AndAlso
                   String.Equals(OMRTP_GetCurrentLinkedAnswerSheetSnapshot(), linkedAnswerSheetJson, StringComparison.Ordinal)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deleting the snapshots empties the last-auto-saved fields, so the saved snapshots must be
    ''' copied in after the deletes or they would be wiped.
    ''' </summary>
    Private Sub OMRASR_OnManualSaveCommitted()
        OMRASR_DeleteCurrentSessionRecovery()
        OMRASR_DeleteRecoveredSourceSessionRecovery()
        OMRASR_LastAutoSavedDocumentJson = OMRTP_SavedLayoutSnapshot
        OMRASR_LastAutoSavedLinkedAnswerSheetJson = OMRTP_SavedLinkedAnswerSheetSnapshot
    End Sub

    Private Sub OMRASR_OnFormClosingConfirmed()
        OMRASR_Closing = True
        OMRASR_StopTimer()
    End Sub

    Private Sub OMRASR_OnDocumentDiscarded()
        OMRASR_DeleteCurrentSessionRecovery()
        OMRASR_DeleteRecoveredSourceSessionRecovery()
    End Sub

    ''' <summary>
    ''' Removes this session's snapshots and empties the last-auto-saved JSON; unlike the method
    ''' below, it leaves the session marker in place.
    ''' </summary>
    Private Sub OMRASR_DeleteCurrentSessionRecovery()
        If OMRASR_Session Is Nothing Then Exit Sub

        OMRAutoSaveRecoveryService.DeleteSnapshotsForSession(OMRASR_Session.SessionId)
        OMRASR_LastAutoSavedDocumentJson = String.Empty
        OMRASR_LastAutoSavedLinkedAnswerSheetJson = String.Empty
    End Sub

    ''' <summary>
    ''' A blank ID means nothing was recovered. Clearing the ID afterwards makes a second call do
    ''' nothing.
    ''' </summary>
    Private Sub OMRASR_DeleteRecoveredSourceSessionRecovery()
        If String.IsNullOrWhiteSpace(OMRASR_RecoveredSourceSessionId) Then Exit Sub

        OMRAutoSaveRecoveryService.DeleteSnapshotsForSession(OMRASR_RecoveredSourceSessionId)
        OMRAutoSaveRecoveryService.DeleteSessionMarker(OMRASR_RecoveredSourceSessionId)
        OMRASR_RecoveredSourceSessionId = String.Empty
    End Sub

    Private Sub OMRASR_ShowRecoveryWindow()
        ' Automatic path: nothing is shown when there are no snapshots.
        OMRASR_ShowRecoveryWindowCore(False)
    End Sub

    Private Sub OMRASR_ShowRecoveryWindowManually()
        ' Manual path: the dialog opens even with an empty snapshot list.
        OMRASR_ShowRecoveryWindowCore(True)
    End Sub

    ''' <summary>
    ''' The flag is set before the modal dialog opens, which blocks re-entry. An automatic call that
    ''' finds no snapshots clears it again so a later manual call can still show the dialog. After
    ''' the dialog has been shown the flag stays set, and later calls return at once.
    ''' </summary>
    Private Sub OMRASR_ShowRecoveryWindowCore(forceShow As Boolean)
        If OMRASR_RecoveryWindowShown OrElse IsDisposed Then Exit Sub
        OMRASR_RecoveryWindowShown = True

        Dim availableSnapshots As List(Of OMRAutoSaveRecoverySnapshotInfo) = OMRAutoSaveRecoveryService.GetAvailableSnapshots()
        If availableSnapshots.Count = 0 AndAlso Not forceShow Then
            OMRASR_RecoveryWindowShown = False
            Exit Sub
        End If

        Using recoveryDialog As New FormOMRAutoSaveRecovery(availableSnapshots)
            ' A snapshot is applied only when the user confirms with OK and has actually selected
            ' one.
            If recoveryDialog.ShowDialog(Me) = DialogResult.OK AndAlso recoveryDialog.SelectedSnapshot IsNot Nothing Then
                OMRASR_ApplyRecoveredSnapshot(recoveryDialog.SelectedSnapshot)
            End If
        End Using
    End Sub

#End Region

#Region "Bubble Highlight"

    ' Answer key highlight objects are recognised by a fixed technical id or visible name prefix.
    Private Const BubbleHighlightTechnicalIdPrefix As String = "bubblehighlight_"
    ''' <summary>
    ''' Both prefixes are compared ignoring case, so they match the same strings; the first is
    ''' tested against a shape's Id and this one against its Name.
    ''' </summary>
    Private Const BubbleHighlightVisibleNamePrefix As String = "BubbleHighlight_"

    ' Tool state of the runtime full-screen object toolbox: the last object tool,
    ' the last tool other than Eyedropper and whether Eyedropper is active.
    Private RuntimeFullScreenObjectToolbox As OMRFullScreenObjectToolbox
    Private RuntimeLastObjectToolboxTool As OMRToolboxToolType
    Private RuntimeObjectToolboxEyedropperActive As Boolean
    Private RuntimeLastNonEyedropperObjectTool As OMRToolboxToolType

    Private OMRLeftToolboxControl As UC_OMRLeftToolbox
    ''' <summary>
    ''' Its ProjectId is compared ignoring case when checking whether the document is still the
    ''' same.
    ''' </summary>
    Private _currentTemplateProject As OMRTemplateProject
    Private _isTemplateOpen As Boolean
    ''' <summary>
    ''' Copied into the last-auto-saved fields after a manual save.
    ''' </summary>
    Private OMRTP_SavedLayoutSnapshot As String
    Private OMRTP_SavedLinkedAnswerSheetSnapshot As String
    ''' <summary>
    ''' The list whose ContextMenuStrip receives the two save items.
    ''' </summary>
    Private OMRLIST_ListViewDesignerObjects As ListView
    Private ImageButtonToggleWorkspaceFullScreen As HighQualityImageButton
    Private QuestionPaperDesigner As UserControlQuestionPaperDesigner
    Private Shared ReadOnly BubbleHighlighterPreferredNames As String() = {
        "ButtonBubbleHighlighter",
        "ButtonHighlighter",
        "ButtonHighlight",
        "ButtonPinkHighlighter",
        "Highlighter",
        "Button3"
    }
    Private Shared ReadOnly BubbleHighlighterActiveBackColor As Color = Color.FromArgb(255, 224, 235)

    Private Shared ReadOnly CorrectionMapPdfButtonAliases As String() = {
        "ButtonSaveCorrectionMapPdf",
        "ButtonSaveCorrectionMap",
        "ButtonCorrectionMapPdf",
        "ButtonCorrectionMap"
    }

#End Region

#Region "Empty objects"

    ''' <summary>
    ''' One Random shared by every instance of the form, so repeated draws continue one sequence
    ''' instead of creating a new generator each time.
    ''' </summary>
    Private Shared ReadOnly OMREMPTY_ColorRandom As New Random()

#End Region

#Region "Floating Magnifier"

    ' Accent colour of the floating magnifier toggle.
    Private Shared ReadOnly FloatingMagnifierActiveBackColor As Color = Color.FromArgb(199, 21, 133)

#End Region

#Region "Left toolbox"

    ' Dark grey
    Private Shared ReadOnly OMRLIST_ColorSectionHeader As Color = Color.FromArgb(64, 64, 64)

    ' #EEEEEE
    Private Shared ReadOnly OMRLIST_ColorSectionHeaderText As Color = Color.FromArgb(238, 238, 238)

    ' Pure white lists
    Private Shared ReadOnly OMRLIST_ColorLayersBackground As Color = Color.White
    Private Shared ReadOnly OMRLIST_ColorPropertiesBackground As Color = Color.White


    ' #E8E8E8
    Private Shared ReadOnly OMRLIST_ColorAlternateRowFill As Color = Color.FromArgb(232, 232, 232)

    ' #808080
    Private Shared ReadOnly OMRLIST_ColorSplitter As Color = Color.FromArgb(128, 128, 128)

    ' Readable text
    Private Shared ReadOnly OMRLIST_ColorBodyText As Color = Color.FromArgb(38, 47, 58)
    Private Shared ReadOnly OMRLIST_ColorMutedText As Color = Color.FromArgb(105, 116, 126)

    ' Selected layer:
    ' light purple fill #E28BEF
    ' dark purple border #B04FC2
    Private Shared ReadOnly OMRLIST_ColorSelectedLayerFill As Color = Color.FromArgb(226, 139, 239)
    Private Shared ReadOnly OMRLIST_ColorSelectedLayerBorder As Color = Color.FromArgb(176, 79, 194)

    ' Answer key map folder fill: #FFECCC
    Private Shared ReadOnly OMRLIST_ColorAnswerMapFolderFill As Color = Color.FromArgb(255, 236, 204)

    ' Layer type card colors:
    ' #EEEEEE
    ' #FFE599
    ' #FFDCDC
    Private Shared ReadOnly OMRLIST_ColorLayerTypeEmptyObject As Color = Color.FromArgb(238, 238, 238)
    Private Shared ReadOnly OMRLIST_ColorLayerTypeFolder As Color = Color.FromArgb(255, 229, 153)
    Private Shared ReadOnly OMRLIST_ColorLayerTypePage As Color = Color.FromArgb(255, 220, 220)

    ' Primary layer selection refers to the single top selected layer/card.
    Private Shared ReadOnly OMRLIST_ColorPrimaryLayerSelectionFill As Color = OMRLIST_ColorSelectedLayerFill
    ''' <summary>
    ''' These hold the same Color values as the selected-layer fill and border above.
    ''' </summary>
    Private Shared ReadOnly OMRLIST_ColorPrimaryLayerSelectionBorder As Color = OMRLIST_ColorSelectedLayerBorder

    ' Secondary selected layer/card:
    ' #EB9948, #F7BE80, border #BE6721
    Private Shared ReadOnly OMRLIST_ColorSecondarySelectedLayerFill As Color = Color.FromArgb(235, 153, 72)
    Private Shared ReadOnly OMRLIST_ColorSecondarySelectedLayerFillAlternate As Color = Color.FromArgb(247, 190, 128)
    Private Shared ReadOnly OMRLIST_ColorSecondarySelectedLayerBorder As Color = Color.FromArgb(190, 103, 33)

    ' Property setup states for the split-card property editors.
    ' Required: #FFD966
    ' Optional: #E0E0E0
    ' Canvas setup / valid: #C6EFCE
    ' Preset: #4ABAFF
    Private Shared ReadOnly OMRLIST_ColorPropertyRequiredSetup As Color = Color.FromArgb(255, 217, 102)
    Private Shared ReadOnly OMRLIST_ColorPropertyOptionalSetup As Color = Color.FromArgb(224, 224, 224)
    Private Shared ReadOnly OMRLIST_ColorPropertyCanvasSetup As Color = Color.FromArgb(198, 239, 206)
    Private Shared ReadOnly OMRLIST_ColorPropertyPresetSetup As Color = Color.FromArgb(74, 186, 255)

#End Region

#Region "Designer tooltip ownership"

    ' Names of the controls whose tooltips are managed by the designer's tooltip owner.
    Private Shared ReadOnly OMRTOOLTIP_OwnerManagedNames As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ButtonUndo",
        "ButtonRedo",
        "ButtonCut",
        "ButtonCopy",
        "ButtonPaste",
        "ButtonDuplicate",
        "ButtonDelete",
        "ButtonBringToFront",
        "ButtonSendToBack",
        "ButtonTogglePageInheritance",
        "ButtonExportToPdf",
        "ButtonSaveCorrectionMapPdf",
        "ButtonPrintSheet",
        "ButtonOpenLocalGradingServer",
        "ImageButtonToggleWorkspaceFullScreen",
        "ButtonCursorTool",
        "ButtonObjectMultiSelect",
        "ButtonScenePanHand",
        "ButtonFocusWheel",
        "ButtonMoveTool",
        "ButtonBubbleSelection",
        "ButtonResizeTool",
        "ButtonMeasurementRuler",
        "ButtonMeasurementTools",
        "ButtonObjectSnap",
        "ObjectToolboxButton_Table",
        "ObjectToolboxButton_Eyedropper",
        "ObjectToolboxEyedropperPalette",
        "ObjectToolboxButton_BubbleWizard",
        "ObjectToolboxButton_Text",
        "ObjectToolboxButton_Line",
        "ObjectToolboxButton_Frame",
        "ObjectToolboxButton_Shape",
        "ObjectToolboxButton_BubbleGroup",
        "ObjectToolboxButton_RegistrationMark",
        "ObjectToolboxButton_QRCode",
        "ObjectToolboxButton_Image"
    }

#End Region

End Class
