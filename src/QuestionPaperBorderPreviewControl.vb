' Draws a scaled preview of a portrait page showing the configured page border and the writable
' content area. OnPaint fits a page of 210 by 297 proportions into the client area, centres it,
' and paints it white with a grey outline. It then draws the border lines and, on top of them, the
' dashed content rectangle. Both helpers convert millimetres to pixels with the same scale (page
' pixel width divided by 210) and read the settings held in PreviewSettings. Assigning new
' settings triggers a repaint.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Friend NotInheritable Class QuestionPaperBorderPreviewControl
    Inherits Control

    ''' <summary>
    ''' Starts with default settings and is never set to Nothing through the property, because the
    ''' setter substitutes defaults.
    ''' </summary>
    Private SettingsValue As QuestionPaperPageBorderSettings = New QuestionPaperPageBorderSettings()

    Public Property PreviewSettings As QuestionPaperPageBorderSettings
        Get
            Return SettingsValue
        End Get
        Set(value As QuestionPaperPageBorderSettings)
            ' Default settings have style None, so assigning Nothing clears the border. Invalidate
            ' makes the change visible on the next paint.
            SettingsValue = If(value, New QuestionPaperPageBorderSettings())
            Invalidate()
        End Set
    End Property

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.FromArgb(236, 236, 236)
        ' After the 14-pixel inset on each side, this keeps the work area at least 152 by 217
        ' pixels.
        MinimumSize = New Size(180, 245)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

        Dim workArea = ClientRectangle
        workArea.Inflate(-14, -14)
        ' On a control 28 pixels or less in either dimension, only the background is painted.
        If workArea.Width <= 0 OrElse workArea.Height <= 0 Then Return

        ' The page is fitted width-first and switches to height-limited when it would overflow.
        ' For example, a 300 by 300 work area gives height round(300 / 0.7071) = 424, which is
        ' over 300, so height becomes 300 and width round(300 * 0.7071) = 212.
        Const paperAspectRatio As Double = 210.0R / 297.0R
        Dim pageWidth = workArea.Width
        Dim pageHeight = CInt(Math.Round(pageWidth / paperAspectRatio))
        If pageHeight > workArea.Height Then
            pageHeight = workArea.Height
            pageWidth = CInt(Math.Round(pageHeight * paperAspectRatio))
        End If

        ' Integer division centres the page. Math.Max keeps both sides at least 1 pixel after
        ' rounding.
        Dim pageRect = New Rectangle(
            workArea.Left + (workArea.Width - pageWidth) \ 2,
            workArea.Top + (workArea.Height - pageHeight) \ 2,
            Math.Max(1, pageWidth),
            Math.Max(1, pageHeight))

        Using background As New SolidBrush(Color.White)
            e.Graphics.FillRectangle(background, pageRect)
        End Using

        Using outline As New Pen(Color.FromArgb(165, 165, 165), 1.0F)
            e.Graphics.DrawRectangle(outline, pageRect)
        End Using

        ' The border is drawn before the content bounds so the dashed content rectangle stays
        ' visible on top of it.
        DrawPreviewBorder(e.Graphics, pageRect)
        DrawContentBounds(e.Graphics, pageRect)
    End Sub

    ''' <summary>
    ''' Draws one rectangle per entry of GetLineWidthsMm, outermost first. The first line starts at
    ''' the safe border distance, and each later line moves inward by the previous pen width plus
    ''' the scaled gap.
    ''' </summary>
    Private Sub DrawPreviewBorder(targetGraphics As Graphics, pageRect As Rectangle)
        Dim settings = SettingsValue
        If settings Is Nothing OrElse Not settings.IsVisible Then Return

        ' For a 212-pixel page the scale is about 1.01 px/mm, so the 15 mm minimum distance lands
        ' about 15.1 pixels in.
        Dim pageScale = CSng(pageRect.Width / 210.0R)
        Dim nextInset = CSng(settings.GetSafePageBorderDistanceMm()) * pageScale
        Dim lineWidths = settings.GetLineWidthsMm()

        Dim borderDashStyle As DashStyle = DashStyle.Solid
        If settings.Style = QuestionPaperPageBorderStyle.Dotted Then
            borderDashStyle = DashStyle.Dot
        ElseIf settings.Style = QuestionPaperPageBorderStyle.Dashed Then
            borderDashStyle = DashStyle.Dash
        End If

        For Each lineWidthMm As Double In lineWidths
            ' Pens are at least 1 pixel wide so thin lines stay visible on small previews.
            Dim penWidth = Math.Max(1.0F, CSng(lineWidthMm) * pageScale)
            Dim borderRect = CreateInsetRectangle(pageRect, nextInset, penWidth)
            ' Once a rectangle collapses, every further line would be smaller still, so drawing
            ' stops. Exit For and Return both end the method here because nothing follows the
            ' loop.
            If borderRect.Width <= 0.0F Then Exit For
            If borderRect.Height <= 0.0F Then Return

            Using borderPen As New Pen(settings.BorderColor, penWidth)
                borderPen.Alignment = PenAlignment.Inset
                borderPen.DashStyle = borderDashStyle
                targetGraphics.DrawRectangle(borderPen, borderRect.X, borderRect.Y, borderRect.Width, borderRect.Height)
            End Using

            ' Accumulates in pixels, so rounding of each line width carries into the position of
            ' the next.
            nextInset += penWidth + CSng(settings.BorderGapMm) * pageScale
        Next
    End Sub

    ''' <summary>
    ''' The inset array is ordered top, right, bottom, left, hence indices 3, 0, 1, 2 map to left,
    ''' top, right, bottom. Without settings, the minimum writing margin is used on every side.
    ''' </summary>
    Private Sub DrawContentBounds(targetGraphics As Graphics, pageRect As Rectangle)
        Dim settings = SettingsValue
        Dim pageScale = CSng(pageRect.Width / 210.0R)
        Dim contentInsetsMm = If(settings Is Nothing,
                                  New Double() {QuestionPaperPageBorderSettings.MinimumSafeWritingMarginMm,
                                               QuestionPaperPageBorderSettings.MinimumSafeWritingMarginMm,
                                               QuestionPaperPageBorderSettings.MinimumSafeWritingMarginMm,
                                               QuestionPaperPageBorderSettings.MinimumSafeWritingMarginMm},
                                  settings.GetContentInsetSidesMm())
        Dim leftInset = CSng(contentInsetsMm(3)) * pageScale
        Dim topInset = CSng(contentInsetsMm(0)) * pageScale
        Dim rightInset = CSng(contentInsetsMm(1)) * pageScale
        Dim bottomInset = CSng(contentInsetsMm(2)) * pageScale

        Dim contentRect = CreateInsetRectangle(pageRect, leftInset, topInset, rightInset, bottomInset, 1.0F)

        If contentRect.Width <= 0.0F OrElse contentRect.Height <= 0.0F Then Return

        Using contentPen As New Pen(Color.FromArgb(150, 90, 90, 90), 1.0F)
            contentPen.DashStyle = DashStyle.Dash
            targetGraphics.DrawRectangle(contentPen, contentRect.X, contentRect.Y, contentRect.Width, contentRect.Height)
        End Using
    End Sub

    ''' <summary>
    ''' Moves every edge inward by the inset plus half the pen width, clamping negatives to zero.
    ''' Width and height are clamped at zero rather than going negative. Example: a 0 to 212 source
    ''' with inset 15.1 and pen 1 gives left 15.6, right 196.4 and width 180.8.
    ''' </summary>
    Private Shared Function CreateInsetRectangle(source As Rectangle, inset As Single, penWidth As Single) As RectangleF
        Dim safeInset = Math.Max(0.0F, inset)
        Dim halfPen = Math.Max(0.0F, penWidth / 2.0F)
        Dim leftEdge = source.Left + safeInset + halfPen
        Dim topEdge = source.Top + safeInset + halfPen
        Dim rightEdge = source.Right - safeInset - halfPen
        Dim bottomEdge = source.Bottom - safeInset - halfPen
        Return New RectangleF(leftEdge, topEdge, Math.Max(0.0F, rightEdge - leftEdge), Math.Max(0.0F, bottomEdge - topEdge))
    End Function

    ''' <summary>
    ''' Per-side variant of the same calculation, used for the content rectangle.
    ''' </summary>
    Private Shared Function CreateInsetRectangle(source As Rectangle, leftInset As Single, topInset As Single, rightInset As Single, bottomInset As Single, penWidth As Single) As RectangleF
        Dim halfPen = Math.Max(0.0F, penWidth / 2.0F)
        Dim leftEdge = source.Left + Math.Max(0.0F, leftInset) + halfPen
        Dim topEdge = source.Top + Math.Max(0.0F, topInset) + halfPen
        Dim rightEdge = source.Right - Math.Max(0.0F, rightInset) - halfPen
        Dim bottomEdge = source.Bottom - Math.Max(0.0F, bottomInset) - halfPen
        Return New RectangleF(leftEdge, topEdge, Math.Max(0.0F, rightEdge - leftEdge), Math.Max(0.0F, bottomEdge - topEdge))
    End Function

End Class
