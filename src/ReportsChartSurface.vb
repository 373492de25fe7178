' Paints one report chart from an exam summary and per-question rows. SetReportData stores the
' data with a chart-type code and a data code and requests a repaint; OnPaint then chooses a
' drawing routine from those two codes. Answer-status charts show the summary's four counts as
' shares of their total, while question charts plot each row's CorrectRate on a 0 to 100 scale.
' Cartesian routines lay out through CreatePlotRectangle and draw the grid, then the marks, then
' the title; empty data yields a centred no-data message instead.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Drawing.Text

''' <summary>
''' UserPaint with AllPaintingInWmPaint and OptimizedDoubleBuffer paints only in OnPaint,
''' off-screen, which avoids flicker; ResizeRedraw repaints on every resize because all layout is
''' computed from the current size.
''' </summary>
Friend NotInheritable Class ReportsChartSurface
    Inherits Panel

    ''' <summary>
    ''' Empty data and default codes mean a paint before SetReportData shows the no-data message
    ''' rather than meeting Nothing.
    ''' </summary>
    Private _summary As ExamReportSummary = New ExamReportSummary()
    Private _questionRows As List(Of QuestionReportRow) = New List(Of QuestionReportRow)()
    ''' <summary>
    ''' Codes are compared ordinally, so case matters; any chart code other than Bar, Line or
    ''' Doughnut draws columns.
    ''' </summary>
    Private _chartTypeCode As String = "Column"
    Private _dataCode As String = "QuestionAccuracy"

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Nothing for any argument falls back to the same defaults as the fields. The row list is kept
    ''' by reference, so later changes to it show on the next repaint, which Invalidate only queues.
    ''' </summary>
    Public Sub SetReportData(summary As ExamReportSummary, questionRows As List(Of QuestionReportRow), chartTypeCode As String, dataCode As String)
        _summary = If(summary, New ExamReportSummary())
        _questionRows = If(questionRows, New List(Of QuestionReportRow)())
        _chartTypeCode = If(chartTypeCode, "Column")
        _dataCode = If(dataCode, "QuestionAccuracy")
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        ' Leaves a 12-pixel margin on each side; Math.Max keeps the size at zero instead of
        ' negative in a panel under 24 pixels.
        Dim chartBounds As New Rectangle(12, 12, Math.Max(0, ClientSize.Width - 24), Math.Max(0, ClientSize.Height - 24))
        ' Answer-status data has only doughnut and cartesian forms, and DrawStatusCartesian itself
        ' picks bar, line or column.
        If String.Equals(_dataCode, "AnswerStatus", StringComparison.Ordinal) Then
            If String.Equals(_chartTypeCode, "Doughnut", StringComparison.Ordinal) Then
                DrawStatusChart(e.Graphics, chartBounds)
            Else
                DrawStatusCartesian(e.Graphics, chartBounds)
            End If
            Return
        End If

        ' A doughnut always shows answer status, so a doughnut request for question data draws the
        ' summary instead.
        If String.Equals(_chartTypeCode, "Doughnut", StringComparison.Ordinal) Then
            DrawStatusChart(e.Graphics, chartBounds)
            Return
        End If

        ' Question charts need at least one row with ResponseCount above zero; an empty list or
        ' all-zero counts show the no-data message.
        If Not _questionRows.Any(Function(row) row.ResponseCount > 0) Then
            DrawNoData(e.Graphics, chartBounds)
            Return
        End If

        Select Case _chartTypeCode
            Case "Bar"
                DrawQuestionBars(e.Graphics, chartBounds)
            Case "Line"
                DrawQuestionLine(e.Graphics, chartBounds)
            Case Else
                DrawQuestionColumns(e.Graphics, chartBounds)
        End Select
    End Sub

    ''' <summary>
    ''' Centres the text by measuring it first: text 300 pixels wide in 576-pixel bounds starts 138
    ''' pixels in.
    ''' </summary>
    Private Sub DrawNoData(graphics As Graphics, bounds As Rectangle)
        Using font As New Font("Segoe UI", 13.0F, FontStyle.Bold)
            Using brush As New SolidBrush(Color.FromArgb(90, 95, 105))
                Dim text As String = OMRLanguageBridge.T("FormReports.ChartNoData", "No result data is available for this exam yet.")
                Dim textSize As SizeF = graphics.MeasureString(text, font)
                graphics.DrawString(text, font, brush, bounds.Left + ((bounds.Width - textSize.Width) / 2.0!), bounds.Top + ((bounds.Height - textSize.Height) / 2.0!))
            End Using
        End Using
    End Sub

    Private Sub DrawQuestionColumns(graphics As Graphics, bounds As Rectangle)
        Dim plot As Rectangle = CreatePlotRectangle(bounds)
        DrawQuestionGrid(graphics, plot)
        ' Only the first 30 rows are drawn; the zero check guards the slot division below, though
        ' OnPaint has already required rows.
        Dim questionCount As Integer = Math.Min(_questionRows.Count, 30)
        If questionCount = 0 Then
            Return
        End If

        ' Each question gets an equal slot, and each column is 58% of its slot and at least 4
        ' pixels: 10 questions on a 494-pixel plot give 49.4-pixel slots and 28.65-pixel columns,
        ' the first at x 78.37.
        Dim slotWidth As Double = plot.Width / CDbl(questionCount)
        Dim barWidth As Single = CSng(Math.Max(4.0, slotWidth * 0.58))
        Using fillBrush As New SolidBrush(Color.FromArgb(70, 125, 210)),
                labelBrush As New SolidBrush(Color.FromArgb(65, 70, 80)),
                font As New Font("Segoe UI", 8.0F)
            For index As Integer = 0 To questionCount - 1
                Dim row As QuestionReportRow = _questionRows(index)
                ' Clamping keeps bars inside the plot: 112 draws as 100 and -5 as 0, and 75 on a
                ' 280-pixel plot gives a 210-pixel column.
                Dim rate As Double = Math.Max(0.0, Math.Min(100.0, row.CorrectRate))
                Dim barHeight As Single = CSng(plot.Height * rate / 100.0)
                Dim x As Single = CSng(plot.Left + (index * slotWidth) + ((slotWidth - barWidth) / 2.0))
                Dim y As Single = plot.Bottom - barHeight
                graphics.FillRectangle(fillBrush, x, y, barWidth, barHeight)
                Dim labelText As String = "Q" & row.QuestionNumber.ToString(CultureInfo.InvariantCulture)
                Dim labelSize As SizeF = graphics.MeasureString(labelText, font)
                graphics.DrawString(labelText, font, labelBrush, x + ((barWidth - labelSize.Width) / 2.0!), plot.Bottom + 4.0!)
            Next
        End Using

        DrawChartTitle(graphics, bounds, "FormReports.ChartQuestionAccuracy", "Question accuracy (%)")
    End Sub

    ''' <summary>
    ''' Bars run right from the plot's left edge, with width proportional to CorrectRate, over the
    ''' vertical-line grid; only the first 20 rows are drawn, and labels sit at a fixed x of 16.
    ''' </summary>
    Private Sub DrawQuestionBars(graphics As Graphics, bounds As Rectangle)
        Dim plot As Rectangle = CreatePlotRectangle(bounds)
        DrawQuestionBarGrid(graphics, plot)
        Dim questionCount As Integer = Math.Min(_questionRows.Count, 20)
        If questionCount = 0 Then
            Return
        End If

        Dim slotHeight As Double = plot.Height / CDbl(questionCount)
        ' The column slot rule turned vertical: 8 questions on a 280-pixel plot give 35-pixel
        ' slots and 20.3-pixel bars.
        Dim barHeight As Single = CSng(Math.Max(4.0, slotHeight * 0.58))
        Using fillBrush As New SolidBrush(Color.FromArgb(86, 160, 110)),
                labelBrush As New SolidBrush(Color.FromArgb(65, 70, 80)),
                font As New Font("Segoe UI", 8.0F)
            For index As Integer = 0 To questionCount - 1
                Dim row As QuestionReportRow = _questionRows(index)
                Dim rate As Double = Math.Max(0.0, Math.Min(100.0, row.CorrectRate))
                Dim width As Single = CSng(plot.Width * rate / 100.0)
                Dim y As Single = CSng(plot.Top + (index * slotHeight) + ((slotHeight - barHeight) / 2.0))
                graphics.FillRectangle(fillBrush, CSng(plot.Left), y, width, barHeight)
                graphics.DrawString("Q" & row.QuestionNumber.ToString(CultureInfo.InvariantCulture), font, labelBrush, 16.0!, y + ((barHeight - font.Height) / 2.0!))
            Next
        End Using

        DrawChartTitle(graphics, bounds, "FormReports.ChartQuestionAccuracy", "Question accuracy (%)")
    End Sub

    Private Sub DrawQuestionLine(graphics As Graphics, bounds As Rectangle)
        Dim plot As Rectangle = CreatePlotRectangle(bounds)
        DrawQuestionGrid(graphics, plot)
        Dim questionCount As Integer = Math.Min(_questionRows.Count, 30)
        If questionCount = 0 Then
            Return
        End If

        Dim points As New List(Of PointF)()
        For index As Integer = 0 To questionCount - 1
            Dim row As QuestionReportRow = _questionRows(index)
            Dim rate As Double = Math.Max(0.0, Math.Min(100.0, row.CorrectRate))
            ' Points run edge to edge, so 5 questions on 494 pixels sit at offsets 0, 123.5, 247,
            ' 370.5 and 494. One question would divide by zero in questionCount - 1, so it is
            ' placed in the middle.
            Dim x As Single = CSng(plot.Left + If(questionCount = 1, plot.Width / 2.0, (index * plot.Width) / CDbl(questionCount - 1)))
            Dim y As Single = CSng(plot.Bottom - (plot.Height * rate / 100.0))
            points.Add(New PointF(x, y))
        Next

        Using linePen As New Pen(Color.FromArgb(190, 75, 90), 2.5F),
                pointBrush As New SolidBrush(Color.FromArgb(190, 75, 90))
            ' DrawLines needs at least two points, so a single question shows only its dot.
            If points.Count > 1 Then
                graphics.DrawLines(linePen, points.ToArray())
            End If

            For Each point As PointF In points
                graphics.FillEllipse(pointBrush, point.X - 4.0!, point.Y - 4.0!, 8.0!, 8.0!)
            Next
        End Using

        DrawChartTitle(graphics, bounds, "FormReports.ChartQuestionAccuracy", "Question accuracy (%)")
    End Sub

    ''' <summary>
    ''' The bar, line or column form is chosen again from the chart code; a zero total shows the
    ''' no-data message.
    ''' </summary>
    Private Sub DrawStatusCartesian(graphics As Graphics, bounds As Rectangle)
        ' counts, colors and labels are matched by index in the order Correct, Incorrect, Blank,
        ' Multiple marks, so all three must change together.
        Dim counts() As Long = {_summary.CorrectCount, _summary.IncorrectCount, _summary.BlankCount, _summary.MultipleMarkCount}
        Dim colors() As Color = {Color.FromArgb(70, 155, 95), Color.FromArgb(205, 85, 85), Color.FromArgb(150, 155, 165), Color.FromArgb(225, 155, 55)}
        Dim labels() As String = {OMRLanguageBridge.T("FormReports.ChartCorrect", "Correct"), OMRLanguageBridge.T("FormReports.ChartIncorrect", "Incorrect"), OMRLanguageBridge.T("FormReports.ChartBlank", "Blank"), OMRLanguageBridge.T("FormReports.ChartMultiple", "Multiple marks")}
        Dim total As Long = counts.Sum()
        If total <= 0 Then
            DrawNoData(graphics, bounds)
            Return
        End If

        Dim plot As Rectangle = CreatePlotRectangle(bounds)
        If String.Equals(_chartTypeCode, "Bar", StringComparison.Ordinal) Then DrawQuestionBarGrid(graphics, plot) Else DrawQuestionGrid(graphics, plot)
        Dim percentages() As Double = New Double(counts.Length - 1) {}
        For index As Integer = 0 To counts.Length - 1
            ' The shares sum to 100: counts of 30, 10, 5 and 5 give 60, 20, 10 and 10.
            percentages(index) = counts(index) * 100.0 / CDbl(total)
        Next

        If String.Equals(_chartTypeCode, "Bar", StringComparison.Ordinal) Then
            Dim slotHeight As Double = plot.Height / CDbl(percentages.Length)
            ' There are four slots, so on a 280-pixel plot each is 70 pixels and each bar 38.5,
            ' never under 8.
            Dim barHeight As Single = CSng(Math.Max(8.0, slotHeight * 0.55))
            Using labelFont As New Font("Segoe UI", 8.0F),
                    labelBrush As New SolidBrush(Color.FromArgb(65, 70, 80))
                For index As Integer = 0 To percentages.Length - 1
                    Dim width As Single = CSng(plot.Width * percentages(index) / 100.0)
                    Dim y As Single = CSng(plot.Top + (index * slotHeight) + ((slotHeight - barHeight) / 2.0))
                    Using fillBrush As New SolidBrush(colors(index))
                        graphics.FillRectangle(fillBrush, CSng(plot.Left), y, width, barHeight)
                    End Using
                    graphics.DrawString(labels(index), labelFont, labelBrush, 14.0!, y + ((barHeight - labelFont.Height) / 2.0!))
                Next
            End Using
            DrawChartTitle(graphics, bounds, "FormReports.ChartAnswerStatus", "Answer status")
            Return
        End If

        If String.Equals(_chartTypeCode, "Line", StringComparison.Ordinal) Then
            Dim points As New List(Of PointF)()
            For index As Integer = 0 To percentages.Length - 1
                Dim x As Single = CSng(plot.Left + If(percentages.Length = 1, plot.Width / 2.0, (index * plot.Width) / CDbl(percentages.Length - 1)))
                Dim y As Single = CSng(plot.Bottom - (plot.Height * percentages(index) / 100.0))
                points.Add(New PointF(x, y))
            Next

            Using linePen As New Pen(Color.FromArgb(65, 115, 180), 2.5F),
                    pointBrush As New SolidBrush(Color.FromArgb(65, 115, 180))
                graphics.DrawLines(linePen, points.ToArray())
                For Each point As PointF In points
                    graphics.FillEllipse(pointBrush, point.X - 4.0!, point.Y - 4.0!, 8.0!, 8.0!)
                Next
            End Using
            DrawChartTitle(graphics, bounds, "FormReports.ChartAnswerStatus", "Answer status")
            Return
        End If

        ' Columns are the fallback for any other code, at 55% of their slot and at least 12
        ' pixels: 494 pixels give 67.9-pixel columns.
        Dim slotWidth As Double = plot.Width / CDbl(percentages.Length)
        Dim barWidth As Single = CSng(Math.Max(12.0, slotWidth * 0.55))
        Using labelFont As New Font("Segoe UI", 8.0F),
                labelBrush As New SolidBrush(Color.FromArgb(65, 70, 80))
            For index As Integer = 0 To percentages.Length - 1
                Dim barHeight As Single = CSng(plot.Height * percentages(index) / 100.0)
                Dim x As Single = CSng(plot.Left + (index * slotWidth) + ((slotWidth - barWidth) / 2.0))
                Using fillBrush As New SolidBrush(colors(index))
                    graphics.FillRectangle(fillBrush, x, plot.Bottom - barHeight, barWidth, barHeight)
                End Using
                Dim labelSize As SizeF = graphics.MeasureString(labels(index), labelFont)
                graphics.DrawString(labels(index), labelFont, labelBrush, x + ((barWidth - labelSize.Width) / 2.0!), plot.Bottom + 4.0!)
            Next
        End Using

        DrawChartTitle(graphics, bounds, "FormReports.ChartAnswerStatus", "Answer status")
    End Sub

    ''' <summary>
    ''' Draws a ring of the four counts with a legend at 70% of the width; zero counts get no
    ''' segment, and a zero total shows the no-data message.
    ''' </summary>
    Private Sub DrawStatusChart(graphics As Graphics, bounds As Rectangle)
        Dim counts() As Long = {_summary.CorrectCount, _summary.IncorrectCount, _summary.BlankCount, _summary.MultipleMarkCount}
        Dim colors() As Color = {Color.FromArgb(70, 155, 95), Color.FromArgb(205, 85, 85), Color.FromArgb(150, 155, 165), Color.FromArgb(225, 155, 55)}
        Dim total As Long = counts.Sum()
        If total <= 0 Then
            DrawNoData(graphics, bounds)
            Return
        End If

        Dim center As New PointF(bounds.Left + (bounds.Width * 0.42F), bounds.Top + (bounds.Height * 0.54F))
        ' The diameter is bounded in both directions, so 576 by 376 bounds give min(233.1, 265.0)
        ' = 233.1 pixels, centred left of middle to leave room for the legend.
        Dim size As Single = CSng(Math.Min(bounds.Height * 0.62, bounds.Width * 0.46))
        Dim ringRect As New RectangleF(center.X - (size / 2.0F), center.Y - (size / 2.0F), size, size)
        Dim startAngle As Single = -90.0F
        For index As Integer = 0 To counts.Length - 1
            If counts(index) <= 0 Then
                Continue For
            End If

            ' GDI+ angles run clockwise from the x axis, so segments start at twelve o'clock and
            ' each begins where the last ended: 30 of 50 sweeps 216 degrees, from -90 to 126.
            Dim sweep As Single = CSng(counts(index) * 360.0 / CDbl(total))
            Using brush As New SolidBrush(colors(index))
                graphics.FillPie(brush, ringRect.X, ringRect.Y, ringRect.Width, ringRect.Height, startAngle, sweep)
            End Using
            startAngle += sweep
        Next

        Using holeBrush As New SolidBrush(Color.White)
            ' The white disc, 48% of the diameter, forms the hole and so must be painted after
            ' every segment.
            Dim holeSize As Single = size * 0.48F
            graphics.FillEllipse(holeBrush, center.X - (holeSize / 2.0F), center.Y - (holeSize / 2.0F), holeSize, holeSize)
        End Using

        Dim labels() As String = {OMRLanguageBridge.T("FormReports.ChartCorrect", "Correct"), OMRLanguageBridge.T("FormReports.ChartIncorrect", "Incorrect"), OMRLanguageBridge.T("FormReports.ChartBlank", "Blank"), OMRLanguageBridge.T("FormReports.ChartMultiple", "Multiple marks")}
        Using font As New Font("Segoe UI", 9.0F),
                labelBrush As New SolidBrush(Color.FromArgb(60, 65, 75))
            For index As Integer = 0 To labels.Length - 1
                ' Legend rows are 28 pixels apart, starting 68 below the top; counts are raw and
                ' use the current culture, unlike the invariant question labels.
                Dim lineY As Single = bounds.Top + 68.0F + (index * 28.0F)
                Using markerBrush As New SolidBrush(colors(index))
                    graphics.FillRectangle(markerBrush, bounds.Left + (bounds.Width * 0.7F), lineY, 15.0F, 15.0F)
                End Using
                graphics.DrawString(labels(index) & " (" & counts(index).ToString(CultureInfo.CurrentCulture) & ")", font, labelBrush, bounds.Left + (bounds.Width * 0.7F) + 22.0F, lineY - 2.0F)
            Next
        End Using

        DrawChartTitle(graphics, bounds, "FormReports.ChartAnswerStatus", "Answer status")
    End Sub

    ''' <summary>
    ''' Leaves 56 pixels on the left, 54 above for the title, 26 on the right and 42 below for axis
    ''' labels, with a 40-pixel floor for tiny panels: bounds 12, 12, 576, 376 give a 494 by 280
    ''' plot at 68, 66.
    ''' </summary>
    Private Shared Function CreatePlotRectangle(bounds As Rectangle) As Rectangle
        Return New Rectangle(bounds.Left + 56, bounds.Top + 54, Math.Max(40, bounds.Width - 82), Math.Max(40, bounds.Height - 96))
    End Function

    ''' <summary>
    ''' Draws five horizontal lines at quarter steps from the bottom, a gray border, and the numbers
    ''' 0 to 100 at a fixed x of 18: a plot spanning y 66 to 346 gets lines at 346, 276, 206, 136
    ''' and 66.
    ''' </summary>
    Private Shared Sub DrawQuestionGrid(graphics As Graphics, plot As Rectangle)
        Using gridPen As New Pen(Color.FromArgb(225, 228, 233), 1.0F)
            For index As Integer = 0 To 4
                Dim y As Single = CSng(plot.Bottom - (index * plot.Height / 4.0))
                graphics.DrawLine(gridPen, CSng(plot.Left), y, CSng(plot.Right), y)
            Next
            graphics.DrawRectangle(Pens.Gray, plot)
        End Using

        Using scaleFont As New Font("Segoe UI", 8.0F),
                scaleBrush As New SolidBrush(Color.FromArgb(90, 95, 105))
            For index As Integer = 0 To 4
                Dim value As Integer = index * 25
                Dim y As Single = CSng(plot.Bottom - (index * plot.Height / 4.0))
                graphics.DrawString(value.ToString(CultureInfo.InvariantCulture), scaleFont, scaleBrush, 18.0!, y - (scaleFont.Height / 2.0!))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Mirror of DrawQuestionGrid for horizontal bars, with the numbers placed below the plot.
    ''' </summary>
    Private Shared Sub DrawQuestionBarGrid(graphics As Graphics, plot As Rectangle)
        Using gridPen As New Pen(Color.FromArgb(225, 228, 233), 1.0F)
            For index As Integer = 0 To 4
                ' Five grid lines mark 0, 25, 50, 75 and 100% of the plot width.
                Dim x As Single = CSng(plot.Left + (index * plot.Width / 4.0))
                graphics.DrawLine(gridPen, x, CSng(plot.Top), x, CSng(plot.Bottom))
            Next
            graphics.DrawRectangle(Pens.Gray, plot)
        End Using

        Using scaleFont As New Font("Segoe UI", 8.0F),
                scaleBrush As New SolidBrush(Color.FromArgb(90, 95, 105))
            For index As Integer = 0 To 4
                Dim valueText As String = (index * 25).ToString(CultureInfo.InvariantCulture)
                Dim x As Single = CSng(plot.Left + (index * plot.Width / 4.0))
                Dim textSize As SizeF = graphics.MeasureString(valueText, scaleFont)
                ' Scale values sit below the plot, horizontally centred on each grid line.
                graphics.DrawString(valueText, scaleFont, scaleBrush, x - (textSize.Width / 2.0!), plot.Bottom + 4.0!)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The title sits 6 pixels in and 8 down from the bounds corner, in the band that
    ''' CreatePlotRectangle keeps above the plot.
    ''' </summary>
    Private Shared Sub DrawChartTitle(graphics As Graphics, bounds As Rectangle, translationKey As String, fallbackText As String)
        Using titleFont As New Font("Segoe UI", 11.0F, FontStyle.Bold)
            Using titleBrush As New SolidBrush(Color.FromArgb(55, 60, 70))
                graphics.DrawString(OMRLanguageBridge.T(translationKey, fallbackText), titleFont, titleBrush, bounds.Left + 6.0!, bounds.Top + 8.0!)
            End Using
        End Using
    End Sub
End Class
