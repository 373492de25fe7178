Imports System.Reflection

''' <summary>
''' Main window, part 2: hierarchy folders, keystroke overlay, native menu, magnifier, key hints and
''' the panels the window builds when it is shown.
''' </summary>
Public Class MainWindowPanelsTests

    ''' <summary>
    ''' Reads the form's private full-screen flag, so the test can observe command effects without
    ''' any visible change.
    ''' </summary>
    Private Shared Function IsFullScreen(form As FormOMRDesigner) As Boolean
        Return CBool(GetField(form, "IsWorkspaceFullScreen"))
    End Function

    ''' <summary>
    ''' Builds a window message with no target window whose wParam carries the Keys value as the
    ''' virtual-key code. Callers pass &amp;H100 (WM_KEYDOWN) or &amp;H101 (WM_KEYUP).
    ''' </summary>
    Private Shared Function KeyMessage(msg As Integer, key As Keys) As Message
        Return Message.Create(IntPtr.Zero, msg, New IntPtr(CInt(key)), IntPtr.Zero)
    End Function

    <Fact>
    Public Sub HierarchyFolderAndAssignment_SurviveLayoutJsonRoundTrip()
        ' The surface is never shown; it only loads and exports layouts.
        Dim surface As New OMRPageSurface()
        Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
        Dim text As New OMRTextLayoutItem() With {.Name = "Student name"}
        layout.Texts.Add(text)
        ' A folder is created for the text's object type, and the text is then made a member of
        ' it; SetObjectParentGroup must report success.
        Dim folder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.CreateFolder(layout, "Header texts", 0, OMRDesignHierarchy.GetObjectTypeKey(layout, text.Id))
        Assert.True(OMRDesignHierarchy.SetObjectParentGroup(layout, text.Id, folder.Id))

        surface.LoadLayout(layout)
        ' Exporting to JSON and loading that JSON back means the folder and its membership are
        ' read only from serialized data, not from the original objects.
        surface.LoadLayoutFromJson(surface.ExportLayoutToJson())

        Dim reloaded As OMRTemplateLayoutDefinition = surface.CurrentLayout
        Dim reloadedFolder As OMRDesignGroupLayoutItem = OMRDesignHierarchy.FindGroupById(reloaded, folder.Id)
        Assert.NotNull(reloadedFolder)
        Assert.Equal("Header texts", reloadedFolder.Name)
        ' The reloaded text must still name the folder as its parent, and the folder must still
        ' list the text among its members, so the link holds from both ends.
        Assert.Equal(folder.Id, OMRDesignHierarchy.GetObjectParentGroupId(reloaded, text.Id))
        Assert.Contains(text.Id, OMRDesignHierarchy.GetGroupMemberObjectIds(reloaded, folder.Id))
    End Sub

    <Fact>
    Public Sub LayersList_CtrlUpAfterTheListShrank_AndHideAllOnAPageWithoutObjects()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Using form As New FormOMRDesigner()
            form.Show()
            ' The layers list is filled only after the hierarchy is installed, so the test waits
            ' for that with a limit of 8000.
            PumpUntil(Function() CBool(GetField(form, "OMRHIER_Installed")), 8000)
            Dim list = DirectCast(GetField(form, "OMRLIST_ListViewDesignerObjects"), ListView)
            ' The primary selection is set to the object behind the first row, so a
            ' multi-selection exists for the key handler to move.
            SetField(form, "OMRLIST_MultiSelectionPrimaryObjectId", CStr(CallMember(form, "OMRLIST_GetLayerItemObjectId", list.Items(0))))
            ' Cursor and anchor still point at rows of a longer list: Ctrl+Up moves to the first row.
            SetField(form, "OMRLIST_MultiSelectionAnchorIndex", list.Items.Count + 2)
            ' Both indexes are set two rows past the end, as if they still pointed into a longer
            ' list.
            SetField(form, "OMRLIST_MultiSelectionCursorIndex", list.Items.Count + 2)
            Dim keyArgs As New KeyEventArgs(Keys.Control Or Keys.Up)
            CallMember(form, "OMRLIST_ListView_MultiSelectionKeyDown", list, keyArgs)
            Assert.True(keyArgs.Handled)
            ' The handler must mark the key handled and clamp the cursor to row 0 instead of
            ' indexing past the end.
            Assert.Equal(0, CInt(GetField(form, "OMRLIST_MultiSelectionCursorIndex")))

            ' A blank layout leaves no design objects, and the layers are rebuilt before the bulk
            ' buttons are updated, so the buttons read the new list.
            form.UserControlomrPageDesigner1.PageSurface.LoadLayout(OMRPageSurface.CreateBlankLayoutDefinition())
            CallMember(form, "OMRLIST_RefreshLayers")
            CallMember(form, "OMRLIST_UpdateBulkActionButtonsVisual")
            ' Only the page and folder rows are listed: the button offers to hide.
            Dim hideAll = DirectCast(GetField(form, "OMRLIST_ButtonHideAll"), Button)
            Assert.Equal("Hide all objects", DirectCast(GetField(form, "OMRLIST_LayersHeaderToolTip"), ToolTip).GetToolTip(hideAll))
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AnswerKeyMarks_SaveToObjectLibrary_OnlyWithRegistrationAndHighlightMarks()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Dim layout As OMRTemplateLayoutDefinition = OMRPageSurface.CreateBlankLayoutDefinition()
        ' A single registration mark is added; the test selects only its id in both save calls.
        Dim mark As New OMRRegistrationMarkLayoutItem()
        layout.RegistrationMarks.Add(mark)
        Dim savedPath As String = Nothing
        Dim savedCount As Integer

        ' The code behind the licence check in SaveSemanticMarkPackage.
        Assert.False(OMRObjectLibraryService.SaveSelection(layout, {mark.Id}, OMRObjectLibrarySaveFilter.AnswerKeyMarks, "Key", savedPath, savedCount))
        ' With only a registration mark the save is refused and savedPath comes back as an empty
        ' string.
        Assert.Equal(String.Empty, savedPath)

        ' A bubble highlight shape is added. The selection still names only the mark, yet
        ' savedCount is 2, so the AnswerKeyMarks filter adds the highlight mark to the saved
        ' package itself.
        layout.Shapes.Add(New OMRShapeLayoutItem() With {.Id = "bubblehighlight_1", .WidthMm = 4, .HeightMm = 4})
        Assert.True(OMRObjectLibraryService.SaveSelection(layout, {mark.Id}, OMRObjectLibrarySaveFilter.AnswerKeyMarks, "Key", savedPath, savedCount))
        Assert.Equal(2, savedCount)
        ' The saved file must exist and must lie under the object library's root folder.
        Assert.True(File.Exists(savedPath))
        Assert.StartsWith(OMRObjectLibraryService.LibraryRootFolder, savedPath)
    End Sub

    <Fact>
    Public Sub KeystrokeOverlay_ShowsTheKeysItIsSent_AndHidesWhenUnchecked()
        ' The owner has an 800 × 500 client area with the toggle checkbox on it.
        Using owner As New Form() With {.ClientSize = New Size(800, 500)}, toggle As New CheckBox()
            owner.Controls.Add(toggle)
            owner.Show()
            ' The toggle is checked before the controller is built, so the overlay must show as
            ' soon as the controller exists.
            toggle.Checked = True
            Dim controller As New TutorialKeystrokesController(owner, toggle)
            Dim overlay = DirectCast(GetField(controller, "overlay"), FrmTutorialKeystrokes)
            Assert.True(overlay.Visible)
            ' The overlay's bounds must lie inside the owner's client rectangle.
            Assert.True(owner.ClientRectangle.Contains(overlay.Bounds))

            ' The controller is used as an IMessageFilter, so key messages are fed through
            ' PreFilterMessage as the application's message loop would.
            Dim filter As IMessageFilter = controller
            filter.PreFilterMessage(KeyMessage(&H100, Keys.ControlKey))
            Assert.Equal("Ctrl", GetField(overlay, "currentKeys"))
            filter.PreFilterMessage(KeyMessage(&H100, Keys.ShiftKey))
            filter.PreFilterMessage(KeyMessage(&H100, Keys.S))
            ' Modifiers are listed in the order pressed and joined with " + ", so Ctrl, then
            ' Shift, then S gives "Ctrl + Shift + S".
            Assert.Equal("Ctrl + Shift + S", GetField(overlay, "currentKeys"))
            ' Releasing the modifiers leaves the combination on screen until its delay ends.
            filter.PreFilterMessage(KeyMessage(&H101, Keys.ShiftKey))
            filter.PreFilterMessage(KeyMessage(&H101, Keys.ControlKey))
            Assert.Equal("Ctrl + Shift + S", GetField(overlay, "currentKeys"))
            ' A new key after the modifiers are released replaces the shown combination; D7 is
            ' displayed as "7".
            filter.PreFilterMessage(KeyMessage(&H100, Keys.D7))
            Assert.Equal("7", GetField(overlay, "currentKeys"))

            ' Unchecking the toggle hides the overlay and clears the keys it showed.
            toggle.Checked = False
            Assert.False(overlay.Visible)
            Assert.Equal(String.Empty, GetField(overlay, "currentKeys"))
        End Using
    End Sub

    <Fact>
    Public Sub NativeMenu_InstallsWhereUser32HasMenus_AndRoutesItsCommands()
        Using form As New FormOMRDesigner()
            ' Reading Handle creates the window, so the menu install has a window and the later
            ' WM_COMMAND message carries its handle.
            Dim handle As IntPtr = form.Handle
            ' Mono's Windows Forms has no user32 menu functions: installing must not throw.
            CallMember(form, "OMRNM_InstallNativeMainMenu")

            ' WM_COMMAND from the menu reaches the form's command table through the message window.
            Dim windowType As Type = GetType(FormOMRDesigner).GetNestedType("NativeMainMenuMessageWindow", Flags)
            ' The nested message window is created through reflection with the same Flags used to
            ' find its type, passing the form to its constructor.
            Dim messageWindow As Object = Activator.CreateInstance(windowType, Flags, Nothing, New Object() {form}, Nothing)
            Dim wndProc As MethodInfo = windowType.GetMethod("WndProc", Flags)
            ' Command 29697 toggles full screen. Sending it through the message window must change
            ' the flag, so the route reaches the form's command table.
            Dim before As Boolean = IsFullScreen(form)
            wndProc.Invoke(messageWindow, New Object() {Message.Create(handle, &H111, New IntPtr(29697), IntPtr.Zero)})
            Assert.NotEqual(before, IsFullScreen(form))

            ' An unknown command id such as 12345 returns False. The known id returns True and
            ' toggles full screen back to the value it had before.
            Assert.False(CBool(CallMember(form, "OMRNM_HandleNativeMenuCommand", 12345)))
            Assert.True(CBool(CallMember(form, "OMRNM_HandleNativeMenuCommand", 29697)))
            Assert.Equal(before, IsFullScreen(form))
            ' Removing the menu must clear OMRNM_MenuInstalled.
            CallMember(form, "OMRNM_RemoveNativeMainMenu")
            Assert.False(CBool(GetField(form, "OMRNM_MenuInstalled")))
        End Using
    End Sub

    <Fact>
    Public Sub FloatingMagnifier_WithoutNativeMagnifier_HidesAgainAndRaisesHidden()
        Using owner As New Form(), magnifier As New FormOMRFloatingMagnifier()
            owner.Show()
            ' The failure box is shown once per window; it is marked shown so no modal box waits here.
            SetField(magnifier, "_initializationErrorShown", True)
            Dim hiddenCount As Integer = 0
            AddHandler magnifier.MagnifierHidden, Sub() hiddenCount += 1
            ' The native magnifier is expected only on the Win32NT platform.
            Dim nativeAvailable As Boolean = Environment.OSVersion.Platform = PlatformID.Win32NT

            ' On Win32NT the magnifier becomes active and MagnifierHidden is not raised. Elsewhere
            ' it stays inactive and raises MagnifierHidden exactly once. In both cases the form
            ' must not be disposed.
            magnifier.ShowMagnifier(owner)

            Assert.Equal(nativeAvailable, magnifier.IsMagnifierActive)
            Assert.Equal(If(nativeAvailable, 0, 1), hiddenCount)
            Assert.False(magnifier.IsDisposed)
            magnifier.HideMagnifier()
            Assert.False(magnifier.IsMagnifierActive)
        End Using
    End Sub

    <Fact>
    Public Sub MainWindow_WhenShown_CreatesAndJoinsItsPanels()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Using form As New FormOMRDesigner()
            form.Show()
            ' These panels and fields are created after Show, so the test waits, with a limit of
            ' 8000, until all of them exist and the hierarchy is installed.
            PumpUntil(Function() GetField(form, "RuntimeBlenderSidePanel") IsNot Nothing AndAlso GetField(form, "OMRHintsTimer") IsNot Nothing AndAlso
                                 GetField(form, "RuntimeMeasurementGuidesControl") IsNot Nothing AndAlso GetField(form, "_omrObjectSnapButton") IsNot Nothing AndAlso
                                 CBool(GetField(form, "OMRHIER_Installed")), 8000)

            ' Blender side panel and its tab, opened and closed from the tab.
            Assert.NotNull(GetField(form, "RuntimeBlenderSideTab"))
            ' Setting the side panel to the opposite of its current state must flip the expanded
            ' flag, whatever it started as.
            Dim expanded As Boolean = CBool(GetField(form, "RuntimeBlenderSidePanelExpanded"))
            CallMember(form, "SetRuntimeBlenderSidePanelExpanded", Not expanded)
            Assert.NotEqual(expanded, CBool(GetField(form, "RuntimeBlenderSidePanelExpanded")))

            ' Key hint badges find all three designer pictures, Alt included.
            Assert.Same(form.PictureBoxAlt, GetField(form, "OMRHintsAltPicture"))
            ' The Ctrl hint must be bound to the designer's PictureBoxctrl, just as the Alt hint
            ' is bound to PictureBoxAlt.
            Assert.Same(form.PictureBoxctrl, GetField(form, "OMRHintsCtrlPicture"))

            ' Layers header carries the New Folder button; the bubble highlighter is bound to its button.
            Assert.NotEmpty(form.Controls.Find("ButtonLayersNewFolder", True))
            ' The bubble highlighter must be bound to the designer's Button3.
            Assert.Same(form.Button3, GetField(form, "BubbleHighlighterButtonControl"))
            Assert.NotEmpty(form.Controls.Find("ButtonObjectMultiSelect", True))
            Dim list = DirectCast(GetField(form, "OMRLIST_ListViewDesignerObjects"), ListView)
            ' The header is searched among the list's siblings only, since the last argument turns
            ' off recursive search.
            Dim header As Control = list.Parent.Controls.Find("PanelLayersHeaderListView", False).Single()
            ' The list's top edge must be at or below the header's bottom edge, so the header
            ' never covers the first rows.
            Assert.True(list.Top >= header.Bottom, $"list top {list.Top}, header bottom {header.Bottom}")
            ' Measurement guides sit in the side panel; the object snap button in the dockable toolbar.
            Dim guides = DirectCast(GetField(form, "RuntimeMeasurementGuidesControl"), Control)
            ' The measurement guides control must sit inside the side panel, and the object snap
            ' button must have a parent.
            Assert.Same(GetField(form, "RuntimeBlenderSidePanel"), guides.Parent)
            Assert.NotNull(DirectCast(GetField(form, "_omrObjectSnapButton"), Control).Parent)
            form.Close()
        End Using
    End Sub

    <Fact>
    Public Sub FrameSelectedKey_LeavesFInAComboInsideTheSidePanelsControl()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Using form As New FormOMRDesigner()
            form.Show()
            PumpUntil(Function() GetField(form, "RuntimeMeasurementGuidesControl") IsNot Nothing, 8000)
            ' The side panel is expanded so the combo inside it is shown and can take focus. Focus
            ' returns False when a control cannot take focus.
            CallMember(form, "SetRuntimeBlenderSidePanelExpanded", True)
            Dim combo As Control = form.Controls.Find("ComboBoxXAxisColor", True).Single()
            Assert.True(combo.Focus())

            ' With focus in the combo, the frame-selected handler must leave SuppressKeyPress
            ' False, so the F key still reaches the combo.
            Dim keyArgs As New KeyEventArgs(Keys.F)
            CallMember(form, "FormOMRDesigner_EmptyObject_FrameSelected_KeyDown", form, keyArgs)
            Assert.False(keyArgs.SuppressKeyPress)
            form.Close()
        End Using
    End Sub

End Class
