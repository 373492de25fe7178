' Partial form logic that wires the designer's shared toolbar to whichever design surface is
' current, and lays out the workspace. Undo, redo and their right-click history menus go to the
' question paper designer only while the sheet designer tab is selected, and to the page designer
' otherwise. Cut, copy, paste, duplicate, delete, z-order and the page inheritance toggle always
' act on the page designer. Enable states are recomputed after each command and on the designers'
' change events. The workspace tab control sits inside a host panel and is shifted upward so its
' tab headers fall outside the panel and are clipped.
Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Status label in the bottom panel, either found by name or created by
    ''' ConfigurePageInheritanceCommand; UpdatePageInheritanceCommandState skips it while it is
    ''' Nothing.
    ''' </summary>
    Private RuntimeLabelPageInheritanceStatus As Label
    ''' <summary>
    ''' Set only after the toggle button's original colours are stored, so the OFF state never
    ''' restores colours that were never read.
    ''' </summary>
    Private HasCapturedPageInheritanceButtonAppearance As Boolean
    Private PageInheritanceButtonOriginalBackColor As Color
    Private PageInheritanceButtonOriginalUseVisualStyleBackColor As Boolean
    ''' <summary>
    ''' Panel that crops the workspace tab control; ConfigureWorkspaceTabClipping recreates it when
    ''' it is missing or disposed.
    ''' </summary>
    Private WorkspaceTabClipHost As Panel

    ''' <summary>
    ''' Each preferred name is tried in the given order and the first that resolves to a Button
    ''' wins; only when none does is the control tree searched for a button whose Text,
    ''' AccessibleName or Tag equals commandName.
    ''' </summary>
    Private Function ResolveHistoryCommandButton(commandName As String, ParamArray preferredNames As String()) As Button
        For Each preferredName In preferredNames
            Dim namedButton = TryCast(FindControlByNameRecursive(Me, preferredName), Button)
            If namedButton IsNot Nothing Then
                Return namedButton
            End If
        Next

        Return FindHistoryCommandButtonRecursive(Me, commandName)
    End Function

    ''' <summary>
    ''' Depth-first, pre-order search: a button is tested before its children, children are visited
    ''' in collection order, and the first match found anywhere is returned.
    ''' </summary>
    Private Function FindHistoryCommandButtonRecursive(rootControl As Control, commandName As String) As Button
        If rootControl Is Nothing Then
            Return Nothing
        End If

        Dim candidateButton = TryCast(rootControl, Button)
        If candidateButton IsNot Nothing Then
            ' A null Tag becomes an empty string, and any other Tag is converted with the
            ' invariant culture, so a numeric Tag reads the same on every locale.
            Dim candidateTag = If(candidateButton.Tag Is Nothing,
                                  String.Empty,
                                  Convert.ToString(candidateButton.Tag, Globalization.CultureInfo.InvariantCulture))
            ' All three comparisons ignore case, so a button whose Text is "page inheritance"
            ' matches the command name "Page Inheritance".
            If String.Equals(candidateButton.Text, commandName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidateButton.AccessibleName, commandName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidateTag, commandName, StringComparison.OrdinalIgnoreCase) Then
                Return candidateButton
            End If
        End If

        For Each child As Control In rootControl.Controls
            Dim matchedButton = FindHistoryCommandButtonRecursive(child, commandName)
            If matchedButton IsNot Nothing Then
                Return matchedButton
            End If
        Next

        Return Nothing
    End Function

    Private Function GetUndoRedoPageDesigner() As UserControlOMRPageDesigner
        Return UserControlomrPageDesigner1
    End Function

    ''' <summary>
    ''' A disposed question paper designer is treated as absent, so callers never invoke Undo, Redo
    ''' or history reads on a disposed control.
    ''' </summary>
    Private Function GetUndoRedoQuestionPaperDesigner() As UserControlQuestionPaperDesigner
        If QuestionPaperDesigner IsNot Nothing AndAlso Not QuestionPaperDesigner.IsDisposed Then
            Return QuestionPaperDesigner
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' True only when the tab control exists, is not disposed, and its selected tab is the sheet
    ''' designer page; a missing tab control or any other selected tab sends undo and redo to the
    ''' page designer.
    ''' </summary>
    Private Function IsQuestionPaperUndoRedoContextActive() As Boolean
        Return TabControlWorkspacePages IsNot Nothing AndAlso
               Not TabControlWorkspacePages.IsDisposed AndAlso
               TabPageSheetDesigner IsNot Nothing AndAlso
               ReferenceEquals(TabControlWorkspacePages.SelectedTab, TabPageSheetDesigner)
    End Function

    ''' <summary>
    ''' Open history menus are closed because their item click handlers check the context when
    ''' clicked, so a menu built for one designer would otherwise undo or redo steps on the other.
    ''' The buttons are then re-enabled for the new context.
    ''' </summary>
    Private Sub WorkspaceUndoRedoContext_SelectedIndexChanged(sender As Object, e As EventArgs)
        If RuntimeUndoHistoryMenu IsNot Nothing Then
            RuntimeUndoHistoryMenu.Close()
        End If
        If RuntimeRedoHistoryMenu IsNot Nothing Then
            RuntimeRedoHistoryMenu.Close()
        End If
        UpdateUndoRedoButtonStates()
    End Sub

    ''' <summary>
    ''' Undoes exactly one step on the designer chosen by the current tab; when the question paper
    ''' context is active but its designer is absent, nothing happens and the page designer is not
    ''' used as a fallback.
    ''' </summary>
    Private Sub RuntimeButtonUndo_Click(sender As Object, e As EventArgs)
        If IsQuestionPaperUndoRedoContextActive() Then
            Dim paperDesigner = GetUndoRedoQuestionPaperDesigner()
            If paperDesigner IsNot Nothing Then
                paperDesigner.Undo(1)
            End If
            Return
        End If

        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.Undo(1)
        End If
    End Sub

    Private Sub RuntimeButtonRedo_Click(sender As Object, e As EventArgs)
        If IsQuestionPaperUndoRedoContextActive() Then
            Dim paperDesigner = GetUndoRedoQuestionPaperDesigner()
            If paperDesigner IsNot Nothing Then
                paperDesigner.Redo(1)
            End If
            Return
        End If

        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.Redo(1)
        End If
    End Sub

    ''' <summary>
    ''' Only a right-button release opens the history list; a left click still reaches the Click
    ''' handler for a single step.
    ''' </summary>
    Private Sub RuntimeButtonUndo_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            ShowUndoRedoHistoryMenu(True, RuntimeButtonUndo, RuntimeUndoHistoryMenu)
        End If
    End Sub

    Private Sub RuntimeButtonRedo_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then
            ShowUndoRedoHistoryMenu(False, RuntimeButtonRedo, RuntimeRedoHistoryMenu)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the menu's items on every opening, so the list always mirrors the current context's
    ''' history. Each item is labelled with a 1-based position and carries that number in its Tag;
    ''' for example, the third description becomes "3. " plus that description with Tag 3, and
    ''' clicking it asks the designer to undo or redo 3 steps.
    ''' </summary>
    Private Sub ShowUndoRedoHistoryMenu(isUndoMenu As Boolean, ownerButton As Button, menu As ContextMenuStrip)
        If ownerButton Is Nothing OrElse menu Is Nothing Then
            Return
        End If

        Dim historyDescriptions As IReadOnlyList(Of String)
        If IsQuestionPaperUndoRedoContextActive() Then
            Dim paperDesigner = GetUndoRedoQuestionPaperDesigner()
            If paperDesigner Is Nothing Then
                Return
            End If

            historyDescriptions = If(isUndoMenu,
                                     paperDesigner.GetUndoHistoryDescriptions(),
                                     paperDesigner.GetRedoHistoryDescriptions())
        Else
            Dim pageDesigner = GetUndoRedoPageDesigner()
            If pageDesigner Is Nothing Then
                Return
            End If

            historyDescriptions = If(isUndoMenu,
                                     pageDesigner.GetUndoHistoryDescriptions(),
                                     pageDesigner.GetRedoHistoryDescriptions())
        End If

        ' Clearing first keeps items from earlier openings, with their click handlers, out of the
        ' rebuilt list.
        menu.Items.Clear()

        If historyDescriptions.Count = 0 Then
            ' With no history a single disabled item is shown, so the menu still opens but offers
            ' nothing to click.
            menu.Items.Add(New ToolStripMenuItem(If(isUndoMenu, "No Undo steps", "No Redo steps")) With {.Enabled = False})
        Else
            For i As Integer = 0 To historyDescriptions.Count - 1
                Dim stepNumber = i + 1
                Dim item As New ToolStripMenuItem(stepNumber.ToString(Globalization.CultureInfo.InvariantCulture) & ". " & historyDescriptions(i)) With {
                    .Tag = stepNumber
                }

                If isUndoMenu Then
                    AddHandler item.Click, AddressOf UndoHistoryMenuItem_Click
                Else
                    AddHandler item.Click, AddressOf RedoHistoryMenuItem_Click
                End If

                menu.Items.Add(item)
            Next
        End If

        ' The point is in the button's coordinates, so the menu opens at the button's left edge
        ' directly below it.
        menu.Show(ownerButton, New Point(0, ownerButton.Height))
    End Sub

    Private Sub UndoHistoryMenuItem_Click(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        ' Items without an Integer Tag, such as the disabled empty-history entry, are ignored, so
        ' CInt below never sees a non-integer Tag.
        If item Is Nothing OrElse Not TypeOf item.Tag Is Integer Then
            Return
        End If

        ' The context is checked again at click time instead of being stored with the menu, which
        ' is why changing tabs closes any open history menu.
        If IsQuestionPaperUndoRedoContextActive() Then
            Dim paperDesigner = GetUndoRedoQuestionPaperDesigner()
            If paperDesigner IsNot Nothing Then
                paperDesigner.Undo(CInt(item.Tag))
            End If
            Return
        End If

        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.Undo(CInt(item.Tag))
        End If
    End Sub

    Private Sub RedoHistoryMenuItem_Click(sender As Object, e As EventArgs)
        Dim item = TryCast(sender, ToolStripMenuItem)
        If item Is Nothing OrElse Not TypeOf item.Tag Is Integer Then
            Return
        End If

        If IsQuestionPaperUndoRedoContextActive() Then
            Dim paperDesigner = GetUndoRedoQuestionPaperDesigner()
            If paperDesigner IsNot Nothing Then
                paperDesigner.Redo(CInt(item.Tag))
            End If
            Return
        End If

        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.Redo(CInt(item.Tag))
        End If
    End Sub

    ''' <summary>
    ''' Page designer history changes also refresh the edit buttons, because undoing or redoing can
    ''' change which object is selected.
    ''' </summary>
    Private Sub PageDesigner_UndoRedoHistoryChanged(sender As Object, e As EventArgs)
        UpdateUndoRedoButtonStates()
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub QuestionPaperDesigner_UndoRedoHistoryChanged(sender As Object, e As EventArgs)
        UpdateUndoRedoButtonStates()
    End Sub

    ''' <summary>
    ''' Each button is disabled when its designer is absent and otherwise mirrors CanUndo or
    ''' CanRedo; a button that was never found is skipped.
    ''' </summary>
    Private Sub UpdateUndoRedoButtonStates()
        If IsQuestionPaperUndoRedoContextActive() Then
            Dim paperDesigner = GetUndoRedoQuestionPaperDesigner()

            If RuntimeButtonUndo IsNot Nothing Then
                RuntimeButtonUndo.Enabled = paperDesigner IsNot Nothing AndAlso paperDesigner.CanUndo
            End If

            If RuntimeButtonRedo IsNot Nothing Then
                RuntimeButtonRedo.Enabled = paperDesigner IsNot Nothing AndAlso paperDesigner.CanRedo
            End If

            Return
        End If

        Dim pageDesigner = GetUndoRedoPageDesigner()

        If RuntimeButtonUndo IsNot Nothing Then
            RuntimeButtonUndo.Enabled = pageDesigner IsNot Nothing AndAlso pageDesigner.CanUndo
        End If

        If RuntimeButtonRedo IsNot Nothing Then
            RuntimeButtonRedo.Enabled = pageDesigner IsNot Nothing AndAlso pageDesigner.CanRedo
        End If

    End Sub

    ''' <summary>
    ''' Buttons are looked up by fixed names, and any that are not found stay Nothing and are
    ''' skipped by the connect and enable helpers. The tooltip must exist before
    ''' ConnectDesignerEditButton runs, since that method only sets tips when it does. AddHandler
    ''' appends, so every further call adds another click handler to each button.
    ''' </summary>
    Private Sub ConfigureDesignerEditCommands()
        RuntimeButtonCut = TryCast(FindControlByNameRecursive(Me, "ButtonCut"), Button)
        RuntimeButtonCopy = TryCast(FindControlByNameRecursive(Me, "ButtonCopy"), Button)
        RuntimeButtonPaste = TryCast(FindControlByNameRecursive(Me, "ButtonPaste"), Button)
        RuntimeButtonDuplicate = TryCast(FindControlByNameRecursive(Me, "ButtonDuplicate"), Button)
        RuntimeButtonDelete = TryCast(FindControlByNameRecursive(Me, "ButtonDelete"), Button)
        RuntimeButtonBringToFront = TryCast(FindControlByNameRecursive(Me, "ButtonBringToFront"), Button)
        RuntimeButtonSendToBack = TryCast(FindControlByNameRecursive(Me, "ButtonSendToBack"), Button)

        DesignerEditToolTip = New ToolTip()
        ConnectDesignerEditButton(RuntimeButtonCut, AddressOf RuntimeButtonCut_Click, "Cut selected object (Ctrl+X)")
        ConnectDesignerEditButton(RuntimeButtonCopy, AddressOf RuntimeButtonCopy_Click, "Copy selected object (Ctrl+C)")
        ConnectDesignerEditButton(RuntimeButtonPaste, AddressOf RuntimeButtonPaste_Click, "Paste object (Ctrl+V)")
        ConnectDesignerEditButton(RuntimeButtonDuplicate, AddressOf RuntimeButtonDuplicate_Click, "Duplicate selected object")
        ConnectDesignerEditButton(RuntimeButtonDelete, AddressOf RuntimeButtonDelete_Click, "Delete selected object (Delete)")
        ConnectDesignerEditButton(RuntimeButtonBringToFront, AddressOf RuntimeButtonBringToFront_Click, "Bring selected object to front")
        ConnectDesignerEditButton(RuntimeButtonSendToBack, AddressOf RuntimeButtonSendToBack_Click, "Send selected object to back")

        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            ' Selection changes in the page designer drive the enable state of the edit buttons,
            ' so the buttons follow clicks made on the design surface as well.
            AddHandler pageDesigner.RuntimeDesignerObjectSelected, AddressOf PageDesigner_RuntimeDesignerObjectSelectedForCommands
        End If

        ' Sets the initial enable state before any selection event has fired.
        UpdateDesignerEditButtonStates()
    End Sub

    ''' <summary>
    ''' Does nothing for a missing button. The tooltip key is built from the button's own Name, for
    ''' example "ToolTips.ButtonCut", with the English text passed alongside it.
    ''' </summary>
    Private Sub ConnectDesignerEditButton(commandButton As Button, clickHandler As EventHandler, toolTipText As String)
        If commandButton Is Nothing Then
            Return
        End If

        AddHandler commandButton.Click, clickHandler
        If DesignerEditToolTip IsNot Nothing Then
            DesignerEditToolTip.SetToolTip(commandButton, OMRLanguageBridge.T("ToolTips." & commandButton.Name, toolTipText))
        End If
    End Sub

    ''' <summary>
    ''' Each edit command refreshes the button states afterwards, because cutting or deleting clears
    ''' the selection and cutting or copying changes what paste can do.
    ''' </summary>
    Private Sub RuntimeButtonCut_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.CutSelectedRuntimeDesignerObject()
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub RuntimeButtonCopy_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.CopySelectedRuntimeDesignerObject()
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub RuntimeButtonPaste_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.PasteRuntimeDesignerObject("")
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub RuntimeButtonDuplicate_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.DuplicateSelectedRuntimeDesignerObject()
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub RuntimeButtonDelete_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.DeleteSelectedRuntimeDesignerObject()
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub RuntimeButtonBringToFront_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.BringSelectedRuntimeDesignerObjectToFront()
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub RuntimeButtonSendToBack_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.SendSelectedRuntimeDesignerObjectToBack()
        End If
        UpdateDesignerEditButtonStates()
    End Sub

    Private Sub PageDesigner_RuntimeDesignerObjectSelectedForCommands(sender As Object, e As OMRDesignerObjectSelectionChangedEventArgs)
        UpdateDesignerEditButtonStates()
    End Sub

    ''' <summary>
    ''' An object counts as selected only when the selected id is not null, empty or whitespace;
    ''' paste is enabled separately from the selection, from CanPasteRuntimeDesignerObject.
    ''' </summary>
    Private Sub UpdateDesignerEditButtonStates()
        Dim pageDesigner = GetUndoRedoPageDesigner()
        Dim hasSelectedObject As Boolean = pageDesigner IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(pageDesigner.SelectedRuntimeDesignerObjectId)

        SetDesignerEditButtonEnabled(RuntimeButtonCut, hasSelectedObject)
        SetDesignerEditButtonEnabled(RuntimeButtonCopy, hasSelectedObject)
        SetDesignerEditButtonEnabled(RuntimeButtonDuplicate, hasSelectedObject)
        SetDesignerEditButtonEnabled(RuntimeButtonDelete, hasSelectedObject)
        SetDesignerEditButtonEnabled(RuntimeButtonBringToFront, hasSelectedObject)
        SetDesignerEditButtonEnabled(RuntimeButtonSendToBack, hasSelectedObject)
        SetDesignerEditButtonEnabled(RuntimeButtonPaste, pageDesigner IsNot Nothing AndAlso pageDesigner.CanPasteRuntimeDesignerObject)
    End Sub

    ''' <summary>
    ''' Shared helper that tolerates buttons that were never found.
    ''' </summary>
    Private Shared Sub SetDesignerEditButtonEnabled(commandButton As Button, isEnabled As Boolean)
        If commandButton Is Nothing Then
            Return
        End If

        commandButton.Enabled = isEnabled
    End Sub

    ''' <summary>
    ''' Mirror of ConnectDesignerEditButton for detaching a click handler; the handler passed must
    ''' be the same delegate target that was added for RemoveHandler to match it.
    ''' </summary>
    Private Shared Sub DisconnectDesignerEditButton(commandButton As Button, clickHandler As EventHandler)
        If commandButton Is Nothing Then
            Return
        End If

        RemoveHandler commandButton.Click, clickHandler
    End Sub

    ''' <summary>
    ''' The toggle button is resolved by five candidate names in order, then by the command text
    ''' "Page Inheritance" through Text, AccessibleName or Tag.
    ''' </summary>
    Private Sub ConfigurePageInheritanceCommand()
        RuntimeButtonTogglePageInheritance = ResolveHistoryCommandButton("Page Inheritance",
                                                                         "ButtonTogglePageInheritance",
                                                                         "ButtonPageInheritance",
                                                                         "ButtonInheritPage",
                                                                         "ButtonInheritPages",
                                                                         "ButtonSyncPages")

        ' The status label is searched only inside PanelBottom; when none exists a fixed-width
        ' label is created there, docked right and using the panel's font.
        RuntimeLabelPageInheritanceStatus = TryCast(FindControlByNameRecursive(PanelBottom, "LabelPageInheritanceStatus"), Label)
        If RuntimeLabelPageInheritanceStatus Is Nothing Then
            RuntimeLabelPageInheritanceStatus = New Label() With {
                .Name = "LabelPageInheritanceStatus",
                .AutoSize = False,
                .Dock = DockStyle.Right,
                .Width = 310,
                .TextAlign = ContentAlignment.MiddleCenter,
                .BackColor = Color.Transparent,
                .Font = PanelBottom.Font
            }
            PanelBottom.Controls.Add(RuntimeLabelPageInheritanceStatus)
        End If

        PageInheritanceToolTip = New ToolTip()

        ' The original colours are captured before UpdatePageInheritanceCommandState runs below,
        ' since that method paints the button green when inheritance is on and would otherwise
        ' leave nothing to restore.
        If RuntimeButtonTogglePageInheritance IsNot Nothing Then
            PageInheritanceButtonOriginalBackColor = RuntimeButtonTogglePageInheritance.BackColor
            PageInheritanceButtonOriginalUseVisualStyleBackColor = RuntimeButtonTogglePageInheritance.UseVisualStyleBackColor
            HasCapturedPageInheritanceButtonAppearance = True
            AddHandler RuntimeButtonTogglePageInheritance.Click, AddressOf RuntimeButtonTogglePageInheritance_Click
        End If

        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            AddHandler pageDesigner.PageInheritanceStateChanged, AddressOf PageDesigner_PageInheritanceStateChanged
        End If

        ' Brings the label, the button colour and the tooltip into line with the designer's
        ' current state at startup.
        UpdatePageInheritanceCommandState()
    End Sub

    ''' <summary>
    ''' Only flips the designer's flag; the label, colour and tooltip change when
    ''' PageInheritanceStateChanged reaches PageDesigner_PageInheritanceStateChanged, not here.
    ''' </summary>
    Private Sub RuntimeButtonTogglePageInheritance_Click(sender As Object, e As EventArgs)
        Dim pageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            pageDesigner.SetPageInheritanceEnabled(Not pageDesigner.IsPageInheritanceEnabled)
        End If
    End Sub

    Private Sub PageDesigner_PageInheritanceStateChanged(sender As Object, e As EventArgs)
        UpdatePageInheritanceCommandState()
    End Sub

    ''' <summary>
    ''' Inheritance counts as off when the page designer is absent, so the label then shows the OFF
    ''' text.
    ''' </summary>
    Private Sub UpdatePageInheritanceCommandState()
        Dim pageDesigner = GetUndoRedoPageDesigner()
        Dim isEnabled As Boolean = pageDesigner IsNot Nothing AndAlso pageDesigner.IsPageInheritanceEnabled

        If RuntimeLabelPageInheritanceStatus IsNot Nothing Then
            If isEnabled Then
                RuntimeLabelPageInheritanceStatus.Text = OMRLanguageBridge.GetTranslation("FormOMRDesigner.PageInheritanceOn", "Page Inheritance: ON - Page 1 -> Page 2")
                RuntimeLabelPageInheritanceStatus.ForeColor = Color.DarkGreen
            Else
                RuntimeLabelPageInheritanceStatus.Text = OMRLanguageBridge.GetTranslation("FormOMRDesigner.PageInheritanceOff", "Page Inheritance: OFF")
                RuntimeLabelPageInheritanceStatus.ForeColor = Color.DimGray
            End If
        End If

        If RuntimeButtonTogglePageInheritance IsNot Nothing Then
            If isEnabled Then
                ' Visual-style painting is turned off so the custom light green BackColor is
                ' actually drawn.
                RuntimeButtonTogglePageInheritance.UseVisualStyleBackColor = False
                RuntimeButtonTogglePageInheritance.BackColor = Color.FromArgb(144, 238, 144)
            ElseIf HasCapturedPageInheritanceButtonAppearance Then
                RuntimeButtonTogglePageInheritance.BackColor = PageInheritanceButtonOriginalBackColor
                RuntimeButtonTogglePageInheritance.UseVisualStyleBackColor = PageInheritanceButtonOriginalUseVisualStyleBackColor
            End If
        End If

        If RuntimeButtonTogglePageInheritance IsNot Nothing AndAlso PageInheritanceToolTip IsNot Nothing Then
            ' The tooltip describes the action the next click will take, so it reads "Disable"
            ' while inheritance is on.
            PageInheritanceToolTip.SetToolTip(RuntimeButtonTogglePageInheritance, OMRLanguageBridge.T("ToolTips.ButtonTogglePageInheritance", If(isEnabled, "Disable Page Inheritance", "Enable Page Inheritance")))
        End If
    End Sub

    ''' <summary>
    ''' Reuses the first question paper designer already on the sheet designer tab and stops there;
    ''' otherwise creates one, fills the tab with it and brings it to the front of the tab's
    ''' children. Nothing happens when the tab page itself is missing.
    ''' </summary>
    Private Sub InstallQuestionPaperDesigner()
        If TabPageSheetDesigner IsNot Nothing Then
            For Each child As Control In TabPageSheetDesigner.Controls
                Dim paperControl As UserControlQuestionPaperDesigner = TryCast(child, UserControlQuestionPaperDesigner)

                If paperControl IsNot Nothing Then
                    QuestionPaperDesigner = paperControl
                    Exit Sub
                End If
            Next

            QuestionPaperDesigner = New UserControlQuestionPaperDesigner() With {
                .Name = "UserControlQuestionPaperDesigner1",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0)
            }
            TabPageSheetDesigner.Controls.Add(QuestionPaperDesigner)
            QuestionPaperDesigner.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Builds the clipping arrangement PanelWorkspace, then WorkspaceTabClipHost, then
    ''' TabControlWorkspacePages, creating the tab control and host only when needed and reparenting
    ''' each only if it is not already in place, so repeated calls leave a single host and tab
    ''' control.
    ''' </summary>
    Private Sub ConfigureWorkspaceTabClipping()
        If PanelWorkspace IsNot Nothing Then
            If TabControlWorkspacePages Is Nothing Then
                TabControlWorkspacePages = New HeaderlessWorkspaceTabControl() With {
                    .Name = "TabControlWorkspacePages",
                    .Visible = True,
                    .Enabled = True,
                    .TabStop = False,
                    .Appearance = TabAppearance.Normal,
                    .SizeMode = TabSizeMode.Normal,
                    .Multiline = False,
                    .HotTrack = False
                }
            End If

            ' Contains prevents the same page from being added twice when this method runs again.
            If TabPageSheetDesigner IsNot Nothing AndAlso Not TabControlWorkspacePages.TabPages.Contains(TabPageSheetDesigner) Then
                TabControlWorkspacePages.TabPages.Add(TabPageSheetDesigner)
            End If

            If TabPageAnswerKey IsNot Nothing AndAlso Not TabControlWorkspacePages.TabPages.Contains(TabPageAnswerKey) Then
                TabControlWorkspacePages.TabPages.Add(TabPageAnswerKey)
            End If

            ' A tab control with pages but no selection is set to its first page so a workspace
            ' page is shown.
            If TabControlWorkspacePages.SelectedIndex < 0 AndAlso TabControlWorkspacePages.TabPages.Count > 0 Then
                TabControlWorkspacePages.SelectedIndex = 0
            End If

            If WorkspaceTabClipHost Is Nothing OrElse WorkspaceTabClipHost.IsDisposed Then
                WorkspaceTabClipHost = New Panel() With {
                    .Name = "WorkspaceTabClipHost",
                    .Dock = DockStyle.Fill,
                    .Margin = New Padding(0),
                    .Padding = New Padding(0),
                    .BackColor = PanelWorkspace.BackColor,
                    .TabStop = False
                }
                ' The Resize handler is attached only when a host is created, so an existing host
                ' never receives it a second time.
                AddHandler WorkspaceTabClipHost.Resize, AddressOf WorkspaceTabClipHost_Resize
            End If

            If WorkspaceTabClipHost.Parent IsNot PanelWorkspace Then
                If WorkspaceTabClipHost.Parent IsNot Nothing Then
                    WorkspaceTabClipHost.Parent.Controls.Remove(WorkspaceTabClipHost)
                End If
                PanelWorkspace.Controls.Add(WorkspaceTabClipHost)
            End If

            If TabControlWorkspacePages.Parent IsNot WorkspaceTabClipHost Then
                If TabControlWorkspacePages.Parent IsNot Nothing Then
                    TabControlWorkspacePages.Parent.Controls.Remove(TabControlWorkspacePages)
                End If
                WorkspaceTabClipHost.Controls.Add(TabControlWorkspacePages)
            End If

            ' Docking and anchoring are cleared because the tab control's bounds are set entirely
            ' by ApplyWorkspaceTabClippingLayout; docking would undo the upward offset.
            TabControlWorkspacePages.Dock = DockStyle.None
            TabControlWorkspacePages.Anchor = AnchorStyles.None
            TabControlWorkspacePages.Visible = True
            TabControlWorkspacePages.Enabled = True
            ' The control is created before layout so the DisplayRectangle read in
            ' ApplyWorkspaceTabClippingLayout is measured by the created control.
            TabControlWorkspacePages.CreateControl()

            ApplyWorkspaceTabClippingLayout()

            WorkspaceTabClipHost.BringToFront()
            TabControlWorkspacePages.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Hides the tab headers by placing the tab control partly above the host. It is first sized to
    ''' the host, so DisplayRectangle.Top gives the header height at that size, then moved up by
    ''' that height and made taller by the same amount. For example, a host of 800 by 600 with
    ''' DisplayRectangle.Top of 22 ends with bounds (0, -22, 800, 622), so the page area exactly
    ''' fills the host and the headers are clipped away.
    ''' </summary>
    Private Sub ApplyWorkspaceTabClippingLayout()
        If WorkspaceTabClipHost Is Nothing OrElse WorkspaceTabClipHost.IsDisposed Then
            Return
        End If

        If TabControlWorkspacePages Is Nothing OrElse TabControlWorkspacePages.IsDisposed Then
            Return
        End If

        ' A zero-sized host, such as one not laid out yet, is skipped; the Resize handler applies
        ' the layout once the host gets a real size.
        If WorkspaceTabClipHost.ClientSize.Width <= 0 OrElse WorkspaceTabClipHost.ClientSize.Height <= 0 Then
            Return
        End If

        TabControlWorkspacePages.SetBounds(0,
                                          0,
                                          WorkspaceTabClipHost.ClientSize.Width,
                                          WorkspaceTabClipHost.ClientSize.Height)

        Dim tabDisplayRectangle As Rectangle = TabControlWorkspacePages.DisplayRectangle
        ' Math.Max keeps the offset at zero if DisplayRectangle ever reports a negative top.
        Dim hiddenHeaderHeight As Integer = Math.Max(0, tabDisplayRectangle.Top)

        TabControlWorkspacePages.SetBounds(0,
                                          -hiddenHeaderHeight,
                                          WorkspaceTabClipHost.ClientSize.Width,
                                          WorkspaceTabClipHost.ClientSize.Height + hiddenHeaderHeight)
    End Sub

    Private Sub WorkspaceTabClipHost_Resize(sender As Object, e As EventArgs)
        ApplyWorkspaceTabClippingLayout()
    End Sub

    ''' <summary>
    ''' Records the top panel and workspace heights only once, and only when both are positive, so
    ''' calls made before layout do nothing and a later call captures real sizes.
    ''' </summary>
    Private Sub CaptureInitialResizeReference()
        If IsResizeReferenceCaptured Then
            Return
        End If

        If PanelTop Is Nothing OrElse PanelWorkspace Is Nothing OrElse PanelTop.Height <= 0 OrElse PanelWorkspace.Height <= 0 Then
            Return
        End If

        InitialTopPanelHeight = PanelTop.Height
        InitialWorkspaceHeight = PanelWorkspace.Height
        IsResizeReferenceCaptured = True
    End Sub

    ''' <summary>
    ''' Samples the centre of the full-screen toggle, finds the visible control under that point and
    ''' copies its resolved solid background colour onto the toggle. For example, Left 100 and Width
    ''' 41 give an x of 120, since the half width uses integer division.
    ''' </summary>
    Private Sub UpdateFloatingImageSurfaceColor()
        If ImageButtonToggleWorkspaceFullScreen Is Nothing Then
            Return
        End If

        Dim buttonCenter As New Point(
            ImageButtonToggleWorkspaceFullScreen.Left + ImageButtonToggleWorkspaceFullScreen.Width \ 2,
            ImageButtonToggleWorkspaceFullScreen.Top + ImageButtonToggleWorkspaceFullScreen.Height \ 2)

        Dim surfaceControl As Control = FindDeepestDesignedControlAtFormPoint(buttonCenter)
        Dim resolvedBackColor As Color = ResolveSolidControlBackColor(surfaceControl)
        ImageButtonToggleWorkspaceFullScreen.BackColor = resolvedBackColor
        ImageButtonToggleWorkspaceFullScreen.Invalidate()
    End Sub

    ''' <summary>
    ''' Candidates are tested in array order and the first visible one whose client area contains
    ''' the point wins, so the resize handle is checked before the panels. Each client area is
    ''' mapped to form coordinates via screen coordinates, and the point is mapped back into the
    ''' winning control's client coordinates before searching its children. When no candidate
    ''' contains the point, the form itself is returned.
    ''' </summary>
    Private Function FindDeepestDesignedControlAtFormPoint(formPoint As Point) As Control
        Dim candidateControls() As Control = {
            LabelTopWorkspaceResizeHandle,
            PanelTop,
            PanelBottom,
            PanelLeft,
            PanelRight,
            PanelWorkspace
        }

        For Each candidateControl In candidateControls
            If candidateControl Is Nothing OrElse Not candidateControl.Visible Then
                Continue For
            End If

            Dim candidateTopLeft As Point = PointToClient(candidateControl.PointToScreen(Point.Empty))
            Dim candidateBounds As New Rectangle(candidateTopLeft, candidateControl.ClientSize)
            If candidateBounds.Contains(formPoint) Then
                Dim clientPoint As Point = candidateControl.PointToClient(PointToScreen(formPoint))
                Return FindDeepestVisibleChildAtPoint(candidateControl, clientPoint)
            End If
        Next

        Return Me
    End Function

End Class
