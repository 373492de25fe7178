Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Paints the shared palette as two large squares for the primary and secondary colours, a 2×2
''' block of saved swatches in the top-right corner and a swap indicator, all sized from the
''' control's client area. Clicks are mapped to OMRDesignerColorPaletteStore calls, and the store's
''' ColorsChanged event makes every instance repaint, so all palettes stay in step. Painting and hit
''' testing share CalculateRectangles, so the areas drawn are the areas that respond to clicks.
''' </summary>
Friend NotInheritable Class OMREyedropperPaletteControl
    Inherits Control

    Public Sub New()
        ' Double buffering with user painting removes flicker, and ResizeRedraw repaints the whole
        ' control when it is resized, because every rectangle depends on the client size.
        SetStyle(
            ControlStyles.AllPaintingInWmPaint Or
            ControlStyles.OptimizedDoubleBuffer Or
            ControlStyles.ResizeRedraw Or
            ControlStyles.UserPaint,
            True)
        BackColor = Color.FromArgb(76, 78, 83)
        Cursor = Cursors.Hand
        TabStop = False

        ' The store's event is shared, so it holds a reference to this control until Dispose
        ' removes the handler.
        AddHandler OMRDesignerColorPaletteStore.ColorsChanged, AddressOf PaletteStore_ColorsChanged
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RemoveHandler OMRDesignerColorPaletteStore.ColorsChanged, AddressOf PaletteStore_ColorsChanged
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Sub PaletteStore_ColorsChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Skips repainting if the event fires while or after the control is disposed.
        If Not IsDisposed Then
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

        Using backgroundBrush As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(backgroundBrush, ClientRectangle)
        End Using

        Using borderPen As New Pen(Color.FromArgb(50, 52, 56), 1.0F)
            e.Graphics.DrawRectangle(borderPen, 0, 0, Math.Max(0, ClientSize.Width - 1), Math.Max(0, ClientSize.Height - 1))
        End Using

        Dim primaryRect As Rectangle
        Dim secondaryRect As Rectangle
        Dim swatchRects As Rectangle() = Array.Empty(Of Rectangle)()
        Dim swapRect As Rectangle
        CalculateRectangles(primaryRect, secondaryRect, swatchRects, swapRect)

        ' The secondary square is drawn first, so where the two squares overlap the primary square
        ' lies on top.
        DrawColorSquare(e.Graphics, secondaryRect, OMRDesignerColorPaletteStore.SecondaryColor)
        DrawColorSquare(e.Graphics, primaryRect, OMRDesignerColorPaletteStore.PrimaryColor)
        Dim currentState = OMRDesignerColorPaletteStore.Current
        ' Never reads more than the four swatches that Normalize guarantees in the store.
        For swatchIndex As Integer = 0 To Math.Min(3, swatchRects.Length - 1)
            DrawColorSquare(e.Graphics, swatchRects(swatchIndex), Color.FromArgb(currentState.SavedColorsArgb(swatchIndex)))
        Next

        DrawSwapIndicator(e.Graphics, swapRect)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)

        Dim primaryRect As Rectangle
        Dim secondaryRect As Rectangle
        Dim swatchRects As Rectangle() = Array.Empty(Of Rectangle)()
        Dim swapRect As Rectangle
        CalculateRectangles(primaryRect, secondaryRect, swatchRects, swapRect)

        ' The swap area is tested first, so a left click where it overlaps a colour square swaps
        ' rather than applying a swatch. Clicks on the large squares themselves do nothing.
        If swapRect.Contains(e.Location) AndAlso e.Button = MouseButtons.Left Then
            OMRDesignerColorPaletteStore.SwapPrimarySecondary()
            Return
        End If

        For swatchIndex As Integer = 0 To swatchRects.Length - 1
            If swatchRects(swatchIndex).Contains(e.Location) Then
                ' On a swatch, a right click sets the secondary colour and a left click sets the
                ' primary colour; any other button is ignored.
                If e.Button = MouseButtons.Right Then
                    OMRDesignerColorPaletteStore.ApplySavedColorToSecondary(swatchIndex)
                    Return
                End If

                If e.Button <> MouseButtons.Left Then
                    Exit For
                End If

                OMRDesignerColorPaletteStore.ApplySavedColorToPrimary(swatchIndex)
                Return
            End If
        Next
    End Sub

    Private Sub CalculateRectangles(
        ByRef primaryRect As Rectangle,
        ByRef secondaryRect As Rectangle,
        ByRef swatchRects As Rectangle(),
        ByRef swapRect As Rectangle)
        ' Sizes are computed from at least 12 pixels, so a control that is tiny or collapsed still
        ' gets rectangles with positive sizes. At 50×50 the squares are 23 pixels and the swatches
        ' 8 pixels.
        Dim drawWidth As Integer = Math.Max(12, ClientSize.Width)
        Dim drawHeight As Integer = Math.Max(12, ClientSize.Height)
        Dim selectionSquareSize As Integer = Math.Max(7, CInt(Math.Min(drawWidth, drawHeight) * 0.46R))
        Dim swatchSize As Integer = Math.Max(3, CInt(Math.Min(drawWidth, drawHeight) * 0.16R))

        primaryRect = New Rectangle(2, 2, selectionSquareSize, selectionSquareSize)
        ' The secondary square sits in the bottom-right corner with a 2-pixel margin; at 50×50 it
        ' starts at (25, 25).
        secondaryRect = New Rectangle(
            Math.Max(2, drawWidth - selectionSquareSize - 2),
            Math.Max(2, drawHeight - selectionSquareSize - 2),
            selectionSquareSize,
            selectionSquareSize)

        ' The x position where the swatch block starts: two swatches and a 1-pixel gap end one
        ' pixel short of the right edge; at width 50 it is 32, giving columns at x 32 and 41.
        Dim swatchColumnWidth As Integer = Math.Max(1, drawWidth - (swatchSize * 2) - 2)
        swatchRects = {
            New Rectangle(swatchColumnWidth, 2, swatchSize, swatchSize),
            New Rectangle(swatchColumnWidth + swatchSize + 1, 2, swatchSize, swatchSize),
            New Rectangle(swatchColumnWidth, 3 + swatchSize, swatchSize, swatchSize),
            New Rectangle(swatchColumnWidth + swatchSize + 1, 3 + swatchSize, swatchSize, swatchSize)
        }

        ' Covers the band between the two squares, with a minimum size of 5×5; at 50×50 this is
        ' (23, 21) with a width of 5 and a height of 27.
        swapRect = New Rectangle(
            Math.Max(1, primaryRect.Right - 2),
            Math.Max(1, secondaryRect.Top - 4),
            Math.Max(5, secondaryRect.Left - primaryRect.Right + 5),
            Math.Max(5, secondaryRect.Bottom - primaryRect.Bottom + 4))
    End Sub

    Private Shared Sub DrawColorSquare(ByVal graphics As Graphics, ByVal rectangleValue As Rectangle, ByVal colorValue As Color)
        Using fillBrush As New SolidBrush(colorValue)
            graphics.FillRectangle(fillBrush, rectangleValue)
        End Using

        Using outlinePen As New Pen(Color.FromArgb(230, 230, 230), 1.0F)
            graphics.DrawRectangle(outlinePen, rectangleValue)
        End Using
    End Sub

    Private Shared Sub DrawSwapIndicator(ByVal graphics As Graphics, ByVal rectangleValue As Rectangle)
        ' Areas smaller than 4 pixels are skipped, because the arrows would collapse onto each
        ' other.
        If rectangleValue.Width < 4 OrElse rectangleValue.Height < 4 Then
            Return
        End If

        Using arrowPen As New Pen(Color.FromArgb(205, 208, 214), 1.0F)
            arrowPen.EndCap = LineCap.ArrowAnchor
            ' The top arrow points right and the bottom arrow points left, to show that the two
            ' colours are exchanged.
            graphics.DrawLine(arrowPen, rectangleValue.Left, rectangleValue.Top + 1, rectangleValue.Right - 1, rectangleValue.Top + 1)
            graphics.DrawLine(arrowPen, rectangleValue.Right - 1, rectangleValue.Bottom - 1, rectangleValue.Left, rectangleValue.Bottom - 1)
        End Using
    End Sub
End Class
