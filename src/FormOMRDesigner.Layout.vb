' Switches the designer's right-hand side between a question-paper arrangement and an answer-sheet
' arrangement, and wires up the reports button and the layers/properties inspector. For question
' papers, the designer's page navigation panel is moved out of its original parent. It goes into a
' runtime horizontal split inside TableLayoutPanel13 when PanelRightInspectorHost and Panel1 can
' be placed there, and otherwise into a fallback panel docked at the top of PanelRight. The page
' panel's original parent, dock, size and child index are recorded on the first mount so that
' unmounting can put it back. Child visibility of the inspector split panes is saved into
' dictionaries and restored later.
Partial Public Class FormOMRDesigner
    Inherits Form

    Private RuntimeQuestionPaperRightSplitContainer As SplitContainer
    Private RuntimeQuestionPaperRightInspectorHost As Control
    Private RuntimeQuestionPaperFallbackRightHost As Panel
    Private RuntimeQuestionPaperPagesBankSplitContainer As SplitContainer
    Private QuestionPaperPagePanel As Panel
    ''' <summary>
    ''' Original placement of the page panel, recorded only on the first mount so that later mounts
    ''' into runtime hosts never overwrite it. Unmounting uses it to put the panel back.
    ''' </summary>
    Private QuestionPaperPagePanelOriginalParent As Control
    Private QuestionPaperPagePanelOriginalDock As DockStyle
    Private QuestionPaperPagePanelOriginalWidth As Integer
    Private QuestionPaperPagePanelOriginalHeight As Integer
    ''' <summary>
    ''' Stays -1 when the page panel had no parent at capture time; the restore step then skips
    ''' SetChildIndex.
    ''' </summary>
    Private QuestionPaperPagePanelOriginalChildIndex As Integer = -1
    Private QuestionPaperPagesBankSplitLayoutActive As Boolean
    Private QuestionPaperPagesBankSplitterInitialized As Boolean
    ''' <summary>
    ''' Maps each direct child of the inspector split's upper pane to its Visible value at capture
    ''' time. The lower-pane dictionary works the same way.
    ''' </summary>
    Private ReadOnly QuestionPaperSavedUpperInspectorVisibility As New Dictionary(Of Control, Boolean)()
    Private ReadOnly QuestionPaperSavedLowerInspectorVisibility As New Dictionary(Of Control, Boolean)()
    Private QuestionPaperSavedRightInspectorHostVisible As Boolean
    Private QuestionPaperSavedManipulationToolboxVisible As Boolean
    Private QuestionPaperSavedObjectToolboxVisible As Boolean
    Private QuestionPaperSavedToolboxShelfVisible As Boolean
    Private QuestionPaperUiVisibilityBridgeInstalled As Boolean
    Private QuestionPaperUiVisibilityActive As Boolean
    Private QuestionPaperUiVisibilityTransitioning As Boolean

    ''' <summary>
    ''' Clears both dictionaries first, so controls from an earlier capture are not restored again.
    ''' Each scalar flag is updated only when its control exists and is not disposed; otherwise it
    ''' keeps the value from the previous capture.
    ''' </summary>
    Private Sub CaptureQuestionPaperUiVisibilityState()
        QuestionPaperSavedUpperInspectorVisibility.Clear()
        QuestionPaperSavedLowerInspectorVisibility.Clear()

        If RuntimeQuestionPaperRightInspectorHost IsNot Nothing AndAlso Not RuntimeQuestionPaperRightInspectorHost.IsDisposed Then
            QuestionPaperSavedRightInspectorHostVisible = RuntimeQuestionPaperRightInspectorHost.Visible
        End If

        If RuntimeQuestionPaperRightSplitContainer IsNot Nothing AndAlso Not RuntimeQuestionPaperRightSplitContainer.IsDisposed Then
            CaptureChildVisibility(RuntimeQuestionPaperRightSplitContainer.Panel1, QuestionPaperSavedUpperInspectorVisibility)
            CaptureChildVisibility(RuntimeQuestionPaperRightSplitContainer.Panel2, QuestionPaperSavedLowerInspectorVisibility)
        End If

        If _omrDockableToolBar IsNot Nothing AndAlso Not _omrDockableToolBar.IsDisposed Then
            QuestionPaperSavedManipulationToolboxVisible = _omrDockableToolBar.Visible
        End If

        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            QuestionPaperSavedObjectToolboxVisible = RuntimeFullScreenObjectToolbox.Visible
        End If

        If RuntimeToolboxShelf IsNot Nothing AndAlso Not RuntimeToolboxShelf.IsDisposed Then
            QuestionPaperSavedToolboxShelfVisible = RuntimeToolboxShelf.Visible
        End If
    End Sub

    ''' <summary>
    ''' Records only direct children, not nested ones. The indexer assignment overwrites an existing
    ''' key instead of throwing, so capturing twice into the same dictionary is harmless.
    ''' </summary>
    Private Shared Sub CaptureChildVisibility(parentControl As Control, target As Dictionary(Of Control, Boolean))
        If parentControl Is Nothing OrElse parentControl.IsDisposed Then Return

        For Each childControl As Control In parentControl.Controls
            target(childControl) = childControl.Visible
        Next
    End Sub

    ''' <summary>
    ''' First tries the split layout, where the inspector host takes the upper pane. If
    ''' EnterQuestionPaperPagesBankSplitLayout returns False, it falls back to a panel docked at the
    ''' top of PanelRight. Either way, the viewport is recentered afterwards because moving the page
    ''' panel changes the designer's available width.
    ''' </summary>
    Private Sub MountQuestionPaperPageListInRightUpperArea()
        Dim designer As UserControlQuestionPaperDesigner = ResolveQuestionPaperDesigner()
        If designer Is Nothing Then Return

        QuestionPaperPagePanel = designer.PageNavigationPanel
        If QuestionPaperPagePanel Is Nothing OrElse QuestionPaperPagePanel.IsDisposed Then Return

        ' A non-Nothing original parent means placement was already captured. Re-mounting
        ' therefore keeps the first, real placement rather than the runtime host.
        If QuestionPaperPagePanelOriginalParent Is Nothing Then
            QuestionPaperPagePanelOriginalParent = QuestionPaperPagePanel.Parent
            QuestionPaperPagePanelOriginalDock = QuestionPaperPagePanel.Dock
            QuestionPaperPagePanelOriginalWidth = QuestionPaperPagePanel.Width
            QuestionPaperPagePanelOriginalHeight = QuestionPaperPagePanel.Height
            If QuestionPaperPagePanelOriginalParent IsNot Nothing Then
                ' Passing False makes GetChildIndex return -1 instead of throwing if the panel is
                ' not a child of that parent.
                QuestionPaperPagePanelOriginalChildIndex = QuestionPaperPagePanelOriginalParent.Controls.GetChildIndex(QuestionPaperPagePanel, False)
            End If
        End If

        If RuntimeQuestionPaperRightSplitContainer IsNot Nothing AndAlso Not RuntimeQuestionPaperRightSplitContainer.IsDisposed Then
            RuntimeQuestionPaperRightSplitContainer.Visible = False
        End If

        ' Returns False only when one of the three layout controls is missing or disposed. Returns
        ' True whenever the split exists, including repeat calls.
        If EnterQuestionPaperPagesBankSplitLayout() Then
            If RuntimeQuestionPaperRightSplitContainer IsNot Nothing AndAlso Not RuntimeQuestionPaperRightSplitContainer.IsDisposed Then
                ' Nothing as the exception means every direct child of both panes is hidden. Their
                ' earlier state is only preserved if CaptureQuestionPaperUiVisibilityState ran
                ' before this.
                HideInspectorChildren(RuntimeQuestionPaperRightSplitContainer.Panel1, Nothing)
                HideInspectorChildren(RuntimeQuestionPaperRightSplitContainer.Panel2, Nothing)
                RuntimeQuestionPaperRightSplitContainer.Visible = False
            End If

            If RuntimeQuestionPaperRightInspectorHost IsNot Nothing AndAlso Not RuntimeQuestionPaperRightInspectorHost.IsDisposed Then
                RuntimeQuestionPaperRightInspectorHost.Visible = True
                ReparentQuestionPaperPagePanel(RuntimeQuestionPaperRightInspectorHost)
            End If
            ' Returns right away so the fallback host below is not also shown.
            RequestQuestionPaperViewportRecentering(designer)
            Return
        End If

        If PanelRight Is Nothing OrElse PanelRight.IsDisposed Then Return

        If RuntimeQuestionPaperRightInspectorHost IsNot Nothing AndAlso Not RuntimeQuestionPaperRightInspectorHost.IsDisposed Then
            RuntimeQuestionPaperRightInspectorHost.Visible = False
        End If

        If RuntimeQuestionPaperFallbackRightHost Is Nothing OrElse RuntimeQuestionPaperFallbackRightHost.IsDisposed Then
            ' Height is half of PanelRight's client height, with a floor of 180. For example, 500
            ' gives 250, and 300 gives Max(180, 150) = 180. The host is created once and reused
            ' while it is alive.
            RuntimeQuestionPaperFallbackRightHost = New Panel() With {
                .Name = "PanelQuestionPaperPagesRightHost",
                .Dock = DockStyle.Top,
                .Height = Math.Max(180, PanelRight.ClientSize.Height \ 2),
                .Margin = New Padding(0),
                .Padding = New Padding(0),
                .BackColor = PanelRight.BackColor
            }
            PanelRight.Controls.Add(RuntimeQuestionPaperFallbackRightHost)
        End If

        RuntimeQuestionPaperFallbackRightHost.Visible = True
        ' Moves the host to the front of the z-order, which also changes its place in PanelRight's
        ' docking order.
        RuntimeQuestionPaperFallbackRightHost.BringToFront()
        ReparentQuestionPaperPagePanel(RuntimeQuestionPaperFallbackRightHost)
        RequestQuestionPaperViewportRecentering(designer)
    End Sub

    ''' <summary>
    ''' A child equal to exceptionControl stays as it is. Passing Nothing hides every direct child,
    ''' because a child control is never Nothing.
    ''' </summary>
    Private Shared Sub HideInspectorChildren(parentControl As Control, exceptionControl As Control)
        If parentControl Is Nothing OrElse parentControl.IsDisposed Then Return

        For Each childControl As Control In parentControl.Controls
            If childControl Is exceptionControl Then Continue For
            childControl.Visible = False
        Next
    End Sub


    ''' <summary>
    ''' Does nothing if either the page panel or the target is missing or disposed. Otherwise it
    ''' detaches the panel from its current parent only when the parent actually changes, then
    ''' forces fill docking and visibility.
    ''' </summary>
    Private Sub ReparentQuestionPaperPagePanel(newParent As Control)
        If QuestionPaperPagePanel Is Nothing OrElse QuestionPaperPagePanel.IsDisposed OrElse newParent Is Nothing OrElse newParent.IsDisposed Then
            Return
        End If

        If QuestionPaperPagePanel.Parent IsNot newParent Then
            If QuestionPaperPagePanel.Parent IsNot Nothing Then
                QuestionPaperPagePanel.Parent.Controls.Remove(QuestionPaperPagePanel)
            End If
            newParent.Controls.Add(QuestionPaperPagePanel)
        End If

        QuestionPaperPagePanel.Dock = DockStyle.Fill
        QuestionPaperPagePanel.Margin = New Padding(0)
        QuestionPaperPagePanel.Visible = True
        ' A Fill-docked control at the front of the z-order is docked last, so it takes the space
        ' left after any other docked siblings.
        QuestionPaperPagePanel.BringToFront()
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the recentering so it runs after the layout caused by reparenting has
    ''' been processed. Calling it when the designer's handle is not created, or is already gone,
    ''' throws. Those two exceptions are swallowed so the mode switch still completes.
    ''' </summary>
    Private Sub RequestQuestionPaperViewportRecentering(designer As UserControlQuestionPaperDesigner)
        If designer Is Nothing OrElse designer.IsDisposed Then Return

        Try
            designer.BeginInvoke(New MethodInvoker(AddressOf designer.RecenterDocumentInViewport))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub


    ''' <summary>
    ''' Hides the fallback host unconditionally. The split layout is left in place here;
    ''' ApplyAnswerSheetRightInspectorLayout is what dismantles it. If no original parent was ever
    ''' recorded, the page panel stays where it is.
    ''' </summary>
    Private Sub UnmountQuestionPaperPageListFromRightUpperArea()
        If RuntimeQuestionPaperFallbackRightHost IsNot Nothing AndAlso Not RuntimeQuestionPaperFallbackRightHost.IsDisposed Then
            RuntimeQuestionPaperFallbackRightHost.Visible = False
        End If

        If QuestionPaperPagePanel Is Nothing OrElse QuestionPaperPagePanel.IsDisposed OrElse QuestionPaperPagePanelOriginalParent Is Nothing OrElse QuestionPaperPagePanelOriginalParent.IsDisposed Then
            Return
        End If

        If QuestionPaperPagePanel.Parent IsNot QuestionPaperPagePanelOriginalParent Then
            If QuestionPaperPagePanel.Parent IsNot Nothing Then
                QuestionPaperPagePanel.Parent.Controls.Remove(QuestionPaperPagePanel)
            End If
            QuestionPaperPagePanelOriginalParent.Controls.Add(QuestionPaperPagePanel)
        End If

        ' Dock is restored before Width and Height. Size values only take effect on axes that the
        ' original dock style does not control.
        QuestionPaperPagePanel.Dock = QuestionPaperPagePanelOriginalDock
        QuestionPaperPagePanel.Width = QuestionPaperPagePanelOriginalWidth
        QuestionPaperPagePanel.Height = QuestionPaperPagePanelOriginalHeight
        ' The parent's child count may have shrunk since capture. For example, a saved index of 3
        ' with only 2 children now is skipped, and the panel keeps whatever index Add gave it.
        If QuestionPaperPagePanelOriginalChildIndex >= 0 AndAlso QuestionPaperPagePanelOriginalChildIndex < QuestionPaperPagePanelOriginalParent.Controls.Count Then
            QuestionPaperPagePanelOriginalParent.Controls.SetChildIndex(QuestionPaperPagePanel, QuestionPaperPagePanelOriginalChildIndex)
        End If
    End Sub

    Private Sub RestoreQuestionPaperInspectorChildrenVisibility()
        RestoreChildVisibility(QuestionPaperSavedUpperInspectorVisibility)
        RestoreChildVisibility(QuestionPaperSavedLowerInspectorVisibility)
    End Sub

    ''' <summary>
    ''' Disposed controls are skipped. The dictionaries are not cleared, so restoring twice
    ''' reapplies the same values.
    ''' </summary>
    Private Shared Sub RestoreChildVisibility(savedStates As Dictionary(Of Control, Boolean))
        For Each savedState In savedStates
            Dim childControl = savedState.Key
            If childControl Is Nothing OrElse childControl.IsDisposed Then Continue For
            childControl.Visible = savedState.Value
        Next
    End Sub


    ''' <summary>
    ''' Returns Nothing when TableLayoutPanel13, PanelRightInspectorHost or Panel1 is missing or
    ''' disposed. Otherwise it returns the split, creating it lazily and attaching the SizeChanged
    ''' handler once at creation. Both pane minimums are 0, so a SplitterDistance of 0 is valid
    ''' before the control has any size.
    ''' </summary>
    Private Function EnsureQuestionPaperPagesBankSplitContainer() As SplitContainer
        If TableLayoutPanel13 Is Nothing OrElse TableLayoutPanel13.IsDisposed OrElse
           PanelRightInspectorHost Is Nothing OrElse PanelRightInspectorHost.IsDisposed OrElse
           Panel1 Is Nothing OrElse Panel1.IsDisposed Then
            Return Nothing
        End If

        If RuntimeQuestionPaperPagesBankSplitContainer Is Nothing OrElse RuntimeQuestionPaperPagesBankSplitContainer.IsDisposed Then
            RuntimeQuestionPaperPagesBankSplitContainer = New SplitContainer() With {
                .Name = "SplitContainerQuestionPaperPagesBank",
                .Dock = DockStyle.Fill,
                .Orientation = Orientation.Horizontal,
                .SplitterWidth = 7,
                .FixedPanel = FixedPanel.None,
                .IsSplitterFixed = False,
                .BackColor = Color.FromArgb(128, 128, 128),
                .Cursor = Cursors.HSplit,
                .Panel1MinSize = 0,
                .Panel2MinSize = 0,
                .SplitterDistance = 0
            }
            AddHandler RuntimeQuestionPaperPagesBankSplitContainer.SizeChanged, AddressOf QuestionPaperPagesBankSplitContainer_SizeChanged
        End If

        Return RuntimeQuestionPaperPagesBankSplitContainer
    End Function

    Private Sub QuestionPaperPagesBankSplitContainer_SizeChanged(sender As Object, e As EventArgs)
        InitializeQuestionPaperPagesBankSplitterDistance()
    End Sub


    ''' <summary>
    ''' Sets the splitter once, halfway down. For example, a client height of 407 with splitter
    ''' width 7 gives available = 400, maxUpper = 400 - 0 = 400, target = Max(0, 200) = 200, and
    ''' distance = Min(400, 200) = 200. While the split has no usable height, it returns without
    ''' setting the flag so a later SizeChanged can retry. After success, resizes no longer move the
    ''' splitter, so a position the user dragged to is kept.
    ''' </summary>
    Private Sub InitializeQuestionPaperPagesBankSplitterDistance()
        Dim split As SplitContainer = RuntimeQuestionPaperPagesBankSplitContainer
        If split Is Nothing OrElse split.IsDisposed OrElse QuestionPaperPagesBankSplitterInitialized Then Return

        Dim availableHeight As Integer = split.ClientSize.Height - split.SplitterWidth
        If availableHeight <= 0 Then Return

        Dim maxUpperHeight As Integer = availableHeight - split.Panel2MinSize
        If maxUpperHeight < split.Panel1MinSize Then Return

        Dim targetUpperHeight As Integer = Math.Max(split.Panel1MinSize, availableHeight \ 2)
        split.SplitterDistance = Math.Min(maxUpperHeight, targetUpperHeight)
        QuestionPaperPagesBankSplitterInitialized = True
    End Sub


    ''' <summary>
    ''' The rearrangement runs only on the first entry, guarded by
    ''' QuestionPaperPagesBankSplitLayoutActive. Repeat calls just re-show the split, retry the
    ''' splitter initialisation and lay out again.
    ''' </summary>
    Private Function EnterQuestionPaperPagesBankSplitLayout() As Boolean
        Dim split As SplitContainer = EnsureQuestionPaperPagesBankSplitContainer()
        If split Is Nothing Then Return False

        If Not QuestionPaperPagesBankSplitLayoutActive Then
            TableLayoutPanel13.SuspendLayout()
            Try
                ' Row 0 takes the full height and row 1 none, so the split placed in cell (0, 0)
                ' fills the table.
                If TableLayoutPanel13.RowStyles.Count >= 2 Then
                    TableLayoutPanel13.RowStyles(0).Height = 100.0F
                    TableLayoutPanel13.RowStyles(1).Height = 0.0F
                End If

                ' Both inspector controls and the split are detached from their current parents
                ' before being re-added. This way each one ends up in exactly one container.
                If PanelRightInspectorHost.Parent IsNot Nothing Then PanelRightInspectorHost.Parent.Controls.Remove(PanelRightInspectorHost)
                If Panel1.Parent IsNot Nothing Then Panel1.Parent.Controls.Remove(Panel1)
                If split.Parent IsNot Nothing AndAlso split.Parent IsNot TableLayoutPanel13 Then split.Parent.Controls.Remove(split)

                If Not TableLayoutPanel13.Controls.Contains(split) Then
                    TableLayoutPanel13.Controls.Add(split, 0, 0)
                End If

                ' PanelRightInspectorHost goes to the upper pane and Panel1 to the lower pane;
                ' both fill their pane.
                If PanelRightInspectorHost.Parent IsNot split.Panel1 Then split.Panel1.Controls.Add(PanelRightInspectorHost)
                If Panel1.Parent IsNot split.Panel2 Then split.Panel2.Controls.Add(Panel1)

                PanelRightInspectorHost.Dock = DockStyle.Fill
                Panel1.Dock = DockStyle.Fill
                PanelRightInspectorHost.Visible = True
                Panel1.Visible = True
                split.Visible = True

                QuestionPaperPagesBankSplitLayoutActive = True
            Finally
                ' In Finally, so layout is resumed even if reparenting throws. The active flag is
                ' then left False, and the next call tries again.
                TableLayoutPanel13.ResumeLayout(True)
            End Try
        End If

        split.Visible = True
        InitializeQuestionPaperPagesBankSplitterDistance()
        split.PerformLayout()
        TableLayoutPanel13.PerformLayout()
        Return True
    End Function


    ''' <summary>
    ''' Reverses the split layout: the two controls go back into rows 0 and 1 and the split is
    ''' removed from the table. Panel1 is hidden. The row heights are left as they are;
    ''' ApplyAnswerSheetRightInspectorLayout sets them. Does nothing unless the split layout is
    ''' active.
    ''' </summary>
    Private Sub ExitQuestionPaperPagesBankSplitLayout()
        Dim split As SplitContainer = RuntimeQuestionPaperPagesBankSplitContainer
        If split Is Nothing OrElse split.IsDisposed OrElse Not QuestionPaperPagesBankSplitLayoutActive Then Return

        TableLayoutPanel13.SuspendLayout()
        Try
            If PanelRightInspectorHost.Parent Is split.Panel1 Then split.Panel1.Controls.Remove(PanelRightInspectorHost)
            If Panel1.Parent Is split.Panel2 Then split.Panel2.Controls.Remove(Panel1)
            If split.Parent Is TableLayoutPanel13 Then TableLayoutPanel13.Controls.Remove(split)

            TableLayoutPanel13.Controls.Add(PanelRightInspectorHost, 0, 0)
            TableLayoutPanel13.Controls.Add(Panel1, 0, 1)

            PanelRightInspectorHost.Dock = DockStyle.Fill
            Panel1.Dock = DockStyle.Fill
            PanelRightInspectorHost.Visible = True
            Panel1.Visible = False

            QuestionPaperPagesBankSplitLayoutActive = False
        Finally
            TableLayoutPanel13.ResumeLayout(True)
        End Try
    End Sub


    ''' <summary>
    ''' Brings back answer-sheet mode. It leaves the split layout, gives row 0 the full height,
    ''' hides Panel1 and re-shows the inspector split that question-paper mounting hid. The layers
    ''' inspector is normalized only if it was installed.
    ''' </summary>
    Private Sub ApplyAnswerSheetRightInspectorLayout()
        If TableLayoutPanel13 Is Nothing OrElse TableLayoutPanel13.IsDisposed Then Return

        If QuestionPaperPagesBankSplitLayoutActive Then
            ExitQuestionPaperPagesBankSplitLayout()
        End If

        If TableLayoutPanel13.RowStyles.Count >= 2 Then
            TableLayoutPanel13.RowStyles(0).Height = 100.0F
            TableLayoutPanel13.RowStyles(1).Height = 0.0F
        End If

        PanelRightInspectorHost.Visible = True
        Panel1.Visible = False

        If RuntimeQuestionPaperRightSplitContainer IsNot Nothing AndAlso Not RuntimeQuestionPaperRightSplitContainer.IsDisposed Then
            RuntimeQuestionPaperRightSplitContainer.Visible = True
        End If

        TableLayoutPanel13.PerformLayout()

        If OMRLIST_SplitContainerRight IsNot Nothing AndAlso Not OMRLIST_SplitContainerRight.IsDisposed Then
            OMRLIST_NormalizeRightInspectorLayout()
        End If
    End Sub


    Private OMRREP_ButtonHandlerInstalled As Boolean
    Private OMRREP_ReportsForm As FormReports

    ''' <summary>
    ''' Runs on form load; any Load handler in the class may also be subscribed through Handles.
    ''' </summary>
    Private Sub OMRREP_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        OMRREP_InstallButtonHandler()
    End Sub

    ''' <summary>
    ''' Idempotent once it succeeds. If no control named ButtonReports exists, the flag stays False
    ''' and a later call can retry. RemoveHandler before AddHandler ensures the click is subscribed
    ''' only once.
    ''' </summary>
    Private Sub OMRREP_InstallButtonHandler()
        If OMRREP_ButtonHandlerInstalled Then Return

        Dim reportsButton As Control = OMRREP_FindControlRecursive(Me, "ButtonReports")
        If reportsButton Is Nothing Then
            Return
        End If

        RemoveHandler reportsButton.Click, AddressOf OMRREP_ButtonReports_Click
        AddHandler reportsButton.Click, AddressOf OMRREP_ButtonReports_Click
        OMRREP_ButtonHandlerInstalled = True
    End Sub

    ''' <summary>
    ''' The license check comes first; a blocked operation shows a notice and opens nothing.
    ''' Otherwise it reuses the tracked window, or any open FormReports, before creating a new one,
    ''' so repeated clicks activate the same window.
    ''' </summary>
    Private Sub OMRREP_ButtonReports_Click(sender As Object, e As EventArgs)
        If OMRLicenseOperationMonitor.TryBlockOperation(OMRLicenseReadOnlyPolicy.OperationKind.ViewExistingReports, "Reports.OpenFromDesigner") Then
            OMRLicenseOperationMonitor.ShowBlockNotice(Me)
            Return
        End If

        ' Drops a reference to a form that has been or is being disposed, so the search below can
        ' find or create a live one.
        If OMRREP_ReportsForm IsNot Nothing AndAlso (OMRREP_ReportsForm.IsDisposed OrElse OMRREP_ReportsForm.Disposing) Then
            OMRREP_ReportsForm = Nothing
        End If

        If OMRREP_ReportsForm Is Nothing Then
            For Each openForm As Form In Application.OpenForms
                Dim existingReports = TryCast(openForm, FormReports)
                If existingReports IsNot Nothing AndAlso Not existingReports.IsDisposed AndAlso Not existingReports.Disposing Then
                    OMRREP_ReportsForm = existingReports
                    Exit For
                End If
            Next

            If OMRREP_ReportsForm Is Nothing Then
                OMRREP_ReportsForm = New FormReports()
            End If
        End If

        ' Removing first keeps exactly one FormClosed subscription, even when the same form is
        ' reused across clicks.
        RemoveHandler OMRREP_ReportsForm.FormClosed, AddressOf OMRREP_ReportsWindowClosed
        AddHandler OMRREP_ReportsForm.FormClosed, AddressOf OMRREP_ReportsWindowClosed

        If OMRREP_ReportsForm.Visible Then
            OMRREP_ReportsForm.BringToFront()
            OMRREP_ReportsForm.Activate()
        Else
            ' Passing Me makes this form the owner, so the reports window stays above it and is
            ' closed with it below. A form that already has an owner is shown without changing it.
            If OMRREP_ReportsForm.Owner Is Nothing Then
                OMRREP_ReportsForm.Show(Me)
            Else
                OMRREP_ReportsForm.Show()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the reference only when the closing form is the one being tracked. A different
    ''' FormReports instance closing leaves it intact.
    ''' </summary>
    Private Sub OMRREP_ReportsWindowClosed(sender As Object, e As FormClosedEventArgs)
        If Object.ReferenceEquals(OMRREP_ReportsForm, sender) Then
            OMRREP_ReportsForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Closes and disposes the reports window only if this form owns it. An unowned window found
    ''' through Application.OpenForms stays open, and only the reference is dropped.
    ''' </summary>
    Private Sub OMRREP_Form_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Dim reportsForm = OMRREP_ReportsForm
        If reportsForm IsNot Nothing AndAlso Not reportsForm.IsDisposed AndAlso Object.ReferenceEquals(reportsForm.Owner, Me) Then
            reportsForm.Close()
            reportsForm.Dispose()
        End If
        OMRREP_ReportsForm = Nothing
    End Sub

    ''' <summary>
    ''' Controls.Find with searchAllChildren True searches every descendant by Name. The first match
    ''' is returned when several controls share the name.
    ''' </summary>
    Private Shared Function OMRREP_FindControlRecursive(root As Control, controlName As String) As Control
        If root Is Nothing Then
            Return Nothing
        End If

        Dim foundControls() As Control = root.Controls.Find(controlName, True)
        If foundControls IsNot Nothing AndAlso foundControls.Length > 0 Then
            Return foundControls(0)
        End If

        Return Nothing
    End Function

    Private Sub OMRLIST_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        OMRLIST_InstallRightInspector()
    End Sub

    ''' <summary>
    ''' Ends any in-progress numeric drag and layer-name edit before the cursor, property-grid
    ''' hooks, menus and icons are released.
    ''' </summary>
    Private Sub OMRLIST_Form_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OMRLIST_EndNumericDrag(False)
        OMRLIST_EndLayerNameEdit(False)

        If OMRLIST_NumericDragCursor IsNot Nothing Then
            OMRLIST_NumericDragCursor.Dispose()
            OMRLIST_NumericDragCursor = Nothing
        End If

        OMRLIST_DetachPropertyGridAlternatingRows()
        OMRLIST_DisposeObjectContextMenu()
        OMRLIST_DisposeBulkTypeMenus()
        OMRLIST_DisposeLayerIcons()
    End Sub

    ''' <summary>
    ''' Builds the layers/properties inspector once. It returns silently when already installed or
    ''' when PanelRight is missing, but throws when PanelRightInspectorHost is missing. Icons and
    ''' the drag cursor are loaded before the sections are created.
    ''' </summary>
    Private Sub OMRLIST_InstallRightInspector()
        If OMRLIST_InspectorInstalled OrElse PanelRight Is Nothing Then Return

        If PanelRightInspectorHost Is Nothing Then
            Throw New InvalidOperationException("PanelRightInspectorHost was not found. Rename the new Panel1 control to PanelRightInspectorHost.")
        End If

        OMRLIST_HideOldRightInspectorControls()
        OMRLIST_LoadLayerIcons()
        OMRLIST_LoadNumericDragCursor()

        PanelRightInspectorHost.Padding = New Padding(8)
        OMRLIST_NormalizeRightInspectorLayout()

        ' Pane minimums of 0 make the initial SplitterDistance of 0 valid before the split has
        ' been sized. The real distance is applied after it is added to the host.
        OMRLIST_SplitContainerRight = New SplitContainer() With {
            .Name = "SplitContainerRightListView",
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterWidth = 7,
            .FixedPanel = FixedPanel.None,
            .IsSplitterFixed = False,
            .BackColor = OMRLIST_ColorSplitter,
            .Cursor = Cursors.HSplit,
            .Panel1MinSize = 0,
            .Panel2MinSize = 0,
            .SplitterDistance = 0
        }

        OMRLIST_CreateLayersSection()
        OMRLIST_CreatePropertiesSection()

        ' Layers go in the upper pane and properties in the lower pane.
        OMRLIST_SplitContainerRight.Panel1.Controls.Add(OMRLIST_PanelLayers)
        OMRLIST_SplitContainerRight.Panel2.Controls.Add(OMRLIST_PanelProperties)

        PanelRightInspectorHost.Controls.Add(OMRLIST_SplitContainerRight)
        ' Bringing the Fill-docked split to the front makes it dock last, so it takes only the
        ' space left after other docked children of the host.
        OMRLIST_SplitContainerRight.BringToFront()

        AddHandler OMRLIST_SplitContainerRight.SizeChanged, AddressOf OMRLIST_SplitContainerRight_SizeChanged
        AddHandler OMRLIST_SplitContainerRight.SplitterMoved, AddressOf OMRLIST_SplitContainerRight_SplitterMoved
        ' The same resize handler listens to PanelRight, the host and the split, so a size change
        ' at any of the three levels triggers it.
        AddHandler PanelRight.Resize, AddressOf OMRLIST_RightInspectorHost_Resize
        AddHandler PanelRightInspectorHost.Resize, AddressOf OMRLIST_RightInspectorHost_Resize
        AddHandler OMRLIST_SplitContainerRight.Resize, AddressOf OMRLIST_RightInspectorHost_Resize

        OMRLIST_ApplySafeSplitterDistance()
        OMRLIST_UpdateListColumnWidths()
        OMRLIST_NormalizeRightInspectorLayout()

        ' Queues a second normalization after the pending layout pass, when sizes are final. This
        ' is only possible once the form's handle exists.
        If IsHandleCreated AndAlso Not IsDisposed Then
            BeginInvoke(New MethodInvoker(AddressOf OMRLIST_NormalizeRightInspectorLayout))
        End If

        ' Designer events are subscribed only when the designer and its page surface exist;
        ' otherwise the inspector installs without selection tracking.
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
            AddHandler UserControlomrPageDesigner1.PageSurface.LayoutChanged, AddressOf OMRLIST_PageSurface_LayoutChanged
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerObjectSelected, AddressOf OMRLIST_RuntimeDesignerObjectSelected
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerMultiSelectionChanged, AddressOf OMRLIST_RuntimeDesignerMultiSelectionChanged
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerObjectContextMenuRequested, AddressOf OMRLIST_RuntimeDesignerObjectContextMenuRequested
            AddHandler UserControlomrPageDesigner1.RuntimeDesignerSelectionCleared, AddressOf OMRLIST_RuntimeDesignerSelectionCleared
        End If

        ' The installed flag is set before the first layer refresh.
        OMRLIST_InspectorInstalled = True
        OMRLIST_RefreshLayers()
    End Sub

    ''' <summary>
    ''' Old inspector controls are searched by name only inside PanelRightInspectorHost. They are
    ''' hidden rather than removed, so they stay in the control tree, and names that are not found
    ''' are skipped.
    ''' </summary>
    Private Sub OMRLIST_HideOldRightInspectorControls()
        Dim oldControlNames() As String = {
            "FlowLayoutPanel1",
            "SplitContainerRight",
            "PanelLayersSection",
            "DataGridViewDesignerObjects",
            "PanelPropertiesSection"
        }

        For Each oldControlName In oldControlNames
            Dim oldControl As Control = OMRLIST_FindControlRecursive(PanelRightInspectorHost, oldControlName)
            If oldControl IsNot Nothing Then
                oldControl.Visible = False
            End If
        Next
    End Sub

End Class
