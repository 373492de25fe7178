' Horizontal or vertical ruler strip that draws millimetre ticks lined up with a page shown
' elsewhere on screen. The owner calls SetPageReference with the page's pixel offset along the
' ruler, its length in pixels and its length in millimetres. Until a valid reference exists, or
' after ClearPageReference, only the background and the edge line are painted. Each repaint works
' out pixels per millimetre from the stored values and places ticks from 0 up to the page's whole
' millimetres.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class QuestionPaperRulerControl
    Inherits Control

    Private Shared ReadOnly RulerBackColor As Color = Color.FromArgb(255, 241, 245)
    Private Shared ReadOnly RulerBorderColor As Color = Color.FromArgb(85, 85, 85)
    Private Shared ReadOnly TickColor As Color = Color.FromArgb(75, 75, 75)
    Private Shared ReadOnly NumberColor As Color = Color.FromArgb(51, 51, 51)


    ''' <summary>
    ''' Fixed at construction. It decides which axis the ticks run along and which edge they grow
    ''' from.
    ''' </summary>
    Private ReadOnly OrientationValue As QuestionPaperRulerOrientation
    Private PageOffsetPixelsValue As Double
    Private PageLengthPixelsValue As Double
    Private PageLengthMmValue As Double
    Private HasPageReferenceValue As Boolean

    Public Sub New(orientation As QuestionPaperRulerOrientation)
        OrientationValue = orientation
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        BackColor = RulerBackColor
        ForeColor = NumberColor
        TabStop = False
    End Sub

    ''' <summary>
    ''' A negative offset is kept, so a page that starts before pixel 0 still lines up. Negative
    ''' lengths are clamped to 0.
    ''' </summary>
    Public Sub SetPageReference(pageOffsetPixels As Integer, pageLengthPixels As Integer, pageLengthMm As Double)
        PageOffsetPixelsValue = pageOffsetPixels
        PageLengthPixelsValue = Math.Max(0, pageLengthPixels)
        PageLengthMmValue = Math.Max(0, pageLengthMm)
        ' Both lengths must be positive. This also keeps the later division from dividing by zero.
        HasPageReferenceValue = PageLengthPixelsValue > 0 AndAlso PageLengthMmValue > 0
        Invalidate()
    End Sub

    Public Sub ClearPageReference()
        ' The old values stay stored but are ignored until the next SetPageReference.
        HasPageReferenceValue = False
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If e Is Nothing OrElse e.Graphics Is Nothing Then Return

        e.Graphics.Clear(RulerBackColor)
        Using borderPen As New Pen(RulerBorderColor, 1.0F)
            If OrientationValue = QuestionPaperRulerOrientation.Horizontal Then
                ' The edge line is the bottom row for a horizontal ruler and the right column for
                ' a vertical one. Ticks grow from that same edge.
                e.Graphics.DrawLine(borderPen, 0, Height - 1, Width, Height - 1)
            Else
                e.Graphics.DrawLine(borderPen, Width - 1, 0, Width - 1, Height)
            End If
        End Using

        If Not HasPageReferenceValue Then Return
        Dim pixelsPerMillimeter As Double = PageLengthPixelsValue / PageLengthMmValue
        If pixelsPerMillimeter <= 0 Then Return

        ' CInt rounds to the nearest integer, with ties going to the even number: 297.6 becomes
        ' 298 and 210.5 becomes 210. At least one millimetre interval is always kept.
        Dim pageMillimeters As Integer = Math.Max(1, CInt(PageLengthMmValue))
        Dim fontPoints As Single = If(OrientationValue = QuestionPaperRulerOrientation.Horizontal, 7.0F, 6.5F)

        Using tickPen As New Pen(TickColor, 1.0F), labelFont As New Font("Segoe UI", fontPoints, FontStyle.Regular, GraphicsUnit.Point),
              numberBrush As New SolidBrush(NumberColor)
            ' The loop is inclusive at both ends, so a 210 mm page gives 211 ticks.
            For markerIndex As Integer = 0 To pageMillimeters
                ' For example, an offset of 30 px at 3 px per mm puts marker 10 at 60 px.
                Dim markerOffset As Single = CSng(PageOffsetPixelsValue + (markerIndex * pixelsPerMillimeter))
                ' Ticks at multiples of 10 mm are 10 px long, other multiples of 5 mm are 7 px,
                ' and the rest are 4 px.
                Dim tickLength As Integer = If(markerIndex Mod 10 = 0, 10, If(markerIndex Mod 5 = 0, 7, 4))
                If OrientationValue = QuestionPaperRulerOrientation.Horizontal Then
                    ' Ticks more than 1 px outside the control are skipped, which saves drawing
                    ' while the page is scrolled or zoomed.
                    If markerOffset < -1 OrElse markerOffset > Width + 1 Then
                        Continue For
                    End If

                    e.Graphics.DrawLine(tickPen, markerOffset, Height - 1, markerOffset, Height - 1 - tickLength)
                    ' A label is drawn every 10 mm except at the page end, so a 210 mm page shows
                    ' labels 0 to 200.
                    If markerIndex Mod 10 = 0 AndAlso markerIndex < pageMillimeters Then
                        e.Graphics.DrawString(markerIndex.ToString(Globalization.CultureInfo.InvariantCulture), labelFont, numberBrush, markerOffset + 2.0F, 1.0F)
                    End If
                Else
                    If markerOffset < -1 OrElse markerOffset > Height + 1 Then
                        Continue For
                    End If

                    e.Graphics.DrawLine(tickPen, Width - 1, markerOffset, Width - 1 - tickLength, markerOffset)
                    If markerIndex Mod 10 = 0 AndAlso markerIndex < pageMillimeters Then
                        Dim markerText As String = markerIndex.ToString(Globalization.CultureInfo.InvariantCulture)
                        Dim labelSize As SizeF = e.Graphics.MeasureString(markerText, labelFont)
                        ' The label is right-aligned 12 px in from the edge, kept at least 1 px
                        ' from the left, and centred vertically on its tick.
                        e.Graphics.DrawString(markerText, labelFont, numberBrush, Math.Max(1.0F, Width - 12 - labelSize.Width), markerOffset - (labelSize.Height / 2.0F))
                    End If
                End If
            Next
        End Using
    End Sub

End Class
