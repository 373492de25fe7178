' Runtime glue for the designer form covers three areas: moving and resizing layout items, a
' floating magnifier window, and a floating object toolbox. The magnifier is created on first use
' and toggled by its button. The button's original colours are captured before the active colour
' is applied and are put back when the magnifier reports it was hidden. The window bounds are
' saved to program settings on every move, hide and form close, and are read back when the window
' is created. The toolbox is installed once the form is shown. It relays tool choices, eyedropper
' toggling, bubble-grid and table dialogs and the question bank window to the page designer and
' left toolbox. RuntimeLastObjectToolboxTool and RuntimeLastNonEyedropperObjectTool let eyedropper
' mode return to the prior tool.
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text.Json
Imports ZXing
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Created lazily by EnsureFloatingMagnifierCreated, replaced whenever it has been disposed,
    ''' and released and set to Nothing in the form's FormClosed handler.
    ''' </summary>
    Private FloatingMagnifierForm As FormOMRFloatingMagnifier
    ''' <summary>
    ''' Settings section and keys for the magnifier bounds; values are written by
    ''' SaveFloatingMagnifierGeometryToIni and read only once, right after the window is created.
    ''' </summary>
    Private Const FloatingMagnifierIniSection As String = "FloatingMagnifier"
    Private Const FloatingMagnifierIniWidthKey As String = "Width"
    Private Const FloatingMagnifierIniHeightKey As String = "Height"
    ''' <summary>
    ''' Written as True on every save; while it reads False (its default), restore does nothing, so
    ''' a first-ever window keeps whatever placement it gives itself.
    ''' </summary>
    Private Const FloatingMagnifierIniHasCustomBoundsKey As String = "HasCustomBounds"
    ''' <summary>
    ''' Guards a single snapshot of the button's look: set by CaptureFloatingMagnifierButtonVisual
    ''' and cleared by RestoreFloatingMagnifierButtonInactiveVisual, so a second activation cannot
    ''' record the active colour as the original.
    ''' </summary>
    Private FloatingMagnifierOriginalVisualCaptured As Boolean
    Private FloatingMagnifierOriginalBackColor As Color
    Private FloatingMagnifierOriginalUseVisualStyleBackColor As Boolean
    Private FloatingMagnifierOriginalMouseOverBackColor As Color
    Private FloatingMagnifierOriginalMouseDownBackColor As Color
    ''' <summary>
    ''' Single open question bank window, reused while alive and set back to Nothing by its
    ''' FormClosed handler.
    ''' </summary>
    Private RuntimeAnswerSheetQuestionBankWindow As OMRAnswerSheetQuestionBankWindow

    ''' <summary>
    ''' Ignores a missing or locked item and NaN or infinite sizes, then clamps each side to at
    ''' least 2 mm before comparing with the current size.
    ''' </summary>
    Private Sub OMREMPTY_ResizeEmptyTo(ByVal emptyItem As OMRDesignGroupLayoutItem, ByVal newWidthMm As Double, ByVal newHeightMm As Double, ByVal description As String)
        If emptyItem Is Nothing OrElse emptyItem.IsLocked Then
            Return
        End If
        If Not OMREMPTY_IsFinite(newWidthMm) OrElse Not OMREMPTY_IsFinite(newHeightMm) Then
            Return
        End If
        ' Example: a request of 0.5 x 10 mm becomes 2 x 10 mm; a request of 15 x 1 mm becomes 15 x
        ' 2 mm.
        Dim safeWidthMm As Double = Math.Max(2.0R, newWidthMm)
        Dim safeHeightMm As Double = Math.Max(2.0R, newHeightMm)
        ' When both sides already match within 1e-7 mm, it returns before any property commit is
        ' queued or the canvas is redrawn.
        If Math.Abs(safeWidthMm - emptyItem.EmptyWidthMm) < 0.0000001R AndAlso Math.Abs(safeHeightMm - emptyItem.EmptyHeightMm) < 0.0000001R Then
            Return
        End If
        emptyItem.EmptyWidthMm = safeWidthMm
        emptyItem.EmptyHeightMm = safeHeightMm
        Dim layout As OMRTemplateLayoutDefinition = OMRHIER_GetCurrentLayout()
        If layout IsNot Nothing Then
            ' Only raises the schema version: a layout at 20 becomes 28, while one at 30 stays 30.
            layout.SchemaVersion = Math.Max(layout.SchemaVersion, 28)
        End If
        ' Selection is pointed at the resized item, on both the canvas and the hierarchy, before
        ' the commit is queued under the given description and the empty objects are redrawn.
        OMREMPTY_SelectedCanvasEmptyId = emptyItem.Id
        OMRHIER_SelectedHierarchyTag = OMRHIER_CreateFolderTag(emptyItem.Id)
        OMRHIER_QueueHierarchyPropertyCommit(description)
        OMREMPTY_RenderCanvasEmptyObjectsAsync()
    End Sub

    ''' <summary>
    ''' Searches the collections in a fixed order: lines, frames, shapes, bubble grids, texts,
    ''' tables, registration marks, images, machine codes. The first item whose Id matches is
    ''' shifted and the method returns, so an Id present in two collections moves only the earlier
    ''' one. An unknown Id changes nothing. Nothing is redrawn or committed here.
    ''' </summary>
    Private Sub OMREMPTY_MovePersistentObjectByDelta(ByVal layout As OMRTemplateLayoutDefinition, ByVal objectId As String, ByVal deltaX As Double, ByVal deltaY As Double)
        If layout Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) OrElse Not OMREMPTY_IsFinite(deltaX) OrElse Not OMREMPTY_IsFinite(deltaY) Then
            Return
        End If

        ' Only the incoming Id is trimmed, and the comparison ignores case: a request for " frame1
        ' " matches a stored "FRAME1", but a stored Id with its own spaces would not match.
        Dim safeId As String = objectId.Trim()
        If layout.Lines IsNot Nothing Then
            For Each lineItem As OMRLineLayoutItem In layout.Lines
                If lineItem IsNot Nothing AndAlso String.Equals(lineItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    ' Lines store two endpoints, so both are shifted. Example: a line from (10,20)
                    ' to (30,20) moved by (5,-2) becomes (15,18) to (35,18). The other item types
                    ' below move only their left/top corner and keep their size.
                    lineItem.StartXmm += deltaX
                    lineItem.EndXmm += deltaX
                    lineItem.StartYmm += deltaY
                    lineItem.EndYmm += deltaY
                    Return
                End If
            Next
        End If

        If layout.Frames IsNot Nothing Then
            For Each frameItem As OMRFrameLayoutItem In layout.Frames
                If frameItem IsNot Nothing AndAlso String.Equals(frameItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    frameItem.LeftMm += deltaX
                    frameItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.Shapes IsNot Nothing Then
            For Each shapeItem As OMRShapeLayoutItem In layout.Shapes
                If shapeItem IsNot Nothing AndAlso String.Equals(shapeItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    shapeItem.LeftMm += deltaX
                    shapeItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.BubbleGrids IsNot Nothing Then
            For Each gridItem As OMRBubbleGridLayoutItem In layout.BubbleGrids
                If gridItem IsNot Nothing AndAlso String.Equals(gridItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    gridItem.LeftMm += deltaX
                    gridItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.Texts IsNot Nothing Then
            For Each textItem As OMRTextLayoutItem In layout.Texts
                If textItem IsNot Nothing AndAlso String.Equals(textItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    textItem.LeftMm += deltaX
                    textItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.Tables IsNot Nothing Then
            For Each tableItem As OMRTableLayoutItem In layout.Tables
                If tableItem IsNot Nothing AndAlso String.Equals(tableItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    tableItem.LeftMm += deltaX
                    tableItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.RegistrationMarks IsNot Nothing Then
            For Each markItem As OMRRegistrationMarkLayoutItem In layout.RegistrationMarks
                If markItem IsNot Nothing AndAlso String.Equals(markItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    markItem.LeftMm += deltaX
                    markItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.Images IsNot Nothing Then
            For Each imageItem As OMRImageLayoutItem In layout.Images
                If imageItem IsNot Nothing AndAlso String.Equals(imageItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    imageItem.LeftMm += deltaX
                    imageItem.TopMm += deltaY
                    Return
                End If
            Next
        End If

        If layout.MachineCodes IsNot Nothing Then
            For Each codeItem As OMRMachineCodeLayoutItem In layout.MachineCodes
                If codeItem IsNot Nothing AndAlso String.Equals(codeItem.Id, safeId, StringComparison.OrdinalIgnoreCase) Then
                    codeItem.LeftMm += deltaX
                    codeItem.TopMm += deltaY
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Acts as a toggle. If the magnifier is showing, it is hidden, and the button colours are
    ''' restored by the MagnifierHidden handler rather than here. Otherwise the original look is
    ''' captured, the active colour is applied, and the window is shown with this form passed to
    ''' ShowMagnifier.
    ''' </summary>
    Private Sub ButtonFloatingMagnifier_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonFloatingMagnifier.Click
        EnsureFloatingMagnifierCreated()

        ' Creation may not yield a live window, so nothing is shown or recoloured in that case.
        If FloatingMagnifierForm Is Nothing OrElse FloatingMagnifierForm.IsDisposed Then
            Return
        End If

        If FloatingMagnifierForm.IsMagnifierActive Then
            FloatingMagnifierForm.HideMagnifier()
            Return
        End If

        ' Capture must run before the active colour is applied; reversed, the active colour would
        ' be stored as the one to restore.
        CaptureFloatingMagnifierButtonVisual()
        ApplyFloatingMagnifierButtonActiveVisual()
        FloatingMagnifierForm.ShowMagnifier(Me)
    End Sub

    ''' <summary>
    ''' A live instance is reused. A disposed one is replaced, the hidden and geometry-changed
    ''' events are wired to the new instance, and saved bounds are applied at once, before the
    ''' window is first shown.
    ''' </summary>
    Private Sub EnsureFloatingMagnifierCreated()
        If FloatingMagnifierForm IsNot Nothing AndAlso Not FloatingMagnifierForm.IsDisposed Then
            Return
        End If

        FloatingMagnifierForm = New FormOMRFloatingMagnifier()
        AddHandler FloatingMagnifierForm.MagnifierHidden, AddressOf FloatingMagnifierForm_MagnifierHidden
        AddHandler FloatingMagnifierForm.MagnifierGeometryChanged, AddressOf FloatingMagnifierForm_MagnifierGeometryChanged

        RestoreFloatingMagnifierGeometryFromIni()
    End Sub

    ''' <summary>
    ''' Saves the bounds first, then returns the button to its captured colours and clears the
    ''' capture flag.
    ''' </summary>
    Private Sub FloatingMagnifierForm_MagnifierHidden(ByVal sender As Object, ByVal e As EventArgs)
        SaveFloatingMagnifierGeometryToIni()
        RestoreFloatingMagnifierButtonInactiveVisual()
    End Sub

    ''' <summary>
    ''' Every geometry change writes all keys and calls Save on the settings, so the latest bounds
    ''' survive a crash or an abrupt close.
    ''' </summary>
    Private Sub FloatingMagnifierForm_MagnifierGeometryChanged(ByVal sender As Object, ByVal e As EventArgs)
        SaveFloatingMagnifierGeometryToIni()
    End Sub

    ''' <summary>
    ''' Each missing key falls back to the window's current value, so a partly saved record only
    ''' changes the keys it holds. ApplySavedGeometry gets the final say on placement. Any exception
    ''' is swallowed, leaving the window as created.
    ''' </summary>
    Private Sub RestoreFloatingMagnifierGeometryFromIni()
        If FloatingMagnifierForm Is Nothing OrElse FloatingMagnifierForm.IsDisposed OrElse ProgramSettings Is Nothing Then
            Return
        End If

        Try
            If Not ProgramSettings.GetBoolean(FloatingMagnifierIniSection, FloatingMagnifierIniHasCustomBoundsKey, False) Then
                Return
            End If

            Dim savedLeft As Integer = ProgramSettings.GetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniLeftKey, FloatingMagnifierForm.Left)
            Dim savedTop As Integer = ProgramSettings.GetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniTopKey, FloatingMagnifierForm.Top)
            Dim savedWidth As Integer = ProgramSettings.GetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniWidthKey, FloatingMagnifierForm.Width)
            Dim savedHeight As Integer = ProgramSettings.GetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniHeightKey, FloatingMagnifierForm.Height)

            FloatingMagnifierForm.ApplySavedGeometry(savedLeft, savedTop, savedWidth, savedHeight)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Writes the custom-bounds flag plus left, top, width and height from Bounds, then persists;
    ''' write failures are ignored so closing or hiding never throws from here.
    ''' </summary>
    Private Sub SaveFloatingMagnifierGeometryToIni()
        If FloatingMagnifierForm Is Nothing OrElse FloatingMagnifierForm.IsDisposed OrElse ProgramSettings Is Nothing Then
            Return
        End If

        Try
            Dim bounds As Rectangle = FloatingMagnifierForm.Bounds
            ProgramSettings.SetBoolean(FloatingMagnifierIniSection, FloatingMagnifierIniHasCustomBoundsKey, True)
            ProgramSettings.SetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniLeftKey, bounds.Left)
            ProgramSettings.SetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniTopKey, bounds.Top)
            ProgramSettings.SetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniWidthKey, bounds.Width)
            ProgramSettings.SetInteger(FloatingMagnifierIniSection, FloatingMagnifierIniHeightKey, bounds.Height)
            ProgramSettings.Save()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Records the back colour, the visual-style flag and the hover/pressed flat colours once;
    ''' later calls return early until RestoreFloatingMagnifierButtonInactiveVisual clears the flag.
    ''' </summary>
    Private Sub CaptureFloatingMagnifierButtonVisual()
        If FloatingMagnifierOriginalVisualCaptured Then
            Return
        End If

        FloatingMagnifierOriginalBackColor = ButtonFloatingMagnifier.BackColor

        Dim btn As ButtonBase = ButtonFloatingMagnifier
        If btn IsNot Nothing Then
            FloatingMagnifierOriginalUseVisualStyleBackColor = btn.UseVisualStyleBackColor
            FloatingMagnifierOriginalMouseOverBackColor = btn.FlatAppearance.MouseOverBackColor
            FloatingMagnifierOriginalMouseDownBackColor = btn.FlatAppearance.MouseDownBackColor
        End If

        FloatingMagnifierOriginalVisualCaptured = True
    End Sub

    ''' <summary>
    ''' Turning off UseVisualStyleBackColor lets WinForms paint BackColor instead of the themed
    ''' background. Hover and pressed colours are set to the same active colour, so the button does
    ''' not flicker back while the mouse is over it or pressed on it.
    ''' </summary>
    Private Sub ApplyFloatingMagnifierButtonActiveVisual()
        ButtonFloatingMagnifier.BackColor = FloatingMagnifierActiveBackColor

        Dim btn As ButtonBase = ButtonFloatingMagnifier
        If btn IsNot Nothing Then
            btn.UseVisualStyleBackColor = False
            btn.FlatAppearance.MouseOverBackColor = FloatingMagnifierActiveBackColor
            btn.FlatAppearance.MouseDownBackColor = FloatingMagnifierActiveBackColor
        End If

        ButtonFloatingMagnifier.Invalidate()
    End Sub

    ''' <summary>
    ''' Without a prior capture there is nothing to restore, so it returns. Clearing the flag at the
    ''' end makes the next activation take a fresh snapshot.
    ''' </summary>
    Private Sub RestoreFloatingMagnifierButtonInactiveVisual()
        If Not FloatingMagnifierOriginalVisualCaptured Then
            Return
        End If

        ButtonFloatingMagnifier.BackColor = FloatingMagnifierOriginalBackColor

        Dim btn As ButtonBase = ButtonFloatingMagnifier
        If btn IsNot Nothing Then
            btn.UseVisualStyleBackColor = FloatingMagnifierOriginalUseVisualStyleBackColor
            btn.FlatAppearance.MouseOverBackColor = FloatingMagnifierOriginalMouseOverBackColor
            btn.FlatAppearance.MouseDownBackColor = FloatingMagnifierOriginalMouseDownBackColor
        End If

        ButtonFloatingMagnifier.Invalidate()
        FloatingMagnifierOriginalVisualCaptured = False
    End Sub

    ''' <summary>
    ''' Saves the final bounds, unhooks both events and disposes the window, so its hide event
    ''' cannot call back into a closing form.
    ''' </summary>
    Private Sub FormOMRDesigner_FloatingMagnifierBridge_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If FloatingMagnifierForm IsNot Nothing Then
            SaveFloatingMagnifierGeometryToIni()
            RemoveHandler FloatingMagnifierForm.MagnifierHidden, AddressOf FloatingMagnifierForm_MagnifierHidden
            RemoveHandler FloatingMagnifierForm.MagnifierGeometryChanged, AddressOf FloatingMagnifierForm_MagnifierGeometryChanged
            FloatingMagnifierForm.Dispose()
            FloatingMagnifierForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shown fires after the form's controls exist, so the workspace panel the toolbox attaches to
    ''' is available.
    ''' </summary>
    Private Sub FormOMRDesigner_FullScreenObjectToolbox_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        InstallRuntimeFullScreenObjectToolbox()
    End Sub

    ''' <summary>
    ''' Runs at most once per form. It also returns early, without setting the flag, if the form or
    ''' workspace panel is already disposed.
    ''' </summary>
    Private Sub InstallRuntimeFullScreenObjectToolbox()
        If RuntimeFullScreenObjectToolboxInstalled OrElse IsDisposed OrElse PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then
            Return
        End If

        ' The flag is set before any wiring, so a repeated call cannot create a second toolbox.
        RuntimeFullScreenObjectToolboxInstalled = True
        RuntimeFullScreenObjectToolbox = New OMRFullScreenObjectToolbox() With {
            .Name = "RuntimeFullScreenObjectToolbox",
            .Visible = True,
            .TabStop = False
        }

        AddHandler RuntimeFullScreenObjectToolbox.ToolSelected, AddressOf RuntimeFullScreenObjectToolbox_ToolSelected
        AddHandler RuntimeFullScreenObjectToolbox.EyedropperRequested, AddressOf RuntimeFullScreenObjectToolbox_EyedropperRequested
        AddHandler RuntimeFullScreenObjectToolbox.BubbleWizardRequested, AddressOf RuntimeFullScreenObjectToolbox_BubbleWizardRequested
        AddHandler RuntimeFullScreenObjectToolbox.TableRequested, AddressOf RuntimeFullScreenObjectToolbox_TableRequested
        AddHandler RuntimeFullScreenObjectToolbox.TextBlockRequested, AddressOf RuntimeFullScreenObjectToolbox_TextBlockRequested
        AddHandler RuntimeFullScreenObjectToolbox.SymbolPickerRequested, AddressOf RuntimeFullScreenObjectToolbox_SymbolPickerRequested
        AddHandler RuntimeFullScreenObjectToolbox.QuestionBankRequested, AddressOf RuntimeFullScreenObjectToolbox_QuestionBankRequested

        ' Each external subscription is removed before it is added. A handler already attached is
        ' therefore never attached twice, and one edit request never opens two dialogs.
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerBubbleGridEditRequested, AddressOf RuntimePageDesigner_BubbleGridEditRequested
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerBubbleGridEditRequested, AddressOf RuntimePageDesigner_BubbleGridEditRequested
            RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerTableEditRequested, AddressOf RuntimePageDesigner_TableEditRequested
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerTableEditRequested, AddressOf RuntimePageDesigner_TableEditRequested
        End If

        ' The toolbox is placed at the computed default inside PanelWorkspace and then shows the
        ' last remembered tool, which may be None.
        Dim defaultLocation As Point = CalculateRuntimeFullScreenObjectToolboxDefaultLocation()
        RuntimeFullScreenObjectToolbox.Attach(PanelWorkspace, defaultLocation)
        RuntimeFullScreenObjectToolbox.SelectTool(RuntimeLastObjectToolboxTool)

        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
            RemoveHandler OMRLeftToolboxControl.ToolSelected, AddressOf NormalOMRLeftToolbox_ToolSelected_ForFullScreenSync
            AddHandler OMRLeftToolboxControl.ToolSelected, AddressOf NormalOMRLeftToolbox_ToolSelected_ForFullScreenSync
        End If

        RemoveHandler PanelLeft.VisibleChanged, AddressOf PanelLeft_FullScreenObjectToolbox_VisibleChanged
        AddHandler PanelLeft.VisibleChanged, AddressOf PanelLeft_FullScreenObjectToolbox_VisibleChanged

        If TabControlWorkspacePages IsNot Nothing Then
            RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf WorkspaceTab_FullScreenObjectToolbox_SelectedIndexChanged
            AddHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf WorkspaceTab_FullScreenObjectToolbox_SelectedIndexChanged
        End If

        RemoveHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_FullScreenObjectToolbox_Resize
        AddHandler PanelWorkspace.Resize, AddressOf PanelWorkspace_FullScreenObjectToolbox_Resize

        RemoveHandler Me.FormClosed, AddressOf FormOMRDesigner_FullScreenObjectToolbox_FormClosed
        AddHandler Me.FormClosed, AddressOf FormOMRDesigner_FullScreenObjectToolbox_FormClosed

        ' After wiring, the left toolbox area is emptied and visibility is computed once. The left
        ' panel, workspace tab and workspace resize handlers recompute it later.
        KeepNormalLeftObjectToolboxAreaEmpty()
        UpdateRuntimeFullScreenObjectToolboxVisibility()
    End Sub

    ''' <summary>
    ''' Defaults to (12,78) in workspace pixels. A visible dock toolbar whose left edge is under 160
    ''' is treated as sitting at the left, and the toolbox goes 8 px to its right, no higher than
    ''' 12. Example: toolbar Left 0, Right 40, Top 5 gives (48,12).
    ''' </summary>
    Private Function CalculateRuntimeFullScreenObjectToolboxDefaultLocation() As Point
        Dim x As Integer = 12
        Dim y As Integer = 78

        If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed AndAlso _omrDockableToolBar.Visible Then
            Dim toolbarBounds As Rectangle = _omrDockableToolBar.Bounds
            If toolbarBounds.Left < 160 Then
                x = toolbarBounds.Right + 8
                y = Math.Max(12, toolbarBounds.Top)
            End If
        End If

        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' Any tool choice ends eyedropper mode first. Deselecting clears both remembered tools, puts
    ''' the designer in its neutral tool and clears the left toolbox. Selecting records the tool in
    ''' both fields, applies it and mirrors it in the left toolbox.
    ''' </summary>
    Private Sub RuntimeFullScreenObjectToolbox_ToolSelected(sender As Object, e As OMRToolboxToolSelectedEventArgs)
        If e Is Nothing Then
            Return
        End If

        RuntimeObjectToolboxEyedropperActive = False
        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
        End If

        If Not e.IsActive Then
            RuntimeLastObjectToolboxTool = OMRToolboxToolType.None
            RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.None
            ApplyNeutralDesignerTool()
            If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
                OMRLeftToolboxControl.ClearToolSelection()
            End If
            Return
        End If

        RuntimeLastObjectToolboxTool = e.SelectedTool
        RuntimeLastNonEyedropperObjectTool = e.SelectedTool
        ApplySelectedTool(e.SelectedTool)
        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
            OMRLeftToolboxControl.SelectToolByType(e.SelectedTool)
        End If
    End Sub

    ''' <summary>
    ''' Toggles the eyedropper. Turning it off restores RuntimeLastNonEyedropperObjectTool in the
    ''' toolbox and the designer, or the neutral tool when that is None. Turning it on leaves the
    ''' current tool remembered for that later restore.
    ''' </summary>
    Private Sub RuntimeFullScreenObjectToolbox_EyedropperRequested(sender As Object, e As EventArgs)
        If RuntimeFullScreenObjectToolbox Is Nothing OrElse RuntimeFullScreenObjectToolbox.IsDisposed OrElse UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        If RuntimeObjectToolboxEyedropperActive Then
            RuntimeObjectToolboxEyedropperActive = False
            UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
            RuntimeLastObjectToolboxTool = RuntimeLastNonEyedropperObjectTool
            RuntimeFullScreenObjectToolbox.SelectTool(RuntimeLastNonEyedropperObjectTool)
            If RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.None Then
                ApplyNeutralDesignerTool()
                Return
            End If
            ApplySelectedTool(RuntimeLastNonEyedropperObjectTool)
            Return
        End If

        ' Recorded before activation, so switching the eyedropper off returns to the tool in use
        ' when it was switched on.
        RuntimeLastNonEyedropperObjectTool = RuntimeLastObjectToolboxTool
        RuntimeObjectToolboxEyedropperActive = True
        RuntimeFullScreenObjectToolbox.SetEyedropperActive(True)
        UserControlomrPageDesigner1.SetRuntimeEyedropperMode(True)
    End Sub

    ''' <summary>
    ''' Opens the bubble preset dialog modally. Cancel, or OK without a preset, changes nothing. On
    ''' success the preset is armed for drawing, and BubbleGroup becomes the current tool in the
    ''' designer, the floating toolbox and the left toolbox.
    ''' </summary>
    Private Sub RuntimeFullScreenObjectToolbox_BubbleWizardRequested(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        Using frmBubblePreset As New FormBubbleGridPresetDesigner()
            Dim rslt As DialogResult = frmBubblePreset.ShowDialog(Me)
            If rslt <> DialogResult.OK OrElse frmBubblePreset.RequestedPreset Is Nothing Then
                Return
            End If

            RuntimeObjectToolboxEyedropperActive = False
            RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.BubbleGroup
            UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
            UserControlomrPageDesigner1.ArmBubbleGridPresetForDrawing(frmBubblePreset.RequestedPreset)

            RuntimeLastObjectToolboxTool = OMRToolboxToolType.BubbleGroup
            ApplySelectedTool(OMRToolboxToolType.BubbleGroup)
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
                RuntimeFullScreenObjectToolbox.SelectTool(OMRToolboxToolType.BubbleGroup)
            End If
            If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
                OMRLeftToolboxControl.SelectToolByType(OMRToolboxToolType.BubbleGroup)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Requests with no snapshot or a blank Id are dropped. The dialog starts from the grid's
    ''' snapshot. When ApplyBubbleGridDesignerEdits returns False, the grid is left unchanged and
    ''' the user is told it would not fit where it sits.
    ''' </summary>
    Private Sub RuntimePageDesigner_BubbleGridEditRequested(sender As Object, e As OMRDesignerBubbleGridEditRequestedEventArgs)
        If e Is Nothing OrElse e.PresetSnapshot Is Nothing OrElse String.IsNullOrWhiteSpace(e.ObjectId) OrElse UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        Using frmBubblePresetEdit As New FormBubbleGridPresetDesigner(e.PresetSnapshot)
            Dim rslt As DialogResult = frmBubblePresetEdit.ShowDialog(Me)
            If rslt <> DialogResult.OK OrElse frmBubblePresetEdit.RequestedPreset Is Nothing Then
                Return
            End If

            If Not UserControlomrPageDesigner1.ApplyBubbleGridDesignerEdits(e.ObjectId, frmBubblePresetEdit.RequestedPreset) Then
                MessageBox.Show(Me,
                    OMRMessageBoxText.T("M032", "The edited Bubble Grid cannot fit at its current page position, so no changes were applied."),
                    OMRMessageBoxText.T("M033", "Bubble Grid"),
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only one question bank window is kept. An open one is restored if minimised, brought to
    ''' front and activated. Otherwise a new one is created, hooked and shown modelessly with this
    ''' form as owner.
    ''' </summary>
    Private Sub RuntimeFullScreenObjectToolbox_QuestionBankRequested(sender As Object, e As EventArgs)
        If RuntimeAnswerSheetQuestionBankWindow IsNot Nothing AndAlso Not RuntimeAnswerSheetQuestionBankWindow.IsDisposed Then
            If RuntimeAnswerSheetQuestionBankWindow.WindowState = FormWindowState.Minimized Then
                RuntimeAnswerSheetQuestionBankWindow.WindowState = FormWindowState.Normal
            End If
            RuntimeAnswerSheetQuestionBankWindow.BringToFront()
            RuntimeAnswerSheetQuestionBankWindow.Activate()
            Return
        End If

        RuntimeAnswerSheetQuestionBankWindow = New OMRAnswerSheetQuestionBankWindow()
        AddHandler RuntimeAnswerSheetQuestionBankWindow.FormClosed, AddressOf RuntimeAnswerSheetQuestionBankWindow_FormClosed
        AddHandler RuntimeAnswerSheetQuestionBankWindow.QuestionDropRequested, AddressOf RuntimeAnswerSheetQuestionBankWindow_QuestionDropRequested
        RuntimeAnswerSheetQuestionBankWindow.Show(Me)
    End Sub

    ''' <summary>
    ''' Unhooks the window that closed, then clears the field only if it still refers to that same
    ''' window, so a stale close cannot forget a newer window.
    ''' </summary>
    Private Sub RuntimeAnswerSheetQuestionBankWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
        Dim win As OMRAnswerSheetQuestionBankWindow = TryCast(sender, OMRAnswerSheetQuestionBankWindow)
        If win IsNot Nothing Then
            RemoveHandler win.FormClosed, AddressOf RuntimeAnswerSheetQuestionBankWindow_FormClosed
            RemoveHandler win.QuestionDropRequested, AddressOf RuntimeAnswerSheetQuestionBankWindow_QuestionDropRequested
        End If

        If Object.ReferenceEquals(RuntimeAnswerSheetQuestionBankWindow, win) Then
            RuntimeAnswerSheetQuestionBankWindow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Gets the bubble-grid row match options and opens the table dialog with no starting template.
    ''' On OK the eyedropper is ended and the left toolbox cleared. The template and chosen match Id
    ''' are armed, the designer's tool is set to "Table", and the toolbox marks its table button
    ''' active.
    ''' </summary>
    Private Sub RuntimeFullScreenObjectToolbox_TableRequested(sender As Object, e As EventArgs)
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        Dim matchOptions As List(Of OMRTableBubbleGridRowMatchOption) = UserControlomrPageDesigner1.GetTableBubbleGridRowMatchOptions(Nothing)
        Using frmTable As New FormOMRTableDesigner(Nothing, matchOptions)
            Dim rslt As DialogResult = frmTable.ShowDialog(Me)
            If rslt <> DialogResult.OK OrElse frmTable.RequestedTableTemplate Is Nothing Then
                Return
            End If

            RuntimeObjectToolboxEyedropperActive = False
            UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
            If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
                OMRLeftToolboxControl.ClearToolSelection()
            End If

            ' Both remembered tools become None, so a later eyedropper toggle-off returns to the
            ' neutral tool, not to whatever tool preceded the table.
            RuntimeLastObjectToolboxTool = OMRToolboxToolType.None
            RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.None
            UserControlomrPageDesigner1.ArmTableForDrawing(frmTable.RequestedTableTemplate, frmTable.RequestedBubbleGridMatchId)
            UserControlomrPageDesigner1.SetRuntimeDesignerTool("Table")
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
                RuntimeFullScreenObjectToolbox.SetTableActive(True)
            End If
        End Using
    End Sub
End Class
