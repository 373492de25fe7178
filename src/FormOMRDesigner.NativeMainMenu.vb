' Puts a native Win32 menu bar on the designer window and wires runtime pieces of the form: the
' object toolboxes, the table designer dialog, the mobile grading package export, the local
' grading server button and the measurement guides panel. The menu is built on Load and torn down
' on FormClosed. Each menu command is routed by name to an existing toolbar button, and its
' enabled state is copied from that button, so the menu never runs logic of its own. The full
' screen object toolbox and the normal left toolbox share remembered tool fields, so a selection
' in one is mirrored in the other.
Imports System.Runtime.InteropServices

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Command IDs for the native menu items. OMRNM_HandleNativeMenuCommand dispatches on them and
    ''' EnableMenuItem finds items by them through the root menu and its popups, so each value must
    ''' stay unique within the menu tree.
    ''' </summary>
    Private Const OMRNM_ID_FILE_NEW As Integer = 28929
    Private Const OMRNM_ID_FILE_OPEN As Integer = 28930
    Private Const OMRNM_ID_FILE_SAVE As Integer = 28931
    Private Const OMRNM_ID_FILE_SAVE_AS As Integer = 28932
    Private Const OMRNM_ID_EDIT_UNDO As Integer = 29185
    Private Const OMRNM_ID_EDIT_REDO As Integer = 29186
    Private Const OMRNM_ID_EDIT_CUT As Integer = 29187
    Private Const OMRNM_ID_EDIT_COPY As Integer = 29188
    Private Const OMRNM_ID_EDIT_PASTE As Integer = 29189
    Private Const OMRNM_ID_EDIT_DUPLICATE As Integer = 29190
    Private Const OMRNM_ID_EDIT_DELETE As Integer = 29191
    Private Const OMRNM_ID_ARRANGE_FRONT As Integer = 29441
    Private Const OMRNM_ID_ARRANGE_BACK As Integer = 29442
    Private Const OMRNM_ID_VIEW_FULL_SCREEN As Integer = 29697
    ''' <summary>
    ''' Standard AppendMenu and EnableMenuItem flag values. MF_STRING and MF_BYCOMMAND are both
    ''' zero, so ORing them in changes nothing; only GRAYED, POPUP and SEPARATOR set bits.
    ''' </summary>
    Private Const OMRNM_MF_STRING As UInteger = &H0UI
    Private Const OMRNM_MF_BYCOMMAND As UInteger = &H0UI
    Private Const OMRNM_MF_GRAYED As UInteger = &H1UI
    Private Const OMRNM_MF_POPUP As UInteger = &H10UI
    Private Const OMRNM_MF_SEPARATOR As UInteger = &H800UI
    ''' <summary>
    ''' Standard Win32 message numbers for a menu command and for a popup menu about to open.
    ''' </summary>
    Private Const OMRNM_WM_COMMAND As Integer = &H111
    Private Const OMRNM_WM_INITMENUPOPUP As Integer = &H117
    ''' <summary>
    ''' Handle of the top-level menu bar. Zero means no menu exists. Popups appended to it are owned
    ''' by it, so this is the only menu handle that has to be destroyed.
    ''' </summary>
    Private OMRNM_RootMenu As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Set once install has fully succeeded. It blocks a second install and makes the state update
    ''' and visibility sync do nothing before then.
    ''' </summary>
    Private OMRNM_MenuInstalled As Boolean
    ''' <summary>
    ''' Tracks whether SetMenu currently shows the root menu on the window, so the visibility sync
    ''' calls SetMenu only when that has to change.
    ''' </summary>
    Private OMRNM_MenuAttached As Boolean
    Private OMRNM_MessageWindow As NativeMainMenuMessageWindow

    <DllImport("user32.dll", EntryPoint:="CreateMenu", SetLastError:=True)>
    Private Shared Function OMRNM_CreateMenu() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="CreatePopupMenu", SetLastError:=True)>
    Private Shared Function OMRNM_CreatePopupMenu() As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="DestroyMenu", SetLastError:=True)>
    Private Shared Function OMRNM_DestroyMenu(hMenu As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="AppendMenuW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function OMRNM_AppendMenu(hMenu As IntPtr, uFlags As UInteger, uIDNewItem As UIntPtr, lpNewItem As String) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="SetMenu", SetLastError:=True)>
    Private Shared Function OMRNM_SetMenu(hWnd As IntPtr, hMenu As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="DrawMenuBar", SetLastError:=True)>
    Private Shared Function OMRNM_DrawMenuBar(hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="EnableMenuItem")>
    Private Shared Function OMRNM_EnableMenuItem(hMenu As IntPtr, uIDEnableItem As UInteger, uEnable As UInteger) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="CheckMenuItem")>
    Private Shared Function OMRNM_CheckMenuItem(hMenu As IntPtr, uIDCheckItem As UInteger, uCheck As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Called from OMRNM_RemoveNativeMainMenu after the menu has been detached from the window.
    ''' </summary>
    Private Sub OMRNM_DestroyCreatedMenus()
        ' Destroying the root menu also destroys the popup menus appended to it.
        If OMRNM_RootMenu <> IntPtr.Zero Then
            OMRNM_DestroyMenu(OMRNM_RootMenu)
            OMRNM_RootMenu = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Opens the table designer as a modal dialog, seeded with the snapshot and with the row match
    ''' options the page designer currently holds for it. Edits are applied only when the dialog
    ''' returns OK and produced a template. The Using block disposes the dialog on every path,
    ''' including the early Return.
    ''' </summary>
    Private Sub RuntimePageDesigner_TableEditRequested(sender As Object, e As OMRDesignerTableEditRequestedEventArgs)
        If e Is Nothing OrElse e.TableSnapshot Is Nothing OrElse String.IsNullOrWhiteSpace(e.ObjectId) Then
            Return
        End If
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then
            Return
        End If

        ' Read before the dialog opens, so the dialog starts from the table's current matching
        ' settings.
        Dim InitialOptions = UserControlomrPageDesigner1.GetTableBubbleGridRowMatchOptions(e.TableSnapshot)

        Using TableDesignerForm As New FormOMRTableDesigner(e.TableSnapshot, InitialOptions)
            If TableDesignerForm.ShowDialog(Me) <> DialogResult.OK OrElse TableDesignerForm.RequestedTableTemplate Is Nothing Then
                Return
            End If

            UserControlomrPageDesigner1.ApplyTableDesignerEdits(e.ObjectId, TableDesignerForm.RequestedTableTemplate, TableDesignerForm.RequestedBubbleGridMatchId)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the JSON package for mobile grading, and can be called from any thread. An empty
    ''' string means nothing is available: the form is gone, marshalling failed, or there is no
    ''' layout.
    ''' </summary>
    Friend Function BuildCurrentMobileGradingPackageJson() As String
        If IsDisposed OrElse Disposing Then
            Return String.Empty
        End If

        ' From a worker thread it re-enters itself on the UI thread through Invoke. Any exception
        ' during that call, such as the form closing meanwhile, becomes an empty result instead of
        ' reaching the caller.
        If InvokeRequired Then
            Try
                Return Invoke(New Func(Of String)(AddressOf BuildCurrentMobileGradingPackageJson))
            Catch
                Return String.Empty
            End Try
        End If

        ' An active multi-model session takes precedence. Its package is returned unchanged
        ' whenever it is non-blank, and only otherwise is a single-layout package built.
        Dim MultiModelPackageJson = OMRMultiModelGradingSessionStore.ActivePackageJson
        If Not String.IsNullOrWhiteSpace(MultiModelPackageJson) Then
            Return MultiModelPackageJson
        End If

        Return BuildSingleMobileGradingPackageJson()
    End Function

    ''' <summary>
    ''' Same thread and disposal handling as the method above, but it always exports just the page
    ''' surface's current layout.
    ''' </summary>
    Friend Function BuildSingleMobileGradingPackageJson() As String
        If IsDisposed OrElse Disposing Then
            Return String.Empty
        End If

        If InvokeRequired Then
            Try
                Return Invoke(New Func(Of String)(AddressOf BuildSingleMobileGradingPackageJson))
            Catch
                Return String.Empty
            End Try
        End If

        ' Any missing link from designer to surface to layout yields an empty string rather than
        ' an exception.
        If UserControlomrPageDesigner1 Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface Is Nothing OrElse
           UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing Then
            Return String.Empty
        End If

        Return OMRGradingPackageJsonExporter.BuildJson(UserControlomrPageDesigner1.PageSurface.CurrentLayout)
    End Function

    ''' <summary>
    ''' Mirrors a selection made in the normal left toolbox onto the full screen toolbox. Any tool
    ''' event turns the eyedropper off, both in the shared flag and in the page designer.
    ''' </summary>
    Private Sub NormalOMRLeftToolbox_ToolSelected_ForFullScreenSync(sender As Object, e As OMRToolboxToolSelectedEventArgs)
        If e Is Nothing Then
            Return
        End If

        RuntimeObjectToolboxEyedropperActive = False
        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
        End If

        ' A deselection forgets both remembered tools, so that showing the full screen toolbox
        ' later restores no tool.
        If Not e.IsActive Then
            RuntimeLastObjectToolboxTool = OMRToolboxToolType.None
            RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.None
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
                RuntimeFullScreenObjectToolbox.ClearToolSelection()
            End If
        Else
            ' Both remembered fields take the same tool here, because an eyedropper choice never
            ' comes from this path.
            RuntimeLastObjectToolboxTool = e.SelectedTool
            RuntimeLastNonEyedropperObjectTool = e.SelectedTool
            If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
                RuntimeFullScreenObjectToolbox.SelectTool(e.SelectedTool)
            End If
        End If

    End Sub

    Private Sub PanelLeft_FullScreenObjectToolbox_VisibleChanged(sender As Object, e As EventArgs)
        UpdateRuntimeFullScreenObjectToolboxVisibility()
    End Sub

    Private Sub WorkspaceTab_FullScreenObjectToolbox_SelectedIndexChanged(sender As Object, e As EventArgs)
        UpdateRuntimeFullScreenObjectToolboxVisibility()
    End Sub

    Private Sub PanelWorkspace_FullScreenObjectToolbox_Resize(sender As Object, e As EventArgs)
        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RuntimeFullScreenObjectToolbox.RefreshHostLayout()
        End If
    End Sub

    ''' <summary>
    ''' The full screen toolbox is shown only while the Answer Key tab is selected and the toolbox
    ''' is not parked. Whenever it is shown, it restores either the eyedropper or the last
    ''' remembered tool. Example: on the Answer Key tab with Parked = False and no eyedropper,
    ''' ShouldShow is True and the last tool is selected again.
    ''' </summary>
    Private Sub UpdateRuntimeFullScreenObjectToolboxVisibility()
        If RuntimeFullScreenObjectToolbox Is Nothing OrElse RuntimeFullScreenObjectToolbox.IsDisposed Then
            Return
        End If

        ' The normal left toolbox is hidden on every call, whether or not the full screen one ends
        ' up visible.
        KeepNormalLeftObjectToolboxAreaEmpty()

        Dim ShouldShow = TabControlWorkspacePages IsNot Nothing AndAlso
                         Not TabControlWorkspacePages.IsDisposed AndAlso
                         TabPageAnswerKey IsNot Nothing AndAlso
                         TabControlWorkspacePages.SelectedTab Is TabPageAnswerKey AndAlso
                         Not RuntimeFullScreenObjectToolboxParked

        RuntimeFullScreenObjectToolbox.Visible = ShouldShow
        If ShouldShow Then
            If RuntimeObjectToolboxEyedropperActive Then
                RuntimeFullScreenObjectToolbox.SetEyedropperActive(True)
            Else
                RuntimeFullScreenObjectToolbox.SelectTool(RuntimeLastObjectToolboxTool)
            End If
            ' Layout is refreshed before BringToFront so the toolbox is sized to its host before
            ' it is raised over the other controls.
            RuntimeFullScreenObjectToolbox.RefreshHostLayout()
            RuntimeFullScreenObjectToolbox.BringToFront()
        End If

    End Sub
    Private Sub KeepNormalLeftObjectToolboxAreaEmpty()
        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
            OMRLeftToolboxControl.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Parking hides the toolbox without forgetting its tool. Unparking re-runs the visibility
    ''' rules, which restore that tool.
    ''' </summary>
    Private Sub SetRuntimeFullScreenObjectToolboxParked(parked As Boolean)
        RuntimeFullScreenObjectToolboxParked = parked
        UpdateRuntimeFullScreenObjectToolboxVisibility()
    End Sub

    ''' <summary>
    ''' Unhooks the full screen toolbox wiring, switches the eyedropper off in the designer, saves
    ''' the toolbox state and closes any open question bank window. The toolbox handlers are removed
    ''' only while the toolbox is not disposed.
    ''' </summary>
    Private Sub FormOMRDesigner_FullScreenObjectToolbox_FormClosed(sender As Object, e As FormClosedEventArgs)
        If TabControlWorkspacePages IsNot Nothing Then
            RemoveHandler TabControlWorkspacePages.SelectedIndexChanged, AddressOf WorkspaceTab_FullScreenObjectToolbox_SelectedIndexChanged
        End If
        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsDisposed Then
            RemoveHandler OMRLeftToolboxControl.ToolSelected, AddressOf NormalOMRLeftToolbox_ToolSelected_ForFullScreenSync
        End If
        If UserControlomrPageDesigner1 IsNot Nothing Then
            UserControlomrPageDesigner1.SetRuntimeEyedropperMode(False)
        End If
        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RemoveHandler RuntimeFullScreenObjectToolbox.EyedropperRequested, AddressOf RuntimeFullScreenObjectToolbox_EyedropperRequested
            RemoveHandler RuntimeFullScreenObjectToolbox.TableRequested, AddressOf RuntimeFullScreenObjectToolbox_TableRequested
            RemoveHandler RuntimeFullScreenObjectToolbox.QuestionBankRequested, AddressOf RuntimeFullScreenObjectToolbox_QuestionBankRequested
            RuntimeFullScreenObjectToolbox.SaveState()
        End If

        If RuntimeAnswerSheetQuestionBankWindow IsNot Nothing AndAlso Not RuntimeAnswerSheetQuestionBankWindow.IsDisposed Then
            RuntimeAnswerSheetQuestionBankWindow.Close()
            RuntimeAnswerSheetQuestionBankWindow = Nothing
        End If
    End Sub

    Private Sub InstallOMRLeftToolbox()
        InstallOMRLeftToolboxControl()
    End Sub

    ''' <summary>
    ''' Reuses a toolbox already placed in PanelLeft, or creates one. Either way it subscribes to
    ''' ToolSelected, hooks the designer's tool-completed event and registers the tool-tagged
    ''' buttons. Only the first toolbox found is used, and the loop returns immediately after it.
    ''' </summary>
    Private Sub InstallOMRLeftToolboxControl()
        If PanelLeft Is Nothing Then
            Return
        End If

        For Each ExistingControl As Control In PanelLeft.Controls
            If TypeOf ExistingControl Is UC_OMRLeftToolbox Then
                OMRLeftToolboxControl = DirectCast(ExistingControl, UC_OMRLeftToolbox)
                OMRLeftToolboxControl.Dock = DockStyle.Fill
                ' RemoveHandler before AddHandler keeps exactly one subscription if this runs more
                ' than once.
                RemoveHandler OMRLeftToolboxControl.ToolSelected, AddressOf OMRLeftToolboxControl_ToolSelected
                AddHandler OMRLeftToolboxControl.ToolSelected, AddressOf OMRLeftToolboxControl_ToolSelected
                HookRuntimeDesignerCreationToolCompletion()
                RegisterDirectToolboxButtonClicks(OMRLeftToolboxControl)
                OMRLeftToolboxControl.BringToFront()
                Return
            End If
        Next

        OMRLeftToolboxControl = New UC_OMRLeftToolbox With {
            .Name = "OMRLeftToolboxControl",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .TabStop = False
        }

        AddHandler OMRLeftToolboxControl.ToolSelected, AddressOf OMRLeftToolboxControl_ToolSelected
        HookRuntimeDesignerCreationToolCompletion()
        RegisterDirectToolboxButtonClicks(OMRLeftToolboxControl)

        PanelLeft.Controls.Add(OMRLeftToolboxControl)
        OMRLeftToolboxControl.BringToFront()
    End Sub

    ''' <summary>
    ''' Walks the control tree depth first and attaches the click handler to every Button whose Tag
    ''' is a tool type, at any nesting level. Remove-then-add makes repeated registration harmless.
    ''' </summary>
    Private Sub RegisterDirectToolboxButtonClicks(rootControl As Control)
        If rootControl Is Nothing Then
            Return
        End If

        For Each ChildControl As Control In rootControl.Controls
            Dim ChildButton = TryCast(ChildControl, Button)
            If ChildButton IsNot Nothing AndAlso TypeOf ChildButton.Tag Is OMRToolboxToolType Then
                RemoveHandler ChildButton.Click, AddressOf RuntimeToolboxButton_Click
                AddHandler ChildButton.Click, AddressOf RuntimeToolboxButton_Click
            End If

            If ChildControl.HasChildren Then
                RegisterDirectToolboxButtonClicks(ChildControl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A deactivating event returns the designer to plain selection; an activating one applies the
    ''' chosen tool.
    ''' </summary>
    Private Sub OMRLeftToolboxControl_ToolSelected(sender As Object, e As OMRToolboxToolSelectedEventArgs)
        If e Is Nothing Then
            Return
        End If

        If Not e.IsActive Then
            ApplyNeutralDesignerTool()
            Return
        End If

        ApplySelectedTool(e.SelectedTool)

    End Sub

    ''' <summary>
    ''' Reads the tool from the button's Tag. If the toolbox reports that tool as no longer active,
    ''' meaning the click toggled it off, the designer goes back to selection. When there is no
    ''' toolbox control, the tool is applied directly.
    ''' </summary>
    Private Sub RuntimeToolboxButton_Click(sender As Object, e As EventArgs)
        Dim ToolboxButton As Button = TryCast(sender, Button)
        If ToolboxButton Is Nothing OrElse Not TypeOf ToolboxButton.Tag Is OMRToolboxToolType Then
            Return
        End If

        Dim SelectedTool As OMRToolboxToolType = DirectCast(ToolboxButton.Tag, OMRToolboxToolType)
        If OMRLeftToolboxControl IsNot Nothing AndAlso Not OMRLeftToolboxControl.IsToolActive(SelectedTool) Then
            ApplyNeutralDesignerTool()
            Return
        End If

        ApplySelectedTool(SelectedTool)
    End Sub

    ''' <summary>
    ''' Remove-then-add keeps a single subscription no matter how many install paths call this.
    ''' </summary>
    Private Sub HookRuntimeDesignerCreationToolCompletion()
        If UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        RemoveHandler UserControlomrPageDesigner1.RuntimeDesignerCreationToolCompleted, AddressOf RuntimeDesignerCreationToolCompleted
        AddHandler UserControlomrPageDesigner1.RuntimeDesignerCreationToolCompleted, AddressOf RuntimeDesignerCreationToolCompleted
    End Sub

    ''' <summary>
    ''' Raised after the designer finishes placing an object. It clears the selection in both
    ''' toolboxes and forgets both remembered tools, so the next click on the page selects instead
    ''' of creating another object.
    ''' </summary>
    Private Sub RuntimeDesignerCreationToolCompleted(sender As Object, e As EventArgs)
        If OMRLeftToolboxControl IsNot Nothing Then
            OMRLeftToolboxControl.ClearToolSelection()
        End If
        RuntimeLastObjectToolboxTool = OMRToolboxToolType.None
        RuntimeLastNonEyedropperObjectTool = OMRToolboxToolType.None
        If RuntimeFullScreenObjectToolbox IsNot Nothing AndAlso Not RuntimeFullScreenObjectToolbox.IsDisposed Then
            RuntimeFullScreenObjectToolbox.ClearToolSelection()
        End If
    End Sub

    ''' <summary>
    ''' The designer takes tools by name; "Select" is the neutral pointer mode.
    ''' </summary>
    Private Sub ApplyNeutralDesignerTool()
        If UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        UserControlomrPageDesigner1.SetRuntimeDesignerTool("Select")
    End Sub

    ''' <summary>
    ''' The Frame tool is not a drawing mode: it opens the page border settings dialog and leaves
    ''' the current designer tool unchanged. Every other tool is passed by its enum member name, so
    ''' a member named X reaches the designer as the string "X".
    ''' </summary>
    Private Sub ApplySelectedTool(selectedTool As OMRToolboxToolType)
        If UserControlomrPageDesigner1 Is Nothing Then
            Return
        End If

        If selectedTool = OMRToolboxToolType.Frame Then
            ShowAnswerSheetPageBorderSettingsDialog()
            Return
        End If

        UserControlomrPageDesigner1.SetRuntimeDesignerTool(selectedTool.ToString())
    End Sub

    ''' <summary>
    ''' The open local grading server window, or Nothing. It is cleared by that window's FormClosed
    ''' handler.
    ''' </summary>
    Private OMRGS_LocalServerWindow As FormLocalGradingServer
    Private OMRGS_ServerButtonToolTip As ToolTip

    ''' <summary>
    ''' Finds the server button by its descriptive name and falls back to the name "Button4". If
    ''' neither exists, nothing is wired. The tooltip is created once and registered with the
    ''' components container, so it is disposed with the form. Its text comes from the language
    ''' bridge, with an English fallback.
    ''' </summary>
    Private Sub OMRGS_ConfigureLocalGradingServerButton()
        Dim ServerButton As Button = TryCast(OMRGS_FindControlByName(Me, "ButtonOpenLocalGradingServer"), Button)
        If ServerButton Is Nothing Then
            ServerButton = TryCast(OMRGS_FindControlByName(Me, "Button4"), Button)
        End If
        If ServerButton Is Nothing Then
            Return
        End If

        RemoveHandler ServerButton.Click, AddressOf OMRGS_OpenLocalGradingServer_Click
        AddHandler ServerButton.Click, AddressOf OMRGS_OpenLocalGradingServer_Click

        If OMRGS_ServerButtonToolTip Is Nothing Then
            OMRGS_ServerButtonToolTip = New ToolTip(components) With {
                .AutomaticDelay = 350,
                .AutoPopDelay = 5000,
                .InitialDelay = 350,
                .ReshowDelay = 100,
                .ShowAlways = True
            }
        End If

        OMRGS_ServerButtonToolTip.SetToolTip(
            ServerButton,
            OMRLanguageBridge.T("ToolTips.ButtonOpenLocalGradingServer", "Open Mobile Grading Server"))

    End Sub

    ''' <summary>
    ''' Shuts down the server window's background host when the designer closes, as long as that
    ''' window is still alive.
    ''' </summary>
    Private Sub FormOMRDesigner_LocalGradingServerBridge_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRGS_LocalServerWindow IsNot Nothing AndAlso Not OMRGS_LocalServerWindow.IsDisposed Then
            OMRGS_LocalServerWindow.ShutdownBackgroundHost()
        End If
    End Sub

    ''' <summary>
    ''' Unsubscribes before dropping the reference, so the closed window keeps no link back to this
    ''' form.
    ''' </summary>
    Private Sub OMRGS_LocalServerWindow_FormClosed(sender As Object, e As FormClosedEventArgs)
        If OMRGS_LocalServerWindow IsNot Nothing Then
            RemoveHandler OMRGS_LocalServerWindow.FormClosed, AddressOf OMRGS_LocalServerWindow_FormClosed
        End If

        OMRGS_LocalServerWindow = Nothing
    End Sub

    ''' <summary>
    ''' Pre-order search that checks the root itself first, compares names ignoring case and returns
    ''' the first match found. A blank name returns Nothing.
    ''' </summary>
    Private Shared Function OMRGS_FindControlByName(root As Control, requestedName As String) As Control
        If root Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then
            Return Nothing
        End If

        If String.Equals(root.Name, requestedName, StringComparison.OrdinalIgnoreCase) Then
            Return root
        End If

        For Each child As Control In root.Controls
            Dim found As Control = OMRGS_FindControlByName(child, requestedName)
            If found IsNot Nothing Then
                Return found
            End If
        Next

        Return Nothing
    End Function

    Private Sub OMRNM_Form_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        OMRNM_InstallNativeMainMenu()
    End Sub

    Private Sub OMRNM_Form_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OMRNM_RemoveNativeMainMenu()
    End Sub

    ''' <summary>
    ''' Builds four popups (File, Edit, Arrange, View) under a new root menu, then subclasses the
    ''' window handle for menu messages. Load is the only caller, and by Load the handle already
    ''' exists, which the IsHandleCreated guard requires. If CreateMenu returns zero, the method
    ''' returns before the installed flag is set.
    ''' </summary>
    Private Sub OMRNM_InstallNativeMainMenu()
        If OMRNM_MenuInstalled OrElse IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        Try
            OMRNM_RootMenu = OMRNM_CreateMenu()
            If OMRNM_RootMenu = IntPtr.Zero Then
                Return
            End If

            Dim fileMenu As IntPtr = OMRNM_CreatePopupMenu()
            OMRNM_AppendCommand(fileMenu, OMRNM_ID_FILE_NEW, OMRLanguageBridge.T("NativeMenu.FileNew", "&New Template"))
            OMRNM_AppendCommand(fileMenu, OMRNM_ID_FILE_OPEN, OMRLanguageBridge.T("NativeMenu.FileOpen", "&Open Template..."))
            OMRNM_AppendSeparator(fileMenu)
            OMRNM_AppendCommand(fileMenu, OMRNM_ID_FILE_SAVE, OMRLanguageBridge.T("NativeMenu.FileSave", "&Save"))
            OMRNM_AppendCommand(fileMenu, OMRNM_ID_FILE_SAVE_AS, OMRLanguageBridge.T("NativeMenu.FileSaveAs", "Save &As..."))
            ' Appending a popup hands its ownership to the root menu, so it is destroyed together
            ' with the root.
            OMRNM_AppendPopup(OMRNM_RootMenu, fileMenu, OMRLanguageBridge.T("NativeMenu.File", "&File"))

            Dim editMenu As IntPtr = OMRNM_CreatePopupMenu()
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_UNDO, OMRLanguageBridge.T("NativeMenu.EditUndo", "&Undo"))
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_REDO, OMRLanguageBridge.T("NativeMenu.EditRedo", "&Redo"))
            OMRNM_AppendSeparator(editMenu)
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_CUT, OMRLanguageBridge.T("NativeMenu.EditCut", "Cu&t"))
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_COPY, OMRLanguageBridge.T("NativeMenu.EditCopy", "&Copy"))
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_PASTE, OMRLanguageBridge.T("NativeMenu.EditPaste", "&Paste"))
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_DUPLICATE, OMRLanguageBridge.T("NativeMenu.EditDuplicate", "D&uplicate"))
            OMRNM_AppendCommand(editMenu, OMRNM_ID_EDIT_DELETE, OMRLanguageBridge.T("NativeMenu.EditDelete", "&Delete"))
            OMRNM_AppendPopup(OMRNM_RootMenu, editMenu, OMRLanguageBridge.T("NativeMenu.Edit", "&Edit"))

            Dim arrangeMenu As IntPtr = OMRNM_CreatePopupMenu()
            OMRNM_AppendCommand(arrangeMenu, OMRNM_ID_ARRANGE_FRONT, OMRLanguageBridge.T("NativeMenu.ArrangeFront", "Bring to &Front"))
            OMRNM_AppendCommand(arrangeMenu, OMRNM_ID_ARRANGE_BACK, OMRLanguageBridge.T("NativeMenu.ArrangeBack", "Send to &Back"))
            OMRNM_AppendPopup(OMRNM_RootMenu, arrangeMenu, OMRLanguageBridge.T("NativeMenu.Arrange", "&Arrange"))

            Dim viewMenu As IntPtr = OMRNM_CreatePopupMenu()
            OMRNM_AppendCommand(viewMenu, OMRNM_ID_VIEW_FULL_SCREEN, OMRLanguageBridge.T("NativeMenu.ViewFullScreen", "&Full Screen Workspace"))
            OMRNM_AppendPopup(OMRNM_RootMenu, viewMenu, OMRLanguageBridge.T("NativeMenu.View", "&View"))
        Catch ex As Exception When TypeOf ex Is EntryPointNotFoundException OrElse TypeOf ex Is DllNotFoundException
            ' Without the user32 menu functions (Windows Forms on Mono) there is no native menu
            ' bar; the toolbar buttons stay the way to these commands.
            Debug.WriteLine("Native main menu unavailable: " & ex.Message)
            ' Clears the handle so the later sync and remove steps see no menu.
            OMRNM_RootMenu = IntPtr.Zero
            Return
        End Try

        ' The message window sees WM_INITMENUPOPUP and WM_COMMAND before the form does.
        OMRNM_MessageWindow = New NativeMainMenuMessageWindow(Me)
        ' Attaches to the form's existing handle. OMRNM_RemoveNativeMainMenu calls ReleaseHandle
        ' on it before the form's handle goes away.
        OMRNM_MessageWindow.AssignHandle(Handle)
        OMRNM_MenuInstalled = True
        ' Starting unattached makes the sync below call SetMenu for the first time.
        OMRNM_MenuAttached = False

        ' A change in top panel visibility re-runs the menu visibility rule. Remove-then-add keeps
        ' a single subscription.
        If PanelTop IsNot Nothing Then
            RemoveHandler PanelTop.VisibleChanged, AddressOf OMRNM_PanelTop_VisibleChanged
            AddHandler PanelTop.VisibleChanged, AddressOf OMRNM_PanelTop_VisibleChanged
        End If

        ' Enabled states are set before the menu is shown, so the first draw already reflects the
        ' buttons.
        OMRNM_UpdateNativeMenuStates()
        OMRNM_SynchronizeNativeMenuVisibility()
    End Sub

    Private Sub OMRNM_PanelTop_VisibleChanged(sender As Object, e As EventArgs)
        OMRNM_SynchronizeNativeMenuVisibility()
    End Sub

    ''' <summary>
    ''' The menu bar appears only when the workspace is not full screen. If SetMenu fails, the
    ''' attached flag is left as it was, so the next call tries again. DrawMenuBar runs on every
    ''' call, so the frame repaints even when nothing changed.
    ''' </summary>
    Private Sub OMRNM_SynchronizeNativeMenuVisibility()
        If OMRNM_MenuInstalled = False OrElse IsHandleCreated = False OrElse OMRNM_RootMenu = IntPtr.Zero Then
            Return
        End If

        If IsWorkspaceFullScreen = False Then
            If OMRNM_MenuAttached = False Then
                If OMRNM_SetMenu(Handle, OMRNM_RootMenu) Then
                    OMRNM_MenuAttached = True
                End If
            End If
        Else
            If OMRNM_MenuAttached Then
                If OMRNM_SetMenu(Handle, IntPtr.Zero) Then
                    OMRNM_MenuAttached = False
                End If
            End If
        End If

        OMRNM_DrawMenuBar(Handle)
    End Sub

    ''' <summary>
    ''' Returns True for any known command ID, so the caller treats the message as handled, and
    ''' False otherwise. After any handled command the enabled states are refreshed, because the
    ''' button that was clicked may have changed what is available.
    ''' </summary>
    Private Function OMRNM_HandleNativeMenuCommand(commandId As Integer) As Boolean
        Select Case commandId
            Case OMRNM_ID_FILE_NEW
                OMRNM_PerformExistingButton("ButtonNewTemplate")
            Case OMRNM_ID_FILE_OPEN
                OMRNM_PerformExistingButton("ButtonOpenTemplate")
            Case OMRNM_ID_FILE_SAVE
                OMRNM_PerformExistingButton("ButtonSaveTemplate")
            Case OMRNM_ID_FILE_SAVE_AS
                OMRNM_PerformExistingButton("ButtonSaveTemplateAs|ButtonSaveAsTemplate")
            Case OMRNM_ID_EDIT_UNDO
                OMRNM_PerformExistingButton("ButtonUndo|ButtonDesignerUndo|ButtonHistoryUndo|BtnUndo")
            Case OMRNM_ID_EDIT_REDO
                OMRNM_PerformExistingButton("ButtonRedo|ButtonDesignerRedo|ButtonHistoryRedo|BtnRedo")
            Case OMRNM_ID_EDIT_CUT
                OMRNM_PerformExistingButton("ButtonCut")
            Case OMRNM_ID_EDIT_COPY
                OMRNM_PerformExistingButton("ButtonCopy")
            Case OMRNM_ID_EDIT_PASTE
                OMRNM_PerformExistingButton("ButtonPaste")
            Case OMRNM_ID_EDIT_DUPLICATE
                OMRNM_PerformExistingButton("ButtonDuplicate|ButtonDuplicateSelected")
            Case OMRNM_ID_EDIT_DELETE
                OMRNM_PerformExistingButton("ButtonDelete|ButtonDeleteSelected")
            Case OMRNM_ID_ARRANGE_FRONT
                OMRNM_PerformExistingButton("ButtonBringToFront")
            Case OMRNM_ID_ARRANGE_BACK
                OMRNM_PerformExistingButton("ButtonSendToBack")
            Case OMRNM_ID_VIEW_FULL_SCREEN
                ' Toggling full screen changes whether the menu bar should be attached, so the
                ' sync runs straight after.
                SetWorkspaceFullScreen(Not IsWorkspaceFullScreen, True)
                OMRNM_SynchronizeNativeMenuVisibility()
            Case Else
                Return False
        End Select

        OMRNM_UpdateNativeMenuStates()
        Return True
    End Function

    ''' <summary>
    ''' Clicking goes through the real button, so menu and toolbar share one code path. A missing or
    ''' disabled button makes the command do nothing, which matches the grayed item.
    ''' </summary>
    Private Sub OMRNM_PerformExistingButton(packedButtonNames As String)
        Dim targetButton As Button = OMRNM_FindExistingButton(packedButtonNames)
        If targetButton Is Nothing OrElse targetButton.Enabled = False Then
            Return
        End If

        targetButton.PerformClick()
    End Sub

    ''' <summary>
    ''' Copies each toolbar button's Enabled onto its menu item, and sets the check state of the
    ''' full screen item.
    ''' </summary>
    Private Sub OMRNM_UpdateNativeMenuStates()
        If OMRNM_MenuInstalled = False Then
            Return
        End If

        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_FILE_NEW, OMRNM_IsExistingButtonEnabled("ButtonNewTemplate"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_FILE_OPEN, OMRNM_IsExistingButtonEnabled("ButtonOpenTemplate"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_FILE_SAVE, OMRNM_IsExistingButtonEnabled("ButtonSaveTemplate"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_FILE_SAVE_AS, OMRNM_IsExistingButtonEnabled("ButtonSaveTemplateAs|ButtonSaveAsTemplate"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_UNDO, OMRNM_IsExistingButtonEnabled("ButtonUndo|ButtonDesignerUndo|ButtonHistoryUndo|BtnUndo"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_REDO, OMRNM_IsExistingButtonEnabled("ButtonRedo|ButtonDesignerRedo|ButtonHistoryRedo|BtnRedo"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_CUT, OMRNM_IsExistingButtonEnabled("ButtonCut"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_COPY, OMRNM_IsExistingButtonEnabled("ButtonCopy"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_PASTE, OMRNM_IsExistingButtonEnabled("ButtonPaste"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_DUPLICATE, OMRNM_IsExistingButtonEnabled("ButtonDuplicate|ButtonDuplicateSelected"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_EDIT_DELETE, OMRNM_IsExistingButtonEnabled("ButtonDelete|ButtonDeleteSelected"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_ARRANGE_FRONT, OMRNM_IsExistingButtonEnabled("ButtonBringToFront"))
        OMRNM_SetCommandEnabled(OMRNM_RootMenu, OMRNM_ID_ARRANGE_BACK, OMRNM_IsExistingButtonEnabled("ButtonSendToBack"))

        ' Starts at zero and ORs in 8 only while the workspace is full screen. 29697 equals
        ' OMRNM_ID_VIEW_FULL_SCREEN, and since flag bit 0 is clear the item is looked up by
        ' command.
        Dim checkState As UInteger = 0UI
        If IsWorkspaceFullScreen Then
            checkState = checkState Or 8UI
        End If
        OMRNM_CheckMenuItem(OMRNM_RootMenu, 29697UI, checkState)
    End Sub

    ''' <summary>
    ''' enableState ends as 0 for an enabled item and as OMRNM_MF_GRAYED (1) for a disabled one,
    ''' because the other two flags are zero. A zero menu handle is ignored.
    ''' </summary>
    Private Shared Sub OMRNM_SetCommandEnabled(menuHandle As IntPtr, commandId As Integer, isEnabled As Boolean)
        If menuHandle = IntPtr.Zero Then
            Return
        End If

        Dim enableState As UInteger = OMRNM_MF_STRING Or OMRNM_MF_BYCOMMAND
        If isEnabled = False Then
            enableState = enableState Or OMRNM_MF_GRAYED
        End If
        OMRNM_EnableMenuItem(menuHandle, CUInt(commandId), enableState)
    End Sub

    ''' <summary>
    ''' A command counts as enabled only if a matching button exists and is enabled.
    ''' </summary>
    Private Function OMRNM_IsExistingButtonEnabled(packedButtonNames As String) As Boolean
        Dim targetButton As Button = OMRNM_FindExistingButton(packedButtonNames)
        Return targetButton IsNot Nothing AndAlso targetButton.Enabled
    End Function

    ''' <summary>
    ''' Tries the '|'-separated names in order, trimming each and skipping blanks, and returns the
    ''' first button found even if it is disabled. Example: for "ButtonUndo|BtnUndo", a disabled
    ''' ButtonUndo is returned, so BtnUndo is never tried and Undo is grayed.
    ''' </summary>
    Private Function OMRNM_FindExistingButton(packedButtonNames As String) As Button
        If String.IsNullOrWhiteSpace(packedButtonNames) Then
            Return Nothing
        End If

        Dim requestedNames() As String = packedButtonNames.Split("|"c)
        For Each requestedName As String In requestedNames
            Dim cleanName As String = requestedName.Trim()
            If cleanName.Length = 0 Then
                Continue For
            End If

            Dim foundButton As Button = OMRNM_FindButtonRecursive(Me, cleanName)
            If foundButton IsNot Nothing Then
                Return foundButton
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only Button instances match. A non-button control with the requested name is passed over,
    ''' but its children are still searched.
    ''' </summary>
    Private Shared Function OMRNM_FindButtonRecursive(rootControl As Control, requestedName As String) As Button
        If rootControl Is Nothing Then
            Return Nothing
        End If

        Dim rootButton As Button = TryCast(rootControl, Button)
        If rootButton IsNot Nothing AndAlso String.Equals(rootButton.Name, requestedName, StringComparison.OrdinalIgnoreCase) Then
            Return rootButton
        End If

        For Each childControl As Control In rootControl.Controls
            Dim foundButton As Button = OMRNM_FindButtonRecursive(childControl, requestedName)
            If foundButton IsNot Nothing Then
                Return foundButton
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Flag value 0 adds a plain text item. The command ID travels in the UIntPtr item-ID slot.
    ''' </summary>
    Private Shared Sub OMRNM_AppendCommand(menuHandle As IntPtr, commandId As Integer, caption As String)
        OMRNM_AppendMenu(menuHandle, 0UI, New UIntPtr(CUInt(commandId)), caption)
    End Sub

    Private Shared Sub OMRNM_AppendSeparator(menuHandle As IntPtr)
        OMRNM_AppendMenu(menuHandle, OMRNM_MF_SEPARATOR, UIntPtr.Zero, String.Empty)
    End Sub

    ''' <summary>
    ''' With MF_POPUP, AppendMenu takes the popup's handle in the item-ID slot, so the handle is
    ''' widened into a UIntPtr.
    ''' </summary>
    Private Shared Sub OMRNM_AppendPopup(rootMenu As IntPtr, popupMenu As IntPtr, caption As String)
        Dim popupValue As ULong = CULng(popupMenu.ToInt64())
        OMRNM_AppendMenu(rootMenu, OMRNM_MF_POPUP, New UIntPtr(popupValue), caption)
    End Sub

    ''' <summary>
    ''' Tears down in reverse of install: unhook the panel, stop the message subclassing, detach and
    ''' redraw the bar, then destroy the menus. Releasing the subclass first means no menu message
    ''' reaches this form while the menus are being destroyed.
    ''' </summary>
    Private Sub OMRNM_RemoveNativeMainMenu()
        If PanelTop IsNot Nothing Then
            RemoveHandler PanelTop.VisibleChanged, AddressOf OMRNM_PanelTop_VisibleChanged
        End If

        If OMRNM_MessageWindow IsNot Nothing Then
            OMRNM_MessageWindow.ReleaseHandle()
            OMRNM_MessageWindow = Nothing
        End If

        ' The window menu is detached only while a handle exists and a menu was installed. The
        ' install flags are reset either way.
        If IsHandleCreated AndAlso OMRNM_MenuInstalled Then
            OMRNM_SetMenu(Handle, IntPtr.Zero)
            OMRNM_MenuAttached = False
            OMRNM_DrawMenuBar(Handle)
        End If

        OMRNM_DestroyCreatedMenus()
        OMRNM_MenuInstalled = False
        OMRNM_MenuAttached = False
    End Sub

    ''' <summary>
    ''' Installation is queued rather than run inline, so it starts only after the Shown handlers
    ''' have returned.
    ''' </summary>
    Private Sub FormOMRDesigner_MeasurementGuidesPanelBridge_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        QueueMeasurementGuidesPanelInstallation(0)
    End Sub

    ''' <summary>
    ''' BeginInvoke posts the work to the UI message queue. Without a handle nothing can be posted,
    ''' so the call is dropped.
    ''' </summary>
    Private Sub QueueMeasurementGuidesPanelInstallation(attempt As Integer)
        If IsDisposed OrElse IsHandleCreated = False Then
            Return
        End If
        BeginInvoke(New MethodInvoker(Sub() InstallMeasurementGuidesPanelContent(attempt)))
    End Sub

    ''' <summary>
    ''' Waits for the side panel content host to exist. Attempts 0 through 5 each queue the next one
    ''' if the host is missing, and attempt 6 gives up, for at most seven tries.
    ''' </summary>
    Private Sub InstallMeasurementGuidesPanelContent(attempt As Integer)
        If Me.IsDisposed Then
            Return
        End If

        Dim contentHost As Panel = Me.BlenderSidePanelContentHost
        If contentHost Is Nothing OrElse contentHost.IsDisposed Then
            If attempt < 6 Then
                QueueMeasurementGuidesPanelInstallation(attempt + 1)
            End If
            Return
        End If

        ' Only the minimum height is raised; the host's current minimum width is kept.
        contentHost.MinimumSize = New Size(contentHost.MinimumSize.Width, MeasurementGuidesPanelMinimumHeight)

        ' The guides control is created once. Later calls reuse it and only reapply its settings
        ' to the page.
        If RuntimeMeasurementGuidesControl Is Nothing OrElse RuntimeMeasurementGuidesControl.IsDisposed Then
            RuntimeMeasurementGuidesControl = New OMRMeasurementGuidesControl() With {
                .Name = "RuntimeMeasurementGuidesControl",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0),
                .TabStop = False
            }

            ' Settings are restored before the SettingsChanged subscription, so any change raised
            ' while restoring reaches no handler from here.
            RestoreMeasurementGuidesSettings()
            AddHandler RuntimeMeasurementGuidesControl.SettingsChanged, AddressOf RuntimeMeasurementGuidesControl_SettingsChanged
            contentHost.Controls.Add(RuntimeMeasurementGuidesControl)
            RuntimeMeasurementGuidesControl.BringToFront()

            ' Once the guides control is on top, the separator named RuntimeBlenderSideSeparator
            ' is raised above it.
            For Each child As Control In contentHost.Controls
                If String.Equals(child.Name, "RuntimeBlenderSideSeparator", StringComparison.Ordinal) Then
                    child.BringToFront()
                    Exit For
                End If
            Next
        End If

        ApplyMeasurementGuidesSettingsToPage()

    End Sub
    ''' <summary>
    ''' Each settings change is applied to the page and then saved, so the stored settings follow
    ''' the page.
    ''' </summary>
    Private Sub RuntimeMeasurementGuidesControl_SettingsChanged(sender As Object, e As EventArgs)
        ApplyMeasurementGuidesSettingsToPage()
        SaveMeasurementGuidesSettings()
    End Sub

End Class
