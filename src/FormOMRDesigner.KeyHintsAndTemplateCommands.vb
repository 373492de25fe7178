' Builds and shows keyboard modifier hint badges (Ctrl, Alt, Shift) whose visibility a timer
' recomputes from the active tools and workspace. It also wires the multi-model grading session
' command onto an existing button and switches the workspace between a "no template" message and
' the live designer surfaces. Badge icons are cropped to their opaque content and then redrawn
' into a new bitmap on every resize. Each rendered bitmap is tracked per picture box in
' OMRHintsRenderedImages, so the previous one is disposed when replaced and all are released when
' the form closes. SetDesignerEditingEnabled and ShowTemplateDesignerSurface both go through
' EnsureOMRPageDesignerIsAvailable, which finds or creates the page designer and selects the tab
' matching the open template.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public Class FormOMRDesigner
    Inherits Form

    ' Icon art that is not in the repository: the main form's *Base64 icon constants that have none
    ' stand on this 1x1 transparent PNG.
    Private Const BlankPlaceholderIconBase64 As String = "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAAC0lEQVR4nGNgAAIAAAUAAXpeqz8AAAAASUVORK5CYII="
    ''' <summary>
    ''' Both snap icon constants point at the same placeholder, so the active and inactive snap
    ''' states have identical art here.
    ''' </summary>
    Private Const EmbeddedObjectSnapIconBase64 As String = BlankPlaceholderIconBase64
    Private Const EmbeddedObjectSnapActiveIconBase64 As String = BlankPlaceholderIconBase64
    ''' <summary>
    ''' Read by OMRHints_Refresh: outside the question paper workspace, the Alt hint is shown when
    ''' this button exists, is not disposed and reports IsActive.
    ''' </summary>
    Private _omrObjectSnapButton As OMRObjectSnapToggleButton
    Private _omrObjectSnapAltFilter As OMRObjectSnapAltMessageFilter
    Private _omrObjectSnapAltPhysicalDown As Boolean
    Private _omrObjectSnapManuallyEnabled As Boolean
    Private _omrObjectSnapStateHooked As Boolean
    Private _omrObjectSnapVisualInitialized As Boolean
    Private _omrObjectSnapVisualEnabled As Boolean
    Private _omrObjectSnapVisualMode As OMRObjectSnapMode
    ''' <summary>
    ''' Created by EnsureNoTemplateMessagePanel at most once; a non-Nothing value is what stops a
    ''' second panel from being added to PanelWorkspace.
    ''' </summary>
    Private PanelNoTemplateMessage As Panel
    Private LabelNoTemplateMessage As Label
    Private OMRRESTORE_CommandInstalled As Boolean
    Private OMRRESTORE_LastObservedTemplateProject As OMRTemplateProject

    ''' <summary>
    ''' Searches the whole control tree, nested containers included, and returns the first match
    ''' only if it is a PictureBox; no match or another control type gives Nothing.
    ''' </summary>
    Private Function OMRHints_FindPicture(controlName As String) As PictureBox
        Dim found = Me.Controls.Find(controlName, True)
        If found Is Nothing OrElse found.Length = 0 Then Return Nothing
        Return TryCast(found(0), PictureBox)
    End Function

    ''' <summary>
    ''' Loads the badge icon from the Icons folder beside the executable, or falls back to the
    ''' picture's current image, crops it to its opaque content and installs it as the displayed
    ''' image.
    ''' </summary>
    Private Sub OMRHints_InstallReadableBadge(picture As PictureBox, fileName As String, keyCaption As String)
        If picture Is Nothing OrElse picture.IsDisposed Then Return

        Dim cropped As Bitmap = Nothing
        Try
            Dim iconPath = Path.Combine(AppContext.BaseDirectory, "Icons", fileName)
            ' Captured before any change so the fallback branch can still copy the image the
            ' picture box already holds.
            Dim source = picture.Image

            If File.Exists(iconPath) Then
                ' Image.FromFile keeps the file open while the image lives; copying into a new
                ' Bitmap and disposing both sources releases the file and leaves an independent
                ' cropped copy.
                Using sourceImage = Image.FromFile(iconPath)
                    Using sourceBitmap As New Bitmap(sourceImage)
                        cropped = OMRHints_CreateTightlyCroppedIcon(sourceBitmap)
                    End Using
                End Using
            ElseIf source IsNot Nothing Then
                Using sourceBitmap As New Bitmap(source)
                    cropped = OMRHints_CreateTightlyCroppedIcon(sourceBitmap)
                End Using
            End If

            picture.SizeMode = PictureBoxSizeMode.Zoom
            picture.AccessibleName = keyCaption & " keyboard modifier hint"
            ' When neither the file nor a current image exists, cropped stays Nothing and the
            ' picture keeps its image, with only its size mode and accessible name changed.
            If cropped IsNot Nothing Then
                picture.Image = cropped
                OMRHintsRenderedImages(picture) = cropped
                ' Ownership has moved to OMRHintsRenderedImages, so clearing the local stops
                ' Finally from disposing the image the picture box is now showing.
                cropped = Nothing
            End If
        Catch ex As Exception
            ' On any load or crop failure the picture still gets Zoom sizing and its existing
            ' image is left in place.
            picture.SizeMode = PictureBoxSizeMode.Zoom
        Finally
            If cropped IsNot Nothing Then cropped.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the rectangle found by OMRHints_OpaqueBounds onto a transparent 32-bit ARGB
    ''' bitmap of exactly that size, so the result has no empty margin. The destination matches the
    ''' source rectangle pixel for pixel, so this is a one-to-one copy. The Max(1, ...) guards keep
    ''' the bitmap size valid.
    ''' </summary>
    Private Shared Function OMRHints_CreateTightlyCroppedIcon(source As Bitmap) As Bitmap
        Dim contentBounds = OMRHints_OpaqueBounds(source)
        Dim cropped As New Bitmap(Math.Max(1, contentBounds.Width), Math.Max(1, contentBounds.Height), Imaging.PixelFormat.Format32bppArgb)
        Using gfx As Graphics = Graphics.FromImage(cropped)
            gfx.Clear(Color.Transparent)
            gfx.InterpolationMode = InterpolationMode.HighQualityBicubic
            gfx.DrawImage(source, New Rectangle(0, 0, cropped.Width, cropped.Height), contentBounds, GraphicsUnit.Pixel)
        End Using

        Return cropped
    End Function


    ''' <summary>
    ''' Redraws on every resize so the badge bitmap always matches the control's current pixel size.
    ''' </summary>
    Private Sub OMRHints_BadgeSizeChanged(sender As Object, e As EventArgs)
        OMRHints_RedrawBadge(TryCast(sender, PictureBox))
    End Sub

    Private Sub OMRHints_RedrawBadge(picture As PictureBox)
        ' A zero or negative size cannot make a useful bitmap, so drawing waits until layout gives
        ' the control real dimensions.
        If picture Is Nothing OrElse picture.IsDisposed OrElse picture.Width <= 0 OrElse picture.Height <= 0 Then Return

        Dim keyName As String = String.Empty
        ' Only the three known hint pictures are drawn, and the match also picks the label text;
        ' any other picture box is left untouched.
        If picture Is OMRHintsCtrlPicture Then
            keyName = "Ctrl"
        ElseIf picture Is OMRHintsAltPicture Then
            keyName = "Alt"
        ElseIf picture Is OMRHintsShiftPicture Then
            keyName = "Shift"
        Else
            Return
        End If

        Dim badge As Bitmap = Nothing
        Try
            badge = New Bitmap(Math.Max(1, picture.Width), Math.Max(1, picture.Height))
            Using gfx As Graphics = Graphics.FromImage(badge)
                gfx.SmoothingMode = SmoothingMode.HighQuality
                gfx.InterpolationMode = InterpolationMode.HighQualityBicubic
                gfx.PixelOffsetMode = PixelOffsetMode.HighQuality
                gfx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                gfx.Clear(Color.Transparent)

                Dim originalIcon As Image = Nothing
                ' The source icon comes from OMRHintsOriginalIcons, not picture.Image, which by
                ' now holds an earlier rendered badge; with no entry only the label is drawn.
                OMRHintsOriginalIcons.TryGetValue(picture, originalIcon)

                ' Below 94 px the badge shows the icon alone, centered; from 94 px up the icon
                ' sits at the left and the key name follows it.
                Dim showText = picture.Width >= 94
                ' arrowRight is the left edge of the text area: 5 px when there is no icon,
                ' otherwise just past the icon.
                Dim arrowRight = 5
                If originalIcon IsNot Nothing Then
                    Dim opaqueBounds = OMRHints_OpaqueBounds(originalIcon)
                    Dim availableHeight = Math.Max(1, picture.Height - 6)
                    ' With text, the icon gets at most 42% of the width, capped at 64 px. For
                    ' example, width 120 gives CInt(50.4) = 50 before the cap.
                    Dim availableWidth = If(showText, Math.Min(64, CInt(picture.Width * 0.42)), picture.Width - 6)
                    ' One scale factor for both axes keeps the icon's aspect ratio, and the
                    ' smaller ratio makes it fit both limits. Example: a 40x20 opaque area in a
                    ' 120x30 badge gives a height ratio of 24/20 = 1.2 and a width ratio of 50/40
                    ' = 1.25. So 1.2 wins and the icon is drawn 48x24.
                    Dim ratio = Math.Min(availableHeight / Math.Max(1, opaqueBounds.Height), CDbl(Math.Max(1, availableWidth)) / Math.Max(1, opaqueBounds.Width))
                    Dim iconWidth = Math.Max(1, CInt(Math.Round(opaqueBounds.Width * ratio)))
                    Dim iconHeight = Math.Max(1, CInt(Math.Round(opaqueBounds.Height * ratio)))
                    ' With text the icon is pinned 6 px from the left; without text it is centered
                    ' horizontally. Vertical centering uses integer division, so the 120x30
                    ' example gets iconY (30 - 24) \ 2 = 3.
                    Dim iconX = If(showText, 6, Math.Max(0, (picture.Width - iconWidth) \ 2))
                    Dim iconY = Math.Max(0, (picture.Height - iconHeight) \ 2)
                    ' Drawing only the opaque source rectangle keeps transparent margins in the
                    ' icon file from shrinking the visible symbol.
                    gfx.DrawImage(originalIcon, New Rectangle(iconX, iconY, iconWidth, iconHeight), opaqueBounds, GraphicsUnit.Pixel)
                    ' The text starts 9 px after the icon; in the 120x30 example that is 6 + 48 +
                    ' 9 = 63.
                    arrowRight = iconX + iconWidth + 9
                End If

                If showText Then
                    ' Font height is 44% of the badge height, clamped to 12..23 pixels. A 30 px
                    ' badge gives 13.2 px, and any badge up to about 27 px tall gets the 12 px
                    ' floor.
                    Dim fontSize = CSng(Math.Max(12.0, Math.Min(23.0, picture.Height * 0.44)))
                    ' GraphicsUnit.Pixel makes the size a pixel count, matching the pixel-based
                    ' layout of the rest of the badge.
                    Using labelFont As New Font("Segoe UI", fontSize, FontStyle.Bold, GraphicsUnit.Pixel)
                        Using shadowBrush As New SolidBrush(Color.FromArgb(140, 0, 0, 0))
                            Using textBrush As New SolidBrush(Color.White)
                                Using format As New StringFormat() With {
                                    .Alignment = StringAlignment.Near,
                                    .LineAlignment = StringAlignment.Center,
                                    .Trimming = StringTrimming.EllipsisCharacter
                                }
                                    ' The text area runs from arrowRight to 3 px before the right
                                    ' edge, so 120 - 63 - 3 = 54 px in the example; names that do
                                    ' not fit are trimmed with an ellipsis.
                                    Dim textWidth = Math.Max(1, picture.Width - arrowRight - 3)
                                    Dim textRect As New RectangleF(CSng(arrowRight), 0.0F, CSng(textWidth), CSng(picture.Height))
                                    ' A copy offset 1 px down and right in semi-transparent black
                                    ' is drawn first as a drop shadow, then the white label goes
                                    ' over it.
                                    gfx.DrawString(keyName, labelFont, shadowBrush, New RectangleF(textRect.X + 1.0F, 1.0F, textRect.Width, textRect.Height), format)
                                    gfx.DrawString(keyName, labelFont, textBrush, textRect, format)
                                End Using
                            End Using
                        End Using
                    End Using
                End If
            End Using

            ' The new badge is attached before the old one is disposed, so the picture box never
            ' holds a disposed image. The first image replaced this way is the cropped icon stored
            ' by OMRHints_InstallReadableBadge.
            Dim oldBadge As Image = Nothing
            OMRHintsRenderedImages.TryGetValue(picture, oldBadge)
            picture.Image = badge
            OMRHintsRenderedImages(picture) = badge
            badge = Nothing
            If oldBadge IsNot Nothing Then oldBadge.Dispose()
        Catch ex As Exception
            ' If drawing fails, the partly built bitmap is released and the picture keeps its
            ' previous image.
            If badge IsNot Nothing Then badge.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the smallest rectangle holding every pixel with alpha above 16, so near-transparent
    ''' fringe pixels do not widen it. A fully transparent image returns its whole area instead of
    ''' an empty rectangle. OMRHints_RedrawBadge calls this on every redraw, reading each pixel with
    ''' GetPixel.
    ''' </summary>
    Private Shared Function OMRHints_OpaqueBounds(imageValue As Image) As Rectangle
        ' Copying into a fresh Bitmap lets any Image be read with GetPixel and leaves the caller's
        ' image unchanged.
        Using scan As New Bitmap(imageValue)
            ' The edges start inverted (left at the width, right at -1), so the first opaque pixel
            ' sets all four; if none is found they stay inverted, which the check below detects.
            Dim leftEdge = scan.Width
            Dim topEdge = scan.Height
            Dim rightEdge = -1
            Dim bottomEdge = -1

            For y = 0 To scan.Height - 1
                For x = 0 To scan.Width - 1
                    If scan.GetPixel(x, y).A > 16 Then
                        leftEdge = Math.Min(leftEdge, x)
                        topEdge = Math.Min(topEdge, y)
                        rightEdge = Math.Max(rightEdge, x)
                        bottomEdge = Math.Max(bottomEdge, y)
                    End If
                Next
            Next

            If rightEdge < leftEdge OrElse bottomEdge < topEdge Then
                Return New Rectangle(0, 0, scan.Width, scan.Height)
            End If

            ' FromLTRB takes exclusive right and bottom edges, hence the +1. Example: opaque
            ' pixels only in columns 3..10 and rows 2..5 give X 3, Y 2, width 8 and height 4.
            Return Rectangle.FromLTRB(leftEdge, topEdge, rightEdge + 1, bottomEdge + 1)
        End Using
    End Function

    ''' <summary>
    ''' Each timer tick calls OMRHints_ExpandBottomPanelOnce and then recomputes which modifier
    ''' hints apply.
    ''' </summary>
    Private Sub OMRHints_Tick(sender As Object, e As EventArgs)
        OMRHints_ExpandBottomPanelOnce()
        OMRHints_Refresh()
    End Sub

    ''' <summary>
    ''' Works out which hints apply from the selected workspace and the tool states. It then changes
    ''' visibility and tool tips only for hints whose value differs from the previous pass, recorded
    ''' in the nullable OMRHintsLast fields. A hint is shown only when its picture also has an
    ''' image.
    ''' </summary>
    Private Sub OMRHints_Refresh()
        If IsDisposed Then Return

        Dim showCtrl As Boolean = False
        Dim showShift As Boolean = False
        Dim showAlt As Boolean = False
        ' The question paper workspace means TabPageSheetDesigner is the selected tab; the move,
        ' multi-select, ruler and object snap conditions below are all ignored there.
        Dim isQuestionPaperWorkspace As Boolean = (TabControlWorkspacePages IsNot Nothing AndAlso TabPageSheetDesigner IsNot Nothing AndAlso TabControlWorkspacePages.SelectedTab Is TabPageSheetDesigner)

        If Not isQuestionPaperWorkspace AndAlso _omrMoveModeEnabled Then
            showCtrl = True
            showShift = True
        End If

        If Not isQuestionPaperWorkspace AndAlso _omrObjectMultiSelectModeEnabled Then
            showCtrl = True
            showShift = True
        End If

        If Not isQuestionPaperWorkspace AndAlso _omrRulerMode <> 0 Then
            showCtrl = True
        End If

        If Not isQuestionPaperWorkspace AndAlso _omrObjectSnapButton IsNot Nothing AndAlso Not _omrObjectSnapButton.IsDisposed AndAlso _omrObjectSnapButton.IsActive Then
            showAlt = True
        End If

        ' This check does not depend on the workspace: a visible runtime question bank window
        ' shows Ctrl on either tab.
        If RuntimeAnswerSheetQuestionBankWindow IsNot Nothing AndAlso Not RuntimeAnswerSheetQuestionBankWindow.IsDisposed AndAlso RuntimeAnswerSheetQuestionBankWindow.Visible Then
            showCtrl = True
        End If

        If isQuestionPaperWorkspace AndAlso QuestionPaperDesigner IsNot Nothing AndAlso Not QuestionPaperDesigner.IsDisposed Then
            ' The floating text toolbox is found by name and cached; it is searched again only
            ' while the cache is empty or holds a disposed control.
            If OMRHintsQuestionPaperTextToolbox Is Nothing OrElse OMRHintsQuestionPaperTextToolbox.IsDisposed Then
                Dim matches = QuestionPaperDesigner.Controls.Find("PanelQuestionPaperFloatingTextToolbox", True)
                If matches IsNot Nothing AndAlso matches.Length > 0 Then OMRHintsQuestionPaperTextToolbox = matches(0)
            End If

            If OMRHintsQuestionPaperTextToolbox IsNot Nothing AndAlso Not OMRHintsQuestionPaperTextToolbox.IsDisposed AndAlso OMRHintsQuestionPaperTextToolbox.Visible AndAlso QuestionPaperDesigner.IsQuestionPaperLineSnapEnabledForFilter Then
                showAlt = True
            End If

            Dim questionBankPanel As Panel = QuestionPaperDesigner.QuestionBankPanelControl
            If questionBankPanel IsNot Nothing AndAlso questionBankPanel.Visible Then
                ' The cursor position and button state are polled on each tick. The drag flag is
                ' set while the left button is down inside the panel and cleared only on release,
                ' so Ctrl stays shown while a drag that began in the bank moves outside it.
                Dim pointerInsideQuestionBank = questionBankPanel.ClientRectangle.Contains(questionBankPanel.PointToClient(Cursor.Position))
                Dim leftButtonPressed = (Control.MouseButtons And MouseButtons.Left) = MouseButtons.Left

                If pointerInsideQuestionBank AndAlso leftButtonPressed Then
                    OMRHintsQuestionDragStartedInBank = True
                ElseIf Not leftButtonPressed Then
                    OMRHintsQuestionDragStartedInBank = False
                End If

                showCtrl = showCtrl OrElse pointerInsideQuestionBank OrElse OMRHintsQuestionDragStartedInBank
            Else
                OMRHintsQuestionDragStartedInBank = False
            End If
        Else
            ' Leaving the question paper workspace, or hiding the bank panel, clears the drag flag
            ' so a later return cannot show Ctrl from an old drag.
            OMRHintsQuestionDragStartedInBank = False
        End If

        ' A null OMRHintsLastCtrl marks the first pass, which always applies visibility; after
        ' that the control is touched only when showCtrl changes.
        If OMRHintsCtrlPicture IsNot Nothing AndAlso (Not OMRHintsLastCtrl.HasValue OrElse OMRHintsLastCtrl.Value <> showCtrl) Then
            OMRHintsCtrlPicture.Visible = showCtrl AndAlso OMRHintsCtrlPicture.Image IsNot Nothing
        End If

        If OMRHintsAltPicture IsNot Nothing AndAlso (Not OMRHintsLastAlt.HasValue OrElse OMRHintsLastAlt.Value <> showAlt) Then
            OMRHintsAltPicture.Visible = showAlt AndAlso OMRHintsAltPicture.Image IsNot Nothing
        End If

        If OMRHintsShiftPicture IsNot Nothing AndAlso (Not OMRHintsLastShift.HasValue OrElse OMRHintsLastShift.Value <> showShift) Then
            OMRHintsShiftPicture.Visible = showShift AndAlso OMRHintsShiftPicture.Image IsNot Nothing
        End If

        If OMRHintsToolTip IsNot Nothing Then
            ' The Ctrl tool tip text depends on the workspace, so it is also reset on a workspace
            ' change even when showCtrl stays the same.
            If OMRHintsCtrlPicture IsNot Nothing AndAlso (Not OMRHintsLastCtrl.HasValue OrElse OMRHintsLastCtrl.Value <> showCtrl OrElse Not OMRHintsLastQuestionPaper.HasValue OrElse OMRHintsLastQuestionPaper.Value <> isQuestionPaperWorkspace) Then
                OMRHintsToolTip.SetToolTip(OMRHintsCtrlPicture, If(isQuestionPaperWorkspace, "Ctrl + drag a Question Bank question: Create its bubble grid and answer map", "Ctrl: Horizontal movement / multi-selection / automated question drag (tool dependent)"))
            End If

            If OMRHintsAltPicture IsNot Nothing AndAlso (Not OMRHintsLastAlt.HasValue OrElse OMRHintsLastAlt.Value <> showAlt) Then
                OMRHintsToolTip.SetToolTip(OMRHintsAltPicture, "Alt: Object Snap when snapping is enabled in the current toolbox")
            End If
        End If

        ' Stored last so the next tick compares against this pass.
        OMRHintsLastCtrl = showCtrl
        OMRHintsLastAlt = showAlt
        OMRHintsLastShift = showShift
        OMRHintsLastQuestionPaper = isQuestionPaperWorkspace
    End Sub

    ''' <summary>
    ''' Stops and detaches the timer before anything else is released, so no later tick refreshes
    ''' against torn-down state. Then it releases the tool tip, unhooks the resize handler from each
    ''' picture with an original icon, and disposes the rendered badges and original icons held in
    ''' the two dictionaries.
    ''' </summary>
    Private Sub OMRHints_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If OMRHintsTimer IsNot Nothing Then
            OMRHintsTimer.Stop()
            RemoveHandler OMRHintsTimer.Tick, AddressOf OMRHints_Tick
            OMRHintsTimer.Dispose()
            OMRHintsTimer = Nothing
        End If

        If OMRHintsToolTip IsNot Nothing Then
            OMRHintsToolTip.Dispose()
            OMRHintsToolTip = Nothing
        End If

        For Each picture In OMRHintsOriginalIcons.Keys
            If picture IsNot Nothing AndAlso Not picture.IsDisposed Then
                RemoveHandler picture.SizeChanged, AddressOf OMRHints_BadgeSizeChanged
            End If
        Next

        For Each renderedImage In OMRHintsRenderedImages.Values
            renderedImage.Dispose()
        Next
        OMRHintsRenderedImages.Clear()

        For Each originalIcon In OMRHintsOriginalIcons.Values
            originalIcon.Dispose()
        Next
        OMRHintsOriginalIcons.Clear()
    End Sub

    ''' <summary>
    ''' Owned by the grading session command and released in DisposeMultiModelGradingSessionCommand
    ''' when the form is disposed.
    ''' </summary>
    Private _multiModelGradingSessionButtonIcon As Image
    Private _multiModelGradingSessionToolTip As ToolTip

    ''' <summary>
    ''' Turns ButtonTogglePageInheritance into the multi-model grading session command: an icon
    ''' replaces the text, and a click opens the session dialog. The button state is refreshed on
    ''' form activation, on page surface layout changes and once immediately. The Disposed handler
    ''' undoes these hooks.
    ''' </summary>
    Private Sub ConfigureMultiModelGradingSessionCommand()
        Dim commandButton = ButtonTogglePageInheritance
        If commandButton Is Nothing Then Return

        Dim iconPath = Path.Combine(AppContext.BaseDirectory, "Icons", "MultiModelGradingSession.png")
        ' When no image is returned the button keeps its existing background image, but its text
        ' is still cleared below.
        _multiModelGradingSessionButtonIcon = LoadImageWithoutFileLock(iconPath)
        If _multiModelGradingSessionButtonIcon IsNot Nothing Then
            commandButton.BackgroundImage = _multiModelGradingSessionButtonIcon
        End If
        commandButton.BackgroundImageLayout = ImageLayout.Zoom
        commandButton.Text = String.Empty
        commandButton.AccessibleName = "Multi-model grading session"
        _multiModelGradingSessionToolTip = New ToolTip()

        AddHandler commandButton.Click, AddressOf OpenMultiModelGradingSession_Click
        AddHandler Activated, AddressOf RefreshMultiModelGradingButton
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
            AddHandler UserControlomrPageDesigner1.PageSurface.LayoutChanged, AddressOf RefreshMultiModelGradingButton
        End If
        AddHandler Disposed, AddressOf DisposeMultiModelGradingSessionCommand
        RefreshMultiModelGradingButton(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' True only when the current layout has at least one bubble grid and a visible shape with
    ''' opacity above zero whose Id or Name starts with a bubble highlight prefix, compared
    ''' case-insensitively. A missing designer, surface, layout, shape list or grid list gives
    ''' False.
    ''' </summary>
    Private Function HasOpenPinkCorrectionMap() As Boolean
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.PageSurface Is Nothing OrElse UserControlomrPageDesigner1.PageSurface.CurrentLayout Is Nothing Then Return False

        Dim layoutDefinition As OMRTemplateLayoutDefinition = UserControlomrPageDesigner1.PageSurface.CurrentLayout
        If layoutDefinition.Shapes Is Nothing OrElse layoutDefinition.BubbleGrids Is Nothing OrElse layoutDefinition.BubbleGrids.Count = 0 Then Return False

        For Each shape As OMRShapeLayoutItem In layoutDefinition.Shapes
            If shape IsNot Nothing AndAlso shape.IsVisible AndAlso shape.Opacity > 0 Then
                ' A Nothing Id or Name becomes an empty string so StartsWith can be called without
                ' a null check.
                Dim id As String = If(shape.Id, String.Empty)
                Dim shapeName As String = If(shape.Name, String.Empty)
                If id.StartsWith(BubbleHighlightTechnicalIdPrefix, StringComparison.OrdinalIgnoreCase) OrElse
                   shapeName.StartsWith(BubbleHighlightVisibleNamePrefix, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Re-enables the button and resets its tool tip through OMRLanguageBridge.T with an English
    ''' fallback. Sender and e are ignored, so both Activated and LayoutChanged can share this
    ''' handler.
    ''' </summary>
    Private Sub RefreshMultiModelGradingButton(sender As Object, e As EventArgs)
        Dim commandButton = ButtonTogglePageInheritance
        If commandButton Is Nothing OrElse commandButton.IsDisposed Then Return
        commandButton.Enabled = True
        If _multiModelGradingSessionToolTip IsNot Nothing Then
            _multiModelGradingSessionToolTip.SetToolTip(commandButton, OMRLanguageBridge.T("FormOMRDesigner.MultiModelTagImportToolTip", "Import saved exam models by TagPicture"))
        End If
    End Sub

    Private Sub OpenMultiModelGradingSession_Click(sender As Object, e As EventArgs)
        ' The dialog is given BuildSingleMobileGradingPackageJson as a delegate; Using disposes
        ' the dialog once the modal ShowDialog returns.
        Using dialog As New FormOMRMultiModelGradingSession(AddressOf BuildSingleMobileGradingPackageJson)
            dialog.ShowDialog(Me)
        End Using
        RefreshMultiModelGradingButton(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Mirrors each AddHandler in ConfigureMultiModelGradingSessionCommand, then releases the tool
    ''' tip and icon. The fields are set to Nothing, so a repeated call skips the dispose steps.
    ''' </summary>
    Private Sub DisposeMultiModelGradingSessionCommand(sender As Object, e As EventArgs)
        RemoveHandler Activated, AddressOf RefreshMultiModelGradingButton
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso UserControlomrPageDesigner1.PageSurface IsNot Nothing Then
            RemoveHandler UserControlomrPageDesigner1.PageSurface.LayoutChanged, AddressOf RefreshMultiModelGradingButton
        End If
        If ButtonTogglePageInheritance IsNot Nothing Then
            RemoveHandler ButtonTogglePageInheritance.Click, AddressOf OpenMultiModelGradingSession_Click
        End If
        If _multiModelGradingSessionToolTip IsNot Nothing Then
            _multiModelGradingSessionToolTip.Dispose()
            _multiModelGradingSessionToolTip = Nothing
        End If
        If _multiModelGradingSessionButtonIcon IsNot Nothing Then
            _multiModelGradingSessionButtonIcon.Dispose()
            _multiModelGradingSessionButtonIcon = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Hooks the New button, found by name anywhere in the form, and then puts the designer into
    ''' the no-template state.
    ''' </summary>
    Private Sub InstallNewTemplateCommand()
        Dim newTemplateButton = TryCast(FindControlRecursive(Me, "ButtonNewTemplate"), Button)
        If newTemplateButton IsNot Nothing Then
            ' Removing before adding keeps a repeated call from attaching the handler twice, which
            ' would run ButtonNewTemplate_Click twice per click.
            RemoveHandler newTemplateButton.Click, AddressOf ButtonNewTemplate_Click
            AddHandler newTemplateButton.Click, AddressOf ButtonNewTemplate_Click
            newTemplateButton.Text = "New"
            newTemplateButton.Tag = "Create New Template"
            newTemplateButton.Enabled = True
            newTemplateButton.Visible = True
        End If

        ' Through SetDesignerEditingEnabled this also creates the message panel and the page
        ' designer when they are missing.
        SetDesignerEditingEnabled(False)
    End Sub

    ''' <summary>
    ''' Builds a full-size panel with a centered label once and adds it to the workspace; it returns
    ''' early when the panel already exists or PanelWorkspace is missing.
    ''' </summary>
    Private Sub EnsureNoTemplateMessagePanel()
        If PanelNoTemplateMessage IsNot Nothing OrElse PanelWorkspace Is Nothing Then Return

        ' Created hidden; SetDesignerEditingEnabled decides when it shows and where it sits in the
        ' z-order.
        PanelNoTemplateMessage = New Panel() With {
            .Name = "PanelNoTemplateMessage",
            .Dock = DockStyle.Fill,
            .BackColor = PanelWorkspace.BackColor,
            .Visible = False
        }
        LabelNoTemplateMessage = New Label() With {
            .Name = "LabelNoTemplateMessage",
            .Dock = DockStyle.Fill,
            .Text = "Create or open a template to start designing.",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 14, FontStyle.Regular, GraphicsUnit.Point),
            .ForeColor = Color.FromArgb(90, 100, 110)
        }
        PanelNoTemplateMessage.Controls.Add(LabelNoTemplateMessage)
        PanelWorkspace.Controls.Add(PanelNoTemplateMessage)
        PanelNoTemplateMessage.BringToFront()
    End Sub

    ''' <summary>
    ''' Takes the page designer from the field, then searches for it by name, and creates one only
    ''' if both fail. A designer with no parent goes onto TabPageAnswerKey, or onto PanelWorkspace
    ''' when that tab is missing. The designer is then forced docked, visible and enabled, and the
    ''' tab matching the open template is selected.
    ''' </summary>
    Private Function EnsureOMRPageDesignerIsAvailable() As UserControlOMRPageDesigner
        Dim designer = UserControlomrPageDesigner1
        If designer Is Nothing Then designer = TryCast(FindControlRecursive(Me, "UserControlomrPageDesigner1"), UserControlOMRPageDesigner)

        If designer Is Nothing Then
            designer = New UserControlOMRPageDesigner() With {
                .Name = "UserControlomrPageDesigner1",
                .Dock = DockStyle.Fill,
                .Visible = True,
                .Enabled = True
            }
        End If
        UserControlomrPageDesigner1 = designer

        ' A designer that already has a parent anywhere in the form is not moved.
        If designer.Parent Is Nothing Then
            If TabPageAnswerKey IsNot Nothing Then
                TabPageAnswerKey.Controls.Add(designer)
            ElseIf PanelWorkspace IsNot Nothing Then
                PanelWorkspace.Controls.Add(designer)
            End If
        End If

        designer.Dock = DockStyle.Fill
        designer.Visible = True
        designer.Enabled = True
        If TabControlWorkspacePages IsNot Nothing Then
            TabControlWorkspacePages.Visible = True
            TabControlWorkspacePages.Enabled = True
            SelectWorkspaceForActiveTemplate()
        End If
        designer.BringToFront()
        designer.Refresh()
        Return designer
    End Function

    ''' <summary>
    ''' Same lookup order as the page designer, but a new designer is created only when
    ''' TabPageSheetDesigner exists to host it. Otherwise the method returns Nothing and leaves
    ''' QuestionPaperDesigner unchanged.
    ''' </summary>
    Private Function EnsureQuestionPaperDesignerIsAvailable() As UserControlQuestionPaperDesigner
        Dim designer = QuestionPaperDesigner
        If designer Is Nothing Then designer = TryCast(FindControlRecursive(Me, "UserControlQuestionPaperDesigner1"), UserControlQuestionPaperDesigner)

        If designer Is Nothing AndAlso TabPageSheetDesigner IsNot Nothing Then
            designer = New UserControlQuestionPaperDesigner() With {
                .Name = "UserControlQuestionPaperDesigner1",
                .Dock = DockStyle.Fill,
                .Margin = New Padding(0)
            }
            TabPageSheetDesigner.Controls.Add(designer)
        End If
        If designer Is Nothing Then Return Nothing

        QuestionPaperDesigner = designer
        designer.Dock = DockStyle.Fill
        designer.Visible = True
        designer.Enabled = True
        designer.BringToFront()
        designer.Refresh()
        Return designer
    End Function

    ''' <summary>
    ''' Question paper templates open on TabPageSheetDesigner and all other document types on
    ''' TabPageAnswerKey. The tab changes only if the target page is still in the tab control, and
    ''' nothing happens without an open template.
    ''' </summary>
    Private Sub SelectWorkspaceForActiveTemplate()
        If _currentTemplateProject Is Nothing OrElse TabControlWorkspacePages Is Nothing Then Return
        Dim targetPage = If(_currentTemplateProject.DocumentType = OMRTemplateDocumentType.QuestionPaper, TabPageSheetDesigner, TabPageAnswerKey)
        If targetPage IsNot Nothing AndAlso TabControlWorkspacePages.TabPages.Contains(targetPage) Then
            TabControlWorkspacePages.SelectedTab = targetPage
        End If
    End Sub

    ''' <summary>
    ''' The designer stays visible and enabled in both states. Without a template, the right panel
    ''' and the workspace switches are disabled and the message panel covers the workspace.
    ''' </summary>
    Private Sub SetDesignerEditingEnabled(isEnabled As Boolean)
        _isTemplateOpen = isEnabled
        EnsureNoTemplateMessagePanel()
        Dim designer = EnsureOMRPageDesignerIsAvailable()

        If PanelWorkspace IsNot Nothing Then
            PanelWorkspace.Visible = True
            PanelWorkspace.Enabled = True
        End If
        If TabControlWorkspacePages IsNot Nothing Then
            TabControlWorkspacePages.Visible = True
            TabControlWorkspacePages.Enabled = True
        End If
        If designer IsNot Nothing Then
            designer.Visible = True
            designer.Enabled = True
            Try
                ' Leaving edit mode resets the designer tool to Select; an exception from that
                ' call is ignored so the rest of the state change still runs.
                If Not isEnabled Then designer.SetRuntimeDesignerTool("Select")
            Catch ex As Exception
            End Try
        End If
        ButtonQuestionPaper.Enabled = isEnabled
        ButtonAnswerSheet.Enabled = isEnabled
        If PanelRight IsNot Nothing Then PanelRight.Enabled = isEnabled

        ' Z-order decides what covers the workspace. With a template, the message panel goes to
        ' the back and the tabs and designer come forward; without one, the panel comes to the
        ' front over them.
        If PanelNoTemplateMessage IsNot Nothing Then
            PanelNoTemplateMessage.Visible = Not isEnabled
            If isEnabled Then
                PanelNoTemplateMessage.SendToBack()
                If TabControlWorkspacePages IsNot Nothing Then TabControlWorkspacePages.BringToFront()

                If designer IsNot Nothing Then
                    designer.BringToFront()
                    designer.Refresh()
                End If
            Else
                PanelNoTemplateMessage.BringToFront()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike SetDesignerEditingEnabled(True), this also enables PanelLeft, and it leaves
    ''' _isTemplateOpen and the two workspace buttons untouched, so the two calls are not
    ''' interchangeable.
    ''' </summary>
    Private Sub ShowTemplateDesignerSurface()
        If PanelWorkspace IsNot Nothing Then
            PanelWorkspace.Visible = True
            PanelWorkspace.Enabled = True
        End If

        Dim designer = EnsureOMRPageDesignerIsAvailable()

        If PanelNoTemplateMessage IsNot Nothing Then
            ' The message panel is hidden only if it already exists; this method never creates it.
            PanelNoTemplateMessage.Visible = False
            PanelNoTemplateMessage.SendToBack()
        End If
        If TabControlWorkspacePages IsNot Nothing Then
            TabControlWorkspacePages.Visible = True
            TabControlWorkspacePages.Enabled = True
            SelectWorkspaceForActiveTemplate()
            TabControlWorkspacePages.BringToFront()
        End If
        If designer IsNot Nothing Then
            designer.Visible = True
            designer.Enabled = True
            designer.BringToFront()
            designer.Refresh()
        End If
        If PanelLeft IsNot Nothing Then PanelLeft.Enabled = True
        If PanelRight IsNot Nothing Then PanelRight.Enabled = True
    End Sub

End Class
