' Manages the designer form's adjustable layout: it restores and saves window state, panel sizes,
' full-screen mode and the floating toggle button's position through an INI file, and handles the
' drag gestures that change them. The settings file is loaded once into ProgramSettings, and a
' Nothing value turns every restore and save step into a no-op. The top resize handle and the
' floating button each run a drag cycle: mouse-down captures the mouse, mouse-move applies clamped
' values, and mouse-up or loss of capture ends the drag and saves. SetWorkspaceFullScreen ends any
' drag in progress before it hides or re-docks panels. LastNormalWorkspaceHeight holds the
' workspace height outside full screen so that the saved value stays meaningful.
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Versioning
Imports System.Text
Imports System.Windows.Forms.VisualStyles
Imports Microsoft.Data.Sqlite
Imports System.Text.Json



Partial Public Class FormOMRDesigner
    Inherits Form

    Private Const VerticalResizeCursorImageFileName As String = ""
    Private Const HorizontalResizeCursorImageFileName As String = ""
    ''' <summary>
    ''' Cursor shown on the top handle while hovering or dragging; when it stays Nothing,
    ''' ApplyVerticalResizeCursor falls back to Cursors.SizeNS.
    ''' </summary>
    Private VerticalResizeCursor As Cursor
    ''' <summary>
    ''' Icon handle created by CreateCursorFromPng for VerticalResizeCursor;
    ''' ReleaseVerticalResizeCursor destroys it.
    ''' </summary>
    Private VerticalResizeCursorNativeHandle As IntPtr = IntPtr.Zero
    Private HorizontalResizeCursor As Cursor
    Private HorizontalResizeCursorNativeHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Pointer position inside the button when a Ctrl-drag starts, subtracted on each move so the
    ''' button keeps the same point under the pointer.
    ''' </summary>
    Private FloatingImageDragOffset As Point
    ''' <summary>
    ''' True once the user has dragged the button; PositionFloatingWorkspaceImage then reuses
    ''' SavedFloatingImageLocation instead of the computed bottom-right corner.
    ''' </summary>
    Private HasCustomFloatingImageLocation As Boolean
    Private SavedFloatingImageLocation As Point
    ''' <summary>
    ''' Set when a Ctrl-drag begins so the Click that follows the drag's mouse-up does not toggle
    ''' full screen.
    ''' </summary>
    Private SuppressNextWorkspaceToggleClick As Boolean
    ''' <summary>
    ''' Workspace height outside full-screen mode; saved as Panels/WorkspaceHeight, because in full
    ''' screen the workspace fills the form.
    ''' </summary>
    Private LastNormalWorkspaceHeight As Integer
    ''' <summary>
    ''' Top panel height and screen Y of the pointer at drag start; each move computes the new
    ''' height from these, not from the previous move.
    ''' </summary>
    Private TopPanelResizeStartHeight As Integer
    Private TopPanelResizeStartScreenY As Integer
    Private IsResizeReferenceCaptured As Boolean
    ''' <summary>
    ''' Reference sizes read by GetMaximumAllowedTopPanelHeight after CaptureInitialResizeReference
    ''' runs.
    ''' </summary>
    Private InitialTopPanelHeight As Integer
    Private InitialWorkspaceHeight As Integer

    ''' <summary>
    ''' Fills the struct with mask and colour bitmaps that the caller must free with DeleteObject.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetIconInfo(hIcon As IntPtr, ByRef piconinfo As NativeIconInfo) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' Builds a new icon or cursor from the struct; fIcon = False makes it a cursor that uses the
    ''' hotspot fields.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function CreateIconIndirect(ByRef piconinfo As NativeIconInfo) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyIcon(hIcon As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' Builds a cursor with its hotspot in the centre of the PNG. The native handle is kept so the
    ''' Release methods can destroy it; Nothing is returned when the image or the handle fails.
    ''' </summary>
    Private Function CreateCursorFromPng(imagePath As String, ByRef nativeHandle As IntPtr) As Cursor
        ' Cleared first so every failure path leaves the caller's handle at zero.
        nativeHandle = IntPtr.Zero
        Dim sourceImage As Image = LoadImageWithoutFileLock(imagePath)
        If sourceImage Is Nothing Then
            Return Nothing
        End If

        Try
            Using cursorBitmap As New Bitmap(sourceImage)
                ' GetHicon makes a temporary icon; its bitmaps are copied out by GetIconInfo and
                ' the temporary icon is destroyed right after.
                Dim iconHandle As IntPtr = cursorBitmap.GetHicon()
                Dim iconInfo As New NativeIconInfo()
                Dim hasInfo As Boolean = GetIconInfo(iconHandle, iconInfo)
                DestroyIcon(iconHandle)
                If Not hasInfo Then
                    Return Nothing
                End If

                iconInfo.fIcon = False
                ' Integer division puts the hotspot at the centre: a 32x32 image gives (16,16), a
                ' 31x31 image gives (15,15).
                iconInfo.xHotspot = CUInt(cursorBitmap.Width \ 2)
                iconInfo.yHotspot = CUInt(cursorBitmap.Height \ 2)
                nativeHandle = CreateIconIndirect(iconInfo)
                ' CreateIconIndirect copies the bitmaps, so the ones GetIconInfo returned are
                ' freed whether or not the cursor was created.
                DeleteObject(iconInfo.hbmMask)
                DeleteObject(iconInfo.hbmColor)
            End Using

            If nativeHandle = IntPtr.Zero Then
                Return Nothing
            End If

            ' The Cursor wraps the handle; the handle itself stays in nativeHandle so the release
            ' methods can destroy it.
            Return New Cursor(nativeHandle)
        Catch ex As Exception
            Debug.WriteLine("Resize cursor not created: " & ex.Message)
            If nativeHandle <> IntPtr.Zero Then
                DestroyIcon(nativeHandle)
                nativeHandle = IntPtr.Zero
            End If
            Return Nothing
        Finally
            ' Runs on every path, including the early returns inside Using, so the loaded copy is
            ' always disposed.
            sourceImage.Dispose()
        End Try
    End Function

    Private Sub ReleaseVerticalResizeCursor()
        ' The managed wrapper is disposed first, then the native icon handle is destroyed; both
        ' fields are reset so a repeated call does nothing.
        If VerticalResizeCursor IsNot Nothing Then
            VerticalResizeCursor.Dispose()
            VerticalResizeCursor = Nothing
        End If

        If VerticalResizeCursorNativeHandle <> IntPtr.Zero Then
            DestroyIcon(VerticalResizeCursorNativeHandle)
            VerticalResizeCursorNativeHandle = IntPtr.Zero
        End If
    End Sub

    Private Sub ReleaseHorizontalResizeCursor()
        If HorizontalResizeCursor IsNot Nothing Then
            HorizontalResizeCursor.Dispose()
            HorizontalResizeCursor = Nothing
        End If

        If HorizontalResizeCursorNativeHandle <> IntPtr.Zero Then
            DestroyIcon(HorizontalResizeCursorNativeHandle)
            HorizontalResizeCursorNativeHandle = IntPtr.Zero
        End If
    End Sub

    ' ============================================================
    ' "Resize handle" helpers
    ' Used to hit-test and operate the runtime resize grip(s).
    ' ============================================================
    Private Function FindDeepestVisibleChildAtPoint(parentControl As Control, pointInsideParent As Point) As Control
        ' Walks down from parentControl, taking at each level the first visible child whose bounds
        ' hold the point. Index 0 is the topmost control in z-order, so overlapping children
        ' resolve to the one drawn on top. The floating button is skipped, so the result is
        ' whatever lies underneath it. When no child matches, the current control is returned.
        Dim controlIndex As Integer

        For controlIndex = 0 To parentControl.Controls.Count - 1
            Dim childControl As Control = parentControl.Controls(controlIndex)

            If childControl Is ImageButtonToggleWorkspaceFullScreen Then
                Continue For
            End If

            If childControl Is Nothing OrElse Not childControl.Visible Then
                Continue For
            End If

            If Not childControl.Bounds.Contains(pointInsideParent) Then
                Continue For
            End If

            ' Converts the point into the child's coordinates; e.g. (120,40) in a child at Left
            ' 100, Top 30 becomes (20,10).
            Dim pointInsideChild As New Point(pointInsideParent.X - childControl.Left, pointInsideParent.Y - childControl.Top)
            Return FindDeepestVisibleChildAtPoint(childControl, pointInsideChild)
        Next

        Return parentControl
    End Function

    Private Function ResolveSolidControlBackColor(sourceControl As Control) As Color
        ' Climbs the parent chain until a fully opaque BackColor is found; a Transparent or
        ' semi-transparent colour (alpha below 255) defers to its parent. The form's own BackColor
        ' is the result when none qualifies.
        Dim iteratorControl As Control = sourceControl

        While iteratorControl IsNot Nothing
            Dim colorCandidate As Color = iteratorControl.BackColor
            If colorCandidate.A = 255 Then
                Return colorCandidate
            End If
            iteratorControl = iteratorControl.Parent
        End While

        Return BackColor
    End Function

    Private Sub InitializeSettingsStorage()
        Dim settingsFolder As String = OMRUserStorage.IniFolder
        Dim settingsFilePath As String = OMRUserStorage.IniPath("OMRSheetDesigner.ini")

        ' Any failure (folder not creatable, unreadable file) leaves ProgramSettings as Nothing,
        ' which every restore and save method checks.
        Try
            Directory.CreateDirectory(settingsFolder)
            ProgramSettings = New SimpleIniFile(settingsFilePath)
            ProgramSettings.Load()
        Catch ex As Exception
            ProgramSettings = Nothing
        End Try
    End Sub

    Private Sub RestoreProgramSettings()
        ' Runs only once; the flag is set before any work so a re-entrant call during the restore
        ' returns at once.
        If IsInitialLayoutRestored Then
            Return
        End If

        IsInitialLayoutRestored = True

        If ProgramSettings Is Nothing Then
            ' Without settings, only the current workspace height is recorded and the button is
            ' placed at its default corner.
            LastNormalWorkspaceHeight = PanelWorkspace.Height
            PositionFloatingWorkspaceImage()
            Return
        End If

        ' Window state is applied before panel sizes because the panel clamps depend on
        ' ClientSize, which maximizing changes.
        RestoreWindowStateSetting()
        RestorePanelDimensionSettings()
        RestoreFloatingImageLocationSettings()

        Dim restoreFullScreen As Boolean = ProgramSettings.GetBoolean("Workspace", "IsFullScreen", False)
        ' Passes False so no save happens mid-restore; the single save at the end writes back the
        ' clamped values.
        SetWorkspaceFullScreen(restoreFullScreen, False)
        PositionFloatingWorkspaceImage()
        SaveProgramSettings()
    End Sub

    Private Sub RestoreWindowStateSetting()
        If ProgramSettings Is Nothing Then
            Return
        End If

        ' Missing key defaults to Maximized; any stored value other than "Maximized"
        ' (case-insensitive) restores a normal window.
        If String.Equals(ProgramSettings.GetString("Window", "State", "Maximized"), "Maximized", StringComparison.OrdinalIgnoreCase) Then
            WindowState = FormWindowState.Maximized
            Return
        End If

        WindowState = FormWindowState.Normal
    End Sub

    Private Sub RestorePanelDimensionSettings()
        If ProgramSettings Is Nothing Then
            Return
        End If

        Dim savedLeftWidth As Integer = ProgramSettings.GetInteger("Panels", "LeftWidth", PanelLeft.Width)
        Dim savedRightWidth As Integer = ProgramSettings.GetInteger("Panels", "RightWidth", PanelRight.Width)
        Dim savedBottomHeight As Integer = ProgramSettings.GetInteger("Panels", "BottomHeight", PanelBottom.Height)

        PanelLeft.Width = ClampInteger(savedLeftWidth, GetMinimumAllowedSidePanelWidth(PanelLeft), GetMaximumAllowedSidePanelWidth(SidePanelResizeTarget.LeftPanel))
        ' Layout is refreshed after the left width changes so the right panel's clamp is computed
        ' against the updated layout.
        PerformLayout()
        PanelRight.Width = ClampInteger(savedRightWidth, GetMinimumAllowedSidePanelWidth(PanelRight), GetMaximumAllowedSidePanelWidth(SidePanelResizeTarget.RightPanel))
        ' Bottom height is kept between max(18, MinimumSize.Height) and max(18, a third of the
        ' client height); with a 900-pixel client the upper limit is 300.
        PanelBottom.Height = ClampInteger(savedBottomHeight, Math.Max(18, PanelBottom.MinimumSize.Height), Math.Max(18, ClientSize.Height \ 3))
        PerformLayout()

        Dim hasSavedTopHeight As Boolean = ProgramSettings.ContainsKey("Panels", "TopHeight")
        Dim savedTopHeight As Integer = ProgramSettings.GetInteger("Panels", "TopHeight", PanelTop.Height)
        Dim savedWorkspaceHeight As Integer = ProgramSettings.GetInteger("Panels", "WorkspaceHeight", PanelWorkspace.Height)

        ' A saved top height wins. Otherwise the top panel absorbs the difference between the
        ' current and saved workspace heights: top 100, workspace 500, saved 450 gives a requested
        ' top of 150, shrinking the workspace by 50.
        If hasSavedTopHeight Then
            PanelTop.Height = ClampInteger(savedTopHeight, GetMinimumAllowedTopPanelHeight(), GetMaximumAllowedTopPanelHeight())
        ElseIf savedWorkspaceHeight > 0 Then
            Dim requestedTopHeight As Integer = PanelTop.Height + (PanelWorkspace.Height - savedWorkspaceHeight)
            PanelTop.Height = ClampInteger(requestedTopHeight, GetMinimumAllowedTopPanelHeight(), GetMaximumAllowedTopPanelHeight())
        End If

        PerformLayout()
        ' Recorded after layout so it matches the height the workspace actually received.
        LastNormalWorkspaceHeight = PanelWorkspace.Height
    End Sub

    Private Sub RestoreFloatingImageLocationSettings()
        If ProgramSettings Is Nothing Then
            Return
        End If

        ' Missing keys give no custom location and (0,0), so the default corner placement is used.
        HasCustomFloatingImageLocation = ProgramSettings.GetBoolean("FloatingButton", "HasCustomLocation", False)
        Dim savedLeft As Integer = ProgramSettings.GetInteger("FloatingButton", FloatingMagnifierIniLeftKey, 0)
        Dim savedTop As Integer = ProgramSettings.GetInteger("FloatingButton", FloatingMagnifierIniTopKey, 0)
        SavedFloatingImageLocation = New Point(savedLeft, savedTop)
    End Sub

    Private Sub SaveProgramSettings()
        If ProgramSettings Is Nothing Then
            Return
        End If

        Try
            Dim windowStateText As String = If(WindowState = FormWindowState.Maximized, "Maximized", "Normal")

            ' While full screen the workspace fills the form, so the last normal height is kept
            ' rather than overwritten.
            If Not IsWorkspaceFullScreen AndAlso PanelWorkspace.Height > 0 Then
                LastNormalWorkspaceHeight = PanelWorkspace.Height
            End If

            ' Fallback for the case where no normal height was ever recorded.
            If LastNormalWorkspaceHeight <= 0 Then
                LastNormalWorkspaceHeight = PanelWorkspace.Height
            End If

            If ImageButtonToggleWorkspaceFullScreen IsNot Nothing Then
                SavedFloatingImageLocation = ImageButtonToggleWorkspaceFullScreen.Location
            End If

            ProgramSettings.SetString("Window", "State", windowStateText)

            ' When the language bridge has not loaded, the previously saved code is written back
            ' instead of the bridge's current code.
            Dim languageCode As String = OMRLanguageBridge.CurrentLanguageCode
            If Not OMRLanguageBridge.IsLoaded Then
                languageCode = OMRLanguageBridge.GetSavedLanguageCode()
            End If
            ProgramSettings.SetString("Language", "Code", languageCode)

            ProgramSettings.SetInteger("Panels", "TopHeight", PanelTop.Height)
            ProgramSettings.SetInteger("Panels", "WorkspaceHeight", LastNormalWorkspaceHeight)
            ProgramSettings.SetInteger("Panels", "LeftWidth", PanelLeft.Width)
            ProgramSettings.SetInteger("Panels", "RightWidth", PanelRight.Width)
            ProgramSettings.SetInteger("Panels", "BottomHeight", PanelBottom.Height)
            ProgramSettings.SetBoolean("Workspace", "IsFullScreen", IsWorkspaceFullScreen)
            ProgramSettings.SetBoolean("FloatingButton", "HasCustomLocation", HasCustomFloatingImageLocation)
            ProgramSettings.SetInteger("FloatingButton", FloatingMagnifierIniLeftKey, SavedFloatingImageLocation.X)
            ProgramSettings.SetInteger("FloatingButton", FloatingMagnifierIniTopKey, SavedFloatingImageLocation.Y)
            ProgramSettings.SetInteger("FloatingButton", "Size", FloatingImageButtonSize)
            ' Any failure while writing is discarded, so the resize and drag handlers that call
            ' this continue unaffected.
            ProgramSettings.Save()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub LoadWorkspaceFullscreenImages()
        Dim expandImagePath As String = Path.Combine(AppContext.BaseDirectory, "Icons", "workspace_fullscreen_expand.png")
        Dim restoreImagePath As String = Path.Combine(AppContext.BaseDirectory, "Icons", "workspace_fullscreen_restore.png")

        ' Either image is Nothing when its file is missing or unreadable; the button then shows no
        ' image.
        WorkspaceFullscreenExpandImage = LoadImageWithoutFileLock(expandImagePath)
        WorkspaceFullscreenRestoreImage = LoadImageWithoutFileLock(restoreImagePath)
    End Sub

    Private Function LoadImageWithoutFileLock(imagePath As String) As Image
        ' Returns Nothing for a missing or undecodable file instead of throwing.
        If Not File.Exists(imagePath) Then
            Return Nothing
        End If

        Try
            ' FileShare.ReadWrite lets other processes keep the file open for writing while it is
            ' read.
            Using imageStream As New FileStream(imagePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Using sourceImage As Image = Image.FromStream(imageStream)
                    ' Image.FromStream needs its stream kept open for the image's lifetime;
                    ' copying into a new Bitmap detaches it, so both the stream and the source can
                    ' be closed here.
                    Return New Bitmap(sourceImage)
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub CreateFloatingWorkspaceImageButton()
        ' The button is added directly to the form, not to a panel, so it can float over any panel
        ' and stay in place when panels are hidden.
        ImageButtonToggleWorkspaceFullScreen = New HighQualityImageButton()
        FloatingButtonToolTip = New ToolTip()

        With ImageButtonToggleWorkspaceFullScreen
            .Name = "ImageButtonToggleWorkspaceFullScreen"
            .Size = New Size(FloatingImageButtonSize, FloatingImageButtonSize)
            .BackColor = BackColor
            ' Starts hidden; this code never sets Visible to True.
            .Visible = False
            .Cursor = Cursors.Hand
            .TabStop = False
            .AccessibleName = "Toggle workspace full-screen mode"
            .Margin = New Padding(0)
        End With

        AddHandler ImageButtonToggleWorkspaceFullScreen.Click, AddressOf ImageButtonToggleWorkspaceFullScreen_Click
        AddHandler ImageButtonToggleWorkspaceFullScreen.MouseDown, AddressOf ImageButtonToggleWorkspaceFullScreen_MouseDown
        AddHandler ImageButtonToggleWorkspaceFullScreen.MouseMove, AddressOf ImageButtonToggleWorkspaceFullScreen_MouseMove
        AddHandler ImageButtonToggleWorkspaceFullScreen.MouseUp, AddressOf ImageButtonToggleWorkspaceFullScreen_MouseUp
        AddHandler ImageButtonToggleWorkspaceFullScreen.MouseCaptureChanged, AddressOf ImageButtonToggleWorkspaceFullScreen_MouseCaptureChanged

        Controls.Add(ImageButtonToggleWorkspaceFullScreen)
        ' Image and position are set before the button is brought to the front of the form's
        ' z-order.
        UpdateFloatingWorkspaceImage()
        PositionFloatingWorkspaceImage()
        ImageButtonToggleWorkspaceFullScreen.BringToFront()
    End Sub

    Private Sub UpdateFloatingWorkspaceImage()
        If ImageButtonToggleWorkspaceFullScreen Is Nothing Then
            Return
        End If

        ' In full screen the button offers the restore image and text; otherwise it offers the
        ' expand image and text.
        If IsWorkspaceFullScreen Then
            ImageButtonToggleWorkspaceFullScreen.Image = WorkspaceFullscreenRestoreImage
            ImageButtonToggleWorkspaceFullScreen.AccessibleDescription = "Restore the normal interface layout"
            If FloatingButtonToolTip IsNot Nothing Then
                FloatingButtonToolTip.SetToolTip(ImageButtonToggleWorkspaceFullScreen, OMRLanguageBridge.T("ToolTips.ImageButtonToggleWorkspaceFullScreen", "Restore workspace"))
                Return
            End If
        Else
            ImageButtonToggleWorkspaceFullScreen.Image = WorkspaceFullscreenExpandImage
            ImageButtonToggleWorkspaceFullScreen.AccessibleDescription = "Expand the workspace"
            If FloatingButtonToolTip IsNot Nothing Then
                FloatingButtonToolTip.SetToolTip(ImageButtonToggleWorkspaceFullScreen, OMRLanguageBridge.T("ToolTips.ImageButtonToggleWorkspaceFullScreen", "Expand workspace"))
            End If
        End If
    End Sub

    Private Sub PositionFloatingWorkspaceImage()
        If ImageButtonToggleWorkspaceFullScreen Is Nothing Then
            Return
        End If

        ' A user-dragged position is reused but clamped to the current client area, so a saved
        ' spot that no longer fits moves inside the form.
        If HasCustomFloatingImageLocation Then
            ApplyClampedFloatingImageLocation(SavedFloatingImageLocation)
            Return
        End If

        Dim targetLeft As Integer
        Dim targetTop As Integer

        ' Default spot is the bottom-right corner inset by the margin, of the form when the right
        ' panel is hidden and of the right panel otherwise. With a 1200x800 client, a 48-pixel
        ' button and a 12-pixel margin it lands at (1140,740).
        If IsWorkspaceFullScreen OrElse Not PanelRight.Visible Then
            targetLeft = ClientSize.Width - ImageButtonToggleWorkspaceFullScreen.Width - FloatingImageButtonMargin
            targetTop = ClientSize.Height - ImageButtonToggleWorkspaceFullScreen.Height - FloatingImageButtonMargin
        Else
            ' Converts the right panel's origin through screen coordinates into form coordinates,
            ' since the panel may be nested.
            Dim rightPanelOrigin As Point = PointToClient(PanelRight.PointToScreen(Point.Empty))
            targetLeft = rightPanelOrigin.X + PanelRight.ClientSize.Width - ImageButtonToggleWorkspaceFullScreen.Width - FloatingImageButtonMargin
            targetTop = rightPanelOrigin.Y + PanelRight.ClientSize.Height - ImageButtonToggleWorkspaceFullScreen.Height - FloatingImageButtonMargin
        End If

        ApplyClampedFloatingImageLocation(New Point(targetLeft, targetTop))
        ' ApplyClampedFloatingImageLocation has already stored this default spot in
        ' SavedFloatingImageLocation; the flag marks it as not user-chosen.
        HasCustomFloatingImageLocation = False
    End Sub

    Private Sub ApplyClampedFloatingImageLocation(requestedLocation As Point)
        If ImageButtonToggleWorkspaceFullScreen Is Nothing Then
            Return
        End If

        ' Math.Max(0, ...) keeps the range valid when the form is narrower or shorter than the
        ' button. With a 1000x800 client and a 48-pixel button, a request of (-20,900) becomes
        ' (0,752).
        Dim maximumLeft As Integer = Math.Max(0, ClientSize.Width - ImageButtonToggleWorkspaceFullScreen.Width)
        Dim maximumTop As Integer = Math.Max(0, ClientSize.Height - ImageButtonToggleWorkspaceFullScreen.Height)
        Dim clampedLeft As Integer = ClampInteger(requestedLocation.X, 0, maximumLeft)
        Dim clampedTop As Integer = ClampInteger(requestedLocation.Y, 0, maximumTop)

        ImageButtonToggleWorkspaceFullScreen.Location = New Point(clampedLeft, clampedTop)
        ' Every placement is stored, so SaveProgramSettings writes the position the user actually
        ' sees.
        SavedFloatingImageLocation = ImageButtonToggleWorkspaceFullScreen.Location
        UpdateFloatingImageSurfaceColor()
        ImageButtonToggleWorkspaceFullScreen.BringToFront()
    End Sub

    Private Sub ImageButtonToggleWorkspaceFullScreen_Click(sender As Object, e As EventArgs)
        ' Consumes the flag set by a Ctrl-drag so the click raised by that drag's mouse-up is
        ' ignored.
        If SuppressNextWorkspaceToggleClick Then
            SuppressNextWorkspaceToggleClick = False
            Return
        End If

        SetWorkspaceFullScreen(Not IsWorkspaceFullScreen, True)
    End Sub

    Private Sub SetWorkspaceFullScreen(fullScreenEnabled As Boolean, saveSettingsAfterChange As Boolean)
        ' Any active drag is ended first so its mouse capture and state do not carry across the
        ' panel layout change.
        If IsTopPanelResizeActive Then
            FinishTopPanelResize()
        End If

        If ActiveSidePanelResizeTarget <> SidePanelResizeTarget.None Then
            FinishSidePanelResize()
        End If

        If IsFloatingImageDragActive Then
            FinishFloatingImageDrag(False)
        End If

        ' The normal workspace height is captured while the panels are still visible, before full
        ' screen hides them.
        If fullScreenEnabled AndAlso Not IsWorkspaceFullScreen AndAlso PanelWorkspace.Height > 0 Then
            LastNormalWorkspaceHeight = PanelWorkspace.Height
        End If

        IsWorkspaceFullScreen = fullScreenEnabled

        ' Layout is suspended so hiding or re-docking several panels produces one layout pass
        ' instead of one per change.
        SuspendLayout()
        Try
            If IsWorkspaceFullScreen Then
                PanelTop.Visible = False
                PanelLeft.Visible = False
                PanelRight.Visible = False
                PanelBottom.Visible = False
                LabelTopWorkspaceResizeHandle.Visible = False

                If RuntimeLeftWorkspaceResizeHandle IsNot Nothing Then
                    RuntimeLeftWorkspaceResizeHandle.Visible = False
                End If

                If RuntimeRightWorkspaceResizeHandle IsNot Nothing Then
                    RuntimeRightWorkspaceResizeHandle.Visible = False
                End If

                PanelWorkspace.Dock = DockStyle.Fill
                PanelWorkspace.BringToFront()
            Else
                ' Docking is re-assigned for each panel before the panels are shown again, so they
                ' return to their edges around the filling workspace.
                PanelTop.Dock = DockStyle.Top
                PanelBottom.Dock = DockStyle.Bottom
                PanelLeft.Dock = DockStyle.Left
                PanelRight.Dock = DockStyle.Right
                PanelWorkspace.Dock = DockStyle.Fill

                PanelTop.Visible = True
                PanelLeft.Visible = True
                PanelRight.Visible = True
                PanelBottom.Visible = True
                LabelTopWorkspaceResizeHandle.Visible = True

                If RuntimeLeftWorkspaceResizeHandle IsNot Nothing Then
                    RuntimeLeftWorkspaceResizeHandle.Visible = True
                End If

                If RuntimeRightWorkspaceResizeHandle IsNot Nothing Then
                    RuntimeRightWorkspaceResizeHandle.Visible = True
                End If
            End If
        Finally
            ' Runs even if a step above throws, so layout is always resumed and the button stays
            ' correct for the mode now set.
            ResumeLayout(True)
            PerformLayout()

            If Not IsWorkspaceFullScreen AndAlso PanelWorkspace.Height > 0 Then
                LastNormalWorkspaceHeight = PanelWorkspace.Height
            End If

            UpdateFloatingWorkspaceImage()
            PositionFloatingWorkspaceImage()
            ImageButtonToggleWorkspaceFullScreen.BringToFront()
        End Try

        ' Restore passes False here because it saves once itself after all settings are applied.
        If saveSettingsAfterChange Then
            SaveProgramSettings()
        End If
    End Sub

    Private Sub ImageButtonToggleWorkspaceFullScreen_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only Ctrl plus left button starts a drag; a plain click falls through to the Click
        ' handler and toggles full screen.
        If e.Button = MouseButtons.Left AndAlso (Control.ModifierKeys And Keys.Control) = Keys.Control Then
            IsFloatingImageDragActive = True
            SuppressNextWorkspaceToggleClick = True
            FloatingImageDragOffset = e.Location
            HasCustomFloatingImageLocation = True
            ' Capturing the mouse keeps move and up events coming to the button while the pointer
            ' is outside it.
            ImageButtonToggleWorkspaceFullScreen.Capture = True
            ImageButtonToggleWorkspaceFullScreen.Cursor = Cursors.SizeAll
            ImageButtonToggleWorkspaceFullScreen.BringToFront()
        End If
    End Sub

    Private Sub ImageButtonToggleWorkspaceFullScreen_MouseMove(sender As Object, e As MouseEventArgs)
        If Not IsFloatingImageDragActive Then
            Return
        End If

        ' If the left button was released without a MouseUp reaching the button, the drag ends and
        ' is saved here.
        If (Control.MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then
            FinishFloatingImageDrag(True)
            Return
        End If

        ' The pointer position is read from the screen, not from e.Location, because the button
        ' moves under the pointer during the drag. With the pointer at (500,300) on the form and
        ' an offset of (10,12), the button moves to (490,288).
        Dim pointerOnForm As Point = PointToClient(Cursor.Position)
        Dim requestedLeft As Integer = pointerOnForm.X - FloatingImageDragOffset.X
        Dim requestedTop As Integer = pointerOnForm.Y - FloatingImageDragOffset.Y
        ApplyClampedFloatingImageLocation(New Point(requestedLeft, requestedTop))
    End Sub

    Private Sub ImageButtonToggleWorkspaceFullScreen_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left AndAlso IsFloatingImageDragActive Then
            FinishFloatingImageDrag(True)
        End If
    End Sub

    Private Sub ImageButtonToggleWorkspaceFullScreen_MouseCaptureChanged(sender As Object, e As EventArgs)
        ' Loss of capture ends the drag; e.g. another window taking the mouse still saves the
        ' position reached.
        If IsFloatingImageDragActive AndAlso Not ImageButtonToggleWorkspaceFullScreen.Capture Then
            FinishFloatingImageDrag(True)
        End If
    End Sub

    Private Sub FinishFloatingImageDrag(savePositionAfterDrag As Boolean)
        If Not IsFloatingImageDragActive Then
            Return
        End If

        ' The flag is cleared before capture is released, so the MouseCaptureChanged raised by
        ' that release returns without finishing twice.
        IsFloatingImageDragActive = False
        SavedFloatingImageLocation = ImageButtonToggleWorkspaceFullScreen.Location
        HasCustomFloatingImageLocation = True

        If ImageButtonToggleWorkspaceFullScreen.Capture Then
            ImageButtonToggleWorkspaceFullScreen.Capture = False
        End If

        ImageButtonToggleWorkspaceFullScreen.Cursor = Cursors.Hand

        If savePositionAfterDrag Then
            SaveProgramSettings()
        End If

        ' The suppression flag is cleared later, not here, so the Click raised after this mouse-up
        ' is still swallowed.
        ScheduleWorkspaceToggleSuppressionReset()
    End Sub

    Private Sub ScheduleWorkspaceToggleSuppressionReset()
        Try
            ' The reset is posted to the message queue so it runs after the current mouse message
            ' is done; the flag cannot linger if no Click arrives. BeginInvoke throws when the
            ' window handle does not exist yet, and the flag is then cleared at once.
            BeginInvoke(New Action(Sub() SuppressNextWorkspaceToggleClick = False))
        Catch ex As Exception
            SuppressNextWorkspaceToggleClick = False
        End Try
    End Sub

    Private Sub LoadVerticalResizeCursor()
        ' Any previous cursor and its native handle are released first so reloading does not leak
        ' them.
        ReleaseVerticalResizeCursor()

        Dim cursorImagePath As String = ResolveResizeCursorImagePath(VerticalResizeCursorImageFileName)
        ' No path found leaves the cursor as Nothing, and ApplyVerticalResizeCursor then uses
        ' Cursors.SizeNS.
        If Not String.IsNullOrWhiteSpace(cursorImagePath) Then
            VerticalResizeCursor = CreateCursorFromPng(cursorImagePath, VerticalResizeCursorNativeHandle)
        End If
    End Sub

    Private Sub LoadHorizontalResizeCursor()
        ReleaseHorizontalResizeCursor()

        Dim cursorImagePath As String = ResolveResizeCursorImagePath(HorizontalResizeCursorImageFileName)
        If Not String.IsNullOrWhiteSpace(cursorImagePath) Then
            HorizontalResizeCursor = CreateCursorFromPng(cursorImagePath, HorizontalResizeCursorNativeHandle)
        End If
    End Sub

    Private Function ResolveResizeCursorImagePath(imageFileName As String) As String
        ' Returns an empty string for a blank name or when no folder holds the file; callers treat
        ' that as "use the stock cursor".
        If String.IsNullOrWhiteSpace(imageFileName) Then
            Return String.Empty
        End If

        ' Folders are searched in order: Icons under the application folder, the application
        ' folder, then an Icons folder three levels above it. The first match wins.
        Dim candidateFolders As String() = New String() {
            Path.Combine(AppContext.BaseDirectory, "Icons"),
            AppContext.BaseDirectory,
            Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "Icons"))
        }

        For Each candidateFolder As String In candidateFolders
            If String.IsNullOrWhiteSpace(candidateFolder) OrElse Not Directory.Exists(candidateFolder) Then
                Continue For
            End If

            Dim directPath As String = Path.Combine(candidateFolder, imageFileName)
            If File.Exists(directPath) Then
                Return directPath
            End If

            ' Second pass matches the file name case-insensitively, for file systems where the
            ' direct path lookup is case-sensitive.
            For Each pngFilePath As String In Directory.GetFiles(candidateFolder, "*.png")
                If String.Equals(Path.GetFileName(pngFilePath), imageFileName, StringComparison.OrdinalIgnoreCase) Then
                    Return pngFilePath
                End If
            Next
        Next

        Return String.Empty
    End Function

    Private Sub ApplyVerticalResizeCursor()
        If VerticalResizeCursor IsNot Nothing Then
            LabelTopWorkspaceResizeHandle.Cursor = VerticalResizeCursor
            Return
        End If

        LabelTopWorkspaceResizeHandle.Cursor = Cursors.SizeNS
    End Sub

    Private Sub ApplyHorizontalResizeCursor(resizeHandle As Control)
        If resizeHandle Is Nothing Then
            Return
        End If

        If HorizontalResizeCursor IsNot Nothing Then
            resizeHandle.Cursor = HorizontalResizeCursor
            Return
        End If

        resizeHandle.Cursor = Cursors.SizeWE
    End Sub

    Private Sub ConfigureTopWorkspaceResizeHandle()
        ' The handle shows the default cursor until hovered; MouseEnter then switches it to the
        ' resize cursor.
        LabelTopWorkspaceResizeHandle.Cursor = Cursors.Default
        AddHandler LabelTopWorkspaceResizeHandle.MouseEnter, AddressOf LabelTopWorkspaceResizeHandle_MouseEnter
        AddHandler LabelTopWorkspaceResizeHandle.MouseLeave, AddressOf LabelTopWorkspaceResizeHandle_MouseLeave
        AddHandler LabelTopWorkspaceResizeHandle.MouseDown, AddressOf LabelTopWorkspaceResizeHandle_MouseDown
        AddHandler LabelTopWorkspaceResizeHandle.MouseMove, AddressOf LabelTopWorkspaceResizeHandle_MouseMove
        AddHandler LabelTopWorkspaceResizeHandle.MouseUp, AddressOf LabelTopWorkspaceResizeHandle_MouseUp
        AddHandler LabelTopWorkspaceResizeHandle.MouseCaptureChanged, AddressOf LabelTopWorkspaceResizeHandle_MouseCaptureChanged
    End Sub

    Private Sub LabelTopWorkspaceResizeHandle_MouseEnter(sender As Object, e As EventArgs)
        ApplyVerticalResizeCursor()
    End Sub

    Private Sub LabelTopWorkspaceResizeHandle_MouseLeave(sender As Object, e As EventArgs)
        ' During a drag the resize cursor is kept even when the pointer leaves the thin handle.
        If Not IsTopPanelResizeActive Then
            LabelTopWorkspaceResizeHandle.Cursor = Cursors.Default
        End If
    End Sub

    Private Sub LabelTopWorkspaceResizeHandle_MouseDown(sender As Object, e As MouseEventArgs)
        ' Resizing is disabled in full screen because the top panel and handle are hidden.
        If e.Button <> MouseButtons.Left OrElse IsWorkspaceFullScreen Then
            Return
        End If

        IsTopPanelResizeActive = True
        ' Screen coordinates are used because the handle moves with the panel it resizes, so
        ' positions relative to the handle would shift during the drag.
        TopPanelResizeStartScreenY = Cursor.Position.Y
        TopPanelResizeStartHeight = PanelTop.Height
        LabelTopWorkspaceResizeHandle.Capture = True
        ApplyVerticalResizeCursor()
    End Sub

    Private Sub LabelTopWorkspaceResizeHandle_MouseMove(sender As Object, e As MouseEventArgs)
        If Not IsTopPanelResizeActive Then
            Return
        End If

        If (Control.MouseButtons And MouseButtons.Left) <> MouseButtons.Left Then
            FinishTopPanelResize()
            Return
        End If

        Dim currentScreenY As Integer = Cursor.Position.Y
        Dim verticalDelta As Integer = currentScreenY - TopPanelResizeStartScreenY
        ' The height is measured from the drag start: start height 120, start Y 400 and current Y
        ' 430 request 150, which is then clamped between the minimum and maximum allowed heights.
        Dim requestedHeight As Integer = TopPanelResizeStartHeight + verticalDelta
        Dim minimumAllowedHeight As Integer = GetMinimumAllowedTopPanelHeight()
        Dim maximumAllowedHeight As Integer = GetMaximumAllowedTopPanelHeight()
        Dim clampedHeight As Integer = ClampInteger(requestedHeight, minimumAllowedHeight, maximumAllowedHeight)

        ' Only a real change triggers layout. The parent is laid out at once so the workspace
        ' height recorded next reflects the new top height.
        If PanelTop.Height <> clampedHeight Then
            PanelTop.Height = clampedHeight
            PanelTop.Parent.PerformLayout()
            LastNormalWorkspaceHeight = PanelWorkspace.Height
            PositionFloatingWorkspaceImage()
        End If
    End Sub

    Private Sub LabelTopWorkspaceResizeHandle_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            FinishTopPanelResize()
        End If
    End Sub

    Private Sub LabelTopWorkspaceResizeHandle_MouseCaptureChanged(sender As Object, e As EventArgs)
        If IsTopPanelResizeActive AndAlso Not LabelTopWorkspaceResizeHandle.Capture Then
            FinishTopPanelResize()
        End If
    End Sub

    ''' <summary>
    ''' The guard makes repeated calls harmless; mouse-up, capture loss and the full-screen switch
    ''' can each reach here.
    ''' </summary>
    Private Sub FinishTopPanelResize()
        If Not IsTopPanelResizeActive Then
            Return
        End If

        ' The flag is cleared before capture is released, so the MouseCaptureChanged raised by
        ' that release returns early.
        IsTopPanelResizeActive = False
        LastNormalWorkspaceHeight = PanelWorkspace.Height

        If LabelTopWorkspaceResizeHandle.Capture Then
            LabelTopWorkspaceResizeHandle.Capture = False
        End If

        UpdateResizeHandleCursorAfterDragging()
        SaveProgramSettings()
    End Sub

    ' After a drag has ended, shows the resize cursor again only
    '  if the pointer is still over the resize handle.
    Private Sub UpdateResizeHandleCursorAfterDragging()
        ' The pointer is converted into the handle's coordinates to test whether it still lies
        ' over the handle.
        Dim pointerOnControl As Point = LabelTopWorkspaceResizeHandle.PointToClient(Cursor.Position)

        If LabelTopWorkspaceResizeHandle.ClientRectangle.Contains(pointerOnControl) Then
            ApplyVerticalResizeCursor()
            Return
        End If

        LabelTopWorkspaceResizeHandle.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The floor is 60 pixels unless the panel's MinimumSize is larger; a MinimumSize of 80 gives
    ''' 80.
    ''' </summary>
    Private Function GetMinimumAllowedTopPanelHeight() As Integer
        ' Keep the resize grip safely above the workspace without collapsing it entirely.
        Return Math.Max(60, PanelTop.MinimumSize.Height)
    End Function

    Private Function GetMaximumAllowedTopPanelHeight() As Integer
        ' Called first so the initial top and workspace heights used below are set.
        CaptureInitialResizeReference()

        Dim splitContainer As Control = PanelTop.Parent

        Dim bottomPanelHeight As Integer = 0
        If PanelBottom.Visible Then
            bottomPanelHeight = PanelBottom.Height
        End If

        Dim resizeHandleHeight As Integer = 0
        If LabelTopWorkspaceResizeHandle.Visible Then
            resizeHandleHeight = LabelTopWorkspaceResizeHandle.Height
        End If

        ' The layout limit leaves at least 260 pixels (or the workspace's MinimumSize) for the
        ' workspace below the top panel, bottom panel and handle. Hidden bottom panels and handles
        ' count as zero.
        Dim minimumWorkspaceHeight As Integer = Math.Max(260, PanelWorkspace.MinimumSize.Height)
        Dim heightSafeMaximum As Integer = splitContainer.ClientSize.Height - bottomPanelHeight - resizeHandleHeight - minimumWorkspaceHeight

        ' The handle may move down from its initial position by at most
        '   10% of the initial workspace height.
        Dim percentageWorkspaceMargin As Integer = Math.Max(1, CInt(Math.Floor(InitialWorkspaceHeight * 0.1)))
        ' With an initial workspace of 500 and an initial top height of 120, the margin is 50 and
        ' this limit is 170. With a 900-pixel parent, a 100-pixel bottom panel and a 6-pixel
        ' handle, the layout limit is 534, so 170 applies.
        Dim allowedHandleShift As Integer = InitialTopPanelHeight + percentageWorkspaceMargin

        ' Choose the smaller of (layout safety limit OR preserved handle limit)
        Dim effectiveMaximum As Integer = Math.Min(heightSafeMaximum, allowedHandleShift)

        ' The minimum height wins if the limits fall below it, so the clamp range never inverts.
        Return Math.Max(GetMinimumAllowedTopPanelHeight(), effectiveMaximum)
    End Function


End Class
