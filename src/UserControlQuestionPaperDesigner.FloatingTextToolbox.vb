' Lays out a floating text toolbox inside the workspace panel, lets the user drag it by its grip
' so that it docks to the nearest edge or floats, and sends its button clicks to paragraph
' direction, alignment, numbering, the text inspector script and the page background colour.
' Several fields are shared by all the toolbox methods: orientation, dock state, stored left and
' top, the custom-placement flag and the drag fields. A drag runs in order: mouse down records the
' grab offset and captures the mouse, each move previews a dock through a re-layout and a
' re-placement, and mouse up commits it. The same partial class also fills the question bank
' panel, where QuestionBankPanelLoading holds back refreshes until the type list is loaded.
Imports System.Globalization

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Sizes and arranges the toolbox's child controls for the current orientation, then sizes the
    ''' toolbox to fit them. It does not move the toolbox; ApplyFloatingTextToolboxDockLayout places
    ''' it afterwards, using the size set here.
    ''' </summary>
    Private Sub ApplyFloatingTextToolboxLayout()
        If FloatingTextToolbox Is Nothing OrElse FloatingTextToolbox.IsDisposed Then
            Return
        End If

        ' The padding of 3 must stay equal to the fixed top of 3 in
        ' SetHorizontalToolboxButtonBounds, or the horizontal buttons will no longer line up with
        ' the grip and the separators.
        Dim toolboxPadding As Integer = 3
        Dim buttonSpacing As Integer = 2
        ' The grip is given the orientation before it is resized, and it is invalidated at the end
        ' so its painting matches the new shape.
        FloatingTextToolboxGrip.Orientation = ToolboxOrientationValue

        ' Horizontal strip: x moves left to right, and each control adds its own width plus
        ' buttonSpacing, so x always points at the next free column.
        If ToolboxOrientationValue = QuestionPaperToolboxOrientation.Horizontal Then
            Dim x As Integer = toolboxPadding
            Dim topPosition As Integer = toolboxPadding
            Dim buttonHeight As Integer = TextToolboxButtonSize
            FloatingTextToolboxGrip.SetBounds(x, topPosition, TextToolboxGripThickness, buttonHeight)
            x += TextToolboxGripThickness + buttonSpacing

            SetHorizontalToolboxButtonBounds(ToolboxDirectionRtlButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxDirectionAutoButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxDirectionLtrButton, x, TextToolboxButtonSize, buttonHeight)
            ' Two extra pixels are added so the separator has room on both sides.
            x += TextToolboxButtonSize + buttonSpacing + 2

            ' The separator is a 1-pixel vertical line inset 2 pixels top and bottom, and never
            ' shorter than 4. With a button size of 24 its height is 20; with a size of 6 it would
            ' be 4, not 2.
            FloatingTextToolboxSeparator.SetBounds(x, topPosition + 2, 1, Math.Max(4, buttonHeight - 4))
            ' Steps past the 1-pixel line, then adds spacing plus one more pixel, so the gaps on
            ' either side of the separator match.
            x += 1 + buttonSpacing + 1

            For Each alignmentButton As Button In {ToolboxAlignLeftButton, ToolboxAlignCenterButton, ToolboxAlignRightButton, ToolboxAlignJustifyButton, ToolboxNumberingButton, ToolboxTextPropertiesButton}
                SetHorizontalToolboxButtonBounds(alignmentButton, x, TextToolboxButtonSize, buttonHeight)
                x += TextToolboxButtonSize + buttonSpacing
            Next

            ' This separator is drawn one pixel to the right of x, then x moves on by 5 in total
            ' before the page buttons start.
            FloatingTextToolboxPageSeparator.SetBounds(x + 1, topPosition + 2, 1, Math.Max(4, buttonHeight - 4))
            x += 1 + buttonSpacing + 2

            SetHorizontalToolboxButtonBounds(ToolboxPageBackgroundButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxPageBorderButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxAnswerWatermarkButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxTextFrameButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxTextObjectButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxPictureObjectButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxGeometryDrawingButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            SetHorizontalToolboxButtonBounds(ToolboxLineButton, x, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing
            ' This call uses topPosition, which still equals toolboxPadding here, so the button
            ' lands on the same row as the ones placed by the helper.
            ToolboxObjectSnapButton.SetBounds(x, topPosition, TextToolboxButtonSize, buttonHeight)
            x += TextToolboxButtonSize + buttonSpacing

            ' After the last button, x includes one trailing buttonSpacing, which is removed
            ' before the right padding is added. The height is one button plus padding above and
            ' below, for example 24 + 3 * 2 = 30.
            FloatingTextToolbox.Size = New Size(x - buttonSpacing + toolboxPadding, buttonHeight + toolboxPadding * 2)
        Else
            ' Vertical column: the controls come in the same order as the horizontal strip, x
            ' stays at the padding and topPosition moves down instead.
            Dim x As Integer = toolboxPadding
            Dim topPosition As Integer = toolboxPadding
            Dim buttonWidth As Integer = TextToolboxButtonSize
            FloatingTextToolboxGrip.SetBounds(x, topPosition, buttonWidth, TextToolboxGripThickness)
            topPosition += TextToolboxGripThickness + buttonSpacing

            For Each directionButton As Button In {ToolboxDirectionRtlButton, ToolboxDirectionAutoButton, ToolboxDirectionLtrButton}
                directionButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
                topPosition += TextToolboxButtonSize + buttonSpacing
            Next

            ' In this orientation the separator is a 1-pixel horizontal line, inset 2 pixels from
            ' each side, and never narrower than 4.
            FloatingTextToolboxSeparator.SetBounds(x + 2, topPosition + 1, Math.Max(4, buttonWidth - 4), 1)
            topPosition += 1 + buttonSpacing + 1

            For Each alignmentButton As Button In {ToolboxAlignLeftButton, ToolboxAlignCenterButton, ToolboxAlignRightButton, ToolboxAlignJustifyButton, ToolboxNumberingButton, ToolboxTextPropertiesButton}
                alignmentButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
                topPosition += TextToolboxButtonSize + buttonSpacing
            Next

            FloatingTextToolboxPageSeparator.SetBounds(x + 2, topPosition + 1, Math.Max(4, buttonWidth - 4), 1)
            topPosition += 1 + buttonSpacing + 1

            ToolboxPageBackgroundButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxPageBorderButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxAnswerWatermarkButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxTextFrameButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxTextObjectButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxPictureObjectButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxGeometryDrawingButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxLineButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing
            ToolboxObjectSnapButton.SetBounds(x, topPosition, buttonWidth, TextToolboxButtonSize)
            topPosition += TextToolboxButtonSize + buttonSpacing

            ' The width is one button plus padding on both sides; the height drops the trailing
            ' spacing after the last button and adds the bottom padding.
            FloatingTextToolbox.Size = New Size(buttonWidth + toolboxPadding * 2, topPosition - buttonSpacing + toolboxPadding)
        End If

        ' Repaints and raises the toolbox so that, after it is resized, it is still drawn above
        ' the workspace content.
        FloatingTextToolboxGrip.Invalidate()
        FloatingTextToolbox.Invalidate()
        FloatingTextToolbox.BringToFront()
    End Sub

    ''' <summary>
    ''' Horizontal-only helper: the top is fixed at 3, the same value as toolboxPadding, so only the
    ''' left edge changes from button to button.
    ''' </summary>
    Private Shared Sub SetHorizontalToolboxButtonBounds(toolboxButton As Button, leftValue As Integer, widthValue As Integer, heightValue As Integer)
        toolboxButton.SetBounds(leftValue, 3, widthValue, heightValue)
    End Sub

    ''' <summary>
    ''' Re-lays out only when the orientation really changes, so the repeated preview calls during a
    ''' drag do not resize the toolbox on every mouse move.
    ''' </summary>
    Private Sub SetFloatingTextToolboxOrientation(newOrientation As QuestionPaperToolboxOrientation)
        If ToolboxOrientationValue = newOrientation Then
            Return
        End If

        ToolboxOrientationValue = newOrientation
        ApplyFloatingTextToolboxLayout()
    End Sub

    ''' <summary>
    ''' Moves the toolbox to match ToolboxDockStateValue and saves the clamped position back.
    ''' Docking to an edge first forces an orientation, because the width and height read below
    ''' depend on the layout that orientation produces.
    ''' </summary>
    Private Sub ApplyFloatingTextToolboxDockLayout()
        If FloatingTextToolbox Is Nothing OrElse FloatingTextToolbox.IsDisposed OrElse
           PanelWorkspace Is Nothing OrElse PanelWorkspace.IsDisposed Then
            Return
        End If

        Select Case ToolboxDockStateValue
            Case QuestionPaperToolboxDockState.Top, QuestionPaperToolboxDockState.Bottom
                SetFloatingTextToolboxOrientation(QuestionPaperToolboxOrientation.Horizontal)
            Case QuestionPaperToolboxDockState.Left, QuestionPaperToolboxDockState.Right
                SetFloatingTextToolboxOrientation(QuestionPaperToolboxOrientation.Vertical)
        End Select

        ' Clamping to at least 1 keeps the arithmetic working when the panel is collapsed to zero
        ' size.
        Dim workspaceWidth As Integer = Math.Max(1, PanelWorkspace.ClientSize.Width)
        Dim workspaceHeight As Integer = Math.Max(1, PanelWorkspace.ClientSize.Height)
        Dim toolboxWidth As Integer = FloatingTextToolbox.Width
        Dim toolboxHeight As Integer = FloatingTextToolbox.Height
        Dim toolboxLeft As Integer = ToolboxLeftValue
        Dim toolboxTop As Integer = ToolboxTopValue

        ' Top and Bottom fix the vertical position one margin in from that edge, and Left and
        ' Right fix the horizontal position. The free coordinate keeps the stored value only when
        ' the placement is custom and the value is not negative; otherwise it defaults to the
        ' right side for horizontal docks and to the top for vertical ones. Floating changes only
        ' negative values.
        Select Case ToolboxDockStateValue
            Case QuestionPaperToolboxDockState.Top
                toolboxTop = TextToolboxOuterMargin
                If Not HasCustomToolboxPlacement OrElse toolboxLeft < 0 Then
                    toolboxLeft = workspaceWidth - toolboxWidth - TextToolboxOuterMargin
                End If
            Case QuestionPaperToolboxDockState.Bottom
                toolboxTop = workspaceHeight - toolboxHeight - TextToolboxOuterMargin
                If Not HasCustomToolboxPlacement OrElse toolboxLeft < 0 Then
                    toolboxLeft = workspaceWidth - toolboxWidth - TextToolboxOuterMargin
                End If
            Case QuestionPaperToolboxDockState.Left
                toolboxLeft = TextToolboxOuterMargin
                If Not HasCustomToolboxPlacement OrElse toolboxTop < 0 Then
                    toolboxTop = TextToolboxOuterMargin
                End If
            Case QuestionPaperToolboxDockState.Right
                toolboxLeft = workspaceWidth - toolboxWidth - TextToolboxOuterMargin
                If Not HasCustomToolboxPlacement OrElse toolboxTop < 0 Then
                    toolboxTop = TextToolboxOuterMargin
                End If
            Case Else
                If toolboxLeft < 0 Then
                    toolboxLeft = TextToolboxOuterMargin
                End If
                If toolboxTop < 0 Then
                    toolboxTop = TextToolboxOuterMargin
                End If
        End Select

        ' Clamps into the range from the margin to workspace minus toolbox minus margin. With a
        ' width of 500, a toolbox of 200 and a margin of 8, the range is 8..292, so 400 becomes
        ' 292 and -10 becomes 8. If the toolbox is wider than the workspace, the inner Max pins it
        ' at 8.
        toolboxLeft = Math.Max(TextToolboxOuterMargin, Math.Min(Math.Max(TextToolboxOuterMargin, workspaceWidth - toolboxWidth - TextToolboxOuterMargin), toolboxLeft))
        toolboxTop = Math.Max(TextToolboxOuterMargin, Math.Min(Math.Max(TextToolboxOuterMargin, workspaceHeight - toolboxHeight - TextToolboxOuterMargin), toolboxTop))

        FloatingTextToolbox.Location = New Point(toolboxLeft, toolboxTop)
        ' Saving the clamped values means the next layout, for example after the panel is resized,
        ' starts from where the toolbox is really shown.
        ToolboxLeftValue = toolboxLeft
        ToolboxTopValue = toolboxTop
        FloatingTextToolbox.BringToFront()
    End Sub

    ''' <summary>
    ''' Measures the distance from the point to each of the four edges and returns the closest edge,
    ''' or Floating when even the closest edge is beyond TextToolboxDockThreshold. Ties go to Top,
    ''' then Bottom, then Left, then Right. In an 800x600 panel, (790, 300) gives distances of 300,
    ''' 300, 790 and 10, so Right wins if the threshold is at least 10. Abs also handles points
    ''' outside the panel.
    ''' </summary>
    Private Function GetNearestFloatingTextToolboxDock(workspacePoint As Point) As QuestionPaperToolboxDockState
        Dim workspaceWidth As Integer = Math.Max(1, PanelWorkspace.ClientSize.Width)
        Dim workspaceHeight As Integer = Math.Max(1, PanelWorkspace.ClientSize.Height)
        Dim topDistance As Integer = Math.Abs(workspacePoint.Y)
        Dim bottomDistance As Integer = Math.Abs(workspaceHeight - workspacePoint.Y)
        Dim leftDistance As Integer = Math.Abs(workspacePoint.X)
        Dim rightDistance As Integer = Math.Abs(workspaceWidth - workspacePoint.X)
        Dim bestDistance As Integer = Math.Min(Math.Min(topDistance, bottomDistance), Math.Min(leftDistance, rightDistance))

        If bestDistance > TextToolboxDockThreshold Then
            Return QuestionPaperToolboxDockState.Floating
        ElseIf bestDistance = topDistance Then
            Return QuestionPaperToolboxDockState.Top
        ElseIf bestDistance = bottomDistance Then
            Return QuestionPaperToolboxDockState.Bottom
        ElseIf bestDistance = leftDistance Then
            Return QuestionPaperToolboxDockState.Left
        Else
            Return QuestionPaperToolboxDockState.Right
        End If
    End Function

    ''' <summary>
    ''' Applies a candidate dock while the mouse is still down. The orientation is set first because
    ''' the toolbox Width and Height read on the following lines change with it.
    ''' </summary>
    Private Sub PreviewFloatingTextToolboxDock(dockState As QuestionPaperToolboxDockState, workspacePoint As Point)
        ToolboxDragPreviewDock = dockState

        If dockState = QuestionPaperToolboxDockState.Top OrElse dockState = QuestionPaperToolboxDockState.Bottom Then
            SetFloatingTextToolboxOrientation(QuestionPaperToolboxOrientation.Horizontal)
            ToolboxDockStateValue = dockState
            ' On a top or bottom dock the toolbox is centred on the cursor along that edge; the
            ' layout call below then clamps it into the panel.
            ToolboxLeftValue = workspacePoint.X - FloatingTextToolbox.Width \ 2
            ToolboxTopValue = If(dockState = QuestionPaperToolboxDockState.Top, TextToolboxOuterMargin, PanelWorkspace.ClientSize.Height - FloatingTextToolbox.Height - TextToolboxOuterMargin)
        ElseIf dockState = QuestionPaperToolboxDockState.Left OrElse dockState = QuestionPaperToolboxDockState.Right Then
            SetFloatingTextToolboxOrientation(QuestionPaperToolboxOrientation.Vertical)
            ToolboxDockStateValue = dockState
            ToolboxLeftValue = If(dockState = QuestionPaperToolboxDockState.Left, TextToolboxOuterMargin, PanelWorkspace.ClientSize.Width - FloatingTextToolbox.Width - TextToolboxOuterMargin)
            ToolboxTopValue = workspacePoint.Y - FloatingTextToolbox.Height \ 2
        Else
            ' When floating, the orientation from the start of the drag comes back, and the grab
            ' offset keeps the same grip point under the cursor.
            SetFloatingTextToolboxOrientation(ToolboxDragStartOrientation)
            ToolboxDockStateValue = QuestionPaperToolboxDockState.Floating
            ToolboxLeftValue = workspacePoint.X - ToolboxDragGrabOffset.X
            ToolboxTopValue = workspacePoint.Y - ToolboxDragGrabOffset.Y
        End If

        ' Marks the placement as custom so that ApplyFloatingTextToolboxDockLayout keeps the
        ' coordinate worked out here instead of its edge default.
        HasCustomToolboxPlacement = True
        ApplyFloatingTextToolboxDockLayout()
    End Sub

    ''' <summary>
    ''' Starts a drag on the left button only. The grab offset is the pressed point in toolbox
    ''' coordinates, found through screen coordinates because the grip is a child of the toolbox.
    ''' Capture keeps move events coming to the grip after the cursor leaves it.
    ''' </summary>
    Private Sub FloatingTextToolboxGrip_MouseDown(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then Return

        ToolboxDragActive = True
        ToolboxDragStartOrientation = ToolboxOrientationValue
        ToolboxDragPreviewDock = ToolboxDockStateValue
        Dim gripScreenPoint As Point = FloatingTextToolboxGrip.PointToScreen(e.Location)
        Dim toolboxScreenOrigin As Point = FloatingTextToolbox.PointToScreen(Point.Empty)
        ToolboxDragGrabOffset = New Point(gripScreenPoint.X - toolboxScreenOrigin.X, gripScreenPoint.Y - toolboxScreenOrigin.Y)
        FloatingTextToolboxGrip.Capture = True
        FloatingTextToolbox.BringToFront()
    End Sub

    Private Sub FloatingTextToolboxGrip_MouseMove(sender As Object, e As MouseEventArgs)
        If Not ToolboxDragActive Then Return

        ' Uses the global cursor position converted to workspace coordinates, not e.Location, so
        ' the point does not depend on where the grip has moved since the last event.
        Dim workspacePoint As Point = PanelWorkspace.PointToClient(Cursor.Position)
        Dim nearestDock As QuestionPaperToolboxDockState = GetNearestFloatingTextToolboxDock(workspacePoint)
        PreviewFloatingTextToolboxDock(nearestDock, workspacePoint)
    End Sub

    Private Sub FloatingTextToolboxGrip_MouseUp(sender As Object, e As MouseEventArgs)
        If e Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        EndFloatingTextToolboxDrag()
    End Sub

    ''' <summary>
    ''' If capture is lost outside a normal mouse up, the drag simply stops; the last preview has
    ''' already set the dock state and position.
    ''' </summary>
    Private Sub FloatingTextToolboxGrip_MouseCaptureChanged(sender As Object, e As EventArgs)
        If ToolboxDragActive AndAlso Not FloatingTextToolboxGrip.Capture Then
            ToolboxDragActive = False
        End If
    End Sub

    ''' <summary>
    ''' Commits the previewed dock and the toolbox's real location, which the last preview already
    ''' clamped. The flag is cleared first so that releasing capture, which raises
    ''' MouseCaptureChanged, finds the drag already ended.
    ''' </summary>
    Private Sub EndFloatingTextToolboxDrag()
        ToolboxDragActive = False
        ToolboxDockStateValue = ToolboxDragPreviewDock
        ToolboxLeftValue = FloatingTextToolbox.Left
        ToolboxTopValue = FloatingTextToolbox.Top
        HasCustomToolboxPlacement = True

        If FloatingTextToolboxGrip.Capture Then
            FloatingTextToolboxGrip.Capture = False
        End If

        ApplyFloatingTextToolboxDockLayout()
    End Sub

    ''' <summary>
    ''' Each direction button passes one fixed value; the paragraph change itself is done by
    ''' SetCurrentParagraphDirection.
    ''' </summary>
    Private Sub ToolboxDirectionRtlButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphDirection(QuestionPaperTextDirection.Rtl)
    End Sub

    Private Sub ToolboxDirectionAutoButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphDirection(QuestionPaperTextDirection.Auto)
    End Sub

    Private Sub ToolboxDirectionLtrButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphDirection(QuestionPaperTextDirection.Ltr)
    End Sub

    ''' <summary>
    ''' Each alignment button passes one fixed value to SetCurrentParagraphAlignment.
    ''' </summary>
    Private Sub ToolboxAlignLeftButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphAlignment(QuestionPaperTextAlignment.Left)
    End Sub

    Private Sub ToolboxAlignCenterButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphAlignment(QuestionPaperTextAlignment.Center)
    End Sub

    Private Sub ToolboxAlignRightButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphAlignment(QuestionPaperTextAlignment.Right)
    End Sub

    Private Sub ToolboxAlignJustifyButton_Click(sender As Object, e As EventArgs)
        SetCurrentParagraphAlignment(QuestionPaperTextAlignment.Justify)
    End Sub

    ''' <summary>
    ''' Does nothing if either the menu or the button has been disposed.
    ''' </summary>
    Private Sub ToolboxNumberingButton_Click(sender As Object, e As EventArgs)
        If NumberingContextMenu Is Nothing OrElse NumberingContextMenu.IsDisposed Then Return
        If ToolboxNumberingButton Is Nothing OrElse ToolboxNumberingButton.IsDisposed Then Return

        ' The menu opens to the right of the button in a vertical toolbox and below it in a
        ' horizontal one, so it sits beside the strip and does not cover it.
        If ToolboxOrientationValue = QuestionPaperToolboxOrientation.Vertical Then
            NumberingContextMenu.Show(ToolboxNumberingButton, New Point(ToolboxNumberingButton.Width, 0))
        Else
            NumberingContextMenu.Show(ToolboxNumberingButton, New Point(0, ToolboxNumberingButton.Height))
        End If
    End Sub

    Private Sub ToolboxTextPropertiesButton_Click(sender As Object, e As EventArgs)
        ' Does nothing until the web view reports it is ready. The script checks that the page
        ' function exists before calling it, so a page without that function gives no call at all.
        If Not IsWebViewReadyValue Then
            Return
        End If

        ExecuteScriptSafelyAsync("window.questionPaperRequestTextFormatInspector&&window.questionPaperRequestTextFormatInspector();")
    End Sub

    Private Sub ToolboxPageBackgroundButton_Click(sender As Object, e As EventArgs)
        ' The dialog opens on the page's current background colour.
        Dim currentColor As Color = DocumentModelValue.PageBackgroundColor
        Using pageColorDialog As New ColorDialog() With {
            .Color = currentColor,
            .FullOpen = True,
            .AnyColor = True,
            .SolidColorOnly = True
        }
            ' Uses the enclosing form as the dialog owner when there is one, and otherwise the
            ' control itself.
            Dim owner As IWin32Window = Me
            Dim ancestorForm As Form = FindForm()
            If ancestorForm IsNot Nothing Then
                owner = ancestorForm
            End If

            ' Cancel leaves the colour unchanged; OK assigns it through the
            ' DocumentPageBackgroundColor property.
            If pageColorDialog.ShowDialog(owner) <> DialogResult.OK Then Return
            DocumentPageBackgroundColor = pageColorDialog.Color
        End Using
    End Sub

    Private Sub LoadQuestionBankTypes()
        ' The loading flag is set before the items are cleared, so the change events raised by
        ' Clear and by SelectedIndex = 0 do not start a refresh halfway through the load.
        QuestionBankPanelLoading = True
        QuestionBankPanelError = String.Empty
        Try
            ComboBoxQuestionBankType.Items.Clear()
            For Each typeItem In QuestionBankRepository.GetQuestionTypes()
                ' Only five type codes are offered, compared after trimming, while the item keeps
                ' the untrimmed Value as its Code.
                Dim normalizedCode As String = If(typeItem.Value, String.Empty).Trim()
                If normalizedCode = "TrueFalse" OrElse
                   normalizedCode = "MultipleChoice" OrElse
                   normalizedCode = "Matching" OrElse
                   normalizedCode = "WordBank" OrElse
                   normalizedCode = "Essay" Then
                    ComboBoxQuestionBankType.Items.Add(New QuestionPaperQuestionBankTypeItem() With {
                        .Code = typeItem.Value,
                        .DisplayName = GetQuestionBankTypeButtonCaption(typeItem.Value, typeItem.Display)
                    })
                End If
            Next
            If ComboBoxQuestionBankType.Items.Count > 0 Then
                ComboBoxQuestionBankType.SelectedIndex = 0
            End If
        Catch ex As Exception
            ' The error is only stored here; RefreshQuestionBankQuestions shows it in the status
            ' label.
            QuestionBankPanelError = ex.Message
        Finally
            QuestionBankPanelLoading = False
        End Try

        ' A single refresh runs once the flag is cleared, whether the load succeeded or failed.
        RefreshQuestionBankQuestions()
    End Sub

    Private Sub ComboBoxQuestionBankFontSize_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' An empty selection, or any item that is not a string, is handled as "Default".
        Dim fontSizeText As String = TryCast(ComboBoxQuestionBankFontSize.SelectedItem, String)
        If fontSizeText Is Nothing Then
            fontSizeText = "Default"
        End If
        QuestionBankInsertionFontSizePt = 0
        Dim parsedFontSize As Integer
        ' Text such as "12 pt" parses to 12 once the suffix is removed. "Default" or any
        ' unparsable text leaves the size at 0. A parsed value is kept between 8 and 20, the
        ' largest size the list offers.
        If Integer.TryParse(fontSizeText.Replace(" pt", String.Empty), parsedFontSize) Then
            QuestionBankInsertionFontSizePt = Math.Max(8, Math.Min(20, parsedFontSize))
        End If
    End Sub

    Private Sub ComboBoxQuestionBankType_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Skipped during loading, because LoadQuestionBankTypes refreshes once when it finishes.
        If QuestionBankPanelLoading Then
            Return
        End If

        RefreshQuestionBankQuestions()
    End Sub

    Private Sub TextBoxQuestionBankSearch_TextChanged(sender As Object, e As EventArgs)
        If QuestionBankPanelLoading Then
            Return
        End If

        RefreshQuestionBankQuestions()
    End Sub

    ''' <summary>
    ''' Rebuilds the question cards from the repository for the selected type and the search text,
    ''' or writes a status message when there is nothing to show. SuspendLayout is matched by
    ''' ResumeLayout in Finally, so layout resumes even after the early Returns.
    ''' </summary>
    Private Sub RefreshQuestionBankQuestions()
        If FlowQuestionBankQuestions Is Nothing OrElse FlowQuestionBankQuestions.IsDisposed Then
            Return
        End If
        If QuestionBankPanelLoading Then
            Return
        End If

        FlowQuestionBankQuestions.SuspendLayout()
        Try
            ' The controls are copied to an array before Clear so that disposing them does not
            ' change the collection being looped over; with no controls, an upper bound of -1
            ' gives an empty array.
            Dim removedControls(FlowQuestionBankQuestions.Controls.Count - 1) As Control
            FlowQuestionBankQuestions.Controls.CopyTo(removedControls, 0)
            FlowQuestionBankQuestions.Controls.Clear()
            For Each removedControl As Control In removedControls
                Dim removedCard = TryCast(removedControl, QuestionBankDragCardButton)
                ' Each card's font is read before the card is disposed and disposed after it,
                ' because CreateQuestionBankDragButton gives every card its own Font.
                Dim removedFont As Font = If(removedCard IsNot Nothing, removedCard.Font, Nothing)
                removedControl.Dispose()
                If removedFont IsNot Nothing Then
                    removedFont.Dispose()
                End If
            Next
            If Not String.IsNullOrWhiteSpace(QuestionBankPanelError) Then
                LabelQuestionBankStatus.Text = String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("QuestionPaper.QuestionBankLoadError", "Unable to read the Question Bank: {0}"), QuestionBankPanelError)
                Return
            End If

            Dim selectedType = TryCast(ComboBoxQuestionBankType.SelectedItem, QuestionPaperQuestionBankTypeItem)
            If selectedType Is Nothing Then
                LabelQuestionBankStatus.Text = OMRLanguageBridge.T("QuestionPaper.QuestionBankNoQuestions", "No questions are available in the Question Bank.")
                Return
            End If

            ' Searches with the trimmed text, filtered by the selected type code.
            Dim questions = QuestionBankRepository.SearchQuestions(TextBoxQuestionBankSearch.Text.Trim(), String.Empty, selectedType.Code, Nothing)
            If questions.Count = 0 Then
                ' When nothing matches, an unfiltered search picks the message: an empty database,
                ' no questions of the type when the search box is blank, or no search matches
                ' otherwise.
                Dim allQuestions = QuestionBankRepository.SearchQuestions(String.Empty, String.Empty, String.Empty, Nothing)
                If allQuestions.Count = 0 Then
                    LabelQuestionBankStatus.Text = OMRLanguageBridge.T("QuestionPaper.QuestionBankDatabaseEmpty", "The database contains no questions.")
                ElseIf String.IsNullOrWhiteSpace(TextBoxQuestionBankSearch.Text) Then
                    LabelQuestionBankStatus.Text = OMRLanguageBridge.T("QuestionPaper.QuestionBankNoSelectedType", "There are no questions of the selected type.")
                Else
                    LabelQuestionBankStatus.Text = OMRLanguageBridge.T("QuestionPaper.QuestionBankNoSearchResults", "No questions match your search.")
                End If
                Return
            End If

            LabelQuestionBankStatus.Text = String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("QuestionPaper.QuestionBankCount", "Question count: {0}"), questions.Count)
            For Each question In questions
                FlowQuestionBankQuestions.Controls.Add(CreateQuestionBankDragButton(question))
            Next
        Catch ex As Exception
            LabelQuestionBankStatus.Text = String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("QuestionPaper.QuestionBankLoadError", "Unable to read the Question Bank: {0}"), ex.Message)
        Finally
            FlowQuestionBankQuestions.ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one card for a question. The Tag holds the list item for the mouse-down drag handler.
    ''' The width follows the panel minus 28 but is never below 220: a 300-pixel panel gives 272,
    ''' and a 200-pixel panel gives 220.
    ''' </summary>
    Private Function CreateQuestionBankDragButton(question As QuestionBankRepository.QuestionListItem) As QuestionBankDragCardButton
        Dim typeCaption As String = GetQuestionBankTypeEnglishCaption(question.QuestionTypeCode)
        Dim previewCaption As String = BuildQuestionBankQuestionPreview(question.QuestionText, 5)
        Dim itemWidth As Integer = Math.Max(220, FlowQuestionBankQuestions.ClientSize.Width - 28)
        Dim dragButton As New QuestionBankDragCardButton() With {
            .Name = "QuestionBankDrag_" & question.QuestionId.ToString(CultureInfo.InvariantCulture),
            .Tag = question,
            .Text = typeCaption,
            .TypeCaption = typeCaption,
            .PreviewCaption = previewCaption,
            .AutoSize = False,
            .Width = itemWidth,
            .Height = 30,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(191, 191, 191),
            .TypeFillColor = GetQuestionBankTypeColor(question.QuestionTypeCode, question.QuestionId),
            .ForeColor = Color.Black,
            .Font = New Font("Segoe UI", 7.0F, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleCenter,
            .RightToLeft = RightToLeft.Yes,
            .UseVisualStyleBackColor = False,
            .Margin = New Padding(0, 0, 0, 5),
            .Cursor = Cursors.Hand
        }
        AddHandler dragButton.MouseDown, AddressOf QuestionBankDragButton_MouseDown
        Return dragButton
    End Function

    ''' <summary>
    ''' Trims the code before matching; a null, blank or unknown code gets the generic "Question".
    ''' This list covers more codes than the five that LoadQuestionBankTypes offers.
    ''' </summary>
    Private Shared Function GetQuestionBankTypeEnglishCaption(typeCode As String) As String
        Dim normalizedCode As String = If(typeCode, String.Empty).Trim()
        Select Case normalizedCode
            Case "TrueFalse"
                Return "True / False"
            Case "MultipleChoice"
                Return "Multiple Choice"
            Case "MultipleResponse"
                Return "Multiple Response"
            Case "FillBlank"
                Return "Fill Blank"
            Case "WordBank"
                Return "Word Bank"
            Case "Matching"
                Return "Matching"
            Case "ShortAnswer"
                Return "Short Answer"
            Case "Essay"
                Return "Essay"
            Case Else
                Return "Question"
        End Select
    End Function

End Class
