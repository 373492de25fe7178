' White panel that stands for one page and paints an optional millimetre grid and a border. The
' IsCurrentPage, GridVisible and GridOpacityPercent setters repaint only when the stored value
' actually changes. OnPaint draws the grid first and the border last, so the border stays on top.
' The current page gets a thicker SteelBlue border.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class QuestionPaperPageSurface
    Inherits Panel

    ''' <summary>
    ''' The scale assumes the panel's width equals a 210 mm page width. The height never affects the
    ''' scale.
    ''' </summary>
    Private Const PageWidthMm As Double = 210.0
    Private Const GridSpacingMm As Double = 10.0
    Private GridVisibleValue As Boolean = False
    Private GridOpacityPercentValue As Integer = 35
    Private IsCurrentPageValue As Boolean = False
    ''' <summary>
    ''' PageIndex and PageNumber are only stored here; nothing in this class reads them.
    ''' </summary>
    Public Property PageIndex As Integer
    Public Property PageNumber As Integer

    Public Property IsCurrentPage As Boolean
        Get
            Return IsCurrentPageValue
        End Get
        Set(value As Boolean)
            If IsCurrentPageValue = value Then Return
            IsCurrentPageValue = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' UserPaint with double buffering paints without flicker. ResizeRedraw repaints the whole
        ' surface on resize, so the grid and border rescale.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
        UpdateStyles()
        BackColor = Color.White
        BorderStyle = BorderStyle.None
        Cursor = Cursors.Default
    End Sub

    Public Property GridVisible As Boolean
        Get
            Return GridVisibleValue
        End Get
        Set(value As Boolean)
            If GridVisibleValue = value Then Return
            GridVisibleValue = value : Invalidate()
        End Set
    End Property

    Public Property GridOpacityPercent As Integer
        Get
            Return GridOpacityPercentValue
        End Get
        Set(value As Integer)
            ' Clamped to the range 0 to 100, so 150 stores 100 and -5 stores 0.
            Dim cleanValue As Integer = Math.Max(0, Math.Min(100, value))
            If GridOpacityPercentValue = cleanValue Then Return
            GridOpacityPercentValue = cleanValue : Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If e Is Nothing Then Return
        ' An opacity of 0 or an empty client area skips the grid altogether.
        If GridVisibleValue AndAlso GridOpacityPercentValue > 0 AndAlso ClientSize.Width > 0 AndAlso ClientSize.Height > 0 Then DrawGrid(e.Graphics)
        Dim borderColor As Color = If(IsCurrentPageValue, Color.SteelBlue, Color.DimGray)
        Dim borderWidth As Integer = If(IsCurrentPageValue, 2, 1)
        Using borderPen As New Pen(borderColor, borderWidth)
            ' Centres the pen on the edge. A width of 2 gives an inset of 1 and a rectangle 2 px
            ' smaller, which keeps the whole stroke inside the client area.
            Dim inset As Integer = Math.Max(0, borderWidth \ 2)
            e.Graphics.DrawRectangle(borderPen, inset, inset, Math.Max(0, ClientSize.Width - borderWidth), Math.Max(0, ClientSize.Height - borderWidth))
        End Using
    End Sub

    Private Sub DrawGrid(canvas As Graphics)
        ' For example, a width of 840 px gives 4 px per mm, so grid lines fall every 40 px.
        Dim pixelsPerMm As Double = ClientSize.Width / PageWidthMm
        ' Spacing never drops below 4 px, so a very small page does not fill with lines.
        Dim gridStep As Single = CSng(Math.Max(4.0, GridSpacingMm * pixelsPerMm))
        ' For example, 35% gives CInt(89.25), which is an alpha of 89.
        Dim gridAlpha As Integer = CInt(255.0 * (GridOpacityPercentValue / 100.0))
        gridAlpha = Math.Max(0, Math.Min(255, gridAlpha))
        Using gridPen As New Pen(Color.FromArgb(gridAlpha, 184, 184, 184), 1.0F)
            ' Starts one step in, so no grid line lands on the left or top edge, where the border
            ' is drawn.
            Dim x As Single = gridStep
            Do While x < ClientSize.Width
                canvas.DrawLine(gridPen, x, 0.0F, x, CSng(ClientSize.Height))
                x += gridStep
            Loop
            Dim y As Single = gridStep
            Do While y < ClientSize.Height
                canvas.DrawLine(gridPen, 0.0F, y, CSng(ClientSize.Width), y)
                y += gridStep
            Loop
        End Using
    End Sub

End Class
