' A borderless child form that paints one line of key text in the largest bold font that fits, and
' lets the user move or resize it inside its parent by dragging. ShowTutorialKeys stores the text
' and, unless told to hold it, starts a timer whose tick clears it through ResetTutorialKeys.
' OnMouseDown records the hit zone, the starting screen cursor position and the starting bounds.
' OnMouseMove turns the cursor delta into candidate bounds and clamps them with ConstrainToParent.
' OnMouseUp ends the drag and raises TutorialBoundsCommitted.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Partial Public NotInheritable Class FrmTutorialKeystrokes

	''' <summary>
	''' Raised once per finished left-button drag, whether it moved or resized the form, after the
	''' last bounds were applied.
	''' </summary>
	Public Event TutorialBoundsCommitted As EventHandler

	''' <summary>
	''' Pixel width of the edge bands HitTest treats as resize zones; a corner where two bands
	''' overlap resizes in both directions.
	''' </summary>
	Private Const GripSize As Integer = 12
	Private ReadOnly tutorialDisplayTimer As Timer
	Private currentKeys As String = String.Empty
	''' <summary>
	''' None means no drag is in progress, and mouse moves then only update the cursor.
	''' </summary>
	Private dragKind As DragEdges = DragEdges.None
	Private dragStartScreen As Point
	Private dragStartBounds As Rectangle

	Public Sub New()
		Name = "FrmTutorialKeystrokes"
		Text = String.Empty
		' As a child control, the form's Bounds are in parent client coordinates, which is what
		' the drag maths and ConstrainToParent rely on.
		TopLevel = False
		FormBorderStyle = FormBorderStyle.None
		ShowIcon = False
		ShowInTaskbar = False
		TopMost = False
		StartPosition = FormStartPosition.Manual
		MinimumSize = New Size(70, 70)
		Size = New Size(340, 118)
		BackColor = Color.FromArgb(64, 64, 64)
		ForeColor = Color.White
		DoubleBuffered = True
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
		SetStyle(ControlStyles.Selectable, False)

		' Delay in milliseconds before a key line that is not held is cleared.
		tutorialDisplayTimer = New Timer() With {.Interval = 950}
		AddHandler tutorialDisplayTimer.Tick, AddressOf OnTutorialDisplayTimerTick
	End Sub

	Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
		Get
			Return True
		End Get
	End Property

	Protected Overrides ReadOnly Property CreateParams As CreateParams
		Get
			Dim cp As CreateParams = MyBase.CreateParams
			cp.ExStyle = cp.ExStyle Or &H8000000
			Return cp
		End Get
	End Property

	''' <summary>Shows the tutorial's key line.</summary>
	Public Sub ShowTutorialKeys(displayText As String, holdVisible As Boolean)
		If IsDisposed Then Return
		' Stopping first makes each call restart the countdown, so an earlier timer cannot clear
		' newly shown text.
		tutorialDisplayTimer.Stop()
		' Nothing is treated as empty, and the form is repainted only when the text changes under
		' an ordinal comparison.
		Dim normalized As String = If(displayText, String.Empty)
		If Not String.Equals(currentKeys, normalized, StringComparison.Ordinal) Then
			currentKeys = normalized
			Invalidate()
		End If

		' Empty text never starts the timer; held text stays until a later call replaces or clears
		' it.
		If Not holdVisible AndAlso currentKeys.Length <> 0 Then
			tutorialDisplayTimer.Start()
		End If
	End Sub

	''' <summary>Clears the tutorial's key line.</summary>
	Public Sub ResetTutorialKeys()
		If IsDisposed Then Return
		tutorialDisplayTimer.Stop()
		If currentKeys.Length <> 0 Then
			currentKeys = String.Empty
			Invalidate()
		End If
	End Sub

	Private Sub OnTutorialDisplayTimerTick(sender As Object, e As EventArgs)
		' ResetTutorialKeys stops the timer, so each start fires at most one tick.
		ResetTutorialKeys()
	End Sub

	''' <summary>Paints tutorial key presentation.</summary>
	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		MyBase.OnPaint(e)

		Using borderPen As New Pen(Color.FromArgb(111, 111, 111), 1.0F)
			e.Graphics.DrawRectangle(borderPen, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
		End Using

		' The border is always drawn; the text is drawn only when present.
		If currentKeys.Length = 0 Then Exit Sub

		' Shrinks each side by 14 and 8 pixels: the default 340×118 client gives a 312×102 text
		' area.
		Dim contentRect As Rectangle = Rectangle.Inflate(ClientRectangle, -14, -8)
		If contentRect.Width <= 0 OrElse contentRect.Height <= 0 Then Exit Sub

		' Grootste font waarin de tekst past.
		Dim fontSize As Single = Math.Min(52.0F, Math.Max(16.0F, contentRect.Height * 0.36F))
		' Starts at 0.36 of the content height, clamped to 16–52, and steps down 1 point until the
		' text fits. For a 102-pixel height it starts at 36.72. If nothing fits, it stops at the
		' first size of 12 or below, and DrawText truncates with an ellipsis.
		While fontSize > 12.0F
			Using textFont As New Font("Segoe UI", fontSize, FontStyle.Bold, GraphicsUnit.Point)
				' An unbounded proposed size measures the text's natural single-line extent.
				Dim measured As Size = TextRenderer.MeasureText(e.Graphics, currentKeys, textFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding)
				If measured.Width <= contentRect.Width AndAlso measured.Height <= contentRect.Height Then Exit While
			End Using
			fontSize -= 1.0F
		End While

		Using textFont As New Font("Segoe UI", fontSize, FontStyle.Bold, GraphicsUnit.Point)
			TextRenderer.DrawText(e.Graphics,
				currentKeys,
				textFont,
				contentRect,
				Color.White,
				TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis)
		End Using
	End Sub

	<Flags>
	Private Enum DragEdges
		None = 0
		Left = 1
		Right = 2
		Top = 4
		Bottom = 8
		Move = 16
	End Enum

	Private Function HitTest(location As Point) As DragEdges
		Dim onLeft As Boolean = location.X < GripSize
		Dim onRight As Boolean = location.X >= ClientSize.Width - GripSize
		Dim onTop As Boolean = location.Y < GripSize
		Dim onBottom As Boolean = location.Y >= ClientSize.Height - GripSize
		Dim kinds As DragEdges = DragEdges.None
		If onLeft Then kinds = kinds Or DragEdges.Left
		If onRight Then kinds = kinds Or DragEdges.Right
		If onTop Then kinds = kinds Or DragEdges.Top
		If onBottom Then kinds = kinds Or DragEdges.Bottom
		' A point in no edge band is treated as the interior, which moves the whole form.
		If kinds = 0 Then kinds = DragEdges.Move
		Return kinds
	End Function

	Private Shared Function CursorForHit(hit As DragEdges) As Cursor
		Dim horizontal As Boolean = (hit And (DragEdges.Left Or DragEdges.Right)) <> 0
		Dim vertical As Boolean = (hit And (DragEdges.Top Or DragEdges.Bottom)) <> 0
		If horizontal AndAlso vertical Then
			' Only these two exact corner pairs use the NW–SE cursor; the other corner pairs fall
			' through to NE–SW.
			If hit = (DragEdges.Left Or DragEdges.Top) OrElse hit = (DragEdges.Right Or DragEdges.Bottom) Then
				Return Cursors.SizeNWSE
			End If
			Return Cursors.SizeNESW
		End If
		If horizontal Then Return Cursors.SizeWE
		If vertical Then Return Cursors.SizeNS
		Return Cursors.SizeAll
	End Function

	Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
		MyBase.OnMouseDown(e)
		If e.Button <> MouseButtons.Left Then Exit Sub
		dragKind = HitTest(e.Location)
		' Screen coordinates keep the delta stable while the form itself moves under the cursor.
		dragStartScreen = Cursor.Position
		dragStartBounds = Bounds
		' Capture keeps mouse moves arriving after the cursor leaves the form.
		Capture = True
	End Sub

	Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
		MyBase.OnMouseMove(e)
		If dragKind = DragEdges.None Then
			Cursor = CursorForHit(HitTest(e.Location))
			Exit Sub
		End If

		If Parent Is Nothing Then Exit Sub

		Dim parentBounds As Rectangle = Parent.ClientRectangle
		Dim deltaX As Integer = Cursor.Position.X - dragStartScreen.X
		Dim deltaY As Integer = Cursor.Position.Y - dragStartScreen.Y
		Dim candidate As Rectangle = dragStartBounds

		If dragKind = DragEdges.Move Then
			candidate.X = dragStartBounds.X + deltaX
			candidate.Y = dragStartBounds.Y + deltaY
		Else
			If (dragKind And DragEdges.Left) <> 0 Then
				Dim newLeft As Integer = dragStartBounds.Left + deltaX
				' Keeps the fixed right edge at least MinimumSize.Width away. For example, with X
				' 100 and width 340 (right edge 440), a delta of +400 gives min(500, 370) = 370,
				' so the width becomes 70.
				candidate.X = Math.Max(parentBounds.Left, Math.Min(newLeft, dragStartBounds.Right - MinimumSize.Width))
				candidate.Width = dragStartBounds.Right - candidate.X
			End If

			If (dragKind And DragEdges.Right) <> 0 Then
				' The width follows the cursor but cannot push the right edge past the parent's
				' right.
				candidate.Width = Math.Max(MinimumSize.Width, Math.Min(dragStartBounds.Width + deltaX, parentBounds.Right - candidate.X))
			End If

			If (dragKind And DragEdges.Top) <> 0 Then
				Dim newTop As Integer = dragStartBounds.Top + deltaY
				candidate.Y = Math.Max(parentBounds.Top, Math.Min(newTop, dragStartBounds.Bottom - MinimumSize.Height))
				candidate.Height = dragStartBounds.Bottom - candidate.Y
			End If

			If (dragKind And DragEdges.Bottom) <> 0 Then
				candidate.Height = Math.Max(MinimumSize.Height, Math.Min(dragStartBounds.Height + deltaY, parentBounds.Bottom - candidate.Y))
			End If
		End If

		' A plain move is clamped only here.
		Bounds = ConstrainToParent(candidate)
	End Sub

	Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
		MyBase.OnMouseUp(e)
		' Ignores other buttons and any button release that did not end a drag.
		If e.Button <> MouseButtons.Left OrElse dragKind = DragEdges.None Then Exit Sub
		dragKind = DragEdges.None
		Capture = False
		RaiseEvent TutorialBoundsCommitted(Me, EventArgs.Empty)
	End Sub

	Public Function ConstrainToParent(candidate As Rectangle) As Rectangle
		If Parent Is Nothing Then Return candidate

		Dim parentBounds As Rectangle = Parent.ClientRectangle
		' The size is at least the minimum and at most the parent's size, except that it never
		' drops below the minimum even in a smaller parent.
		Dim newWidth As Integer = Math.Min(Math.Max(MinimumSize.Width, candidate.Width), Math.Max(MinimumSize.Width, parentBounds.Width))
		Dim newHeight As Integer = Math.Min(Math.Max(MinimumSize.Height, candidate.Height), Math.Max(MinimumSize.Height, parentBounds.Height))
		' Then the position is clamped so the rectangle fits: in a 300-wide parent, X 250 with
		' width 100 becomes X 200.
		Dim newLeft As Integer = Math.Max(parentBounds.Left, Math.Min(candidate.X, parentBounds.Right - newWidth))
		Dim newTop As Integer = Math.Max(parentBounds.Top, Math.Min(candidate.Y, parentBounds.Bottom - newHeight))
		Return New Rectangle(newLeft, newTop, newWidth, newHeight)
	End Function

End Class
