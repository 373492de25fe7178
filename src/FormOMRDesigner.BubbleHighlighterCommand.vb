' Turns one existing toolbar button or tool-strip item into the on/off switch for the page
' designer's bubble highlighter tool, and shows that button in an active colour while the tool is
' on. Binding finds the host by preferred name, attaches a Click handler and then calls the
' designer's highlighter setup. A mouse-message path resolves a clicked window handle to a
' candidate host and calls the same activation routine. A 150 ms same-host guard stops one click
' that arrives twice from toggling the tool twice. The host's image is scaled into a 32-pixel PNG
' data URI that is handed to the designer as a CSS cursor string. Once the form is shown, the
' properties bridge hooks the layer list and the designer's selection event.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class FormOMRDesigner
    Inherits Form

    ''' <summary>
    ''' Edge length of the square bitmap drawn for the cursor image.
    ''' </summary>
    Private Const BubbleHighlighterCursorSizePixels As Integer = 32
    ''' <summary>
    ''' Set by either Bind method, after which TryBindBubbleHighlighterButton returns True at once
    ''' without searching again.
    ''' </summary>
    Private BubbleHighlighterButtonBound As Boolean
    Private BubbleHighlighterButtonControl As Control
    Private BubbleHighlighterToolStripItem As ToolStripItem
    Private BubbleHighlighterToolTip As ToolTip
    Private BubbleHighlighterBindTimer As Timer
    Private BubbleHighlighterBindAttempts As Integer
    Private BubbleHighlighterCommandFilter As BubbleHighlighterMouseMessageFilter
    ''' <summary>
    ''' The last host and the time it triggered activation; together they drive the 150 ms repeat
    ''' guard in ActivateBubbleHighlighterFromCommandHost.
    ''' </summary>
    Private BubbleHighlighterLastCommandHost As Object
    Private BubbleHighlighterLastCommandUtc As DateTime
    ''' <summary>
    ''' The host currently painted in the active colour; at most one of this and
    ''' BubbleHighlighterActiveToolStripItem is set per activation, and
    ''' RestoreBubbleHighlighterInactiveButtonVisual clears both.
    ''' </summary>
    Private BubbleHighlighterActiveNormalControl As Control
    Private BubbleHighlighterActiveToolStripItem As ToolStripItem
    ''' <summary>
    ''' Gates the restore step, so the Original* colour fields are written back only after a capture
    ''' has filled them.
    ''' </summary>
    Private BubbleHighlighterOriginalVisualCaptured As Boolean
    Private BubbleHighlighterOriginalNormalBackColor As Color
    Private BubbleHighlighterOriginalNormalUseVisualStyleBackColor As Boolean
    Private BubbleHighlighterOriginalNormalMouseOverBackColor As Color
    Private BubbleHighlighterOriginalNormalMouseDownBackColor As Color
    Private BubbleHighlighterOriginalToolStripBackColor As Color
    ''' <summary>
    ''' Guards InstallBubbleHighlighterPropertiesBridge so its handlers are attached only once.
    ''' </summary>
    Private BubbleHighlighterPropertiesInstalled As Boolean

    ' ============================================================
    ' BUBBLE HIGHLIGHTER COMMAND BRIDGE
    ' ============================================================
    Private Function TryBindBubbleHighlighterButton() As Boolean
        ' Once bound, no further search runs; the caller treats True as done.
        If BubbleHighlighterButtonBound Then Return True

        Dim candidate As Control = Nothing
        Dim toolStripCandidate As ToolStripItem = Nothing

        ' Names are tried in list order; for each name the control tree is searched before the
        ' tool strips, and the first hit of either kind ends the loop, so the earlier name wins
        ' even if a later one would match a control.
        For Each preferredName As String In BubbleHighlighterPreferredNames
            candidate = FindBubbleHighlighterControlByName(Me, preferredName)
            If candidate IsNot Nothing Then Exit For

            toolStripCandidate = FindBubbleHighlighterToolStripItemByName(Me, preferredName)
            If toolStripCandidate IsNot Nothing Then Exit For
        Next

        ' A control with this name is never accepted as the highlighter host. The loop has already
        ' exited on that control, so toolStripCandidate is still Nothing here and the method
        ' returns False.
        If candidate IsNot Nothing AndAlso String.Equals(candidate.Name, "ButtonBubbleSelection", StringComparison.OrdinalIgnoreCase) Then
            candidate = Nothing
        End If

        If candidate IsNot Nothing Then
            BindNormalBubbleHighlighterControl(candidate)
            Return True
        End If

        If toolStripCandidate IsNot Nothing Then
            BindBubbleHighlighterToolStripItem(toolStripCandidate)
            Return True
        End If

        Return False
    End Function

    Private Sub BindNormalBubbleHighlighterControl(candidate As Control)
        BubbleHighlighterButtonControl = candidate
        BubbleHighlighterToolStripItem = Nothing

        ' Removing before adding keeps a single Click subscription even if binding runs again for
        ' the same control.
        RemoveHandler candidate.Click, AddressOf ButtonBubbleHighlighter_Click
        AddHandler candidate.Click, AddressOf ButtonBubbleHighlighter_Click

        candidate.Cursor = Cursors.Hand
        candidate.AccessibleName = "Bubble Highlighter"
        candidate.AccessibleDescription = "Place a pink highlight inside an existing OMR Bubble Grid bubble."

        ' One ToolTip is created lazily and added to the form's components container, so later
        ' rebinds reuse it.
        If BubbleHighlighterToolTip Is Nothing Then BubbleHighlighterToolTip = New ToolTip(components)
        BubbleHighlighterToolTip.SetToolTip(candidate, OMRLanguageBridge.T("ToolTips.BubbleHighlighter", "Bubble Highlighter"))

        BubbleHighlighterButtonBound = True
        FinishBubbleHighlighterBinding()
    End Sub

    Private Sub BindBubbleHighlighterToolStripItem(candidate As ToolStripItem)
        BubbleHighlighterToolStripItem = candidate
        BubbleHighlighterButtonControl = Nothing

        ' Same remove-then-add pattern as the control case, so repeated binding never doubles the
        ' handler.
        RemoveHandler candidate.Click, AddressOf ButtonBubbleHighlighter_Click
        AddHandler candidate.Click, AddressOf ButtonBubbleHighlighter_Click

        candidate.AccessibleName = "Bubble Highlighter"
        candidate.AccessibleDescription = "Place a pink highlight inside an existing OMR Bubble Grid bubble."
        candidate.ToolTipText = OMRLanguageBridge.T("ToolTips.BubbleHighlighter", "Bubble Highlighter")

        BubbleHighlighterButtonBound = True
        FinishBubbleHighlighterBinding()
    End Sub

    Private Sub FinishBubbleHighlighterBinding()
        ' The designer is initialised only when it exists and is not disposed; the bind timer is
        ' stopped in either case, since the button is now bound.
        If UserControlomrPageDesigner1 IsNot Nothing AndAlso Not UserControlomrPageDesigner1.IsDisposed Then
            UserControlomrPageDesigner1.InitializeBubbleHighlighterSupport()
        End If

        StopBubbleHighlighterBindTimer()
    End Sub

    Private Sub ButtonBubbleHighlighter_Click(sender As Object, e As EventArgs)
        ActivateBubbleHighlighterFromCommandHost(sender)
    End Sub

    ''' <summary>
    ''' Each call toggles the tool: if it is already active, it is switched off and the button
    ''' colours restored; otherwise the colours are captured, the active colour applied, the cursor
    ''' built and the tool activated.
    ''' </summary>
    Private Sub ActivateBubbleHighlighterFromCommandHost(commandHost As Object)
        If UserControlomrPageDesigner1 Is Nothing OrElse UserControlomrPageDesigner1.IsDisposed Then Return

        Dim nowUtc As DateTime = DateTime.UtcNow
        ' Ignores a second call from the same host within 150 ms, so one click reaching here
        ' through both the Click handler and the mouse-message path does not switch the tool on
        ' and straight back off. For example, calls at t and t+90 ms from one button give one
        ' toggle, while a call at t+200 ms toggles again.
        If BubbleHighlighterLastCommandHost Is commandHost AndAlso (nowUtc - BubbleHighlighterLastCommandUtc).TotalMilliseconds < 150 Then
            Return
        End If

        BubbleHighlighterLastCommandUtc = nowUtc
        BubbleHighlighterLastCommandHost = commandHost

        Dim commandControl As Control = TryCast(commandHost, Control)
        Dim toolStripItem As ToolStripItem = TryCast(commandHost, ToolStripItem)

        ' Records which host triggered this call so the cursor-image fallback below uses it; a
        ' host that is neither a Control nor a ToolStripItem leaves both fields unchanged.
        If commandControl IsNot Nothing Then
            BubbleHighlighterButtonControl = commandControl
            BubbleHighlighterToolStripItem = Nothing
        ElseIf toolStripItem IsNot Nothing Then
            BubbleHighlighterToolStripItem = toolStripItem
            BubbleHighlighterButtonControl = Nothing
        End If

        If UserControlomrPageDesigner1.IsBubbleHighlighterToolActive Then
            UserControlomrPageDesigner1.DeactivateBubbleHighlighterTool()
            RestoreBubbleHighlighterInactiveButtonVisual()
            Return
        End If

        ' Capture must run before apply, because apply overwrites the colours that capture reads.
        CaptureBubbleHighlighterInactiveButtonVisual(commandControl, toolStripItem)
        ApplyBubbleHighlighterActiveButtonVisual(commandControl, toolStripItem)

        ' Looks for an image on the clicking host first, then on the remembered host; if none is
        ' found, the cursor string falls back to plain crosshair.
        Dim cursorSource As Image = GetBubbleHighlighterSourceImage(commandHost)
        If cursorSource Is Nothing AndAlso BubbleHighlighterButtonControl IsNot Nothing Then
            cursorSource = GetBubbleHighlighterSourceImage(BubbleHighlighterButtonControl)
        End If
        If cursorSource Is Nothing AndAlso BubbleHighlighterToolStripItem IsNot Nothing Then
            cursorSource = GetBubbleHighlighterSourceImage(BubbleHighlighterToolStripItem)
        End If

        Dim cursorCss As String = BuildBubbleHighlighterCursorCss(cursorSource)
        ' Move mode is switched off before the highlighter starts, so the two modes are not on
        ' together.
        If _omrMoveModeEnabled Then SetOMRMoveMode(False)
        UserControlomrPageDesigner1.ActivateBubbleHighlighterTool(cursorCss)
    End Sub

    Private Sub CaptureBubbleHighlighterInactiveButtonVisual(normalControl As Control, toolStripItem As ToolStripItem)
        ' Cleared first so that a call with both arguments Nothing leaves no capture behind, and
        ' restore then does nothing.
        BubbleHighlighterOriginalVisualCaptured = False

        If normalControl IsNot Nothing Then
            BubbleHighlighterOriginalNormalBackColor = normalControl.BackColor

            ' Flat-appearance hover and press colours exist only on ButtonBase, so other controls
            ' keep only their BackColor; restore makes the same ButtonBase check.
            Dim buttonControl As ButtonBase = TryCast(normalControl, ButtonBase)
            If buttonControl IsNot Nothing Then
                BubbleHighlighterOriginalNormalUseVisualStyleBackColor = buttonControl.UseVisualStyleBackColor
                BubbleHighlighterOriginalNormalMouseOverBackColor = buttonControl.FlatAppearance.MouseOverBackColor
                BubbleHighlighterOriginalNormalMouseDownBackColor = buttonControl.FlatAppearance.MouseDownBackColor
            End If

            BubbleHighlighterOriginalVisualCaptured = True
            Return
        End If

        If toolStripItem IsNot Nothing Then
            BubbleHighlighterOriginalToolStripBackColor = toolStripItem.BackColor
            BubbleHighlighterOriginalVisualCaptured = True
        End If
    End Sub

    ''' <summary>
    ''' Writes the captured colours back onto whichever host was made active, repaints it, then
    ''' forgets both the host and the capture so a second call is a no-op.
    ''' </summary>
    Private Sub RestoreBubbleHighlighterInactiveButtonVisual()
        If Not BubbleHighlighterOriginalVisualCaptured Then Return

        If BubbleHighlighterActiveNormalControl IsNot Nothing Then
            BubbleHighlighterActiveNormalControl.BackColor = BubbleHighlighterOriginalNormalBackColor

            Dim buttonControl As ButtonBase = TryCast(BubbleHighlighterActiveNormalControl, ButtonBase)
            If buttonControl IsNot Nothing Then
                buttonControl.UseVisualStyleBackColor = BubbleHighlighterOriginalNormalUseVisualStyleBackColor
                buttonControl.FlatAppearance.MouseOverBackColor = BubbleHighlighterOriginalNormalMouseOverBackColor
                buttonControl.FlatAppearance.MouseDownBackColor = BubbleHighlighterOriginalNormalMouseDownBackColor
            End If

            BubbleHighlighterActiveNormalControl.Invalidate()
        End If

        If BubbleHighlighterActiveToolStripItem IsNot Nothing Then
            BubbleHighlighterActiveToolStripItem.BackColor = BubbleHighlighterOriginalToolStripBackColor
            ' A ToolStripItem is not a Control, so its owning strip is invalidated to repaint the
            ' item.
            If BubbleHighlighterActiveToolStripItem.Owner IsNot Nothing Then
                BubbleHighlighterActiveToolStripItem.Owner.Invalidate()
            End If
        End If

        BubbleHighlighterActiveNormalControl = Nothing
        BubbleHighlighterActiveToolStripItem = Nothing
        BubbleHighlighterOriginalVisualCaptured = False
    End Sub

    Private Sub ApplyBubbleHighlighterActiveButtonVisual(normalControl As Control, toolStripItem As ToolStripItem)
        ' If a different control was active before, it is reset to the system control colour
        ' rather than to its captured original.
        If BubbleHighlighterActiveNormalControl IsNot Nothing AndAlso BubbleHighlighterActiveNormalControl IsNot normalControl Then
            BubbleHighlighterActiveNormalControl.BackColor = SystemColors.Control
        End If

        If BubbleHighlighterActiveToolStripItem IsNot Nothing AndAlso BubbleHighlighterActiveToolStripItem IsNot toolStripItem Then
            BubbleHighlighterActiveToolStripItem.BackColor = Color.Transparent
        End If

        BubbleHighlighterActiveNormalControl = normalControl
        BubbleHighlighterActiveToolStripItem = toolStripItem

        If normalControl IsNot Nothing Then
            normalControl.BackColor = BubbleHighlighterActiveBackColor

            Dim buttonControl As ButtonBase = TryCast(normalControl, ButtonBase)
            If buttonControl IsNot Nothing Then
                ' Visual-style drawing would paint over BackColor, so it is turned off, and the
                ' hover and press colours are set too so the button keeps the active colour under
                ' the mouse.
                buttonControl.UseVisualStyleBackColor = False
                buttonControl.FlatAppearance.MouseOverBackColor = BubbleHighlighterActiveBackColor
                buttonControl.FlatAppearance.MouseDownBackColor = BubbleHighlighterActiveBackColor
            End If

            normalControl.Invalidate()
        End If

        If toolStripItem IsNot Nothing Then
            toolStripItem.BackColor = BubbleHighlighterActiveBackColor
            If toolStripItem.Owner IsNot Nothing Then toolStripItem.Owner.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Installs one application-wide message filter for this form and removes it when the form
    ''' closes; the early return keeps repeated calls from adding a second filter.
    ''' </summary>
    Private Sub InstallBubbleHighlighterCommandFilter()
        If BubbleHighlighterCommandFilter IsNot Nothing Then Return

        BubbleHighlighterCommandFilter = New BubbleHighlighterMouseMessageFilter(Me)
        Application.AddMessageFilter(BubbleHighlighterCommandFilter)
        AddHandler FormClosed, AddressOf FormOMRDesigner_BubbleHighlighterBridge_FormClosed
    End Sub

    Private Sub FormOMRDesigner_BubbleHighlighterBridge_FormClosed(sender As Object, e As FormClosedEventArgs)
        If BubbleHighlighterCommandFilter IsNot Nothing Then
            Application.RemoveMessageFilter(BubbleHighlighterCommandFilter)
            BubbleHighlighterCommandFilter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Maps a window handle to the command host the user clicked and activates the highlighter if
    ''' that host qualifies; handles that are not WinForms controls, or that belong to another form,
    ''' are ignored.
    ''' </summary>
    Private Sub TryActivateBubbleHighlighterFromMouseMessage(windowHandle As IntPtr)
        If IsDisposed OrElse Not Visible Then Return

        Dim clickedControl As Control = Control.FromHandle(windowHandle)
        If clickedControl Is Nothing Then Return

        ' Only windows inside this form, or the form itself, are considered.
        If Not Contains(clickedControl) AndAlso clickedControl IsNot Me Then Return

        Dim clickedToolStrip As ToolStrip = TryCast(clickedControl, ToolStrip)
        If clickedToolStrip IsNot Nothing Then
            ' A ToolStrip is one window for all its items, so the cursor's current screen position
            ' is converted to strip coordinates to hit-test the item under it.
            Dim localPoint As Point = clickedToolStrip.PointToClient(Cursor.Position)
            Dim toolStripItem As ToolStripItem = clickedToolStrip.GetItemAt(localPoint)
            If toolStripItem IsNot Nothing AndAlso IsBubbleHighlighterCommandCandidate(toolStripItem) Then
                ActivateBubbleHighlighterFromCommandHost(toolStripItem)
                Return
            End If
        End If

        ' Otherwise the parent chain is walked up to, but not including, the form, so a click on a
        ' child inside a qualifying host still reaches that host; the first qualifying ancestor
        ' wins.
        Dim current As Control = clickedControl
        While current IsNot Nothing AndAlso current IsNot Me
            If IsBubbleHighlighterCommandCandidate(current) Then
                ActivateBubbleHighlighterFromCommandHost(current)
                Return
            End If
            current = current.Parent
        End While
    End Sub

    ''' <summary>
    ''' Matches the host by reference to ButtonTogglePageInheritance or, for controls and tool-strip
    ''' items, by that name ignoring case; such hosts are excluded from every highlighter search.
    ''' </summary>
    Private Function IsMultiModelGradingSessionCommandHost(commandHost As Object) As Boolean
        Dim commandControl As Control = TryCast(commandHost, Control)
        If commandControl IsNot Nothing Then
            If commandControl Is ButtonTogglePageInheritance OrElse
               String.Equals(commandControl.Name, "ButtonTogglePageInheritance", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        End If

        Dim toolStripItem As ToolStripItem = TryCast(commandHost, ToolStripItem)
        Return toolStripItem IsNot Nothing AndAlso
               String.Equals(toolStripItem.Name, "ButtonTogglePageInheritance", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares the lower-cased Name against four fixed names; objects that are neither Control nor
    ''' ToolStripItem get an empty name and return False.
    ''' </summary>
    Private Shared Function IsNonHighlighterCommandHost(commandHost As Object) As Boolean
        Dim hostName As String = String.Empty

        Dim commandControl As Control = TryCast(commandHost, Control)
        If commandControl IsNot Nothing Then
            hostName = If(commandControl.Name, String.Empty)
        Else
            Dim toolStripItem As ToolStripItem = TryCast(commandHost, ToolStripItem)
            If toolStripItem IsNot Nothing Then hostName = If(toolStripItem.Name, String.Empty)
        End If

        Dim normalizedName As String = hostName.ToLowerInvariant()

        Return normalizedName = "buttonpublishsinglecorrectionmap" OrElse
               normalizedName = "buttonsavetemplateas" OrElse
               normalizedName = "buttonsaveastemplate" OrElse
               normalizedName = "buttonsavetemplate"
    End Function

    ''' <summary>
    ''' The result depends only on the host's Name: it must not be an excluded host or
    ''' ButtonBubbleSelection, and it must equal one of the preferred names, ignoring case. Nothing,
    ''' or an object with no name, returns False.
    ''' </summary>
    Private Function IsBubbleHighlighterCommandCandidate(commandHost As Object) As Boolean
        If commandHost Is Nothing Then Return False
        If IsMultiModelGradingSessionCommandHost(commandHost) OrElse
           IsNonHighlighterCommandHost(commandHost) Then Return False

        Dim hostName As String = String.Empty
        Dim hostText As String = String.Empty
        Dim accessibleName As String = String.Empty

        Dim commandControl As Control = TryCast(commandHost, Control)
        If commandControl IsNot Nothing Then
            hostName = If(commandControl.Name, String.Empty)
            hostText = If(commandControl.Text, String.Empty)
            accessibleName = If(commandControl.AccessibleName, String.Empty)
        Else
            Dim toolStripItem As ToolStripItem = TryCast(commandHost, ToolStripItem)
            If toolStripItem IsNot Nothing Then
                hostName = If(toolStripItem.Name, String.Empty)
                hostText = If(toolStripItem.Text, String.Empty)
                accessibleName = If(toolStripItem.AccessibleName, String.Empty)
            End If
        End If

        If String.Equals(hostName, "ButtonBubbleSelection", StringComparison.OrdinalIgnoreCase) Then Return False

        For Each preferredName As String In BubbleHighlighterPreferredNames
            If String.Equals(hostName, preferredName, StringComparison.OrdinalIgnoreCase) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns a CSS cursor value: a 32 by 32 PNG data URI followed by the two coordinate numbers
    ''' that CSS cursor syntax reads as the hotspot, with crosshair as the fallback keyword. No
    ''' image, or a GDI+ or argument failure, gives plain crosshair.
    ''' </summary>
    Private Function BuildBubbleHighlighterCursorCss(sourceImage As Image) As String
        If sourceImage Is Nothing Then Return "crosshair"

        Try
            ' Premultiplied ARGB with a transparent clear keeps the area outside the fitted icon
            ' see-through.
            Using cursorBitmap As New Bitmap(BubbleHighlighterCursorSizePixels, BubbleHighlighterCursorSizePixels, PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(cursorBitmap)
                    g.Clear(Color.Transparent)
                    g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                    g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

                    ' The icon is scaled to fit and centred, not stretched, so non-square images
                    ' keep their proportions.
                    Dim targetRectangle As Rectangle = CalculateBubbleHighlighterAspectFitRectangle(sourceImage.Size, New Size(BubbleHighlighterCursorSizePixels, BubbleHighlighterCursorSizePixels))
                    g.DrawImage(sourceImage, targetRectangle)
                End Using

                Using ms As New IO.MemoryStream()
                    cursorBitmap.Save(ms, ImageFormat.Png)
                    Dim base64 As String = Convert.ToBase64String(ms.ToArray())
                    Return "url(""data:image/png;base64," & base64 & """) 49 7, crosshair"
                End Using
            End Using
        Catch ex As ExternalException
            Return "crosshair"
        Catch ex As ArgumentException
            Return "crosshair"
        End Try
    End Function

    ''' <summary>
    ''' Picks the image to use for a host in a fixed order: a button's Image, then its
    ''' BackgroundImage; a PictureBox's Image, then its BackgroundImage; any control's
    ''' BackgroundImage; a tool-strip item's Image. Nothing is returned when none is set.
    ''' </summary>
    Private Shared Function GetBubbleHighlighterSourceImage(sourceObject As Object) As Image
        If sourceObject Is Nothing Then Return Nothing

        Dim buttonControl As ButtonBase = TryCast(sourceObject, ButtonBase)
        If buttonControl IsNot Nothing Then
            If buttonControl.Image IsNot Nothing Then Return buttonControl.Image
            If buttonControl.BackgroundImage IsNot Nothing Then Return buttonControl.BackgroundImage
        End If

        Dim pictureBox As PictureBox = TryCast(sourceObject, PictureBox)
        If pictureBox IsNot Nothing Then
            If pictureBox.Image IsNot Nothing Then Return pictureBox.Image
            If pictureBox.BackgroundImage IsNot Nothing Then Return pictureBox.BackgroundImage
        End If

        Dim controlWithBackground As Control = TryCast(sourceObject, Control)
        If controlWithBackground IsNot Nothing AndAlso controlWithBackground.BackgroundImage IsNot Nothing Then
            Return controlWithBackground.BackgroundImage
        End If

        Dim toolStripItem As ToolStripItem = TryCast(sourceObject, ToolStripItem)
        If toolStripItem IsNot Nothing AndAlso toolStripItem.Image IsNot Nothing Then Return toolStripItem.Image

        Return Nothing
    End Function

    ''' <summary>
    ''' Scores how purple an image looks as the average over visible pixels, using a copy resized to
    ''' FloatingImageButtonSize. Pixels with alpha below 40 are skipped; a pixel with hue 250 to
    ''' 325, saturation at least 0.35 and brightness at least 0.18 adds 0.5 plus its saturation.
    ''' Example: 10 visible pixels, 4 of them at saturation 0.6, give 4 × 1.1 / 10 = 0.44. No image,
    ''' no visible pixels or a bitmap failure returns -1.
    ''' </summary>
    Private Shared Function CalculateBubbleHighlighterPurpleScore(sourceImage As Image) As Double
        If sourceImage Is Nothing Then Return -1

        Try
            Using sampleBitmap As New Bitmap(sourceImage, New Size(FloatingImageButtonSize, FloatingImageButtonSize))
                Dim visiblePixelCount As Integer = 0
                Dim purpleScore As Double = 0

                For y As Integer = 0 To sampleBitmap.Height - 1
                    For x As Integer = 0 To sampleBitmap.Width - 1
                        Dim sampleColor As Color = sampleBitmap.GetPixel(x, y)
                        If sampleColor.A < 40 Then Continue For

                        visiblePixelCount += 1
                        Dim hue As Single = sampleColor.GetHue()
                        Dim saturation As Single = sampleColor.GetSaturation()
                        Dim brightness As Single = sampleColor.GetBrightness()

                        If hue >= 250.0F AndAlso hue <= 325.0F AndAlso saturation >= 0.35F AndAlso brightness >= 0.18F Then
                            purpleScore += 0.5 + saturation
                        End If
                    Next
                Next

                If visiblePixelCount = 0 Then Return -1
                Return purpleScore / visiblePixelCount
            End Using
        Catch ex As ArgumentException
            Return -1
        Catch ex As ExternalException
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the collected image control with the highest purple score, or Nothing if every score
    ''' is -1. Scores within 0.000001 of the best and not negative are settled in favour of the
    ''' control further right on screen.
    ''' </summary>
    Private Function FindMostPurpleImageControl(root As Control, ByRef bestScore As Double) As Control
        ' Starting at -1 means a control scoring -1 never wins; the strict greater-than test and
        ' the score >= 0 tie rule both reject it.
        bestScore = -1
        If root Is Nothing Then Return Nothing

        Dim bestControl As Control = Nothing
        Dim candidateNodes As New List(Of Control)()
        CollectBubbleHighlighterImageControls(root, candidateNodes)

        For Each candidateControl As Control In candidateNodes
            If IsMultiModelGradingSessionCommandHost(candidateControl) OrElse IsNonHighlighterCommandHost(candidateControl) Then Continue For

            Dim score As Double = CalculateBubbleHighlighterPurpleScore(GetBubbleHighlighterSourceImage(candidateControl))
            If score > bestScore Then
                bestScore = score
                bestControl = candidateControl
            ElseIf Math.Abs(score - bestScore) < 0.000001 AndAlso score >= 0 AndAlso IsControlFurtherRight(candidateControl, bestControl) Then
                bestControl = candidateControl
            End If
        Next

        Return bestControl
    End Function

    ''' <summary>
    ''' Depth-first walk that adds each descendant having a source image and a click surface, and
    ''' recurses into children whether or not the parent was added.
    ''' </summary>
    Private Sub CollectBubbleHighlighterImageControls(root As Control, results As List(Of Control))
        If root Is Nothing OrElse results Is Nothing Then Return

        For Each childControl As Control In root.Controls
            If GetBubbleHighlighterSourceImage(childControl) IsNot Nothing Then
                Dim hasClickSurface As Boolean =
                    TypeOf childControl Is ButtonBase OrElse
                    TypeOf childControl Is PictureBox OrElse
                    childControl.GetType().GetEvent("Click") IsNot Nothing

                If hasClickSurface Then results.Add(childControl)
            End If

            If childControl.HasChildren Then CollectBubbleHighlighterImageControls(childControl, results)
        Next
    End Sub

    ''' <summary>
    ''' Like the control search, but over the top-level items of every nested ToolStrip; ties keep
    ''' the first item found, with no position rule.
    ''' </summary>
    Private Function FindMostPurpleToolStripItem(root As Control, ByRef bestScore As Double) As ToolStripItem
        bestScore = -1
        If root Is Nothing Then Return Nothing

        Dim bestItem As ToolStripItem = Nothing
        For Each toolStrip As ToolStrip In FindToolStrips(root)
            For Each item As ToolStripItem In toolStrip.Items
                If item.Image Is Nothing OrElse IsMultiModelGradingSessionCommandHost(item) OrElse IsNonHighlighterCommandHost(item) Then Continue For

                Dim score As Double = CalculateBubbleHighlighterPurpleScore(item.Image)
                If score > bestScore Then
                    bestScore = score
                    bestItem = item
                End If
            Next
        Next

        Return bestItem
    End Function

    Private Function FindToolStrips(root As Control) As List(Of ToolStrip)
        Dim result As New List(Of ToolStrip)()
        CollectToolStrips(root, result)
        Return result
    End Function

    ''' <summary>
    ''' Recursive; strips nested inside other containers are found too, and a strip's own child
    ''' controls are searched as well.
    ''' </summary>
    Private Sub CollectToolStrips(root As Control, result As List(Of ToolStrip))
        If root Is Nothing OrElse result Is Nothing Then Return

        For Each childControl As Control In root.Controls
            Dim strip As ToolStrip = TryCast(childControl, ToolStrip)
            If strip IsNot Nothing Then result.Add(strip)
            If childControl.HasChildren Then CollectToolStrips(childControl, result)
        Next
    End Sub

    ''' <summary>
    ''' Pre-order depth-first search that checks the root itself first and returns the first control
    ''' whose Name matches, ignoring case.
    ''' </summary>
    Private Function FindBubbleHighlighterControlByName(rootControl As Control, requestedName As String) As Control
        If rootControl Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then Return Nothing
        If String.Equals(rootControl.Name, requestedName, StringComparison.OrdinalIgnoreCase) Then Return rootControl

        For Each childControl As Control In rootControl.Controls
            Dim found As Control = FindBubbleHighlighterControlByName(childControl, requestedName)
            If found IsNot Nothing Then Return found
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only each strip's top-level Items are checked; items inside drop-downs are not searched.
    ''' </summary>
    Private Function FindBubbleHighlighterToolStripItemByName(root As Control, requestedName As String) As ToolStripItem
        If root Is Nothing OrElse String.IsNullOrWhiteSpace(requestedName) Then Return Nothing

        For Each toolStrip As ToolStrip In FindToolStrips(root)
            For Each item As ToolStripItem In toolStrip.Items
                If String.Equals(item.Name, requestedName, StringComparison.OrdinalIgnoreCase) Then Return item
            Next
        Next

        Return Nothing
    End Function

    Private Shared Function IsControlFurtherRight(candidate As Control, currentBest As Control) As Boolean
        If candidate Is Nothing Then Return False
        If currentBest Is Nothing Then Return True

        Try
            ' Compares screen positions so controls in different containers are compared on one
            ' axis; if that throws, parent-relative Left values are compared instead.
            Return candidate.PointToScreen(Point.Empty).X > currentBest.PointToScreen(Point.Empty).X
        Catch ex As InvalidOperationException
            Return candidate.Left > currentBest.Left
        End Try
    End Function

    ''' <summary>
    ''' Largest rectangle of the source's aspect ratio that fits the target, centred. Example: a
    ''' 64x48 source into 32x32 gives scales 0.5 and 0.667, so 0.5 is used, the draw size is 32x24
    ''' and the offset is (0, 4). Any non-positive size returns the whole target, at least 1x1.
    ''' </summary>
    Private Shared Function CalculateBubbleHighlighterAspectFitRectangle(sourceSize As Size, targetSize As Size) As Rectangle
        If sourceSize.Width <= 0 OrElse sourceSize.Height <= 0 OrElse
           targetSize.Width <= 0 OrElse targetSize.Height <= 0 Then
            Return New Rectangle(0, 0, Math.Max(1, targetSize.Width), Math.Max(1, targetSize.Height))
        End If

        Dim scaleX As Double = CDbl(targetSize.Width) / CDbl(sourceSize.Width)
        Dim scaleY As Double = CDbl(targetSize.Height) / CDbl(sourceSize.Height)
        Dim scale As Double = Math.Min(scaleX, scaleY)

        Dim drawWidth As Integer = Math.Max(1, CInt(sourceSize.Width * scale))
        Dim drawHeight As Integer = Math.Max(1, CInt(sourceSize.Height * scale))
        Dim x As Integer = (targetSize.Width - drawWidth) \ 2
        Dim y As Integer = (targetSize.Height - drawHeight) \ 2

        Return New Rectangle(x, y, drawWidth, drawHeight)
    End Function

    Private Sub FormOMRDesigner_BubbleHighlighterProperties_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Posting the install with BeginInvoke runs it after the Shown handling returns; if
            ' the form is disposed or has no handle, the call fails and is ignored.
            BeginInvoke(New Action(AddressOf InstallBubbleHighlighterPropertiesBridge))
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Sub InstallBubbleHighlighterPropertiesBridge()
        If BubbleHighlighterPropertiesInstalled OrElse IsDisposed Then Return
        ' If any required control is missing, the method returns without setting the installed
        ' flag, so a later call can still install the bridge.
        If OMRLIST_ListViewDesignerObjects Is Nothing OrElse OMRLIST_PropertyGrid Is Nothing OrElse UserControlomrPageDesigner1 Is Nothing Then Return

        AddHandler OMRLIST_ListViewDesignerObjects.SelectedIndexChanged, AddressOf BubbleHighlighterProperties_LayerSelectionChanged
        AddHandler UserControlomrPageDesigner1.RuntimeDesignerObjectSelected, AddressOf BubbleHighlighterProperties_PageSelectionChanged
        BubbleHighlighterPropertiesInstalled = True
        ' Shows the highlight properties for whatever is already selected, without waiting for the
        ' first selection change.
        TryShowBubbleHighlightPropertiesForCurrentSelection()
    End Sub

End Class
