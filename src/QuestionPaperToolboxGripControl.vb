''' <summary>
''' Draws a grip marker of three short, rounded, grey parallel lines spaced 7 px apart around the
''' control's centre. When Orientation is Horizontal the lines are vertical and sit side by side;
''' otherwise they are horizontal and stacked. Changing Orientation or resizing the control triggers
''' a repaint.
''' </summary>
Friend NotInheritable Class QuestionPaperToolboxGripControl
    Inherits Control

    Private OrientationValue As QuestionPaperToolboxOrientation = QuestionPaperToolboxOrientation.Horizontal

    Public Property Orientation As QuestionPaperToolboxOrientation
        Get
            Return OrientationValue
        End Get
        Set(value As QuestionPaperToolboxOrientation)
            ' Repaints only on an actual change.
            If OrientationValue <> value Then
                OrientationValue = value
                Invalidate()
            End If
        End Set
    End Property

    Public Sub New()
        ' Resizing invalidates the whole control, so the centred marks are redrawn at the new
        ' centre; double-buffered user painting avoids flicker.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If e Is Nothing Then Return
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using gripPen As New Pen(Color.FromArgb(170, 173, 178), 2.0F)
            gripPen.StartCap = Drawing2D.LineCap.Round
            gripPen.EndCap = Drawing2D.LineCap.Round
            If OrientationValue = QuestionPaperToolboxOrientation.Horizontal Then
                Dim centerY As Integer = ClientSize.Height \ 2
                ' Starting 7 px before the centre places the lines at -7, 0 and +7. Every line
                ' keeps at least 6 px from the edges.
                Dim startX As Integer = Math.Max(6, (ClientSize.Width \ 2) - 7)
                For index As Integer = 0 To 2
                    Dim lineX As Integer = startX + (index * 7)
                    ' Each line spans 9 px either side of the centre, clipped to 6 px from the top
                    ' and bottom edges. For example, height 30 gives centerY 15, so y runs from 6
                    ' to 24.
                    e.Graphics.DrawLine(gripPen, lineX, Math.Max(6, centerY - 9), lineX, Math.Min(ClientSize.Height - 6, centerY + 9))
                Next
            Else
                Dim centerX As Integer = ClientSize.Width \ 2
                ' This mirrors the horizontal case with the axes swapped. For example, width 40
                ' gives centerX 20, so each line runs from x 11 to 29.
                Dim startY As Integer = Math.Max(6, (ClientSize.Height \ 2) - 7)
                For index As Integer = 0 To 2
                    Dim lineY As Integer = startY + (index * 7)
                    e.Graphics.DrawLine(gripPen, Math.Max(6, centerX - 9), lineY, Math.Min(ClientSize.Width - 6, centerX + 9), lineY)
                Next
            End If
        End Using
    End Sub

End Class
