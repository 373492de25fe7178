' Builds the OMR designer window at runtime and keeps its undo and redo buttons showing a separate
' limit icon whenever the active designer has nothing left to undo or redo. The constructor does
' nothing beyond InitializeComponent when the form is hosted by the Visual Studio designer;
' otherwise it runs a fixed sequence that loads the language, resolves side-panel controls by
' name, installs commands, storage, cursors, resize handles and the toolbox, and then hooks Resize
' and Shown. Controls are found by a recursive, case-insensitive name search with fallback names,
' and the results are kept in Runtime fields that later methods read. FormClosed detaches the icon
' handlers, puts the normal images back on the buttons and disposes the limit images.
Imports System.ComponentModel

Partial Public Class FormOMRDesigner
    Inherits Form

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Runtime setup is skipped at design time so the designer surface can render the form
        ' without loading languages, settings, cursors or images.
        If Not IsRunningInsideVisualStudioDesigner() Then
            ' The saved language is loaded before commands are installed because steps such as
            ' ConfigureUndoRedoCommands read translated tooltip text through OMRLanguageBridge.T.
            OMRLanguageBridge.LoadSavedLanguage()

            ' This fills RuntimePanelLeftToolboxHost and the two resize-handle labels before the
            ' later steps in this sequence run.
            ResolveSideWorkspaceDesignerControls()
            ConfigureWorkspaceTabClipping()

            InstallQuestionPaperDesigner()
            ' This is required to keep the code working smoothly if the previously placed code in the form OMR designer is removed, moved, or disabled.
            InstallNewTemplateCommand()
            InstallOpenTemplateCommand()
            ' Returns early without menus, tooltips or handlers if either history button cannot be
            ' found.
            ConfigureUndoRedoCommands()
            ConfigureDesignerEditCommands()
            ConfigureMultiModelGradingSessionCommand()
            ' Add any initialization after the InitializeComponent() call.
            InitializeSettingsStorage()
            LoadVerticalResizeCursor()
            LoadHorizontalResizeCursor()
            LoadWorkspaceFullscreenImages()
            ConfigureTopWorkspaceResizeHandle()
            ConfigureSideWorkspaceResizeHandles()
            CreateFloatingWorkspaceImageButton()
            InstallOMRLeftToolbox()
            AttachOMRLeftToolboxToHost()
            AddHandler Me.Resize, AddressOf FormOMRDesigner_Resize
            AddHandler Me.Shown, AddressOf FormOMRDesigner_Shown
        End If

    End Sub

    ''' <summary>
    ''' Three checks run in order: the license usage mode, the site's DesignMode flag, then the host
    ''' process name. Any exception from reading the process name is swallowed, and the method
    ''' returns False.
    ''' </summary>
    Private Function IsRunningInsideVisualStudioDesigner() As Boolean
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            Return True
        End If

        If Me.Site IsNot Nothing AndAlso Me.Site.DesignMode Then
            Return True
        End If

        Try
            ' The process-name test catches designer hosts where neither of the earlier checks
            ' reports design time.
            Dim processName As String = Process.GetCurrentProcess().ProcessName
            If String.Equals(processName, "devenv", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(processName, "DesignToolsServer", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Language is reloaded and applied to the whole form, then the two buttons' text is cleared so
    ''' they show no caption, and the tooltips and page-inheritance command state are refreshed for
    ''' the new language.
    ''' </summary>
    Private Sub ApplyMainWindowLanguage()
        OMRLanguageBridge.LoadSavedLanguage()
        OMRLanguageBridge.ApplyLanguage(Me)

        ButtonProgramPreferences.Text = String.Empty
        ButtonReports.Text = String.Empty

        ApplyLocalizedToolTips()
        UpdatePageInheritanceCommandState()

    End Sub

    Private Sub UndoRedoLimitIcons_HistoryChanged(sender As Object, e As EventArgs)
        UpdateUndoRedoLimitIcons()
    End Sub

    Private Sub UndoRedoLimitIcons_WorkspaceChanged(sender As Object, e As EventArgs)
        UpdateUndoRedoLimitIcons()
    End Sub

    ''' <summary>
    ''' A button shows its limit icon when its action is unavailable. For example, a freshly reset
    ''' history has CanUndo False, so ApplyUndoEndpointImage receives True. If no designer is found
    ''' for the active context, both buttons get the limit icon.
    ''' </summary>
    Private Sub UpdateUndoRedoLimitIcons()
        If RuntimeButtonUndo Is Nothing OrElse RuntimeButtonRedo Is Nothing Then Exit Sub

        Dim undoEndpointImage As Boolean
        Dim redoEndpointImage As Boolean

        If IsQuestionPaperUndoRedoContextActive() Then
            Dim designer As UserControlQuestionPaperDesigner = GetUndoRedoQuestionPaperDesigner()
            undoEndpointImage = (designer IsNot Nothing AndAlso designer.CanUndo)
            redoEndpointImage = (designer IsNot Nothing AndAlso designer.CanRedo)
        Else
            Dim designer As UserControlOMRPageDesigner = GetUndoRedoPageDesigner()
            undoEndpointImage = (designer IsNot Nothing AndAlso designer.CanUndo)
            redoEndpointImage = (designer IsNot Nothing AndAlso designer.CanRedo)
        End If

        ApplyUndoEndpointImage(Not undoEndpointImage)
        ApplyRedoEndpointImage(Not redoEndpointImage)
    End Sub

    Private Sub ApplyUndoEndpointImage(showEndpointImage As Boolean)
        If RuntimeButtonUndo Is Nothing Then Exit Sub

        ' When the limit image was never loaded, or has already been disposed and cleared, the
        ' normal image is used instead.
        Dim selectedImage As Image =
            If(showEndpointImage AndAlso _undoLimitImage IsNot Nothing, _undoLimitImage, _undoNormalImage)

        ' Depending on the flag, the icon is stored either as BackgroundImage or as Image. The
        ' reference check skips the assignment when that exact image object is already set.
        If _undoUsesBackgroundImage Then
            If Not ReferenceEquals(RuntimeButtonUndo.BackgroundImage, selectedImage) Then
                RuntimeButtonUndo.BackgroundImage = selectedImage
            End If
        Else
            If Not ReferenceEquals(RuntimeButtonUndo.Image, selectedImage) Then
                RuntimeButtonUndo.Image = selectedImage
            End If
        End If

        RuntimeButtonUndo.Invalidate()
    End Sub

    Private Sub ApplyRedoEndpointImage(showEndpointImage As Boolean)
        If RuntimeButtonRedo Is Nothing Then Exit Sub

        Dim selectedImage As Image =
            If(showEndpointImage AndAlso _redoLimitImage IsNot Nothing, _redoLimitImage, _redoNormalImage)

        If _redoUsesBackgroundImage Then
            If Not ReferenceEquals(RuntimeButtonRedo.BackgroundImage, selectedImage) Then
                RuntimeButtonRedo.BackgroundImage = selectedImage
            End If
        Else
            If Not ReferenceEquals(RuntimeButtonRedo.Image, selectedImage) Then
                RuntimeButtonRedo.Image = selectedImage
            End If
        End If

        RuntimeButtonRedo.Invalidate()
    End Sub

    ''' <summary>
    ''' Handlers are removed only when the icon feature marked itself installed. Each button gets
    ''' its normal image back before the limit images are disposed, so no live button is left
    ''' pointing at a disposed image.
    ''' </summary>
    Private Sub FormOMRDesigner_UndoRedoLimitIcons_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Dim pageDesigner As UserControlOMRPageDesigner = GetUndoRedoPageDesigner()

        If _undoRedoLimitIconsInstalled AndAlso pageDesigner IsNot Nothing Then
            RemoveHandler pageDesigner.UndoRedoHistoryChanged, AddressOf UndoRedoLimitIcons_HistoryChanged
        End If

        Dim questionPaperDesigner As UserControlQuestionPaperDesigner = GetUndoRedoQuestionPaperDesigner()

        If _undoRedoLimitIconsInstalled AndAlso questionPaperDesigner IsNot Nothing Then
            RemoveHandler questionPaperDesigner.UndoRedoHistoryChanged, AddressOf UndoRedoLimitIcons_HistoryChanged
        End If

        If _undoRedoLimitIconsInstalled AndAlso TabControlWorkspacePages IsNot Nothing Then
            RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf UndoRedoLimitIcons_WorkspaceChanged
        End If

        If RuntimeButtonUndo IsNot Nothing AndAlso Not RuntimeButtonUndo.IsDisposed Then
            If _undoUsesBackgroundImage Then
                RuntimeButtonUndo.BackgroundImage = _undoNormalImage
            Else
                RuntimeButtonUndo.Image = _undoNormalImage
            End If
        End If

        If RuntimeButtonRedo IsNot Nothing AndAlso Not RuntimeButtonRedo.IsDisposed Then
            If _redoUsesBackgroundImage Then
                RuntimeButtonRedo.BackgroundImage = _redoNormalImage
            Else
                RuntimeButtonRedo.Image = _redoNormalImage
            End If
        End If

        If _undoLimitImage IsNot Nothing Then
            _undoLimitImage.Dispose()
            _undoLimitImage = Nothing
        End If

        If _redoLimitImage IsNot Nothing Then
            _redoLimitImage.Dispose()
            _redoLimitImage = Nothing
        End If

        ' The normal images are only dereferenced here, not disposed.
        _undoNormalImage = Nothing
        _redoNormalImage = Nothing
        _undoRedoLimitIconsInstalled = False
    End Sub

    ''' <summary>
    ''' Each target is found under its descriptive name first and then under a generic fallback
    ''' name. The toolbox host is searched only inside PanelLeft; the handles are searched across
    ''' the whole form.
    ''' </summary>
    Private Sub ResolveSideWorkspaceDesignerControls()
        RuntimePanelLeftToolboxHost = TryCast(FindControlByNameRecursive(PanelLeft, "PanelLeftToolboxHost"), Panel)
        If RuntimePanelLeftToolboxHost Is Nothing Then
            RuntimePanelLeftToolboxHost = TryCast(FindControlByNameRecursive(PanelLeft, "Panel1"), Panel)
        End If

        RuntimeLeftWorkspaceResizeHandle = TryCast(FindControlByNameRecursive(Me, "LabelLeftWorkspaceResizeHandle"), Label)
        RuntimeRightWorkspaceResizeHandle = TryCast(FindControlByNameRecursive(Me, "LabelRightWorkspaceResizeHandle"), Label)

        If RuntimeLeftWorkspaceResizeHandle Is Nothing Then
            RuntimeLeftWorkspaceResizeHandle = TryCast(FindControlByNameRecursive(Me, "Label1"), Label)
        End If

        If RuntimeRightWorkspaceResizeHandle Is Nothing Then
            RuntimeRightWorkspaceResizeHandle = TryCast(FindControlByNameRecursive(Me, "Label2"), Label)
        End If

        ' If both lookups land on the same label, the right handle is cleared so one label is
        ' never treated as both handles.
        If RuntimeRightWorkspaceResizeHandle Is RuntimeLeftWorkspaceResizeHandle Then
            RuntimeRightWorkspaceResizeHandle = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Depth-first and case-insensitive, returning the first match in Controls order. A null root
    ''' or a blank name returns Nothing, and the root itself matches first, so searching for
    ''' "panelleft" from PanelLeft returns PanelLeft.
    ''' </summary>
    Private Function FindControlByNameRecursive(rootControl As Control,requestedName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then
            Return Nothing
        End If

        If String.Equals(
            rootControl.Name,
            requestedName,
            StringComparison.OrdinalIgnoreCase) Then

            Return rootControl
        End If

        For Each childControl As Control In rootControl.Controls
            If String.Equals(
                childControl.Name,
                requestedName,
                StringComparison.OrdinalIgnoreCase) Then

                Return childControl
            End If

            Dim foundControl As Control =
                FindControlByNameRecursive(
                    childControl,
                    requestedName)

            If foundControl IsNot Nothing Then
                Return foundControl
            End If
        Next

        Return Nothing
    End Function

    Private Sub ConfigureUndoRedoCommands()
        ' Each button is resolved from a display label plus an ordered list of candidate control
        ' names.
        RuntimeButtonUndo = ResolveHistoryCommandButton(
        "Undo",    New String() {"ButtonUndo", "ButtonDesignerUndo", "ButtonHistoryUndo", "BtnUndo"})

        RuntimeButtonRedo = ResolveHistoryCommandButton(
            "Redo",
            New String() {"ButtonRedo", "ButtonDesignerRedo", "ButtonHistoryRedo", "BtnRedo"})

        If RuntimeButtonUndo Is Nothing OrElse RuntimeButtonRedo Is Nothing Then
            Return
        End If

        ' Both history menus are built without check or image margins, so they list plain text
        ' entries only.
        RuntimeUndoHistoryMenu = New ContextMenuStrip() With {.Name = "ContextMenuUndoHistory"}
        RuntimeUndoHistoryMenu.ShowCheckMargin = False
        RuntimeUndoHistoryMenu.ShowImageMargin = False
        RuntimeRedoHistoryMenu = New ContextMenuStrip() With {.Name = "ContextMenuRedoHistory"}
        RuntimeRedoHistoryMenu.ShowCheckMargin = False
        RuntimeRedoHistoryMenu.ShowImageMargin = False
        UndoRedoToolTip = New ToolTip()

        UndoRedoToolTip.SetToolTip(RuntimeButtonUndo, OMRLanguageBridge.T("ToolTips.ButtonUndo", "Undo"))
        UndoRedoToolTip.SetToolTip(RuntimeButtonRedo, OMRLanguageBridge.T("ToolTips.ButtonRedo", "Redo"))
        AddHandler RuntimeButtonUndo.Click, AddressOf RuntimeButtonUndo_Click
        AddHandler RuntimeButtonRedo.Click, AddressOf RuntimeButtonRedo_Click
        AddHandler RuntimeButtonUndo.MouseUp, AddressOf RuntimeButtonUndo_MouseUp
        AddHandler RuntimeButtonRedo.MouseUp, AddressOf RuntimeButtonRedo_MouseUp

        ' Each available designer is subscribed to and its history reset, so both undo stacks
        ' start empty after construction.
        Dim pageDesigner As UserControlOMRPageDesigner = GetUndoRedoPageDesigner()
        If pageDesigner IsNot Nothing Then
            AddHandler pageDesigner.UndoRedoHistoryChanged, AddressOf PageDesigner_UndoRedoHistoryChanged
            pageDesigner.ResetUndoRedoHistory()
        End If

        Dim questionPaperDesigner As UserControlQuestionPaperDesigner = GetUndoRedoQuestionPaperDesigner()
        If questionPaperDesigner IsNot Nothing Then
            AddHandler questionPaperDesigner.UndoRedoHistoryChanged, AddressOf QuestionPaperDesigner_UndoRedoHistoryChanged
            questionPaperDesigner.ResetUndoRedoHistory()
        End If

        If TabControlWorkspacePages IsNot Nothing Then
            ' Removing the handler before adding it keeps a single subscription even if this
            ' method runs more than once.
            RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf WorkspaceUndoRedoContext_SelectedIndexChanged
            AddHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf WorkspaceUndoRedoContext_SelectedIndexChanged
        End If

        ' Synchronizes the button states with the just-reset histories.
        UpdateUndoRedoButtonStates()

    End Sub

End Class
