' Draws a flat button as a circle centred in its client area, with a symbol in the upper half and
' a caption in the lower half. OnPaint does all the drawing. It clears the whole surface with the
' first fully opaque ancestor background, so the corners outside the circle match the container.
' It then fills the circle with BackColor, strokes the border and draws the two texts.
' IsSelectedTool decides border width and colour, but setting it does not repaint, so whoever
' changes it must call Invalidate.
Imports System.Drawing.Drawing2D

Friend Class OMRToolboxButton
    Inherits Button

    ' Gets or sets the symbol or text displayed centered inside the button, for example "T", "□" or "●".
    Public Property ToolSymbol As String = ""

    ' Gets or sets the descriptive toolbox text displayed inside the circular button.
    Public Property ToolCaption As String = ""

    ' Gets or sets a value indicating whether this button represents the active tool.
    Public Property IsSelectedTool As Boolean = False

    ' Initializes an instance of the class
    Public Sub New()
        ' Initialization.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        ' OnPaint clears and redraws the whole surface every time, so buffering keeps resizes and
        ' selection changes from flickering.
        Me.DoubleBuffered = True
        ' The circle is only painted and the button keeps its rectangular shape, so clicks in the
        ' corners outside the circle still reach the button.
        Me.Region = Nothing
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        ' Call base class implementation.
        MyBase.OnResize(e)

        ' Any region is released and cleared on each resize, so no clipping shape from an earlier
        ' size stays behind before the circle is recomputed.
        If Me.Region IsNot Nothing Then
            Me.Region.Dispose()
            Me.Region = Nothing
        End If

        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Left empty on purpose, because OnPaint clears the surface itself and a base background pass
    ''' would only add a second paint.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
    End Sub

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        ' Initialize.
        Dim graphics As Graphics = pevent.Graphics

        graphics.SmoothingMode = SmoothingMode.AntiAlias
        graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
        graphics.CompositingQuality = CompositingQuality.HighQuality
        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic

        ' Inside the toolbox, the direct parent is a Transparent flow panel, so the loop moves up
        ' to the root panel and uses its opaque gray.
        Dim OpaqueBackColor As Color = Me.ResolveOpaqueAncestorBackColor()
        graphics.Clear(OpaqueBackColor)

        Dim borderWidth As Single = If(Me.IsSelectedTool, 2.0F, 1.0F)
        ' Worked example for a 46x46 button: unselected gives border 1, inset 2.5 and diameter
        ' 46-5-1 = 40 at x = 3. Selected gives border 2, inset 3 and diameter 39 at x = 3.5.
        Dim insetInPixels As Single = 2.0F + (borderWidth / 2.0F)
        ' Math.Max keeps the diameter at 1 or more when the button is tiny or has zero size.
        Dim circleDiameter As Single = Math.Max(1.0F, Math.Min(CType(Me.ClientSize.Width, Single), CType(Me.ClientSize.Height, Single)) - (insetInPixels * 2.0F) - 1.0F)
        Dim circleX As Single = (CType(Me.ClientSize.Width, Single) - circleDiameter) / 2.0F
        Dim circleY As Single = (CType(Me.ClientSize.Height, Single) - circleDiameter) / 2.0F
        Dim circleRectangle As New RectangleF(circleX, circleY, circleDiameter, circleDiameter)

        Using circleFillBrush As SolidBrush = New SolidBrush(Me.BackColor)
            graphics.FillEllipse(circleFillBrush, circleRectangle)
        End Using

        Me.DrawCircleBorder(graphics, circleRectangle, borderWidth)
        Me.DrawButtonText(graphics, circleRectangle)

        ' Finished.
        Return
    End Sub

    Private Function ResolveOpaqueAncestorBackColor() As Color
        ' Resolves a background color for parents that use transparent or semi-transparent backgrounds.
        Dim ancestorControl As Control = Me.Parent

        While ancestorControl IsNot Nothing
            Dim ancestorBackColor As Color = ancestorControl.BackColor
            ' Only an alpha of 255 counts, so semi-transparent ancestors are skipped as well.
            If ancestorBackColor <> Color.Transparent AndAlso ancestorBackColor.A = 255 Then Return ancestorBackColor
            ancestorControl = ancestorControl.Parent
        End While

        ' Used when no ancestor is opaque or the button has no parent yet.
        Return Color.DarkSlateGray
    End Function

    Private Sub DrawCircleBorder(ByVal graphics As Graphics, ByVal circleRectangle As RectangleF, ByVal borderWidth As Single)
        ' Initialize.
        Dim BorderColor As Color = If(Me.IsSelectedTool, Color.DeepSkyBlue, Me.FlatAppearance.BorderColor)

        Using borderPen As Pen = New Pen(BorderColor, borderWidth)
            ' Inset alignment keeps the whole stroke inside circleRectangle, so a 2 px selected
            ' border is not clipped at the edge.
            borderPen.Alignment = PenAlignment.Inset
            graphics.DrawEllipse(borderPen, circleRectangle)
        End Using

        ' Finished.
        Return
    End Sub

    Private Sub DrawButtonText(ByVal graphics As Graphics, ByVal circleRectangle As RectangleF)
        ' Initialize.
        Dim SymbolText As String = If(Me.ToolSymbol, String.Empty)
        Dim CaptionText As String = If(Me.ToolCaption, String.Empty)

        ' Relative font sizes for the smaller 46 px toolbox buttons.
        Dim symbolFontSize As Single = CSng(Math.Max(7.0R, Math.Min(10.0R, circleRectangle.Height * 0.2R)))
        ' For a 40 px circle, the symbol size is 8 pt (40 × 0.2). The caption size is 4.64 pt,
        ' which lies inside the 4.5–5.8 clamp.
        Dim captionFontSize As Single = CSng(Math.Max(4.5R, Math.Min(5.8R, circleRectangle.Height * 0.116R)))

        ' Create symbol and caption fonts.
        Using symbolFont As Font = New Font("Segoe UI", symbolFontSize, FontStyle.Bold, GraphicsUnit.Point)
            Using captionFont As Font = New Font("Segoe UI", captionFontSize, FontStyle.Bold, GraphicsUnit.Point)
                Dim circleBounds As Rectangle = Rectangle.Round(circleRectangle)

                ' Small per-button horizontal margins.
                Dim symbolHorizontalMargin As Integer = Math.Max(2, CInt(circleRectangle.Width * 0.08R))
                ' For a 40 px circle, the margins are 3 px on the symbol sides and 4 px on top,
                ' and the caption margin works out to 2 px.
                Dim symbolTopMargin As Integer = Math.Max(2, CInt(circleRectangle.Height * 0.1R))
                Dim captionHorizontalMargin As Integer = Math.Max(2, CInt(circleRectangle.Width * 0.06R))

                ' Symbol rectangle (larger)
                Dim symbolRectangleBounds As Rectangle = New Rectangle(
                    circleBounds.Left + symbolHorizontalMargin,
                    circleBounds.Top + symbolTopMargin,
                    Math.Max(1, circleBounds.Width - (symbolHorizontalMargin * 2)),
                    Math.Max(1, CInt(circleRectangle.Height * 0.4R)))

                ' Caption rectangle with per-button margins and visually centered lower area.
                Dim captionRectangleBounds As Rectangle = New Rectangle(
                    circleBounds.Left + captionHorizontalMargin,
                    circleBounds.Top + CInt(circleRectangle.Height * 0.5R),
                    Math.Max(1, circleBounds.Width - (captionHorizontalMargin * 2)),
                    Math.Max(1, CInt(circleRectangle.Height * 0.36R)))

                ' Draw symbol and caption.
                TextRenderer.DrawText(graphics, SymbolText, symbolFont, symbolRectangleBounds, Me.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                ' EndEllipsis shortens long localized captions so they stay inside the caption
                ' box; the symbol is drawn without it.
                TextRenderer.DrawText(graphics, CaptionText, captionFont, captionRectangleBounds, Me.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPadding)
            End Using
        End Using

        ' Finished.
        Return
    End Sub

End Class
