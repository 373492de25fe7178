' Draws geometry shapes, optional axes with number labels and text onto the drawing canvas, and
' keeps the undo, redo and clear history plus the frame toggle. It also opens a background image,
' and saves or inserts the finished drawing. Each shape in Shapes is rendered by
' DrawGeometryShape, which picks a branch from the shape's Tool and uses a pen built from its
' style settings. CreateRenderedDrawingBitmap paints the background, background image, shapes and
' frame, in that order, into one bitmap, and both saving and inserting use it. Undo, redo and
' clear move shapes between Shapes and RedoShapes, then invalidate the canvas and refresh the
' button states.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO

Partial Friend NotInheritable Class QuestionPaperGeometryDrawingDialog
	Inherits Form

	Partial Private NotInheritable Class GeometryShape
		''' <summary>
		''' Tool selects the drawing branch in DrawGeometryShape. StartPoint and EndPoint span the
		''' bounding box for most tools; for text shapes only StartPoint is used, as the top-left
		''' anchor.
		''' </summary>
		Public Property Tool As GeometryTool
		Public Property StartPoint As PointF
		Public Property EndPoint As PointF
		Public Property StrokeColor As Color
		Public Property StrokeWidth As Single
		Public Property LineStyle As GeometryLineStyle
		Public Property CurveStyle As GeometryCurveStyle
		Public Property HandleStyle As GeometryHandleStyle
		Public Property HeadStyle As GeometryHeadStyle
		Public Property HeadPlacement As GeometryHeadPlacement
		Public Property ShowAngleAnnotation As Boolean
		Public Property ShowCircleHorizontalAxis As Boolean
		Public Property ShowCircleVerticalAxis As Boolean
		Public Property ShowCircleAngleAnnotation As Boolean
		' The text content bound to a GeometryTool.Text shape. Only used for text shapes.
		Public Property TextContent As String = String.Empty
	End Class

	Private ReadOnly UndoButton As Button
	Private ReadOnly RedoButton As Button
	Private ReadOnly FrameButton As Button
	Private ReadOnly GridWidthCombo As ComboBox
	Private ReadOnly AxesColorCombo As ComboBox
	Private ReadOnly AxesWidthCombo As ComboBox

	''' <summary>
	''' SelectedIndex 0, no selection (-1) and any index above 4 all give black.
	''' </summary>
	Private Function GetAxesColor() As Color
		Select Case AxesColorCombo.SelectedIndex
			Case 1
				Return Color.FromArgb(70, 70, 70)
			Case 2
				Return Color.FromArgb(35, 90, 170)
			Case 3
				Return Color.FromArgb(190, 45, 45)
			Case 4
				Return Color.FromArgb(35, 130, 75)
			Case Else
				Return Color.Black
		End Select
	End Function

	''' <summary>
	''' With no selection the index is -1, which gives 0 and is raised to 1. Index 2 gives a width
	''' of 3.
	''' </summary>
	Private Function GetGridWidth() As Single
		Return Math.Max(1, GridWidthCombo.SelectedIndex + 1)
	End Function

	''' <summary>
	''' With no selection this returns 2, unlike GetGridWidth, which falls back to 1. Otherwise
	''' index n gives width n + 1.
	''' </summary>
	Private Function GetAxesWidth() As Single
		If AxesWidthCombo.SelectedIndex < 0 Then
			Return 2
		End If
		Return Math.Max(1, AxesWidthCombo.SelectedIndex + 1)
	End Function

	''' <summary>
	''' Axes mode 0 draws nothing, and no selection is treated as mode 1. Modes 1, 8, 9 and 10 keep
	''' the origin at the canvas centre. Modes 2 to 7 move the axes 24 px in from a corner: 2, 6 and
	''' 7 bottom-left, 3 bottom-right, 4 top-left, 5 top-right. For example, mode 2 on a 400x300
	''' canvas draws the horizontal axis at y = 276 and the vertical axis at x = 24.
	''' </summary>
	Private Sub DrawAxes(graphics As Graphics, canvasSize As Size)
		Dim axesMode As Integer = AxesModeCombo.SelectedIndex
		If axesMode < 0 Then
			axesMode = 1
		End If
		If axesMode = 0 Then
			Return
		End If

		Dim originX As Single = canvasSize.Width / 2.0F
		Dim originY As Single = canvasSize.Height / 2.0F
		Dim axisX As Single = originX

		Select Case axesMode
			Case 2, 6, 7
				originY = canvasSize.Height - 24.0F
				axisX = 24
			Case 3
				originY = canvasSize.Height - 24.0F
				axisX = canvasSize.Width - 24.0F
			Case 4
				originY = 24
				axisX = 24
			Case 5
				originY = 24
				axisX = canvasSize.Width - 24.0F
		End Select

		Using axesPen As New Pen(GetAxesColor(), GetAxesWidth())
			' Mode 10 leaves out the horizontal axis and mode 9 leaves out the vertical axis, so
			' each of those modes draws a single axis.
			If axesMode <> 10 Then
				graphics.DrawLine(axesPen, 0, originY, canvasSize.Width, originY)
			End If
			If axesMode <> 9 Then
				graphics.DrawLine(axesPen, axisX, 0, axisX, canvasSize.Height)
			End If
			' Numbers appear only for modes 6 and 7, anchored at the bottom-left corner, and for
			' mode 8, which is centred.
			If axesMode >= 6 AndAlso axesMode <= 8 Then
				DrawAxisNumbers(graphics, originY, axisX, canvasSize, axesPen.Color)
			End If
		End Using
	End Sub

	''' <summary>
	''' Labels whole grid steps of 20 px on both axes. The counts come from how many full steps fit
	''' between an axis and the canvas edge, less a margin of 8 px horizontally and 10 px
	''' vertically. For example, with width 400 and yAxisX 24, maxLeft = floor(16/20) = 0 and
	''' maxRight = floor(368/20) = 18, so labels 1 to 18 are drawn at x = 44 to 384.
	''' </summary>
	Private Shared Sub DrawAxisNumbers(graphics As Graphics, xAxisY As Single, yAxisX As Single, canvasSize As Size, color As Color)
		Dim gridSize = 20.0F
		Using numberBrush As New SolidBrush(color)
			Using numberFont As New Font("Segoe UI", 7.0F)
				Dim maxLeft As Integer = CInt(Math.Floor((Math.Max(0.0F, yAxisX - 8) / gridSize)))
				Dim maxRight As Integer = CInt(Math.Floor((Math.Max(0.0F, canvasSize.Width - yAxisX - 8) / gridSize)))
				Dim maxUp As Integer = CInt(Math.Floor((Math.Max(0.0F, xAxisY - 10) / gridSize)))
				Dim maxDown As Integer = CInt(Math.Floor((Math.Max(0.0F, canvasSize.Height - xAxisY - 10) / gridSize)))

				For value = -maxLeft To maxRight
					' Zero is skipped so that no label sits on the origin where the axes cross.
					If value = 0 Then
						Continue For
					End If

					Dim x = yAxisX + value * gridSize
					If x < 0 OrElse x > canvasSize.Width - 8 Then
						Continue For
					End If
					' The label goes 2 px below the horizontal axis, but never lower than 16 px
					' above the bottom edge, so labels stay visible when that axis is near the
					' bottom.
					graphics.DrawString(value.ToString(CultureInfo.InvariantCulture), numberFont, numberBrush, x, Math.Min(canvasSize.Height - 16.0F, xAxisY + 2))
				Next

				For value = -maxDown To maxUp
					If value = 0 Then
						Continue For
					End If

					' Positive values are placed above the horizontal axis, because screen Y grows
					' downward.
					Dim y = xAxisY - value * gridSize
					If y < 0 OrElse y > canvasSize.Height - 10 Then
						Continue For
					End If
					' The label sits 3 px right of the vertical axis, clamped to 18 px from the
					' right edge.
					graphics.DrawString(value.ToString(CultureInfo.InvariantCulture), numberFont, numberBrush, Math.Min(canvasSize.Width - 18.0F, yAxisX + 3), y)
				Next
			End Using
		End Using
	End Sub

	' Creates the font that is used to draw and measure text shapes.
	Private Shared Function CreateTextFont(shape As GeometryShape) As Font
		' The size is floored at 8 points. The caller owns the returned Font and must dispose it.
		Return New Font("Segoe UI", Math.Max(8.0F, shape.TextFontSize), FontStyle.Regular, GraphicsUnit.Point)
	End Function

	' Measures the drawn size of a text shape (anchored at StartPoint).
	Private Shared Function GetTextBounds(shape As GeometryShape) As RectangleF
		' An empty or missing text gives an empty rectangle, and DrawTextHandle treats that as
		' nothing to outline.
		If shape Is Nothing OrElse String.IsNullOrEmpty(shape.TextContent) Then
			Return RectangleF.Empty
		End If

		Using font = CreateTextFont(shape)
			Dim size = System.Windows.Forms.TextRenderer.MeasureText(shape.TextContent, font)
			' Width and height are at least 1.
			Return New RectangleF(shape.StartPoint.X, shape.StartPoint.Y, Math.Max(1, size.Width), Math.Max(1, size.Height))
		End Using
	End Function

	Private Shared Sub DrawTextShape(graphics As Graphics, shape As GeometryShape)
		If shape Is Nothing OrElse String.IsNullOrEmpty(shape.TextContent) Then
			Return
		End If

		Using font = CreateTextFont(shape)
			Using textBrush As New SolidBrush(shape.StrokeColor)
				graphics.DrawString(shape.TextContent, font, textBrush, shape.StartPoint)
			End Using
		End Using
	End Sub

	''' <summary>
	''' Draws a dashed selection box padded 3 px on every side of the measured text.
	''' </summary>
	Private Shared Sub DrawTextHandle(graphics As Graphics, shape As GeometryShape)
		Dim bounds = GetTextBounds(shape)
		If bounds.Width <= 0 OrElse bounds.Height <= 0 Then
			Return
		End If
		Using pen As New Pen(Color.FromArgb(25, 150, 210), 1.0F)
			pen.DashStyle = Drawing2D.DashStyle.Dash
			graphics.DrawRectangle(pen, bounds.X - 3, bounds.Y - 3, bounds.Width + 6, bounds.Height + 6)
		End Using
	End Sub

	''' <summary>
	''' The caller disposes the pen. The width is at least 1, and any line style other than Dashed
	''' or Dotted is drawn solid.
	''' </summary>
	Private Shared Function CreateGeometryPen(shape As GeometryShape) As Pen
		Dim pen As New Pen(shape.StrokeColor, Math.Max(1.0F, shape.StrokeWidth)) With {
			.StartCap = LineCap.Round,
			.EndCap = LineCap.Round,
			.LineJoin = LineJoin.Round
		}
		Select Case shape.LineStyle
			Case GeometryLineStyle.Dashed
				pen.DashStyle = Drawing2D.DashStyle.Dash
			Case GeometryLineStyle.Dotted
				pen.DashStyle = Drawing2D.DashStyle.Dot
			Case Else
				pen.DashStyle = Drawing2D.DashStyle.Solid
		End Select
		Return pen
	End Function

	''' <summary>
	''' points holds StartPoint, then the control points, then EndPoint, so the zero-based
	''' SmoothControlPointIndex is shifted by 1. If that index is not an interior point, the whole
	''' path becomes one cardinal spline with tension 0.35. Otherwise only the three points around
	''' the chosen point are curved. For example, with 5 points and index 1, smoothIndex is 2:
	''' straight lines join points 0 and 1, a curve passes through 1, 2 and 3, and lines join 3 and
	''' 4.
	''' </summary>
	Private Shared Sub DrawSmoothLine(graphics As Graphics, pen As Pen, shape As GeometryShape, points As List(Of PointF))
		If points.Count < 2 Then
			Return
		End If

		Dim smoothIndex As Integer = shape.SmoothControlPointIndex + 1
		If smoothIndex <= 0 OrElse smoothIndex >= points.Count - 1 Then
			Using path As New GraphicsPath()
				path.AddCurve(points.ToArray(), 0.35F)
				graphics.DrawPath(pen, path)
			End Using
			Return
		End If

		Using path As New GraphicsPath()
			path.StartFigure()
			' When smoothIndex is 1 the curve starts at StartPoint, so no leading straight run is
			' needed.
			If smoothIndex > 1 Then
				path.AddLines(points.GetRange(0, smoothIndex).ToArray())
			End If
			path.AddCurve({points(smoothIndex - 1), points(smoothIndex), points(smoothIndex + 1)}, 0.35F)
			' When smoothIndex + 1 is the last point, the curve already ends at EndPoint.
			If smoothIndex + 1 < points.Count - 1 Then
				path.AddLines(points.GetRange(smoothIndex + 1, points.Count - smoothIndex - 1).ToArray())
			End If
			graphics.DrawPath(pen, path)
		End Using
	End Sub

	''' <summary>
	''' angleHitTargets is passed only to the circle-axes and line-angle helpers. The bitmap export
	''' calls this without it.
	''' </summary>
	Private Shared Sub DrawGeometryShape(graphics As Graphics, shape As GeometryShape, Optional angleHitTargets As List(Of AngleAnnotationHitTarget) = Nothing)
		If shape Is Nothing Then
			Return
		End If

		' Text shapes are drawn via DrawString rather than through a Pen
		If shape.Tool = GeometryTool.Text Then
			DrawTextShape(graphics, shape)
			Return
		End If

		Using pen As Pen = CreateGeometryPen(shape)
			' Bounds are normalized so a shape dragged in any direction gets a positive width and
			' height.
			Dim bounds = NormalizedRectangle(shape.StartPoint, shape.EndPoint)
			' Non-line shapes smaller than 1 px in both dimensions are not drawn. Lines still
			' draw, because their control points can give them extent even when the start and end
			' points meet.
			If shape.Tool <> GeometryTool.Line AndAlso bounds.Width < 1 AndAlso bounds.Height < 1 Then
				Return
			End If
			Select Case shape.Tool
				Case GeometryTool.RectangleShape
					graphics.DrawRectangle(pen, bounds.X, bounds.Y, bounds.Width, bounds.Height)
				Case GeometryTool.Ellipse
					graphics.DrawEllipse(pen, bounds)
				Case GeometryTool.Circle
					Dim squareBounds = NormalizedSquareRectangle(shape.StartPoint, shape.EndPoint)
					graphics.DrawEllipse(pen, squareBounds)
					DrawCircleAxes(graphics, shape, squareBounds, angleHitTargets)
				Case GeometryTool.Square
					Dim squareBounds = NormalizedSquareRectangle(shape.StartPoint, shape.EndPoint)
					graphics.DrawRectangle(pen, squareBounds.X, squareBounds.Y, squareBounds.Width, squareBounds.Height)
				Case GeometryTool.Line
					Dim points As New List(Of PointF) From {shape.StartPoint}
					points.AddRange(shape.ControlPoints)
					points.Add(shape.EndPoint)
					' With no control points, or with Straight style, the points are joined by a
					' polyline. Any curve style other than Smooth falls back to the same polyline.
					If points.Count = 2 OrElse shape.CurveStyle = GeometryCurveStyle.Straight Then
						graphics.DrawLines(pen, points.ToArray())
					Else
						If shape.CurveStyle = GeometryCurveStyle.Smooth Then
							DrawSmoothLine(graphics, pen, shape, points)
						Else
							graphics.DrawLines(pen, points.ToArray())
						End If
					End If
					DrawLineHeads(graphics, pen, shape)
					If shape.ShowAngleAnnotation Then
						DrawLineAngleAnnotations(graphics, shape, angleHitTargets)
					End If
				Case GeometryTool.Triangle
					' The outline runs from the top-middle apex to the two bottom corners and back
					' to the apex, which closes the triangle.
					graphics.DrawLines(pen, {
						New PointF(bounds.Left + bounds.Width / 2, bounds.Top),
						New PointF(bounds.Right, bounds.Bottom),
						New PointF(bounds.Left, bounds.Bottom),
						New PointF(bounds.Left + bounds.Width / 2, bounds.Top)
					})
				Case GeometryTool.Diamond
					graphics.DrawLines(pen, {
						New PointF(bounds.Left + bounds.Width / 2, bounds.Top),
						New PointF(bounds.Right, bounds.Top + bounds.Height / 2),
						New PointF(bounds.Left + bounds.Width / 2, bounds.Bottom),
						New PointF(bounds.Left, bounds.Top + bounds.Height / 2),
						New PointF(bounds.Left + bounds.Width / 2, bounds.Top)
					})
				' Nineteen ticks, at every 10 degrees from 0 to 18 steps, are spaced evenly across
				' the width. Their y follows the sine of the angle scaled by the radius, and every
				' third tick (each 30 degrees) is 9 px long instead of 5.
				Case GeometryTool.Protractor
					Dim width = Math.Max(1.0F, bounds.Width)
					Dim height = Math.Max(1.0F, bounds.Height)
					Dim radius = Math.Max(1.0F, Math.Min(width, height))
					Dim semicircleBounds = New RectangleF(bounds.Left, bounds.Top, width, radius)
					graphics.DrawArc(pen, semicircleBounds, 180, 180)
					Dim baselineY = bounds.Top + radius
					graphics.DrawLine(pen, bounds.Left, baselineY, bounds.Right, baselineY)
					For degree = 0 To 18
						Dim angle = Math.PI * degree / 18
						Dim x = bounds.Left + CSng(width * degree / 18)
						Dim y = baselineY - CSng(Math.Sin(angle) * radius)
						Dim tickLength = If(degree Mod 3 = 0, 9.0F, 5.0F)
						graphics.DrawLine(pen, x, y, x, y + tickLength)
					Next
				' Ticks are placed every 20 px along the line and drawn along its unit normal. The
				' count floor(length/20) - 1 keeps them off the ends; for example, a length of 110
				' gives 4 ticks at 20, 40, 60 and 80. Every fifth tick is 10 px long instead of 6.
				' Lengths up to 0.1 get no ticks, which avoids dividing by zero.
				Case GeometryTool.Ruler
					graphics.DrawLine(pen, shape.StartPoint, shape.EndPoint)
					Dim deltaX = shape.EndPoint.X - shape.StartPoint.X
					Dim deltaY = shape.EndPoint.Y - shape.StartPoint.Y
					Dim length = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
					If length > 0.1 Then
						Dim normalX = -deltaY / CSng(length)
						Dim normalY = deltaX / CSng(length)
						Dim tickCount = CInt(Math.Floor(length / 20)) - 1
						For tick = 1 To tickCount
							Dim ratio = CSng(tick * 20 / length)
							Dim x = shape.StartPoint.X + deltaX * ratio
							Dim y = shape.StartPoint.Y + deltaY * ratio
							Dim tickLength = If(tick Mod 5 = 0, 10.0F, 6.0F)
							graphics.DrawLine(pen, x, y, x + normalX * tickLength, y + normalY * tickLength)
						Next
					End If
				' Any other tool is drawn as a single straight segment from StartPoint to
				' EndPoint.
				Case Else
					graphics.DrawLine(pen, shape.StartPoint, shape.EndPoint)
			End Select
		End Using
	End Sub

	''' <summary>
	''' Shapes and RedoShapes act as stacks. Undo pops the newest shape and pushes it for redo.
	''' </summary>
	Private Sub UndoButton_Click(sender As Object, e As EventArgs)
		If Shapes.Count = 0 Then
			Return
		End If

		Dim index = Shapes.Count - 1
		RedoShapes.Add(Shapes(index))
		Shapes.RemoveAt(index)
		DrawingCanvas.Invalidate()
		UpdateUndoRedoButtons()
	End Sub

	''' <summary>
	''' Redo pops the newest redo entry back onto the end of Shapes, so it is drawn last again.
	''' </summary>
	Private Sub RedoButton_Click(sender As Object, e As EventArgs)
		If RedoShapes.Count = 0 Then
			Return
		End If

		Dim index = RedoShapes.Count - 1
		Shapes.Add(RedoShapes(index))
		RedoShapes.RemoveAt(index)
		DrawingCanvas.Invalidate()
		UpdateUndoRedoButtons()
	End Sub

	Private Sub ClearButton_Click(sender As Object, e As EventArgs)
		If Shapes.Count = 0 Then
			Return
		End If

		' The cleared shapes go onto the redo stack in reverse drawing order. Redo pops from the end, so
		' they return one per click, first-drawn first.
		For i = Shapes.Count - 1 To 0 Step -1
			RedoShapes.Add(Shapes(i))
		Next
		Shapes.Clear()
		DrawingCanvas.Invalidate()
		UpdateUndoRedoButtons()
	End Sub

	''' <summary>
	''' Refreshes the frame button as well, so one call after any history change updates every
	''' toolbar state.
	''' </summary>
	Private Sub UpdateUndoRedoButtons()
		UndoButton.Enabled = Shapes.Count > 0
		RedoButton.Enabled = RedoShapes.Count > 0
		UpdateFrameButtonState()
	End Sub

	''' <summary>
	''' Guards against being called while FrameButton is not yet assigned. It uses a bright fill and
	''' border when the frame is on and grey when it is off.
	''' </summary>
	Private Sub UpdateFrameButtonState()
		If FrameButton Is Nothing Then
			Return
		End If

		FrameButton.BackColor = If(IsFrameEnabledValue, Color.FromArgb(24, 137, 184), Color.FromArgb(73, 76, 81))
		FrameButton.FlatAppearance.BorderColor = If(IsFrameEnabledValue, Color.FromArgb(85, 215, 255), Color.FromArgb(105, 108, 112))
	End Sub

	''' <summary>
	''' A frame alone counts as content, so a blank framed drawing can still be saved or inserted.
	''' </summary>
	Private Function HasRenderableContent() As Boolean
		Return Shapes.Count > 0 OrElse BackgroundImageValue IsNot Nothing OrElse IsFrameEnabledValue
	End Function

	''' <summary>
	''' The bitmap matches the drawing area, is at least 1x1 and is set to 96 DPI. The caller
	''' disposes it. Angle hit targets are not collected here.
	''' </summary>
	Private Function CreateRenderedDrawingBitmap() As Bitmap
		Dim drawingBounds As Rectangle = GetDrawingAreaBounds()
		Dim width As Integer = Math.Max(1, drawingBounds.Width)
		Dim height As Integer = Math.Max(1, drawingBounds.Height)
		Dim bitmap As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
		bitmap.SetResolution(96.0F, 96.0F)
		Using bitmapGraphics As Graphics = Graphics.FromImage(bitmap)
			bitmapGraphics.SmoothingMode = SmoothingMode.AntiAlias
			bitmapGraphics.PixelOffsetMode = PixelOffsetMode.HighQuality
			bitmapGraphics.Clear(Color.White)
			' The translation maps canvas coordinates onto the bitmap. For example, with
			' drawingBounds at (40, 30), canvas point (40, 30) lands on bitmap pixel (0, 0).
			bitmapGraphics.TranslateTransform(-drawingBounds.X, -drawingBounds.Y)
			DrawBackground(bitmapGraphics, New Size(width, height))
			If BackgroundImageValue IsNot Nothing Then
				bitmapGraphics.DrawImage(BackgroundImageValue, drawingBounds)
			End If
			For Each shape In Shapes
				DrawGeometryShape(bitmapGraphics, shape)
			Next
			DrawCompleteDrawingFrame(bitmapGraphics, drawingBounds)
		End Using
		Return bitmap
	End Function

	''' <summary>
	''' Toggles the frame and repaints, so both the canvas and later exports reflect the new
	''' setting.
	''' </summary>
	Private Sub FrameButton_Click(sender As Object, e As EventArgs)
		IsFrameEnabledValue = Not IsFrameEnabledValue
		UpdateFrameButtonState()
		DrawingCanvas.Invalidate()
	End Sub

	''' <summary>
	''' Save failures show a generic message only; the exception detail is not displayed.
	''' </summary>
	Private Sub SaveImageButton_Click(sender As Object, e As EventArgs)
		If Not HasRenderableContent() Then
			MessageBox.Show(Me, GeometryText("ErrorDrawBeforeSave", "Draw at least one shape before saving."), GeometryText("Text", "Geometry Drawing"), MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If

		Using dialog As New SaveFileDialog() With {
			.Title = GeometryText("SaveImageTitle", "Save drawing image"),
			.Filter = GeometryText("PngImageFilter", "PNG image|*.png"),
			.DefaultExt = "png",
			.AddExtension = True,
			.FileName = "geometry-drawing.png"
		}
			If dialog.ShowDialog(Me) <> DialogResult.OK Then
				Return
			End If

			Try
				Using bitmap As Bitmap = CreateRenderedDrawingBitmap()
					bitmap.Save(dialog.FileName, Imaging.ImageFormat.Png)
				End Using
			Catch ex As Exception
				MessageBox.Show(Me, GeometryText("ErrorUnableToSaveImage", "Unable to save the image."), GeometryText("Text", "Geometry Drawing"), MessageBoxButtons.OK, MessageBoxIcon.Error)
			End Try
		End Using
	End Sub

	Private Sub OpenImageButton_Click(sender As Object, e As EventArgs)
		Using dialog As New OpenFileDialog() With {
			.Title = GeometryText("OpenImageTitle", "Open image as drawing background"),
			.Filter = GeometryText("ImageFilesFilter", "Image files|*.png;*.jpg;*.jpeg;*.bmp;*.gif|All files|*.*"),
			.Multiselect = False
		}
			If dialog.ShowDialog(Me) <> DialogResult.OK Then
				Return
			End If

			Try
				Dim loadedImage As Image
				' The image is copied into a new Bitmap and the source is disposed at once,
				' because Image.FromFile keeps the file locked while the image is alive.
				Using raw = Image.FromFile(dialog.FileName)
					loadedImage = New Bitmap(raw)
				End Using

				' The old background is disposed only after the new one loads, so a failed open
				' keeps the current background.
				If BackgroundImageValue IsNot Nothing Then
					BackgroundImageValue.Dispose()
				End If
				BackgroundImageValue = loadedImage
				DrawingCanvas.Invalidate()
			Catch ex As Exception
				MessageBox.Show(Me, GeometryText("ErrorUnableToOpenImage", "Unable to open the image."), GeometryText("Text", "Geometry Drawing"), MessageBoxButtons.OK, MessageBoxIcon.Error)
			End Try
		End Using
	End Sub

	''' <summary>
	''' Stores the PNG as a base64 data URI with its pixel size, which equals the drawing area, then
	''' closes with OK.
	''' </summary>
	Private Sub InsertButton_Click(sender As Object, e As EventArgs)
		If Not HasRenderableContent() Then
			MessageBox.Show(Me, GeometryText("ErrorDrawBeforeInsert", "Draw at least one shape before inserting."), GeometryText("Text", "Geometry Drawing"), MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If

		Using bitmap = CreateRenderedDrawingBitmap()
			Using stream As New MemoryStream()
				bitmap.Save(stream, Imaging.ImageFormat.Png)
				DrawingDataUriValue = "data:image/png;base64," + Convert.ToBase64String(stream.ToArray())
			End Using
			DrawingPixelWidthValue = bitmap.Width
			DrawingPixelHeightValue = bitmap.Height
		End Using

		' DialogResult is set before Close so the caller sees OK rather than a plain close.
		DialogResult = DialogResult.OK
		Close()
	End Sub

	Private Sub CancelButton_Click(sender As Object, e As EventArgs)
		DialogResult = DialogResult.Cancel
		Close()
	End Sub

	''' <summary>
	''' Keys are prefixed with the dialog's class name, and the English fallback is passed along
	''' with the key.
	''' </summary>
	Private Shared Function GeometryText(key As String, fallbackValue As String) As String
		Return OMRLanguageBridge.T("QuestionPaperGeometryDrawingDialog." & key, fallbackValue)
	End Function


End Class
