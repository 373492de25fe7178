''' <summary>
''' Holds where one header field sits, how big it is, and how its border, background and text look,
''' with positions and sizes in millimetres and colors stored as packed ARGB integers.
''' </summary>
Public Class OMRHeaderFieldLayoutItem
    Public Property Caption As String = String.Empty
    Public Property PlaceholderText As String = String.Empty
    Public Property LeftMm As Double = 0
    Public Property TopMm As Double = 0
    Public Property WidthMm As Double = 40
    Public Property HeightMm As Double = 8
    Public Property PaddingMm As Double = 1.2
    Public Property ShowBorder As Boolean = True
    ''' <summary>
    ''' The default is a medium gray, and Color.FromArgb on this integer gives the color back.
    ''' </summary>
    Public Property BorderColorArgb As Integer = Color.FromArgb(145, 145, 145).ToArgb()
    Public Property BorderWidthMm As Double = 0.25
    Public Property BackgroundColorArgb As Integer = Color.White.ToArgb()
    Public Property FontName As String = "Segoe UI"
    ''' <summary>
    ''' The font size is given in millimetres rather than points, like the other measurements.
    ''' </summary>
    Public Property FontSizeMm As Double = 2.25
    Public Property Bold As Boolean = False
    Public Property TextColorArgb As Integer = Color.FromArgb(45, 45, 45).ToArgb()
End Class
