' Part of a WinForms user control that edits a multi-page question paper shown in a WebView2
' control. Document-level setters for page background, text direction and alignment validate the
' value and skip no-op changes. They then write to DocumentModelValue, record an undo history step
' and push the change into the rendered page asynchronously. Viewport members such as zoom, grid,
' scrollbars and pan update local state and then re-apply it to the document. Page commands change
' the model, refresh the page list and status, record history and request a reload, which rebuilds
' the HTML once the web view is ready. A separate path uses BeginInvoke to find a named host panel
' on the parent form for the question bank.
Imports System.Diagnostics.CodeAnalysis
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    Private Const MaximumQuestionPaperUndoRedoHistorySteps As Integer = 100
    ''' <summary>
    ''' ZoomPercent clamps to these bounds, so a request of 500 becomes 400 and a request of 10
    ''' becomes 25.
    ''' </summary>
    Private Const MinimumViewportZoomPercent As Integer = 25
    Private Const MaximumViewportZoomPercent As Integer = 400
    ''' <summary>
    ''' ApplyTextToolboxButtonActiveVisual recolours these toolbox buttons to show whether each
    ''' option is currently in effect.
    ''' </summary>
    Private ReadOnly FloatingTextToolbox As Panel
    Private ReadOnly ToolboxDirectionRtlButton As Button
    Private ReadOnly ToolboxDirectionAutoButton As Button
    Private ReadOnly ToolboxDirectionLtrButton As Button
    Private ReadOnly ToolboxAlignLeftButton As Button
    Private ReadOnly ToolboxAlignCenterButton As Button
    Private ReadOnly ToolboxAlignRightButton As Button
    Private ReadOnly ToolboxAlignJustifyButton As Button
    Private ReadOnly ToolboxPageBackgroundButton As Button
    Private ReadOnly ToolboxPageBorderButton As Button
    Private ReadOnly FloatingTextToolTip As ToolTip
    Private ReadOnly DocumentDirectionRtlMenuItem As ToolStripMenuItem
    Private ReadOnly DocumentDirectionAutoMenuItem As ToolStripMenuItem
    Private ReadOnly DocumentDirectionLtrMenuItem As ToolStripMenuItem
    Private ReadOnly PanelPages As Panel
    Private ReadOnly ListBoxPages As ListBox
    ''' <summary>
    ''' Keeps at most one TryAttachQuestionBankPanelToNamedHost call queued at a time; it is cleared
    ''' when the callback runs or when queuing fails.
    ''' </summary>
    Private QuestionBankHostAttachScheduled As Boolean
    ''' <summary>
    ''' FindQuestionBankHostControl looks for this name case-insensitively anywhere under the parent
    ''' form.
    ''' </summary>
    Private Const QuestionBankHostControlName As String = "Panel1"
    ''' <summary>
    ''' While true, ListBoxPages_SelectedIndexChanged ignores selection changes, so updating the
    ''' list from code does not call SelectPage again.
    ''' </summary>
    Private IsRefreshingPageList As Boolean


    ''' <summary>
    ''' The checks are recomputed every time the menu opens, so they match the model even when the
    ''' direction was changed some other way.
    ''' </summary>
    Private Sub DocumentDirectionContextMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        UpdateDocumentDirectionMenuChecks()
    End Sub

    ''' <summary>
    ''' If the direction is already Rtl, the property setter returns early without refreshing, so
    ''' the checks are refreshed here as well.
    ''' </summary>
    Private Sub DocumentDirectionRtlMenuItem_Click(sender As Object, e As EventArgs)
        DocumentTextDirection = QuestionPaperTextDirection.Rtl
        UpdateDocumentDirectionMenuChecks()
    End Sub

    Private Sub DocumentDirectionAutoMenuItem_Click(sender As Object, e As EventArgs)
        DocumentTextDirection = QuestionPaperTextDirection.Auto
        UpdateDocumentDirectionMenuChecks()
    End Sub

    Private Sub DocumentDirectionLtrMenuItem_Click(sender As Object, e As EventArgs)
        DocumentTextDirection = QuestionPaperTextDirection.Ltr
        UpdateDocumentDirectionMenuChecks()
    End Sub

    ''' <summary>
    ''' Each check is compared against the model on its own, so exactly one item is checked whenever
    ''' DefaultTextDirection holds one of the three values.
    ''' </summary>
    Private Sub UpdateDocumentDirectionMenuChecks()
        If DocumentDirectionRtlMenuItem Is Nothing OrElse
           DocumentDirectionAutoMenuItem Is Nothing OrElse
           DocumentDirectionLtrMenuItem Is Nothing Then
            Exit Sub
        End If

        DocumentDirectionRtlMenuItem.Checked =
            DocumentModelValue.DefaultTextDirection = QuestionPaperTextDirection.Rtl
        DocumentDirectionAutoMenuItem.Checked =
            DocumentModelValue.DefaultTextDirection = QuestionPaperTextDirection.Auto
        DocumentDirectionLtrMenuItem.Checked =
            DocumentModelValue.DefaultTextDirection = QuestionPaperTextDirection.Ltr
    End Sub

    ''' <summary>
    ''' The tooltip is the localized label with the current colour appended in CSS form; nothing
    ''' happens once the button is disposed.
    ''' </summary>
    Private Sub UpdatePageBackgroundButtonToolTip()
        If ToolboxPageBackgroundButton Is Nothing OrElse ToolboxPageBackgroundButton.IsDisposed Then
            Exit Sub
        End If

        Dim currentColorText As String = PageBorderColorToCss(DocumentModelValue.PageBackgroundColor)
        FloatingTextToolTip.SetToolTip(
            ToolboxPageBackgroundButton,
            OMRLanguageBridge.T("ToolTips.ButtonQuestionPaperPageBackground", "Page Background Color - applies to all pages") & " (" & currentColorText & ")")
    End Sub

    ''' <summary>
    ''' Highlights one button in the direction group and one in the alignment group. The background
    ''' button is lit when the page colour is not white, the border button when borders are visible,
    ''' and the text-frame button while frame drawing mode is on.
    ''' </summary>
    Private Sub UpdateFloatingTextToolboxVisualState(direction As QuestionPaperTextDirection, alignment As QuestionPaperTextAlignment)
        ApplyTextToolboxButtonActiveVisual(ToolboxDirectionRtlButton, direction = QuestionPaperTextDirection.Rtl)
        ApplyTextToolboxButtonActiveVisual(ToolboxDirectionAutoButton, direction = QuestionPaperTextDirection.Auto)
        ApplyTextToolboxButtonActiveVisual(ToolboxDirectionLtrButton, direction = QuestionPaperTextDirection.Ltr)
        ApplyTextToolboxButtonActiveVisual(ToolboxAlignLeftButton, alignment = QuestionPaperTextAlignment.Left)
        ApplyTextToolboxButtonActiveVisual(ToolboxAlignCenterButton, alignment = QuestionPaperTextAlignment.Center)
        ApplyTextToolboxButtonActiveVisual(ToolboxAlignRightButton, alignment = QuestionPaperTextAlignment.Right)
        ApplyTextToolboxButtonActiveVisual(ToolboxAlignJustifyButton, alignment = QuestionPaperTextAlignment.Justify)
        ' The comparison uses ToArgb because Color equality also compares named-colour state, so a
        ' named White and an ARGB white would otherwise differ.
        ApplyTextToolboxButtonActiveVisual(ToolboxPageBackgroundButton, DocumentModelValue.PageBackgroundColor.ToArgb() <> Color.White.ToArgb())
        UpdatePageBackgroundButtonToolTip()
        ApplyTextToolboxButtonActiveVisual(ToolboxPageBorderButton, DocumentModelValue.PageBorderSettings.IsVisible)
        ApplyTextToolboxButtonActiveVisual(ToolboxTextFrameButton, TextFrameDrawModeActiveValue)
    End Sub

    ''' <summary>
    ''' Active buttons get a blue fill and border, inactive ones a dark grey fill and border; a
    ''' missing or disposed button is skipped.
    ''' </summary>
    Private Shared Sub ApplyTextToolboxButtonActiveVisual(button As Button, isActive As Boolean)
        If button Is Nothing OrElse button.IsDisposed Then
            Exit Sub
        End If

        If isActive Then
            button.BackColor = Color.FromArgb(26, 148, 194)
            button.FlatAppearance.BorderColor = Color.FromArgb(89, 211, 255)
        Else
            button.BackColor = Color.FromArgb(73, 76, 81)
            button.FlatAppearance.BorderColor = Color.FromArgb(105, 108, 112)
        End If
    End Sub

    Public Property DocumentPageBackgroundColor As Color
        Get
            Return DocumentModelValue.PageBackgroundColor
        End Get
        Set(value As Color)
            ' Alpha is forced to 255, so (128, 10, 20, 30) is stored as (255, 10, 20, 30). Setting
            ' a translucent version of the current colour is therefore treated as no change.
            Dim opaqueColor As Color = Color.FromArgb(255, value.R, value.G, value.B)
            ' Returning on an unchanged colour avoids adding an empty history step and a needless
            ' update to the web view.
            If DocumentModelValue.PageBackgroundColor.ToArgb() = opaqueColor.ToArgb() Then
                Return
            End If

            DocumentModelValue.PageBackgroundColor = opaqueColor
            RecordQuestionPaperHistory("Change page background", String.Empty, True)
            UpdatePageBackgroundButtonToolTip()
            ApplyTextToolboxButtonActiveVisual(ToolboxPageBackgroundButton, opaqueColor.ToArgb() <> Color.White.ToArgb())
            ApplyPageBackgroundColorToWebViewAsync()
        End Set
    End Property

    Public Property DocumentTextDirection As QuestionPaperTextDirection
        Get
            Return DocumentModelValue.DefaultTextDirection
        End Get
        Set(value As QuestionPaperTextDirection)
            ' IsDefined rejects integers cast to the enum that match none of its members.
            If Not [Enum].IsDefined(GetType(QuestionPaperTextDirection), value) Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If

            ' Returning here keeps repeated assignments from adding duplicate history steps or
            ' updating the web view again.
            If DocumentModelValue.DefaultTextDirection = value Then
                Return
            End If

            DocumentModelValue.DefaultTextDirection = value
            RecordQuestionPaperHistory("Change document text direction", "", False)
            UpdateDocumentDirectionMenuChecks()
            ApplyDocumentTextDefaultsToWebViewAsync()
        End Set
    End Property

    Public Property DocumentTextAlignment As QuestionPaperTextAlignment
        Get
            Return DocumentModelValue.DefaultTextAlignment
        End Get
        Set(value As QuestionPaperTextAlignment)
            If Not [Enum].IsDefined(GetType(QuestionPaperTextAlignment), value) Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If

            If DocumentModelValue.DefaultTextAlignment = value Then
                Return
            End If

            DocumentModelValue.DefaultTextAlignment = value
            RecordQuestionPaperHistory("Change document text alignment", "", False)
            ApplyDocumentTextDefaultsToWebViewAsync()
        End Set
    End Property

    ''' <summary>
    ''' Validates the value and hands the change to the web view for the paragraph at the caret;
    ''' this method records no history step itself.
    ''' </summary>
    Public Sub SetCurrentParagraphDirection(direction As QuestionPaperTextDirection)
        If Not [Enum].IsDefined(GetType(QuestionPaperTextDirection), direction) Then
            Throw New ArgumentOutOfRangeException(NameOf(direction))
        End If

        ApplyCurrentParagraphDirectionAsync(direction)
    End Sub

    Public Sub SetCurrentParagraphAlignment(alignment As QuestionPaperTextAlignment)
        If Not [Enum].IsDefined(GetType(QuestionPaperTextAlignment), alignment) Then
            Throw New ArgumentOutOfRangeException(NameOf(alignment))
        End If

        ApplyCurrentParagraphAlignmentAsync(alignment)
    End Sub

    Public Sub SetCurrentParagraphNumbering(numberingStyle As QuestionPaperNumberingStyle)
        If Not [Enum].IsDefined(GetType(QuestionPaperNumberingStyle), numberingStyle) Then
            Throw New ArgumentOutOfRangeException(NameOf(numberingStyle))
        End If

        ApplyCurrentParagraphNumberingAsync(numberingStyle)
    End Sub

    Public Property ZoomPercent As Integer
        Get
            Return ViewportZoomPercentValue
        End Get
        Set(value As Integer)
            ' Clamps first and then compares, so asking for 450 when the zoom is already 400 does
            ' nothing.
            Dim clamped As Integer = Math.Max(MinimumViewportZoomPercent, Math.Min(MaximumViewportZoomPercent, value))
            If ViewportZoomPercentValue = clamped Then
                Return
            End If

            ViewportZoomPercentValue = clamped
            ApplyCurrentZoom()
            ' Before the initial fit has run, the pending fit handles positioning, so only later
            ' zoom changes scroll the current page back into view.
            If HasAppliedInitialAnswerSheetViewportFit Then
                EnsureCurrentPageVisibleAsync(True)
            End If
        End Set
    End Property

    Public ReadOnly Property ViewportPageGridVisible As Boolean
        Get
            Return ViewportPageGridVisibleValue
        End Get
    End Property

    Public ReadOnly Property ViewportPageGridOpacityPercent As Integer
        Get
            Return ViewportPageGridOpacityPercentValue
        End Get
    End Property
    Public ReadOnly Property ViewportScrollbarsVisible As Boolean
        Get
            Return ViewportScrollbarsVisibleValue
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other viewport setters, this one has no equality check, so every call re-applies
    ''' the viewport state.
    ''' </summary>
    Public Sub SetViewportScenePanMode(enabled As Boolean)
        ViewportScenePanModeValue = enabled
        ApplyViewportStateToDocumentAsync()
    End Sub

    Public Sub PanViewportByMouseDelta(deltaX As Integer, deltaY As Integer)
        ' Any movement marks the position as user-adjusted, even before the web view is ready.
        ' Resize and visibility handlers then stop queuing the initial fit.
        If deltaX <> 0 OrElse deltaY <> 0 Then
            HasUserAdjustedViewportPosition = True
        End If
        If Not IsWebViewReadyValue Then
            Return
        End If

        PanViewportByMouseDeltaAsync(deltaX, deltaY)
    End Sub

    Public Sub SetViewportScrollbarsVisible(visible As Boolean)
        If ViewportScrollbarsVisibleValue = visible Then
            Return
        End If

        ViewportScrollbarsVisibleValue = visible
        ApplyViewportStateToDocumentAsync()
    End Sub

    Public Sub ToggleViewportPageGrid()
        SetViewportPageGridVisible(Not ViewportPageGridVisibleValue)
    End Sub

    Public Sub SetViewportPageGridVisible(visible As Boolean)
        If ViewportPageGridVisibleValue = visible Then
            Return
        End If

        ViewportPageGridVisibleValue = visible
        ApplyViewportStateToDocumentAsync()
    End Sub

    Public Sub SetViewportPageGridOpacityPercent(value As Integer)
        ' Clamps to 0–100, so -5 becomes 0 and 150 becomes 100.
        Dim clamped As Integer = Math.Max(0, Math.Min(100, value))
        If ViewportPageGridOpacityPercentValue = clamped Then
            Return
        End If

        ViewportPageGridOpacityPercentValue = clamped
        ApplyViewportStateToDocumentAsync()
    End Sub

    ''' <summary>
    ''' Clearing the user-adjusted flag lets resize and visibility events queue fits again. The
    ''' current page is scrolled into view only once the initial fit is done; before that, a fit is
    ''' queued.
    ''' </summary>
    Public Sub RecenterDocumentInViewport()
        HasUserAdjustedViewportPosition = False
        If Not HasAppliedInitialAnswerSheetViewportFit Then
            QueueInitialAnswerSheetViewportFit()
        Else
            EnsureCurrentPageVisibleAsync(True)
        End If
    End Sub

    Public Sub AddNewPage()
        DocumentModelValue.AddPage()
        ' Makes the last page current after AddPage, then refreshes the list, buttons and status
        ' before recording history and reloading with a scroll to that page.
        CurrentPageIndexValue = DocumentModelValue.Pages.Count - 1
        RefreshPageList()
        UpdatePageCommandStates()
        UpdatePageStatus()
        RecordQuestionPaperHistory("Add page", "", False)
        RequestDocumentReload(True)
    End Sub

    Public Sub DeleteCurrentPage()
        ' If RemovePageAt returns False, nothing changes and no history step is recorded.
        If DocumentModelValue.RemovePageAt(CurrentPageIndexValue) Then
            ' Pulls the index back when the last page was removed: with three pages and index 2,
            ' two pages remain and the index becomes 1.
            If CurrentPageIndexValue >= DocumentModelValue.Pages.Count Then
                CurrentPageIndexValue = DocumentModelValue.Pages.Count - 1
            End If

            RefreshPageList()
            UpdatePageCommandStates()
            UpdatePageStatus()
            RecordQuestionPaperHistory("Delete page", "", False)
            RequestDocumentReload(True)
        End If
    End Sub

    Public Sub SelectPage(pageIndex As Integer)
        ' Out-of-range indexes are ignored, which is why Previous on the first page (index -1) and
        ' Next on the last page do nothing.
        If pageIndex < 0 OrElse pageIndex >= DocumentModelValue.Pages.Count Then
            Return
        End If

        CurrentPageIndexValue = pageIndex
        RefreshPageSelection()
        UpdatePageCommandStates()
        UpdatePageStatus()
        ' Switching pages does not add a history step; the history navigation baseline is updated
        ' instead.
        UpdateQuestionPaperHistoryNavigationBaseline()
        SelectPageInDocumentAsync(pageIndex, True)
    End Sub


    ''' <summary>
    ''' Builds a 20×20 flat, text-free button with a grey hover and press look. The accessible name
    ''' doubles as its description, and TabStop is off so keyboard focus skips it.
    ''' </summary>
    Private Shared Function CreatePageCommandButton(controlName As String, accessibleName As String) As Button
        Dim commandButton As New Button() With {
            .Name = controlName,
            .Text = String.Empty,
            .AccessibleName = accessibleName,
            .AccessibleDescription = accessibleName,
            .Width = 20,
            .Height = 20,
            .Margin = New Padding(2, 1, 2, 1),
            .Padding = New Padding(0),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(245, 245, 245),
            .TabStop = False,
            .UseVisualStyleBackColor = False
        }
        commandButton.FlatAppearance.BorderSize = 1
        commandButton.FlatAppearance.BorderColor = Color.FromArgb(170, 170, 170)
        commandButton.FlatAppearance.MouseOverBackColor = Color.FromArgb(232, 232, 232)
        commandButton.FlatAppearance.MouseDownBackColor = Color.FromArgb(215, 215, 215)
        Return commandButton
    End Function

    Private Sub ButtonAddPage_Click(sender As Object, e As EventArgs)
        AddNewPage()
    End Sub

    Private Sub ButtonDeletePage_Click(sender As Object, e As EventArgs)
        DeleteCurrentPage()
    End Sub

    Private Sub ButtonPreviousPage_Click(sender As Object, e As EventArgs)
        SelectPage(CurrentPageIndexValue - 1)
    End Sub

    Private Sub ButtonNextPage_Click(sender As Object, e As EventArgs)
        SelectPage(CurrentPageIndexValue + 1)
    End Sub

    Private Sub ListBoxPages_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Skips selection changes made while the list is being rebuilt, and the -1 index reported
        ' when the selection is cleared.
        If IsRefreshingPageList OrElse ListBoxPages.SelectedIndex < 0 Then
            Return
        End If

        SelectPage(ListBoxPages.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Owner-drawn page list: even rows are white and odd rows light grey. The selected row is
    ''' purple with a darker one-pixel border.
    ''' </summary>
    Private Sub ListBoxPages_DrawItem(sender As Object, e As DrawItemEventArgs)
        If e.Index < 0 OrElse e.Index >= ListBoxPages.Items.Count Then
            Return
        End If

        Dim isSelected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim backgroundColor As Color
        Dim foregroundColor As Color

        If isSelected Then
            backgroundColor = Color.FromArgb(226, 139, 239)
            foregroundColor = Color.FromArgb(38, 47, 58)
        ElseIf e.Index Mod 2 = 0 Then
            backgroundColor = Color.White
            foregroundColor = Color.FromArgb(38, 47, 58)
        Else
            backgroundColor = Color.FromArgb(232, 232, 232)
            foregroundColor = Color.FromArgb(38, 47, 58)
        End If

        Using backgroundBrush As New SolidBrush(backgroundColor)
            e.Graphics.FillRectangle(backgroundBrush, e.Bounds)
        End Using

        Dim itemText As String = Convert.ToString(ListBoxPages.Items(e.Index), CultureInfo.InvariantCulture)
        ' Leaves 8 pixels of padding on each side; Math.Max keeps the width from going negative on
        ' very narrow items.
        Dim textBounds As New Rectangle(e.Bounds.Left + 8, e.Bounds.Top, Math.Max(0, e.Bounds.Width - 16), e.Bounds.Height)
        ' Text is right-aligned and cut off with an ellipsis; NoPrefix shows an ampersand
        ' literally instead of as a mnemonic.
        TextRenderer.DrawText(e.Graphics, itemText, ListBoxPages.Font, textBounds, foregroundColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Right Or TextFormatFlags.NoPrefix Or TextFormatFlags.EndEllipsis)

        If isSelected Then
            Using border As New Pen(Color.FromArgb(176, 79, 194), 1.0F)
                ' Width and height are reduced by one because DrawRectangle draws one pixel past
                ' the given size, which would put the border's right and bottom edges outside the
                ' item.
                e.Graphics.DrawRectangle(border, e.Bounds.Left, e.Bounds.Top, Math.Max(0, e.Bounds.Width - 1), Math.Max(0, e.Bounds.Height - 1))
            End Using
        End If
    End Sub

    Private Sub PanelWorkspace_Resize(sender As Object, e As EventArgs)
        ' Docking is not re-applied while the user is dragging the toolbox, so a resize does not
        ' snap it back mid-drag.
        If FloatingTextToolbox IsNot Nothing AndAlso Not FloatingTextToolbox.IsDisposed AndAlso Not ToolboxDragActive Then
            ApplyFloatingTextToolboxDockLayout()
        End If
        ' Until the first fit has run, and only if the user has not moved the view, each resize
        ' queues another fit attempt against the new size.
        If Not HasAppliedInitialAnswerSheetViewportFit AndAlso Not HasUserAdjustedViewportPosition Then
            QueueInitialAnswerSheetViewportFit()
        End If
        UpdateRulers()
    End Sub

    Private Sub UserControlQuestionPaperDesigner_VisibleChanged(sender As Object, e As EventArgs)
        ' The question bank attach and picker refresh run only when the control becomes visible;
        ' being hidden triggers neither.
        If Visible Then
            ScheduleQuestionBankPanelHostAttach()
            QueueTrueFalseBubblePickerRefresh()
        End If

        If Visible AndAlso
           Not HasAppliedInitialAnswerSheetViewportFit AndAlso
           Not HasUserAdjustedViewportPosition Then
            QueueInitialAnswerSheetViewportFit()
        End If
    End Sub

    Private Sub UserControlQuestionPaperDesigner_ParentChanged(sender As Object, e As EventArgs)
        ' A new parent may make the host panel reachable through FindForm, so the attach is tried
        ' again.
        ScheduleQuestionBankPanelHostAttach()
        If Visible Then
            QueueTrueFalseBubblePickerRefresh()
        End If
    End Sub

    ''' <summary>
    ''' When the pages panel sits directly in this control, it docks left at width 170. When moved
    ''' into another container, it fills that container and its size limits are reset. With no
    ''' parent, nothing changes.
    ''' </summary>
    Private Sub PanelPages_ParentChanged(sender As Object, e As EventArgs)
        If PanelPages Is Nothing Then
            Return
        End If

        If Object.ReferenceEquals(PanelPages.Parent, Me) Then
            PanelPages.Dock = DockStyle.Left
            PanelPages.Width = 170
            Return
        End If

        If PanelPages.Parent IsNot Nothing Then
            PanelPages.Dock = DockStyle.Fill
            PanelPages.AutoSize = False
            PanelPages.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            PanelPages.MinimumSize = New Size(0, 0)
            PanelPages.MaximumSize = Size.Empty
            PanelPages.Margin = New Padding(0)
        End If
    End Sub

    Private Sub ScheduleQuestionBankPanelHostAttach()
        ' BeginInvoke needs a window handle, so nothing is queued until one exists; the flag stops
        ' a second callback from being queued.
        If IsDisposed OrElse Not IsHandleCreated OrElse QuestionBankHostAttachScheduled Then
            Return
        End If

        QuestionBankHostAttachScheduled = True
        ' Queuing defers the search until the current event finishes. If BeginInvoke throws, the
        ' flag is reset so a later event can try again.
        Try
            BeginInvoke(New MethodInvoker(AddressOf TryAttachQuestionBankPanelToNamedHost))
        Catch
            QuestionBankHostAttachScheduled = False
        End Try
    End Sub

    Private Sub TryAttachQuestionBankPanelToNamedHost()
        ' The flag is cleared first so that any later event can schedule a new attempt even if
        ' this one finds no host.
        QuestionBankHostAttachScheduled = False
        ' Once a host has been attached, further attempts return immediately.
        If IsDisposed OrElse QuestionBankPanelHostValue IsNot Nothing Then
            Return
        End If

        Dim parentForm As Form = FindForm()
        If parentForm Is Nothing Then
            Return
        End If

        Dim questionBankHost As Control = FindQuestionBankHostControl(parentForm)
        If questionBankHost Is Nothing Then
            Return
        End If

        AttachQuestionBankPanelToHost(questionBankHost)
    End Sub

    ''' <summary>
    ''' Depth-first search in Controls order, returning the first match. A control with the right
    ''' name is skipped if any ancestor is named PanelRightInspectorHost.
    ''' </summary>
    Private Shared Function FindQuestionBankHostControl(root As Control) As Control
        If root Is Nothing Then
            Return Nothing
        End If

        If String.Equals(root.Name, QuestionBankHostControlName, StringComparison.OrdinalIgnoreCase) AndAlso
           Not IsInsideControlNamed(root, "PanelRightInspectorHost") Then
            Return root
        End If

        For Each childControl As Control In root.Controls
            Dim match As Control = FindQuestionBankHostControl(childControl)
            If match IsNot Nothing Then
                Return match
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the parent chain only, so the control's own name is never compared.
    ''' </summary>
    Private Shared Function IsInsideControlNamed(control As Control, ancestorName As String) As Boolean
        Dim current As Control = control.Parent
        Do While current IsNot Nothing
            If String.Equals(current.Name, ancestorName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
            current = current.Parent
        Loop
        Return False
    End Function

    Private Sub StartWebViewInitialization()
        ' The initialization task is created once; later calls leave the existing task in place.
        If WebViewInitializationTask Is Nothing Then
            WebViewInitializationTask = InitializeWebViewAsync()
        End If
    End Sub

    ''' <summary>
    ''' Replaces everything in the workspace with a centred red label. The localized format has a
    ''' default English fallback and receives the exception message as its only argument.
    ''' </summary>
    Private Sub ShowWebViewInitializationError(exceptionValue As Exception)
        Dim label As New Label() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .ForeColor = Color.DarkRed,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Text = String.Format(
                CultureInfo.InvariantCulture,
                OMRLanguageBridge.T("QuestionPaper.WebView2InitializationError", "WebView2 initialization failed." & Environment.NewLine & Environment.NewLine & "{0}"),
                exceptionValue.Message)
        }

        PanelWorkspace.Controls.Clear()
        PanelWorkspace.Controls.Add(label)
    End Sub

    Private Sub RequestDocumentReload(scrollToCurrentPage As Boolean)
        ' The flag is set even when the web view is not ready, so the reload is still marked as
        ' pending. When the web view is ready, LoadCurrentDocument clears the flag and runs at
        ' once.
        PendingDocumentReload = True
        If IsWebViewReadyValue Then
            LoadCurrentDocument()
            If scrollToCurrentPage Then
                ' Scrolling to the current page is done by queuing a viewport fit after navigation
                ' starts.
                QueueInitialAnswerSheetViewportFit()
            End If
        End If
    End Sub

    Private Sub LoadCurrentDocument()
        If Not IsWebViewReadyValue OrElse WebViewDocument Is Nothing OrElse WebViewDocument.IsDisposed Then
            Exit Sub
        End If

        ' The pending flag is cleared only after the readiness checks pass, so a skipped load
        ' stays pending.
        PendingDocumentReload = False
        ' The native inspectors are hidden before navigation because NavigateToString replaces the
        ' whole page they were editing.
        HideNativeTextFrameInspector()
        HideNativeLineInspector()
        HideNativeTextFormatInspector()
        WebViewDocument.NavigateToString(BuildHtmlDocument())
    End Sub

End Class
