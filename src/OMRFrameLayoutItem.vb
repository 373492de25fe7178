Imports System.Drawing

Public Class OMRFrameLayoutItem
    ''' <summary>
    ''' Each new instance gets a fresh GUID written in "N" format, which is 32 hex digits with no
    ''' hyphens, unless the caller assigns an Id.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = "Frame"
    ''' <summary>
    ''' The defaults inset the frame 5 mm on every side of an A4 page: 210 - 2*5 = 200 wide and 297
    ''' - 2*5 = 287 high.
    ''' </summary>
    Public Property LeftMm As Double = 5
    Public Property TopMm As Double = 5
    Public Property WidthMm As Double = 200
    Public Property HeightMm As Double = 287
    ''' <summary>
    ''' The colour is stored as one packed ARGB integer from Color.ToArgb, so it round-trips through
    ''' Color.FromArgb and keeps its alpha channel.
    ''' </summary>
    Public Property BorderColorArgb As Integer = Color.Black.ToArgb()
    Public Property BorderWidthMm As Double = 0.35
    Public Property BorderStyle As OMRLineStyle = OMRLineStyle.Solid
    Public Property BorderType As OMRFrameBorderType = OMRFrameBorderType.Single
    Public Property DoubleBorderGapMm As Double = 1.5
    Public Property CornerRadiusMm As Double = 0
    Public Property Opacity As Integer = 100
    Public Property IsVisible As Boolean = True
    Public Property IsLocked As Boolean = False
    Public Property ZIndex As Integer = 0
End Class
