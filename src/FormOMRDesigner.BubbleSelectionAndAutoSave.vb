' Handles messages posted by the OMR designer's WebView page, turns bubble selection mode on or
' off in that page, and periodically writes crash-recovery snapshots of the open template. Page
' messages are parsed into local values first and acted on only after the JSON document is
' released. Those actions update the shared selected-owner id and the pink-fill button state.
' Scripts reach the page through ExecuteOMRWebViewScriptAsync, which the mode setup retries until
' the page accepts them. The autosave timer compares the current document and linked answer sheet
' with the last saved pair and writes a snapshot only when they differ.
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Async Sub event handler: a message with no string "type" is dropped, and parse failures end
    ''' the handler silently, so bad messages never reach the UI.
    ''' </summary>
    Private Async Sub OMRBubbleSelection_WebMessageReceived(
    sender As Object,
    e As CoreWebView2WebMessageReceivedEventArgs
)

        If e Is Nothing Then Return

        ' Kept outside the Using because the raw JSON is passed on unchanged for
        ' "omrApplyPinkSelection" after the document is disposed.
        Dim jsonText As String = String.Empty

        ' These locals carry what the parse found to the dispatch below, so no JsonElement is used
        ' after its JsonDocument is disposed or across an Await.
        Dim messageType As String = String.Empty
        Dim eventName As String = String.Empty
        Dim objectId As String = String.Empty

        Dim hasGridSize As Boolean = False

        Dim selectedBubbleOwnerId As String = String.Empty
        ' Stays 0 when "count" is missing or unparsable, which the dispatch treats as no
        ' selection.
        Dim selectedCount As Integer = 0

        Try
            jsonText = e.WebMessageAsJson

            Using jsonDoc As JsonDocument = JsonDocument.Parse(jsonText)
                Dim root As JsonElement = jsonDoc.RootElement

                Dim typeElement As JsonElement

                If Not root.TryGetProperty("type", typeElement) OrElse
                   typeElement.ValueKind <> JsonValueKind.String Then Return

                messageType = If(typeElement.GetString(), String.Empty)

                ' Designer grid reports: select a mapped object.
                If String.Equals(messageType, "runtimeDesignerBubbleGrid", StringComparison.Ordinal) Then

                    Dim eventElement As JsonElement
                    If root.TryGetProperty("eventName", eventElement) AndAlso eventElement.ValueKind = JsonValueKind.String Then
                        eventName = If(eventElement.GetString(), String.Empty)
                    End If

                    Dim objectIdElement As JsonElement
                    If root.TryGetProperty("objectId", objectIdElement) AndAlso objectIdElement.ValueKind = JsonValueKind.String Then
                        objectId = If(objectIdElement.GetString(), String.Empty)
                    End If

                    ' Ignore grid reports without a valid size.
                    Dim gridWidth As Double = 0
                    Dim gridHeight As Double = 0
                    Dim widthElement As JsonElement
                    Dim heightElement As JsonElement

                    ' Short-circuit chain: a missing key, a zero width or height gives False. A
                    ' non-numeric width makes TryGetDouble throw InvalidOperationException, which
                    ' the Catch below turns into an ignored message. For example, width 120 and
                    ' height 0 gives False.
                    hasGridSize =
                    root.TryGetProperty("width", widthElement) AndAlso
                    root.TryGetProperty("height", heightElement) AndAlso
                    widthElement.TryGetDouble(gridWidth) AndAlso
                    heightElement.TryGetDouble(gridHeight) AndAlso
                    Math.Abs(gridWidth) > 0 AndAlso
                    Math.Abs(gridHeight) > 0

                End If

                ' Bubble selection changed inside the page.
                If String.Equals(messageType, "omrBubbleSelectionChanged", StringComparison.Ordinal) Then

                    Dim selectedOwnerElement As JsonElement
                    If root.TryGetProperty("selectedBubbleOwnerId", selectedOwnerElement) AndAlso
                       selectedOwnerElement.ValueKind = JsonValueKind.String Then
                        selectedBubbleOwnerId = If(selectedOwnerElement.GetString(), String.Empty).Trim()
                    End If

                    Dim countElement As JsonElement
                    If root.TryGetProperty("count", countElement) Then

                        ' Count may arrive as a JSON number or a numeric string. CInt rounds to
                        ' nearest even, so 2.5 becomes 2, and Math.Max clamps negatives, so -3
                        ' becomes 0.
                        If countElement.ValueKind = JsonValueKind.Number Then
                            Dim doubleCount As Double = 0

                            If countElement.TryGetDouble(doubleCount) Then
                                selectedCount = Math.Max(0, CInt(doubleCount))
                            End If

                        ElseIf countElement.ValueKind = JsonValueKind.String Then
                            Dim parsedCount As Integer

                            ' "7" gives 7, while "abc" or "2.5" fail TryParse and leave the count
                            ' at 0.
                            If Integer.TryParse(countElement.GetString(), parsedCount) Then
                                selectedCount = Math.Max(0, parsedCount)
                            End If
                        End If
                    End If

                End If

            End Using

        Catch ex As JsonException
            Return
        Catch ex As ObjectDisposedException
            Return
        Catch ex As InvalidOperationException
            Return
        End Try

        ' A grid "select" needs a non-blank objectId. It changes the selection only when the size
        ' was valid and selection mode is on, and it reports a count of 1.
        If String.Equals(messageType, "runtimeDesignerBubbleGrid", StringComparison.Ordinal) AndAlso
           String.Equals(eventName, "select", StringComparison.Ordinal) AndAlso
           Not String.IsNullOrWhiteSpace(objectId) Then

            If hasGridSize AndAlso _omrBubbleSelectionModeEnabled Then
                _omrSelectedBubbleOwnerId = objectId.Trim()
                UpdateOMRPinkFillButtonStateOnUiThread(1)
            End If

        ElseIf String.Equals(messageType, "omrApplyPinkSelection", StringComparison.Ordinal) Then

            ' The page designer receives the full message text and reads the selection from it
            ' itself.
            If UserControlomrPageDesigner1 IsNot Nothing Then
                UserControlomrPageDesigner1.CreatePersistentPinkCorrectionsFromSelectionMessage(jsonText)
            End If

            If _omrBubbleSelectionModeEnabled AndAlso Not Me.IsDisposed Then

                ' Let the cascade animation/state commit fully before the
                ' runtime grid rebuilds and before the next event can be processed.
                Await Task.Delay(40)

                ' Checked again because the mode may be switched off or the form closed during the
                ' delay.
                If _omrBubbleSelectionModeEnabled AndAlso Not Me.IsDisposed Then
                    Await ExecuteOMRWebViewScriptAsync(
                "if(window.__omrRefreshBubbleSelectionVisuals){" &
                "window.__omrRefreshBubbleSelectionVisuals();" &
                "}")
                End If

            End If

        ElseIf String.Equals(messageType, "runtimeDesignerSelectionCleared", StringComparison.Ordinal) Then

            ' Clearing from the page always drops the stored owner and reports a count of 0 to the
            ' button.
            _omrSelectedBubbleOwnerId = String.Empty
            UpdateOMRPinkFillButtonStateOnUiThread(0)

        ElseIf String.Equals(messageType, "omrBubbleSelectionChanged", StringComparison.Ordinal) Then

            ' The owner is kept only when both the count and the id are present. For example,
            ' count 3 with an empty id still clears the stored owner.
            If selectedCount > 0 AndAlso selectedBubbleOwnerId.Length > 0 Then
                _omrSelectedBubbleOwnerId = selectedBubbleOwnerId
            ElseIf selectedCount <= 0 OrElse selectedBubbleOwnerId.Length = 0 Then
                _omrSelectedBubbleOwnerId = String.Empty
            End If

            ' With selection mode off the button is given 0 whatever the page reported.
            If _omrBubbleSelectionModeEnabled Then
                UpdateOMRPinkFillButtonStateOnUiThread(selectedCount)
            Else
                UpdateOMRPinkFillButtonStateOnUiThread(0)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Turns off move and resize tools, picks the runtime tool, then injects the bootstrap script.
    ''' Because the WebView may not be ready yet, it tries up to 12 times, 100 ms apart. Only after
    ''' the bootstrap succeeds are the cursor data and the mode flag sent.
    ''' </summary>
    Private Async Function ApplyOMRBubbleSelectionModeAsync() As Task

        EnsureOMRBubbleSelectionWebMessageHandler()

        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Return

        ' Bubble selection mode must not enable normal move/resize behavior.
        UserControlomrPageDesigner1.RuntimeMoveToolEnabled = False
        UserControlomrPageDesigner1.RuntimeResizeToolEnabled = False

        If _omrBubbleSelectionModeEnabled Then
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("BubbleSelection")
        Else
            SetOMRBubblePinkFillButtonEnabled(False)
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
        End If

        Dim bootstrapScript As String = BuildOMRBubbleSelectionBootstrapScript()

        Dim cursorDataUri As String = GetOMRBubbleSelectionCursorDataUri()

        ' Sent before the mode script so the cursor data global is already set when the page's
        ' mode function runs.
        Dim initializeCursorScript As String =
    "window.__omrBubbleSelectionCursorData=" &
    JavaScriptSingleQuotedString(cursorDataUri) & ";"

        ' Guarded so the script does nothing if the page has not defined the mode function.
        Dim modeScript As String =
    "if(window.__omrSetBubbleSelectionMode){" &
    "window.__omrSetBubbleSelectionMode(" &
    (If(_omrBubbleSelectionModeEnabled, "true", "false")) &
    ");}"

        For attempt As Integer = 1 To 12

            If Await ExecuteOMRWebViewScriptAsync(bootstrapScript) Then

                ' Called again once a script has run, since the WebView core is known to exist at
                ' this point.
                EnsureOMRBubbleSelectionWebMessageHandler()

                Await ExecuteOMRWebViewScriptAsync(initializeCursorScript)
                Await ExecuteOMRWebViewScriptAsync(modeScript)
                Exit Function
            End If

            ' When turning the mode off, a failed attempt ends the loop instead of waiting and
            ' retrying.
            If Not _omrBubbleSelectionModeEnabled Then
                Exit Function
            End If

            Await Task.Delay(100)

        Next

    End Function

    ''' <summary>
    ''' Reaches CoreWebView2 and ExecuteScriptAsync(String) through reflection, so it works with
    ''' whatever control FindOMRWebViewControl returns as long as it has those members. True means
    ''' only that the script task finished, and the script's own result is discarded. Missing pieces
    ''' and the three caught exceptions give False, while other exceptions reach the caller.
    ''' </summary>
    Private Async Function ExecuteOMRWebViewScriptAsync(script As String) As Task(Of Boolean)
        If String.IsNullOrEmpty(script) Then Return False
        If PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then Return False

        Dim webControl As Control = FindOMRWebViewControl(PanelWorkspace)
        If webControl Is Nothing OrElse webControl.IsDisposed Then Return False

        Try
            Dim coreWebView2Property As Reflection.PropertyInfo = webControl.GetType().GetProperty("CoreWebView2")
            If coreWebView2Property Is Nothing Then Return False

            Dim coreWebView2 As Object = coreWebView2Property.GetValue(webControl)
            If coreWebView2 Is Nothing Then Return False

            Dim executeScriptAsyncMethod As Reflection.MethodInfo = coreWebView2.GetType().GetMethod("ExecuteScriptAsync", New Type() {GetType(String)})
            If executeScriptAsyncMethod Is Nothing Then Return False

            ' Invoke returns the method's Task(Of String), which is awaited here through its base
            ' Task type.
            Dim operationTask As Task = TryCast(executeScriptAsyncMethod.Invoke(coreWebView2, New Object() {script}), Task)
            If operationTask Is Nothing Then Return False

            Await operationTask
            Return True
        Catch ex As ObjectDisposedException
            Return False
        Catch ex As InvalidOperationException
            Return False
        Catch ex As Reflection.TargetInvocationException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Timer tick that autosaves a recovery snapshot. Since an Async Sub returns to the timer at
    ''' its first Await, OMRASR_SaveInProgress is what stops overlapping saves. A closing form, no
    ''' open template or a clean document skips the save.
    ''' </summary>
    Private Async Sub OMRASR_Timer_Tick(sender As Object, e As EventArgs)

        If OMRASR_SaveInProgress OrElse OMRASR_Closing Then Return
        If Not _isTemplateOpen OrElse _currentTemplateProject Is Nothing Then Return

        Try

            If Not OMRTP_IsCurrentTemplateDirty() Then

                ' A non-empty last-saved JSON means a snapshot was written this session, so a
                ' clean document removes the session's recovery data.
                If OMRASR_LastAutoSavedDocumentJson.Length > 0 Then
                    OMRASR_DeleteCurrentSessionRecovery()
                End If

                Return
            End If

            Dim currentDocumentJson As String =
                OMRTP_GetCurrentDocumentSnapshot()

            Dim currentLinkedAnswerSheetJson As String =
                OMRTP_GetCurrentLinkedAnswerSheetSnapshot()

            If String.IsNullOrWhiteSpace(currentDocumentJson) Then
                Return
            End If

            ' Both the document and the linked answer sheet must match the last saved pair to
            ' skip, so a change to either one triggers a save.
            If String.Equals(currentDocumentJson, OMRASR_LastAutoSavedDocumentJson, StringComparison.Ordinal) AndAlso
               String.Equals(currentLinkedAnswerSheetJson, OMRASR_LastAutoSavedLinkedAnswerSheetJson, StringComparison.Ordinal) Then
                Return
            End If

            ' Set just before the Await so ticks during the save return at the first guard.
            ' Finally clears it even when the save throws, and the empty Catch keeps the timer
            ' running after any error.
            OMRASR_SaveInProgress = True

            Await OMRASR_SaveRecoverySnapshotAsync(currentDocumentJson, currentLinkedAnswerSheetJson)

        Catch ex As Exception

        Finally

            OMRASR_SaveInProgress = False

        End Try
    End Sub

    ''' <summary>
    ''' Captures a thumbnail, then builds and saves a snapshot from a clone of the current project.
    ''' It gives up if the template or its content changed while the thumbnail was being captured.
    ''' </summary>
    Private Async Function OMRASR_SaveRecoverySnapshotAsync(
    currentDocumentJson As String,
    linkedAnswerSheetJson As String
) As Task

        If _currentTemplateProject Is Nothing Then Return
        If OMRASR_Session Is Nothing Then Return

        ' Read before the first Await so a template switched during capture can be detected.
        Dim sourceProjectId As String = _currentTemplateProject.ProjectId

        ' A GUID in "N" format (32 hex digits, no hyphens) keeps concurrent temp file names
        ' distinct.
        Dim tempThumbnailPath As String =
            Path.Combine(
                Path.GetTempPath(),
                "OMRRecovery_" & Guid.NewGuid().ToString("N") & ".png")

        Try

            Dim thumbnailCaptured As Boolean =
                Await OMRASR_CaptureThumbnailAsync(tempThumbnailPath)

            ' The Await above lets the user keep editing, so a snapshot of outdated content is
            ' dropped rather than saved.
            If Not OMRASR_IsStillTheSameDirtyDocument(
            sourceProjectId,
            currentDocumentJson,
            linkedAnswerSheetJson) Then

                Return
            End If

            ' Changes below go to the clone so the live project is not modified by autosave.
            Dim projectClone As OMRTemplateProject =
                OMRASR_CloneProject(_currentTemplateProject)

            projectClone.ModifiedAtLocal = DateTime.Now

            ' The active canvas state overrides any stale older property.
            If projectClone.DocumentType = OMRTemplateDocumentType.QuestionPaper Then

                projectClone.QuestionPaperJson = currentDocumentJson
                projectClone.ObjectsJson = linkedAnswerSheetJson

            Else

                projectClone.ObjectsJson = currentDocumentJson

            End If

            projectClone.EnsureComponentManifest()

            Dim snapshot As New OMRAutoSaveRecoverySnapshot With {
            .SessionId = OMRASR_Session.SessionId,
            .ProjectId = projectClone.ProjectId,
            .TemplateName = projectClone.TemplateName,
            .SourceTemplatePath = OMRTP_CurrentTemplateFilePath,
            .DocumentType = projectClone.DocumentType,
            .SheetType = projectClone.SheetType,
            .SavedAtLocal = DateTime.Now,
            .ActiveDocumentJson = currentDocumentJson,
            .TemplateProject = projectClone
        }

            ' The thumbnail path is passed only when capture succeeded, otherwise Nothing.
            OMRAutoSaveRecoveryService.SaveSnapshot(
            snapshot,
            If(thumbnailCaptured, tempThumbnailPath, Nothing))

            ' Updated only after SaveSnapshot returns, so a failed save leaves the markers
            ' unchanged and the next tick tries again.
            OMRASR_LastAutoSavedDocumentJson = currentDocumentJson
            OMRASR_LastAutoSavedLinkedAnswerSheetJson = linkedAnswerSheetJson

        Finally

            ' Runs on every path, including the early return, and ignores delete errors so cleanup
            ' never masks the save result.
            If File.Exists(tempThumbnailPath) Then
                Try
                    File.Delete(tempThumbnailPath)
                Catch
                End Try
            End If

        End Try

    End Function

End Class
