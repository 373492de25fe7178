' Builds and drives the sidebar and toolbar of a geometry drawing dialog: tool and action buttons,
' option combos and check boxes, zoom controls and 24-pixel icons that are either loaded from disk
' or drawn in code. Option handlers turn combo indexes into enum values through the GetSelected
' mappers, write them onto SelectedShapeValue when it is a line or circle as each handler allows,
' then invalidate DrawingCanvas so it repaints. Zoom is kept in CanvasZoomPercentValue, clamped to
' 50–250 and echoed in a label. Clicks on angle labels are matched against AngleLabelHitTargets to
' toggle each annotation's hidden state.
Imports System.Drawing.Drawing2D

Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
    Inherits Form

    ''' <summary>
    ''' Handlers invalidate this panel after each change, so any new option must do the same for the
    ''' drawing to update.
    ''' </summary>
    Private ReadOnly DrawingCanvas As Panel
    ''' <summary>
    ''' Holds every button made by AddToolButton; UpdateToolButtons recolours each one by comparing
    ''' its Tag with CurrentToolValue.
    ''' </summary>
    Private ReadOnly ToolButtons As List(Of Button)
    Private ReadOnly ColorButton As Button
    Private ReadOnly StrokeWidthControl As NumericUpDown
    Private ReadOnly LineStyleCombo As ComboBox
    Private ReadOnly LineToolButton As Button
    ''' <summary>
    ''' The ReadOnly source icons keep their original size, while the matching Display fields below
    ''' hold copies rescaled in GeometryDialog_Shown for the current display scale.
    ''' </summary>
    Private ReadOnly LineIcon As Image
    Private ReadOnly HorizontalIcon As Image
    Private ReadOnly VerticalIcon As Image
    Private LineIconDisplay As Image
    Private HorizontalIconDisplay As Image
    Private VerticalIconDisplay As Image
    Private ReadOnly LineCurveCombo As ComboBox
    Private ReadOnly HandleStyleCombo As ComboBox
    Private ReadOnly HeadStyleCombo As ComboBox
    Private ReadOnly HeadPlacementCombo As ComboBox
    Private ReadOnly AngleAnnotationCheckBox As CheckBox
    Private ReadOnly CircleHorizontalAxisCheckBox As CheckBox
    Private ReadOnly CircleVerticalAxisCheckBox As CheckBox
    Private ReadOnly ZoomTrackBar As TrackBar
    Private ReadOnly ZoomValueLabel As Label
    ''' <summary>
    ''' Searched from last to first in TryToggleAngleLabelAt, so a target added later wins over an
    ''' earlier one whose bounds overlap it.
    ''' </summary>
    Private ReadOnly AngleLabelHitTargets As List(Of AngleAnnotationHitTarget)
    Private CurrentToolValue As GeometryTool
    Private CurrentLineStyleValue As GeometryLineStyle
    Private CurrentColorValue As Color
    Private SelectedShapeValue As GeometryShape
    ''' <summary>
    ''' Used as an index into the selected shape's ControlPoints; a value outside 0 to Count-1 means
    ''' no point is stored when Smooth is chosen.
    ''' </summary>
    Private SelectedControlPointIndex As Integer
    Private Const AngleAnnotationTextGap As Single = 12.0F
    ''' <summary>
    ''' These bounds clamp CanvasZoomPercentValue whatever range the track bar allows, and the
    ''' default is the value the reset button restores.
    ''' </summary>
    Private Const MinimumCanvasZoomPercent As Integer = 50
    Private Const MaximumCanvasZoomPercent As Integer = 250
    Private Const DefaultCanvasZoomPercent As Integer = 100
    Private CanvasZoomPercentValue As Integer

    Private Sub GeometryDialog_Shown(sender As Object, e As EventArgs)
        ' The button is resized before the icons are rebuilt, so the 24-pixel request, which
        ' shrinks to at least 16 logical pixels, fits inside its 40 by 30 area.
        LineToolButton.Size = New Size(40, 30)
        ' Scaling runs once the form is shown, so the current scale reflects the display the form is on.
        LineIconDisplay = ScaleIconForButton(LineIcon, 24)
        HorizontalIconDisplay = ScaleIconForButton(HorizontalIcon, 24)
        VerticalIconDisplay = ScaleIconForButton(VerticalIcon, 24)
        UpdateLineToolImage()
    End Sub ' GeometryDialog_Shown

    ''' <summary>
    ''' Decodes Base64 text into bytes and loads an image from them. It returns a fresh Bitmap copy
    ''' because an image from Image.FromStream needs its stream kept open, and that stream is
    ''' disposed at End Using. Text that is not valid Base64 throws FormatException.
    ''' </summary>
    Private Shared Function CreateEmbeddedIcon(encodedPng As String) As Image
        Using stream = New IO.MemoryStream(Convert.FromBase64String(encodedPng))
            Using sourceImage = Image.FromStream(stream)
                Return CType(New Bitmap(sourceImage), Image)
            End Using
        End Using
    End Function ' CreateEmbeddedIcon

    ''' <summary>
    ''' Converts a physical pixel size to logical pixels by scaling with 96 over the form's current
    ''' autoscale width. The divisor is never below 96, so the size is never enlarged, and the
    ''' result is never below 16. Examples: at 96 a size of 24 stays 24, at 120 it gives 19.2
    ''' rounded to 19, at 144 it gives 16, and at 192 the 12 is raised to 16.
    ''' </summary>
    Private Function LogicalPixels(physicalPixels As Integer) As Integer
        Return Math.Max(16, CInt(physicalPixels * 96.0R / Math.Max(96, CInt(CurrentAutoScaleDimensions.Width))))
    End Function ' LogicalPixels

    ''' <summary>
    ''' Returns a new square bitmap of the logical size, which the caller owns; a source that is not
    ''' square is stretched to fit.
    ''' </summary>
    Private Function ScaleIconForButton(source As Image, physicalPixels As Integer) As Image
        Dim logicalPixelSize = LogicalPixels(physicalPixels)
        Return New Bitmap(source, New Size(logicalPixelSize, logicalPixelSize))
    End Function ' ScaleIconForButton

    ''' <summary>
    ''' Looks for a PNG named after the tool in an Icons folder under three base directories, in
    ''' order. The first file that exists and loads is returned as a 24 by 24 copy. Load errors are
    ''' swallowed so the next candidate is tried. Tools without a file name, or with no loadable
    ''' file, fall back to an icon drawn in code.
    ''' </summary>
    Private Shared Function LoadShapeToolIcon(tool As GeometryTool) As Image
        Dim fileName = String.Empty

        Select Case tool
            Case GeometryTool.RectangleShape
                fileName = "rectangle.png"
            Case GeometryTool.Triangle
                fileName = "triangle.png"
            Case GeometryTool.Square
                fileName = "square.png"
            Case GeometryTool.Circle
                fileName = "circle.png"
            Case GeometryTool.Diamond
                fileName = "diamond.png"
        End Select

        If Not String.IsNullOrWhiteSpace(fileName) Then
            Dim candidates = {
                IO.Path.Combine(AppContext.BaseDirectory, "Icons", fileName),
                IO.Path.Combine(Application.StartupPath, "Icons", fileName),
                IO.Path.Combine(Environment.CurrentDirectory, "Icons", fileName)
            }

            For Each candidate In candidates
                If IO.File.Exists(candidate) Then
                    Try
                        Using sourceImage = Image.FromFile(candidate)
                            ' The resized copy is taken before End Using disposes the file-backed
                            ' image; Image.FromFile keeps the file locked while that image is
                            ' alive.
                            Return CType(New Bitmap(sourceImage, New Size(24, 24)), Image)
                        End Using
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If

        ' Reached when no file was found or none could be loaded.
        Return CreateShapeToolIcon(tool)
    End Function ' LoadShapeToolIcon

    ''' <summary>
    ''' Draws a 24 by 24 transparent ARGB icon with each shape inset about 3 pixels from the edges.
    ''' A tool with no Case here yields a blank transparent bitmap rather than an error.
    ''' </summary>
    Private Shared Function CreateShapeToolIcon(tool As GeometryTool) As Image
        Dim iconBitmap As New Bitmap(24, 24, Imaging.PixelFormat.Format32bppArgb)
        ' A fixed 96 DPI keeps the bitmap's physical size equal to its pixel size when it is drawn
        ' with DrawImage.
        iconBitmap.SetResolution(96.0F, 96.0F)

        Using g = Graphics.FromImage(iconBitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' High-quality pixel offset moves sampling by half a pixel, so strokes on whole and
            ' half coordinates land on clean anti-aliased edges.
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.Clear(Color.Transparent)

            Select Case tool
                Case GeometryTool.RectangleShape
                    Using fill As New SolidBrush(Color.FromArgb(255, 191, 54)),
                          draw As New Pen(Color.FromArgb(75, 75, 75), 2.0F)
                        g.FillRectangle(fill, 3.0F, 3.0F, 18.0F, 18.0F)
                        g.DrawRectangle(draw, 3.0F, 3.0F, 18.0F, 18.0F)
                    End Using
                Case GeometryTool.Triangle
                    Using fill As New SolidBrush(Color.FromArgb(255, 128, 0)),
                          draw As New Pen(Color.FromArgb(255, 128, 0), 1.5F)
                        g.FillPolygon(fill, {New PointF(12, 2.5F), New PointF(21, 20.5F), New PointF(3, 20.5F)})
                        g.DrawPolygon(draw, {New PointF(12, 2.5F), New PointF(21, 20.5F), New PointF(3, 20.5F)})
                    End Using
                Case GeometryTool.Square
                    Using draw As New Pen(Color.FromArgb(255, 139, 48), 2.0F)
                        g.DrawRectangle(draw, 3.0F, 3.0F, 18.0F, 18.0F)
                    End Using
                Case GeometryTool.Circle
                    Using draw As New Pen(Color.FromArgb(0, 200, 65), 2.0F)
                        g.DrawEllipse(draw, 3.0F, 3.0F, 18.0F, 18.0F)
                    End Using
                Case GeometryTool.Diamond
                    ' The points are top, right, bottom and left around the centre (12, 12), so
                    ' the diamond spans about 3 to 21 on both axes.
                    Dim points = {New PointF(12, 2.5F), New PointF(21, 12), New PointF(12, 21.5F), New PointF(3, 12)}
                    Using fill As New SolidBrush(Color.FromArgb(255, 226, 126)),
                          draw As New Pen(Color.FromArgb(92, 70, 35), 1.5F)
                        g.FillPolygon(fill, points)
                        g.DrawPolygon(draw, points)
                    End Using
            End Select
        End Using

        Return iconBitmap
    End Function ' CreateShapeToolIcon

    ''' <summary>
    ''' Builds a drop-down-only combo that is 52 wide when closed but opens 190 wide, so long
    ''' captions can still be read. With DropDownList the user cannot type text, and SelectedIndex
    ''' stays -1 until an item is chosen or set.
    ''' </summary>
    Private Shared Function CreateCombo(items() As Object) As ComboBox
        Dim combo As New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 52,
            .Height = 26,
            .Margin = New Padding(0, 0, 0, 4),
            .RightToLeft = RightToLeft.No,
            .DropDownWidth = 190
        }
        combo.Items.AddRange(items)
        Return combo
    End Function ' CreateCombo

    ''' <summary>
    ''' Places two combos side by side in a 112-wide row that never wraps; 52 + 4 + 52 = 108 fits
    ''' inside it. Both combos are wired to BackgroundOptionChanged, so any change only triggers a
    ''' repaint.
    ''' </summary>
    Private Sub AddSidebarRow(sideBar As FlowLayoutPanel, firstCombo As ComboBox, secondCombo As ComboBox, firstTip As String, secondTip As String)
        Dim row = New FlowLayoutPanel() With {
            .Width = 112,
            .Height = 30,
            .Margin = New Padding(0, 3, 0, 0),
            .Padding = New Padding(0),
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .RightToLeft = RightToLeft.No
        }
        firstCombo.Margin = New Padding(0, 0, 4, 0)
        secondCombo.Margin = New Padding(0)
        row.Controls.Add(firstCombo)
        row.Controls.Add(secondCombo)
        sideBar.Controls.Add(row)

        ' Each row gets its own ToolTip component for its two combos.
        Dim tips As New ToolTip()
        tips.SetToolTip(firstCombo, firstTip)
        tips.SetToolTip(secondCombo, secondTip)

        AddHandler firstCombo.SelectedIndexChanged, AddressOf BackgroundOptionChanged
        AddHandler secondCombo.SelectedIndexChanged, AddressOf BackgroundOptionChanged
    End Sub ' AddSidebarRow

    ''' <summary>
    ''' A 1-pixel grey line matching the 112 row width, with margins that separate groups of sidebar
    ''' controls.
    ''' </summary>
    Private Shared Sub AddSidebarSeparator(sideBar As FlowLayoutPanel)
        sideBar.Controls.Add(New Panel() With {
            .Width = 112,
            .Height = 1,
            .Margin = New Padding(0, 4, 0, 3),
            .BackColor = Color.FromArgb(150, 154, 160)
        })
    End Sub ' AddSidebarSeparator

    ''' <summary>
    ''' Adds the colour button, width box and line style combo straight to the sidebar, so its flow
    ''' layout places them; the 4-pixel left margins space out the second and third controls.
    ''' </summary>
    Private Sub AddLinePropertyRow(sideBar As FlowLayoutPanel)
        ColorButton.Margin = New Padding(0)
        StrokeWidthControl.Margin = New Padding(4, 0, 0, 0)
        LineStyleCombo.Margin = New Padding(4, 0, 0, 0)

        sideBar.Controls.Add(ColorButton)
        sideBar.Controls.Add(StrokeWidthControl)
        sideBar.Controls.Add(LineStyleCombo)

        Dim tips As New ToolTip()
        tips.SetToolTip(ColorButton, GeometryText("ToolTipLineColor", "Line color"))
        tips.SetToolTip(StrokeWidthControl, GeometryText("ToolTipLineWidth", "Line width"))
        tips.SetToolTip(LineStyleCombo, GeometryText("ToolTipLineStyle", "Line style"))
    End Sub ' AddLinePropertyRow

    ''' <summary>
    ''' Background options are read when the canvas paints, so a repaint is all that is needed here.
    ''' </summary>
    Private Sub BackgroundOptionChanged(sender As Object, e As EventArgs)
        DrawingCanvas?.Invalidate()
    End Sub ' BackgroundOptionChanged

    ''' <summary>
    ''' Clamps the track bar value into 50–250 (for example 300 becomes 250) and shows it in the
    ''' label with invariant digits, such as "Drawing area: 150%". The floating toolbox is moved
    ''' before the repaint so it follows the new canvas scale.
    ''' </summary>
    Private Sub ZoomTrackBar_ValueChanged(sender As Object, e As EventArgs)
        CanvasZoomPercentValue =
            Math.Max(MinimumCanvasZoomPercent,
                     Math.Min(MaximumCanvasZoomPercent, ZoomTrackBar.Value))
        ZoomValueLabel.Text =
            String.Format(GeometryText("ZoomLabel", "Drawing area: {0}"),
                          CanvasZoomPercentValue.ToString(Globalization.CultureInfo.InvariantCulture) & "%")
        If DrawingCanvas IsNot Nothing Then
            UpdateFloatingLineToolboxLocation()
            DrawingCanvas.Invalidate()
        End If
    End Sub ' ZoomTrackBar_ValueChanged

    Private Sub ZoomResetButton_Click(sender As Object, e As EventArgs)
        ' Setting Value raises ValueChanged only when the value changes, and that handler does the
        ' clamping, labelling and repaint; if the value is already 100, nothing happens.
        ZoomTrackBar.Value = DefaultCanvasZoomPercent
    End Sub ' ZoomResetButton_Click

    ''' <summary>
    ''' Applies only to a selected line. When Smooth is chosen and a valid control point is
    ''' selected, that point becomes the smoothing point; otherwise the shape keeps its earlier
    ''' SmoothControlPointIndex.
    ''' </summary>
    Private Sub LineCurveOptionChanged(sender As Object, e As EventArgs)
        If SelectedShapeValue Is Nothing OrElse SelectedShapeValue.Tool <> GeometryTool.Line Then
            Return
        End If

        SelectedShapeValue.CurveStyle = GetSelectedCurveStyle()
        If SelectedShapeValue.CurveStyle = GeometryCurveStyle.Smooth AndAlso
           SelectedControlPointIndex >= 0 AndAlso
           SelectedControlPointIndex < SelectedShapeValue.ControlPoints.Count Then
            SelectedShapeValue.SmoothControlPointIndex = SelectedControlPointIndex
        End If
        DrawingCanvas.Invalidate()
    End Sub ' LineCurveOptionChanged

    ''' <summary>
    ''' Lines and circles both take the handle style. For a line, an Arrow handle with no head style
    ''' and no placement chosen also gives it arrow heads at both ends.
    ''' </summary>
    Private Sub HandleStyleOptionChanged(sender As Object, e As EventArgs)
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Line Then
            SelectedShapeValue.HandleStyle = GetSelectedHandleStyle()
            If ShouldUseArrowHandleAsPrintableHeads() Then
                SelectedShapeValue.HeadStyle = GeometryHeadStyle.Arrow
                SelectedShapeValue.HeadPlacement = GeometryHeadPlacement.Both
            End If
            DrawingCanvas.Invalidate()
        ElseIf SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Circle Then
            SelectedShapeValue.HandleStyle = GetSelectedHandleStyle()
            DrawingCanvas.Invalidate()
        End If
    End Sub ' HandleStyleOptionChanged

    Private Sub HeadStyleOptionChanged(sender As Object, e As EventArgs)
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Line Then
            SelectedShapeValue.HeadStyle = GetSelectedHeadStyle()
            DrawingCanvas.Invalidate()
        End If
    End Sub ' HeadStyleOptionChanged

    Private Sub HeadPlacementOptionChanged(sender As Object, e As EventArgs)
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Line Then
            SelectedShapeValue.HeadPlacement = GetSelectedHeadPlacement()
            DrawingCanvas.Invalidate()
        End If
    End Sub ' HeadPlacementOptionChanged

    ''' <summary>
    ''' The one check box drives a different flag by shape type: ShowAngleAnnotation for lines,
    ''' ShowCircleAngleAnnotation for circles.
    ''' </summary>
    Private Sub AngleAnnotationCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Line Then
            SelectedShapeValue.ShowAngleAnnotation = AngleAnnotationCheckBox.Checked
            DrawingCanvas.Invalidate()
        ElseIf SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Circle Then
            SelectedShapeValue.ShowCircleAngleAnnotation = AngleAnnotationCheckBox.Checked
            DrawingCanvas.Invalidate()
        End If
    End Sub ' AngleAnnotationCheckBox_CheckedChanged

    ''' <summary>
    ''' Both axis flags are copied together, so either check box event syncs both to the current UI
    ''' state.
    ''' </summary>
    Private Sub CircleAxisOptionChanged(sender As Object, e As EventArgs)
        If SelectedShapeValue IsNot Nothing AndAlso SelectedShapeValue.Tool = GeometryTool.Circle Then
            SelectedShapeValue.ShowCircleHorizontalAxis = CircleHorizontalAxisCheckBox.Checked
            SelectedShapeValue.ShowCircleVerticalAxis = CircleVerticalAxisCheckBox.Checked
            DrawingCanvas.Invalidate()
        End If
    End Sub ' CircleAxisOptionChanged

    ''' <summary>
    ''' Runs in two passes. The first hides the last-listed visible label under the point. Only if
    ''' none matches does the second reveal the last-listed hidden one. So where a visible and a
    ''' hidden label overlap, the click hides the visible one first. It returns True when a label
    ''' was toggled.
    ''' </summary>
    Private Function TryToggleAngleLabelAt(pointLocation As Point) As Boolean
        Dim x = CSng(pointLocation.X)
        Dim y = CSng(pointLocation.Y)

        For index = AngleLabelHitTargets.Count - 1 To 0 Step -1
            Dim target = AngleLabelHitTargets(index)
            If target IsNot Nothing AndAlso
               target.LabelBounds.Contains(x, y) AndAlso
               Not IsAngleAnnotationHidden(target) Then
                SetAngleAnnotationHidden(target, True)
                DrawingCanvas.Invalidate()
                Return True
            End If
        Next

        For index = AngleLabelHitTargets.Count - 1 To 0 Step -1
            Dim target = AngleLabelHitTargets(index)
            If target IsNot Nothing AndAlso
               target.LabelBounds.Contains(x, y) AndAlso
               IsAngleAnnotationHidden(target) Then
                SetAngleAnnotationHidden(target, False)
                DrawingCanvas.Invalidate()
                Return True
            End If
        Next

        Return False
    End Function ' TryToggleAngleLabelAt

    ''' <summary>
    ''' A null target counts as not hidden. Otherwise the check goes to circle labels by
    ''' CircleAnnotationIndex, or to line labels by VertexIndex.
    ''' </summary>
    Private Shared Function IsAngleAnnotationHidden(target As AngleAnnotationHitTarget) As Boolean
        If target Is Nothing Then
            Return False
        End If

        If target.IsCircleAnnotation Then
            Return IsCircleAngleLabelHidden(target.Shape, target.CircleAnnotationIndex)
        End If

        Return IsAngleLabelHidden(target.Shape, target.VertexIndex)
    End Function ' IsAngleAnnotationHidden

    ''' <summary>
    ''' Mirrors IsAngleAnnotationHidden: a null target is ignored, and otherwise the same index
    ''' chosen by IsCircleAnnotation is used.
    ''' </summary>
    Private Shared Sub SetAngleAnnotationHidden(target As AngleAnnotationHitTarget, hidden As Boolean)
        If target Is Nothing Then
            Return
        End If

        If target.IsCircleAnnotation Then
            SetCircleAngleLabelHidden(target.Shape, target.CircleAnnotationIndex, hidden)
        Else
            SetAngleLabelHidden(target.Shape, target.VertexIndex, hidden)
        End If
    End Sub ' SetAngleAnnotationHidden

    ''' <summary>
    ''' Maps combo positions to curve styles; index 0, -1 or any unlisted index gives Straight.
    ''' </summary>
    Private Function GetSelectedCurveStyle() As GeometryCurveStyle
        Select Case LineCurveCombo.SelectedIndex
            Case 1
                Return GeometryCurveStyle.Smooth
            Case 2
                Return GeometryCurveStyle.Sharp
            Case Else
                Return GeometryCurveStyle.Straight
        End Select
    End Function ' GetSelectedCurveStyle

    ''' <summary>
    ''' Index 3 is Arrow, which ShouldUseArrowHandleAsPrintableHeads checks by number; unselected or
    ''' unlisted indexes give FilledCircle.
    ''' </summary>
    Private Function GetSelectedHandleStyle() As GeometryHandleStyle
        Select Case HandleStyleCombo.SelectedIndex
            Case 1
                Return GeometryHandleStyle.HollowCircle
            Case 2
                Return GeometryHandleStyle.Square
            Case 3
                Return GeometryHandleStyle.Arrow
            Case Else
                Return GeometryHandleStyle.FilledCircle
        End Select
    End Function ' GetSelectedHandleStyle

    ''' <summary>
    ''' Unselected or unlisted indexes give no head.
    ''' </summary>
    Private Function GetSelectedHeadStyle() As GeometryHeadStyle
        Select Case HeadStyleCombo.SelectedIndex
            Case 1
                Return GeometryHeadStyle.Arrow
            Case 2
                Return GeometryHeadStyle.Circle
            Case 3
                Return GeometryHeadStyle.Square
            Case Else
                Return GeometryHeadStyle.None
        End Select
    End Function ' GetSelectedHeadStyle

    ''' <summary>
    ''' Unselected or unlisted indexes give no placement, so heads are not drawn at either end.
    ''' </summary>
    Private Function GetSelectedHeadPlacement() As GeometryHeadPlacement
        Select Case HeadPlacementCombo.SelectedIndex
            Case 1
                Return GeometryHeadPlacement.Start
            Case 2
                Return GeometryHeadPlacement.EndPoint
            Case 3
                Return GeometryHeadPlacement.Both
            Case Else
                Return GeometryHeadPlacement.None
        End Select
    End Function ' GetSelectedHeadPlacement

    ''' <summary>
    ''' True only when the handle combo is on Arrow (index 3) and neither head combo has a selection
    ''' (-1). An explicit head choice, even None, turns the rule off.
    ''' </summary>
    Private Function ShouldUseArrowHandleAsPrintableHeads() As Boolean
        Return HandleStyleCombo.SelectedIndex = 3 AndAlso
               HeadStyleCombo.SelectedIndex < 0 AndAlso
               HeadPlacementCombo.SelectedIndex < 0
    End Function ' ShouldUseArrowHandleAsPrintableHeads

    ''' <summary>
    ''' Tag holds the tool for ToolButton_Click, and the Name comes from the enum name, for example
    ''' "ButtonGeometryToolCircle". The button starts in the inactive colours.
    ''' </summary>
    Private Function AddToolButton(bar As FlowLayoutPanel, caption As String, tool As GeometryTool) As Button
        Dim toolButton As New Button() With {
            .Name = "ButtonGeometryTool" & tool.ToString(),
            .Text = caption,
            .Tag = tool,
            .AutoSize = False,
            .Size = New Size(100, 30),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(73, 76, 81),
            .ForeColor = Color.WhiteSmoke,
            .UseVisualStyleBackColor = False,
            .Margin = New Padding(0, 0, 2, 0)
        }
        toolButton.FlatAppearance.BorderColor = Color.FromArgb(105, 108, 112)
        AddHandler toolButton.Click, AddressOf ToolButton_Click
        ToolButtons.Add(toolButton)
        bar.Controls.Add(toolButton)

        Return toolButton
    End Function ' AddToolButton

    ''' <summary>
    ''' Makes a plain 100 by 30 text button; ConfigureActionButton can later turn it into a 32 by 32
    ''' icon-only button.
    ''' </summary>
    Private Function CreateActionButton(caption As String, controlName As String) As Button
        Return New Button() With {
            .Name = controlName,
            .Text = caption,
            .AutoSize = False,
            .Size = New Size(100, 30),
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = True,
            .Margin = New Padding(2, 0, 0, 0)
        }
    End Function ' CreateActionButton

    ''' <summary>
    ''' A null button is ignored. The caption is cleared so the icon alone shows, and a new ToolTip
    ''' is created on each call.
    ''' </summary>
    Private Sub ConfigureActionButton(actionButton As Button, buttonIcon As Image, toolTipText As String)
        If actionButton Is Nothing Then
            Return
        End If

        actionButton.Text = String.Empty
        actionButton.Size = New Size(32, 32)
        actionButton.Margin = New Padding(2, 0, 2, 0)
        actionButton.BackColor = Color.FromArgb(73, 76, 81)
        actionButton.ForeColor = Color.WhiteSmoke
        actionButton.UseVisualStyleBackColor = False
        ' The icon is scaled by the form's current DPI at the time of the call.
        actionButton.Image = ScaleIconForButton(buttonIcon, 24)
        actionButton.ImageAlign = ContentAlignment.MiddleCenter
        actionButton.FlatAppearance.BorderColor = Color.FromArgb(105, 108, 112)

        Dim tip As New ToolTip()
        tip.SetToolTip(actionButton, toolTipText)
    End Sub ' ConfigureActionButton

    ''' <summary>
    ''' Ignores senders that are not buttons or have no Tag; the Tag must hold a GeometryTool for
    ''' the CType unboxing to succeed.
    ''' </summary>
    Private Sub ToolButton_Click(sender As Object, e As EventArgs)
        Dim clickedButton = TryCast(sender, Button)
        If clickedButton Is Nothing OrElse clickedButton.Tag Is Nothing Then
            Return
        End If
        CurrentToolValue = CType(clickedButton.Tag, GeometryTool)
        UpdateToolButtons()
    End Sub ' ToolButton_Click

    Private Sub UpdateToolButtons()
        For Each toolButton In ToolButtons
            ' Tool values are compared as integers, unboxing the Tag.
            Dim isActive = CInt(toolButton.Tag) = CInt(CurrentToolValue)
            toolButton.BackColor = If(isActive, Color.FromArgb(24, 137, 184), Color.FromArgb(73, 76, 81))
            toolButton.FlatAppearance.BorderColor =
                If(isActive, Color.FromArgb(85, 215, 255), Color.FromArgb(105, 108, 112))
        Next
    End Sub ' UpdateToolButtons

    ''' <summary>
    ''' Opens a solid-colour picker starting from the current colour; Cancel changes nothing. On OK
    ''' the colour becomes the default for drawing and is applied to any selected shape. The caption
    ''' turns white on dark colours: navy (0,0,128) has brightness (128/255 + 0)/2 ≈ 0.25, below
    ''' 0.5, so its text is white.
    ''' </summary>
    Private Sub ColorButton_Click(sender As Object, e As EventArgs)
        Using dialog = New ColorDialog() With {
            .Color = CurrentColorValue,
            .FullOpen = True,
            .AnyColor = True,
            .SolidColorOnly = True
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            CurrentColorValue = dialog.Color
            ColorButton.BackColor = CurrentColorValue
            ColorButton.ForeColor = If(CurrentColorValue.GetBrightness() < 0.5F, Color.White, Color.Black)
            If SelectedShapeValue IsNot Nothing Then SelectedShapeValue.StrokeColor = CurrentColorValue
            DrawingCanvas.Invalidate()
        End Using
    End Sub ' ColorButton_Click

    Private Sub StrokeWidthChanged(sender As Object, e As EventArgs)
        ' The NumericUpDown decimal is converted to Single for the shape; the canvas repaints even
        ' when no shape is selected.
        If SelectedShapeValue IsNot Nothing Then SelectedShapeValue.StrokeWidth = Convert.ToSingle(StrokeWidthControl.Value)
        DrawingCanvas?.Invalidate()
    End Sub ' StrokeWidthChanged

    Private Sub LineStyleCombo_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' The combo index is cast straight to GeometryLineStyle, so item order must match the
        ' enum's numeric order; an unselected -1 is raised to 0, the first value.
        CurrentLineStyleValue = CType(Math.Max(0, LineStyleCombo.SelectedIndex), GeometryLineStyle)
        If SelectedShapeValue IsNot Nothing Then SelectedShapeValue.LineStyle = CurrentLineStyleValue
        DrawingCanvas?.Invalidate()
    End Sub ' LineStyleCombo_SelectedIndexChanged

End Class
