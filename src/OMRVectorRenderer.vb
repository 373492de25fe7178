' Draws an A4 optical-mark answer sheet onto a GDI+ Graphics as vector shapes, with every
' coordinate, pen width and font size given in millimetres. Render first gets a uniform
' millimetre-to-pixel scale and centring offset from CalculatePageTransform and installs them as
' the world transform, so all helpers below work purely in page millimetres. It then paints the
' paper, header, question blocks and optional guides in that order, so later items cover earlier
' ones. Question layout is computed separately by BuildGeometry into row and bubble rectangles,
' and the drawing pass pairs each row back to its block by object identity. The caller's Graphics
' settings are saved before drawing and restored afterwards.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' Holds only shared members; the private constructor below stops callers from creating instances.
''' </summary>
Friend NotInheritable Class OMRVectorRenderer
    ''' <summary>
    ''' Page size in millimetres; the page matrix maps these units to pixels, so every rectangle
    ''' below is expressed in them.
    ''' </summary>
    Public Const A4WidthMillimeters As Single = 210.0F
    Public Const A4HeightMillimeters As Single = 297.0F
    Public Const PrintableMarginMillimeters As Single = 10.0F
    ''' <summary>
    ''' Space between the question-number area and the first bubble, added only when the number area
    ''' has a positive width.
    ''' </summary>
    Private Const DefaultQuestionNumberToBubbleGapMm As Single = 1.3F
    ''' <summary>
    ''' Widths or heights at or below this are treated as empty, and that geometry or text is
    ''' skipped.
    ''' </summary>
    Private Const MinimumLogicalSizeMm As Single = 0.01F
    ''' <summary>
    ''' Line widths are in millimetres and scale with the page; at about 3.78 px/mm, 0.18 mm is
    ''' roughly 0.68 px.
    ''' </summary>
    Private Const PageBorderWidthMm As Single = 0.18F
    Private Const MarginGuideWidthMm As Single = 0.16F

    Private Shared ReadOnly PageBorderColor As Color = Color.FromArgb(125, 125, 125)
    Private Shared ReadOnly MarginGuideColor As Color = Color.FromArgb(175, 175, 175)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fits the page into the target letterbox-style. For an 800x600 px target, scaleX = 3.81 and
    ''' scaleY = 2.02, so scale = 2.02. The page becomes 424.2x600 px, and offsetX = Left + 187.9,
    ''' so the page sits centred horizontally.
    ''' </summary>
    Public Shared Function CalculatePageTransform(targetBoundsPixels As RectangleF) As OMRPageTransform
        Dim transform As New OMRPageTransform()
        ' An empty or negative target returns the transform as newly constructed; Render treats a
        ' non-positive PixelsPerMillimeter as nothing to draw.
        If targetBoundsPixels.Width <= 0F OrElse targetBoundsPixels.Height <= 0F Then Return transform

        Dim scaleX As Single = targetBoundsPixels.Width / A4WidthMillimeters
        Dim scaleY As Single = targetBoundsPixels.Height / A4HeightMillimeters
        ' One shared scale keeps the A4 aspect ratio, so millimetres stay square and bubbles stay
        ' round.
        Dim scale As Single = Math.Min(scaleX, scaleY)
        Dim pageWidth As Single = A4WidthMillimeters * scale
        Dim pageHeight As Single = A4HeightMillimeters * scale
        Dim offsetX As Single = targetBoundsPixels.Left + (targetBoundsPixels.Width - pageWidth) / 2.0F
        Dim offsetY As Single = targetBoundsPixels.Top + (targetBoundsPixels.Height - pageHeight) / 2.0F

        transform.PixelsPerMillimeter = scale
        transform.OffsetX = offsetX
        transform.OffsetY = offsetY
        transform.PageBoundsPixels = New RectangleF(offsetX, offsetY, pageWidth, pageHeight)
        Return transform
    End Function

    ''' <summary>
    ''' A missing selectedAnswers is allowed and simply shows no selections. A target with no area
    ''' returns without touching the Graphics.
    ''' </summary>
    Public Shared Sub Render(graphics As Graphics, targetBoundsPixels As RectangleF, layout As OMRTemplateLayoutDefinition, selectedAnswers As IReadOnlyDictionary(Of Integer, Integer), options As OMRRenderOptions)
        If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
        If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

        Dim transform As OMRPageTransform = CalculatePageTransform(targetBoundsPixels)
        If transform.PixelsPerMillimeter <= 0F Then Return

        ' The rendering modes and transform changed below are undone in Finally, even when drawing
        ' throws.
        Dim state As GraphicsState = graphics.Save()
        Try
            graphics.SmoothingMode = SmoothingMode.AntiAlias
            graphics.CompositingQuality = CompositingQuality.HighQuality
            graphics.InterpolationMode = InterpolationMode.HighQualityBicubic
            graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
            graphics.TextRenderingHint = TextRenderingHint.AntiAliasGridFit

            ' Matrix(s,0,0,s,dx,dy) maps a page point (x,y) to pixels (x*s+dx, y*s+dy). Because of
            ' this, pen widths and text em sizes given in millimetres also scale.
            Using pageMatrix As New Matrix(transform.PixelsPerMillimeter, 0F, 0F, transform.PixelsPerMillimeter, transform.OffsetX, transform.OffsetY)
                graphics.Transform = pageMatrix
            End Using

            ' Painted first so that transparent regions of blocks and fields show white paper
            ' rather than the target surface.
            If options.FillPaperBackground Then
                Using whiteBrush As New SolidBrush(Color.White)
                    graphics.FillRectangle(whiteBrush, 0F, 0F, OMRVectorRenderer.A4WidthMillimeters, OMRVectorRenderer.A4HeightMillimeters)
                End Using
            End If

            DrawHeaderBlock(graphics, layout.HeaderBlock)
            ' Geometry is rebuilt from the layout on every render, so layout edits take effect
            ' without any cache to invalidate.
            Dim geometry As OMRRenderGeometry = BuildGeometry(layout)
            DrawQuestionBlocks(graphics, layout, geometry, selectedAnswers, options.ShowAnswerSelections)

            ' Guides are drawn after all content so they stay visible on top of block backgrounds.
            If options.ShowMarginGuide Then DrawMarginGuide(graphics)
            If options.ShowPageBorder Then DrawPageBorder(graphics)
        Finally
            graphics.Restore(state)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty geometry for a null layout or a null block list. Null and hidden blocks are
    ''' skipped with the same test DrawQuestionBlocks uses, so only blocks that get drawn produce
    ''' rows.
    ''' </summary>
    Public Shared Function BuildGeometry(layout As OMRTemplateLayoutDefinition) As OMRRenderGeometry
        Dim geometry As New OMRRenderGeometry()
        If layout Is Nothing OrElse layout.QuestionBlocks Is Nothing Then Return geometry

        For Each block As OMRQuestionBlockLayoutItem In layout.QuestionBlocks
            If block Is Nothing OrElse Not block.IsVisible Then Continue For
            AddQuestionBlockGeometry(block, geometry)
        Next

        Return geometry
    End Function

    Private Shared Sub AddQuestionBlockGeometry(block As OMRQuestionBlockLayoutItem, geometry As OMRRenderGeometry)
        ' Column and row counts are clamped to at least 1 so the cell divisions below cannot
        ' divide by zero; a negative question count means no questions.
        Dim columnCount As Integer = Math.Max(1, block.ColumnCount)
        Dim rowCount As Integer = Math.Max(1, block.RowCount)
        Dim questionCount As Integer = Math.Max(0, block.QuestionCount)
        ' Title space is reserved only when the title is shown, and a negative height counts as
        ' zero.
        Dim titleHeight As Single = If(block.ShowTitle, CSng(Math.Max(0D, block.TitleHeightMm)), 0F)
        ' The grid occupies the block inside its padding and below the title.
        Dim gridLeft As Single = CSng(block.LeftMm + block.PaddingLeftMm)
        Dim gridTop As Single = CSng(block.TopMm + block.PaddingTopMm + titleHeight)
        Dim gridWidth As Single = CSng(block.WidthMm - block.PaddingLeftMm - block.PaddingRightMm)
        Dim gridHeight As Single = CSng(block.HeightMm - block.PaddingTopMm - block.PaddingBottomMm - titleHeight)

        ' A block padded down to nothing produces no rows at all.
        If gridWidth <= OMRVectorRenderer.MinimumLogicalSizeMm OrElse gridHeight <= OMRVectorRenderer.MinimumLogicalSizeMm Then Return

        ' Only count-1 gaps sit between cells, and negative gaps count as zero here. For example,
        ' a 190 mm grid with 3 columns and 5 mm gaps gives (190 - 10) / 3 = 60 mm cells.
        Dim columnGapTotal As Single = CSng(Math.Max(0, columnCount - 1) * Math.Max(0D, block.ColumnGapMm))
        Dim rowGapTotal As Single = CSng(Math.Max(0, rowCount - 1) * Math.Max(0D, block.RowGapMm))
        Dim cellWidth As Single = (gridWidth - columnGapTotal) / columnCount
        Dim cellHeight As Single = (gridHeight - rowGapTotal) / rowCount
        If cellWidth <= OMRVectorRenderer.MinimumLogicalSizeMm OrElse cellHeight <= OMRVectorRenderer.MinimumLogicalSizeMm Then Return

        Dim optionCount As Integer = Math.Max(1, block.OptionCount)
        ' The diameter has a 0.5 mm floor, and centre spacing is never less than the diameter, so
        ' adjacent bubbles touch at most.
        Dim bubbleDiameter As Single = CSng(Math.Max(0.5D, block.BubbleDiameterMm))
        Dim optionSpacing As Single = CSng(Math.Max(CDbl(bubbleDiameter), block.OptionCenterSpacingMm))
        Dim numberWidth As Single = If(block.ShowQuestionNumbers, CSng(Math.Max(0D, block.QuestionNumberAreaWidthMm)), 0F)
        ' Span from the outer edge of the first bubble to the outer edge of the last. With 5
        ' options, a 4 mm diameter and 6 mm spacing, the span is 4 + 4*6 = 28 mm. An 8 mm number
        ' area then makes the content 8 + 1.3 + 28 = 37.3 mm.
        Dim optionSpanWidth As Single = bubbleDiameter + CSng(optionCount - 1) * optionSpacing
        Dim contentGapAfterNumber As Single = If(numberWidth > 0F, OMRVectorRenderer.DefaultQuestionNumberToBubbleGapMm, 0F)
        Dim contentWidth As Single = numberWidth + contentGapAfterNumber + optionSpanWidth

        For questionOffset As Integer = 0 To questionCount - 1
            Dim flowColumn As Integer
            Dim flowRow As Integer
            ' DownThenAcross fills down a column before moving right. With 10 rows, offset 23 is
            ' column 2, row 3. Row-first with 3 columns puts offset 23 at column 2, row 7.
            If block.FlowDirection = OMRQuestionFlowDirection.DownThenAcross Then
                flowColumn = questionOffset \ rowCount
                flowRow = questionOffset Mod rowCount
            Else
                flowColumn = questionOffset Mod columnCount
                flowRow = questionOffset \ columnCount
            End If
            ' Offsets at or past rows*columns overflow the grid, and every later offset overflows
            ' too, so the loop stops. With 10 rows, 3 columns and 35 questions, only 30 rows are
            ' produced.
            If flowColumn >= columnCount OrElse flowRow >= rowCount Then Exit For

            ' Flow indices are mirrored into physical cell positions, so right-to-left or
            ' bottom-to-top blocks keep question order while starting from the opposite side.
            Dim physicalColumnIndex As Integer = If(block.ColumnDirection = OMRHorizontalDirection.RightToLeft, columnCount - 1 - flowColumn, flowColumn)
            Dim physicalRowIndex As Integer = If(block.RowDirection = OMRVerticalDirection.BottomToTop, rowCount - 1 - flowRow, flowRow)
            Dim columnLeft As Single = gridLeft + physicalColumnIndex * (cellWidth + CSng(block.ColumnGapMm))
            Dim rowTop As Single = gridTop + physicalRowIndex * (cellHeight + CSng(block.RowGapMm))
            Dim rowBounds As New RectangleF(columnLeft, rowTop, cellWidth, cellHeight)
            ' Horizontal placement inside the cell uses the physical column, so alignment relative
            ' to the block still holds after mirroring.
            Dim contentLeft As Single = CalculateContentLeft(block.ContentAlignment, physicalColumnIndex, columnCount, columnLeft, cellWidth, contentWidth)
            Dim rowGeometry As New OMRQuestionRowGeometry() With {
                .QuestionNumber = block.StartQuestionNumber + questionOffset,
                .RowBoundsMm = rowBounds,
                .Block = block
            }
            ' Bubbles are centred vertically in the cell.
            Dim bubbleCenterY As Single = rowTop + cellHeight / 2.0F

            ' Left-to-right puts the number area at the left of the content, with option 1 closest
            ' to it and later options further right.
            If block.OptionDirection = OMRHorizontalDirection.LeftToRight Then
                rowGeometry.QuestionNumberBoundsMm = New RectangleF(contentLeft, rowTop, numberWidth, cellHeight)
                Dim firstBubbleCenterX As Single = contentLeft + numberWidth + contentGapAfterNumber + bubbleDiameter / 2.0F
                AddBubbles(rowGeometry, firstBubbleCenterX, bubbleCenterY, optionCount, optionSpacing, bubbleDiameter, True)
            Else
                ' Mirrored case: the number area sits at the right end of the content. The first
                ' centre is the rightmost bubble (with contentLeft 10, span 28 and diameter 4 it
                ' is at x=36), and later options step leftward, so option 1 still sits next to the
                ' number.
                rowGeometry.QuestionNumberBoundsMm = New RectangleF(contentLeft + contentWidth - numberWidth, rowTop, numberWidth, cellHeight)
                Dim firstBubbleCenterX As Single = contentLeft + optionSpanWidth - bubbleDiameter / 2.0F
                AddBubbles(rowGeometry, firstBubbleCenterX, bubbleCenterY, optionCount, optionSpacing, bubbleDiameter, False)
            End If

            ' Each bubble is stored both in its row and in the flat geometry list.
            geometry.QuestionRows.Add(rowGeometry)
            For Each bubble As OMRBubbleGeometry In rowGeometry.Bubbles
                geometry.Bubbles.Add(bubble)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Start and any unlisted alignment use the cell's left edge, Center centres the content, and
    ''' Finish puts it at the right edge. TowardCenter pushes content toward the middle of the
    ''' block. With 4 columns the centre index is 1.5, so columns 0 and 1 align right and columns 2
    ''' and 3 align left. With 3 columns, column 1 is centred.
    ''' </summary>
    Private Shared Function CalculateContentLeft(alignment As OMRQuestionContentAlignment, physicalColumnIndex As Integer, columnCount As Integer, columnLeftMm As Single, columnWidthMm As Single, contentWidthMm As Single) As Single
        ' Content wider than the cell is treated as exactly cell-wide, so the computed left never
        ' moves in front of the cell's left edge.
        Dim effectiveContentWidth As Single = Math.Min(contentWidthMm, columnWidthMm)
        Select Case alignment
            Case OMRQuestionContentAlignment.Center
                Return columnLeftMm + (columnWidthMm - effectiveContentWidth) / 2.0F
            Case OMRQuestionContentAlignment.Finish
                Return columnLeftMm + columnWidthMm - effectiveContentWidth
            Case OMRQuestionContentAlignment.TowardCenter
                If columnCount <= 1 Then Return columnLeftMm + (columnWidthMm - effectiveContentWidth) / 2.0F
                Dim centerColumn As Double = CDbl(columnCount - 1) / 2.0R
                If physicalColumnIndex < centerColumn Then Return columnLeftMm + columnWidthMm - effectiveContentWidth
                If physicalColumnIndex > centerColumn Then Return columnLeftMm
                Return columnLeftMm + (columnWidthMm - effectiveContentWidth) / 2.0F
            Case Else
                Return columnLeftMm
        End Select
    End Function

    ''' <summary>
    ''' Centres step by the spacing in the chosen direction; a first centre of 20 mm with 6 mm
    ''' spacing going left gives 20, 14, 8. Option numbers start at 1, matching the values expected
    ''' in selectedAnswers.
    ''' </summary>
    Private Shared Sub AddBubbles(rowGeometry As OMRQuestionRowGeometry, firstBubbleCenterX As Single, bubbleCenterY As Single, optionCount As Integer, optionCenterSpacingMm As Single, bubbleDiameterMm As Single, increaseX As Boolean)
        For optionIndex As Integer = 0 To optionCount - 1
            Dim directionSign As Single = If(increaseX, 1.0F, -1.0F)
            Dim centerX As Single = firstBubbleCenterX + optionIndex * optionCenterSpacingMm * directionSign
            Dim bounds As New RectangleF(centerX - bubbleDiameterMm / 2.0F, bubbleCenterY - bubbleDiameterMm / 2.0F, bubbleDiameterMm, bubbleDiameterMm)
            rowGeometry.Bubbles.Add(New OMRBubbleGeometry() With {
                .QuestionNumber = rowGeometry.QuestionNumber,
                .OptionNumber = optionIndex + 1,
                .BoundsMm = bounds,
                .Shape = rowGeometry.Block.BubbleShape
            })
        Next
    End Sub

    ''' <summary>
    ''' Field rectangles are offset from the header origin. The frame is drawn after the fields so
    ''' their fills cannot cover it.
    ''' </summary>
    Private Shared Sub DrawHeaderBlock(graphics As Graphics, header As OMRHeaderBlockLayoutItem)
        If header Is Nothing OrElse Not header.IsVisible Then Return

        Dim bounds As New RectangleF(CSng(header.LeftMm), CSng(header.TopMm), CSng(header.WidthMm), CSng(header.HeightMm))
        ' A colour with alpha 0 makes FillRectangle draw nothing, which gives a transparent
        ' background.
        FillRectangle(graphics, bounds, Color.FromArgb(header.BackgroundColorArgb))

        If header.ShowTitle AndAlso Not String.IsNullOrWhiteSpace(header.TitleText) Then
            ' The title is inset by the padding on the left, top and right. If the padding eats
            ' the whole width, the width clamps to MinimumLogicalSizeMm, and DrawVectorText then
            ' skips the title.
            Dim titleBounds As New RectangleF(bounds.Left + CSng(header.PaddingMm), bounds.Top + CSng(header.PaddingMm), Math.Max(OMRVectorRenderer.MinimumLogicalSizeMm, bounds.Width - CSng(header.PaddingMm) * 2.0F), CSng(Math.Max(0D, header.TitleHeightMm)))
            DrawVectorText(graphics, header.TitleText, header.TitleFontName, CSng(header.TitleFontSizeMm), header.TitleBold, Color.FromArgb(header.TitleColorArgb), titleBounds, StringAlignment.Center, StringAlignment.Center, True)
        End If

        If header.Fields IsNot Nothing Then
            For Each item As OMRHeaderFieldLayoutItem In header.Fields
                If item Is Nothing Then Continue For
                DrawHeaderField(graphics, header, item)
            Next
        End If

        If header.ShowFrame Then DrawRectangle(graphics, bounds, Color.FromArgb(header.FrameColorArgb), CSng(header.FrameWidthMm))
    End Sub

    Private Shared Sub DrawHeaderField(graphics As Graphics, header As OMRHeaderBlockLayoutItem, field As OMRHeaderFieldLayoutItem)
        ' Field offsets are relative to the header's top-left corner rather than to the page.
        Dim fieldBounds As New RectangleF(CSng(header.LeftMm + field.LeftMm), CSng(header.TopMm + field.TopMm), CSng(field.WidthMm), CSng(field.HeightMm))
        FillRectangle(graphics, fieldBounds, Color.FromArgb(field.BackgroundColorArgb))
        If field.ShowBorder Then DrawRectangle(graphics, fieldBounds, Color.FromArgb(field.BorderColorArgb), CSng(field.BorderWidthMm))

        ' The caption is inset only horizontally and keeps the full field height, so it is
        ' vertically centred in the field.
        Dim captionBounds As New RectangleF(fieldBounds.Left + CSng(field.PaddingMm), fieldBounds.Top, Math.Max(OMRVectorRenderer.MinimumLogicalSizeMm, fieldBounds.Width - CSng(field.PaddingMm) * 2.0F), fieldBounds.Height)
        DrawVectorText(graphics, field.Caption, field.FontName, CSng(field.FontSizeMm), field.Bold, Color.FromArgb(field.TextColorArgb), captionBounds, StringAlignment.Near, StringAlignment.Center, True)
    End Sub

    ''' <summary>
    ''' Each visible block is drawn as background and title, then its rows, then its frame. Rows are
    ''' matched to blocks by reference, so the geometry must have come from this same layout object.
    ''' Every block scans the full row list.
    ''' </summary>
    Private Shared Sub DrawQuestionBlocks(graphics As Graphics, layout As OMRTemplateLayoutDefinition, geometry As OMRRenderGeometry, selectedAnswers As IReadOnlyDictionary(Of Integer, Integer), showSelections As Boolean)
        If layout.QuestionBlocks Is Nothing Then Return
        For Each block As OMRQuestionBlockLayoutItem In layout.QuestionBlocks
            If block Is Nothing OrElse Not block.IsVisible Then Continue For
            DrawQuestionBlockBackgroundAndTitle(graphics, block)
            For Each row As OMRQuestionRowGeometry In geometry.QuestionRows
                If row.Block IsNot block Then Continue For
                DrawQuestionRow(graphics, row, selectedAnswers, showSelections)
            Next
            If block.ShowFrame Then
                DrawRectangle(graphics, New RectangleF(CSng(block.LeftMm), CSng(block.TopMm), CSng(block.WidthMm), CSng(block.HeightMm)), Color.FromArgb(block.FrameColorArgb), CSng(block.FrameWidthMm))
            End If
        Next
    End Sub

    Private Shared Sub DrawQuestionBlockBackgroundAndTitle(graphics As Graphics, block As OMRQuestionBlockLayoutItem)
        Dim blockBounds As New RectangleF(CSng(block.LeftMm), CSng(block.TopMm), CSng(block.WidthMm), CSng(block.HeightMm))
        FillRectangle(graphics, blockBounds, Color.FromArgb(block.BackgroundColorArgb))
        If block.ShowTitle AndAlso Not String.IsNullOrWhiteSpace(block.TitleText) Then
            Dim titleBounds As New RectangleF(blockBounds.Left + CSng(block.PaddingLeftMm), blockBounds.Top + CSng(block.PaddingTopMm), Math.Max(OMRVectorRenderer.MinimumLogicalSizeMm, blockBounds.Width - CSng(block.PaddingLeftMm) - CSng(block.PaddingRightMm)), CSng(block.TitleHeightMm))
            DrawVectorText(graphics, block.TitleText, block.TitleFontName, CSng(block.TitleFontSizeMm), block.TitleBold, Color.FromArgb(block.TitleColorArgb), titleBounds, StringAlignment.Center, StringAlignment.Center, True)
        End If
    End Sub

    Private Shared Sub DrawQuestionRow(graphics As Graphics, row As OMRQuestionRowGeometry, selectedAnswers As IReadOnlyDictionary(Of Integer, Integer), showSelections As Boolean)
        Dim block As OMRQuestionBlockLayoutItem = row.Block
        ' Striping follows question order rather than physical position, so bottom-to-top blocks
        ' still start their stripe pattern at the first question.
        Dim logicalRowIndex As Integer = GetLogicalQuestionRowIndex(block, row.QuestionNumber)
        If block.UseAlternatingRowColors Then
            ' The first logical row (index 0) takes the odd-row colour, so row numbering is
            ' treated as starting at 1.
            Dim rowColor As Color = If(logicalRowIndex Mod 2 = 0, Color.FromArgb(block.OddRowBackgroundColorArgb), Color.FromArgb(block.EvenRowBackgroundColorArgb))
            FillRectangle(graphics, row.RowBoundsMm, rowColor)
        End If

        ' A hidden or zero-width number area skips the number text.
        If block.ShowQuestionNumbers AndAlso row.QuestionNumberBoundsMm.Width > 0F Then
            DrawVectorText(graphics, row.QuestionNumber.ToString(), block.QuestionNumberFontName, CSng(block.QuestionNumberFontSizeMm), block.QuestionNumberBold, Color.FromArgb(block.QuestionNumberColorArgb), row.QuestionNumberBoundsMm, StringAlignment.Center, StringAlignment.Center, False)
        End If

        Dim selectedOption As Integer = 0
        ' selectedOption stays 0 when selections are hidden or the question has no entry. Option
        ' numbers start at 1, so 0 marks no bubble.
        If showSelections AndAlso selectedAnswers IsNot Nothing Then selectedAnswers.TryGetValue(row.QuestionNumber, selectedOption)
        For Each bubble As OMRBubbleGeometry In row.Bubbles
            Dim isSelected As Boolean = selectedOption = bubble.OptionNumber
            DrawAnswerBubble(graphics, bubble, block, isSelected)
        Next

        If block.ShowRowSeparators Then
            ' The separator runs along the row's bottom edge and is centred on it, so half of its
            ' width falls into the gap or the next row.
            Using separatorPen As New Pen(Color.FromArgb(block.RowSeparatorColorArgb), CSng(block.RowSeparatorWidthMm))
                graphics.DrawLine(separatorPen, row.RowBoundsMm.Left, row.RowBoundsMm.Bottom, row.RowBoundsMm.Right, row.RowBoundsMm.Bottom)
            End Using
        End If
    End Sub

    Private Shared Sub DrawAnswerBubble(graphics As Graphics, bubble As OMRBubbleGeometry, block As OMRQuestionBlockLayoutItem, isSelected As Boolean)
        ' A selected bubble swaps fill, border and border width as a set.
        Dim fillColor As Color = If(isSelected, Color.FromArgb(block.SelectedBubbleFillColorArgb), Color.FromArgb(block.BubbleFillColorArgb))
        Dim borderColor As Color = If(isSelected, Color.FromArgb(block.SelectedBubbleBorderColorArgb), Color.FromArgb(block.BubbleBorderColorArgb))
        Dim borderWidth As Single = If(isSelected, CSng(block.SelectedBubbleBorderWidthMm), CSng(block.BubbleBorderWidthMm))

        ' Any shape other than Square is drawn as an ellipse inside the same bounds.
        If bubble.Shape = OMRBubbleShape.Square Then
            FillRectangle(graphics, bubble.BoundsMm, fillColor)
            DrawRectangle(graphics, bubble.BoundsMm, borderColor, borderWidth)
        Else
            Using fillBrush As New SolidBrush(fillColor)
                graphics.FillEllipse(fillBrush, bubble.BoundsMm)
            End Using
            Using borderPen As New Pen(borderColor, borderWidth)
                graphics.DrawEllipse(borderPen, bubble.BoundsMm)
            End Using
        End If

        If block.ShowOptionLabels Then
            Dim label As String = GetOptionLabel(block, bubble.OptionNumber)
            Dim textColor As Color = If(isSelected, Color.FromArgb(block.SelectedOptionTextColorArgb), Color.FromArgb(block.OptionTextColorArgb))
            ' Labels are drawn at their requested size inside the bubble without shrinking, so a
            ' large font can extend past the bubble.
            DrawVectorText(graphics, label, block.OptionFontName, CSng(block.OptionFontSizeMm), block.OptionFontBold, textColor, bubble.BoundsMm, StringAlignment.Center, StringAlignment.Center, False)
        End If
    End Sub

    ''' <summary>
    ''' A non-blank custom label at index optionNumber-1 wins. Otherwise options 1-26 become letters
    ''' (3 gives "C"), and anything else becomes its number (27 gives "27").
    ''' </summary>
    Private Shared Function GetOptionLabel(block As OMRQuestionBlockLayoutItem, optionNumber As Integer) As String
        If block.OptionLabels IsNot Nothing AndAlso optionNumber >= 1 AndAlso optionNumber <= block.OptionLabels.Count Then
            Dim label As String = block.OptionLabels(optionNumber - 1)
            If Not String.IsNullOrWhiteSpace(label) Then Return label
        End If

        If optionNumber >= 1 AndAlso optionNumber <= 26 Then Return ChrW(AscW("A"c) + optionNumber - 1).ToString()
        Return optionNumber.ToString()
    End Function

    ''' <summary>
    ''' Repeats the flow arithmetic from AddQuestionBlockGeometry to recover a row index from the
    ''' question number alone. Down-then-across with 10 rows puts StartQuestionNumber+23 on row 3.
    ''' Numbers below the start clamp to offset 0.
    ''' </summary>
    Private Shared Function GetLogicalQuestionRowIndex(block As OMRQuestionBlockLayoutItem, questionNumber As Integer) As Integer
        Dim offset As Integer = Math.Max(0, questionNumber - block.StartQuestionNumber)
        If block.FlowDirection = OMRQuestionFlowDirection.DownThenAcross Then
            Return offset Mod Math.Max(1, block.RowCount)
        End If

        Return offset \ Math.Max(1, block.ColumnCount)
    End Function

    ''' <summary>
    ''' Text becomes a filled GraphicsPath whose em size is in page millimetres, so glyphs scale
    ''' exactly with the page matrix. The typographic format drops GDI+ padding, and NoWrap keeps
    ''' each string on one line. Font sizes have a 0.6 mm floor.
    ''' </summary>
    Private Shared Sub DrawVectorText(graphics As Graphics, text As String, fontName As String, fontSizeMm As Single, bold As Boolean, color As Color,
                                      boundsMm As RectangleF, horizontalAlignment As StringAlignment, verticalAlignment As StringAlignment, fitToBounds As Boolean)
        If String.IsNullOrEmpty(text) OrElse boundsMm.Width <= OMRVectorRenderer.MinimumLogicalSizeMm OrElse boundsMm.Height <= OMRVectorRenderer.MinimumLogicalSizeMm Then Return

        Dim effectiveFontSize As Single = Math.Max(0.6F, fontSizeMm)
        Using fontFamily As FontFamily = CreateFontFamily(fontName)
            Using textFormat As New StringFormat(StringFormat.GenericTypographic)
                textFormat.Alignment = horizontalAlignment
                textFormat.LineAlignment = verticalAlignment
                textFormat.FormatFlags = StringFormatFlags.NoClip Or StringFormatFlags.NoWrap

                Dim styleValue As Integer = If(bold, CInt(FontStyle.Bold), CInt(FontStyle.Regular))
                ' The path is created in either branch and released in Finally, even when filling
                ' fails.
                Dim path As GraphicsPath = Nothing
                Try
                    If fitToBounds Then
                        path = CreateFittedTextPath(text, fontFamily, styleValue, effectiveFontSize, boundsMm, textFormat)
                    Else
                        path = New GraphicsPath()
                        path.AddString(text, fontFamily, styleValue, effectiveFontSize, boundsMm, textFormat)
                    End If

                    Using textBrush As New SolidBrush(color)
                        graphics.FillPath(textBrush, path)
                    End Using
                Finally
                    If path IsNot Nothing Then path.Dispose()
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shrinks the font by 10% per attempt until the glyph bounds fit within the target plus 0.05
    ''' mm, for at most 12 attempts. Starting at 5 mm, the last try is 5*0.9^11 = 1.57 mm. The
    ''' fallback then uses 1.41 mm without checking the fit. Trying stops early once a size drops
    ''' below 0.6 mm, and the fallback never goes under that floor.
    ''' </summary>
    Private Shared Function CreateFittedTextPath(text As String, fontFamily As FontFamily, fontStyleValue As Integer, requestedFontSizeMm As Single, boundsMm As RectangleF, textFormat As StringFormat) As GraphicsPath
        Dim candidateSize As Single = requestedFontSizeMm

        For iteration As Integer = 0 To 11
            Dim candidate As New GraphicsPath()
            candidate.AddString(text, fontFamily, fontStyleValue, candidateSize, boundsMm, textFormat)
            ' GetBounds measures the ink of the laid-out glyphs, not the layout rectangle, so
            ' alignment within boundsMm does not inflate the measured size.
            Dim candidateBounds As RectangleF = candidate.GetBounds()
            If candidateBounds.Width <= boundsMm.Width + 0.05F AndAlso candidateBounds.Height <= boundsMm.Height + 0.05F Then Return candidate
            candidate.Dispose()
            candidateSize *= 0.9F
            If candidateSize < 0.6F Then Exit For
        Next

        Dim fallback As New GraphicsPath()
        fallback.AddString(text, fontFamily, fontStyleValue, Math.Max(0.6F, candidateSize), boundsMm, textFormat)
        Return fallback
    End Function

    ''' <summary>
    ''' A blank or unknown font name falls back to the generic sans-serif family. A new family is
    ''' constructed by name, so the caller's Using disposes only that instance.
    ''' </summary>
    Private Shared Function CreateFontFamily(fontName As String) As FontFamily
        If Not String.IsNullOrWhiteSpace(fontName) Then
            Try
                Return New FontFamily(fontName)
            Catch ex As ArgumentException
            End Try
        End If

        Return New FontFamily(FontFamily.GenericSansSerif.Name)
    End Function

    Private Shared Sub FillRectangle(graphics As Graphics, boundsMm As RectangleF, color As Color)
        ' Fully transparent colours are skipped, so an ARGB value with zero alpha means no fill.
        If color.A = 0 Then Return
        Using brush As New SolidBrush(color)
            graphics.FillRectangle(brush, boundsMm)
        End Using
    End Sub

    Private Shared Sub DrawRectangle(graphics As Graphics, boundsMm As RectangleF, color As Color, lineWidthMm As Single)
        ' A zero or negative width, or a transparent colour, draws no outline.
        If lineWidthMm <= 0F OrElse color.A = 0 Then Return
        Using pen As New Pen(color, lineWidthMm)
            ' An inset pen keeps the stroke inside the rectangle, so frames do not spill over
            ' neighbouring blocks or the page edge.
            pen.Alignment = PenAlignment.Inset
            graphics.DrawRectangle(pen, boundsMm.X, boundsMm.Y, boundsMm.Width, boundsMm.Height)
        End Using
    End Sub

    Private Shared Sub DrawMarginGuide(graphics As Graphics)
        ' A 10 mm inset gives a 190x277 mm dashed rectangle marking the printable area.
        Dim marginBounds As New RectangleF(OMRVectorRenderer.PrintableMarginMillimeters, OMRVectorRenderer.PrintableMarginMillimeters, OMRVectorRenderer.A4WidthMillimeters - OMRVectorRenderer.PrintableMarginMillimeters * 2.0F, OMRVectorRenderer.A4HeightMillimeters - OMRVectorRenderer.PrintableMarginMillimeters * 2.0F)
        Using guidePen As New Pen(MarginGuideColor, OMRVectorRenderer.MarginGuideWidthMm)
            guidePen.DashStyle = DashStyle.Dash
            ' Dash lengths are multiples of the pen width, so 2.0 and 1.5 give 0.32 mm dashes with
            ' 0.24 mm spaces.
            guidePen.DashPattern = New Single() {2.0F, 1.5F}
            guidePen.Alignment = PenAlignment.Inset
            graphics.DrawRectangle(guidePen, marginBounds.X, marginBounds.Y, marginBounds.Width, marginBounds.Height)
        End Using
    End Sub

    Private Shared Sub DrawPageBorder(graphics As Graphics)
        Using borderPen As New Pen(PageBorderColor, OMRVectorRenderer.PageBorderWidthMm)
            borderPen.Alignment = PenAlignment.Inset
            ' Outlines the full page; the inset alignment keeps the line inside the page
            ' rectangle.
            graphics.DrawRectangle(borderPen, 0F, 0F, OMRVectorRenderer.A4WidthMillimeters, OMRVectorRenderer.A4HeightMillimeters)
        End Using
    End Sub
End Class
