' Manages the designer form's runtime tool windows and its shelf. The Layers and Properties
' inspector panels move between the right split container and floating tool windows, depending on
' whether the left panel is visible. Toolboxes are parked on and unparked from the shelf, and the
' shelf's toggle-all state is kept in step with them. Localized tooltips are applied across the
' whole control tree, disabled edit buttons get tooltips by watching mouse moves on their parent,
' and the undo/redo button images are captured and the limit images loaded so they can be swapped
' later. Most methods return early when the shelf or target control is missing or disposed, and
' the Shown and FormClosed handlers add and remove the event subscriptions.
Imports System.IO

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' File names of the limit icons, combined with the Icons folder under the application base
    ''' directory by LoadUndoRedoLimitImages.
    ''' </summary>
    Private Const UndoLimitIconFileName As String = ""
    Private Const RedoLimitIconFileName As String = ""
    ''' <summary>
    ''' Set once InstallUndoRedoLimitIcons has subscribed to the history and tab events. Later calls
    ''' then only refresh the images instead of adding the same handlers again.
    ''' </summary>
    Private _undoRedoLimitIconsInstalled As Boolean
    ''' <summary>
    ''' Holds the button's own image, captured before any limit image replaces it. The matching
    ''' UsesBackgroundImage flag records whether that image came from Image or BackgroundImage, so a
    ''' swap can write back to the same property.
    ''' </summary>
    Private _undoNormalImage As Image
    Private _undoLimitImage As Image
    Private _undoUsesBackgroundImage As Boolean
    Private _redoNormalImage As Image
    Private _redoLimitImage As Image
    Private _redoUsesBackgroundImage As Boolean
    ''' <summary>
    ''' Created on first use by ApplyLocalizedToolTips for controls whose tooltip text is looked up
    ''' by name. It is disposed and cleared in OMRTOOLTIP_FormClosed.
    ''' </summary>
    Private OMRTOOLTIP_Service As ToolTip
    ''' <summary>
    ''' Parent control whose MouseMove and MouseLeave are handled. Disabled buttons receive no mouse
    ''' events of their own, so hovering over them is detected on this host.
    ''' </summary>
    Private OMRTOOLTIP_DisabledEditHost As Control
    ''' <summary>
    ''' Disabled button whose tooltip is currently shown, or Nothing. It lets repeated mouse moves
    ''' over the same button skip re-showing the tip.
    ''' </summary>
    Private OMRTOOLTIP_DisabledEditLast As Button

    ''' <summary>
    ''' For each toolbox, acts only when its flag is True and the shelf currently holds it. The
    ''' toolbox is unparked and its window shown: manipulation tools reload saved state, object
    ''' tools clear the parked flag and re-lay out, and each inspector panel is put into its
    ''' floating window at the saved location. A False flag leaves that toolbox on the shelf.
    ''' </summary>
    Private Sub RestoreAllRuntimeToolboxesFromShelf(manipulationAvailable As Boolean, objectToolsAvailable As Boolean, layersAvailable As Boolean, propertiesAvailable As Boolean)
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        If manipulationAvailable AndAlso RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ManipulationTools) Then
            RuntimeToolboxShelf.UnparkToolbox(OMRToolboxShelfToolKind.ManipulationTools)
            _omrDockableToolBar.Visible = True
            _omrDockableToolBar.LoadState()
            _omrDockableToolBar.BringToFront()
        End If

        If objectToolsAvailable AndAlso RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ObjectTools) Then
            RuntimeToolboxShelf.UnparkToolbox(OMRToolboxShelfToolKind.ObjectTools)
            SetRuntimeFullScreenObjectToolboxParked(False)
            RuntimeFullScreenObjectToolbox.Visible = True
            RuntimeFullScreenObjectToolbox.RefreshHostLayout()
            RuntimeFullScreenObjectToolbox.BringToFront()
        End If

        If layersAvailable AndAlso RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.LayersPanel) Then
            RuntimeToolboxShelf.UnparkToolbox(OMRToolboxShelfToolKind.LayersPanel)
            ShowRuntimeInspectorPanelFloating(OMRLIST_PanelLayers, RuntimeLayersInspectorToolWindow)
        End If

        If propertiesAvailable AndAlso RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.PropertiesPanel) Then
            RuntimeToolboxShelf.UnparkToolbox(OMRToolboxShelfToolKind.PropertiesPanel)
            ShowRuntimeInspectorPanelFloating(OMRLIST_PanelProperties, RuntimePropertiesInspectorToolWindow)
        End If
    End Sub

    ''' <summary>
    ''' Works out one flag, whether every available toolbox is parked, and passes it to the shelf's
    ''' toggle-all state. Layers and properties count as available only in full-screen inspector
    ''' mode. Example: the toolbar and object toolbox both exist, full-screen mode is off, and only
    ''' manipulation tools are parked. The object-tools clause is then False, so the result is
    ''' False.
    ''' </summary>
    Private Sub RefreshRuntimeToolboxShelfToggleState()
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        Dim manipulationItemsAvailable As Boolean = (_omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed)
        Dim objectItemsAvailable As Boolean = (RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed)
        Dim inspectorFullScreenMode As Boolean = IsRuntimeInspectorFullScreenMode()
        Dim layersItemsAvailable As Boolean = inspectorFullScreenMode AndAlso (OMRLIST_PanelLayers IsNot Nothing AndAlso Not OMRLIST_PanelLayers.IsDisposed)
        Dim propertiesItemsAvailable As Boolean = inspectorFullScreenMode AndAlso (OMRLIST_PanelProperties IsNot Nothing AndAlso Not OMRLIST_PanelProperties.IsDisposed)
        ' The first clause makes the result False when nothing is available, so an empty set is
        ' never reported as all parked. Every later clause is True for an item that is not
        ' available, so only available items decide the outcome.
        Dim allShelfItemsParked As Boolean = (
            (manipulationItemsAvailable OrElse objectItemsAvailable OrElse layersItemsAvailable OrElse propertiesItemsAvailable) AndAlso
            (Not manipulationItemsAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ManipulationTools)) AndAlso
            (Not objectItemsAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ObjectTools)) AndAlso
            (Not layersItemsAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.LayersPanel)) AndAlso
            (Not propertiesItemsAvailable OrElse RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.PropertiesPanel))
        )

        RuntimeToolboxShelf.SetAllToolboxesParkedState(allShelfItemsParked)
    End Sub


    ''' <summary>
    ''' Applies parking that the shelf already holds to the live windows. The toolbar is hidden when
    ''' its kind is on the shelf, the object toolbox's parked flag follows the shelf, and the toggle
    ''' state is then recomputed.
    ''' </summary>
    Private Sub ApplyRuntimeToolboxShelfPersistedParking()
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        Dim manipulationParked As Boolean = RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ManipulationTools)
        If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then
            _omrDockableToolBar.Visible = Not manipulationParked
        End If

        Dim objectToolsParked As Boolean = RuntimeToolboxShelf.ContainsToolbox(OMRToolboxShelfToolKind.ObjectTools)
        SetRuntimeFullScreenObjectToolboxParked(objectToolsParked)

        RefreshRuntimeToolboxShelfToggleState()
    End Sub

    ''' <summary>
    ''' Creates either floating inspector window when it is missing or disposed. Each is attached to
    ''' the workspace panel with a default position, a default size and its own ini file name. The
    ''' drop handler is added only when a window is created, so repeated calls never subscribe
    ''' twice.
    ''' </summary>
    Private Sub EnsureRuntimeInspectorToolWindows()
        If PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then
            Return
        End If

        If RuntimeLayersInspectorToolWindow Is Nothing OrElse RuntimeLayersInspectorToolWindow.IsDisposed Then
            RuntimeLayersInspectorToolWindow = New OMRInspectorFloatingToolWindow() With {.Name = "RuntimeLayersInspectorToolWindow", .Visible = False, .TabStop = False}
            ' Default X places the window 390 pixels left of the workspace's right edge, but never
            ' below 12. Example: a 300-pixel-wide workspace gives Math.Max(12, -90) = 12.
            RuntimeLayersInspectorToolWindow.Attach(PanelWorkspace, New Point(Math.Max(12, PanelWorkspace.ClientSize.Width - 390), 70), New Size(350, 310), "omr_layers_floating_inspector.ini")
            AddHandler RuntimeLayersInspectorToolWindow.ExternalDropRequested, AddressOf RuntimeInspectorToolWindow_ExternalDropRequested
        End If

        If RuntimePropertiesInspectorToolWindow Is Nothing OrElse RuntimePropertiesInspectorToolWindow.IsDisposed Then
            RuntimePropertiesInspectorToolWindow = New OMRInspectorFloatingToolWindow() With {.Name = "RuntimePropertiesInspectorToolWindow", .Visible = False, .TabStop = False}
            RuntimePropertiesInspectorToolWindow.Attach(PanelWorkspace, New Point(Math.Max(12, PanelWorkspace.ClientSize.Width - 410), 180), New Size(370, 470), "omr_properties_floating_inspector.ini")
            AddHandler RuntimePropertiesInspectorToolWindow.ExternalDropRequested, AddressOf RuntimeInspectorToolWindow_ExternalDropRequested
        End If
    End Sub

    ''' <summary>
    ''' Full-screen inspector mode is read from the left panel being hidden. With no left panel, the
    ''' result is False.
    ''' </summary>
    Private Function IsRuntimeInspectorFullScreenMode() As Boolean
        Return PanelLeft IsNot Nothing AndAlso Not PanelLeft.Visible
    End Function

    ''' <summary>
    ''' Subscribed to PanelLeft.VisibleChanged (the subscription is removed in the toolbox-shelf
    ''' FormClosed handler), so hiding or showing the left panel switches the inspector layout.
    ''' </summary>
    Private Sub RuntimeInspectorPanels_DisplayModeChanged(sender As Object, e As EventArgs)
        SynchronizeRuntimeInspectorPanelsWithDisplayMode()
    End Sub

    ''' <summary>
    ''' Moves the inspector panels to the shelf in full-screen mode, or back to the right split
    ''' container otherwise. The floating windows are ensured first because parking passes them in.
    ''' The shelf is brought to front last, after the toggle state is refreshed.
    ''' </summary>
    Private Sub SynchronizeRuntimeInspectorPanelsWithDisplayMode()
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        EnsureRuntimeInspectorToolWindows()
        If IsRuntimeInspectorFullScreenMode() Then
            ParkRuntimeInspectorPanelsForFullScreen()
        Else
            RestoreRuntimeInspectorPanelsToRightInspector()
        End If

        RefreshRuntimeToolboxShelfToggleState()
        RuntimeToolboxShelf.BringToFront()
    End Sub

    Private Sub ParkRuntimeInspectorPanelsForFullScreen()
        If OMRLIST_PanelLayers IsNot Nothing AndAlso Not OMRLIST_PanelLayers.IsDisposed Then
            ParkRuntimeInspectorPanelIntoShelf(OMRToolboxShelfToolKind.LayersPanel, RuntimeLayersInspectorToolWindow)
        End If

        If OMRLIST_PanelProperties IsNot Nothing AndAlso Not OMRLIST_PanelProperties.IsDisposed Then
            ParkRuntimeInspectorPanelIntoShelf(OMRToolboxShelfToolKind.PropertiesPanel, RuntimePropertiesInspectorToolWindow)
        End If
    End Sub

    ''' <summary>
    ''' If the shelf already holds this kind, the window is only hidden. Otherwise the window's
    ''' state is saved before the shelf tries to park it automatically. The window is hidden only
    ''' when parking succeeds, so on failure it stays visible.
    ''' </summary>
    Private Sub ParkRuntimeInspectorPanelIntoShelf(toolKind As OMRToolboxShelfToolKind, toolWindow As OMRInspectorFloatingToolWindow)
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed OrElse toolWindow Is Nothing OrElse toolWindow.IsDisposed Then
            Return
        End If

        If RuntimeToolboxShelf.ContainsToolbox(toolKind) Then
            toolWindow.Visible = False
            Return
        End If

        toolWindow.SaveState()
        If RuntimeToolboxShelf.TryParkToolboxAutomatically(toolKind) Then
            toolWindow.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Takes a panel off the shelf during a drag. It unparks the kind, moves the panel into the
    ''' floating window, shows the window and passes the current screen point to BeginExternalDrag.
    ''' </summary>
    Private Sub RestoreRuntimeInspectorPanelForDrag(toolKind As OMRToolboxShelfToolKind, inspectorPanel As Panel, toolWindow As OMRInspectorFloatingToolWindow, mouseScreenPoint As Point)
        If inspectorPanel Is Nothing OrElse inspectorPanel.IsDisposed OrElse toolWindow Is Nothing OrElse toolWindow.IsDisposed Then
            Return
        End If

        RuntimeToolboxShelf.UnparkToolbox(toolKind)
        toolWindow.SetContent(inspectorPanel)
        toolWindow.Visible = True
        toolWindow.BeginExternalDrag(mouseScreenPoint)
    End Sub

    ''' <summary>
    ''' Used when unparking an inspector: the panel becomes the window's content and the window
    ''' appears at its persisted location.
    ''' </summary>
    Private Sub ShowRuntimeInspectorPanelFloating(inspectorPanel As Panel, toolWindow As OMRInspectorFloatingToolWindow)
        If inspectorPanel Is Nothing OrElse inspectorPanel.IsDisposed OrElse toolWindow Is Nothing OrElse toolWindow.IsDisposed Then
            Return
        End If

        toolWindow.SetContent(inspectorPanel)
        toolWindow.ShowAtSavedLocation()
    End Sub

    ''' <summary>
    ''' Handles a floating inspector window being dropped. The sender is matched by reference to
    ''' find the panel kind, and any other sender is ignored. Handled is set only when the shelf
    ''' accepts parking at the drop point. After that the window is hidden, and the toggle state and
    ''' shelf z-order are refreshed.
    ''' </summary>
    Private Sub RuntimeInspectorToolWindow_ExternalDropRequested(sender As Object, e As OMRToolWindowDropEventArgs)
        If RuntimeToolboxShelf Is Nothing OrElse RuntimeToolboxShelf.IsDisposed Then
            Return
        End If

        Dim toolKind As OMRToolboxShelfToolKind = OMRToolboxShelfToolKind.None
        If Object.ReferenceEquals(sender, RuntimeLayersInspectorToolWindow) Then
            toolKind = OMRToolboxShelfToolKind.LayersPanel
        ElseIf Object.ReferenceEquals(sender, RuntimePropertiesInspectorToolWindow) Then
            toolKind = OMRToolboxShelfToolKind.PropertiesPanel
        End If

        If toolKind = OMRToolboxShelfToolKind.None Then
            Return
        End If

        If Not RuntimeToolboxShelf.TryParkToolbox(toolKind, e.ScreenPoint) Then
            Return
        End If

        e.Handled = True

        Dim draggedWindow As OMRInspectorFloatingToolWindow = TryCast(sender, OMRInspectorFloatingToolWindow)
        If draggedWindow IsNot Nothing Then
            draggedWindow.Visible = False
        End If

        RefreshRuntimeToolboxShelfToggleState()
        RuntimeToolboxShelf.BringToFront()
    End Sub

    ''' <summary>
    ''' Leaves full-screen layout. Both inspector kinds are removed from the shelf and both floating
    ''' windows hidden. Then layers go back into Panel1 and properties into Panel2 of the right
    ''' split container.
    ''' </summary>
    Private Sub RestoreRuntimeInspectorPanelsToRightInspector()
        If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then
            RuntimeToolboxShelf.UnparkToolbox(OMRToolboxShelfToolKind.LayersPanel)
            RuntimeToolboxShelf.UnparkToolbox(OMRToolboxShelfToolKind.PropertiesPanel)
        End If

        If RuntimeLayersInspectorToolWindow IsNot Nothing AndAlso Not RuntimeLayersInspectorToolWindow.IsDisposed Then
            RuntimeLayersInspectorToolWindow.Visible = False
        End If

        If RuntimePropertiesInspectorToolWindow IsNot Nothing AndAlso Not RuntimePropertiesInspectorToolWindow.IsDisposed Then
            RuntimePropertiesInspectorToolWindow.Visible = False
        End If

        If OMRLIST_SplitContainerRight IsNot Nothing AndAlso Not OMRLIST_SplitContainerRight.IsDisposed Then
            RestoreRuntimeInspectorPanelToParent(OMRLIST_PanelLayers, OMRLIST_SplitContainerRight.Panel1)
            RestoreRuntimeInspectorPanelToParent(OMRLIST_PanelProperties, OMRLIST_SplitContainerRight.Panel2)
        End If
    End Sub

    ''' <summary>
    ''' Re-parents the panel only when it is not already in the target, removing it from its current
    ''' parent first. It is then docked to fill, shown and brought to the front of the target's
    ''' controls. Calling it again for a panel already in place changes only dock, visibility and
    ''' z-order.
    ''' </summary>
    Private Shared Sub RestoreRuntimeInspectorPanelToParent(inspectorPanel As Panel, targetParent As Control)
        If inspectorPanel Is Nothing OrElse inspectorPanel.IsDisposed OrElse targetParent Is Nothing OrElse targetParent.IsDisposed Then
            Return
        End If

        If inspectorPanel.Parent IsNot targetParent Then
            If inspectorPanel.Parent IsNot Nothing Then
                inspectorPanel.Parent.Controls.Remove(inspectorPanel)
            End If
            targetParent.Controls.Add(inspectorPanel)
        End If

        inspectorPanel.Dock = DockStyle.Fill
        inspectorPanel.Visible = True
        inspectorPanel.BringToFront()
    End Sub

    ''' <summary>
    ''' On close, saves the shelf and both floating-window states, then detaches the handlers that
    ''' this form subscribed on the shelf, the left panel, the two windows and the two toolboxes.
    ''' </summary>
    Private Sub FormOMRDesigner_ToolboxShelf_FormClosed(sender As Object, e As FormClosedEventArgs)
        If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then
            RemoveHandler RuntimeToolboxShelf.ToggleAllRequested, AddressOf RuntimeToolboxShelf_ToggleAllRequested
            RuntimeToolboxShelf.SaveState()
        End If

        RemoveHandler PanelLeft.VisibleChanged, AddressOf RuntimeInspectorPanels_DisplayModeChanged

        If RuntimeLayersInspectorToolWindow IsNot Nothing AndAlso Not RuntimeLayersInspectorToolWindow.IsDisposed Then
            RemoveHandler RuntimeLayersInspectorToolWindow.ExternalDropRequested, AddressOf RuntimeInspectorToolWindow_ExternalDropRequested
            RuntimeLayersInspectorToolWindow.SaveState()
        End If

        If RuntimePropertiesInspectorToolWindow IsNot Nothing AndAlso Not RuntimePropertiesInspectorToolWindow.IsDisposed Then
            RemoveHandler RuntimePropertiesInspectorToolWindow.ExternalDropRequested, AddressOf RuntimeInspectorToolWindow_ExternalDropRequested
            RuntimePropertiesInspectorToolWindow.SaveState()
        End If

        If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then
            RemoveHandler _omrDockableToolBar.ExternalDropRequested, AddressOf RuntimeManipulationToolbox_ExternalDropRequested
        End If

        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RemoveHandler RuntimeFullScreenObjectToolbox.ExternalDropRequested, AddressOf RuntimeObjectToolbox_ExternalDropRequested
        End If
    End Sub

    ''' <summary>
    ''' Creates the shared tooltip once and then applies it in order: the whole control tree, then
    ''' components with their own localization, then the disabled-button hover. Repeated calls reuse
    ''' the tooltip and overwrite the texts.
    ''' </summary>
    Private Sub ApplyLocalizedToolTips()
        If IsDisposed Then
            Return
        End If

        If OMRTOOLTIP_Service Is Nothing Then
            ' AutomaticDelay is assigned first because setting it also resets InitialDelay,
            ' ReshowDelay and AutoPopDelay. The explicit values that follow therefore take effect.
            ' ShowAlways lets tips appear even when the form is not active.
            OMRTOOLTIP_Service = New ToolTip() With {
                .AutomaticDelay = 350,
                .InitialDelay = 350,
                .ReshowDelay = 100,
                .AutoPopDelay = 5000,
                .ShowAlways = True,
                .UseAnimation = True,
                .UseFading = True,
                .IsBalloon = False
            }
        End If

        ApplyLocalizedToolTipsToControl(Me)
        ApplyLocalizedToolTipsToOwnedComponents()
        OMRTOOLTIP_InstallDisabledEditHover()
    End Sub

    ''' <summary>
    ''' Calls each existing child component's own localization method. It then sets tooltips on
    ''' buttons that use separate tooltip objects, passing an English text as the fallback argument
    ''' of each lookup.
    ''' </summary>
    Private Sub ApplyLocalizedToolTipsToOwnedComponents()
        If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then
            _omrDockableToolBar.ApplyLocalizedToolTips()
        End If

        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RuntimeFullScreenObjectToolbox.ApplyLocalizedToolTips()
        End If

        If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then
            RuntimeToolboxShelf.ApplyLocalizedToolTips()
        End If

        If RuntimeMeasurementToolsControl IsNot Nothing AndAlso Not RuntimeMeasurementToolsControl.IsDisposed Then
            RuntimeMeasurementToolsControl.ApplyLocalizedLanguage()
        End If

        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
            OMRLeftToolboxControl.ApplyLocalizedLanguage()
        End If

        ApplyLocalizedBlenderViewportToolTips()

        If QuestionPaperDesigner IsNot Nothing AndAlso Not QuestionPaperDesigner.IsDisposed Then
            QuestionPaperDesigner.ApplyLocalizedToolTips()
        End If

        ApplyOwnedControlToolTip(UndoRedoToolTip, RuntimeButtonUndo, "ToolTips.ButtonUndo", "Undo")
        ApplyOwnedControlToolTip(UndoRedoToolTip, RuntimeButtonRedo, "ToolTips.ButtonRedo", "Redo")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonCut, "ToolTips.ButtonCut", "Cut")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonCopy, "ToolTips.ButtonCopy", "Copy")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonPaste, "ToolTips.ButtonPaste", "Paste")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonDuplicate, "ToolTips.ButtonDuplicate", "Duplicate")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonDelete, "ToolTips.ButtonDelete", "Delete")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonBringToFront, "ToolTips.ButtonBringToFront", "Bring to Front")
        ApplyOwnedControlToolTip(DesignerEditToolTip, RuntimeButtonSendToBack, "ToolTips.ButtonSendToBack", "Send to Back")

        ' The page inheritance button gets its text through UpdatePageInheritanceCommandState
        ' rather than a fixed key.
        If RuntimeButtonTogglePageInheritance IsNot Nothing Then
            UpdatePageInheritanceCommandState()
        End If

        ApplyOwnedControlToolTip(FloatingButtonToolTip, ImageButtonToggleWorkspaceFullScreen, "ToolTips.ImageButtonToggleWorkspaceFullScreen", "Toggle Workspace Full Screen")
        If BubbleHighlighterButtonControl IsNot Nothing Then
            ApplyOwnedControlToolTip(BubbleHighlighterToolTip, BubbleHighlighterButtonControl, "ToolTips.BubbleHighlighter", "Bubble Highlighter")
        End If
        If BubbleHighlighterToolStripItem IsNot Nothing Then
            BubbleHighlighterToolStripItem.ToolTipText = OMRLanguageBridge.T("ToolTips.BubbleHighlighter", "Bubble Highlighter")
        End If
        ApplyOwnedControlToolTip(_printCommandToolTip, _printCommandButton, "ToolTips.ButtonPrintSheet", "Print")
        ApplyOwnedControlToolTip(_singleMapPublishToolTip, _singleMapPublishButton, "ToolTips.ButtonPublishSingleCorrectionMap", "Publish the current single correction map to the server")
        ' Searches the whole control tree for both the constant name and the literal name. Every
        ' match found gets the same tooltip.
        For Each correctionMapPdfButtonControlName As String In {CorrectionMapPdfButtonName, "ButtonCorrectionMapPdf"}
            For Each correctionMapPdfButton As Control In Controls.Find(correctionMapPdfButtonControlName, True)
                ApplyOwnedControlToolTip(CorrectionMapPdfToolTip, correctionMapPdfButton, "ToolTips.ButtonSaveCorrectionMapPdf", "Save Correction Map PDF")
            Next
        Next
        ' Controls.Find with True searches nested children, so the button is found wherever it
        ' sits in the form.
        For Each openLocalGradingServerButton As Control In Controls.Find("ButtonOpenLocalGradingServer", True)
            ApplyOwnedControlToolTip(OMRGS_ServerButtonToolTip, openLocalGradingServerButton, "ToolTips.ButtonOpenLocalGradingServer", "Open Mobile Grading Server")
        Next

    End Sub

    ''' <summary>
    ''' Does nothing when the tooltip or the control is absent or disposed. Optional buttons can
    ''' therefore be passed without checks by the caller.
    ''' </summary>
    Private Shared Sub ApplyOwnedControlToolTip(toolTip As ToolTip, targetControl As Control, languageKey As String, fallbackText As String)
        If toolTip IsNot Nothing AndAlso targetControl IsNot Nothing AndAlso Not targetControl.IsDisposed Then
            toolTip.SetToolTip(targetControl, OMRLanguageBridge.T(languageKey, fallbackText))
        End If
    End Sub

    ''' <summary>
    ''' Recursive walk over the control tree. For each named control not in
    ''' OMRTOOLTIP_OwnerManagedNames, it looks up "ToolTips." plus the name with an empty fallback.
    ''' The tip is set only when non-blank text comes back, so a control without an entry keeps its
    ''' existing tooltip. Example: a control named ButtonSave looks up "ToolTips.ButtonSave".
    ''' </summary>
    Private Sub ApplyLocalizedToolTipsToControl(targetControl As Control)
        If targetControl Is Nothing OrElse targetControl.IsDisposed Then
            Return
        End If

        If Not String.IsNullOrWhiteSpace(targetControl.Name) AndAlso Not OMRTOOLTIP_OwnerManagedNames.Contains(targetControl.Name) Then
            Dim toolTipText As String = OMRLanguageBridge.T("ToolTips." & targetControl.Name, String.Empty)
            If Not String.IsNullOrWhiteSpace(toolTipText) Then
                OMRTOOLTIP_Service.SetToolTip(targetControl, toolTipText)
            End If
        End If

        ' ToolStrip items are not child controls, so they are walked separately through the
        ' strip's Items collection.
        If TypeOf targetControl Is ToolStrip Then
            ApplyLocalizedToolTipsToItems(DirectCast(targetControl, ToolStrip).Items)
        End If

        For Each child As Control In targetControl.Controls
            ApplyLocalizedToolTipsToControl(child)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same key rule as for controls but writes ToolTipText. It recurses into
    ''' DropDownItems, so nested menu entries at any depth are covered.
    ''' </summary>
    Private Sub ApplyLocalizedToolTipsToItems(items As ToolStripItemCollection)
        For Each toolStripItem As ToolStripItem In items
            If Not String.IsNullOrWhiteSpace(toolStripItem.Name) Then
                Dim toolTipText As String = OMRLanguageBridge.T("ToolTips." & toolStripItem.Name, String.Empty)
                If Not String.IsNullOrWhiteSpace(toolTipText) Then
                    toolStripItem.ToolTipText = toolTipText
                End If
            End If

            If TypeOf toolStripItem Is ToolStripDropDownItem Then
                ApplyLocalizedToolTipsToItems(DirectCast(toolStripItem, ToolStripDropDownItem).DropDownItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hooks mouse events on the parent of the Cut button. The move handler compares button Bounds
    ''' with locations in this host's coordinates, so only buttons that are children of this host
    ''' can be detected. An unchanged host returns early to avoid duplicate handlers, and the
    ''' handlers of a previous host are removed before the new one is hooked.
    ''' </summary>
    Private Sub OMRTOOLTIP_InstallDisabledEditHover()
        If RuntimeButtonCut Is Nothing OrElse RuntimeButtonCut.IsDisposed OrElse RuntimeButtonCut.Parent Is Nothing OrElse DesignerEditToolTip Is Nothing Then
            Return
        End If

        Dim hoverHost As Control = RuntimeButtonCut.Parent
        If OMRTOOLTIP_DisabledEditHost Is hoverHost Then
            Return
        End If

        If OMRTOOLTIP_DisabledEditHost IsNot Nothing Then
            RemoveHandler OMRTOOLTIP_DisabledEditHost.MouseMove, AddressOf OMRTOOLTIP_DisabledEditHost_MouseMove
            RemoveHandler OMRTOOLTIP_DisabledEditHost.MouseLeave, AddressOf OMRTOOLTIP_DisabledEditHost_MouseLeave
        End If
        OMRTOOLTIP_DisabledEditHost = hoverHost
        AddHandler hoverHost.MouseMove, AddressOf OMRTOOLTIP_DisabledEditHost_MouseMove
        AddHandler hoverHost.MouseLeave, AddressOf OMRTOOLTIP_DisabledEditHost_MouseLeave
    End Sub

    ''' <summary>
    ''' Finds the first disabled, visible edit button whose bounds contain the cursor. Enabled
    ''' buttons are skipped because they get their own mouse events. If the result equals the last
    ''' one, nothing changes, which avoids flicker on every move. Otherwise the old tip is hidden
    ''' and the new one shown 12,18 pixels from the cursor for 3500 ms. Moving from a disabled Cut
    ''' button onto empty space hides the tip and stores Nothing.
    ''' </summary>
    Private Sub OMRTOOLTIP_DisabledEditHost_MouseMove(sender As Object, e As MouseEventArgs)
        If DesignerEditToolTip Is Nothing OrElse OMRTOOLTIP_DisabledEditHost Is Nothing Then
            Return
        End If

        Dim hoveredButton As Button = Nothing
        Dim buttons As Button() = {RuntimeButtonCut, RuntimeButtonCopy, RuntimeButtonPaste, RuntimeButtonDuplicate, RuntimeButtonDelete, RuntimeButtonBringToFront, RuntimeButtonSendToBack}
        For Each candidateButton As Button In buttons
            If candidateButton IsNot Nothing AndAlso Not candidateButton.IsDisposed AndAlso Not candidateButton.Enabled AndAlso candidateButton.Visible AndAlso candidateButton.Bounds.Contains(e.Location) Then
                hoveredButton = candidateButton
                Exit For
            End If
        Next

        If OMRTOOLTIP_DisabledEditLast Is hoveredButton Then
            Return
        End If

        DesignerEditToolTip.Hide(OMRTOOLTIP_DisabledEditHost)
        OMRTOOLTIP_DisabledEditLast = hoveredButton
        If hoveredButton IsNot Nothing Then
            ' When no translation exists, the button's own name is shown as the text.
            Dim toolTipText As String = OMRLanguageBridge.T("ToolTips." & hoveredButton.Name, hoveredButton.Name)
            DesignerEditToolTip.Show(toolTipText, OMRTOOLTIP_DisabledEditHost, e.X + 12, e.Y + 18, 3500)
        End If
    End Sub

    ''' <summary>
    ''' Clears the last button so that re-entering over the same disabled button shows its tip
    ''' again.
    ''' </summary>
    Private Sub OMRTOOLTIP_DisabledEditHost_MouseLeave(sender As Object, e As EventArgs)
        If DesignerEditToolTip IsNot Nothing AndAlso OMRTOOLTIP_DisabledEditHost IsNot Nothing Then
            DesignerEditToolTip.Hide(OMRTOOLTIP_DisabledEditHost)
        End If
        OMRTOOLTIP_DisabledEditLast = Nothing
    End Sub

    ''' <summary>
    ''' Repeats the hover installation after the form is shown. The host check makes this a no-op
    ''' when the parent has not changed.
    ''' </summary>
    Private Sub OMRTOOLTIP_FormShown(sender As Object, e As EventArgs) Handles Me.Shown
        OMRTOOLTIP_InstallDisabledEditHover()
    End Sub

    ''' <summary>
    ''' Unhooks the hover handlers and disposes the shared tooltip. The fields are cleared, so a
    ''' later ApplyLocalizedToolTips would create a new tooltip.
    ''' </summary>
    Private Sub OMRTOOLTIP_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRTOOLTIP_DisabledEditHost IsNot Nothing Then
            RemoveHandler OMRTOOLTIP_DisabledEditHost.MouseMove, AddressOf OMRTOOLTIP_DisabledEditHost_MouseMove
            RemoveHandler OMRTOOLTIP_DisabledEditHost.MouseLeave, AddressOf OMRTOOLTIP_DisabledEditHost_MouseLeave
            OMRTOOLTIP_DisabledEditHost = Nothing
            OMRTOOLTIP_DisabledEditLast = Nothing
        End If

        If OMRTOOLTIP_Service IsNot Nothing Then
            OMRTOOLTIP_Service.Dispose()
            OMRTOOLTIP_Service = Nothing
        End If
    End Sub

    Private Sub FormOMRDesigner_UndoRedoLimitIcons_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        InstallUndoRedoLimitIcons()
    End Sub

    ''' <summary>
    ''' The first successful call captures the normal images, loads the limit images and subscribes
    ''' to history changes of both designers and to workspace tab switches. Later calls only update
    ''' the images. If either button is missing, nothing is installed and a later call tries again.
    ''' </summary>
    Private Sub InstallUndoRedoLimitIcons()
        If _undoRedoLimitIconsInstalled Then
            UpdateUndoRedoLimitIcons()
            Return
        End If

        If RuntimeButtonUndo Is Nothing OrElse RuntimeButtonRedo Is Nothing Then
            Return
        End If

        CaptureOriginalUndoRedoImages()
        LoadUndoRedoLimitImages()

        Dim undoDesigner As UserControlOMRPageDesigner = GetUndoRedoPageDesigner()
        If undoDesigner IsNot Nothing Then
            AddHandler undoDesigner.UndoRedoHistoryChanged, AddressOf UndoRedoLimitIcons_HistoryChanged
        End If

        Dim questionPaperUndoDesigner As UserControlQuestionPaperDesigner = GetUndoRedoQuestionPaperDesigner()
        If questionPaperUndoDesigner IsNot Nothing Then
            AddHandler questionPaperUndoDesigner.UndoRedoHistoryChanged, AddressOf UndoRedoLimitIcons_HistoryChanged
        End If

        If TabControlWorkspacePages IsNot Nothing Then
            AddHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf UndoRedoLimitIcons_WorkspaceChanged
        End If

        ' Set only after every subscription is made, so the early return above leaves installation
        ' to be retried.
        _undoRedoLimitIconsInstalled = True
        UpdateUndoRedoLimitIcons()
    End Sub

    ''' <summary>
    ''' Records whichever property holds each icon: Image when it is set, otherwise BackgroundImage,
    ''' which may itself be Nothing. The flag tells the updater which property to swap.
    ''' </summary>
    Private Sub CaptureOriginalUndoRedoImages()
        If RuntimeButtonUndo.Image IsNot Nothing Then
            _undoNormalImage = RuntimeButtonUndo.Image
            _undoUsesBackgroundImage = False
        Else
            _undoNormalImage = RuntimeButtonUndo.BackgroundImage
            _undoUsesBackgroundImage = True
        End If

        If RuntimeButtonRedo.Image IsNot Nothing Then
            _redoNormalImage = RuntimeButtonRedo.Image
            _redoUsesBackgroundImage = False
        Else
            _redoNormalImage = RuntimeButtonRedo.BackgroundImage
            _redoUsesBackgroundImage = True
        End If
    End Sub

    ''' <summary>
    ''' Builds both icon paths under the Icons folder of AppContext.BaseDirectory and loads them
    ''' through LoadImageWithoutFileLock.
    ''' </summary>
    Private Sub LoadUndoRedoLimitImages()
        Dim iconFolderPath As String = Path.Combine(AppContext.BaseDirectory, "Icons")
        Dim undoLimitPath As String = Path.Combine(iconFolderPath, UndoLimitIconFileName)
        Dim redoLimitPath As String = Path.Combine(iconFolderPath, RedoLimitIconFileName)

        _undoLimitImage = LoadImageWithoutFileLock(undoLimitPath)
        _redoLimitImage = LoadImageWithoutFileLock(redoLimitPath)
    End Sub

End Class
