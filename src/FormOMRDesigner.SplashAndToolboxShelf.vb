' Wires several designer features into the form: a reusable selection-appearance window, a publish
' button for the single correction map, Smart Fields and symbol or text-block placement, a
' TagPicture tool button, a startup splash gate, and a shelf that parks and restores tool windows.
' Load finds and styles the publish button, while two Shown handlers start the splash readiness
' polling and defer installing the shelf through BeginInvoke. Shelf events are routed to the park
' and restore methods, and each of those ends by refreshing the shelf's toggle state. The four
' startup flags are only read here: the splash stays up until the layout flag is set and the three
' redraw flags are cleared.
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Reflection
Imports System.Text.Json
Imports System.Threading
Imports SkiaSharp

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Panels passed to RestoreRuntimeInspectorPanelForDrag; toggle-all counts them as available
    ''' only when they exist and are not disposed.
    ''' </summary>
    Private OMRLIST_PanelLayers As Panel
    Private OMRLIST_PanelProperties As Panel
    ''' <summary>
    ''' One selection-appearance window is kept across clicks; it is recreated only when it is
    ''' Nothing or disposed, and FormClosed disposes it.
    ''' </summary>
    Private _omrSelectionAppearanceForm As FormSelectionAppearance
    ''' <summary>
    ''' The button is found by name at Load; the image and tooltip created for it are owned here and
    ''' released by DisposeSingleMapPublishButton.
    ''' </summary>
    Private _singleMapPublishButton As Button
    Private _singleMapPublishImage As Image
    Private _singleMapPublishToolTip As ToolTip
    ''' <summary>
    ''' The splash readiness check reveals the form only when this flag is True and the three flags
    ''' below are all False.
    ''' </summary>
    Private IsInitialLayoutRestored As Boolean
    Private IsStartupLayoutPassActive As Boolean
    Private IsStartupRedrawSuppressed As Boolean
    Private IsStartupRedrawReleaseQueued As Boolean

    ''' <summary>
    ''' A new window subscribes to SettingsChanged once, at creation. A surviving window is instead
    ''' reloaded from a clone of the stored current settings, so reopening it shows the latest saved
    ''' values.
    ''' </summary>
    Private Sub OMRSEL_SelectionAppearanceButton_Click(sender As Object, e As EventArgs)
        If _omrSelectionAppearanceForm Is Nothing OrElse _omrSelectionAppearanceForm.IsDisposed Then
            _omrSelectionAppearanceForm = New FormSelectionAppearance()
            AddHandler _omrSelectionAppearanceForm.SettingsChanged, AddressOf OMRSEL_SelectionAppearanceSettingsChanged
        Else
            _omrSelectionAppearanceForm.LoadSettings(OMRSelectionAppearanceStore.Current.Clone())
        End If

        ' Show(Me) sets this form as owner; for an already-open window, BringToFront and Activate
        ' simply bring it forward.
        If Not _omrSelectionAppearanceForm.Visible Then
            _omrSelectionAppearanceForm.Show(Me)
        End If
        _omrSelectionAppearanceForm.BringToFront()
        _omrSelectionAppearanceForm.Activate()
    End Sub

    ''' <summary>
    ''' Live-preview path: every SettingsChanged pushes the settings straight to the page designer,
    ''' and is ignored while the designer control is Nothing.
    ''' </summary>
    Private Sub OMRSEL_SelectionAppearanceSettingsChanged(sender As Object, settings As OMRSelectionAppearanceSettings)
        If UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        UserControlomrPageDesigner1.ApplyRuntimeSelectionAppearance(settings)
    End Sub

    ''' <summary>
    ''' Applies the persisted settings rather than the window's pending ones, using the same Nothing
    ''' guard as the live-preview handler.
    ''' </summary>
    Private Sub OMRSEL_ApplySavedSelectionAppearance()
        If UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        UserControlomrPageDesigner1.ApplyRuntimeSelectionAppearance(OMRSelectionAppearanceStore.Current)
    End Sub

    ''' <summary>
    ''' The handler is removed before Dispose, so the disposed window keeps no delegate pointing
    ''' back at this form.
    ''' </summary>
    Private Sub OMRSEL_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _omrSelectionAppearanceForm IsNot Nothing Then
            RemoveHandler _omrSelectionAppearanceForm.SettingsChanged, AddressOf OMRSEL_SelectionAppearanceSettingsChanged
            _omrSelectionAppearanceForm.Dispose()
            _omrSelectionAppearanceForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on Load, and the early return makes a second call a no-op. Controls.Find with True
    ''' searches nested containers and the first match is used; setup is skipped silently when no
    ''' match exists or the match is not a Button.
    ''' </summary>
    Private Sub InitializeSingleMapPublishButton(sender As Object, e As EventArgs) Handles MyBase.Load
        If _singleMapPublishButton IsNot Nothing Then
            Return
        End If

        Dim foundControls = Controls.Find("ButtonPublishSingleCorrectionMap", True)
        If foundControls.Length = 0 Then
            Return
        End If

        Dim button As Button = TryCast(foundControls(0), Button)
        If button Is Nothing Then
            Return
        End If

        _singleMapPublishButton = button
        ' The icon is read from the Icons folder beside the application; when loading returns
        ' Nothing, the button's background image is left unchanged.
        Dim iconPath As String = IO.Path.Combine(AppContext.BaseDirectory, "Icons", "PublishSingleCorrectionMap.png")
        _singleMapPublishImage = LoadImageWithoutFileLock(iconPath)
        If _singleMapPublishImage IsNot Nothing Then
            button.BackgroundImage = _singleMapPublishImage
        End If
        button.BackgroundImageLayout = ImageLayout.Zoom
        ' The text is cleared and the flat border removed so only the icon shows, while
        ' AccessibleName still gives assistive tools a readable label.
        button.Text = String.Empty
        button.AccessibleName = "Publish single correction map"
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 0

        _singleMapPublishToolTip = New ToolTip()
        _singleMapPublishToolTip.SetToolTip(
            button,
            OMRLanguageBridge.T(
                "ToolTips.ButtonPublishSingleCorrectionMap",
                "Publish the current single correction map to the server"))

        ' The Disposed subscription ties the cleanup of the tooltip, the image and the click
        ' handler to the form's own disposal.
        AddHandler button.Click, AddressOf PublishSingleCorrectionMap_Click
        AddHandler Disposed, AddressOf DisposeSingleMapPublishButton
    End Sub

    ''' <summary>
    ''' Order matters: the bubble highlighter is switched off first, then an active multi-model
    ''' session must be confirmed away, then the package is built and published. A blank package
    ''' stops with a warning, and any exception is reported as the localized prefix plus the
    ''' exception message.
    ''' </summary>
    Private Sub PublishSingleCorrectionMap_Click(sender As Object, e As EventArgs)
        Try
            If UserControlomrPageDesigner1 IsNot Nothing AndAlso
               Not UserControlomrPageDesigner1.IsDisposed AndAlso
               UserControlomrPageDesigner1.IsBubbleHighlighterToolActive Then
                UserControlomrPageDesigner1.DeactivateBubbleHighlighterTool()
                RestoreBubbleHighlighterInactiveButtonVisual()
            End If

            ' The prompt appears only while a published session exists; No, or closing the box,
            ' cancels without publishing.
            If OMRMultiModelGradingSessionStore.HasPublishedSession Then
                Dim confirmation = MessageBox.Show(
                    Me,
                    $"{OMRLanguageBridge.T("SingleCorrectionPublish.SessionActiveMessage", "A multi-model grading session is currently active.")}{Environment.NewLine}" &
                    $"{OMRLanguageBridge.T("SingleCorrectionPublish.ConfirmReplaceMessage", "Stop it and publish the currently open answer key as a single model?")}{Environment.NewLine}" &
                    $"{OMRLanguageBridge.T("SingleCorrectionPublish.SavedSessionNotice", "The session saved on disk will not be deleted.")}",
                    OMRLanguageBridge.T("SingleCorrectionPublish.SingleModelTitle", "Publish Single Model"),
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Question)

                If confirmation <> DialogResult.Yes Then
                    Return
                End If
            End If

            ' Nothing, empty or whitespace-only JSON is all treated as "no valid answer sheet" and
            ' nothing is published.
            Dim packageJson = BuildSingleMobileGradingPackageJson()
            If String.IsNullOrWhiteSpace(packageJson) Then
                MessageBox.Show(
                    Me,
                    OMRLanguageBridge.T("SingleCorrectionPublish.NoValidAnswerSheet", "No valid answer sheet is currently open."),
                    OMRLanguageBridge.T("SingleCorrectionPublish.CorrectionMapTitle", "Correction Map"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
                Return
            End If

            OMRMultiModelGradingSessionStore.PublishSingle(packageJson)
            MessageBox.Show(
                Me,
                $"{OMRLanguageBridge.T("SingleCorrectionPublish.PublishedInMemory", "A copy of the single correction map has been activated in memory.")}{Environment.NewLine}" &
                $"{OMRLanguageBridge.T("SingleCorrectionPublish.NextPhoneRequest", "The server will provide this map to the next phone request.")}{Environment.NewLine}" &
                $"{OMRLanguageBridge.T("SingleCorrectionPublish.NoFileSaved", "No new file was saved to disk.")}",
                OMRLanguageBridge.T("SingleCorrectionPublish.SingleModelTitle", "Publish Single Model"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(
                Me,
                $"{OMRLanguageBridge.T("SingleCorrectionPublish.PublishFailedPrefix", "Unable to publish the correction map: ").TrimEnd()} {ex.Message}",
                OMRLanguageBridge.T("SingleCorrectionPublish.CorrectionMapTitle", "Correction Map"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Each resource is checked for Nothing, so this runs correctly even when setup returned early
    ''' and some fields were never assigned.
    ''' </summary>
    Private Sub DisposeSingleMapPublishButton(sender As Object, e As EventArgs)
        If _singleMapPublishButton IsNot Nothing Then
            RemoveHandler _singleMapPublishButton.Click, AddressOf PublishSingleCorrectionMap_Click
            _singleMapPublishButton = Nothing
        End If

        If _singleMapPublishToolTip IsNot Nothing Then
            _singleMapPublishToolTip.Dispose()
            _singleMapPublishToolTip = Nothing
        End If

        If _singleMapPublishImage IsNot Nothing Then
            _singleMapPublishImage.Dispose()
            _singleMapPublishImage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Flow: load the entries, where a read failure shows the error and aborts; show the manager
    ''' dialog; read WordToDraw. A blank word means nothing was chosen, and only a non-blank word
    ''' changes tool state and arms drawing.
    ''' </summary>
    Private Sub OMRAnswerSheetSmartFieldsButton_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        Dim entries As List(Of SmartFieldEntry)
        Try
            entries = SmartFieldsStore.LoadEntries()
        Catch ex As Exception
            MessageBox.Show(
                Me,
                OMRLanguageBridge.T(
                    "SmartFieldsAnswerSheet.MsgCannotOpen",
                    "Cannot open Smart Fields because SmartFields.json could not be read.") & Environment.NewLine &
                OMRLanguageBridge.T(
                    "SmartFieldsAnswerSheet.MsgFileUnchanged",
                    "The existing file was not changed.") & Environment.NewLine &
                ex.Message,
                OMRLanguageBridge.T("SmartFieldsCommon.DialogTitle", "Smart Fields"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            Return
        End Try

        Dim selectedWord As String = String.Empty
        Using managerForm As New FormSmartFieldsManager(entries)
            managerForm.ShowDialog(Me)
            selectedWord = managerForm.WordToDraw
        End Using

        If String.IsNullOrWhiteSpace(selectedWord) Then
            Return
        End If

        ' Pan, focus, move and resize modes are switched off and cursor mode on before selecting
        ' the Text tool, so no other interaction mode stays active while the smart field is armed.
        DeactivateRuntimeMeasurementInteractionForExternalTool()
        SetOMRScenePanMode(False)
        SetOMRFocusMode(False)
        SetOMRMoveMode(False)
        SetOMRResizeMode(False)
        SetOMRCursorMode(True)
        ApplySelectedTool(OMRToolboxToolType.Text)

        UserControlomrPageDesigner1.ArmAnswerSheetSmartFieldDrawing(selectedWord)
    End Sub

    ''' <summary>
    ''' True only when the splash coordinator was active at handle creation; both splash handlers
    ''' return immediately while it is False.
    ''' </summary>
    Private _omrSplashProtectedStartup As Boolean
    ''' <summary>
    ''' Polling timer that backs up Application.Idle; it is created in the Shown handler and
    ''' released by OMRStartupSplash_Cleanup.
    ''' </summary>
    Private _omrSplashReadinessTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Setting Opacity to 0 as soon as the handle exists keeps the form from showing half-laid-out
    ''' content before the splash closes.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If OMRStartupSplashCoordinator.IsActive Then
            _omrSplashProtectedStartup = True
            Me.Opacity = 0.0
        End If
    End Sub

    ''' <summary>
    ''' Two triggers call the same readiness check: an 80 ms timer and Application.Idle. Repeated
    ''' calls are harmless because the first successful pass removes both triggers and clears the
    ''' protection flag.
    ''' </summary>
    Private Sub OMRStartupSplash_FormShown(sender As Object, e As EventArgs) Handles Me.Shown
        If Not _omrSplashProtectedStartup Then Return

        ' FormShown stage: Form is visible but still hidden behind splash
        OMRStartupSplashCoordinator.SetStage(OMRStartupSplashStage.FormShown)
        ' Initialize delayed readiness monitor instead of synchronous blocking wait
        _omrSplashReadinessTimer = New System.Windows.Forms.Timer() With {.Interval = 80}
        AddHandler _omrSplashReadinessTimer.Tick, AddressOf OMRStartupSplash_CheckReadiness
        _omrSplashReadinessTimer.Start()
        AddHandler Application.Idle, AddressOf OMRStartupSplash_CheckReadiness
    End Sub

    ''' <summary>
    ''' If the form is disposing, the triggers are removed and the splash is closed without
    ''' restoring opacity. Otherwise nothing happens until the layout is restored and no layout pass
    ''' or redraw suppression is pending.
    ''' </summary>
    Private Sub OMRStartupSplash_CheckReadiness(sender As Object, e As EventArgs)
        If Not _omrSplashProtectedStartup Then Return

        ' Prevent inadvertent execution if the parent form is disposed
        If IsDisposed OrElse Disposing Then
            OMRStartupSplash_Cleanup()
            OMRStartupSplashCoordinator.CloseSplash()
            Return
        End If

        ' Check if initial layout restored and UI redraw operations have completed
        If IsInitialLayoutRestored AndAlso
           Not IsStartupLayoutPassActive AndAlso
           Not IsStartupRedrawSuppressed AndAlso
           Not IsStartupRedrawReleaseQueued Then
            ' Finally clears the flag and closes the splash even if repainting throws, so the
            ' check can never leave the splash open or run its reveal twice.
            Try
                OMRStartupSplash_Cleanup()
                ' Opacity returns to 1 before the repaint; Invalidate(True) includes child
                ' controls, and Update paints them synchronously before the splash closes.
                Me.Opacity = 1.0
                Me.Invalidate(True)
                Me.Update()
            Finally
                _omrSplashProtectedStartup = False
                OMRStartupSplashCoordinator.SetStage(OMRStartupSplashStage.StartupLayoutComplete)
                OMRStartupSplashCoordinator.CloseSplash()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Can be called any number of times: removing a delegate that is not subscribed does nothing,
    ''' and the timer field is Nothing after the first call.
    ''' </summary>
    Private Sub OMRStartupSplash_Cleanup()
        RemoveHandler Application.Idle, AddressOf OMRStartupSplash_CheckReadiness
        If _omrSplashReadinessTimer IsNot Nothing Then
            _omrSplashReadinessTimer.Stop()
            RemoveHandler _omrSplashReadinessTimer.Tick, AddressOf OMRStartupSplash_CheckReadiness
            _omrSplashReadinessTimer.Dispose()
            _omrSplashReadinessTimer = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Covers a close that happens before readiness was reached, so the splash and its triggers are
    ''' not left running.
    ''' </summary>
    Private Sub OMRStartupSplash_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OMRStartupSplash_Cleanup()
        OMRStartupSplashCoordinator.CloseSplash()
    End Sub

    Private Sub ButtonStudentsManager_Click(sender As Object, e As EventArgs) Handles ButtonStudentsManager.Click
        Using managerForm As New FormStudentsManager()
            managerForm.ShowDialog(Me)
        End Using
    End Sub


    ''' <summary>
    ''' Cancelling the picker, or choosing whitespace-only symbols, places nothing. The block is
    ''' built with one span and one visual line, then handed to the designer for interactive
    ''' placement.
    ''' </summary>
    Private Sub RuntimeFullScreenObjectToolbox_SymbolPickerRequested(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        Using symbolPickerForm As New FormOMRSymbolPicker()
            If symbolPickerForm.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim selectedSymbols As String = symbolPickerForm.SelectedSymbols
            If String.IsNullOrWhiteSpace(selectedSymbols) Then
                Return
            End If

            Dim selectedFontFamily As String = symbolPickerForm.SelectedFontFamily
            Dim selectedSymbolFontSize As Double = symbolPickerForm.SelectedSizePt
            ' Counts text elements, so a base character plus its combining marks counts as one
            ' symbol, and a surrogate pair also counts as one.
            Dim symbolCount As Integer = StringInfo.ParseCombiningCharacters(selectedSymbols).Length
            ' Width is 12 + count × size × 0.31 mm, clamped to 30–190. Four symbols at 24 pt give
            ' 12 + 29.76 = 41.76 mm; one at 12 pt gives 15.72, raised to 30; thirty at 24 pt give
            ' 235.2, capped at 190.
            Dim estimatedSymbolWidthMm As Double = Math.Max(
                30.0R,
                Math.Min(190.0R, 12.0R + symbolCount * selectedSymbolFontSize * 0.31R))

            ' The span covers the whole string using its UTF-16 length, not the symbol count,
            ' because span indexes address characters of Text.
            Dim blockSpan As New OMRTextBlockSpan() With {
                .StartIndex = 0,
                .Length = selectedSymbols.Length,
                .FontFamily = selectedFontFamily,
                .FontSizePt = selectedSymbolFontSize,
                .ColorArgb = Color.Black.ToArgb()
            }
            Dim item As New OMRTextLayoutItem() With {
                .Text = selectedSymbols,
                .IsTextBlock = True,
                .ContentSource = OMRTextContentSource.StaticText,
                .FontFamily = selectedFontFamily,
                .FontSizePt = selectedSymbolFontSize,
                .TextColorArgb = Color.Black.ToArgb(),
                .TextDirection = OMRTextDirection.LeftToRight,
                .TextAlignment = OMRTextAlignment.Center,
                .WidthMm = estimatedSymbolWidthMm,
                .TextBlockSpans = New List(Of OMRTextBlockSpan) From {blockSpan},
                .TextBlockVisualLineStarts = New List(Of Integer) From {0},
                .TextBlockVisualWidthMm = estimatedSymbolWidthMm
            }
            UserControlomrPageDesigner1.BeginPersistentTextBlockPlacement(item)
        End Using
    End Sub

    Private _omrTagPictureButton As OMRDockableToolButton

    ''' <summary>
    ''' Does nothing when there is no dockable toolbar, or when the button was already added, so the
    ''' toolbar never receives a duplicate.
    ''' </summary>
    Private Sub OMRTagPicture_AddToolButton()
        If _omrDockableToolBar Is Nothing OrElse _omrTagPictureButton IsNot Nothing Then
            Return
        End If

        _omrTagPictureButton = New OMRDockableToolButton With {
            .Name = "ButtonTagPictureTool",
            .AccessibleName = "TagPicture",
            .AccessibleDescription = "Choose a picture used to identify this exam model."
        }
        _omrTagPictureButton.ToolImage = LoadDockableToolImage(ResolveDockableToolIconPath("TagPictureTool.png"))
        AddHandler _omrTagPictureButton.Click, AddressOf OMRTagPictureButton_Click
        _omrDockableToolBar.AddToolItem(_omrTagPictureButton, "TagPicture - choose a model picture from Icons\picturetag")
    End Sub

    ''' <summary>
    ''' Requires a current layout, and allows at most one TagPicture per page; Nothing entries in
    ''' Images are skipped during the check.
    ''' </summary>
    Private Sub OMRTagPictureButton_Click(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing Then
            Return
        End If

        Dim images = UserControlomrPageDesigner1.PageSurface.CurrentLayout.Images
        If images IsNot Nothing AndAlso images.Exists(Function(item) item IsNot Nothing AndAlso item.IsTagPicture) Then
            MessageBox.Show(
                Me,
                OMRMessageBoxText.T(
                    "M057",
                    "This page already contains a TagPicture. Select it in Layers to edit its properties."),
                OMRMessageBoxText.T("M058", "TagPicture"),
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            Return
        End If

        Using picker As New OMRTagPicturePicker()
            If picker.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' The highlighter is deactivated only after the user confirms a picture, so cancelling
            ' the picker leaves the current tool untouched.
            If UserControlomrPageDesigner1.IsBubbleHighlighterToolActive Then
                UserControlomrPageDesigner1.DeactivateBubbleHighlighterTool()
                RestoreBubbleHighlighterInactiveButtonVisual()
            End If

            UserControlomrPageDesigner1.InsertTagPictureFromLibrary(picker.SelectedFile)
        End Using
    End Sub

    Private Sub RuntimeFullScreenObjectToolbox_TextBlockRequested(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        ' Passing Nothing opens the editor for a new block; a missing CreatedItem is treated like
        ' a cancel.
        Using editorForm As New FormOMRTextBlockEditor(Nothing)
            If editorForm.ShowDialog(Me) <> DialogResult.OK OrElse editorForm.CreatedItem Is Nothing Then
                Return
            End If

            UserControlomrPageDesigner1.BeginPersistentTextBlockPlacement(editorForm.CreatedItem)
        End Using
    End Sub

    ''' <summary>
    ''' The shelf and the floating inspector windows are created together during the deferred
    ''' install.
    ''' </summary>
    Private RuntimeToolboxShelf As OMRToolboxShelf
    ''' <summary>
    ''' Set before the install is queued, so a second Shown event cannot queue a second install.
    ''' </summary>
    Private RuntimeToolboxShelfInstalled As Boolean
    Private RuntimeLayersInspectorToolWindow As OMRInspectorFloatingToolWindow
    Private RuntimePropertiesInspectorToolWindow As OMRInspectorFloatingToolWindow

    Private Sub FormOMRDesigner_ToolboxShelf_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If RuntimeToolboxShelfInstalled Then
            Return
        End If

        RuntimeToolboxShelfInstalled = True
        ' BeginInvoke runs the install after the current Shown handling has returned, rather than
        ' inside it.
        BeginInvoke(New MethodInvoker(AddressOf InstallRuntimeToolboxShelf))
    End Sub

    ''' <summary>
    ''' Steps: guard the workspace, ensure the object toolbox exists, create the shelf with its icon
    ''' callback, attach it, create the inspector windows, and wire the drop and visibility
    ''' handlers. Those handlers are removed and then re-added, so they are never attached twice.
    ''' Finally, saved parking is applied and the panels are synced with the display mode.
    ''' </summary>
    Private Sub InstallRuntimeToolboxShelf()
        If IsDisposed OrElse
           PanelWorkspace Is Nothing OrElse
           PanelWorkspace.IsDisposed Then
            Return
        End If

        If RuntimeFullScreenObjectToolbox Is Nothing OrElse
           RuntimeFullScreenObjectToolbox.IsDisposed Then
            InstallRuntimeFullScreenObjectToolbox()
        End If

        RuntimeToolboxShelf = New OMRToolboxShelf With {
            .Name = "RuntimeToolboxShelf",
            .Visible = True,
            .TabStop = False,
            .IconProvider = New Func(Of OMRToolboxShelfToolKind, Image)(AddressOf ResolveRuntimeToolboxShelfIcon)
        }
        AddHandler RuntimeToolboxShelf.RestoreDragRequested, AddressOf RuntimeToolboxShelf_RestoreDragRequested
        AddHandler RuntimeToolboxShelf.ToggleAllRequested, AddressOf RuntimeToolboxShelf_ToggleAllRequested

        ' Bottom-left default with an 18 px floor: a 600 px workspace gives y = 542, and a 50 px
        ' workspace gives y = 18.
        Dim defaultLocation As New Point(18, Math.Max(18, PanelWorkspace.ClientSize.Height - 58))
        RuntimeToolboxShelf.Attach(PanelWorkspace, defaultLocation)
        EnsureRuntimeInspectorToolWindows()

        If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then
            RemoveHandler _omrDockableToolBar.ExternalDropRequested, AddressOf RuntimeManipulationToolbox_ExternalDropRequested
            AddHandler _omrDockableToolBar.ExternalDropRequested, AddressOf RuntimeManipulationToolbox_ExternalDropRequested
        End If

        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RemoveHandler RuntimeFullScreenObjectToolbox.ExternalDropRequested, AddressOf RuntimeObjectToolbox_ExternalDropRequested
            AddHandler RuntimeFullScreenObjectToolbox.ExternalDropRequested, AddressOf RuntimeObjectToolbox_ExternalDropRequested
        End If

        RemoveHandler PanelLeft.VisibleChanged, AddressOf RuntimeInspectorPanels_DisplayModeChanged
        AddHandler PanelLeft.VisibleChanged, AddressOf RuntimeInspectorPanels_DisplayModeChanged

        ApplyRuntimeToolboxShelfPersistedParking()
        SynchronizeRuntimeInspectorPanelsWithDisplayMode()
        RuntimeToolboxShelf.BringToFront()
        RemoveHandler Me.FormClosed, AddressOf FormOMRDesigner_ToolboxShelf_FormClosed
        AddHandler Me.FormClosed, AddressOf FormOMRDesigner_ToolboxShelf_FormClosed
    End Sub

    ''' <summary>
    ''' The manipulation icon is a clone of the cursor button's image, so the shelf gets its own
    ''' instance, with cursor.png as the fallback. Any unlisted kind yields Nothing.
    ''' </summary>
    Private Function ResolveRuntimeToolboxShelfIcon(toolKind As OMRToolboxShelfToolKind) As Image
        Select Case toolKind
            Case OMRToolboxShelfToolKind.ManipulationTools
                If _omrCursorButton IsNot Nothing AndAlso
                   Not _omrCursorButton.IsDisposed AndAlso
                   _omrCursorButton.ToolImage IsNot Nothing Then
                    Return DirectCast(_omrCursorButton.ToolImage.Clone(), Image)
                End If
                Return LoadDockableToolImage(ResolveDockableToolIconPath("cursor.png"))
            Case OMRToolboxShelfToolKind.ObjectTools
                Return OMRObjectTypeIconProvider.LoadToolIcon(OMRToolboxToolType.Text)
            Case OMRToolboxShelfToolKind.LayersPanel
                Return OMRLIST_CreateLayersPanelIcon()
            Case OMRToolboxShelfToolKind.PropertiesPanel
                Return OMRLIST_CreatePropertiesPanelIcon()
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Parking succeeds only if the shelf accepts the drop point; only then is the drop marked
    ''' handled and the toolbar hidden. Otherwise the toolbar handles the drop itself.
    ''' </summary>
    Private Sub RuntimeManipulationToolbox_ExternalDropRequested(sender As Object, e As OMRToolWindowDropEventArgs)
        If RuntimeToolboxShelf IsNot Nothing AndAlso
           Not RuntimeToolboxShelf.IsDisposed AndAlso
           RuntimeToolboxShelf.TryParkToolbox(OMRToolboxShelfToolKind.ManipulationTools, e.ScreenPoint) Then
            e.Handled = True
            If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then
                _omrDockableToolBar.Visible = False
            End If
            RefreshRuntimeToolboxShelfToggleState()
            RuntimeToolboxShelf.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Same as the manipulation drop, but the object toolbox is also flagged as parked before it is
    ''' hidden.
    ''' </summary>
    Private Sub RuntimeObjectToolbox_ExternalDropRequested(sender As Object, e As OMRToolWindowDropEventArgs)
        If RuntimeToolboxShelf IsNot Nothing AndAlso
           Not RuntimeToolboxShelf.IsDisposed AndAlso
           RuntimeToolboxShelf.TryParkToolbox(OMRToolboxShelfToolKind.ObjectTools, e.ScreenPoint) Then
            e.Handled = True
            SetRuntimeFullScreenObjectToolboxParked(True)
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
                RuntimeFullScreenObjectToolbox.Visible = False
            End If
            RefreshRuntimeToolboxShelfToggleState()
            RuntimeToolboxShelf.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Each kind is unparked, made visible and given BeginExternalDrag from the mouse point, so the
    ''' window keeps following the drag out of the shelf. If the target window is missing, the
    ''' method returns before refreshing toggle state.
    ''' </summary>
    Private Sub RuntimeToolboxShelf_RestoreDragRequested(sender As Object, e As OMRToolboxShelfRestoreEventArgs)
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        Select Case e.ToolKind
            Case OMRToolboxShelfToolKind.ManipulationTools
                If _omrDockableToolBar Is Nothing OrElse _omrDockableToolBar.IsDisposed Then
                    Return
                End If

                RuntimeToolboxShelf.UnparkToolbox(e.ToolKind)
                _omrDockableToolBar.Visible = True
                _omrDockableToolBar.BeginExternalDrag(e.MouseScreenPoint)
            Case OMRToolboxShelfToolKind.ObjectTools
                If RuntimeFullScreenObjectToolbox Is Nothing OrElse RuntimeFullScreenObjectToolbox.IsDisposed Then
                    Return
                End If

                RuntimeToolboxShelf.UnparkToolbox(e.ToolKind)
                SetRuntimeFullScreenObjectToolboxParked(False)
                RuntimeFullScreenObjectToolbox.Visible = True
                RuntimeFullScreenObjectToolbox.BeginExternalDrag(e.MouseScreenPoint)
            Case OMRToolboxShelfToolKind.LayersPanel
                RestoreRuntimeInspectorPanelForDrag(
                    OMRToolboxShelfToolKind.LayersPanel,
                    OMRLIST_PanelLayers,
                    RuntimeLayersInspectorToolWindow,
                    e.MouseScreenPoint)
            Case OMRToolboxShelfToolKind.PropertiesPanel
                RestoreRuntimeInspectorPanelForDrag(
                    OMRToolboxShelfToolKind.PropertiesPanel,
                    OMRLIST_PanelProperties,
                    RuntimePropertiesInspectorToolWindow,
                    e.MouseScreenPoint)
        End Select

        RefreshRuntimeToolboxShelfToggleState()
    End Sub

    ''' <summary>
    ''' Inspector panels count only in inspector full-screen mode. If every available toolbox is
    ''' already on the shelf, all of them are restored; otherwise the missing ones are parked. For
    ''' example, manipulation tools on the shelf with object tools floating gives shouldRestore
    ''' False, so the object tools get parked.
    ''' </summary>
    Private Sub RuntimeToolboxShelf_ToggleAllRequested(sender As Object, e As EventArgs)
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        Dim manipulationAvailable As Boolean =
            _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed
        Dim objectToolsAvailable As Boolean =
            RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed
        Dim inspectorPanelsLayerIsVisible As Boolean = IsRuntimeInspectorFullScreenMode()
        Dim layersAvailable As Boolean =
            inspectorPanelsLayerIsVisible AndAlso
            OMRLIST_PanelLayers IsNot Nothing AndAlso Not OMRLIST_PanelLayers.IsDisposed AndAlso
            RuntimeLayersInspectorToolWindow IsNot Nothing AndAlso Not RuntimeLayersInspectorToolWindow.IsDisposed
        Dim propertiesAvailable As Boolean =
            inspectorPanelsLayerIsVisible AndAlso
            OMRLIST_PanelProperties IsNot Nothing AndAlso Not OMRLIST_PanelProperties.IsDisposed AndAlso
            RuntimePropertiesInspectorToolWindow IsNot Nothing AndAlso Not RuntimePropertiesInspectorToolWindow.IsDisposed
        Dim hasAvailableToolbox As Boolean =
            manipulationAvailable OrElse
            objectToolsAvailable OrElse
            layersAvailable OrElse
            propertiesAvailable

        ' With nothing available there is nothing to toggle, and toggle state is not refreshed.
        If Not hasAvailableToolbox Then
            Return
        End If

        Dim shouldRestore As Boolean =
            (Not manipulationAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ManipulationTools)) AndAlso
            (Not objectToolsAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ObjectTools)) AndAlso
            (Not layersAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.LayersPanel)) AndAlso
            (Not propertiesAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.PropertiesPanel))

        If shouldRestore Then
            RestoreAllRuntimeToolboxesFromShelf(
                manipulationAvailable,
                objectToolsAvailable,
                layersAvailable,
                propertiesAvailable)
        Else
            ParkAllRuntimeToolboxesIntoShelf(
                manipulationAvailable,
                objectToolsAvailable,
                layersAvailable,
                propertiesAvailable)
        End If

        RefreshRuntimeToolboxShelfToggleState()
        RuntimeToolboxShelf.BringToFront()
    End Sub

    ''' <summary>
    ''' Only toolboxes not yet on the shelf are parked. SaveState runs before each automatic park
    ''' attempt, and a toolbox is hidden only when the shelf accepted it. Inspector panels are
    ''' handed to ParkRuntimeInspectorPanelIntoShelf without a ContainsToolbox check here.
    ''' </summary>
    Private Sub ParkAllRuntimeToolboxesIntoShelf(
        manipulationAvailable As Boolean,
        objectToolsAvailable As Boolean,
        layersAvailable As Boolean,
        propertiesAvailable As Boolean)

        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        If manipulationAvailable AndAlso
           Not RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ManipulationTools) Then
            _omrDockableToolBar.SaveState()
            If RuntimeToolboxShelf.TryParkToolboxAutomatically(OMRToolboxShelfToolKind.ManipulationTools) Then
                _omrDockableToolBar.Visible = False
            End If
        End If

        If objectToolsAvailable AndAlso
           Not RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ObjectTools) Then
            RuntimeFullScreenObjectToolbox.SaveState()
            If RuntimeToolboxShelf.TryParkToolboxAutomatically(OMRToolboxShelfToolKind.ObjectTools) Then
                SetRuntimeFullScreenObjectToolboxParked(True)
                RuntimeFullScreenObjectToolbox.Visible = False
            End If
        End If

        If layersAvailable Then
            ParkRuntimeInspectorPanelIntoShelf(
                OMRToolboxShelfToolKind.LayersPanel,
                RuntimeLayersInspectorToolWindow)
        End If

        If propertiesAvailable Then
            ParkRuntimeInspectorPanelIntoShelf(
                OMRToolboxShelfToolKind.PropertiesPanel,
                RuntimePropertiesInspectorToolWindow)
        End If
    End Sub
End Class
